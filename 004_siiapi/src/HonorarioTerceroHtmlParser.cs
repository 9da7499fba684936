/*
 * Holds one third-party fee receipt and the parsed report that groups those receipts with the
 * report's period, RUT and count. Every value is kept as text.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text.RegularExpressions;

namespace sii_api
{
    internal sealed class HonorarioTerceroRow
    {
        public string Numero { get; set; }
        public string Estado { get; set; }
        public string FechaBoleta { get; set; }
        public string RutReceptor { get; set; }
        public string DvReceptor { get; set; }
        public string NombreReceptor { get; set; }
        public string Brutos { get; set; }
        public string Retenidos { get; set; }
        public string Pagado { get; set; }
    }

    internal sealed class HonorarioTerceroReport
    {
        public string Periodo { get; set; }
        public string Rut { get; set; }
        public string Dv { get; set; }
        public string CantidadBoletas { get; set; }
        /// <summary>
        /// Both converters write every entry of this list, and they count its rows when
        /// CantidadBoletas has no digits.
        /// </summary>
        public List<HonorarioTerceroRow> FilasVigentes { get; set; }
    }

    /// <summary>
    /// Reads the third-party receipts page. The summary comes from the inputs named as the own
    /// page's keys (anio_consulta, mes_consulta, rut_arrastre, dv_arrastre, cant_boletas). Each
    /// table row of at least eight cells whose first cell is a number is a receipt, in the order
    /// numero, estado, fecha, RUT-DV, nombre, brutos, retenidos, pagado; an anulled one is left out.
    /// </summary>
    internal static class HonorarioTerceroHtmlParser
    {
        private static readonly Regex RxInput =
            new Regex(@"<input\b(?=[^>]*\bname\s*=\s*[""'](?<key>[^""']+)[""'])(?=[^>]*\bvalue\s*=\s*[""'](?<val>[^""']*)[""'])[^>]*>",
                      RegexOptions.IgnoreCase);
        private static readonly Regex RxFila = new Regex(@"<tr\b[^>]*>(?<fila>.*?)</tr>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex RxCelda = new Regex(@"<td\b[^>]*>(?<celda>.*?)</td>", RegexOptions.IgnoreCase | RegexOptions.Singleline);

        public static HonorarioTerceroReport Parse(string html)
        {
            var valores = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (Match m in RxInput.Matches(html ?? ""))
                valores[m.Groups["key"].Value] = Texto(m.Groups["val"].Value);

            var report = new HonorarioTerceroReport
            {
                Periodo = Valor(valores, "anio_consulta") + Valor(valores, "mes_consulta"),
                Rut = Valor(valores, "rut_arrastre"),
                Dv = Valor(valores, "dv_arrastre"),
                CantidadBoletas = Valor(valores, "cant_boletas"),
                FilasVigentes = new List<HonorarioTerceroRow>()
            };

            foreach (Match fila in RxFila.Matches(html ?? ""))
            {
                var celdas = new List<string>();
                foreach (Match celda in RxCelda.Matches(fila.Groups["fila"].Value))
                    celdas.Add(Texto(celda.Groups["celda"].Value));
                if (celdas.Count < 8 || !Regex.IsMatch(celdas[0], @"^\d+$")) continue;
                if (celdas[1].StartsWith("ANUL", StringComparison.OrdinalIgnoreCase)) continue;

                // "12.345.678-9" gives the RUT 12345678 and the check digit 9.
                string rut = celdas[3].Replace(".", "");
                int guion = rut.LastIndexOf('-');
                report.FilasVigentes.Add(new HonorarioTerceroRow
                {
                    Numero = celdas[0],
                    Estado = celdas[1],
                    FechaBoleta = celdas[2],
                    RutReceptor = guion < 0 ? rut : rut.Substring(0, guion),
                    DvReceptor = guion < 0 ? "" : rut.Substring(guion + 1),
                    NombreReceptor = celdas[4],
                    Brutos = celdas[5],
                    Retenidos = celdas[6],
                    Pagado = celdas[7]
                });
            }
            return report;
        }

        private static string Valor(Dictionary<string, string> valores, string key)
        {
            string v;
            return valores.TryGetValue(key, out v) ? v : "";
        }

        /// <summary>
        /// Drops the tags inside a cell, decodes entities such as &amp;amp; and folds white space.
        /// </summary>
        private static string Texto(string html)
        {
            string texto = WebUtility.HtmlDecode(Regex.Replace(html, "<[^>]*>", " "));
            return Regex.Replace(texto, @"\s+", " ").Trim();
        }
    }
}
