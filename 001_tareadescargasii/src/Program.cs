/*
 * Starts the download service or, when the first argument is a known switch, acts as a
 * command-line helper that reports its result as a numeric exit code. "--detener-servicio" stops a
 * named service only if its registered executable matches an expected path, then waits until no
 * process runs that executable. "--esperar-inicio" waits for a named service to reach Running.
 * Both helpers take a timeout in whole seconds and return failure through Environment.ExitCode
 * rather than by throwing. With no switch, the service class runs either in the console or under
 * the service control manager.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.ServiceProcess;

namespace tarea_descarga_sii
{
    internal static class Program
    {
        private static void Main(string[] args)
        {
            // The expected form is "--detener-servicio <name> <expected exe path> <seconds>", and
            // the switch is matched ignoring case.
            if (args != null && args.Length > 0 && string.Equals(args[0], "--detener-servicio", StringComparison.OrdinalIgnoreCase))
            {
                int segundos;

                // A wrong argument count, a non-integer timeout or a timeout below 1 sets exit
                // code 1 without touching the service; for example, "--detener-servicio svc
                // C:\a.exe 0" exits with 1.
                if (args.Length != 4 ||
                    !int.TryParse(args[3], NumberStyles.Integer, CultureInfo.InvariantCulture, out segundos) ||
                    segundos < 1)
                {
                    Environment.ExitCode = 1;
                    return;
                }

                Environment.ExitCode = DetenerServicio(args[1], args[2], segundos);
                return;
            }

            // The expected form is "--esperar-inicio <name> <seconds>", with the same validation
            // and exit code 1 on bad input.
            if (args != null && args.Length > 0 && string.Equals(args[0], "--esperar-inicio", StringComparison.OrdinalIgnoreCase))
            {
                int segundos;

                if (args.Length != 3 ||
                    !int.TryParse(args[2], NumberStyles.Integer, CultureInfo.InvariantCulture, out segundos) ||
                    segundos < 1)
                {
                    Environment.ExitCode = 1;
                    return;
                }

                Environment.ExitCode = EsperarInicioServicio(args[1], segundos);
                return;
            }

            // Any other argument list, including an empty one, falls through to running the
            // service itself.
            EjecutarServicio();
        }

        private static void EjecutarServicio()
        {
            tarea_descarga_sii servicio = new tarea_descarga_sii();

            // Started from a console, the service runs in-process until Enter is pressed;
            // otherwise it is handed to ServiceBase.Run, which blocks until the service stops.
            if (Environment.UserInteractive)
            {
                servicio.IniciarEnConsola();
                Console.WriteLine("Servicio de descargas activo. Presione Enter para detenerlo.");
                Console.ReadLine();
                servicio.DetenerEnConsola();
                return;
            }

            ServiceBase.Run(servicio);
        }

        /// <summary>
        /// Exit codes are: 0 when the service stopped and no process runs the expected executable;
        /// 1 when the service cannot be stopped or any exception occurs; 2 when the service is not
        /// registered and nothing runs from the path; 3 when the deadline passed first; 4 when the
        /// service is registered with a different executable; 5 when it is not registered but a
        /// process from the path is alive.
        /// </summary>
        private static int DetenerServicio(string nombre, string rutaEjecutableEsperada, int segundos)
        {
            // One deadline covers both the wait for Stopped and the later wait for the process to
            // exit; with 30 seconds, both phases together poll every 500 ms for about 30 seconds
            // at most.
            DateTime limite = DateTime.UtcNow.AddSeconds(segundos);

            try
            {
                rutaEjecutableEsperada = Path.GetFullPath(rutaEjecutableEsperada);
                string rutaConfigurada = ObtenerRutaEjecutableServicio(nombre);

                if (string.IsNullOrEmpty(rutaConfigurada))
                {
                    return ProcesoSigueUsandoRuta(rutaEjecutableEsperada) ? 5 : 2;
                }

                // On a path mismatch the helper returns 4 without stopping anything, so a
                // same-named service installed from another folder is left running.
                if (!string.Equals(rutaConfigurada, rutaEjecutableEsperada, StringComparison.OrdinalIgnoreCase))
                {
                    return 4;
                }

                using (ServiceController servicio = new ServiceController(nombre))
                {
                    bool stopEnviado = false;
                    bool detenido = false;

                    // Each pass re-reads the status. Stop is sent at most once, and only from a
                    // settled state, so a service that is still starting, stopping, continuing or
                    // pausing finishes that transition first.
                    while (DateTime.UtcNow < limite)
                    {
                        servicio.Refresh();
                        ServiceControllerStatus estado = servicio.Status;

                        if (estado == ServiceControllerStatus.Stopped)
                        {
                            detenido = true;
                            break;
                        }

                        if (estado != ServiceControllerStatus.StartPending &&
                            estado != ServiceControllerStatus.StopPending &&
                            estado != ServiceControllerStatus.ContinuePending &&
                            estado != ServiceControllerStatus.PausePending &&
                            !stopEnviado)
                        {
                            // A settled service that does not accept stop requests ends the helper
                            // with 1 immediately.
                            if (!servicio.CanStop)
                            {
                                return 1;
                            }

                            servicio.Stop();
                            stopEnviado = true;
                        }

                        System.Threading.Thread.Sleep(500);
                    }

                    if (!detenido)
                    {
                        return 3;
                    }
                }

                // After Stopped, the service process may still be alive, so the helper polls until
                // the same deadline for no process to be running from the expected path.
                while (DateTime.UtcNow < limite && ProcesoSigueUsandoRuta(rutaEjecutableEsperada))
                {
                    System.Threading.Thread.Sleep(500);
                }

                return ProcesoSigueUsandoRuta(rutaEjecutableEsperada) ? 3 : 0;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
        }

        /// <summary>
        /// Reads the service's ImagePath from the registry and reduces it to a full executable path
        /// without arguments. Returns null when the service key is absent, and throws when
        /// ImagePath is blank or has an unclosed quote.
        /// </summary>
        private static string ObtenerRutaEjecutableServicio(string nombre)
        {
            using (Microsoft.Win32.RegistryKey llave = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
                @"SYSTEM\CurrentControlSet\Services\" + nombre))
            {
                if (llave == null)
                {
                    return null;
                }

                string rutaImagen = Convert.ToString(llave.GetValue("ImagePath"));
                if (string.IsNullOrWhiteSpace(rutaImagen))
                {
                    throw new InvalidOperationException("El servicio no tiene ImagePath configurado.");
                }

                rutaImagen = Environment.ExpandEnvironmentVariables(rutaImagen.Trim());
                // A quoted path is cut at its closing quote: "\"C:\Svc\svc.exe\" -x" gives
                // C:\Svc\svc.exe.
                if (rutaImagen.StartsWith("\"", StringComparison.Ordinal))
                {
                    int separador = rutaImagen.IndexOf('"', 1);
                    if (separador < 0)
                    {
                        throw new InvalidOperationException("La ruta ImagePath del servicio no es válida.");
                    }

                    rutaImagen = rutaImagen.Substring(1, separador - 1);
                }
                else
                {
                    // An unquoted path is cut right after the first ".exe", so "C:\Svc\svc.exe -x"
                    // gives C:\Svc\svc.exe; without ".exe", the whole trimmed string is kept.
                    int indice = rutaImagen.IndexOf(".exe", StringComparison.OrdinalIgnoreCase);
                    if (indice >= 0)
                    {
                        rutaImagen = rutaImagen.Substring(0, indice + 4);
                    }
                }

                return Path.GetFullPath(rutaImagen.Trim());
            }
        }

        /// <summary>
        /// Finds candidates by file name without extension, then compares each main-module path to
        /// the full expected path ignoring case, so a same-named program in another folder does not
        /// count.
        /// </summary>
        private static bool ProcesoSigueUsandoRuta(string rutaEjecutable)
        {
            string nombreProceso = Path.GetFileNameWithoutExtension(rutaEjecutable);

            foreach (Process proceso in Process.GetProcessesByName(nombreProceso))
            {
                using (proceso)
                {
                    // An InvalidOperationException skips that process. Other exceptions reach the
                    // caller, where DetenerServicio turns them into exit code 1.
                    try
                    {
                        string rutaProceso = Path.GetFullPath(proceso.MainModule.FileName);
                        if (string.Equals(rutaProceso, rutaEjecutable, StringComparison.OrdinalIgnoreCase))
                        {
                            return true;
                        }
                    }
                    catch (InvalidOperationException)
                    {
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns 0 only if the service is Running within the given seconds. A WaitForStatus
        /// timeout or an unknown service name lands in the catch and gives 1.
        /// </summary>
        private static int EsperarInicioServicio(string nombre, int segundos)
        {
            try
            {
                using (ServiceController servicio = new ServiceController(nombre))
                {
                    servicio.Refresh();

                    if (servicio.Status != ServiceControllerStatus.Running)
                    {
                        servicio.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(segundos));
                    }

                    // The status is re-read so the result reflects the state after the wait, not
                    // the cached value.
                    servicio.Refresh();
                    return servicio.Status == ServiceControllerStatus.Running ? 0 : 1;
                }
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
        }
    }
}
