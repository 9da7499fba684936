/*
 * Writes fee-receipt report pages as semicolon-separated UTF-8 files. Each file has a summary
 * header (periodo;rut;dv;cant_boletas) and one summary line, followed by a ten-column receipt
 * header and one line per kept receipt. In own-receipt pages, xml_values entries give the summary,
 * CantidadFilas gives the row count and indexed arr_informe_mensual entries give each receipt.
 * Third-party pages are read through HonorarioTerceroHtmlParser. Every field passes through Safe,
 * which swaps semicolons for commas so that no value can add a column.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace sii_api
{
    /// <summary>
    /// Convierte el HTML de "Honorarios Emitidos" del SII en CSV.
    /// </summary>
    public static class HonorarioCsvConverter
    {
        /// <summary>
        /// Picks up summary pairs written as xml_values['key'] = "value"; in the page script.
        /// </summary>
        private static readonly Regex RxXmlValue =
            new Regex(@"xml_values\['(?<key>[^']+)'\]\s*=\s*""(?<val>[^""]*)""\s*;",
                      RegexOptions.IgnoreCase | RegexOptions.Compiled);

        private static readonly Regex RxArrSimple =
            new Regex(@"arr_informe_mensual\['(?<key>[^']+?)_(?<idx>\d+)'\]\s*=\s*""(?<val>[^""]*)""\s*;",
                      RegexOptions.IgnoreCase | RegexOptions.Compiled);

        private static readonly Regex RxArrFormatMiles =
            new Regex(@"arr_informe_mensual\['(?<key>[^']+?)_(?<idx>\d+)'\]\s*=\s*formatMiles\(""(?<val>[^""]*)""",
                      RegexOptions.IgnoreCase | RegexOptions.Compiled);

        private static readonly Regex RxCantidadFilas =
            new Regex(@"CantidadFilas\s*=\s*(?<n>\d+)\s*;",
                      RegexOptions.IgnoreCase | RegexOptions.Compiled);

        /// <summary>
        /// Convierte el HTML en CSV y retorna la ruta completa del archivo creado.
        /// </summary>
        /// <param name="html">HTML retornado por el SII.</param>
        /// <param name="outputCsvPath">Ruta completa del CSV a generar.</param>
        public static string ConvertirHtmlACsv(string html, string outputCsvPath)
        {
            // Throws ArgumentException for blank HTML. It throws a plain Exception when
            // cant_boletas is the text "0" or no row count is found, so no file is written in
            // either case.
            if (string.IsNullOrWhiteSpace(html))
                throw new ArgumentException("HTML vacío.");

            var values = ParseXmlValues(html);

            string rut = Get(values, "rut_arrastre");
            string dv = Get(values, "dv_arrastre");
            string anio = Get(values, "anio_consulta");
            string mes = Get(values, "mes_consulta");
            string cantBoletasText = Get(values, "cant_boletas");

            // The year and month are joined with no separator.
            string periodo = anio + mes;
            int n = DetectCantidadFilas(html);

            var sb = new StringBuilder();
            sb.AppendLine("periodo;rut;dv;cant_boletas");
            sb.AppendLine(Safe(periodo) + ";" + Safe(rut) + ";" + Safe(dv) + ";" + Safe(cantBoletasText));

            // The check is on the raw text: "0" stops here, but "00" or an empty cant_boletas with
            // a positive row count goes on.
            if (cantBoletasText=="0" || n == 0) {
                throw new Exception("No hay datos");
            }

            var informe = ParseInformeMensual(html, n);

            if (informe.Count == 0)
            {
                Save(outputCsvPath, sb);
                return outputCsvPath;
            }

            sb.AppendLine("nroboleta;rutemisor;dvemisor;nombre_emisor;fecha_boleta;totalhonorarios;retencion_receptor;honorariosliquidos;estado;codigobarras");

            foreach (var row in informe)
            {
                // Estado is compared case-sensitively here, after Safe trims it.
                string estado = Safe(Get(row, "estado"));

                // Solo vigentes
                if (estado!="N") continue;

                string linea =
                    Safe(Get(row, "nroboleta")) + ";" +
                    Safe(Get(row, "rutemisor")) + ";" +
                    Safe(Get(row, "dvemisor")) + ";" +
                    Safe(Get(row, "nombre_emisor")) + ";" +
                    Safe(Get(row, "fecha_boleta")) + ";" +
                    Safe(Get(row, "totalhonorarios")) + ";" +
                    Safe(Get(row, "retencion_receptor")) + ";" +
                    Safe(Get(row, "honorariosliquidos")) + ";" +
                    Safe(Get(row, "estado")) + ";" +
                    Safe(Get(row, "codigobarras"));

                sb.AppendLine(linea);
            }

            Save(outputCsvPath, sb);
            return outputCsvPath;
        }

        /// <summary>
        /// Passes an empty own-receipt page, so only the third-party part runs.
        /// </summary>
        public static string ConvertirHtmlACsvTercero(string html, string outputCsvPath)
        {
            return ConvertirHtmlACsvTercero("", html, outputCsvPath);
        }

        /// <summary>
        /// Never throws on empty input: when both pages are blank it still writes both header
        /// lines, with empty summary fields and a count of 0. Own receipts come first. Their
        /// periodo, rut and dv take precedence, and the third-party report only fills the values
        /// still blank.
        /// </summary>
        public static string ConvertirHtmlACsvTercero(string htmlHon, string htmlHonTercero, string outputCsvPath)
        {
            var filas = new List<string[]>();
            string periodo = "";
            string rut = "";
            string dv = "";
            long cantBoletas = 0;

            if (!string.IsNullOrWhiteSpace(htmlHon))
            {
                var valuesHon = ParseXmlValues(htmlHon);
                string rutHon = Get(valuesHon, "rut_arrastre");
                string dvHon = Get(valuesHon, "dv_arrastre");
                string periodoHon = Get(valuesHon, "anio_consulta") + Get(valuesHon, "mes_consulta");
                string cantBoletasText = Get(valuesHon, "cant_boletas");

                periodo = periodoHon;
                rut = rutHon;
                dv = dvHon;

                int nHon = DetectCantidadFilas(htmlHon);
                if (nHon > 0)
                {
                    var informeHon = ParseInformeMensual(htmlHon, nHon);
                    foreach (var row in informeHon)
                    {
                        // Estado is compared ignoring case after trimming.
                        if (!Safe(Get(row, "estado")).Equals("N", StringComparison.OrdinalIgnoreCase))
                            continue;

                        filas.Add(new[]
                        {
                            Get(row, "nroboleta"),
                            Get(row, "rutemisor"),
                            Get(row, "dvemisor"),
                            Get(row, "nombre_emisor"),
                            Get(row, "fecha_boleta"),
                            Get(row, "totalhonorarios"),
                            Get(row, "retencion_receptor"),
                            Get(row, "honorariosliquidos"),
                            Get(row, "estado"),
                            Get(row, "codigobarras")
                        });
                    }
                }

                // Here filas.Count is the number of own rows kept, and it is used only when
                // cant_boletas has no digits.
                cantBoletas += ParseCountOrRows(cantBoletasText, filas.Count);
            }

            if (!string.IsNullOrWhiteSpace(htmlHonTercero))
            {
                var report = HonorarioTerceroHtmlParser.Parse(htmlHonTercero);

                if (string.IsNullOrWhiteSpace(periodo)) periodo = report.Periodo;
                if (string.IsNullOrWhiteSpace(rut)) rut = report.Rut;
                if (string.IsNullOrWhiteSpace(dv)) dv = report.Dv;

                foreach (var row in report.FilasVigentes)
                {
                    // Third-party rows have no barcode, so the last column is left empty.
                    filas.Add(new[]
                    {
                        row.Numero,
                        row.RutReceptor,
                        row.DvReceptor,
                        row.NombreReceptor,
                        row.FechaBoleta,
                        row.Brutos,
                        row.Retenidos,
                        row.Pagado,
                        row.Estado,
                        ""
                    });
                }

                // The summary count adds both sources, so an own count of "12" plus a third-party
                // count of "3" gives 15.
                cantBoletas += ParseCountOrRows(report.CantidadBoletas, report.FilasVigentes.Count);
            }

            var sb = new StringBuilder();
            sb.AppendLine("periodo;rut;dv;cant_boletas");
            sb.AppendLine(string.Format("{0};{1};{2};{3}", Safe(periodo), Safe(rut), Safe(dv), cantBoletas));
            sb.AppendLine("nroboleta;rutemisor;dvemisor;nombre_emisor;fecha_boleta;totalhonorarios;retencion_receptor;honorariosliquidos;estado;codigobarras");

            foreach (var fila in filas)
            {
                // Values are cleaned in place just before each line is written.
                for (int i = 0; i < fila.Length; i++) fila[i] = Safe(fila[i]);
                sb.AppendLine(string.Join(";", fila));
            }

            Save(outputCsvPath, sb);
            return outputCsvPath;
        }

        /// <summary>
        /// Strips every non-digit before parsing, so "1.234" gives 1234. When no digits remain, or
        /// the number is too large for long, rowCount is returned instead.
        /// </summary>
        private static long ParseCountOrRows(string count, int rowCount)
        {
            string digits = Regex.Replace(count ?? "", "[^0-9]", "");
            long parsed;
            return long.TryParse(digits, out parsed) ? parsed : rowCount;
        }

        /// <summary>
        /// A key that appears twice keeps its last value.
        /// </summary>
        private static Dictionary<string, string> ParseXmlValues(string html)
        {
            var dict = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (Match m in RxXmlValue.Matches(html))
                dict[m.Groups["key"].Value.Trim()] = m.Groups["val"].Value.Trim();
            return dict;
        }

        /// <summary>
        /// Uses the same index rules as the XML converter but returns a list in index order 1..n.
        /// An index with no matches becomes an empty dictionary.
        /// </summary>
        private static List<Dictionary<string, string>> ParseInformeMensual(string html, int n)
        {
            var rows = new Dictionary<int, Dictionary<string, string>>();
            for (int i = 1; i <= n; i++)
                rows[i] = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            foreach (Match m in RxArrSimple.Matches(html))
            {
                int idx = int.Parse(m.Groups["idx"].Value);
                if (!rows.ContainsKey(idx)) continue;
                rows[idx][m.Groups["key"].Value.Trim()] = m.Groups["val"].Value.Trim();
            }

            foreach (Match m in RxArrFormatMiles.Matches(html))
            {
                int idx = int.Parse(m.Groups["idx"].Value);
                if (!rows.ContainsKey(idx)) continue;
                rows[idx][m.Groups["key"].Value.Trim()] = m.Groups["val"].Value.Trim();
            }

            var list = new List<Dictionary<string, string>>();
            for (int i = 1; i <= n; i++) list.Add(rows[i]);

            return list;
        }

        private static int DetectCantidadFilas(string html)
        {
            var m = RxCantidadFilas.Match(html);
            if (m.Success)
            {
                int x;
                if (int.TryParse(m.Groups["n"].Value, out x)) return x;
            }

            return 0;
        }

        /// <summary>
        /// Unlike Safe, this returns a stored value unchanged.
        /// </summary>
        private static string Get(Dictionary<string, string> dict, string key)
        {
            if (dict == null) return "";
            string v;
            return dict.TryGetValue(key, out v) ? v : "";
        }

        /// <summary>
        /// Semicolons become commas so a value cannot split into extra CSV columns, and CR and LF
        /// become spaces.
        /// </summary>
        private static string Safe(string s)
        {
            if (s == null) return "";
            return s
                .Replace("\r", " ")
                .Replace("\n", " ")
                .Replace(";", ",")
                .Trim();
        }

        /// <summary>
        /// Creates the target directory when needed and overwrites any existing file, writing UTF-8
        /// without a byte order mark.
        /// </summary>
        private static void Save(string path, StringBuilder sb)
        {
            string dir = Path.GetDirectoryName(path);
            if (!string.IsNullOrEmpty(dir))
                Directory.CreateDirectory(dir);

            File.WriteAllText(path, sb.ToString(), new UTF8Encoding(false));
        }
    }
}
