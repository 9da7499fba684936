/*
 * Registers the program as an automatically started Windows service running as LocalService, and
 * after installation prepares the file system for that account. It reads two paths from the
 * installed executable's own configuration file and resolves them against the executable's folder.
 * It then grants the LocalService identity Modify rights on the central Access file, on that
 * file's folder and on the downloads folder. A missing setting, file or folder raises
 * InstallException, so the installation fails.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration;
using System.Configuration.Install;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.ServiceProcess;

namespace tarea_descarga_sii
{
    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        private ServiceProcessInstaller serviceProcessInstaller;
        private ServiceInstaller serviceInstaller;

        public ProjectInstaller()
        {
            serviceProcessInstaller = new ServiceProcessInstaller();
            serviceInstaller = new ServiceInstaller();

            // This is the same identity that DarPermisosDeModificacion grants rights to; changing
            // one without the other leaves the service account without those rights.
            serviceProcessInstaller.Account = ServiceAccount.LocalService;
            serviceInstaller.ServiceName = "tarea_descarga_sii";
            serviceInstaller.StartType = ServiceStartMode.Automatic;
            serviceInstaller.Description = "Descarga e importa automaticamente libros del SII.";

            Installers.AddRange(new Installer[] { serviceProcessInstaller, serviceInstaller });
        }

        protected override void OnAfterInstall(IDictionary savedState)
        {
            base.OnAfterInstall(savedState);

            // assemblypath is the installed executable's path from the install context; its
            // .config file holds the two settings read below.
            string ejecutable = Context.Parameters["assemblypath"];
            if (string.IsNullOrWhiteSpace(ejecutable))
            {
                throw new InstallException("No se pudo determinar la ruta del servicio instalado.");
            }

            Configuration configuracion = ConfigurationManager.OpenExeConfiguration(ejecutable);
            KeyValueConfigurationElement archivoAccess = configuracion.AppSettings.Settings["RutaArchivoAccess"];
            KeyValueConfigurationElement carpetaDescargas = configuracion.AppSettings.Settings["CarpetaDescargas"];

            string rutaAccess = archivoAccess == null ? null : archivoAccess.Value;
            string rutaDescargas = carpetaDescargas == null ? null : carpetaDescargas.Value;

            if (string.IsNullOrWhiteSpace(rutaAccess) || string.IsNullOrWhiteSpace(rutaDescargas))
            {
                throw new InstallException("Falta configurar RutaArchivoAccess o CarpetaDescargas en el archivo de configuracion del servicio.");
            }

            rutaAccess = ResolverRuta(ejecutable, rutaAccess);
            rutaDescargas = ResolverRuta(ejecutable, rutaDescargas);

            string carpetaAccess = Path.GetDirectoryName(rutaAccess);
            // The Access file must already exist, whereas the downloads folder is created below if
            // missing.
            if (!File.Exists(rutaAccess))
            {
                throw new InstallException("No se encontro el archivo Access central: " + rutaAccess);
            }

            DarPermisosDeModificacion(carpetaAccess);
            DarPermisosDeModificacion(rutaAccess);
            // CreateDirectory does nothing when the folder already exists, so a reinstall does not
            // fail at this step.
            Directory.CreateDirectory(rutaDescargas);
            DarPermisosDeModificacion(rutaDescargas);
        }

        /// <summary>
        /// Expands environment variables first, then anchors a relative result at the executable's
        /// folder; for example, executable C:\Svc\svc.exe and "datos\central.accdb" give
        /// C:\Svc\datos\central.accdb.
        /// </summary>
        private static string ResolverRuta(string ejecutable, string ruta)
        {
            ruta = Environment.ExpandEnvironmentVariables(ruta.Trim());

            if (Path.IsPathRooted(ruta))
            {
                return Path.GetFullPath(ruta);
            }

            return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(ejecutable), ruta));
        }

        /// <summary>
        /// Adds an Allow Modify rule for the LocalService SID to the existing ACL. Folders are
        /// checked before files, and a path that is neither throws InstallException.
        /// </summary>
        private static void DarPermisosDeModificacion(string ruta)
        {
            IdentityReference cuenta = new SecurityIdentifier(
                WellKnownSidType.LocalServiceSid,
                null);

            if (Directory.Exists(ruta))
            {
                DirectorySecurity seguridad = Directory.GetAccessControl(ruta);
                // Container and object inheritance give files and subfolders created later in the
                // folder the same Modify right.
                FileSystemAccessRule regla = new FileSystemAccessRule(
                    cuenta,
                    FileSystemRights.Modify,
                    InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                    PropagationFlags.None,
                    AccessControlType.Allow);

                seguridad.AddAccessRule(regla);
                Directory.SetAccessControl(ruta, seguridad);
                return;
            }

            if (File.Exists(ruta))
            {
                FileSecurity seguridad = File.GetAccessControl(ruta);
                FileSystemAccessRule regla = new FileSystemAccessRule(
                    cuenta,
                    FileSystemRights.Modify,
                    AccessControlType.Allow);

                seguridad.AddAccessRule(regla);
                File.SetAccessControl(ruta, seguridad);
                return;
            }

            throw new InstallException("No se encontro la carpeta o archivo para asignar permisos: " + ruta);
        }
    }
}
