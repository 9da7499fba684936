/*
 * Runs the sii_api portal calls against a local `sii_portal.PortalSii` on port 18089, which serves
 * the taxpayer and documents in datos.txt. The class fixture starts that server and logs in once.
 * Every test reuses its cookie list and TOKEN value, the token going to the register services as
 * conversationId. Files are written under a folder unique to each test instance.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace sii_api.Tests
{
    /// <summary>
    /// Runs the portal calls against the stand-in in stubs/sii-portal, which App.config points
    /// the client at, with the taxpayer and documents of its datos.txt.
    /// </summary>
    public class SiiPortalClientTests : IClassFixture<SiiPortalClientTests.Portal>
    {
        /// <summary>
        /// Field initializers run in declaration order, so the server is listening before Login
        /// posts to it.
        /// </summary>
        public sealed class Portal : IDisposable
        {
            private readonly sii_portal.PortalSii _portal =
                new sii_portal.PortalSii(18089, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos.txt"));
            public readonly SiiLoginResult Login = SiiPortalLogin.Login("76086428-5", "76086428", "5", "clave-prueba", "https://www4.sii.cl/consdcvinternetui/");
            /// <summary>
            /// First throws when the login gave no TOKEN cookie.
            /// </summary>
            public string Token { get { return Login.CookieList.First(c => c.Name == "TOKEN").Value; } }
            public void Dispose() { _portal.Dispose(); }
        }

        private readonly Portal _portal;
        /// <summary>
        /// A new GUID per instance, and xUnit builds one instance per test, so saved CSVs never
        /// collide.
        /// </summary>
        private readonly string _carpeta = Path.Combine(Path.GetTempPath(), "sii_api_tests", Guid.NewGuid().ToString("N"));

        public SiiPortalClientTests(Portal portal)
        {
            _portal = portal;
        }

        [Fact]
        public void Login_DaTokenAlContribuyenteYRechazaOtraClave()
        {
            Assert.True(_portal.Login.Success);
            Assert.NotEmpty(_portal.Token);

            // A wrong password must give Success false and set no TOKEN.
            SiiLoginResult rechazado = SiiPortalLogin.Login("76086428-5", "76086428", "5", "otra", "https://www4.sii.cl/consdcvinternetui/");
            Assert.False(rechazado.Success);
            Assert.DoesNotContain(rechazado.CookieList, c => c.Name == "TOKEN");
        }

        [Fact]
        public void Compras_GuardaElDetalleYAvisaSinDatos()
        {
            string json = SiiDetalleCompraExportService.GetDetalleCompraExport(_portal.Login.CookieList, "76086428", "5", "202607", 0, "RCV_DDETC", _portal.Token);
            string[] lineas = File.ReadAllLines(SiiExportSaver.SaveCsvFromJson(json, _carpeta));

            // One header line plus three purchase documents for 202607.
            Assert.Equal(4, lineas.Length);
            Assert.StartsWith("Nro;Tipo Doc;Tipo Compra;RUT Proveedor", lineas[0]);
            Assert.Equal("1;33;Del Giro;77777777-7;FERRETERIA EL CLAVO LTDA;1501;03/07/2026;03/07/2026;;0;100000;19000;0;;119000", lineas[1]);

            // Period 202601 has no lines, so saving throws the "Respuesta sin data" message.
            string vacio = SiiDetalleCompraExportService.GetDetalleCompraExport(_portal.Login.CookieList, "76086428", "5", "202601", 0, "RCV_DDETC", _portal.Token);
            Assert.Contains("sin data", Assert.ThrowsAny<Exception>(() => SiiExportSaver.SaveCsvFromJson(vacio, _carpeta)).Message);
        }

        [Fact]
        public void Ventas_SiElDetalleSeRechazaSePideYDescargaElArchivo()
        {
            var cookies = _portal.Login.CookieList;
            string detalle = SiiDetalleVentaExportService.GetDetalleVentaExport(cookies, "76086428", "5", "202607", 0, "RCV_DDETV", _portal.Token);
            // The sales detail is refused, and the thrown message carries the portal's text, which
            // mentions a maximum.
            Assert.Contains("maximo", Assert.ThrowsAny<Exception>(() => SiiExportSaver.SaveCsvFromJson(detalle, _carpeta)).Message);

            long total = SiiRcvResumenService.GetTotDocRes(SiiRcvResumenService.GetResumen(cookies, "76086428", "5", "202607", "VENTA", "REGISTRO", _portal.Token));
            // The summary counts 4 sales documents, which the downloaded file must match.
            Assert.Equal(4, total);

            // The order of these four polls matters. Before any request the control answers
            // nothing. The request (solicitar true) reports EN_PROCESO, as does the first poll
            // after it, and only the next poll gives the file address.
            Assert.Equal("", SiiCtrlAsyncHelper.GetUrlObtenerArchivoBlob(SiiGetCtrlAsync.GetCtrlAsync(cookies, "76086428", "5", "202607", "VENTA", "", "4", false, _portal.Token)));
            Assert.Equal("EN_PROCESO", SiiCtrlAsyncHelper.GetUrlObtenerArchivoBlob(SiiGetCtrlAsync.GetCtrlAsync(cookies, "76086428", "5", "202607", "VENTA", "", "4", true, _portal.Token)));
            Assert.Equal("EN_PROCESO", SiiCtrlAsyncHelper.GetUrlObtenerArchivoBlob(SiiGetCtrlAsync.GetCtrlAsync(cookies, "76086428", "5", "202607", "VENTA", "", "4", false, _portal.Token)));
            string url = SiiCtrlAsyncHelper.GetUrlObtenerArchivoBlob(SiiGetCtrlAsync.GetCtrlAsync(cookies, "76086428", "5", "202607", "VENTA", "", "4", false, _portal.Token));

            string[] lineas = File.ReadAllLines(SiiArchivoDownloader.DescargarArchivo(url, Path.Combine(_carpeta, "ventas.csv"), cookies));
            // One header line plus the 4 documents counted in the summary.
            Assert.Equal(5, lineas.Length);
            Assert.Equal("4;34;Del Giro;12345678-5;MARIA SOTO;403;21/07/2026;21/07/2026;;;45000;0;0;45000", lineas[4]);
        }

        [Fact]
        public void Boletas_JuntaLosTotalesDiariosDeAmbosTiposPorFecha()
        {
            var cookies = _portal.Login.CookieList;
            string xml = BoletasCsvGenerator.GenerarXmlBoletas(
                SiiObtieneListaBoletaMes.obtieneListaBoletasMes(cookies, "76086428", "5", "202607", "39", _portal.Token),
                SiiObtieneListaBoletaMes.obtieneListaBoletasMes(cookies, "76086428", "5", "202607", "41", _portal.Token));

            var filas = XElement.Parse(xml).Elements("fila")
                .Select(f => (string)f.Element("tipo_doc") + " " + (string)f.Element("fecha") + " " + (string)f.Element("totalDocumentos") + " " +
                    (string)f.Element("montoNeto") + " " + (string)f.Element("montoIva") + " " + (string)f.Element("montoExento") + " " + (string)f.Element("montoTotal"));
            // Rows are ordered by date and then type, so type 39 on 04/07 precedes type 41 on the
            // same day. The totals check out: 15000 + 2850 = 17850, 20000 + 3800 = 23800, and the
            // exempt 3000 totals 3000.
            Assert.Equal(new[] { "39 01/07/2026 2 15000 2850 0 17850", "39 04/07/2026 1 20000 3800 0 23800", "41 04/07/2026 1 0 0 3000 3000" }, filas);
        }

        [Fact]
        public void PagoElectronico_DaUnaFilaPorDiaDeTipo48()
        {
            string xml = PagoElectronicasCsvGenerator.GenerarXml(
                SiiObtieneListaBoletaMes.obtieneListaBoletasMes(_portal.Login.CookieList, "76086428", "5", "202607", "48", _portal.Token));

            // Single requires exactly one day with type 48 documents.
            XElement fila = XElement.Parse(xml).Elements("fila").Single();
            Assert.Equal("48", (string)fila.Element("tipo_doc"));
            Assert.Equal("2", (string)fila.Element("totalDocumentos"));
            Assert.Equal("11900", (string)fila.Element("montoTotal"));
        }

        [Fact]
        public void Honorarios_LeeAmbosInformesYLosPasaAlCsv()
        {
            var cookies = _portal.Login.CookieList;
            string propias = getDetalleHonorario.GetInformeMensualHtml(cookies, "2026", "07", "76086428", "5", 0);
            string terceros = getDetalleHonorarioTercero.GetInformeMensualHtml(cookies, "2026", "07", "76086428", "5", 0);

            string[] lineas = File.ReadAllLines(HonorarioCsvConverter.ConvertirHtmlACsvTercero(propias, terceros, Path.Combine(_carpeta, "hon.csv")));
            // Count 2 is one own receipt plus one third-party receipt. The own receipt 55 comes
            // first and is the only one with a barcode.
            Assert.Equal(new[]
            {
                "periodo;rut;dv;cant_boletas",
                "202607;76086428;5;2",
                "nroboleta;rutemisor;dvemisor;nombre_emisor;fecha_boleta;totalhonorarios;retencion_receptor;honorariosliquidos;estado;codigobarras",
                "55;12345678;5;MARIA SOTO;05/07/2026;100000;15250;84750;N;1234567855",
                "7;11111111;1;JUAN PEREZ;12/07/2026;60000;9150;50850;VIGENTE;"
            }, lineas);
        }
    }
}
