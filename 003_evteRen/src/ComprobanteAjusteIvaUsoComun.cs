/*
 * Checks whether a purchase import carries shared-use VAT, reads the saved monthly factor and
 * entry number, computes the variable factor and posts the adjustment. Data comes from two stores:
 * import rows live in the local database reached through DB_access, while purchases, the period
 * summary in ctmlibroCP and the stored procedures live on the SQL database reached through DB.
 * Contabilizar reads the local rows and packs those with a positive amount into an XML document
 * for desarrollo.iva_uso_comun. It then reads the summary back by import id and writes the
 * generated entry number into the local import header. Each public method validates its keys
 * before any query runs, and values are written into SQL text, integers through NumeroSql and
 * strings through TextoSql.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using drasario;

namespace evteRen
{
    /// <summary>
    /// Holds no fields, so one instance can serve several calls; each method receives its database
    /// handles as arguments.
    /// </summary>
    public sealed class ComprobanteAjusteIvaUsoComun
    {
        /// <summary>
        /// Returns true only when the header's libro is COMPRAS (trimmed, case-insensitive) and at
        /// least one detail row has a positive amount in field 17. A missing header gives false,
        /// and an unreadable amount makes LeerMonto throw FormatException, which ends the scan.
        /// </summary>
        public bool TieneIvaUsoComun(DB_access dbAccess, int empresa, int idImportador)
        {
            ValidarAccesoYClaves(dbAccess, empresa, idImportador);

            var maestro = new Xml(dbAccess.QueryXml(
                "SELECT libro FROM importador_excel " +
                "WHERE empresa=" + NumeroSql(empresa) + " AND id_importador=" + NumeroSql(idImportador)));

            if (maestro.count() == 0 || !string.Equals(ValorXml(maestro.get("libro", 0)).Trim(), "COMPRAS", StringComparison.OrdinalIgnoreCase))
                return false;

            var filas = LeerFilasAccess(dbAccess, empresa, idImportador);
            for (var i = 0; i < filas.count(); i++)
            {
                var campos = SepararLinea(filas, i);
                // Field 17 is the eighteenth value, so shorter rows have no amount and are skipped
                // rather than indexed out of range.
                if (campos.Length <= 17)
                    continue;
                // Stops at the first positive amount; zero, negative or blank values (blank reads
                // as 0) keep the scan going.
                if (LeerMonto(campos[17]) > 0)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the period's stored factor as a percentage string, or an empty string when
        /// ctmlibroCP has no row for the period or the column is blank.
        /// </summary>
        public string LeerFactorGuardado(DB dbSql, int empresa, int anio, int mes)
        {
            ValidarPeriodo(dbSql, empresa, anio, mes);

            var sql =
                "SELECT TOP 1 factor_iva_uso_comun AS factor " +
                "FROM ctmlibroCP " +
                "WHERE empresa=" + NumeroSql(empresa) +
                " AND anio=" + NumeroSql(anio) +
                " AND mes=" + NumeroSql(mes);

            var xml = new Xml(dbSql.query_sql(sql));
            if (xml.count() == 0)
                return string.Empty;

            var valor = ValorXml(xml.get("factor", 0)).Trim();
            return string.IsNullOrWhiteSpace(valor)
                ? string.Empty
                : FormatearFactorGuardadoComoPorcentaje(valor);
        }

        /// <summary>
        /// The stored factor is a fraction parsed with the invariant culture, then scaled by 100
        /// and printed with at most two decimals, so 0.375 becomes "37.5" and 0.5 becomes "50".
        /// </summary>
        private static string FormatearFactorGuardadoComoPorcentaje(string valor)
        {
            decimal factor;
            if (!decimal.TryParse(valor, NumberStyles.Number, CultureInfo.InvariantCulture, out factor))
                throw new FormatException("No se pudo interpretar el factor mensual guardado en ctmlibroCP.");

            return (factor * 100m).ToString("0.##", CultureInfo.InvariantCulture);
        }

        public string LeerNumeroComprobanteGuardado(DB dbSql, int empresa, int idImportador, int anio, int mes)
        {
            ValidarPeriodo(dbSql, empresa, anio, mes);
            // ValidarPeriodo covers only the period keys, so the import id is checked here.
            if (idImportador <= 0)
                throw new ArgumentOutOfRangeException("idImportador");

            // num_ref is matched against the import id as quoted text, the same way Contabilizar
            // reads its summary back.
            var sql =
                "SELECT TOP 1 num_docum FROM ctmlibroCP " +
                "WHERE empresa=" + NumeroSql(empresa) +
                " AND anio=" + NumeroSql(anio) +
                " AND mes=" + NumeroSql(mes) +
                " AND num_ref=" + TextoSql(idImportador.ToString(CultureInfo.InvariantCulture));

            var xml = new Xml(dbSql.query_sql(sql));
            return xml.count() == 0 ? string.Empty : ValorXml(xml.get("num_docum", 0)).Trim();
        }

        /// <summary>
        /// Validates the period, then returns the procedure's factor and totals without posting
        /// anything.
        /// </summary>
        public Resultado CalcularFactorVariable(DB dbSql, int empresa, int anio, int mes)
        {
            ValidarPeriodo(dbSql, empresa, anio, mes);
            return ConsultarFactorVariable(dbSql, empresa, anio, mes);
        }

        /// <summary>
        /// Returns a Resultado whose Estado is "VACIO", "SIN_VENTAS" or "OK". The factor posted is
        /// always the caller's factorPorcentaje; the factor computed by ConsultarFactorVariable is
        /// used here only to detect a period without sales.
        /// </summary>
        public Resultado Contabilizar(
            DB dbSql,
            DB_access dbAccess,
            int empresa,
            int idImportador,
            int anio,
            int mes,
            decimal factorPorcentaje,
            bool confirmarSinVentas)
        {
            ValidarAccesoYClaves(dbAccess, empresa, idImportador);
            ValidarPeriodo(dbSql, empresa, anio, mes);
            // Both ends are accepted; the value is divided by 100 before being sent, so 37.5
            // reaches the procedure as 0.375.
            if (factorPorcentaje < 0m || factorPorcentaje > 100m)
                throw new ArgumentOutOfRangeException("factorPorcentaje", "El factor debe estar entre 0 y 100.");

            // YEAR and MONTH on f_comp select the whole calendar month of server purchases that
            // have positive shared-use VAT.
            var sqlCompras =
                "SELECT COUNT(*) AS cantidad FROM ctccomprmm " +
                "WHERE empresa=" + NumeroSql(empresa) +
                " AND libro='COMPRAS'" +
                " AND YEAR(f_comp)=" + NumeroSql(anio) +
                " AND MONTH(f_comp)=" + NumeroSql(mes) +
                " AND iva_uso_comun>0";
            var comprasXml = new Xml(dbSql.query_sql(sqlCompras));
            long cantidadCompras;
            // A missing row, an unparseable count or a count of zero all lead to the same VACIO
            // result, and nothing is posted.
            if (comprasXml.count() == 0
                || !long.TryParse(
                    ValorXml(comprasXml.get("cantidad", 0)).Trim(),
                    NumberStyles.Integer,
                    CultureInfo.InvariantCulture,
                    out cantidadCompras)
                || cantidadCompras <= 0)
            {
                return new Resultado
                {
                    Ok = true,
                    Estado = "VACIO",
                    Mensaje = "Tiene comprobantes pendientes de generar. Primero debe generar los comprobantes y después presionar el botón IVA Comun."
                };
            }

            // Can throw when a positive-amount row is fractional, lacks tipo or folio, or has no
            // cuenta.
            var lineas = LeerLineasConIva(dbAccess, empresa, idImportador);
            if (lineas.Count == 0)
            {
                return new Resultado
                {
                    Ok = true,
                    Estado = "VACIO",
                    Mensaje = "Esta importación no tiene filas con IVA de uso común mayor que cero."
                };
            }

            var lectura = ConsultarFactorVariable(dbSql, empresa, anio, mes);
            // With no sales no factor can be derived, so the first call stops with SIN_VENTAS and
            // returns the totals; repeating the call with confirmarSinVentas true and a manual
            // factor lets the posting go ahead.
            if (lectura.SinVentas && !confirmarSinVentas)
            {
                return new Resultado
                {
                    Ok = true,
                    Estado = "SIN_VENTAS",
                    SinVentas = true,
                    Mensaje = "No hay ventas para calcular el factor. Ingrese un porcentaje manual y confirme antes de contabilizar.",
                    TotalNeto = lectura.TotalNeto,
                    TotalExento = lectura.TotalExento
                };
            }

            // The adjustment is dated on the last day of the month; for month 2 of a leap year
            // DaysInMonth gives 29. ValidarPeriodo's ranges keep this constructor from throwing.
            var fechaAjuste = new DateTime(anio, mes, DateTime.DaysInMonth(anio, mes));
            var xmlLineas = CrearXmlFilas(lineas);
            var factor = factorPorcentaje / 100m;
            // The rows travel as a single N'...' literal converted to xml, and TextoSql doubles
            // any apostrophe inside attribute values so the literal stays whole. The date goes as
            // yyyyMMdd text and the factor with up to eight decimals.
            var sql =
                "DECLARE @Filas xml;" +
                " SET @Filas = CONVERT(xml, N" + TextoSql(xmlLineas) + ");" +
                " EXEC desarrollo.iva_uso_comun" +
                " @Empresa=" + NumeroSql(empresa) +
                ", @Fecha=" + TextoSql(fechaAjuste.ToString("yyyyMMdd", CultureInfo.InvariantCulture)) +
                ", @Anio=" + NumeroSql(anio) +
                ", @Mes=" + NumeroSql(mes) +
                ", @id_comprobante=" + TextoSql(idImportador.ToString(CultureInfo.InvariantCulture)) +
                ", @Factor=" + factor.ToString("0.########", CultureInfo.InvariantCulture) +
                ", @Filas=@Filas";

            dbSql.update_sql(sql);

            // Reads back the row the procedure left for this import; its result is confirmed only
            // through this read.
            var consultaResumen =
                "SELECT TOP 1 factor_iva_uso_comun AS factor, monto, num_docum " +
                "FROM ctmlibroCP " +
                "WHERE empresa=" + NumeroSql(empresa) +
                " AND anio=" + NumeroSql(anio) +
                " AND mes=" + NumeroSql(mes) +
                " AND num_ref=" + TextoSql(idImportador.ToString(CultureInfo.InvariantCulture));

            var resumen = new Xml(dbSql.query_sql(consultaResumen));
            // Without a summary row there is nothing to report, so the call fails instead of
            // returning an empty result.
            if (resumen.count() == 0)
                throw new InvalidOperationException("El procedimiento terminó, pero no se encontró el resumen guardado en ctmlibroCP.");

            var numeroDocumentoGenerado = ValorXml(resumen.get("num_docum", 0)).Trim();
            var montoGenerado = ValorXml(resumen.get("monto", 0)).Trim();

            // A blank num_docum skips the local update, and the method still returns OK with an
            // empty NumeroComprobante.
            if (!string.IsNullOrWhiteSpace(numeroDocumentoGenerado))
            {
                var actualizados = dbAccess.Update(
                    "UPDATE importador_excel SET num_docum_iva_uso_comun=" + TextoSql(numeroDocumentoGenerado) +
                    " WHERE empresa=" + NumeroSql(empresa) +
                    " AND id_importador=" + NumeroSql(idImportador));
                // The server entry already exists at this point; zero updated rows means the local
                // import header was not matched, and the exception reports that.
                if (actualizados == 0)
                    throw new InvalidOperationException("El comprobante se generó, pero no se pudo guardar su número en la carga local.");
            }

            // FactorPorcentaje comes from the stored fraction, so it shows what the procedure
            // saved.
            return new Resultado
            {
                Ok = true,
                Estado = "OK",
                Mensaje = "IVA de uso común contabilizado correctamente.",
                FactorPorcentaje = FormatearFactorGuardadoComoPorcentaje(ValorXml(resumen.get("factor", 0)).Trim()),
                NumeroComprobante = numeroDocumentoGenerado,
                Monto = montoGenerado
            };
        }

        private static Resultado ConsultarFactorVariable(DB dbSql, int empresa, int anio, int mes)
        {
            var sql =
                "EXEC desarrollo.iva_uso_comun_factor" +
                " @Empresa=" + NumeroSql(empresa) +
                ", @Anio=" + NumeroSql(anio) +
                ", @Mes=" + NumeroSql(mes) +
                ", @Usuario=1";

            var xml = new Xml(dbSql.query_sql(sql));
            if (xml.count() == 0)
                throw new InvalidOperationException("desarrollo.iva_uso_comun_factor no devolvió el factor del período.");

            var factor = LeerDecimalXml(xml.get("factor", 0), "factor");
            var totalNeto = LeerDecimalXml(xml.get("total_neto", 0), "total_neto");
            var totalExento = LeerDecimalXml(xml.get("total_exento", 0), "total_exento");
            // Only when both totals are exactly zero; any neto or exento sale clears the flag.
            var sinVentas = totalNeto == 0m && totalExento == 0m;

            // The factor keeps at most two decimals and the totals are rounded to whole units, so
            // a total of 1234.6 is shown as "1235".
            return new Resultado
            {
                Ok = true,
                Estado = sinVentas ? "SIN_VENTAS" : "OK",
                SinVentas = sinVentas,
                FactorPorcentaje = factor.ToString("0.##", CultureInfo.InvariantCulture),
                TotalNeto = totalNeto.ToString("0", CultureInfo.InvariantCulture),
                TotalExento = totalExento.ToString("0", CultureInfo.InvariantCulture),
                Mensaje = sinVentas
                    ? "No se encontraron ventas en el período acumulado."
                    : "Factor variable calculado desde enero hasta el cierre del mes."
            };
        }

        /// <summary>
        /// Secuencia is the 1-based position in id_importador_detalle order, counting skipped rows
        /// too, so it also points at the row in error messages.
        /// </summary>
        private static List<LineaIva> LeerLineasConIva(DB_access dbAccess, int empresa, int idImportador)
        {
            var filas = LeerFilasAccess(dbAccess, empresa, idImportador);
            var lineas = new List<LineaIva>();
            for (var i = 0; i < filas.count(); i++)
            {
                var campos = SepararLinea(filas, i);
                if (campos.Length <= 17)
                    continue;

                var iva = LeerMonto(campos[17]);
                if (iva <= 0)
                {
                    continue;
                }

                // The procedure takes whole pesos: "1.234" read as es-CL is 1234 and passes, while
                // "12,5" is 12.5 and stops the whole posting. The long.MaxValue test keeps
                // Convert.ToInt64 from overflowing.
                if (iva != decimal.Truncate(iva) || iva > long.MaxValue)
                    throw new InvalidOperationException("El IVA de uso común de la línea " + (i + 1) + " debe ser un monto entero en pesos.");

                // Field 1 holds tipo and field 5 folio; cuenta is its own column of the detail
                // row, not part of the joined text.
                var tipo = campos[1].Trim();
                var folio = campos[5].Trim();
                var cuenta = ValorXml(filas.get("cuenta", i)).Trim();
                if (string.IsNullOrWhiteSpace(tipo) || string.IsNullOrWhiteSpace(folio))
                    throw new InvalidOperationException("La línea " + (i + 1) + " con IVA común no tiene tipo o folio.");
                if (string.IsNullOrWhiteSpace(cuenta))
                    throw new InvalidOperationException("La línea " + (i + 1) + " tiene IVA de uso común, pero no tiene cuenta asignada. Guarde primero las cuentas de compras.");

                lineas.Add(new LineaIva
                {
                    Secuencia = i + 1,
                    Tipo = tipo,
                    Folio = folio,
                    Iva = Convert.ToInt64(iva),
                    Cuenta = cuenta
                });
            }

            return lineas;
        }

        /// <summary>
        /// Ordering by detail id keeps row positions, and so Secuencia, the same between calls.
        /// </summary>
        private static Xml LeerFilasAccess(DB_access dbAccess, int empresa, int idImportador)
        {
            const string camposLinea =
                "id_importador_detalle, linea, linea2, linea3, linea4, linea5, cuenta";
            var sql =
                "SELECT " + camposLinea +
                " FROM importador_excel_detalle" +
                " WHERE empresa=" + NumeroSql(empresa) +
                " AND id_importador=" + NumeroSql(idImportador) +
                " ORDER BY id_importador_detalle";
            return new Xml(dbAccess.QueryXml(sql));
        }

        /// <summary>
        /// Blank segments count as empty and the five pieces are joined with no separator before
        /// splitting on ';'. One leading ';' is dropped so field 0 is the first value, and
        /// StringSplitOptions.None keeps empty fields so indexes 1, 5 and 17 stay in place.
        /// </summary>
        private static string[] SepararLinea(Xml filas, int indice)
        {
            var linea = ValorXml(filas.get("linea", indice)) +
                        ValorXml(filas.get("linea2", indice)) +
                        ValorXml(filas.get("linea3", indice)) +
                        ValorXml(filas.get("linea4", indice)) +
                        ValorXml(filas.get("linea5", indice));
            if (linea.StartsWith(";", StringComparison.Ordinal))
                linea = linea.Substring(1);
            return linea.Split(new[] { ';' }, StringSplitOptions.None);
        }

        /// <summary>
        /// Yields &lt;filas&gt; with one &lt;fila&gt; per line on a single line; XAttribute escapes
        /// markup characters and numbers use the invariant culture.
        /// </summary>
        private static string CrearXmlFilas(IEnumerable<LineaIva> lineas)
        {
            var xml = new XElement("filas",
                lineas.Select(linea => new XElement("fila",
                    new XAttribute("secuencia", linea.Secuencia.ToString(CultureInfo.InvariantCulture)),
                    new XAttribute("tipo", linea.Tipo),
                    new XAttribute("folio", linea.Folio),
                    new XAttribute("iva", linea.Iva.ToString(CultureInfo.InvariantCulture)),
                    new XAttribute("cuenta", linea.Cuenta))));
            return xml.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// Blank means zero. Tries es-CL first (dot for thousands, comma for decimals), then the
        /// invariant culture; text neither accepts throws FormatException naming the value.
        /// </summary>
        private static decimal LeerMonto(string valor)
        {
            var texto = ValorXml(valor).Trim();
            if (string.IsNullOrWhiteSpace(texto))
                return 0m;

            decimal monto;
            if (decimal.TryParse(texto, NumberStyles.Number, CultureInfo.GetCultureInfo("es-CL"), out monto)
                || decimal.TryParse(texto, NumberStyles.Number, CultureInfo.InvariantCulture, out monto))
                return monto;

            throw new FormatException("No se pudo interpretar el IVA de uso común: " + texto);
        }

        /// <summary>
        /// Unlike LeerMonto, a blank value is not zero: ValorXml turns it into an empty string,
        /// which fails to parse and throws with the column name.
        /// </summary>
        private static decimal LeerDecimalXml(string valor, string campo)
        {
            decimal resultado;
            if (!decimal.TryParse(ValorXml(valor), NumberStyles.Number, CultureInfo.InvariantCulture, out resultado))
                throw new FormatException("No se pudo interpretar el campo " + campo + ".");
            return resultado;
        }

        /// <summary>
        /// The null check on dbAccess comes first, so a missing handle is reported before any key;
        /// keys must be positive.
        /// </summary>
        private static void ValidarAccesoYClaves(DB_access dbAccess, int empresa, int idImportador)
        {
            if (dbAccess == null)
                throw new ArgumentNullException("dbAccess");
            if (empresa <= 0)
                throw new ArgumentOutOfRangeException("empresa");
            if (idImportador <= 0)
                throw new ArgumentOutOfRangeException("idImportador");
        }

        /// <summary>
        /// anio 1..9999 and mes 1..12 match the range DateTime accepts, which Contabilizar relies
        /// on when it builds the closing date.
        /// </summary>
        private static void ValidarPeriodo(DB dbSql, int empresa, int anio, int mes)
        {
            if (dbSql == null)
                throw new ArgumentNullException("dbSql");
            if (empresa <= 0)
                throw new ArgumentOutOfRangeException("empresa");
            if (anio < 1 || anio > 9999)
                throw new ArgumentOutOfRangeException("anio");
            if (mes < 1 || mes > 12)
                throw new ArgumentOutOfRangeException("mes");
        }

        private static string NumeroSql(int valor)
        {
            return valor.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Wraps text in single quotes and doubles each embedded quote, so a'b becomes 'a''b'; null
        /// becomes ''.
        /// </summary>
        private static string TextoSql(string valor)
        {
            return "'" + (valor ?? string.Empty).Replace("'", "''") + "'";
        }

        /// <summary>
        /// Maps null and whitespace-only text to an empty string; other text is returned untouched,
        /// so callers still Trim where needed.
        /// </summary>
        private static string ValorXml(string valor)
        {
            return string.IsNullOrWhiteSpace(valor) ? string.Empty : valor;
        }

        /// <summary>
        /// One row sent to the procedure, with Iva in whole pesos.
        /// </summary>
        private sealed class LineaIva
        {
            public int Secuencia { get; set; }
            public string Tipo { get; set; }
            public string Folio { get; set; }
            public long Iva { get; set; }
            public string Cuenta { get; set; }
        }

        /// <summary>
        /// Numeric values are carried as formatted strings, and fields not set for a given Estado
        /// stay null.
        /// </summary>
        public sealed class Resultado
        {
            public bool Ok { get; set; }
            public string Estado { get; set; }
            public string Mensaje { get; set; }
            public bool SinVentas { get; set; }
            public string FactorPorcentaje { get; set; }
            public string TotalNeto { get; set; }
            public string TotalExento { get; set; }
            public string NumeroComprobante { get; set; }
            public string Monto { get; set; }
        }
    }
}
