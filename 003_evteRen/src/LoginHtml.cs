/*
 * Shows the login screen from login.html and connects it to a LoginBridge that checks credentials
 * through the host's callback. Failed logins come back to MostrarError, which passes the message
 * to the page's showError function.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace evteRen
{
    public class LoginHtml
    {
        private WebBrowser _browser;
        private Func<string, string, string, bool> _validar;
        private Action<string, string> _onLoginOk;
        private Action _onVolver;

        public LoginHtml(WebBrowser browser,
                         Func<string, string, string, bool> validar,
                         Action<string, string> onLoginOk,
                         Action onVolver)
        {
            _browser = browser;
            _validar = validar;
            _onLoginOk = onLoginOk;
            _onVolver = onVolver;
        }

        public void Mostrar()
        {
            _browser.ObjectForScripting = new LoginBridge(_validar, _onLoginOk, MostrarError, _onVolver);
            string filePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                           "login.html");
            _browser.Navigate(filePath);
        }

        private void MostrarError(string msg)
        {
            // Backslashes are doubled before quotes are escaped, so the backslashes added for
            // quotes are not doubled again; for example, a'b becomes a\'b.
            string mensaje = msg.Replace("\\", "\\\\").Replace("'", "\\'");
            _browser.Document.InvokeScript("showError", new object[] { mensaje });
        }
    }
}
