/*
 * Connects a WebBrowser to the RUT page. Mostrar installs a RutBridge and loads rut.html from the
 * program folder. Validation failures are shown through the page's showError function, fall back
 * to a message box, or are suppressed while omitirError returns true.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace evteRen
{
    public class RutHtml
    {
        private readonly WebBrowser _browser;
        private readonly Func<string, bool> _validarRut;
        private readonly Action<string> _onRutOk;
        private readonly Func<bool> _omitirError;

        public RutHtml(WebBrowser browser, Func<string, bool> validarRut, Action<string> onRutOk, Func<bool> omitirError = null)
        {
            _browser = browser;
            _validarRut = validarRut;
            _onRutOk = onRutOk;
            _omitirError = omitirError;
        }

        public void Mostrar()
        {
            // The bridge is attached before navigation so the page's script can reach it once the
            // page loads.
            _browser.ObjectForScripting = new RutBridge(
                validarRut: _validarRut,
                ok: (rut) => _onRutOk(rut),
                fail: (msg) => { if (_omitirError == null || !_omitirError()) MostrarError(msg); }
            );

            string rutaHtml = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "rut.html");
            _browser.Navigate(rutaHtml);
        }

        private void MostrarError(string msg)
        {
            try
            {
                // InvokeScript hands the text over as a value, so it needs no escaping.
                _browser.Document.InvokeScript("showError", new object[] { msg ?? "" });
            }
            catch
            {
                // This covers the cases where no document is loaded yet or the script call throws.
                MessageBox.Show(msg, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
    }
}
