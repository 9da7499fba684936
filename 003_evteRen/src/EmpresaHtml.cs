/*
 * Shows the company screen. Mostrar attaches an EmpresaBridge built from the host's callbacks as
 * the script object and loads empresa.html from the application folder. When the top document
 * finishes loading, the company list is passed to the page as JSON. The load handler removes
 * itself after running, so the list is sent once per Mostrar call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Newtonsoft.Json;


namespace evteRen
{
    public class EmpresaHtml
    {
        private readonly WebBrowser _browser;
        private readonly List<EmpresaItem> _empresas;
        private readonly Action<int> _onSeleccion;
        private readonly Action<int, int, string, string, string, string, string> _onDescargar;
        private readonly Action _onVolver;
        private readonly Func<int, CuentasDefectoItem> _onObtenerCuentas;
		private readonly Func<int, string, string, List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<int, string, string, bool> _onGuardarCuenta;
        private readonly bool _contabilidadSimplificada;

        public EmpresaHtml(WebBrowser browser,
            List<EmpresaItem> empresas,
            Action<int> onSeleccion,
            Action<int,int,string,string,string,string,string> onDescargar,
            Action onVolver,
            Func<int, CuentasDefectoItem> onObtenerCuentas,
            Func<int, string, string, List<CuentaPlanItem>> onBuscarCuentas,
            Func<int, string, string, bool> onGuardarCuenta,
            bool contabilidadSimplificada)
        {
            _browser = browser;
            _empresas = empresas;
            _onSeleccion = onSeleccion;
            _onDescargar = onDescargar;
            _onVolver = onVolver;
            _onObtenerCuentas = onObtenerCuentas;
            _onBuscarCuentas = onBuscarCuentas;
            _onGuardarCuenta = onGuardarCuenta;
            _contabilidadSimplificada = contabilidadSimplificada;
        }

        public void Mostrar()
        {
            // The script object is set before navigation so it is in place when the page's scripts
            // run.
            _browser.ObjectForScripting = new EmpresaBridge(_onSeleccion, _onDescargar, _onVolver, _onObtenerCuentas, _onBuscarCuentas, _onGuardarCuenta, _contabilidadSimplificada);

            string filePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                           "empresa.html");

            // The handler is attached before Navigate so a fast completion is not missed.
            _browser.DocumentCompleted += Browser_DocumentCompleted;
            _browser.Navigate(filePath);
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // DocumentCompleted also fires for frames, so only the event whose Url matches the
            // browser's top document continues. Frame events leave the handler attached.
            if (e.Url != _browser.Url) return;

            _browser.DocumentCompleted -= Browser_DocumentCompleted;

            var json = JsonConvert.SerializeObject(_empresas);
            // cargarEmpresas receives a single JSON string holding an array of objects with Id and
            // Nombre keys.
            _browser.Document.InvokeScript("cargarEmpresas", new object[] { json });
        }
    }

    public class EmpresaItem
    {
        public int Id { get; set; }
        public string Nombre { get; set; }
    }
}
