/*
 * Shows a window that polls one service every 1.5 seconds, shows its state in Spanish with a
 * colour, and enables buttons according to that state. Start, stop and restart run on a
 * BackgroundWorker so the window stays responsive while DetenerServicio waits up to 30 minutes.
 * The worker calls the Program methods with a service path built from this tool's own folder, and
 * the returned codes are turned into a message and colour on completion. Restart is a full stop
 * followed by a start, and the start runs only if the stop succeeded.
 */
using System;
using System.Drawing;
using System.IO;
using System.ComponentModel;
using System.ServiceProcess;
using System.Windows.Forms;

namespace control_servicio
{
    internal sealed class FormularioServicio : Form
    {
        /// <summary>
        /// The service name is used both for control and for the registry lookup of its ImagePath.
        /// </summary>
        private const string NombreServicio = "tarea_descarga_sii";
        /// <summary>
        /// Maximum stop wait in seconds: 1800 s is 30 minutes, the limit named in the PARAR
        /// confirmation text.
        /// </summary>
        private const int TiempoMaximoDetencion = 1800;
        /// <summary>
        /// Maximum start wait in seconds: 180 s, or 3 minutes.
        /// </summary>
        private const int TiempoMaximoInicio = 180;
        private readonly Label _estado;
        private readonly Label _mensaje;
        private readonly Button _ejecutar;
        private readonly Button _reiniciar;
        private readonly Button _parar;
        private readonly Timer _temporizador;
        private readonly BackgroundWorker _trabajo;
        /// <summary>
        /// Last state read by polling. It is null when the service is missing or could not be
        /// queried, and it alone decides which buttons ActualizarBotones enables.
        /// </summary>
        private ServiceControllerStatus? _ultimoEstado;

        public FormularioServicio()
        {
            Text = "Control del servicio de descargas";
            StartPosition = FormStartPosition.CenterScreen;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = true;
            ClientSize = new Size(590, 250);
            BackColor = Color.White;
            Font = new Font("Segoe UI", 10F, FontStyle.Regular);

            Label titulo = new Label();
            titulo.Text = "Servicio de descargas SII";
            titulo.Font = new Font("Segoe UI", 16F, FontStyle.Bold);
            titulo.ForeColor = Color.FromArgb(37, 55, 45);
            titulo.Location = new Point(24, 18);
            titulo.Size = new Size(530, 34);
            Controls.Add(titulo);

            _estado = new Label();
            _estado.Text = "Estado actual: consultando...";
            _estado.Font = new Font("Segoe UI", 12F, FontStyle.Bold);
            _estado.Location = new Point(24, 69);
            _estado.Size = new Size(530, 32);
            Controls.Add(_estado);

            _mensaje = new Label();
            _mensaje.Text = "Seleccione una acción. Si hay una descarga activa, PARAR esperará a que termine.";
            _mensaje.ForeColor = Color.FromArgb(71, 84, 103);
            _mensaje.Location = new Point(24, 108);
            _mensaje.Size = new Size(530, 48);
            Controls.Add(_mensaje);

            _ejecutar = CrearBoton("EJECUTAR", new Point(24, 178), Color.FromArgb(57, 133, 27));
            _reiniciar = CrearBoton("REINICIAR", new Point(205, 178), Color.FromArgb(37, 99, 166));
            _parar = CrearBoton("PARAR", new Point(386, 178), Color.FromArgb(148, 98, 0));
            Controls.Add(_ejecutar);
            Controls.Add(_reiniciar);
            Controls.Add(_parar);

            // EJECUTAR starts at once, while REINICIAR and PARAR first ask for confirmation.
            _ejecutar.Click += delegate { IniciarAccion(AccionServicio.Ejecutar); };
            _reiniciar.Click += delegate { ConfirmarYIniciar(AccionServicio.Reiniciar); };
            _parar.Click += delegate { ConfirmarYIniciar(AccionServicio.Parar); };

            _trabajo = new BackgroundWorker();
            _trabajo.DoWork += Trabajo_DoWork;
            _trabajo.RunWorkerCompleted += Trabajo_Completado;

            // This is the Windows Forms timer, so Tick runs on the UI thread and can update the
            // labels directly.
            _temporizador = new Timer();
            _temporizador.Interval = 1500;
            _temporizador.Tick += delegate { ActualizarEstado(); };
            _temporizador.Start();
            // Queries once right away so the state label does not wait for the first 1.5 s tick.
            ActualizarEstado();
        }

        private static Button CrearBoton(string texto, Point ubicacion, Color fondo)
        {
            Button boton = new Button();
            boton.Text = texto;
            boton.Location = ubicacion;
            boton.Size = new Size(160, 42);
            boton.BackColor = fondo;
            boton.ForeColor = Color.White;
            boton.FlatStyle = FlatStyle.Flat;
            boton.FlatAppearance.BorderColor = fondo;
            boton.FlatAppearance.BorderSize = 1;
            boton.Cursor = Cursors.Hand;
            return boton;
        }

