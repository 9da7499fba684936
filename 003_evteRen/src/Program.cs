/*
 * Main either prepares configuration files for an install or update, or runs the desktop window
 * with global error logging. Which one depends on the first command-line argument. In the
 * preparation path, the client's own config file is edited first. It gets a connection string, a
 * .mdb path that must point to an existing file, an SQL scripts folder, the program version, and a
 * check that the SQL script file is present. The config of the service executable named in the
 * third argument is then edited in the same way, and it also gets the absolute .mdb path and a
 * downloads folder. Any failure shows a message box and sets exit code 1.
 */
using System;
using System.Configuration;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace evteRen
{
    internal static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            // The flags are matched case-insensitively, so "--PREPARAR-INSTALACION" also enters
            // the preparation path. Any other first argument, or no arguments, opens the window.
            if (args != null && args.Length > 0 &&
                (string.Equals(args[0], "--preparar-instalacion", StringComparison.OrdinalIgnoreCase)
                 || string.Equals(args[0], "--preparar-actualizacion", StringComparison.OrdinalIgnoreCase)))
            {
                PrepararInstalacionOActualizacion(args);
                // Returning here means the preparation path never creates a window or installs the
                // exception handlers.
                return;
            }

            // This must run before any window is created, or WinForms throws. It sends UI-thread
            // exceptions to ThreadException instead of the default error dialog.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);

            // Three separate sources are covered: the UI thread, any other thread (where the
            // process still terminates), and faulted tasks whose exceptions are never read.
            Application.ThreadException += Aplicacion_ThreadException;
            AppDomain.CurrentDomain.UnhandledException += Aplicacion_UnhandledException;
            TaskScheduler.UnobservedTaskException += Aplicacion_UnobservedTaskException;

            // Both calls must come before the first form is created;
            // SetCompatibleTextRenderingDefault throws otherwise.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            Application.Run(new drasario_descarga());
        }

        /// <summary>
        /// Ajusta la configuración recién instalada antes de su primera ejecución:
        /// rutas de Access/SQL, versión compilada y cadena OLE DB para .mdb.
        /// </summary>
        private static void PrepararInstalacionOActualizacion(string[] args)
        {
            // Main only calls this with one of the two flags, so anything other than the install
            // flag is treated as an update.
            var instalacionNueva = string.Equals(
                args[0],
                "--preparar-instalacion",
                StringComparison.OrdinalIgnoreCase);

            try
            {
                // Exactly three arguments are expected: the flag, the version, and the service
                // executable path. Any other count fails before a file is touched.
                if (args.Length != 3)
                    throw new ArgumentException("Faltan la version del programa y la ruta del ejecutable del servicio.");

                var version = args[1].Trim();
                // Whitespace is trimmed first and then surrounding quotes. A relative path is
                // resolved against the current working directory, not the program folder.
                var rutaServicio = Path.GetFullPath(args[2].Trim().Trim('"'));
                if (!File.Exists(rutaServicio))
                    throw new FileNotFoundException("No se encontro el ejecutable del servicio instalado.", rutaServicio);

                // With None, this opens the config file that sits beside the running client
                // executable.
                var configuracionCliente = ConfigurationManager.OpenExeConfiguration(
                    ConfigurationUserLevel.None);
                AsegurarCadenaConexionImportadorAccess(configuracionCliente);

                // A missing key is added with the default relative path, and a blank value is
                // replaced with it. A non-blank value is kept as it is.
                var rutaAccess = configuracionCliente.AppSettings.Settings["RutaArchivoAccess"];
                if (rutaAccess == null)
                {
                    configuracionCliente.AppSettings.Settings.Add(
                        "RutaArchivoAccess",
                        @"base\importador.mdb");
                    rutaAccess = configuracionCliente.AppSettings.Settings["RutaArchivoAccess"];
                }
                else if (string.IsNullOrWhiteSpace(rutaAccess.Value))
                {
                    rutaAccess.Value = @"base\importador.mdb";
                }

                var accessAbsoluto = rutaAccess.Value.Trim();
                // A relative value is resolved against the program's base directory. For example,
                // base "C:\App\" plus "base\importador.mdb" gives "C:\App\base\importador.mdb".
                // The client config keeps the relative form; only the service receives this
                // absolute one.
                if (!Path.IsPathRooted(accessAbsoluto))
                {
                    accessAbsoluto = Path.GetFullPath(Path.Combine(
                        AppDomain.CurrentDomain.BaseDirectory,
                        accessAbsoluto));
                }

                // Edits so far exist only in memory. Throwing here or at the SQL check leaves both
                // config files unchanged on disk.
                if (!File.Exists(accessAbsoluto))
                {
                    throw new FileNotFoundException(
                        "No se encontro la base Access configurada para " +
                        (instalacionNueva ? "la instalación nueva: " : "la actualización: ") +
                        accessAbsoluto,
                        accessAbsoluto);
                }

                var rutaSql = Path.Combine(
                    AppDomain.CurrentDomain.BaseDirectory,
                    "sql",
                    "version_sql.sql");
                if (!File.Exists(rutaSql))
                    throw new FileNotFoundException("No se encontro el script SQL instalado: " + rutaSql, rutaSql);

                // The scripts folder is always reset to "./sql", whatever value was there before.
                var rutaScripts = configuracionCliente.AppSettings.Settings["RutaScriptsSql"];
                if (rutaScripts == null)
                    configuracionCliente.AppSettings.Settings.Add("RutaScriptsSql", @"./sql");
                else
                    rutaScripts.Value = @"./sql";

                var versionConfigurada = configuracionCliente.AppSettings.Settings["VersionPrograma"];
                if (versionConfigurada == null)
                    configuracionCliente.AppSettings.Settings.Add("VersionPrograma", version);
                else
                    versionConfigurada.Value = version;

                // The client file is saved before the service config is opened. If the service
                // step then fails, the client changes stay saved while the exit code is still 1.
                configuracionCliente.Save(ConfigurationSaveMode.Modified);

                // Passing a path opens the config file belonging to that executable rather than to
                // this process.
                var configuracionServicio = ConfigurationManager.OpenExeConfiguration(rutaServicio);
                AsegurarCadenaConexionImportadorAccess(configuracionServicio);

                // The service always receives the absolute path, so its value does not depend on
                // the service's own base directory.
                var accessServicio = configuracionServicio.AppSettings.Settings["RutaArchivoAccess"];
                if (accessServicio == null)
                    configuracionServicio.AppSettings.Settings.Add("RutaArchivoAccess", accessAbsoluto);
                else
                    accessServicio.Value = accessAbsoluto;

                // The downloads folder is set only when the key is absent. An existing value, even
                // a blank one, is left alone.
                var carpetaDescargas = configuracionServicio.AppSettings.Settings["CarpetaDescargas"];
                if (carpetaDescargas == null)
                {
                    var carpeta = Path.Combine(
                        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                        @"EvteRen\Descargas");
                    configuracionServicio.AppSettings.Settings.Add("CarpetaDescargas", carpeta);
                }

                configuracionServicio.Save(ConfigurationSaveMode.Modified);
            }
            catch (Exception ex)
            {
                MessageBox.Show(
                    "No se pudo preparar " +
                    (instalacionNueva ? "la instalación" : "la actualización") +
                    ": " + ex.Message,
                    instalacionNueva ? "Instalación" : "Actualización",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                // A non-zero exit code lets whatever launched the preparation step detect the
                // failure.
                Environment.ExitCode = 1;
            }
        }

        /// <summary>
        /// This is applied to both config files. A missing entry is added whole. Otherwise the
        /// connection string and the provider name are filled in separately, only where blank, so
        /// non-blank values survive.
        /// </summary>
        private static void AsegurarCadenaConexionImportadorAccess(Configuration configuracion)
        {
            var cadena = configuracion.ConnectionStrings.ConnectionStrings["ImportadorAccess"];
            if (cadena == null)
            {
                configuracion.ConnectionStrings.ConnectionStrings.Add(
                    new ConnectionStringSettings(
                        "ImportadorAccess",
                        "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;",
                        "System.Data.OleDb"));
                return;
            }

            if (string.IsNullOrWhiteSpace(cadena.ConnectionString))
                cadena.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;";
            if (string.IsNullOrWhiteSpace(cadena.ProviderName))
                cadena.ProviderName = "System.Data.OleDb";
        }

        /// <summary>
        /// Because of CatchException mode, the application keeps running after this handler
        /// returns.
        /// </summary>
        private static void Aplicacion_ThreadException(
            object sender,
            ThreadExceptionEventArgs e)
        {
            ErrorLog.Write(
                "Aplicación WinForms",
                "Excepción no controlada en hilo visual",
                exception: e.Exception);

            MessageBox.Show(
                "Se produjo un error inesperado. Se guardó el detalle en:" +
                Environment.NewLine + ErrorLog.RutaUltimoLog,
                "Error de aplicación",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error);
        }

        private static void Aplicacion_UnhandledException(
            object sender,
            UnhandledExceptionEventArgs e)
        {
            // ExceptionObject need not be an Exception; in that case the log receives null.
            var exception = e.ExceptionObject as Exception;
            ErrorLog.Write(
                "Aplicación",
                "Excepción no controlada en AppDomain",
                exception: exception,
                detalle: "Terminando=" + e.IsTerminating);
        }

        private static void Aplicacion_UnobservedTaskException(
            object sender,
            UnobservedTaskExceptionEventArgs e)
        {
            ErrorLog.Write(
                "Aplicación",
                "Excepción no observada en tarea",
                exception: e.Exception);
            // Marking the exception as observed keeps the runtime's escalation policy from
            // treating it as unhandled.
            e.SetObserved();
        }
    }
}
