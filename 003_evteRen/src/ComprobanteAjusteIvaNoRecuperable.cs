/*
 * Creates, rewrites or removes one accounting voucher per import batch that posts the batch's
 * non-recoverable VAT amounts, and keeps the monthly balance tables in step with it. Generar reads
 * the batch header and detail rows through DB_access and turns every uploaded row with a nonzero
 * amount into a debit or credit line. It closes the entry with one balancing line on the
 * configured purchase VAT account, then writes to the SQL side inside one transaction. The voucher
 * is found again only through the header fields written by GuardarCabecera, so lookup and write
 * must share the same constants. Whenever a voucher is replaced or deleted, the balances it posted
 * are first read back from its stored detail lines and subtracted, and only then are those lines
 * deleted. EliminarAjusteDeCargaEnTransaccion performs the removal alone and relies on the
 * caller's transaction.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace evteRen
{
    /// <summary>
    /// Holds no instance state beyond its constants: every step receives the connections, company
    /// and batch id as parameters, so one instance can serve several batches.
    /// </summary>
    public sealed class ComprobanteAjusteIvaNoRecuperable
    {
        /// <summary>
        /// The book, document-book and concept values below, together with the subsystem and the
        /// batch id stored in num_ref, are the only key BuscarAjusteExistente uses to find a
        /// batch's voucher. Changing any of them makes vouchers written before the change invisible
        /// to lookup, update and deletion.
        /// </summary>
        private const string LibroAjuste = "CONTABLES";
        /// <summary>
        /// Used only when a voucher is created; an updated voucher keeps the document code it was
        /// stored with.
        /// </summary>
        private const string DocumentoAjuste = "005";
        private const string DocumentoLibroAjuste = "B. ELECTRONICA";
        private const string Subsistema = "01";
        private const string ConceptoAjuste = "Comprobante de Iva no recuperable";

        /// <summary>
        /// Returns Estado VACIO, CREADO or ACTUALIZADO. It throws on bad arguments, a batch that is
        /// not a purchase book, malformed detail rows, missing configuration or a database failure;
        /// writes inside the transaction are rolled back before the exception propagates.
        /// </summary>
        public ResultadoAjuste Generar(DB dbSql, DB_access dbAccess, int empresa, int idImportador)
        {
            if (dbSql == null) { throw new ArgumentNullException("dbSql"); }
            if (dbAccess == null) { throw new ArgumentNullException("dbAccess"); }
            if (empresa <= 0) { throw new ArgumentOutOfRangeException("empresa"); }
            if (idImportador <= 0) { throw new ArgumentOutOfRangeException("idImportador"); }

            DatosCarga datos = LeerDatosCarga(dbAccess, empresa, idImportador);
            // The comparison ignores case, so a book stored as compras also passes.
            if (!String.Equals(datos.Libro, "COMPRAS", StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("El ajuste de IVA no recuperable solo se genera para el libro COMPRAS.");
            }

            int cantidadRegistrosSubidos;
            int cantidadRegistrosDetalle;
            // cantidadRegistrosSubidos counts rows flagged as uploaded, and
            // cantidadRegistrosDetalle counts every detail row. The first tells an unposted batch
            // from one without VAT, and the second numbers the balancing line.
            List<LineaAjuste> lineasAjuste = LeerLineasConIva(dbAccess, empresa, idImportador, out cantidadRegistrosSubidos, out cantidadRegistrosDetalle);
            if (lineasAjuste.Count == 0)
            {
                // With no uploaded rows the SQL side is not touched at all, so a voucher generated
                // earlier for this batch stays in place.
                if (cantidadRegistrosSubidos == 0)
                {
                    return new ResultadoAjuste { Estado = "VACIO", LineasIva = 0, Mensaje = "No hay comprobantes contabilizados para revisar el ajuste." };
                }

                // Uploaded rows exist but none carries a nonzero amount, so any earlier voucher is
                // deleted in its own transaction and its balances are reversed. A null result
                // means there was nothing to delete.
                ResultadoAjuste sinIvaAnterior = EliminarAjusteAnteriorSinIva(dbSql, empresa, idImportador);
                if (sinIvaAnterior != null) { return sinIvaAnterior; }
                return new ResultadoAjuste { Estado = "VACIO", LineasIva = 0, Mensaje = "La carga no contiene IVA no recuperable procesado." };
            }

            // Read before the transaction opens, so a missing account aborts the run before
            // anything is written.
            string cuentaIvaCompra = LeerCuentaIvaCompra(dbSql, empresa);
            if (String.IsNullOrWhiteSpace(cuentaIvaCompra))
            {
                throw new InvalidOperationException("No está configurada la cuenta de IVA de compras en ctmconfigu.");
            }

            // Adjustment lines keep the 1-based position of their detail row, so the balancing
            // line takes the number after the last row. Example: 10 detail rows with amounts on
            // rows 2 and 7 give sequences 2, 7 and 11.
            List<LineaAsiento> lineasAsiento = CrearLineasAsiento(lineasAjuste, cuentaIvaCompra, cantidadRegistrosDetalle + 1);
            string fecha = datos.FechaComprobante.ToString("yyyyMMdd", CultureInfo.InvariantCulture);

            // Everything from the lookup to the new balances runs in this transaction. Reversing
            // old balances, rewriting lines and posting new balances therefore succeed or fail
            // together.
            dbSql.BeginTrans();
            try
            {
                ComprobanteExistente existente = BuscarAjusteExistente(dbSql, empresa, idImportador);
                bool actualizar = existente != null;
                string fechaAplicar;
                string documentoAplicar;
                string numero;
                if (actualizar)
                {
                    // An existing voucher keeps its number, date and document code, so its header
                    // row is updated in place rather than recreated.
                    numero = existente.Numero;
                    fechaAplicar = existente.Fecha.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
                    documentoAplicar = existente.Documento;
                    // The stored detail lines must be read and their balances reversed before the
                    // next statement deletes them. The reversal uses the voucher's own date so
                    // that the same year and month columns are reduced. Passing false keeps it
                    // from inserting balance rows that do not exist.
                    List<LineaSaldo> lineasSaldoAnteriores = LeerLineasSaldoExistentes(dbSql, empresa, existente);
                    AgregarActualizacionesSaldos(dbSql, empresa, existente.Fecha, lineasSaldoAnteriores, -1, false);
                    // Only detail lines are deleted here; GuardarDetalles then inserts the full
                    // new set under the same key.
                    dbSql.update_sql("DELETE FROM ctdcomprmm WHERE empresa=" + NumeroSql(empresa) + " AND subsistema=" + TextoSql(Subsistema) + " AND f_comp=" + FechaSql(fechaAplicar) + " AND documento=" + TextoSql(documentoAplicar) + " AND num_docum=" + TextoSql(numero));
                }
                else
                {
                    // The new number is one more than the largest numeric voucher number of the
                    // company.
                    numero = ObtenerNumeroComprobante(dbSql, empresa);
                    fechaAplicar = fecha;
                    documentoAplicar = DocumentoAjuste;
                }

                // The header goes first, then the details that share its key.
                GuardarCabecera(dbSql, empresa, idImportador, fechaAplicar, documentoAplicar, numero, datos.FechaVencimiento, actualizar);
                GuardarDetalles(dbSql, empresa, fechaAplicar, documentoAplicar, numero, lineasAsiento);
                // New lines are added with sign +1, creating balance rows where missing, in the
                // year and month of the voucher's date (the existing one's, else the batch's).
                // Auxiliary balances are not touched, because ConvertirLineasSaldo leaves Auxiliar
                // empty.
                AgregarActualizacionesSaldos(dbSql, empresa, actualizar ? existente.Fecha : datos.FechaComprobante, ConvertirLineasSaldo(lineasAsiento), 1, true);
                dbSql.Commit();
                return new ResultadoAjuste
                {
                    Estado = actualizar ? "ACTUALIZADO" : "CREADO",
                    NumeroComprobante = numero,
                    LineasIva = lineasAjuste.Count,
                    Mensaje = actualizar ? "Se actualizó el comprobante de IVA no recuperable " + numero + "." : "Se generó el comprobante de IVA no recuperable " + numero + "."
                };
            }
            catch
            {
                // Undoes every statement issued since BeginTrans, including balance reversal and
                // deletions, then rethrows the original exception unchanged.
                dbSql.RollBack();
                throw;
            }
        }

        /// <summary>
        /// Reads the batch header and uses only its first row. It throws when the header is missing
        /// or the voucher date is blank or in an unknown format; a blank due date becomes null.
        /// </summary>
        private static DatosCarga LeerDatosCarga(DB_access dbAccess, int empresa, int idImportador)
        {
            string sql = "SELECT libro, fecha_comp, fecha_vencimiento FROM importador_excel WHERE empresa=" + NumeroSql(empresa) + " AND id_importador=" + NumeroSql(idImportador);
            drasario.Xml xml = new drasario.Xml(dbAccess.QueryXml(sql));
            if (xml.count() == 0) { throw new InvalidOperationException("No se encontró la cabecera local de la carga."); }
            return new DatosCarga
            {
                Libro = ValorXml(xml.get("libro", 0)),
                FechaComprobante = LeerFecha(ValorXml(xml.get("fecha_comp", 0))),
                FechaVencimiento = LeerFechaOpcional(ValorXml(xml.get("fecha_vencimiento", 0))),
            };
        }

        /// <summary>
        /// Returns one adjustment line per uploaded detail row whose amount field is nonzero, in
        /// detail id order, and reports the row counts through the out parameters.
        /// </summary>
        private static List<LineaAjuste> LeerLineasConIva(DB_access dbAccess, int empresa, int idImportador, out int cantidadRegistrosSubidos, out int cantidadRegistrosDetalle)
        {
            string sql = "SELECT id_importador_detalle, linea, linea2, linea3, linea4, linea5, cuenta, tipo_documento_sii, subida FROM importador_excel_detalle WHERE empresa=" + NumeroSql(empresa) + " AND id_importador=" + NumeroSql(idImportador) + " ORDER BY id_importador_detalle";
            drasario.Xml xml = new drasario.Xml(dbAccess.QueryXml(sql));
            List<LineaAjuste> resultado = new List<LineaAjuste>();
            cantidadRegistrosSubidos = 0;
            // Counts all detail rows, uploaded or not.
            cantidadRegistrosDetalle = xml.count();
            for (int i = 0; i < xml.count(); i++)
            {
                // Only rows whose subida value trims to S, in either case, are considered; other
                // rows are skipped before counting or parsing.
                if (!String.Equals(ValorXml(xml.get("subida", i)).Trim(), "S", StringComparison.OrdinalIgnoreCase)) { continue; }
                cantidadRegistrosSubidos++;
                // The delimited row text is stored split over five columns, which are joined back
                // without separators before splitting on semicolons.
                string linea = ValorXml(xml.get("linea", i)) + ValorXml(xml.get("linea2", i)) + ValorXml(xml.get("linea3", i)) + ValorXml(xml.get("linea4", i)) + ValorXml(xml.get("linea5", i));
                // A leading semicolon would produce an empty first field, so dropping it keeps
                // field indexes aligned. For example, ";A;B" and "A;B" both yield A at index 0.
                if (linea.StartsWith(";", StringComparison.Ordinal)) { linea = linea.Substring(1); }
                string[] columnas = linea.Split(';');
                // At least 14 fields are required, even though only indexes 1 and 12 are read. The
                // row number in the message is the 1-based position in the query result, not the
                // detail id.
                if (columnas.Length <= 13) { throw new InvalidOperationException("La línea " + (i + 1).ToString() + " no contiene las columnas de IVA no recuperable esperadas."); }
                decimal monto = LeerMonto(columnas[12]);
                // Zero or blank amounts are skipped before the account check, so such rows may
                // lack an account; they still count as uploaded.
                if (monto == 0) { continue; }
                string cuenta = ValorXml(xml.get("cuenta", i)).Trim();
                if (String.IsNullOrWhiteSpace(cuenta)) { throw new InvalidOperationException("La línea de IVA no recuperable " + (i + 1).ToString() + " no tiene cuenta contable asignada."); }
                string tipoDocumento = ValorXml(xml.get("tipo_documento_sii", i)).Trim();
                // The stored document type takes precedence; the row's second field is used only
                // when that column is blank.
                if (String.IsNullOrWhiteSpace(tipoDocumento)) { tipoDocumento = columnas[1].Trim(); }
                resultado.Add(new LineaAjuste { Secuencia = i + 1, TipoDocumento = tipoDocumento, Cuenta = cuenta, Monto = monto });
            }
            return resultado;
        }

        /// <summary>
        /// Takes the VAT account from the company's configuration row with the highest anio, not
        /// the row for the voucher's year. Returns an empty string when there is no such row.
        /// </summary>
        private static string LeerCuentaIvaCompra(DB dbSql, int empresa)
        {
            string sql = "SELECT TOP 1 iva_compra FROM ctmconfigu WHERE empresa=" + NumeroSql(empresa) + " ORDER BY anio DESC";
            drasario.Xml xml = new drasario.Xml(dbSql.query_sql(sql));
            return xml.count() == 0 ? String.Empty : ValorXml(xml.get("iva_compra", 0)).Trim();
        }

        /// <summary>
        /// Builds the entry so that total debits equal total credits. Type 61 lines are credits,
        /// every other type is a debit, and a last line on the VAT account takes the difference on
        /// the opposite side.
        /// </summary>
        private static List<LineaAsiento> CrearLineasAsiento(IList<LineaAjuste> lineas, string cuentaIvaCompra, int secuenciaIvaTotal)
        {
            List<LineaAsiento> resultado = new List<LineaAsiento>();
            decimal debeCompras = 0;
            decimal haberCompras = 0;
            foreach (LineaAjuste linea in lineas)
            {
                decimal debe = 0;
                decimal haber = 0;
                // The match is exact and ordinal on the trimmed type, so any other text, such as
                // 061, falls into the debit branch.
                if (linea.TipoDocumento == "61") { haber = linea.Monto; haberCompras += haber; }
                else { debe = linea.Monto; debeCompras += debe; }
                resultado.Add(new LineaAsiento { Secuencia = linea.Secuencia, Cuenta = linea.Cuenta, Debe = debe, Haber = haber, Glosa = "Iva no recuperable" });
            }
            // Example: debits of 1000 and 300 plus a type 61 credit of 200 give diferencia 1100.
            // That amount goes to the credit side of the VAT line, so both sides total 1300. When
            // the totals already match, the VAT line is still added with zeros on both sides.
            decimal diferencia = debeCompras - haberCompras;
            decimal debeIva = diferencia < 0 ? Math.Abs(diferencia) : 0;
            decimal haberIva = diferencia > 0 ? diferencia : 0;
            resultado.Add(new LineaAsiento { Secuencia = secuenciaIvaTotal, Cuenta = cuentaIvaCompra, Debe = debeIva, Haber = haberIva, Glosa = "IVA TOTAL" });
            return resultado;
        }

        /// <summary>
        /// Runs in its own transaction. When no voucher exists, the empty transaction is committed
        /// and null is returned so the caller can report its own message.
        /// </summary>
        private static ResultadoAjuste EliminarAjusteAnteriorSinIva(DB dbSql, int empresa, int idImportador)
        {
            dbSql.BeginTrans();
            try
            {
                ComprobanteExistente existente = BuscarAjusteExistente(dbSql, empresa, idImportador);
                if (existente == null) { dbSql.Commit(); return null; }
                // Reads the stored lines and reverses their balances before deleting the details
                // and then the header.
                List<LineaSaldo> lineasSaldoAnteriores = LeerLineasSaldoExistentes(dbSql, empresa, existente);
                AgregarActualizacionesSaldos(dbSql, empresa, existente.Fecha, lineasSaldoAnteriores, -1, false);
                dbSql.update_sql("DELETE FROM ctdcomprmm WHERE empresa=" + NumeroSql(empresa) + " AND subsistema=" + TextoSql(Subsistema) + " AND f_comp=" + FechaSql(existente.Fecha.ToString("yyyyMMdd", CultureInfo.InvariantCulture)) + " AND documento=" + TextoSql(existente.Documento) + " AND num_docum=" + TextoSql(existente.Numero));
                dbSql.update_sql("DELETE FROM ctccomprmm WHERE empresa=" + NumeroSql(empresa) + " AND subsistema=" + TextoSql(Subsistema) + " AND f_comp=" + FechaSql(existente.Fecha.ToString("yyyyMMdd", CultureInfo.InvariantCulture)) + " AND documento=" + TextoSql(existente.Documento) + " AND num_docum=" + TextoSql(existente.Numero));
                dbSql.Commit();
                return new ResultadoAjuste { Estado = "VACIO", NumeroComprobante = existente.Numero, LineasIva = 0, Mensaje = "Se eliminó el ajuste anterior porque la carga ya no contiene IVA no recuperable." };
            }
            catch { dbSql.RollBack(); throw; }
        }

        /// <summary>
        /// Elimina el comprobante de ajuste y revierte sus saldos. Debe invocarse
        /// dentro de una transacción ya abierta; no confirma ni realiza rollback.
        /// </summary>
        internal void EliminarAjusteDeCargaEnTransaccion(DB dbSql, int empresa, int idImportador)
        {
            // Same steps as EliminarAjusteAnteriorSinIva, in the same order, but returns silently
            // when the batch has no voucher.
            ComprobanteExistente existente = BuscarAjusteExistente(dbSql, empresa, idImportador);
            if (existente == null) { return; }

            List<LineaSaldo> lineasSaldoAnteriores = LeerLineasSaldoExistentes(dbSql, empresa, existente);
            AgregarActualizacionesSaldos(dbSql, empresa, existente.Fecha, lineasSaldoAnteriores, -1, false);
            string condicion = " WHERE empresa=" + NumeroSql(empresa) + " AND subsistema=" + TextoSql(Subsistema) + " AND f_comp=" + FechaSql(existente.Fecha.ToString("yyyyMMdd", CultureInfo.InvariantCulture)) + " AND documento=" + TextoSql(existente.Documento) + " AND num_docum=" + TextoSql(existente.Numero);
            dbSql.update_sql("DELETE FROM ctdcomprmm" + condicion);
            dbSql.update_sql("DELETE FROM ctccomprmm" + condicion);
        }

        /// <summary>
        /// Returns null when no voucher matches and throws when more than one does, so at most one
        /// voucher per batch is ever updated or deleted.
        /// </summary>
        private static ComprobanteExistente BuscarAjusteExistente(DB dbSql, int empresa, int idImportador)
        {
            // SET DATEFORMAT applies to the whole batch. CONVERT style 112 returns the date as
            // yyyyMMdd, which LeerFecha parses with its first format.
            string sql = "SET DATEFORMAT ymd; SELECT CONVERT(VARCHAR(8),f_comp,112) AS f_comp,documento,num_docum FROM ctccomprmm "
                       + "WHERE empresa=" + NumeroSql(empresa)
                       + " AND subsistema=" + TextoSql(Subsistema)
                       + " AND libro=" + TextoSql(LibroAjuste)
                       + " AND num_ref=" + TextoSql(idImportador.ToString(CultureInfo.InvariantCulture))
                       + " AND doc_libro=" + TextoSql(DocumentoLibroAjuste)
                       + " AND concepto=" + TextoSql(ConceptoAjuste);
            drasario.Xml xml = new drasario.Xml(dbSql.query_sql(sql));
            if (xml.count() == 0) { return null; }
            if (xml.count() > 1) { throw new InvalidOperationException("Hay más de un comprobante de ajuste asociado a esta carga."); }
            return new ComprobanteExistente { Fecha = LeerFecha(ValorXml(xml.get("f_comp", 0))), Documento = ValorXml(xml.get("documento", 0)).Trim(), Numero = ValorXml(xml.get("num_docum", 0)).Trim() };
        }

        /// <summary>
        /// Scans every voucher number of the company, regardless of subsystem, date or document.
        /// </summary>
        private static string ObtenerNumeroComprobante(DB dbSql, int empresa)
        {
            // Dashes are removed and ABS forces a numeric value, so 12-3 counts as 123 and yields
            // 124. With no rows, ISNULL makes the result 1.
            string sql = "SELECT ISNULL(MAX(ABS(REPLACE(num_docum,'-',''))),0)+1 AS sec FROM ctccomprmm WHERE empresa=" + NumeroSql(empresa);
            drasario.Xml xml = new drasario.Xml(dbSql.query_sql(sql));
            if (xml.count() == 0) { return "1"; }
            string secuencia = ValorXml(xml.get("sec", 0)).Trim();
            if (String.IsNullOrWhiteSpace(secuencia)) { throw new InvalidOperationException("No se pudo obtener el correlativo del comprobante de ajuste."); }
            return secuencia;
        }

        /// <summary>
        /// Both branches write the same fields with zero totals; only the insert sets the key
        /// columns and moneda.
        /// </summary>
        private static void GuardarCabecera(DB dbSql, int empresa, int idImportador, string fechaComprobante, string documento, string numero, DateTime? fechaVencimiento, bool actualizar)
        {
            string fecha = FechaSql(fechaComprobante);
            // Without a due date, the payment date falls back to the voucher date.
            string vencimiento = fechaVencimiento.HasValue ? FechaSql(fechaVencimiento.Value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)) : fecha;
            // The modification date comes from the local clock of the machine running this code.
            string hoy = DateTime.Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            if (actualizar)
            {
                // The concept literal written here and in the insert must stay equal to
                // ConceptoAjuste, because BuscarAjusteExistente filters on it. The WHERE clause
                // uses the stored date and document passed in from the existing voucher.
                string sql = "SET DATEFORMAT ymd; UPDATE ctccomprmm SET t_debe=0,t_haber=0,concepto='Comprobante de Iva no recuperable',usuario=1,f_ult_modificacion='" + hoy + "',cotizacion=1,estado='P',libro=" + TextoSql(LibroAjuste) + ",doc_libro=" + TextoSql(DocumentoLibroAjuste) + ",num_ref=" + TextoSql(idImportador.ToString(CultureInfo.InvariantCulture)) + ",fecha_factura=" + fecha + ",fecha_pago=" + vencimiento + ",rut_persona='',nombre='COMPROBANTE',apertura='0',monto_neto=0,monto_exento=0,codigo_otro_impuesto='0',tasa_impuesto_otro='0',activo_fijo='0',codigo_no_recuperable='',ifrs='0',nro_correlativo='0' WHERE empresa=" + NumeroSql(empresa) + " AND subsistema=" + TextoSql(Subsistema) + " AND f_comp=" + fecha + " AND documento=" + TextoSql(documento) + " AND num_docum=" + TextoSql(numero);
                dbSql.update_sql(sql);
            }
            else
            {
                string sql = "SET DATEFORMAT ymd; INSERT INTO ctccomprmm (empresa,subsistema,f_comp,documento,num_docum,moneda,t_debe,t_haber,concepto,usuario,f_ult_modificacion,cotizacion,estado,libro,doc_libro,num_ref,fecha_factura,fecha_pago,rut_persona,nombre,apertura,monto_neto,monto_exento,codigo_otro_impuesto,tasa_impuesto_otro,activo_fijo,codigo_no_recuperable,ifrs,nro_correlativo) VALUES ("
                           + NumeroSql(empresa) + "," + TextoSql(Subsistema) + "," + fecha + "," + TextoSql(documento) + "," + TextoSql(numero) + ",'PS',0,0,'Comprobante de Iva no recuperable',1,'" + hoy + "',1,'P'," + TextoSql(LibroAjuste) + "," + TextoSql(DocumentoLibroAjuste) + "," + TextoSql(idImportador.ToString(CultureInfo.InvariantCulture)) + "," + fecha + "," + vencimiento + ",'','COMPROBANTE','0',0,0,'0','0','0','','0','0')";
                dbSql.update_sql(sql);
            }
        }

        /// <summary>
        /// Sends one INSERT per line in a single call. The account goes into centro, and auxiliar
        /// is always written empty.
        /// </summary>
        private static void GuardarDetalles(DB dbSql, int empresa, string fecha, string documento, string numero, IList<LineaAsiento> lineas)
        {
            StringBuilder sql = new StringBuilder();
            string fechaSql = FechaSql(fecha);
            foreach (LineaAsiento linea in lineas)
            {
                sql.Append("INSERT INTO ctdcomprmm (empresa,subsistema,f_comp,documento,");
                sql.Append("num_docum,secuencia,centro,auxiliar,debe_nacional,haber_nacional,");
                sql.Append("glosa,centro2,conciliado,codigo_otro_impuesto,tasa_impuesto_otro) VALUES (");
                sql.Append(NumeroSql(empresa)).Append(",");
                sql.Append(TextoSql(Subsistema)).Append(",");
                sql.Append(fechaSql).Append(",");
                sql.Append(TextoSql(documento)).Append(",");
                sql.Append(TextoSql(numero)).Append(",");
                sql.Append(NumeroSql(linea.Secuencia)).Append(",");
                sql.Append(TextoSql(linea.Cuenta)).Append(",'',");
                sql.Append(MontoSql(linea.Debe)).Append(",");
                sql.Append(MontoSql(linea.Haber)).Append(",");
                sql.Append(TextoSql(linea.Glosa)).Append(",'','','','');");
            }
            dbSql.update_sql(sql.ToString());
        }

        /// <summary>
        /// Returns the lines exactly as stored, including auxiliaries, so a reversal subtracts the
        /// amounts that were posted rather than amounts rebuilt from the current batch.
        /// </summary>
        private static List<LineaSaldo> LeerLineasSaldoExistentes(DB dbSql, int empresa, ComprobanteExistente existente)
        {
            string sql = "SELECT centro,auxiliar,debe_nacional,haber_nacional FROM ctdcomprmm WHERE empresa=" + NumeroSql(empresa)
                       + " AND subsistema=" + TextoSql(Subsistema)
                       + " AND f_comp=" + FechaSql(existente.Fecha.ToString("yyyyMMdd", CultureInfo.InvariantCulture))
                       + " AND documento=" + TextoSql(existente.Documento)
                       + " AND num_docum=" + TextoSql(existente.Numero);
            drasario.Xml xml = new drasario.Xml(dbSql.query_sql(sql));
            List<LineaSaldo> resultado = new List<LineaSaldo>();
            for (int i = 0; i < xml.count(); i++)
            {
                resultado.Add(new LineaSaldo
                {
                    Cuenta = ValorXml(xml.get("centro", i)).Trim(),
                    Auxiliar = ValorXml(xml.get("auxiliar", i)).Trim(),
                    Debe = LeerMonto(xml.get("debe_nacional", i)),
                    Haber = LeerMonto(xml.get("haber_nacional", i))
                });
            }
            return resultado;
        }

        /// <summary>
        /// Adds signo times each line's amounts to every level prefix of its account in ctmsdcenth
        /// and, when an auxiliary is set, to ctmsdmayor. The year selects the row and the month
        /// selects the debeMM and haberMM columns. Example: a debit of 500 dated in March with
        /// signo -1 adds -500 to debe03 for each prefix.
        /// </summary>
        private static void AgregarActualizacionesSaldos(DB dbSql, int empresa, DateTime fecha, IList<LineaSaldo> lineas, int signo, bool insertarSiFalta)
        {
            StringBuilder sql = new StringBuilder();
            string anio = fecha.ToString("yyyy", CultureInfo.InvariantCulture);
            string mes = fecha.ToString("MM", CultureInfo.InvariantCulture);
            foreach (LineaSaldo linea in lineas)
            {
                // Lines without an account are skipped rather than failing.
                if (String.IsNullOrWhiteSpace(linea.Cuenta)) { continue; }
                // Runs one lookup per line and throws if the account is missing from the chart.
                GrupoCuenta grupo = LeerGrupoCuenta(dbSql, empresa, linea.Cuenta);
                List<string> niveles = ObtenerNivelesCuenta(linea.Cuenta, grupo.Formato, grupo.Niveles);
                decimal debe = linea.Debe * signo;
                decimal haber = linea.Haber * signo;
                foreach (string centro in niveles) { AgregarUpsertSaldoCentro(sql, empresa, centro, anio, mes, debe, haber, insertarSiFalta); }
                if (!String.IsNullOrWhiteSpace(linea.Auxiliar)) { AgregarUpsertSaldoMayor(sql, empresa, linea.Cuenta, linea.Auxiliar, anio, mes, debe, haber, insertarSiFalta); }
            }
            // All statements go in one call, and nothing is sent when every line was skipped.
            if (sql.Length > 0) { dbSql.update_sql(sql.ToString()); }
        }

        /// <summary>
        /// Joins the account to its group to get the number of levels and the level format.
        /// </summary>
        private static GrupoCuenta LeerGrupoCuenta(DB dbSql, int empresa, string cuenta)
        {
            string sql = "SELECT g.num_nivel,g.formato_centro FROM ctmcentros c INNER JOIN ctmgcuenta g ON g.empresa=c.empresa AND g.g_cuenta=c.g_cuenta WHERE c.empresa=" + NumeroSql(empresa) + " AND c.centro=" + TextoSql(cuenta);
            drasario.Xml xml = new drasario.Xml(dbSql.query_sql(sql));
            if (xml.count() == 0) { throw new InvalidOperationException("No se encontró la cuenta " + cuenta + " en ctmcentros/ctmgcuenta."); }
            int niveles;
            if (!Int32.TryParse(ValorXml(xml.get("num_nivel", 0)), out niveles)) { throw new InvalidOperationException("No se pudo leer el nivel de la cuenta " + cuenta + "."); }
            return new GrupoCuenta { Niveles = niveles, Formato = ValorXml(xml.get("formato_centro", 0)) };
        }

        /// <summary>
        /// Splits an account code into cumulative level prefixes. Each dot in the format starts a
        /// new level whose length carries over from the previous one, so tamaños holds running
        /// counts of non-dot characters. Example: a format with groups of 1, 2 and 3 characters
        /// gives lengths 1, 3 and 6, and account 101002 with 3 levels yields 1, 101 and 101002.
        /// </summary>
        private static List<string> ObtenerNivelesCuenta(string cuenta, string formato, int cantidadNiveles)
        {
            List<string> resultado = new List<string>();
            // Zero or negative levels yield no prefixes, so that account gets no ctmsdcenth
            // updates.
            if (cantidadNiveles <= 0) { return resultado; }
            int[] tamaños = new int[11];
            int nivel = 0;
            for (int i = 0; i < formato.Length; i++)
            {
                if (formato[i] == '.')
                {
                    nivel++;
                    // Supports up to 11 levels, that is, at most 10 dots.
                    if (nivel >= tamaños.Length) { throw new InvalidOperationException("El formato de cuenta tiene demasiados niveles: " + formato); }
                    tamaños[nivel] = tamaños[nivel - 1];
                }
                else { tamaños[nivel]++; }
            }
            for (int n = 1; n <= cantidadNiveles; n++)
            {
                int largo = tamaños[n - 1];
                // Throws when the group declares more levels than the format has, since the unused
                // entries stay 0, or when the code is shorter than a level length.
                if (largo <= 0 || largo > cuenta.Length) { throw new InvalidOperationException("El formato de cuenta no coincide con el código " + cuenta + "."); }
                resultado.Add(cuenta.Substring(0, largo));
            }
            return resultado;
        }

        /// <summary>
        /// The UPDATE adds to the month columns, treating NULL as 0; the parentheses keep negative
        /// amounts valid, as in +(-500).
        /// </summary>
        private static void AgregarUpsertSaldoCentro(StringBuilder sql, int empresa, string centro, string anio, string mes, decimal debe, decimal haber, bool insertarSiFalta)
        {
            string colDebe = "debe" + mes; string colHaber = "haber" + mes; string condicion = "empresa=" + NumeroSql(empresa) + " AND centro=" + TextoSql(centro) + " AND anio=" + anio;
            sql.Append("UPDATE ctmsdcenth SET ").Append(colDebe).Append("=ISNULL(").Append(colDebe).Append(",0)+(").Append(MontoSql(debe)).Append("),").Append(colHaber).Append("=ISNULL(").Append(colHaber).Append(",0)+(").Append(MontoSql(haber)).Append(") WHERE ").Append(condicion).Append(";");
            // @@ROWCOUNT refers to the UPDATE appended just before, so the INSERT runs only when
            // no row exists for that company, account and year. The INSERT fills only that month's
            // columns.
            if (insertarSiFalta) { sql.Append("IF @@ROWCOUNT=0 INSERT INTO ctmsdcenth (empresa,centro,anio,").Append(colDebe).Append(",").Append(colHaber).Append(") VALUES (").Append(NumeroSql(empresa)).Append(",").Append(TextoSql(centro)).Append(",").Append(anio).Append(",").Append(MontoSql(debe)).Append(",").Append(MontoSql(haber)).Append(");"); }
        }

        /// <summary>
        /// Same upsert as AgregarUpsertSaldoCentro, also keyed by auxiliary and without level
        /// expansion.
        /// </summary>
        private static void AgregarUpsertSaldoMayor(StringBuilder sql, int empresa, string centro, string auxiliar, string anio, string mes, decimal debe, decimal haber, bool insertarSiFalta)
        {
            string colDebe = "debe" + mes; string colHaber = "haber" + mes; string condicion = "empresa=" + NumeroSql(empresa) + " AND centro=" + TextoSql(centro) + " AND auxiliar=" + TextoSql(auxiliar) + " AND anio=" + anio;
            sql.Append("UPDATE ctmsdmayor SET ").Append(colDebe).Append("=ISNULL(").Append(colDebe).Append(",0)+(").Append(MontoSql(debe)).Append("),").Append(colHaber).Append("=ISNULL(").Append(colHaber).Append(",0)+(").Append(MontoSql(haber)).Append(") WHERE ").Append(condicion).Append(";");
            if (insertarSiFalta) { sql.Append("IF @@ROWCOUNT=0 INSERT INTO ctmsdmayor (empresa,centro,auxiliar,anio,").Append(colDebe).Append(",").Append(colHaber).Append(") VALUES (").Append(NumeroSql(empresa)).Append(",").Append(TextoSql(centro)).Append(",").Append(TextoSql(auxiliar)).Append(",").Append(anio).Append(",").Append(MontoSql(debe)).Append(",").Append(MontoSql(haber)).Append(");"); }
        }

        private static List<LineaSaldo> ConvertirLineasSaldo(IList<LineaAsiento> lineas)
        {
            List<LineaSaldo> resultado = new List<LineaSaldo>();
            // Auxiliar is set empty, so new postings never update ctmsdmayor.
            foreach (LineaAsiento linea in lineas) { resultado.Add(new LineaSaldo { Cuenta = linea.Cuenta, Auxiliar = String.Empty, Debe = linea.Debe, Haber = linea.Haber }); }
            return resultado;
        }

        private static string NumeroSql(int valor) { return valor.ToString(CultureInfo.InvariantCulture); }
        /// <summary>
        /// Doubles single quotes and turns null into an empty literal.
        /// </summary>
        private static string TextoSql(string valor) { return "'" + (valor ?? String.Empty).Replace("'", "''") + "'"; }
        /// <summary>
        /// Wraps the text in quotes as is; callers pass yyyyMMdd strings built with the invariant
        /// culture.
        /// </summary>
        private static string FechaSql(string fecha) { return "'" + fecha + "'"; }
        /// <summary>
        /// Uses the invariant format with a dot decimal point, no grouping and up to 16 decimals,
        /// dropping trailing zeros: 1234.50 becomes 1234.5 and -500 stays -500.
        /// </summary>
        private static string MontoSql(decimal monto) { return monto.ToString("0.################", CultureInfo.InvariantCulture); }
        /// <summary>
        /// Maps null or whitespace to an empty string; other values are returned untrimmed.
        /// </summary>
        private static string ValorXml(string valor) { return String.IsNullOrWhiteSpace(valor) ? String.Empty : valor; }

        /// <summary>
        /// A blank value returns 0. Invariant parsing is tried first, then Chilean Spanish, with a
        /// dot for thousands and a comma for decimals. For example, "1.234,5" fails the first parse
        /// and gives 1234.5 in the second, while "1.234" already parses in the first as 1.234.
        /// </summary>
        private static decimal LeerMonto(string valor)
        {
            string texto = ValorXml(valor).Trim();
            if (String.IsNullOrWhiteSpace(texto)) { return 0; }
            decimal resultado;
            if (Decimal.TryParse(texto, NumberStyles.Number, CultureInfo.InvariantCulture, out resultado)) { return resultado; }
            if (Decimal.TryParse(texto, NumberStyles.Number, CultureInfo.GetCultureInfo("es-CL"), out resultado)) { return resultado; }
            throw new FormatException("No se pudo interpretar el monto: " + texto);
        }

        /// <summary>
        /// Accepts only the four listed exact formats and returns the date without time; any other
        /// text throws.
        /// </summary>
        private static DateTime LeerFecha(string texto)
        {
            DateTime resultado;
            string valor = ValorXml(texto).Trim();
            string[] formatos = new string[] { "yyyyMMdd", "yyyy-MM-dd", "dd-MM-yyyy", "dd/MM/yyyy" };
            if (DateTime.TryParseExact(valor, formatos, CultureInfo.InvariantCulture, DateTimeStyles.None, out resultado)) { return resultado.Date; }
            throw new FormatException("No se pudo interpretar la fecha de comprobante: " + valor);
        }

        /// <summary>
        /// A blank value means no date; a non-blank value must still parse.
        /// </summary>
        private static DateTime? LeerFechaOpcional(string texto) { return String.IsNullOrWhiteSpace(texto) ? (DateTime?)null : LeerFecha(texto); }

        /// <summary>
        /// Estado is VACIO, CREADO or ACTUALIZADO. LineasIva counts adjustment lines, not the
        /// balancing line.
        /// </summary>
        public sealed class ResultadoAjuste
        {
            public string Estado { get; internal set; }
            public string NumeroComprobante { get; internal set; }
            public int LineasIva { get; internal set; }
            public string Mensaje { get; internal set; }
        }

        private sealed class DatosCarga { public string Libro { get; set; } public DateTime FechaComprobante { get; set; } public DateTime? FechaVencimiento { get; set; } }
        private sealed class LineaAjuste { public int Secuencia { get; set; } public string TipoDocumento { get; set; } public string Cuenta { get; set; } public decimal Monto { get; set; } }
        /// <summary>
        /// Secuencia becomes the detail line number. Debe and Haber are never both nonzero on one
        /// line.
        /// </summary>
        private sealed class LineaAsiento { public int Secuencia { get; set; } public string Cuenta { get; set; } public decimal Debe { get; set; } public decimal Haber { get; set; } public string Glosa { get; set; } }
        private sealed class LineaSaldo { public string Cuenta { get; set; } public string Auxiliar { get; set; } public decimal Debe { get; set; } public decimal Haber { get; set; } }
        private sealed class GrupoCuenta { public int Niveles { get; set; } public string Formato { get; set; } }
        /// <summary>
        /// The key fields that, together with empresa and subsistema, identify a voucher's header
        /// and detail rows.
        /// </summary>
        private sealed class ComprobanteExistente { public DateTime Fecha { get; set; } public string Documento { get; set; } public string Numero { get; set; } }
    }
}