        /// <summary>
        /// Only a Yes answer starts the action. PARAR warns about the wait for an active download.
        /// </summary>
        private void ConfirmarYIniciar(AccionServicio accion)
        {
            string pregunta = accion == AccionServicio.Parar
                ? "Se detendrá el servicio. Si hay una descarga activa, esperará a que termine (hasta 30 minutos). ¿Desea continuar?"
                : "Se reiniciará el servicio de descargas. ¿Desea continuar?";
            if (MessageBox.Show(pregunta, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
                IniciarAccion(accion);
        }

        /// <summary>
        /// The IsBusy check ignores a second request while one is running. The buttons stay
        /// disabled until Trabajo_Completado runs.
        /// </summary>
        private void IniciarAccion(AccionServicio accion)
        {
            if (_trabajo.IsBusy) return;
            _mensaje.Text = "Ejecutando la acción solicitada...";
            _mensaje.ForeColor = Color.FromArgb(32, 90, 145);
            BloquearBotones(true);
            _trabajo.RunWorkerAsync(accion);
        }

        /// <summary>
        /// Runs on a worker thread. Exceptions are turned into a failed ResultadoOperacion, so the
        /// completion handler usually gets a result rather than an error.
        /// </summary>
        private void Trabajo_DoWork(object sender, DoWorkEventArgs e)
        {
            try { e.Result = EjecutarAccion((AccionServicio)e.Argument); }
            catch (Exception exception)
            {
                e.Result = new ResultadoOperacion
                {
                    Correcto = false,
                    Mensaje = "No se pudo controlar el servicio. Ejecute esta herramienta como administrador. " + exception.Message
                };
            }
        }

        /// <summary>
        /// For Reiniciar the stop runs first with the 30-minute limit. A non-zero stop code is
        /// reported as "detener para reiniciar", and the start is not attempted.
        /// </summary>
        private static ResultadoOperacion EjecutarAccion(AccionServicio accion)
        {
            string ruta = RutaEjecutableServicio();
            if (accion == AccionServicio.Ejecutar)
                return TraducirResultado(Program.IniciarServicio(NombreServicio, ruta, TiempoMaximoInicio), "iniciar");

            int detener = Program.DetenerServicio(NombreServicio, ruta, TiempoMaximoDetencion);
            if (accion == AccionServicio.Parar)
                return TraducirResultado(detener, "detener");
            if (detener != 0) return TraducirResultado(detener, "detener para reiniciar");
            return TraducirResultado(Program.IniciarServicio(NombreServicio, ruta, TiempoMaximoInicio), "reiniciar");
        }

        /// <summary>
        /// The service executable is expected in a sibling folder. For example, a tool in
        /// C:\app\control-servicio\ resolves to C:\app\tarea_descarga_sii\tarea_descarga_sii.exe,
        /// with GetFullPath removing the "..".
        /// </summary>
        private static string RutaEjecutableServicio()
        {
            return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                @"..\tarea_descarga_sii\tarea_descarga_sii.exe"));
        }

        /// <summary>
        /// Codes follow Program's convention. Code 1 and any unknown code produce the generic
        /// message with the action inserted, for example "No se pudo detener el servicio...".
        /// </summary>
        private static ResultadoOperacion TraducirResultado(int codigo, string accion)
        {
            if (codigo == 0) return new ResultadoOperacion { Correcto = true, Mensaje = "Servicio " + accion + " correctamente." };
            if (codigo == 2) return new ResultadoOperacion { Correcto = false, Mensaje = "El servicio de descargas no está instalado." };
            if (codigo == 3) return new ResultadoOperacion { Correcto = false, Mensaje = "El servicio no completó la acción dentro del tiempo de espera." };
            if (codigo == 4) return new ResultadoOperacion { Correcto = false, Mensaje = "El servicio está registrado en otra carpeta; no se modificó." };
            if (codigo == 5) return new ResultadoOperacion { Correcto = false, Mensaje = "Hay un proceso de descargas activo aunque el servicio no está registrado." };
            return new ResultadoOperacion { Correcto = false, Mensaje = "No se pudo " + accion + " el servicio. Ejecute esta herramienta como administrador." };
        }

