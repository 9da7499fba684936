/*
 * Drives four embedded-browser screens (load batches, import error review, company selection and
 * download automation) through one shared sequence. Mostrar sets a bridge object as the browser's
 * ObjectForScripting, subscribes to DocumentCompleted and navigates to an HTML file in the
 * application's base directory. When that page finishes loading, the handler unsubscribes itself
 * and calls a script function in the page with JSON-serialized data. Calls made from the page land
 * on the bridge, which converts string arguments and forwards them to callbacks supplied by the
 * caller. The host classes only hold the data and callbacks they hand over; the host's callbacks
 * do all the real work.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace evteRen
{
    /// <summary>
    /// Shows the load-batch list together with the company list, keeping its own copies of both
    /// lists so that ActualizarCargas can replace the batches later and serialize them again.
    /// </summary>
    public sealed class CargasHtml
    {
        private readonly WebBrowser _browser;
        private readonly List<EmpresaItem> _empresas;
        private readonly int _empresaSeleccionada;
        private readonly List<CargaItem> _cargas;
        private readonly Action _onCambiarEmpresa;
        private readonly Action _onNuevaCarga;
        private readonly Action _onAutomatizar;
        private readonly Action<int> _onConfigurarCuentas;
        private readonly Action<int> _onGenerarComprobantes;
        private readonly Action<int> _onAbrirIvaComun;
        private readonly Action<int> _onVerErrores;
        private readonly Action<int> _onEliminarComprobantes;
        private readonly Action<int> _onBorrarMes;

        public CargasHtml(WebBrowser browser, IEnumerable<EmpresaItem> empresas, int empresaSeleccionada, IEnumerable<CargaItem> cargas, Action onCambiarEmpresa, Action onNuevaCarga, Action onAutomatizar, Action<int> onConfigurarCuentas, Action<int> onGenerarComprobantes, Action<int> onAbrirIvaComun, Action<int> onVerErrores, Action<int> onEliminarComprobantes, Action<int> onBorrarMes)
        {
            _browser = browser;
            // Copies the sequence into a new list, so later changes to the caller's collection do
            // not reach the page; null becomes an empty list, which serializes as "[]".
            _empresas = empresas == null ? new List<EmpresaItem>() : new List<EmpresaItem>(empresas);
            _empresaSeleccionada = empresaSeleccionada;
            _cargas = cargas == null ? new List<CargaItem>() : new List<CargaItem>(cargas);
            _onCambiarEmpresa = onCambiarEmpresa;
            _onNuevaCarga = onNuevaCarga;
            _onAutomatizar = onAutomatizar;
            _onConfigurarCuentas = onConfigurarCuentas;
            _onGenerarComprobantes = onGenerarComprobantes;
            _onAbrirIvaComun = onAbrirIvaComun;
            _onVerErrores = onVerErrores;
            _onEliminarComprobantes = onEliminarComprobantes;
            _onBorrarMes = onBorrarMes;
        }

        public void Mostrar()
        {
            // The selected company id is handed to the bridge as the int value it has at this
            // moment.
            _browser.ObjectForScripting = new CargasBridge(_onCambiarEmpresa, _onNuevaCarga, _onAutomatizar, _onConfigurarCuentas, _onGenerarComprobantes, _onAbrirIvaComun, _onVerErrores, _onEliminarComprobantes, _onBorrarMes, _empresaSeleccionada);
            var ruta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cargas.html");
            // Subscribes before Navigate so that the completion of this navigation cannot be
            // missed.
            _browser.DocumentCompleted += Browser_DocumentCompleted;
            _browser.Navigate(ruta);
        }

        /// <summary>
        /// Replaces the stored batches and, if a document exists, pushes them to the page's
        /// cargarCargas function. If it is called before the handler has run, only the stored list
        /// changes, and the handler later sends that list inside cargarDatos.
        /// </summary>
        public void ActualizarCargas(IEnumerable<CargaItem> cargas)
        {
            // Clear runs before the null check, so passing null empties the list and a loaded page
            // receives "[]".
            _cargas.Clear();
            if (cargas != null) _cargas.AddRange(cargas);
            if (_browser.Document != null)
            {
                var cargasJson = JsonConvert.SerializeObject(_cargas);
                _browser.Document.InvokeScript("cargarCargas", new object[] { cargasJson });
            }
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // DocumentCompleted also fires for frames inside the page; comparing against the
            // browser's top-level Url skips those events so the data is sent only once the main
            // document is done.
            if (e.Url != _browser.Url) return;
            // Unsubscribing makes the handler run once, so a later navigation in the same browser
            // does not send this screen's data to another page.
            _browser.DocumentCompleted -= Browser_DocumentCompleted;

            var empresasJson = JsonConvert.SerializeObject(_empresas);
            var cargasJson = JsonConvert.SerializeObject(_cargas);
            // Argument order is companies JSON, selected id as a string, then batches JSON; the
            // script receives them positionally.
            _browser.Document.InvokeScript("cargarDatos", new object[] { empresasJson, _empresaSeleccionada.ToString(), cargasJson });
        }
    }

    /// <summary>
    /// Error review screen; the details are serialized once, in the constructor, so the first page
    /// load and the bridge's LeerDetallesIniciales both return that same snapshot.
    /// </summary>
    public sealed class ErroresImportadorHtml
    {
        private readonly WebBrowser _browser;
        private readonly string _empresa;
        private readonly string _periodo;
        private readonly string _libro;
        private readonly string _detallesJson;
        private readonly Func<string> _leerDetalles;
        private readonly Func<int, string, string, string> _guardarDetalle;
        private readonly Action _volver;

        public ErroresImportadorHtml(WebBrowser browser, string empresa, string periodo, string libro, IEnumerable<DetalleErrorImportadorItem> detalles, Func<string> leerDetalles, Func<int, string, string, string> guardarDetalle, Action volver)
        {
            _browser = browser;
            _empresa = empresa ?? string.Empty;
            _periodo = periodo ?? string.Empty;
            _libro = libro ?? string.Empty;
            // A null sequence is serialized as an empty list, giving "[]".
            _detallesJson = JsonConvert.SerializeObject(detalles ?? new List<DetalleErrorImportadorItem>());
            _leerDetalles = leerDetalles;
            _guardarDetalle = guardarDetalle;
            _volver = volver;
        }

        public void Mostrar()
        {
            _browser.ObjectForScripting = new ErroresImportadorBridge(_empresa, _periodo, _libro, _detallesJson, _leerDetalles, _guardarDetalle, _volver);
            _browser.DocumentCompleted += Browser_DocumentCompleted;
            _browser.Navigate(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "errores_importador.html"));
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // Unlike the other screens, this handler also returns when Document is null, which
            // keeps it subscribed for a later event.
            if (e.Url != _browser.Url || _browser.Document == null) return;

            _browser.DocumentCompleted -= Browser_DocumentCompleted;
            _browser.Document.InvokeScript("cargarDatos", new object[] { _detallesJson });
        }
    }

    /// <summary>
    /// Object the error page calls: it exposes the header strings as properties, returns the
    /// initial snapshot, and forwards refresh, save and back actions to the host's delegates.
    /// </summary>
    [ComVisible(true)]
    public sealed class ErroresImportadorBridge
    {
        private readonly string _empresa;
        private readonly string _periodo;
        private readonly string _libro;
        private readonly string _detallesJson;
        private readonly Func<string> _leerDetalles;
        private readonly Func<int, string, string, string> _guardarDetalle;
        private readonly Action _volver;

        public ErroresImportadorBridge(string empresa, string periodo, string libro, string detallesJson, Func<string> leerDetalles, Func<int, string, string, string> guardarDetalle, Action volver)
        {
            _empresa = empresa;
            _periodo = periodo;
            _libro = libro;
            _detallesJson = detallesJson;
            _leerDetalles = leerDetalles;
            _guardarDetalle = guardarDetalle;
            _volver = volver;
        }

        public string Empresa { get { return _empresa; } }
        public string Periodo { get { return _periodo; } }
        public string Libro { get { return _libro; } }

        public string LeerDetallesIniciales()
        {
            return _detallesJson;
        }

        /// <summary>
        /// Calls the host on every request, so the result reflects saves made since load, unlike
        /// LeerDetallesIniciales.
        /// </summary>
        public string LeerDetallesActualizados()
        {
            return _leerDetalles();
        }

        /// <summary>
        /// Returns a message string to the page: a fixed text when idDetalle is not an integer (for
        /// example "12a"), otherwise the host's result, with null mapped to "".
        /// </summary>
        public string GuardarDetalleError(string idDetalle, string neto, string total)
        {
            int id;
            if (!int.TryParse(idDetalle, out id))
                return "Identificador de detalle no válido.";
            return _guardarDetalle(id, neto, total) ?? string.Empty;
        }

        public void Volver()
        {
            _volver();
        }
    }

    [ComVisible(true)]
    public sealed class SeleccionEmpresaBridge
    {
        private readonly Action<int> _onSeleccionarEmpresa;
        private readonly Action _onVolver;

        public SeleccionEmpresaBridge(Action<int> onSeleccionarEmpresa, Action onVolver)
        {
            _onSeleccionarEmpresa = onSeleccionarEmpresa;
            _onVolver = onVolver;
        }

        /// <summary>
        /// A non-numeric id is dropped without calling anything; "7" calls the callback with 7.
        /// </summary>
        public void SeleccionarEmpresa(string id)
        {
            int idEmpresa;
            if (int.TryParse(id, out idEmpresa))
                _onSeleccionarEmpresa(idEmpresa);
        }

        public void Volver()
        {
            _onVolver();
        }
    }

    /// <summary>
    /// Company selection screen; it copies the companies and sends them with the current selection
    /// once the page loads.
    /// </summary>
    public sealed class SeleccionEmpresaHtml
    {
        private readonly WebBrowser _browser;
        private readonly List<EmpresaItem> _empresas;
        private readonly int _empresaSeleccionada;
        private readonly Action<int> _onSeleccionarEmpresa;
        private readonly Action _onVolver;

        public SeleccionEmpresaHtml(WebBrowser browser, IEnumerable<EmpresaItem> empresas, int empresaSeleccionada, Action<int> onSeleccionarEmpresa, Action onVolver)
        {
            _browser = browser;
            _empresas = empresas == null ? new List<EmpresaItem>() : new List<EmpresaItem>(empresas);
            _empresaSeleccionada = empresaSeleccionada;
            _onSeleccionarEmpresa = onSeleccionarEmpresa;
            _onVolver = onVolver;
        }

        public void Mostrar()
        {
            _browser.ObjectForScripting = new SeleccionEmpresaBridge(_onSeleccionarEmpresa, _onVolver);
            var ruta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seleccion_empresa.html");
            _browser.DocumentCompleted += Browser_DocumentCompleted;
            _browser.Navigate(ruta);
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            if (e.Url != _browser.Url) return;
            _browser.DocumentCompleted -= Browser_DocumentCompleted;

            var empresasJson = JsonConvert.SerializeObject(_empresas);
            // Sends two arguments, the companies as a JSON array and the selected id as a string,
            // to the page's cargarEmpresas function.
            _browser.Document.InvokeScript("cargarEmpresas", new object[] { empresasJson, _empresaSeleccionada.ToString() });
        }
    }


    /// <summary>
    /// Object the automation settings page calls: saves are rebuilt into typed values, and account
    /// search results are returned to the page as JSON strings.
    /// </summary>
    [ComVisible(true)]
    public sealed class AutomatizacionDescargaBridge
    {
        private readonly Action _onVolver;
        private readonly Func<bool, string, CuentasDefectoItem, string> _onGuardar;
        private readonly Func<string, string, List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<string, CuentaPlanItem> _onValidarCuenta;
        private readonly Action _onVerLog;
        private readonly Action _onCambiarEmpresa;
        private readonly Action _onNuevaCarga;

        public AutomatizacionDescargaBridge(
            Action onVolver,
            Func<bool, string, CuentasDefectoItem, string> onGuardar,
            Func<string, string, List<CuentaPlanItem>> onBuscarCuentas,
            Func<string, CuentaPlanItem> onValidarCuenta,
            Action onVerLog,
            Action onCambiarEmpresa,
            Action onNuevaCarga)
        {
            _onVolver = onVolver;
            _onGuardar = onGuardar;
            _onBuscarCuentas = onBuscarCuentas;
            _onValidarCuenta = onValidarCuenta;
            _onVerLog = onVerLog;
            _onCambiarEmpresa = onCambiarEmpresa;
            _onNuevaCarga = onNuevaCarga;
        }

        /// <summary>
        /// activa counts as true only for "S" in any case ("s" also works), while "N" or null give
        /// false; the four account codes are packed into one CuentasDefectoItem, hora goes through
        /// unchanged, and the host's result string returns to the page.
        /// </summary>
        public string Guardar(string activa, string hora, string compra, string retencion, string ventaAfecta, string ventaExenta)
        {
            var cuentas = new CuentasDefectoItem { Compra = compra, Retencion = retencion, VentaAfecta = ventaAfecta, VentaExenta = ventaExenta };
            return _onGuardar(string.Equals(activa, "S", StringComparison.OrdinalIgnoreCase), hora, cuentas);
        }

        public string BuscarCuentas(string codigo, string nombre)
        {
            // The host's list is serialized to a JSON array; a null result serializes as "null".
            return JsonConvert.SerializeObject(_onBuscarCuentas(codigo, nombre));
        }

        public string ValidarCuenta(string codigo)
        {
            // Returns the single account as a JSON object, or "null" when the host returns null.
            return JsonConvert.SerializeObject(_onValidarCuenta(codigo));
        }

        public void VerLog()
        {
            _onVerLog();
        }

        public void Volver()
        {
            _onVolver();
        }

        public void CambiarEmpresa()
        {
            _onCambiarEmpresa();
        }

        public void NuevaCarga()
        {
            _onNuevaCarga();
        }
    }

    /// <summary>
    /// Automation settings screen for one company, showing connection names, the scheduled task and
    /// default accounts.
    /// </summary>
    public sealed class AutomatizacionDescargaHtml
    {
        private readonly WebBrowser _browser;
        private readonly string _empresa;
        private readonly int _idEmpresa;
        private readonly string _servidor;
        private readonly string _baseDatos;
        private readonly TareaDescargaItem _tarea;
        private readonly CuentasDefectoItem _cuentas;
        private readonly Action _onVolver;
        private readonly Func<bool, string, CuentasDefectoItem, string> _onGuardar;
        private readonly Func<string, string, List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<string, CuentaPlanItem> _onValidarCuenta;
        private readonly Action _onVerLog;
        private readonly Action _onCambiarEmpresa;
        private readonly Action _onNuevaCarga;

        public AutomatizacionDescargaHtml(
            WebBrowser browser,
            string empresa,
            int idEmpresa,
            string servidor,
            string baseDatos,
            TareaDescargaItem tarea,
            CuentasDefectoItem cuentas,
            Action onVolver,
            Func<bool, string, CuentasDefectoItem, string> onGuardar,
            Func<string, string, List<CuentaPlanItem>> onBuscarCuentas,
            Func<string, CuentaPlanItem> onValidarCuenta,
            Action onVerLog,
            Action onCambiarEmpresa,
            Action onNuevaCarga)
        {
            _browser = browser;
            _empresa = empresa ?? string.Empty;
            _idEmpresa = idEmpresa;
            _servidor = servidor ?? string.Empty;
            _baseDatos = baseDatos ?? string.Empty;
            // When no task is supplied, the page gets a default with Existe and Activa false and
            // HoraEjecucion "09:00".
            _tarea = tarea ?? new TareaDescargaItem { Existe = false, Activa = false, HoraEjecucion = "09:00" };
            // A null accounts object becomes an empty item, so the page always receives a JSON
            // object rather than "null".
            _cuentas = cuentas ?? new CuentasDefectoItem();
            _onVolver = onVolver;
            _onGuardar = onGuardar;
            _onBuscarCuentas = onBuscarCuentas;
            _onValidarCuenta = onValidarCuenta;
            _onVerLog = onVerLog;
            _onCambiarEmpresa = onCambiarEmpresa;
            _onNuevaCarga = onNuevaCarga;
        }

        public void Mostrar()
        {
            _browser.ObjectForScripting = new AutomatizacionDescargaBridge(_onVolver, _onGuardar, _onBuscarCuentas, _onValidarCuenta, _onVerLog, _onCambiarEmpresa, _onNuevaCarga);
            var ruta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "automatizacion_descarga.html");
            _browser.DocumentCompleted += Browser_DocumentCompleted;
            _browser.Navigate(ruta);
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            if (e.Url != _browser.Url) return;
            _browser.DocumentCompleted -= Browser_DocumentCompleted;
            // Six positional arguments: company name, id as a string, server, database, then the
            // task and the accounts as JSON objects.
            _browser.Document.InvokeScript("cargarDatos", new object[]
            {
                _empresa,
                _idEmpresa.ToString(),
                _servidor,
                _baseDatos,
                JsonConvert.SerializeObject(_tarea),
                JsonConvert.SerializeObject(_cuentas)
            });
        }
    }
}
