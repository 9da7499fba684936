/*
 * Counts the payment vouchers of one company, book and month with a single SQL batch. ContarPagos
 * checks the inputs, maps the book name to its book table, builds the batch and reads the conteo
 * column from the first result row. The batch first collects into #temp2 the document keys that
 * have exactly two rows in ctdcomprmm for that month. It then copies into #temp the ctccomprmm
 * rows of that month that match the book table, belong to the CONTABLES, INGRESOS or EGRESOS
 * books, have a concepto starting with PAGO and appear in #temp2, and returns the number of rows
 * in #temp.
 */
using System;
using System.Data;
using System.Globalization;

namespace evteRen
{
    /// <summary>
    /// Consulta auxiliar que cuenta los comprobantes de pago de un libro en un periodo.
    /// </summary>
    public sealed class ValidacionPagosImportador
    {
        public int ContarPagos(DB dbSql, int empresa, string libro, int anio, int periodo)
        {
            if (dbSql == null) throw new ArgumentNullException("dbSql");
            // Arguments are checked before the book lookup, so a bad month is reported even when
            // libro is also unknown.
            ValidarPeriodo(empresa, anio, periodo);
            string tablaLibro = ObtenerTablaLibro(libro);
            string sql = CrearConsultaConteo(empresa, anio, periodo, tablaLibro);
            DataTable tabla = dbSql.query_dataTable(sql);
            // A missing row yields 0. A conteo that is DBNull or not an integer becomes an empty
            // or non-numeric string and raises InvalidOperationException.
            if (tabla.Rows.Count == 0) return 0;
            int conteo;
            if (!int.TryParse(Convert.ToString(tabla.Rows[0]["conteo"], CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, out conteo))
                throw new InvalidOperationException("La consulta de pagos no devolvió un conteo válido.");
            return conteo;
        }

        private static string ObtenerTablaLibro(string libro)
        {
            // Matching ignores surrounding spaces and letter case, so " ventas " maps to
            // ctmcventas. VENTAS, BOLETA and PAGO_ELEC share that table, and the table name put
            // into the SQL is always one of these three fixed names.
            string valor = (libro ?? string.Empty).Trim().ToUpperInvariant();
            if (valor == "COMPRAS") return "ctmccompra";
            if (valor == "VENTAS" || valor == "BOLETA" || valor == "PAGO_ELEC") return "ctmcventas";
            if (valor == "RETENCION") return "ctmchonorario";
            throw new ArgumentException("El libro no tiene una consulta de pagos definida: " + libro, "libro");
        }

        private static string CrearConsultaConteo(int empresa, int anio, int periodo, string tablaLibro)
        {
            // The integers are formatted with the invariant culture and inserted as plain numbers;
            // ValidarPeriodo has already checked their ranges.
            string e = empresa.ToString(CultureInfo.InvariantCulture);
            string a = anio.ToString(CultureInfo.InvariantCulture);
            string m = periodo.ToString(CultureInfo.InvariantCulture);

            // HAVING COUNT(*)=2 keeps only document keys with exactly two rows. Both temporary
            // tables are dropped at the end of the batch, so a later call on the same connection
            // can create them again.
            return
                "SELECT empresa,subsistema,f_comp,documento,num_docum INTO #temp2 " +
                "FROM ctdcomprmm WHERE empresa=" + e + " AND YEAR(f_comp)=" + a + " AND MONTH(f_comp)=" + m +
                " GROUP BY empresa,subsistema,f_comp,documento,num_docum HAVING COUNT(*)=2; " +

                "SELECT a.* INTO #temp " +
                "FROM ctccomprmm a " +
                "INNER JOIN " + tablaLibro + " b ON b.empresa=a.empresa AND b.subsistema=a.subsistema " +
                "AND b.f_comp=a.f_comp AND b.documento=a.documento AND b.num_docum=a.num_docum " +
                "WHERE a.empresa=" + e + " AND a.libro IN ('CONTABLES','INGRESOS','EGRESOS') " +
                "AND a.concepto LIKE 'PAGO%' AND YEAR(a.f_comp)=" + a + " AND MONTH(a.f_comp)=" + m +
                " AND EXISTS (SELECT 1 FROM #temp2 c WHERE c.empresa=a.empresa AND c.subsistema=a.subsistema " +
                "AND c.f_comp=a.f_comp AND c.documento=a.documento AND c.num_docum=a.num_docum); " +

                "SELECT COUNT(*) AS conteo FROM #temp; DROP TABLE #temp; DROP TABLE #temp2";
        }

        private static void ValidarPeriodo(int empresa, int anio, int periodo)
        {
            // The company must be positive, the year from 1900 to 9999 and the period a month from
            // 1 to 12, so periodo 13 throws before any SQL is built.
            if (empresa <= 0) throw new ArgumentOutOfRangeException("empresa");
            if (anio < 1900 || anio > 9999) throw new ArgumentOutOfRangeException("anio");
            if (periodo < 1 || periodo > 12) throw new ArgumentOutOfRangeException("periodo");
        }
    }
}