        /// <summary>
        /// Runs on the UI thread after the worker. All buttons are re-enabled first, then
        /// ActualizarEstado narrows them to those valid for the fresh state.
        /// </summary>
        private void Trabajo_Completado(object sender, RunWorkerCompletedEventArgs e)
        {
            BloquearBotones(false);
            if (e.Error != null)
            {
                _mensaje.Text = "No se pudo completar la acción. Ejecute esta herramienta como administrador. " + e.Error.Message;
                _mensaje.ForeColor = Color.FromArgb(196, 61, 54);
            }
            else
            {
                ResultadoOperacion resultado = (ResultadoOperacion)e.Result;
                _mensaje.Text = resultado.Mensaje;
                _mensaje.ForeColor = resultado.Correcto ? Color.FromArgb(45, 109, 22) : Color.FromArgb(196, 61, 54);
            }
            ActualizarEstado();
        }

        /// <summary>
        /// Called by the timer, the constructor and the completion handler. Reading a service that
        /// does not exist raises InvalidOperationException, which is shown as not installed.
        /// </summary>
        private void ActualizarEstado()
        {
            try
            {
                using (ServiceController controlador = new ServiceController(NombreServicio))
                {
                    controlador.Refresh();
                    _ultimoEstado = controlador.Status;
                    _estado.Text = "Estado actual: " + TextoEstado(controlador.Status);
                    _estado.ForeColor = ColorEstado(controlador.Status);
                }
            }
            catch (InvalidOperationException)
            {
                _ultimoEstado = null;
                _estado.Text = "Estado actual: servicio no instalado";
                _estado.ForeColor = Color.FromArgb(196, 61, 54);
            }
            catch (Exception exception)
            {
                _ultimoEstado = null;
                _estado.Text = "Estado actual: no disponible";
                _estado.ForeColor = Color.FromArgb(196, 61, 54);
                // While an action runs, query errors change only the state label, so the progress
                // or result message is not overwritten.
                if (!_trabajo.IsBusy)
                {
                    _mensaje.Text = "No se pudo consultar el servicio. Ejecute esta herramienta como administrador. " + exception.Message;
                    _mensaje.ForeColor = Color.FromArgb(196, 61, 54);
                }
            }
            ActualizarBotones();
        }

        /// <summary>
        /// EJECUTAR is enabled whenever the state is not Running, including when it is unknown.
        /// REINICIAR needs any known state, and PARAR needs Running or Paused. Because the timer
        /// keeps ticking during an action, IsBusy keeps all three disabled until the worker
        /// finishes.
        /// </summary>
        private void ActualizarBotones()
        {
            bool ocupado = _trabajo.IsBusy;
            _ejecutar.Enabled = !ocupado && _ultimoEstado != ServiceControllerStatus.Running;
            _reiniciar.Enabled = !ocupado && _ultimoEstado.HasValue;
            _parar.Enabled = !ocupado && (_ultimoEstado == ServiceControllerStatus.Running || _ultimoEstado == ServiceControllerStatus.Paused);
        }

        /// <summary>
        /// Enables or disables all three buttons with no regard for state. ActualizarBotones sets
        /// the state-based rules afterwards.
        /// </summary>
        private void BloquearBotones(bool bloquear)
        {
            _ejecutar.Enabled = !bloquear;
            _reiniciar.Enabled = !bloquear;
            _parar.Enabled = !bloquear;
        }

        /// <summary>
        /// Any state not listed, which cannot come from polling, is shown as DESCONOCIDO.
        /// </summary>
        private static string TextoEstado(ServiceControllerStatus estado)
        {
            switch (estado)
            {
                case ServiceControllerStatus.Running: return "EN EJECUCIÓN";
                case ServiceControllerStatus.Stopped: return "DETENIDO";
                case ServiceControllerStatus.StartPending: return "INICIANDO";
                case ServiceControllerStatus.StopPending: return "DETENIENDO";
                case ServiceControllerStatus.Paused: return "PAUSADO";
                case ServiceControllerStatus.PausePending: return "PAUSANDO";
                case ServiceControllerStatus.ContinuePending: return "REANUDANDO";
                default: return "DESCONOCIDO";
            }
        }

        /// <summary>
        /// Green for Running, red for Stopped, and amber for every pending or paused state.
        /// </summary>
        private static Color ColorEstado(ServiceControllerStatus estado)
        {
            if (estado == ServiceControllerStatus.Running) return Color.FromArgb(45, 109, 22);
            if (estado == ServiceControllerStatus.Stopped) return Color.FromArgb(196, 61, 54);
            return Color.FromArgb(148, 98, 0);
        }

        /// <summary>
        /// Carries the outcome from the worker to the UI thread through e.Result.
        /// </summary>
        private sealed class ResultadoOperacion
        {
            public bool Correcto { get; set; }
            public string Mensaje { get; set; }
        }

        /// <summary>
        /// Passed as the worker argument and unboxed in Trabajo_DoWork.
        /// </summary>
        private enum AccionServicio { Ejecutar, Reiniciar, Parar }
    }
}
