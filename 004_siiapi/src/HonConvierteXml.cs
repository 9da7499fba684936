/*
 * Builds an XML table of fee receipts from report page markup, in two forms: own receipts read
 * from script assignments to arr_informe_mensual, and third-party receipts taken from an already
 * parsed report. Convertir finds the row count, gathers each indexed row's fields into a
 * dictionary, and writes a fila element for each row whose estado is N. ConvertirTercero writes a
 * fila element for every row of the parsed report and escapes the values. When a connection string
 * is given, each converter opens one OleDb connection for its whole run and calls
 * buscar_cuenta_retencion once per row for the issuer's latest withholding account, cost centre
 * and auxiliary. ConvertirTotal runs both converters and merges their rows under one tabla root.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace sii_api
{
    /// <summary>
    /// Encargada de convertir el resultado de la consulta de honorarios en xml
    /// </summary>
    public static class HonConvierteXml
    {
        /// <summary>
        /// Returns an empty string for blank input or when no positive row count is found.
        /// Otherwise it returns a tabla element, and that element is empty if no row has estado N.
        /// </summary>
        public static string Convertir(string html, string empresa, string strconexion_cliente_pivote)
        {
            if (string.IsNullOrWhiteSpace(html))
                return "";

            // Cuántas filas hay
            int n = DetectCantidadFilas(html);
            if (n <= 0)
                return "";

            // Parsear arreglos a Dictionary por idx
            var rows = ParseArrInforme(html, n);
            
            // One connection serves every lookup in the loop. With no connection string the
            // lookups are skipped and every account field stays empty.
            var con = string.IsNullOrWhiteSpace(strconexion_cliente_pivote) ? null : new OleDbConnection(strconexion_cliente_pivote);
            if (con != null)
                con.Open();

            // Construir el XML
            var output = new StringBuilder();
            output.Append("[tabla]");

            // Walks indexes 1..n as the page numbers them. ParseArrInforme pre-creates every one
            // of them, so the fallback empty dictionary only guards the lookup.
            for (int i = 1; i <= n; i++)
            {
                var r = rows.ContainsKey(i) ? rows[i] : new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

                // Campos desde arr_informe_mensual
                string numero = Get(r, "nroboleta");
                string rut = Get(r, "rutemisor");
                string dv = Get(r, "dvemisor");
                // The lookup key joins the RUT and the check digit with a hyphen, so "1234" and
                // "5" give "1234-5". With no check digit the bare RUT is used.
                string rutyd = string.IsNullOrWhiteSpace(dv) ? rut : (rut + "-" + dv);

                string nombre = Get(r, "nombre_emisor");
                string fecha = Get(r, "fecha_boleta");
                string fechaanulacion = Get(r, "fechaanulacion");
                string estado = Get(r, "estado");
                string soc = Get(r, "es_soc_profesional");
                string bruto = Get(r, "totalhonorarios");
                string retenido = Get(r, "retencion_receptor");
                string rendido = Get(r, "honorariosliquidos");


                // ";;;" means nothing was found. buscar_cuenta_retencion returns it on no match,
                // on an empty RUT or on any error, and it splits into four empty parts.
                var retencion_cuentas = (con == null) ? ";;;"  : buscar_cuenta_retencion(empresa, rutyd, "RETENCIONES",con);

                var arr_cuentas = retencion_cuentas.Split(';');
                string centro_costo = ""; string cuenta = "";string auxiliar = "";

                // Only parts 0, 1 and 3 are used; part 2, the req_auxiliar flag, is dropped. For
                // "A1;CC2;S;X9" this sets cuenta to A1, centro_costo to CC2 and auxiliar to X9.
                if (retencion_cuentas != ";;;"   )
                {
                    if (arr_cuentas[0] != "" ) cuenta = arr_cuentas[0] ;
                    if (arr_cuentas[1] != "") centro_costo = arr_cuentas[1] ;
                    if (arr_cuentas[3] != "") auxiliar = arr_cuentas[3] ;
                }



                // Solo vigentes
                if (Safe(estado)=="N")
                {
                    // Reached only when estado is exactly "N" after trimming, so rows with any
                    // other state or with no estado are left out. Elements are written with square
                    // brackets, which become angle brackets at the end; values go through Safe.
                    output.Append("[fila]");
                    output.Append("[numero]" + Safe(numero) + "[/numero]");
                    output.Append("[rut]" + Safe(rutyd) + "[/rut]");
                    output.Append("[razon_social]" + Safe(nombre) + "[/razon_social]");
                    output.Append("[fecha]" + Safe(fecha) + "[/fecha]");
                    output.Append("[fecha_anulacion]" + Safe(fechaanulacion) + "[/fecha_anulacion]");
                    output.Append("[estado]" + Safe(estado) + "[/estado]");
                    output.Append("[soc]" + Safe(soc) + "[/soc]");
                    output.Append("[bruto]" + Safe(bruto) + "[/bruto]");
                    output.Append("[retenido]" + Safe(retenido) + "[/retenido]");
                    output.Append("[pagado]" + Safe(rendido) + "[/pagado]");
                    output.Append("[cuenta]" + Safe(cuenta) + "[/cuenta]");
                    output.Append("[auxiliar]" + Safe(auxiliar) + "[/auxiliar]");
                    output.Append("[centro_costo]" + Safe(centro_costo) + "[/centro_costo]");


                    output.Append("[/fila]");
                }
            }

            output.Append("[/tabla]");

            if (con != null)
            {
                con.Close();
                con.Dispose();
            }

            // Every square bracket in the built string becomes an angle bracket; those inside field
            // values were written by Safe as character references, so a name such as "X [Y]" stays
            // "X [Y]".
            return output.ToString().Replace("[", "<").Replace("]", ">");
                
        }

        /// <summary>
        /// Returns "" for blank input or when the parsed report has no rows in FilasVigentes. Each
        /// row in that list is written, with no estado check here. As in Convertir, values go
        /// through Safe, and fecha_anulacion and soc are always empty.
        /// </summary>
        public static string ConvertirTercero(string html, string empresa, string strconexion_cliente_pivote)
        {
            if (string.IsNullOrWhiteSpace(html))
                return "";

            var report = HonorarioTerceroHtmlParser.Parse(html);
            if (report.FilasVigentes.Count == 0)
                return "";

            OleDbConnection con = null;

            try
            {
                if (!string.IsNullOrWhiteSpace(strconexion_cliente_pivote))
                {
                    con = new OleDbConnection(strconexion_cliente_pivote);
                    con.Open();
                }

                var output = new StringBuilder();
                output.Append("<tabla>");

                foreach (var row in report.FilasVigentes)
                {
                    string cuenta = "";
                    string centro_costo = "";
                    string cuenta_auxiliar = "";

                    if (con != null)
                    {
                        string rutyd = string.IsNullOrWhiteSpace(row.DvReceptor)
                            ? row.RutReceptor
                            : row.RutReceptor + "-" + row.DvReceptor;

                        // A null from the lookup is treated as ";;;". The length checks below stop
                        // a short result from throwing and leave the missing parts empty.
                        string retencion_cuentas = buscar_cuenta_retencion(empresa, rutyd, "RETENCIONES", con) ?? ";;;";
                        string[] arr_cuentas = retencion_cuentas.Split(';');
                        if (arr_cuentas.Length > 0) cuenta = arr_cuentas[0];
                        if (arr_cuentas.Length > 1) centro_costo = arr_cuentas[1];
                        if (arr_cuentas.Length > 3) cuenta_auxiliar = arr_cuentas[3];
                    }

                    output.Append("<fila>");
                    AppendXmlValue(output, "numero", row.Numero);
                    AppendXmlValue(output, "rut", string.IsNullOrWhiteSpace(row.DvReceptor) ? row.RutReceptor : row.RutReceptor + "-" + row.DvReceptor);
                    AppendXmlValue(output, "razon_social", row.NombreReceptor);
                    AppendXmlValue(output, "fecha", row.FechaBoleta);
                    AppendXmlValue(output, "fecha_anulacion", "");
                    AppendXmlValue(output, "estado", row.Estado);
                    AppendXmlValue(output, "soc", "");
                    AppendXmlValue(output, "bruto", row.Brutos);
                    AppendXmlValue(output, "retenido", row.Retenidos);
                    AppendXmlValue(output, "pagado", row.Pagado);
                    AppendXmlValue(output, "cuenta", cuenta);
                    AppendXmlValue(output, "auxiliar", cuenta_auxiliar);
                    AppendXmlValue(output, "centro_costo", centro_costo);
                    output.Append("</fila>");
                }

                output.Append("</tabla>");
                return output.ToString();
            }
            finally
            {
                // The finally block closes the connection even when a lookup or an append throws.
                if (con != null)
                {
                    con.Close();
                    con.Dispose();
                }
            }
        }

        /// <summary>
        /// Each half opens and closes its own connection. The method returns "" only if both halves
        /// are blank. Convertir can return an empty tabla, so the merged result may be
        /// "&lt;tabla&gt;&lt;/tabla&gt;". Own rows come first, then third-party rows.
        /// </summary>
        public static string ConvertirTotal(string htmlHon, string htmlHonTercero, string empresa, string strconexion_cliente_pivote)
        {
            var honXml = Convertir(htmlHon, empresa, strconexion_cliente_pivote);
            var terceroXml = ConvertirTercero(htmlHonTercero, empresa, strconexion_cliente_pivote);

            if (string.IsNullOrWhiteSpace(honXml) && string.IsNullOrWhiteSpace(terceroXml))
                return "";

            var output = new StringBuilder();
            output.Append("<tabla>");
            output.Append(ExtractTableRows(honXml));
            output.Append(ExtractTableRows(terceroXml));
            output.Append("</tabla>");
            return output.ToString();
        }

        /// <summary>
        /// Returns the text between the first &lt;tabla&gt; and the last &lt;/tabla&gt;, so
        /// "&lt;tabla&gt;&lt;fila&gt;x&lt;/fila&gt;&lt;/tabla&gt;" gives
        /// "&lt;fila&gt;x&lt;/fila&gt;". It returns "" when either tag is missing or the closing
        /// tag comes before the end of the opening one.
        /// </summary>
        private static string ExtractTableRows(string xml)
        {
            if (string.IsNullOrWhiteSpace(xml))
                return "";

            int start = xml.IndexOf("<tabla>", StringComparison.OrdinalIgnoreCase);
            int end = xml.LastIndexOf("</tabla>", StringComparison.OrdinalIgnoreCase);
            if (start < 0 || end < start + "<tabla>".Length)
                return "";

            return xml.Substring(start + "<tabla>".Length, end - (start + "<tabla>".Length));
        }

        private static void AppendXmlValue(StringBuilder output, string element, string value)
        {
            output.Append("<").Append(element).Append(">");
            output.Append(Safe(value));
            output.Append("</").Append(element).Append(">");
        }

        private static string EscapeXml(string value)
        {
            if (string.IsNullOrEmpty(value))
                return "";

            // The ampersand is replaced first so that the ampersands of the entities added
            // afterwards are not escaped a second time.
            return value
                .Replace("&", "&amp;")
                .Replace("<", "&lt;")
                .Replace(">", "&gt;")
                .Replace("\"", "&quot;")
                .Replace("'", "&apos;");
        }

        /// <summary>
        /// Reads the count from a script statement such as "CantidadFilas = 12;".
        /// </summary>
        private static readonly Regex RxCantidadFilas =
            new Regex(@"CantidadFilas\s*=\s*(?<n>\d+)\s*;", RegexOptions.IgnoreCase);

        /// <summary>
        /// The lazy key ends at the first underscore whose trailing digits are followed by the
        /// closing quote, so 'nombre_emisor_3' yields key nombre_emisor and idx 3. Only
        /// double-quoted literals followed by a semicolon match.
        /// </summary>
        private static readonly Regex RxArrSimple =
            new Regex(@"arr_informe_mensual\['(?<key>[^']+?)_(?<idx>\d+)'\]\s*=\s*""(?<val>[^""]*)""\s*;", RegexOptions.IgnoreCase);

        /// <summary>
        /// Matches values wrapped in formatMiles("..."). Only the quoted argument is captured, and
        /// neither the closing parenthesis nor a semicolon is required.
        /// </summary>
        private static readonly Regex RxArrFormatMiles =
            new Regex(@"arr_informe_mensual\['(?<key>[^']+?)_(?<idx>\d+)'\]\s*=\s*formatMiles\(""(?<val>[^""]*)""", RegexOptions.IgnoreCase);


        /// <summary>
        /// Uses the first match only. A missing or unparsable count gives 0, which Convertir treats
        /// as no rows.
        /// </summary>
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
        /// Matches whose index falls outside 1..n are dropped. The formatMiles pass runs second, so
        /// when both forms set the same key for a row, its value wins. Keys and values are trimmed,
        /// and key lookups ignore case.
        /// </summary>
        private static Dictionary<int, Dictionary<string, string>> ParseArrInforme(string html, int n)
        {
            // rows[1..n]
            var rows = new Dictionary<int, Dictionary<string, string>>();
            for (int i = 1; i <= n; i++)
                rows[i] = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            // Simples: key='val'
            foreach (Match m in RxArrSimple.Matches(html))
            {
                int idx = int.Parse(m.Groups["idx"].Value);
                if (!rows.ContainsKey(idx)) continue;   // fuera de rango

                string key = m.Groups["key"].Value.Trim();
                string val = m.Groups["val"].Value.Trim();
                rows[idx][key] = val;


            }

            // formatMiles("...")
            foreach (Match m in RxArrFormatMiles.Matches(html))
            {
                int idx = int.Parse(m.Groups["idx"].Value);
                if (!rows.ContainsKey(idx)) continue;

                string key = m.Groups["key"].Value.Trim();
                string val = m.Groups["val"].Value.Trim();
                rows[idx][key] = val;
            }

            return rows;
        }

        /// <summary>
        /// A missing key, a null value and a null dictionary all give "", so callers never receive
        /// null.
        /// </summary>
        private static string Get(Dictionary<string, string> dict, string key)
        {
            if (dict == null) return "";
            string v;
            return dict.TryGetValue(key, out v) ? (v ?? "") : "";
        }

        /// <summary>
        /// Turns CR and LF into spaces, trims and escapes the text for XML, with square brackets as
        /// character references that the final bracket swap leaves alone; null becomes "".
        /// </summary>
        private static string Safe(string s)
        {
            if (s == null) return "";
            return EscapeXml(s.Replace("\r", " ")
                   .Replace("\n", " ")
                   .Trim()).Replace("[", "&#91;").Replace("]", "&#93;");
        }
        /// <summary>
        /// Returns "centro;centro_costo;req_auxiliar;auxiliar" from the most recent voucher by
        /// f_comp in the given book whose rut_persona matches, reading its detail line with
        /// secuencia 1. No match or an empty RUT gives ";;;". Any exception is caught and also
        /// gives ";;;".
        /// </summary>
        public static string buscar_cuenta_retencion(string empresa, string rut, string libro, OleDbConnection connx)
        {
            string result = "";           
            string CENTRO = "";
            string CENTROCOSTO = "";
            string AUXILIAR = "";
            string REQAUXILIAR = "";
            
            try
            {
                if (rut != "")                
                {
                    StringBuilder sql = new StringBuilder();

                    // buscar la ultima cuenta usada en retenciones para un rut
                    sql.Append(" select top 1 ctd.centro, ctd.centro2 as centro_costo, ctcentros.req_auxiliar ,ctd.auxiliar ");
                    sql.Append(" from ctccomprmm ctc ");
                    sql.Append(" inner join ctdcomprmm ctd ");
                    sql.Append(" on ctd.empresa=ctc.empresa ");
                    sql.Append(" and ctd.subsistema=ctc.subsistema ");
                    sql.Append(" and ctd.f_comp=ctc.f_comp ");
                    sql.Append(" and ctd.documento=ctc.documento ");
                    sql.Append(" and ctd.num_docum=ctc.num_docum ");
                    sql.Append(" inner join ctmcentros ctcentros on  ctcentros.centro= ctd.centro and ctcentros.empresa = ctd.empresa ");
                    sql.Append(" where ctc.empresa=? ");
                    sql.Append(" and ctc.libro=? ");
                    // Dots are removed on both sides, so "1.234-5" and "1234-5" match.
                    sql.Append(" and replace(ctc.rut_persona,'.','')=replace(?,'.','') ");
                    sql.Append(" and ctd.secuencia=1 ");
                    sql.Append(" order by ctc.f_comp desc ");


                    OleDbCommand comm = new OleDbCommand(sql.ToString(), connx);
                    comm.CommandTimeout = 36000;
                    // OleDb binds ? placeholders by position and not by name, so the parameters
                    // must be added in the order empresa, libro, rut.
                    comm.Parameters.AddWithValue("@empresa", (object)empresa ?? DBNull.Value);
                    comm.Parameters.AddWithValue("@libro", (object)libro ?? DBNull.Value);
                    comm.Parameters.AddWithValue("@rut", (object)rut ?? DBNull.Value);
                    OleDbDataReader dr = comm.ExecuteReader();                    
                    // The loop reads only the first row and then breaks, which matches the top 1
                    // in the query.
                    while (dr.Read())
                    {
                        CENTRO =  dr["centro"].ToString();
                        CENTROCOSTO = dr["centro_costo"].ToString(); 
                        REQAUXILIAR = dr["req_auxiliar"].ToString();
                        AUXILIAR = dr["auxiliar"].ToString();
                        break;
                    }
                    dr.Close();
                }
                result = CENTRO + ";" + CENTROCOSTO + ";" + REQAUXILIAR + ";" + AUXILIAR;
            }
            catch
            {
                result = ";;;";
            }
            return  result;
        }
    }
 }
