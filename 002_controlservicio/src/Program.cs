/*
 * Runs either a Windows Forms window for one service or, when given arguments, a command-line mode
 * whose result is the process exit code. The stop and start routines first read the executable
 * path registered for the service in the registry, compare it with an expected path, and act only
 * when the two match. Exit codes are 0 for success; 1 for bad arguments, a service that refuses to
 * stop, or any exception; 2 when the service is not registered; 3 on timeout; 4 on a path
 * mismatch; and 5 when the service is not registered but its executable is still running. The form
 * calls DetenerServicio and IniciarServicio directly and turns these same codes into messages.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Threading;
using System.ServiceProcess;
using System.Windows.Forms;
using Microsoft.Win32;

namespace control_servicio
{
    static class Program
    {
        /// <summary>
        /// Windows Forms and its message boxes need a single-threaded apartment on the main thread.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            // With no arguments the window opens, and 0 is returned once it closes. Any argument
            // selects a command-line mode instead.
            if (args == null || args.Length == 0)
            {
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                Application.Run(new FormularioServicio());
                return 0;
            }

            if (string.Equals(args[0], "--detener-servicio", StringComparison.OrdinalIgnoreCase))
            {
                int segundos;
                // Expects exactly four arguments: the switch, service name, expected executable
                // path and seconds, for example "--detener-servicio svc C:\app\svc.exe 60".
                // Seconds are parsed with the invariant culture and must be at least 1; otherwise
                // the exit code is 1.
                if (args.Length != 4 || !int.TryParse(args[3], NumberStyles.Integer, CultureInfo.InvariantCulture, out segundos) || segundos < 1) return 1;
                return DetenerServicio(args[1], args[2], segundos);
            }

            if (string.Equals(args[0], "--esperar-inicio", StringComparison.OrdinalIgnoreCase))
            {
                int segundos;
                // Takes only the service name and seconds, and does no path check.
                if (args.Length != 3 || !int.TryParse(args[2], NumberStyles.Integer, CultureInfo.InvariantCulture, out segundos) || segundos < 1) return 1;
                return EsperarInicioServicio(args[1], segundos);
            }

            // An unknown first argument also gives exit code 1.
            return 1;
        }

        internal static int DetenerServicio(string nombre, string rutaEjecutableEsperada, int segundos)
        {
            // One deadline, taken before the registry checks, covers both waiting phases: the
            // service reaching Stopped and its process exiting. The whole call therefore lasts
            // about segundos plus one 500 ms sleep.
            DateTime limite = DateTime.UtcNow.AddSeconds(segundos);
            try
            {
                // The registered path is also passed through GetFullPath, so both sides are
                // compared in the same normalized form, ignoring case.
                rutaEjecutableEsperada = Path.GetFullPath(rutaEjecutableEsperada);
                string rutaRegistrada = ObtenerRutaEjecutableServicio(nombre);
                if (string.IsNullOrEmpty(rutaRegistrada))
                {
                    // With no registry key the service is not installed, but a process may still
                    // be running from the expected path. That case returns 5 instead of 2.
                    return ProcesoSigueUsandoRuta(rutaEjecutableEsperada) ? 5 : 2;
                }
                // A service registered to another folder is left untouched.
                if (!string.Equals(rutaRegistrada, rutaEjecutableEsperada, StringComparison.OrdinalIgnoreCase)) return 4;

                using (ServiceController controlador = new ServiceController(nombre))
                {
                    bool solicitado = false;
                    bool detenido = false;
                    // Polls every 500 ms. Stop is requested only once, and only while the state is
                    // not one of the pending states. A service in StartPending, for example, is
                    // first allowed to reach Running and is then stopped on a later pass.
                    while (DateTime.UtcNow < limite)
                    {
                        controlador.Refresh();
                        ServiceControllerStatus estado = controlador.Status;
                        if (estado == ServiceControllerStatus.Stopped)
                        {
                            detenido = true;
                            break;
                        }
                        if (estado != ServiceControllerStatus.StartPending &&
                            estado != ServiceControllerStatus.StopPending &&
                            estado != ServiceControllerStatus.ContinuePending &&
                            estado != ServiceControllerStatus.PausePending &&
                            !solicitado)
                        {
                            // A service that reports it cannot stop gives 1 without any stop
                            // attempt.
                            if (!controlador.CanStop) return 1;
                            controlador.Stop();
                            solicitado = true;
                        }
                        Thread.Sleep(500);
                    }
                    // The deadline passed without the service ever reaching Stopped.
                    if (!detenido) return 3;
                }

                while (DateTime.UtcNow < limite && ProcesoSigueUsandoRuta(rutaEjecutableEsperada)) Thread.Sleep(500);
                // Reaching Stopped alone is not success: the preceding loop also waits, under the
                // same deadline, until no process runs from the expected path, and a process still
                // found here gives 3.
                return ProcesoSigueUsandoRuta(rutaEjecutableEsperada) ? 3 : 0;
            }
            catch (Exception exception)
            {
                // Errors such as denied access or a failed stop request are written to stderr and
                // mapped to 1.
                Console.Error.WriteLine(exception.Message);
                return 1;
            }
        }

        /// <summary>
        /// Returns null only when the service's registry key is absent, and throws when ImagePath
        /// is empty. Otherwise it returns just the executable part of ImagePath, without arguments.
        /// </summary>
        private static string ObtenerRutaEjecutableServicio(string nombre)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services\" + nombre))
            {
                if (key == null) return null;
                string valor = Convert.ToString(key.GetValue("ImagePath"));
                if (string.IsNullOrWhiteSpace(valor)) throw new InvalidOperationException("El servicio no tiene ImagePath configurado.");
                // ImagePath may contain environment variables such as %SystemRoot%, which are
                // expanded before parsing.
                valor = Environment.ExpandEnvironmentVariables(valor.Trim());
                // For a quoted path, only the text inside the first pair of quotes is kept. For
                // example, "\"C:\A B\s.exe\" -x" becomes C:\A B\s.exe.
                if (valor.StartsWith("\"", StringComparison.Ordinal))
                {
                    int fin = valor.IndexOf('"', 1);
                    if (fin < 0) throw new InvalidOperationException("La ruta ImagePath del servicio no es válida.");
                    valor = valor.Substring(1, fin - 1);
                }
                else
                {
                    // For an unquoted path, everything after the first ".exe" is cut off. For
                    // example, C:\s\s.exe -x becomes C:\s\s.exe, and a value without ".exe" is
                    // kept whole.
                    int fin = valor.IndexOf(".exe", StringComparison.OrdinalIgnoreCase);
                    if (fin >= 0) valor = valor.Substring(0, fin + 4);
                }
                return Path.GetFullPath(valor.Trim());
            }
        }

        /// <summary>
        /// Finds processes by file name without extension, then confirms each match by comparing
        /// the full path of its main module, ignoring case.
        /// </summary>
        private static bool ProcesoSigueUsandoRuta(string rutaEjecutable)
        {
            string nombre = Path.GetFileNameWithoutExtension(rutaEjecutable);
            foreach (Process proceso in Process.GetProcessesByName(nombre))
            {
                using (proceso)
                {
                    // Only InvalidOperationException is swallowed here; any other exception from
                    // reading the module reaches the caller's catch.
                    try
                    {
                        string rutaProceso = Path.GetFullPath(proceso.MainModule.FileName);
                        if (string.Equals(rutaProceso, rutaEjecutable, StringComparison.OrdinalIgnoreCase)) return true;
                    }
                    catch (InvalidOperationException)
                    {
                        // El proceso terminó mientras se verificaba.
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Does no path check. It waits up to segundos for Running, and a timeout or a missing
        /// service lands in the catch and gives 1.
        /// </summary>
        internal static int EsperarInicioServicio(string nombre, int segundos)
        {
            try
            {
                using (ServiceController controlador = new ServiceController(nombre))
                {
                    controlador.Refresh();
                    if (controlador.Status != ServiceControllerStatus.Running)
                        controlador.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(segundos));
                    controlador.Refresh();
                    return controlador.Status == ServiceControllerStatus.Running ? 0 : 1;
                }
            }
            catch (Exception exception)
            {
                Console.Error.WriteLine(exception.Message);
                return 1;
            }
        }

        /// <summary>
        /// Applies the same path checks as DetenerServicio (codes 2 and 4). It then brings the
        /// service from whatever state it is in to Running.
        /// </summary>
        internal static int IniciarServicio(string nombre, string rutaEjecutableEsperada, int segundos)
        {
            try
            {
                rutaEjecutableEsperada = Path.GetFullPath(rutaEjecutableEsperada);
                string rutaRegistrada = ObtenerRutaEjecutableServicio(nombre);
                if (string.IsNullOrEmpty(rutaRegistrada)) return 2;
                if (!string.Equals(rutaRegistrada, rutaEjecutableEsperada, StringComparison.OrdinalIgnoreCase)) return 4;

                using (ServiceController controlador = new ServiceController(nombre))
                {
                    controlador.Refresh();
                    ServiceControllerStatus estado = controlador.Status;
                    if (estado == ServiceControllerStatus.Running) return 0;
                    // A service that is already starting or resuming is only waited on, with no
                    // new command sent.
                    if (estado == ServiceControllerStatus.StartPending || estado == ServiceControllerStatus.ContinuePending)
                    {
                        controlador.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(segundos));
                        return controlador.Status == ServiceControllerStatus.Running ? 0 : 3;
                    }
                    // A pause in progress is first allowed to finish, so the Paused branch below
                    // can resume it.
                    if (estado == ServiceControllerStatus.PausePending)
                    {
                        controlador.WaitForStatus(ServiceControllerStatus.Paused, TimeSpan.FromSeconds(segundos));
                        controlador.Refresh();
                        estado = controlador.Status;
                    }
                    // A paused service is resumed with Continue. A stopping service is waited on
                    // until Stopped, so the Start below can run.
                    if (estado == ServiceControllerStatus.Paused) controlador.Continue();
                    else if (estado == ServiceControllerStatus.StopPending)
                        controlador.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(segundos));

                    controlador.Refresh();
                    // Start is issued only if the fresh state is Stopped. Every path then waits
                    // for Running and returns 3 if it is not reached.
                    if (controlador.Status == ServiceControllerStatus.Stopped) controlador.Start();
                    controlador.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(segundos));
                    controlador.Refresh();
                    return controlador.Status == ServiceControllerStatus.Running ? 0 : 3;
                }
            }
            catch (System.ServiceProcess.TimeoutException)
            {
                // A wait above that ran out of time is the timeout code.
                return 3;
            }
            catch (Exception exception)
            {
                Console.Error.WriteLine(exception.Message);
                return 1;
            }
        }
    }
}
