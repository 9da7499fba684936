/*
 * Shows the menu page from menu.html with a MenuBridge, carrying the host's action callback, as the
 * script object. After the page loads,
 * it sends the page the user name, the company names as JSON and a JSON list of years. The load
 * handler detaches itself on its first call, so the data is sent once.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json;


namespace evteRen
{
    public class MenuHtml
    {
        private WebBrowser _browser;
        private string _usuario;
        private string[] _empresas;
        private Action<string, string, string> _onAccion;

        public MenuHtml(WebBrowser browser, string usuario, string[] empresas, Action<string, string, string> onAccion = null)
        {
            _onAccion = onAccion;
            _browser = browser;
            _usuario = usuario;
            _empresas = empresas;
        }

        public void Mostrar()
        {
            _browser.ObjectForScripting = new MenuBridge(_onAccion);
            string filePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "menu.html");
            _browser.Navigate(filePath);

            // Después de que cargue, inyectamos usuario y empresas
            _browser.DocumentCompleted += Browser_DocumentCompleted;
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            _browser.DocumentCompleted -= Browser_DocumentCompleted;

            int currentYear = DateTime.Now.Year; 
            // Years run from the current year down to 2020; for example, a current year of 2023
            // gives a count of 4 and the array 2023, 2022, 2021, 2020. A current year before 2020
            // would make the count negative, and Enumerable.Range would throw.
            int[] años = Enumerable.Range(2020, currentYear - 2020 + 1).Reverse().ToArray();
            string jsonEmpresas = JsonConvert.SerializeObject(_empresas);
            string jsonAños = JsonConvert.SerializeObject(años);
            // cargarDatos receives three arguments: the user name as plain text and two JSON
            // strings.
            _browser.Document.InvokeScript("cargarDatos", new object[] { _usuario, jsonEmpresas, jsonAños });
        }
    }
}
