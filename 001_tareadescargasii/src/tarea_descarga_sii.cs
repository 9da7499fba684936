/*
 * Runs the automatic download process as a Windows service or from a console. Starting creates and
 * starts a ServicioDescargaAutomatica, and stopping waits for it in 20-second slices. The _proceso
 * field holds the running process between start and stop.
 */
using System.ServiceProcess;

namespace tarea_descarga_sii
{
    /// <summary>
    /// Servicio para ejecutar el proceso de descarga automática del SII.
    /// </summary>
    public class tarea_descarga_sii : ServiceBase
    {
        public const string MyServiceName = "tarea_descarga_sii";
        private ServicioDescargaAutomatica _proceso = null; ///< Proceso de descarga automática

        /// <summary>
        /// Constructor de la clase.
        /// </summary>
        public tarea_descarga_sii()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Método llamado para inicializar las variables del componente.
        /// </summary>
        private void InitializeComponent()
        {
            ServiceName = MyServiceName;
        }

        /// <summary>
        /// Método llamado cuando se está liberando o cerrando el servicio.
        /// </summary>
        /// <param name="disposing">Si está en true significa que se está liberando.</param>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        /// <summary>
        /// Método invocado por el servicio al iniciar el servicio.
        /// </summary>
        /// <param name="args">Argumentos del servicio enviado por el SCM (Service Control Manager).</param>
        protected override void OnStart(string[] args)
        {
            _proceso = new ServicioDescargaAutomatica();
            _proceso.Iniciar();
        }
         
        /// <summary>
        /// Método invocado por el servicio al detener el servicio.
        /// </summary>
        protected override void OnStop()
        {
            if (_proceso != null) {
                // The loop repeats while Detener(20000) returns false, and each pass asks the
                // Service Control Manager for 20000 more milliseconds, so a long shutdown is not
                // cut off.
                while (!_proceso.Detener(20000)) {
                    RequestAdditionalTime(20000);
                }
                // Clearing the field makes a later stop call skip the wait entirely.
                _proceso = null;
            }
        }

        /// <summary>
        /// Método para iniciar el proceso en consola.
        /// </summary>
        public void IniciarEnConsola()
        {
            // No Service Control Manager supplies arguments here, so an empty array stands in for
            // them.
            OnStart(new string[] {});
        }
        
        /// <summary>
        /// Método para detener el proceso en consola.
        /// </summary>
        public void DetenerEnConsola()
        {
            if (_proceso != null) {
                // The parameterless Detener is used because a console run has no stop deadline to
                // extend.
                _proceso.Detener();
                _proceso = null;
            }
        }
    }
}
