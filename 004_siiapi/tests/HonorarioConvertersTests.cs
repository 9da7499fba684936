/*
 * Checks the fee-receipt converters offline against hand-written page text. Propias holds the
 * script assignments of the company's own monthly report, and Terceros the hidden input and table
 * of the third-party report. The tests check the CSV, the XML and the refusal of an empty report.
 */
using System.IO;
using Xunit;

namespace sii_api.Tests
{
    public class HonorarioConvertersTests
    {
        /// <summary>
        /// Declares 2 receipts. Number 10 has state N, a name containing ;, &amp; and brackets, and
        /// an amount wrapped in formatMiles. Number 11 has state A and only its number.
        /// </summary>
        private const string Propias =
            "<script>xml_values['rut_arrastre'] = \"76123456\"; xml_values['dv_arrastre'] = \"K\";" +
            "xml_values['anio_consulta'] = \"2026\"; xml_values['mes_consulta'] = \"03\"; xml_values['cant_boletas'] = \"2\";" +
            "CantidadFilas = 2;" +
            "arr_informe_mensual['nroboleta_1'] = \"10\"; arr_informe_mensual['estado_1'] = \"N\";" +
            "arr_informe_mensual['rutemisor_1'] = \"11111111\"; arr_informe_mensual['dvemisor_1'] = \"1\";" +
            "arr_informe_mensual['nombre_emisor_1'] = \"Ana; Perez & Cia [SpA]\"; arr_informe_mensual['totalhonorarios_1'] = formatMiles(\"1000\");" +
            "arr_informe_mensual['nroboleta_2'] = \"11\"; arr_informe_mensual['estado_2'] = \"A\";</script>";

        /// <summary>
        /// Declares 1 receipt, plus a header row and two data rows. Row 5 is VIGENTE, with a dotted
        /// RUT and a bold, entity-escaped name. Row 6 is ANULADA.
        /// </summary>
        private const string Terceros =
            "<input type=\"hidden\" name=\"cant_boletas\" value=\"1\">" +
            "<table><tr><th>Nro</th></tr>" +
            "<tr><td>5</td><td>VIGENTE</td><td>01/03/2026</td><td>12.345.678-9</td><td><b>Juan &amp; Cia</b></td><td>2.000</td><td>275</td><td>1.725</td></tr>" +
            "<tr><td>6</td><td>ANULADA</td><td>02/03/2026</td><td>9.876.543-2</td><td>Otro</td><td>1</td><td>1</td><td>1</td></tr></table>";

        [Fact]
        public void RetencionEscribeBoletasPropiasVigentesYDeTerceros()
        {
            // All runs write to the same temp path, overwriting the previous output.
            string ruta = Path.Combine(Path.GetTempPath(), "sii_api_tests", "honorario.csv");

            HonorarioCsvConverter.ConvertirHtmlACsvTercero(Propias, Terceros, ruta);

            // The period is year plus month, 2026 and 03 giving 202603. The count 3 is the sum of
            // 2 and 1, even though only two receipts are written. Receipt 10 has its ; replaced by
            // a comma and 1000 taken out of formatMiles. Receipts 11 (A) and 6 (ANULADA) are left
            // out. Row 5 has its RUT split into 12345678 and 9 without dots and its name untagged
            // and unescaped, while its amounts keep their thousands dots.
            Assert.Equal(new[]
            {
                "periodo;rut;dv;cant_boletas",
                "202603;76123456;K;3",
                "nroboleta;rutemisor;dvemisor;nombre_emisor;fecha_boleta;totalhonorarios;retencion_receptor;honorariosliquidos;estado;codigobarras",
                "10;11111111;1;Ana, Perez & Cia [SpA];;1000;;;N;",
                "5;12345678;9;Juan & Cia;01/03/2026;2.000;275;1.725;VIGENTE;"
            }, File.ReadAllLines(ruta));
        }

        [Fact]
        public void ConvertirTotalUneFilasPropiasYDeTercerosSinConexion()
        {
            string xml = HonConvierteXml.ConvertirTotal(Propias, Terceros, "empresa", "");

            // Own receipts come first in the XML, with the RUT and check digit joined by a dash.
            Assert.StartsWith("<tabla><fila><numero>10</numero><rut>11111111-1</rut>", xml);
            Assert.Contains("<fila><numero>5</numero><rut>12345678-9</rut><razon_social>Juan &amp; Cia</razon_social>", xml);
            Assert.DoesNotContain("<numero>11</numero>", xml);
            Assert.DoesNotContain("<numero>6</numero>", xml);
            Assert.EndsWith("</fila></tabla>", xml);
            // In the XML the name keeps its ;, unlike the CSV.
            Assert.Equal("Ana; Perez & Cia [SpA]", System.Xml.Linq.XDocument.Parse(xml).Root.Element("fila").Element("razon_social").Value);
        }

        [Fact]
        public void ConvertirHtmlACsvSinBoletasLanzaError()
        {
            string ruta = Path.Combine(Path.GetTempPath(), "sii_api_tests", "vacio.csv");
            File.Delete(ruta);

            // A report declaring zero receipts throws.
            Assert.Throws<System.Exception>(() => HonorarioCsvConverter.ConvertirHtmlACsv("xml_values['cant_boletas'] = \"0\"; CantidadFilas = 1;", ruta));
            Assert.False(File.Exists(ruta));
        }
    }
}
