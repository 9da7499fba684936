/*
 * Shows the common-use VAT page, a local HTML file, inside a WinForms WebBrowser and connects it
 * to the caller's code. IvaUsoComunHtml.Mostrar registers an IvaUsoComunBridge as the page's
 * scripting object and then navigates. When the main document finishes loading, it calls the
 * page's cargarDatos with the company, period, initial factor and initial voucher number. Page
 * script then calls the bridge, which runs the caller's calculate and post delegates and returns
 * each Resultado as a JSON string, turning exceptions into an error Resultado instead of letting
 * them reach the page.
 */
using Newtonsoft.Json;
using System;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace evteRen
{
    /// <summary>
    /// ComVisible is required for an object assigned to WebBrowser.ObjectForScripting, which makes
    /// its public methods callable from page script.
    /// </summary>
    [ComVisible(true)]
    public sealed class IvaUsoComunBridge
    {
        private readonly Action _onVolver;
        private readonly Func<ComprobanteAjusteIvaUsoComun.Resultado> _onCalcular;
        private readonly Func<decimal, bool, ComprobanteAjusteIvaUsoComun.Resultado> _onContabilizar;

        public IvaUsoComunBridge(
            Action onVolver,
            Func<ComprobanteAjusteIvaUsoComun.Resultado> onCalcular,
            Func<decimal, bool, ComprobanteAjusteIvaUsoComun.Resultado> onContabilizar)
        {
            _onVolver = onVolver;
            _onCalcular = onCalcular;
            _onContabilizar = onContabilizar;
        }

        public string CalcularFactorVariable()
        {
            try
            {
                // Success and exceptions both come back as a serialized Resultado, so the page
                // only has to parse one shape.
                return JsonConvert.SerializeObject(_onCalcular());
            }
            catch (Exception ex)
            {
                return JsonConvert.SerializeObject(new ComprobanteAjusteIvaUsoComun.Resultado
                {
                    Ok = false,
                    Estado = "ERROR",
                    Mensaje = ex.Message
                });
            }
        }

        public string Contabilizar(string porcentaje, bool confirmarSinVentas)
        {
            try
            {
                decimal factor;
                // Accepts either a comma or a dot as the decimal mark, so "12,5" becomes "12.5"
                // and parses to 12.5.
                string porcentajeNormalizado = (porcentaje ?? string.Empty).Trim().Replace(',', '.');
                int indiceDecimal = porcentajeNormalizado.IndexOf('.');
                // Counts the digits after the first dot. In "12.345" the dot is at index 2, giving
                // 6-2-1 = 3 decimals, so the value is rejected; "100.00" has 2 and passes.
                bool tieneMasDeDosDecimales = indiceDecimal >= 0 && porcentajeNormalizado.Length - indiceDecimal - 1 > 2;
                // AllowDecimalPoint with the invariant culture rejects signs, thousands separators
                // and inner spaces, so "-1" and "1 000" fail to parse. Values outside 0 to 100
                // fail after parsing.
                if (!decimal.TryParse(porcentajeNormalizado, NumberStyles.AllowDecimalPoint,
                    CultureInfo.InvariantCulture, out factor) || tieneMasDeDosDecimales || factor < 0 || factor > 100)
                {
                    return JsonConvert.SerializeObject(new ComprobanteAjusteIvaUsoComun.Resultado
                    {
                        Ok = false,
                        Estado = "ERROR",
                        Mensaje = "Ingrese un porcentaje entre 0 y 100, con hasta dos decimales."
                    });
                }
                // confirmarSinVentas is passed unchanged to the posting delegate, which decides
                // what it means.
                return JsonConvert.SerializeObject(_onContabilizar(factor, confirmarSinVentas));
            }
            catch (Exception ex)
            {
                return JsonConvert.SerializeObject(new ComprobanteAjusteIvaUsoComun.Resultado
                {
                    Ok = false,
                    Estado = "ERROR",
                    Mensaje = ex.Message
                });
            }
        }

        public void Volver()
        {
            if (_onVolver != null) _onVolver();
        }
    }

    public sealed class IvaUsoComunHtml
    {
        private readonly WebBrowser _browser;
        private readonly string _empresa;
        private readonly string _periodo;
        private readonly string _factorInicial;
        private readonly string _numeroComprobanteInicial;
        private readonly Action _onVolver;
        private readonly Func<ComprobanteAjusteIvaUsoComun.Resultado> _onCalcular;
        private readonly Func<decimal, bool, ComprobanteAjusteIvaUsoComun.Resultado> _onContabilizar;

        public IvaUsoComunHtml(
            WebBrowser browser,
            string empresa,
            string periodo,
            string factorInicial,
            string numeroComprobanteInicial,
            Action onVolver,
            Func<ComprobanteAjusteIvaUsoComun.Resultado> onCalcular,
            Func<decimal, bool, ComprobanteAjusteIvaUsoComun.Resultado> onContabilizar)
        {
            _browser = browser;
            // Nulls become empty strings, so the page always receives four strings.
            _empresa = empresa ?? string.Empty;
            _periodo = periodo ?? string.Empty;
            _factorInicial = factorInicial ?? string.Empty;
            _numeroComprobanteInicial = numeroComprobanteInicial ?? string.Empty;
            _onVolver = onVolver;
            _onCalcular = onCalcular;
            _onContabilizar = onContabilizar;
        }

        public void Mostrar()
        {
            // The bridge is set before navigating so the page can reach it once loaded, and it
            // carries the same delegates given to this object.
            _browser.ObjectForScripting = new IvaUsoComunBridge(_onVolver, _onCalcular, _onContabilizar);
            // The page file is looked up in the application's base directory, not the current
            // working directory.
            string ruta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "iva_uso_comun.html");
            _browser.DocumentCompleted += Browser_DocumentCompleted;
            _browser.Navigate(ruta);
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // DocumentCompleted also fires for frames, so comparing with the browser's own Url
            // makes the handler react only to the top-level document.
            if (e.Url != _browser.Url)
                return;
            // Unsubscribing first makes cargarDatos run once per Mostrar call. The arguments are
            // positional and reach the script in this order.
            _browser.DocumentCompleted -= Browser_DocumentCompleted;
            _browser.Document.InvokeScript("cargarDatos", new object[] { _empresa, _periodo, _factorInicial, _numeroComprobanteInicial });
        }
    }
}
