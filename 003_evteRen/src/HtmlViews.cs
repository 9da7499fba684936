/*
 * Hosts three embedded HTML pages for assigning ledger accounts, auxiliary accounts and cost
 * centers, plus a script bridge for the monthly load summary. Each page pairs a presenter class
 * with a COM-visible bridge. The presenter's Mostrar installs the bridge as the browser's
 * scripting object and navigates to a local HTML file beside the executable. Once that document
 * finishes loading, it pushes its data into the page's cargarDatos function as strings, JSON
 * arrays and flags. From then on the page drives the work by calling bridge methods, which forward
 * to callbacks supplied by the caller and return lookup results as JSON text. CargasBridge has no
 * presenter here; besides forwarding load actions by numeric id, it keeps the summary's filters in
 * a per-company JSON file in the temporary folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace evteRen
{
    /// <summary>
    /// Script-facing object for the supplier account page; COM visibility lets the page's script
    /// reach these public methods. Lookups return their results serialized to JSON strings rather
    /// than as objects.
    /// </summary>
    [ComVisible(true)]
    public sealed class CuentasComprasBridge
    {
        private readonly Action _onVolver;
        private readonly Func<string, string, List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<string, CuentaPlanItem> _onValidarCuenta;
        private readonly Func<string, string, string, string, List<AuxiliarPlanItem>> _onBuscarAuxiliares;
        private readonly Func<string, AuxiliarPlanItem> _onValidarAuxiliar;
        private readonly Action<string, string, string, string> _onGuardarProveedor;
        private readonly Func<string, int> _onGuardarCuentasSugeridas;
        private readonly Action _onVerDocumentos;
        private readonly Action _onAplicarCuentaPorDefecto;
        private readonly Action<string> _onGuardarCuentaPorDefecto;

        /// <summary>
        /// onVolver, onBuscarCuentas, onValidarCuenta, onGuardarProveedor and
        /// onGuardarCuentasSugeridas are invoked without a null check, so they must be supplied.
        /// The trailing optional callbacks are checked before use and fall back to a fixed result
        /// or to doing nothing.
        /// </summary>
        public CuentasComprasBridge(Action onVolver, Func<string, string, List<CuentaPlanItem>> onBuscarCuentas, Func<string, CuentaPlanItem> onValidarCuenta, Action<string, string, string, string> onGuardarProveedor, Func<string, int> onGuardarCuentasSugeridas, Action onVerDocumentos = null, Action onAplicarCuentaPorDefecto = null, Action<string> onGuardarCuentaPorDefecto = null, Func<string, string, string, string, List<AuxiliarPlanItem>> onBuscarAuxiliares = null, Func<string, AuxiliarPlanItem> onValidarAuxiliar = null)
        {
            _onVolver = onVolver;
            _onBuscarCuentas = onBuscarCuentas;
            _onValidarCuenta = onValidarCuenta;
            _onBuscarAuxiliares = onBuscarAuxiliares;
            _onValidarAuxiliar = onValidarAuxiliar;
            _onGuardarProveedor = onGuardarProveedor;
            _onGuardarCuentasSugeridas = onGuardarCuentasSugeridas;
            _onVerDocumentos = onVerDocumentos;
            _onAplicarCuentaPorDefecto = onAplicarCuentaPorDefecto;
            _onGuardarCuentaPorDefecto = onGuardarCuentaPorDefecto;
        }

        /// <summary>
        /// Serializes whatever list the callback returns: a null list becomes the JSON text null
        /// and an empty one becomes [].
        /// </summary>
        public string BuscarCuentas(string codigo, string nombre) => JsonConvert.SerializeObject(_onBuscarCuentas(codigo, nombre));
        public string ValidarCuenta(string codigo) => JsonConvert.SerializeObject(_onValidarCuenta(codigo));
        /// <summary>
        /// When no auxiliary lookup was supplied, the page still receives valid JSON: an empty
        /// array, the same text an empty search result would produce.
        /// </summary>
        public string BuscarAuxiliares(string tipo, string codigo, string nombre, string rut) =>
            _onBuscarAuxiliares == null ? "[]" : JsonConvert.SerializeObject(_onBuscarAuxiliares(tipo, codigo, nombre, rut));

        /// <summary>
        /// Without a validator the answer is the JSON literal null, which is also what a validator
        /// returning null yields, so both cases look identical to the page.
        /// </summary>
        public string ValidarAuxiliar(string codigo) =>
            _onValidarAuxiliar == null ? "null" : JsonConvert.SerializeObject(_onValidarAuxiliar(codigo));

        /// <summary>
        /// Returns true once the save callback has finished; any exception from the callback leaves
        /// this method instead of producing false.
        /// </summary>
        public bool GuardarProveedor(string rut, string cuenta, string auxiliar, string centroCosto)
        {
            _onGuardarProveedor(rut, cuenta, auxiliar, centroCosto);
            return true;
        }

        /// <summary>
        /// Passes the raw JSON text through unparsed; the callback does its own parsing and
        /// produces the count returned to the script.
        /// </summary>
        public int GuardarCuentasSugeridas(string proveedoresJson) => _onGuardarCuentasSugeridas(proveedoresJson);
        public void Volver() => _onVolver();
        /// <summary>
        /// Optional navigation action; with no callback the call silently does nothing, and
        /// AplicarCuentaPorDefecto below behaves the same way.
        /// </summary>
        public void VerDocumentos()
        {
            if (_onVerDocumentos != null)
                _onVerDocumentos();
        }

        public void AplicarCuentaPorDefecto()
        {
            if (_onAplicarCuentaPorDefecto != null)
                _onAplicarCuentaPorDefecto();
        }

        /// <summary>
        /// Unlike the void actions above, this reports whether anything happened: false when no
        /// callback was supplied, true after the callback ran with the given code.
        /// </summary>
        public bool GuardarCuentaPorDefecto(string codigo)
        {
            if (_onGuardarCuentaPorDefecto == null)
                return false;

            _onGuardarCuentaPorDefecto(codigo);
            return true;
        }
    }

    /// <summary>
    /// Presenter for the supplier account page: keeps a snapshot of the page data and the callbacks
    /// until Mostrar hands them to a new bridge and to the loaded page.
    /// </summary>
    public sealed class CuentasComprasHtml
    {
        private readonly WebBrowser _browser;
        private readonly string _empresa;
        private readonly string _periodo;
        private readonly string _titulo;
        private readonly string _entidad;
        private readonly List<ProveedorCompraItem> _proveedores;
        private readonly List<CuentaPlanItem> _centrosCosto;
        private readonly Action _onVolver;
        private readonly Func<string, string, List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<string, CuentaPlanItem> _onValidarCuenta;
        private readonly Func<string, string, string, string, List<AuxiliarPlanItem>> _onBuscarAuxiliares;
        private readonly Func<string, AuxiliarPlanItem> _onValidarAuxiliar;
        private readonly Action<string, string, string, string> _onGuardarProveedor;
        private readonly Func<string, int> _onGuardarCuentasSugeridas;
        private readonly Action _onVerDocumentos;
        private readonly Action _onAplicarCuentaPorDefecto;
        private readonly Action<string> _onGuardarCuentaPorDefecto;
        /// <summary>
        /// When set, the page's own aplicarCuentaPorDefecto script runs right after the data load,
        /// without a separate call from the user.
        /// </summary>
        private readonly bool _aplicarCuentaPorDefectoAlAbrir;
        private readonly bool _mostrarAuxiliares;

        public CuentasComprasHtml(WebBrowser browser, string empresa, string periodo, string titulo, string entidad, IEnumerable<ProveedorCompraItem> proveedores, IEnumerable<CuentaPlanItem> centrosCosto, Action onVolver, Func<string, string, List<CuentaPlanItem>> onBuscarCuentas, Func<string, CuentaPlanItem> onValidarCuenta, Action<string, string, string, string> onGuardarProveedor, Func<string, int> onGuardarCuentasSugeridas, Action onVerDocumentos = null, Action onAplicarCuentaPorDefecto = null, Action<string> onGuardarCuentaPorDefecto = null, bool aplicarCuentaPorDefectoAlAbrir = false, Func<string, string, string, string, List<AuxiliarPlanItem>> onBuscarAuxiliares = null, Func<string, AuxiliarPlanItem> onValidarAuxiliar = null, bool mostrarAuxiliares = false)
        {
            _browser = browser;
            // Header texts are normalized so the script never receives null for them; an absent
            // company becomes an empty string.
            _empresa = empresa ?? string.Empty;
            _periodo = periodo ?? string.Empty;
            _titulo = titulo ?? string.Empty;
            _entidad = entidad ?? string.Empty;
            // Copies the sequences into lists at construction time, so later changes to a lazy
            // source do not reach the page, and a null source is sent as an empty JSON array [].
            _proveedores = proveedores == null ? new List<ProveedorCompraItem>() : proveedores.ToList();
            _centrosCosto = centrosCosto == null ? new List<CuentaPlanItem>() : centrosCosto.ToList();
            _onVolver = onVolver;
            _onBuscarCuentas = onBuscarCuentas;
            _onValidarCuenta = onValidarCuenta;
            _onBuscarAuxiliares = onBuscarAuxiliares;
            _onValidarAuxiliar = onValidarAuxiliar;
            _onGuardarProveedor = onGuardarProveedor;
            _onGuardarCuentasSugeridas = onGuardarCuentasSugeridas;
            _onVerDocumentos = onVerDocumentos;
            _onAplicarCuentaPorDefecto = onAplicarCuentaPorDefecto;
            _onGuardarCuentaPorDefecto = onGuardarCuentaPorDefecto;
            _aplicarCuentaPorDefectoAlAbrir = aplicarCuentaPorDefectoAlAbrir;
            _mostrarAuxiliares = mostrarAuxiliares;
        }

        /// <summary>
        /// Order matters: the bridge is in place before navigation so the page can call it as soon
        /// as it loads, and the handler is attached before Navigate so the completion event is not
        /// missed.
        /// </summary>
        public void Mostrar()
        {
            _browser.ObjectForScripting = new CuentasComprasBridge(_onVolver, _onBuscarCuentas, _onValidarCuenta, _onGuardarProveedor, _onGuardarCuentasSugeridas, _onVerDocumentos, _onAplicarCuentaPorDefecto, _onGuardarCuentaPorDefecto, _onBuscarAuxiliares, _onValidarAuxiliar);
            // The page file is resolved against the application's base directory, not the current
            // working directory, so it must ship next to the executable.
            var path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cuentas_compras.html");
            _browser.DocumentCompleted += Browser_DocumentCompleted;
            _browser.Navigate(path);
        }

        /// <summary>
        /// Runs once per Mostrar call to hand the freshly loaded page its data.
        /// </summary>
        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // DocumentCompleted also fires for frames inside the page; only the event for the
            // top-level document, whose URL matches the browser's, continues.
            if (e.Url != _browser.Url)
                return;

            // Unsubscribing before anything else keeps later navigations in the same browser from
            // pushing this page's data into another document.
            _browser.DocumentCompleted -= Browser_DocumentCompleted;
            // Arguments are positional and must stay in this order: company, period, title,
            // entity, suppliers JSON, cost centers JSON, then the auxiliary flag as a boolean.
            _browser.Document.InvokeScript("cargarDatos", new object[]
            {
                _empresa,
                _periodo,
                _titulo,
                _entidad,
                JsonConvert.SerializeObject(_proveedores),
                JsonConvert.SerializeObject(_centrosCosto),
                _mostrarAuxiliares
            });

            // Comes after cargarDatos so the default account is applied to data the page already
            // holds.
            if (_aplicarCuentaPorDefectoAlAbrir)
                _browser.Document.InvokeScript("aplicarCuentaPorDefecto");
        }
    }

    /// <summary>
    /// Bridge for the purchase documents page; saves target a set of document ids at once instead
    /// of a single supplier.
    /// </summary>
    [ComVisible(true)]
    public sealed class DocumentosCompraBridge
    {
        private readonly Action _onVolver;
        private readonly Func<string, string, List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<string, CuentaPlanItem> _onValidarCuenta;
        private readonly Func<string, string, string, string, List<AuxiliarPlanItem>> _onBuscarAuxiliares;
        private readonly Func<string, AuxiliarPlanItem> _onValidarAuxiliar;
        private readonly Action<List<int>, string, string, string> _onGuardarDocumento;
        private readonly Func<string, int> _onGuardarCuentasSugeridas;
        private readonly Action _onConfigurarPorRut;
        private readonly Action _onCuentasPorDefecto;

        /// <summary>
        /// As with the supplier bridge, the non-optional callbacks are called without a null check;
        /// onConfigurarPorRut, onCuentasPorDefecto and the two auxiliary lookups may be left out.
        /// </summary>
        public DocumentosCompraBridge(Action onVolver, Func<string, string, List<CuentaPlanItem>> onBuscarCuentas, Func<string, CuentaPlanItem> onValidarCuenta, Action<List<int>, string, string, string> onGuardarDocumento, Func<string, int> onGuardarCuentasSugeridas, Action onConfigurarPorRut = null, Action onCuentasPorDefecto = null, Func<string, string, string, string, List<AuxiliarPlanItem>> onBuscarAuxiliares = null, Func<string, AuxiliarPlanItem> onValidarAuxiliar = null)
        {
            _onVolver = onVolver;
            _onBuscarCuentas = onBuscarCuentas;
            _onValidarCuenta = onValidarCuenta;
            _onBuscarAuxiliares = onBuscarAuxiliares;
            _onValidarAuxiliar = onValidarAuxiliar;
            _onGuardarDocumento = onGuardarDocumento;
            _onGuardarCuentasSugeridas = onGuardarCuentasSugeridas;
            _onConfigurarPorRut = onConfigurarPorRut;
            _onCuentasPorDefecto = onCuentasPorDefecto;
        }

        public string BuscarCuentas(string codigo, string nombre) => JsonConvert.SerializeObject(_onBuscarCuentas(codigo, nombre));
        public string ValidarCuenta(string codigo) => JsonConvert.SerializeObject(_onValidarCuenta(codigo));
        public string BuscarAuxiliares(string tipo, string codigo, string nombre, string rut) =>
            _onBuscarAuxiliares == null ? "[]" : JsonConvert.SerializeObject(_onBuscarAuxiliares(tipo, codigo, nombre, rut));

        public string ValidarAuxiliar(string codigo) =>
            _onValidarAuxiliar == null ? "null" : JsonConvert.SerializeObject(_onValidarAuxiliar(codigo));

        /// <summary>
        /// Takes the selected document ids as a JSON array, so [3,7] becomes a list holding 3 and
        /// 7, and applies one account, auxiliary and cost center to all of them in a single
        /// callback.
        /// </summary>
        public bool GuardarDocumento(string idsJson, string cuenta, string auxiliar, string centroCosto)
        {
            // A null argument is treated as an empty array, so the callback gets an empty list;
            // malformed JSON throws from the deserializer before the callback runs.
            var ids = JsonConvert.DeserializeObject<List<int>>(idsJson ?? "[]");
            _onGuardarDocumento(ids, cuenta, auxiliar, centroCosto);
            return true;
        }

        public int GuardarCuentasSugeridas(string documentosJson) => _onGuardarCuentasSugeridas(documentosJson);
        public void Volver() => _onVolver();
        /// <summary>
        /// Both navigation actions here do nothing when their callback was not supplied.
        /// </summary>
        public void ConfigurarPorRut()
        {
            if (_onConfigurarPorRut != null)
                _onConfigurarPorRut();
        }

        public void CuentasPorDefecto()
        {
            if (_onCuentasPorDefecto != null)
                _onCuentasPorDefecto();
        }
    }

    /// <summary>
    /// Presenter for the document list page. Its labels, search hint and button text are
    /// parameters, so the same page can describe documents other than purchase invoices.
    /// </summary>
    public sealed class DocumentosCompraHtml
    {
        private readonly WebBrowser _browser;
        private readonly string _empresa;
        private readonly string _periodo;
        private readonly List<DocumentoCompraItem> _documentos;
        private readonly List<CuentaPlanItem> _centrosCosto;
        private readonly Action _onVolver;
        private readonly Func<string, string, List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<string, CuentaPlanItem> _onValidarCuenta;
        private readonly Func<string, string, string, string, List<AuxiliarPlanItem>> _onBuscarAuxiliares;
        private readonly Func<string, AuxiliarPlanItem> _onValidarAuxiliar;
        private readonly Action<List<int>, string, string, string> _onGuardarDocumento;
        private readonly Func<string, int> _onGuardarCuentasSugeridas;
        private readonly Action _onConfigurarPorRut;
        private readonly Action _onCuentasPorDefecto;
        private readonly bool _mostrarAuxiliares;
        /// <summary>
        /// Display texts for the page. Unlike company and period they are stored as given, so a
        /// caller passing null sends null to the script.
        /// </summary>
        private readonly string _titulo;
        private readonly string _nombreEntidad;
        private readonly string _etiquetaDocumentos;
        private readonly string _etiquetaFolio;
        private readonly string _placeholderBusqueda;
        private readonly string _textoBotonRut;

        public DocumentosCompraHtml(WebBrowser browser, string empresa, string periodo, IEnumerable<DocumentoCompraItem> documentos, IEnumerable<CuentaPlanItem> centrosCosto, Action onVolver, Func<string, string, List<CuentaPlanItem>> onBuscarCuentas, Func<string, CuentaPlanItem> onValidarCuenta, Action<List<int>, string, string, string> onGuardarDocumento, Func<string, int> onGuardarCuentasSugeridas, Action onConfigurarPorRut = null, string titulo = "Configurar documentos de compras", string nombreEntidad = "proveedor", string etiquetaDocumentos = "Facturas", string etiquetaFolio = "Factura/Folio", string placeholderBusqueda = "Buscar por RUT, tipo, folio o proveedor", string textoBotonRut = "Configurar proveedores por RUT", Action onCuentasPorDefecto = null, Func<string, string, string, string, List<AuxiliarPlanItem>> onBuscarAuxiliares = null, Func<string, AuxiliarPlanItem> onValidarAuxiliar = null, bool mostrarAuxiliares = false)
        {
            _browser = browser;
            _empresa = empresa ?? string.Empty;
            _periodo = periodo ?? string.Empty;
            _documentos = documentos == null ? new List<DocumentoCompraItem>() : documentos.ToList();
            _centrosCosto = centrosCosto == null ? new List<CuentaPlanItem>() : centrosCosto.ToList();
            _onVolver = onVolver;
            _onBuscarCuentas = onBuscarCuentas;
            _onValidarCuenta = onValidarCuenta;
            _onBuscarAuxiliares = onBuscarAuxiliares;
            _onValidarAuxiliar = onValidarAuxiliar;
            _onGuardarDocumento = onGuardarDocumento;
            _onGuardarCuentasSugeridas = onGuardarCuentasSugeridas;
            _onConfigurarPorRut = onConfigurarPorRut;
            _onCuentasPorDefecto = onCuentasPorDefecto;
            _mostrarAuxiliares = mostrarAuxiliares;
            _titulo = titulo;
            _nombreEntidad = nombreEntidad;
            _etiquetaDocumentos = etiquetaDocumentos;
            _etiquetaFolio = etiquetaFolio;
            _placeholderBusqueda = placeholderBusqueda;
            _textoBotonRut = textoBotonRut;
        }

        /// <summary>
        /// Same sequence as the supplier page: bridge first, then the completion handler, then
        /// navigation to documentos_compras.html.
        /// </summary>
        public void Mostrar()
        {
            _browser.ObjectForScripting = new DocumentosCompraBridge(_onVolver, _onBuscarCuentas, _onValidarCuenta, _onGuardarDocumento, _onGuardarCuentasSugeridas, _onConfigurarPorRut, _onCuentasPorDefecto, _onBuscarAuxiliares, _onValidarAuxiliar);
            var path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "documentos_compras.html");
            _browser.DocumentCompleted += Browser_DocumentCompleted;
            _browser.Navigate(path);
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            if (e.Url != _browser.Url)
                return;

            _browser.DocumentCompleted -= Browser_DocumentCompleted;
            // Twelve positional arguments in a fixed order. The eleventh tells the page whether a
            // default accounts handler exists, which is exactly when the bridge's
            // CuentasPorDefecto does anything; the last is the auxiliary flag.
            _browser.Document.InvokeScript("cargarDatos", new object[]
            {
                _empresa,
                _periodo,
                JsonConvert.SerializeObject(_documentos),
                JsonConvert.SerializeObject(_centrosCosto),
                _titulo,
                _nombreEntidad,
                _etiquetaDocumentos,
                _etiquetaFolio,
                _placeholderBusqueda,
                _textoBotonRut,
                _onCuentasPorDefecto != null,
                _mostrarAuxiliares
            });
        }
    }

    /// <summary>
    /// Bridge for the sales documents page, with only account lookups, a batch save and a return
    /// action. It has no auxiliary lookups and no optional callbacks, so every callback must be
    /// supplied.
    /// </summary>
    [ComVisible(true)]
    public sealed class DocumentosVentaBridge
    {
        private readonly Action _onVolver;
        private readonly Func<string, string, List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<string, CuentaPlanItem> _onValidarCuenta;
        private readonly Action<List<int>, string, string, string> _onGuardarDocumento;
        private readonly Func<string, int> _onGuardarCuentasSugeridas;

        public DocumentosVentaBridge(Action onVolver, Func<string, string, List<CuentaPlanItem>> onBuscarCuentas, Func<string, CuentaPlanItem> onValidarCuenta, Action<List<int>, string, string, string> onGuardarDocumento, Func<string, int> onGuardarCuentasSugeridas)
        {
            _onVolver = onVolver;
            _onBuscarCuentas = onBuscarCuentas;
            _onValidarCuenta = onValidarCuenta;
            _onGuardarDocumento = onGuardarDocumento;
            _onGuardarCuentasSugeridas = onGuardarCuentasSugeridas;
        }

        public string BuscarCuentas(string codigo, string nombre) => JsonConvert.SerializeObject(_onBuscarCuentas(codigo, nombre));
        public string ValidarCuenta(string codigo) => JsonConvert.SerializeObject(_onValidarCuenta(codigo));
        /// <summary>
        /// The two account strings are forwarded in the positions the purchase bridge uses for
        /// account and auxiliary, so here the save callback's second and third arguments carry
        /// cuentaAfecta and cuentaExenta. A null id list again becomes an empty list.
        /// </summary>
        public bool GuardarDocumento(string idsJson, string cuentaAfecta, string cuentaExenta, string centroCosto)
        {
            var ids = JsonConvert.DeserializeObject<List<int>>(idsJson ?? "[]");
            _onGuardarDocumento(ids, cuentaAfecta, cuentaExenta, centroCosto);
            return true;
        }

        public int GuardarCuentasSugeridas(string documentosJson) => _onGuardarCuentasSugeridas(documentosJson);
        public void Volver() => _onVolver();
    }

    /// <summary>
    /// Smallest of the three presenters: no labels, flags or optional callbacks, but the same load
    /// sequence.
    /// </summary>
    public sealed class DocumentosVentaHtml
    {
        private readonly WebBrowser _browser;
        private readonly string _empresa;
        private readonly string _periodo;
        private readonly List<DocumentoVentaItem> _documentos;
        private readonly List<CuentaPlanItem> _centrosCosto;
        private readonly Action _onVolver;
        private readonly Func<string, string, List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<string, CuentaPlanItem> _onValidarCuenta;
        private readonly Action<List<int>, string, string, string> _onGuardarDocumento;
        private readonly Func<string, int> _onGuardarCuentasSugeridas;

        public DocumentosVentaHtml(WebBrowser browser, string empresa, string periodo, IEnumerable<DocumentoVentaItem> documentos, IEnumerable<CuentaPlanItem> centrosCosto, Action onVolver, Func<string, string, List<CuentaPlanItem>> onBuscarCuentas, Func<string, CuentaPlanItem> onValidarCuenta, Action<List<int>, string, string, string> onGuardarDocumento, Func<string, int> onGuardarCuentasSugeridas)
        {
            _browser = browser;
            _empresa = empresa ?? string.Empty;
            _periodo = periodo ?? string.Empty;
            _documentos = documentos == null ? new List<DocumentoVentaItem>() : documentos.ToList();
            _centrosCosto = centrosCosto == null ? new List<CuentaPlanItem>() : centrosCosto.ToList();
            _onVolver = onVolver;
            _onBuscarCuentas = onBuscarCuentas;
            _onValidarCuenta = onValidarCuenta;
            _onGuardarDocumento = onGuardarDocumento;
            _onGuardarCuentasSugeridas = onGuardarCuentasSugeridas;
        }

        public void Mostrar()
        {
            _browser.ObjectForScripting = new DocumentosVentaBridge(_onVolver, _onBuscarCuentas, _onValidarCuenta, _onGuardarDocumento, _onGuardarCuentasSugeridas);
            var path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "documentos_ventas.html");
            _browser.DocumentCompleted += Browser_DocumentCompleted;
            _browser.Navigate(path);
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            if (e.Url != _browser.Url)
                return;

            _browser.DocumentCompleted -= Browser_DocumentCompleted;
            // Only four arguments reach cargarDatos on this page, in the order company, period,
            // documents JSON, cost centers JSON.
            _browser.Document.InvokeScript("cargarDatos", new object[]
            {
                _empresa,
                _periodo,
                JsonConvert.SerializeObject(_documentos),
                JsonConvert.SerializeObject(_centrosCosto)
            });
        }
    }

    /// <summary>
    /// Bridge for the monthly load summary. Row actions receive the importer id as text from the
    /// script and forward it only when it parses as an integer. The filter file methods let the
    /// summary restore its year, month, book and selected row for each company.
    /// </summary>
    [ComVisible(true)]
    public sealed class CargasBridge
    {
        private readonly Action _onCambiarEmpresa;
        private readonly Action _onNuevaCarga;
        private readonly Action _onAutomatizar;
        private readonly Action<int> _onConfigurarCuentas;
        private readonly Action<int> _onGenerarComprobantes;
        private readonly Action<int> _onAbrirIvaComun;
        private readonly Action<int> _onVerErrores;
        private readonly Action<int> _onEliminarComprobantes;
        private readonly Action<int> _onBorrarMes;
        /// <summary>
        /// Company number used only to name the filter file and to tag error log entries, so two
        /// companies never share saved filters.
        /// </summary>
        private readonly int _empresaSeleccionada;

        public CargasBridge(Action onCambiarEmpresa, Action onNuevaCarga, Action onAutomatizar, Action<int> onConfigurarCuentas, Action<int> onGenerarComprobantes, Action<int> onAbrirIvaComun, Action<int> onVerErrores, Action<int> onEliminarComprobantes, Action<int> onBorrarMes, int empresaSeleccionada)
        {
            _onCambiarEmpresa = onCambiarEmpresa;
            _onNuevaCarga = onNuevaCarga;
            _onAutomatizar = onAutomatizar;
            _onConfigurarCuentas = onConfigurarCuentas;
            _onGenerarComprobantes = onGenerarComprobantes;
            _onAbrirIvaComun = onAbrirIvaComun;
            _onVerErrores = onVerErrores;
            _onEliminarComprobantes = onEliminarComprobantes;
            _onBorrarMes = onBorrarMes;
            _empresaSeleccionada = empresaSeleccionada;
        }

        /// <summary>
        /// The three page-level actions take no id and forward straight to their callbacks, which
        /// must be supplied.
        /// </summary>
        public void NuevaCarga() => _onNuevaCarga();
        public void Automatizar() => _onAutomatizar();
        public void CambiarEmpresa() => _onCambiarEmpresa();

        /// <summary>
        /// Parses with int.TryParse: "42" calls the callback with 42, while an empty, non-numeric
        /// or out-of-range id such as "abc" is silently dropped.
        /// </summary>
        public void ConfigurarCuentas(string idImportador)
        {
            int id;
            if (int.TryParse(idImportador, out id))
                _onConfigurarCuentas(id);
        }

        public void GenerarComprobantes(string idImportador)
        {
            int id;
            if (int.TryParse(idImportador, out id))
                _onGenerarComprobantes(id);
        }

        /// <summary>
        /// AbrirIvaComun and BorrarMes also tolerate a callback that was not supplied; the other
        /// id-based actions assume theirs was given.
        /// </summary>
        public void AbrirIvaComun(string idImportador)
        {
            int id;
            if (int.TryParse(idImportador, out id) && _onAbrirIvaComun != null)
                _onAbrirIvaComun(id);
        }

        public void VerErrores(string idImportador)
        {
            int id;
            if (int.TryParse(idImportador, out id))
                _onVerErrores(id);
        }

        public void EliminarComprobantes(string idImportador)
        {
            int id;
            if (int.TryParse(idImportador, out id))
                _onEliminarComprobantes(id);
        }

        public void BorrarMes(string idImportador)
        {
            int id;
            if (int.TryParse(idImportador, out id) && _onBorrarMes != null)
                _onBorrarMes(id);
        }

        /// <summary>
        /// Returns the saved filters as raw text without checking that it is valid JSON. A missing
        /// file and a read error both yield the empty object {}, so the caller gets no exception
        /// either way.
        /// </summary>
        public string LeerFiltrosTemporales()
        {
            var ruta = ObtenerRutaFiltrosTemporales();
            if (!File.Exists(ruta))
                return "{}";

            try
            {
                // Read errors such as a locked file are caught below and passed to ErrorLog.Write
                // with the company number.
                return File.ReadAllText(ruta);
            }
            catch (Exception ex)
            {
                ErrorLog.Write("Archivo temporal", "Leer filtros del resumen de cargas", ex, "Empresa=" + _empresaSeleccionada);
                return "{}";
            }
        }

        /// <summary>
        /// Writes the four values under the keys Anio, Mes, Libro and IdImportadorSeleccionado,
        /// each null turned into an empty string, so every key is present even when the page sends
        /// nothing for it.
        /// </summary>
        public void GuardarFiltrosTemporales(string anio, string mes, string libro, string idImportadorSeleccionado)
        {
            try
            {
                var ruta = ObtenerRutaFiltrosTemporales();
                var carpeta = Path.GetDirectoryName(ruta);
                // The EvteRen folder under the temp path may not exist yet, and WriteAllText does
                // not create folders.
                if (!Directory.Exists(carpeta))
                    Directory.CreateDirectory(carpeta);

                var json = JsonConvert.SerializeObject(new
                {
                    Anio = anio ?? string.Empty,
                    Mes = mes ?? string.Empty,
                    Libro = libro ?? string.Empty,
                    IdImportadorSeleccionado = idImportadorSeleccionado ?? string.Empty
                });

                // WriteAllText replaces the whole file, so only the latest filter set is kept.
                File.WriteAllText(ruta, json);
            }
            catch (Exception ex)
            {
                // Failures are logged with the company and swallowed; the page is not told that
                // the save did not happen.
                ErrorLog.Write("Archivo temporal", "Guardar filtros del resumen de cargas", ex, "Empresa=" + _empresaSeleccionada);
            }
        }

        /// <summary>
        /// Builds the path EvteRen\filtros_cargas_&lt;company&gt;.json under the temp path; with
        /// company 5 the file is filtros_cargas_5.json.
        /// </summary>
        private string ObtenerRutaFiltrosTemporales()
        {
            var temporal = Path.Combine(Path.GetTempPath(), "EvteRen");
            var archivo = "filtros_cargas_" + _empresaSeleccionada + ".json";
            return Path.Combine(temporal, archivo);
        }
    }
}
