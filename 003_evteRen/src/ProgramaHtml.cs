/*
 * Shows the program selection screen from programa.html, using a ProgramaBridge that carries the
 * host's accept callback. When the page reports it has loaded, the program list is sent to its
 * cargarProgramas function as JSON. The handler removes itself on its first call, so the list is
 * sent once per Mostrar call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Newtonsoft.Json;


namespace evteRen
{
    public class ProgramaHtml
    {
        private readonly WebBrowser _browser;
        private readonly List<ProgramaItem> _programas;
        private readonly Action<int, string> _onAceptar;

        public ProgramaHtml(WebBrowser browser, List<ProgramaItem> programas, Action<int, string> onAceptar)
        {
            _browser = browser;
            _programas = programas;
            _onAceptar = onAceptar;
        }

        public void Mostrar()
        {
            _browser.ObjectForScripting = new ProgramaBridge(_onAceptar);
            string filePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                           "programa.html");
            _browser.Navigate(filePath);
            // The handler is attached after Navigate starts, and it runs on the first
            // DocumentCompleted it receives.
            _browser.DocumentCompleted += Browser_DocumentCompleted;
        }

        private void Browser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            _browser.DocumentCompleted -= Browser_DocumentCompleted;
            var json = JsonConvert.SerializeObject(_programas);
            _browser.Document.InvokeScript("cargarProgramas", new object[] { json });
        }
    }

    /// <summary>
    /// Each item serializes to an object with Id and Nombre keys in the JSON array sent to the
    /// page.
    /// </summary>
    public class ProgramaItem
    {
        public int Id { get; set; }
        public string Nombre { get; set; }
    }
}
