/*
 * Applies the same load-and-bridge pattern to the automation management, log and new-schedule
 * screens, and defines the items those pages receive. Unlike the screens in
 * AutomatizacionDescargaHtml.cs, each host class here receives a bridge already built by the
 * caller and sets it as the scripting object unchanged. As a result, the caller decides which
 * callbacks the page can reach. The bridges receive ids from the page as strings and call through
 * only when int.TryParse succeeds. The item classes are plain property bags that Json.NET
 * serializes by property name.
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
    /// Bridge for the task management list; it forwards five navigation actions and four per-task
    /// actions.
    /// </summary>
    [ComVisible(true)]
    public sealed class AutomatizacionGestionBridge
    {
        private readonly Action _onImportaciones;
        private readonly Action _onEmpresas;
        private readonly Action _onNuevaCarga;
        private readonly Action _onNuevaProgramacion;
        private readonly Action _onRefrescar;
        private readonly Action<int> _onModificar;
        private readonly Action<int, bool> _onEstado;
        private readonly Action<int> _onEliminar;
        private readonly Action<int, string, string> _onLog;
        public AutomatizacionGestionBridge(Action onImportaciones, Action onEmpresas, Action onNuevaCarga, Action onNuevaProgramacion, Action onRefrescar, Action<int> onModificar, Action<int, bool> onEstado, Action<int> onEliminar, Action<int, string, string> onLog)
        { _onImportaciones = onImportaciones; _onEmpresas = onEmpresas; _onNuevaCarga = onNuevaCarga; _onNuevaProgramacion = onNuevaProgramacion; _onRefrescar = onRefrescar; _onModificar = onModificar; _onEstado = onEstado; _onEliminar = onEliminar; _onLog = onLog; }
        public void Importaciones() { _onImportaciones(); }
        public void Empresas() { _onEmpresas(); }
        public void NuevaCarga() { _onNuevaCarga(); }
        public void NuevaProgramacion() { _onNuevaProgramacion(); }
        public void Refrescar() { _onRefrescar(); }
        /// <summary>
        /// Non-numeric ids are ignored here and in the following per-task methods.
        /// </summary>
        public void Modificar(string id) { int n; if (int.TryParse(id, out n)) _onModificar(n); }
        /// <summary>
        /// Only an exact "S" means active; the comparison is case-sensitive, so "s" gives false,
        /// unlike AutomatizacionDescargaBridge.Guardar.
        /// </summary>
        public void CambiarEstado(string id, string activa) { int n; if (int.TryParse(id, out n)) _onEstado(n, activa == "S"); }
        public void Eliminar(string id) { int n; if (int.TryParse(id, out n)) _onEliminar(n); }
        /// <summary>
        /// nombre and rut are forwarded as received, alongside the parsed task id.
        /// </summary>
        public void VerLog(string id, string nombre, string rut) { int n; if (int.TryParse(id, out n)) _onLog(n, nombre, rut); }
    }

    /// <summary>
    /// Management screen that copies the tasks and companies and sends both to the page on load.
    /// </summary>
    public sealed class AutomatizacionGestionHtml
    {
        private readonly WebBrowser _browser;
        private readonly List<TareaDescargaItem> _tareas;
        private readonly List<AutomatizacionEmpresaItem> _empresas;
        private readonly AutomatizacionGestionBridge _bridge;
        public AutomatizacionGestionHtml(WebBrowser browser, IEnumerable<TareaDescargaItem> tareas, IEnumerable<AutomatizacionEmpresaItem> empresas, AutomatizacionGestionBridge bridge)
        { _browser = browser; _tareas = tareas == null ? new List<TareaDescargaItem>() : new List<TareaDescargaItem>(tareas); _empresas = empresas == null ? new List<AutomatizacionEmpresaItem>() : new List<AutomatizacionEmpresaItem>(empresas); _bridge = bridge; }
        public void Mostrar() { _browser.ObjectForScripting = _bridge; _browser.DocumentCompleted += Browser_DocumentCompleted; _browser.Navigate(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "automatizacion_gestion.html")); }
        /// <summary>
        /// Sends the tasks and companies as two JSON arrays to cargarDatos, once, for the top-level
        /// document only.
        /// </summary>
        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e) { if (e.Url != _browser.Url) return; _browser.DocumentCompleted -= Browser_DocumentCompleted; _browser.Document.InvokeScript("cargarDatos", new object[] { JsonConvert.SerializeObject(_tareas), JsonConvert.SerializeObject(_empresas) }); }
    }

    /// <summary>
    /// Company row for the management and new-schedule pages; its property names become the JSON
    /// keys the pages read.
    /// </summary>
    public sealed class AutomatizacionEmpresaItem
    {
        public int Id { get; set; }
        public string Nombre { get; set; }
        public string Rut { get; set; }
        public bool TieneClaveSii { get; set; }
    }

    /// <summary>
    /// Bridge for the log screen, limited to four navigation actions.
    /// </summary>
    [ComVisible(true)]
    public sealed class AutomatizacionLogBridge
    {
        private readonly Action _onImportaciones;
        private readonly Action _onAutomatizacion;
        private readonly Action _onEmpresas;
        private readonly Action _onNuevaCarga;
        public AutomatizacionLogBridge(Action onImportaciones, Action onAutomatizacion, Action onEmpresas, Action onNuevaCarga)
        { _onImportaciones = onImportaciones; _onAutomatizacion = onAutomatizacion; _onEmpresas = onEmpresas; _onNuevaCarga = onNuevaCarga; }
        public void Importaciones() { _onImportaciones(); }
        public void Automatizacion() { _onAutomatizacion(); }
        public void Empresas() { _onEmpresas(); }
        public void NuevaCarga() { _onNuevaCarga(); }
    }

    public sealed class AutomatizacionLogHtml
    {
        private readonly WebBrowser _browser;
        private readonly string _empresa;
        private readonly string _rut;
        private readonly List<TareaDescargaLogItem> _log;
        private readonly AutomatizacionLogBridge _bridge;
        /// <summary>
        /// The log list is kept as the same reference the caller passed in, so entries the caller
        /// adds before the page loads are still sent.
        /// </summary>
        public AutomatizacionLogHtml(WebBrowser browser, string empresa, string rut, List<TareaDescargaLogItem> log, AutomatizacionLogBridge bridge)
        { _browser = browser; _empresa = empresa ?? string.Empty; _rut = rut ?? string.Empty; _log = log ?? new List<TareaDescargaLogItem>(); _bridge = bridge; }
        public void Mostrar() { _browser.ObjectForScripting = _bridge; _browser.DocumentCompleted += Browser_DocumentCompleted; _browser.Navigate(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "automatizacion_log.html")); }
        /// <summary>
        /// Sends three arguments to cargarDatos: company name, RUT and the log entries as a JSON
        /// array.
        /// </summary>
        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e) { if (e.Url != _browser.Url) return; _browser.DocumentCompleted -= Browser_DocumentCompleted; _browser.Document.InvokeScript("cargarDatos", new object[] { _empresa, _rut, JsonConvert.SerializeObject(_log) }); }
    }

    /// <summary>
    /// Bridge for creating a schedule; validation and continue calls return strings from the host
    /// to the page.
    /// </summary>
    [ComVisible(true)]
    public sealed class AutomatizacionNuevaBridge
    {
        private readonly Action _onCancelar;
        private readonly Action _onImportaciones;
        private readonly Action _onEmpresas;
        private readonly Action _onNuevaCarga;
        private readonly Func<int, string, string> _onValidar;
        private readonly Func<int, string> _onContinuar;
        public AutomatizacionNuevaBridge(Action onCancelar, Action onImportaciones, Action onEmpresas, Action onNuevaCarga, Func<int, string, string> onValidar, Func<int, string> onContinuar)
        { _onCancelar = onCancelar; _onImportaciones = onImportaciones; _onEmpresas = onEmpresas; _onNuevaCarga = onNuevaCarga; _onValidar = onValidar; _onContinuar = onContinuar; }
        public void Cancelar() { _onCancelar(); }
        public void Importaciones() { _onImportaciones(); }
        public void Empresas() { _onEmpresas(); }
        public void NuevaCarga() { _onNuevaCarga(); }
        /// <summary>
        /// A non-numeric id returns a fixed JSON object with Ok false and a message, without
        /// calling the host.
        /// </summary>
        public string ValidarClaveSii(string id, string clave) { int n; return int.TryParse(id, out n) ? _onValidar(n, clave) : "{\"Ok\":false,\"Mensaje\":\"Seleccione una empresa válida.\"}"; }
        /// <summary>
        /// Continuar uses the same id check and the same fixed JSON reply as ValidarClaveSii.
        /// </summary>
        public string Continuar(string id) { int n; return int.TryParse(id, out n) ? _onContinuar(n) : "{\"Ok\":false,\"Mensaje\":\"Seleccione una empresa válida.\"}"; }
    }

    public sealed class AutomatizacionNuevaHtml
    {
        private readonly WebBrowser _browser;
        private readonly List<AutomatizacionEmpresaItem> _empresas;
        private readonly AutomatizacionNuevaBridge _bridge;
        public AutomatizacionNuevaHtml(WebBrowser browser, IEnumerable<AutomatizacionEmpresaItem> empresas, AutomatizacionNuevaBridge bridge)
        { _browser = browser; _empresas = empresas == null ? new List<AutomatizacionEmpresaItem>() : new List<AutomatizacionEmpresaItem>(empresas); _bridge = bridge; }
        public void Mostrar() { _browser.ObjectForScripting = _bridge; _browser.DocumentCompleted += Browser_DocumentCompleted; _browser.Navigate(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "automatizacion_nueva.html")); }
        /// <summary>
        /// Sends a single argument, the companies as a JSON array, to cargarEmpresas.
        /// </summary>
        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e) { if (e.Url != _browser.Url) return; _browser.DocumentCompleted -= Browser_DocumentCompleted; _browser.Document.InvokeScript("cargarEmpresas", new object[] { JsonConvert.SerializeObject(_empresas) }); }
    }

    /// <summary>
    /// Scheduled download task; Existe and Activa are separate flags, and HoraEjecucion and the
    /// latest-run fields are strings passed through as given.
    /// </summary>
    public sealed class TareaDescargaItem
    {
        public int IdTarea { get; set; }
        public int IdEmpresa { get; set; }
        public bool Existe { get; set; }
        public bool Activa { get; set; }
        public string HoraEjecucion { get; set; }
        public string NombreEmpresa { get; set; }
        public string Rut { get; set; }
        public string UltimaFecha { get; set; }
        public string UltimoEstado { get; set; }
        public string UltimoDetalle { get; set; }
    }

    /// <summary>
    /// One run of a scheduled download; the dates are strings serialized as supplied, and Intento
    /// is the attempt count.
    /// </summary>
    public sealed class TareaDescargaLogItem
    {
        public string FechaInicio { get; set; }
        public string FechaFin { get; set; }
        public int Intento { get; set; }
        public string Estado { get; set; }
        public string Detalle { get; set; }
    }
}
