/*
 * Removes an imported load from SQL Server and resets it in the Access import tables, but refuses
 * when the load's period already has payment vouchers. EliminarCarga reads the load header (book,
 * year and period) from Access and counts payments through ValidacionPagosImportador. If any
 * payments exist, it stops and returns a message. Otherwise it gathers the distinct voucher keys
 * recorded in the load's detail rows and deletes the matching vouchers and the load's
 * VAT-adjustment records in one SQL Server transaction. It then clears those keys and marks the
 * load pending in a separate Access transaction, and reports the outcome through
 * ResultadoEliminacion.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Text;

namespace evteRen
{
    /// <summary>
    /// Caso de negocio para eliminar una carga, como operación atómica en SQL Server.
    /// </summary>
    public sealed class EliminacionCargaImportador
    {
        /// <summary>
        /// Returns a result instead of throwing when payments block the deletion. It throws on
        /// invalid arguments or a missing header, and rethrows any failure in the two change steps
        /// after that step's transaction is rolled back.
        /// </summary>
        public ResultadoEliminacion EliminarCarga(DB dbSql, int empresa, int idImportador)
        {
            // Arguments are checked before any connection is opened, so bad input never reaches
            // either database.
            if (dbSql == null) throw new ArgumentNullException("dbSql");
            if (empresa <= 0) throw new ArgumentOutOfRangeException("empresa");
            if (idImportador <= 0) throw new ArgumentOutOfRangeException("idImportador");

            // One Access connection serves the header read, the key read and the final reset. The
            // using block disposes it on every return path, including the early return when
            // payments exist.
            using (DB_access dbAccess = new DB_access())
            {
                dbAccess.Open();
                DatosCabecera cabecera = ObtenerCabecera(dbAccess, empresa, idImportador);
                ValidacionPagosImportador validador = new ValidacionPagosImportador();
                // The count is keyed by the header's book, year and period, not by the load id.
                int pagos = validador.ContarPagos(dbSql, empresa, cabecera.Libro, cabecera.Anio, cabecera.Periodo);

                ResultadoEliminacion resultado = new ResultadoEliminacion
                {
                    PagosEncontrados = pagos,
                    EliminacionRealizada = false,
                    ClavesProcesadas = 0
                };

                // Any positive count leaves both databases untouched, with EliminacionRealizada
                // false and ClavesProcesadas 0.
                if (pagos > 0)
                {
                    resultado.Mensaje = "No se eliminó la carga porque existen " + pagos.ToString() +
                        " comprobantes de pago para el período. El cliente debe eliminar los pagos antes de borrar estos movimientos.";
                    return resultado;
                }

                // Keys must be read before LimpiarCargaAccess runs, because that step sets the key
                // columns to NULL and they could not be read afterward.
                List<ClaveComprobante> claves = ObtenerClaves(dbAccess, empresa, idImportador);
                // SQL Server is changed and committed first, and only then does the Access reset
                // start in its own transaction, so the two stores do not share one transaction.
                EliminarComprobantesSql(dbSql, empresa, idImportador, cabecera.Anio, cabecera.Periodo, claves);
                LimpiarCargaAccess(dbAccess, empresa, idImportador);

                resultado.EliminacionRealizada = true;
                resultado.ClavesProcesadas = claves.Count;
                // An empty key list still counts as a completed deletion, because the
                // VAT-adjustment deletes in EliminarComprobantesSql run whether or not keys exist.
                resultado.Mensaje = claves.Count == 0
                    ? "No había llaves contables; se eliminaron los ajustes de IVA común y no recuperable si existían, y la carga quedó pendiente."
                    : "Se eliminaron los comprobantes y los ajustes de IVA común y no recuperable si existían; la carga quedó pendiente.";
                return resultado;
            }
        }

        /// <summary>
        /// Uses only the first matching row. Convert.ToString turns a NULL libro into an empty
        /// string, while a NULL anio or periodo makes Convert.ToInt32 throw.
        /// </summary>
        private static DatosCabecera ObtenerCabecera(DB_access dbAccess, int empresa, int idImportador)
        {
            string sql =
                "SELECT libro, anio, periodo FROM importador_excel " +
                "WHERE empresa=" + NumeroSql(empresa) +
                " AND id_importador=" + NumeroSql(idImportador);
            DataTable tabla = dbAccess.Query(sql);
            // A missing header raises an exception before any payment check or deletion happens.
            if (tabla.Rows.Count == 0)
                throw new InvalidOperationException("No se encontró la cabecera de importación solicitada en Access.");

            return new DatosCabecera
            {
                Libro = Convert.ToString(tabla.Rows[0]["libro"]).Trim(),
                Anio = Convert.ToInt32(tabla.Rows[0]["anio"], CultureInfo.InvariantCulture),
                Periodo = Convert.ToInt32(tabla.Rows[0]["periodo"], CultureInfo.InvariantCulture)
            };
        }

        /// <summary>
        /// Collects the distinct voucher keys for the load, skipping rows where any key column is
        /// NULL. Duplicates are dropped through ContieneClave's linear scan, which costs up to n
        /// squared comparisons for n rows. For example, three rows where two share subsistema,
        /// f_comp, documento and num_docum yield two keys.
        /// </summary>
        private static List<ClaveComprobante> ObtenerClaves(DB_access dbAccess, int empresa, int idImportador)
        {
            string sql =
                "SELECT subsistema, f_comp, documento, num_docum FROM importador_excel_detalle " +
                "WHERE empresa=" + NumeroSql(empresa) +
                " AND id_importador=" + NumeroSql(idImportador) +
                " AND subsistema IS NOT NULL AND f_comp IS NOT NULL " +
                "AND documento IS NOT NULL AND num_docum IS NOT NULL";
            DataTable tabla = dbAccess.Query(sql);
            List<ClaveComprobante> claves = new List<ClaveComprobante>();
            foreach (DataRow fila in tabla.Rows)
            {
                ClaveComprobante clave = new ClaveComprobante
                {
                    Empresa = empresa,
                    Subsistema = Convert.ToString(fila["subsistema"]).Trim(),
                    Fecha = Convert.ToDateTime(fila["f_comp"], CultureInfo.InvariantCulture),
                    Documento = Convert.ToString(fila["documento"]).Trim(),
                    NumeroDocumento = Convert.ToString(fila["num_docum"]).Trim()
                };
                if (!ContieneClave(claves, clave)) claves.Add(clave);
            }
            return claves;
        }

        /// <summary>
        /// Builds one batch of semicolon-separated statements and runs it, together with the
        /// removal of the non-recoverable VAT adjustment, between BeginTrans and Commit on the same
        /// DB object. When keys exist, they are loaded into a temporary table that drives deletes
        /// in ctdcomprmm and then ctccomprmm. Every time it runs, it also deletes the common-use
        /// VAT voucher tied to this load, matched by its fixed concept, subsystem '01', book, empty
        /// rut_persona and num_ref equal to the load id, plus the ctmlibroCP rows for the load.
        /// </summary>
        private static void EliminarComprobantesSql(
            DB dbSql,
            int empresa,
            int idImportador,
            int anio,
            int periodo,
            IList<ClaveComprobante> claves)
        {
            StringBuilder sql = new StringBuilder();
            if (claves.Count > 0)
            {
                // A session temporary table lets each delete match all five key columns in one
                // EXISTS, rather than one condition per key.
                sql.Append("CREATE TABLE #tmp_importador_borrar (");
                sql.Append("empresa INT NOT NULL, subsistema NVARCHAR(255) NOT NULL, ");
                sql.Append("f_comp DATETIME NOT NULL, documento NVARCHAR(255) NOT NULL, ");
                sql.Append("num_docum NVARCHAR(255) NOT NULL)");
                foreach (ClaveComprobante clave in claves)
                {
                    sql.Append("; INSERT INTO #tmp_importador_borrar ");
                    sql.Append("(empresa,subsistema,f_comp,documento,num_docum) VALUES (");
                    sql.Append(NumeroSql(empresa)).Append(",");
                    sql.Append(TextoSql(clave.Subsistema)).Append(",");
                    // The date is sent as yyyyMMdd text converted with style 112, a form SQL
                    // Server reads the same way under any language or date-format setting. The
                    // time part is dropped here.
                    sql.Append("CONVERT(DATETIME,").Append(TextoSql(clave.Fecha.ToString("yyyyMMdd", CultureInfo.InvariantCulture))).Append(",112),");
                    sql.Append(TextoSql(clave.Documento)).Append(",");
                    sql.Append(TextoSql(clave.NumeroDocumento)).Append(")");
                }
                // Both deletes join against the same temporary table, so rows in ctdcomprmm and
                // ctccomprmm are matched by identical keys.
                sql.Append("; DELETE d FROM ctdcomprmm d WHERE d.empresa=");
                sql.Append(NumeroSql(empresa));
                sql.Append(" AND EXISTS (SELECT 1 FROM #tmp_importador_borrar t ");
                sql.Append("WHERE t.empresa=d.empresa AND t.subsistema=d.subsistema ");
                sql.Append("AND t.f_comp=d.f_comp AND t.documento=d.documento ");
                sql.Append("AND t.num_docum=d.num_docum)");
                sql.Append("; DELETE c FROM ctccomprmm c WHERE c.empresa=");
                sql.Append(NumeroSql(empresa));
                sql.Append(" AND EXISTS (SELECT 1 FROM #tmp_importador_borrar t ");
                sql.Append("WHERE t.empresa=c.empresa AND t.subsistema=c.subsistema ");
                sql.Append("AND t.f_comp=c.f_comp AND t.documento=c.documento ");
                sql.Append("AND t.num_docum=c.num_docum)");
            }
            // The load id is sent as a quoted N-string because it is compared with RTRIM(num_ref);
            // for example, id 57 becomes N'57'.
            string referencia = TextoSql(idImportador.ToString(CultureInfo.InvariantCulture));
            string concepto = TextoSql("Comprobante de Iva de uso común");
            // This statement finds detail rows through an EXISTS on the voucher's ctccomprmm row,
            // so it must run before the next statement deletes that row. In the reverse order the
            // EXISTS would match nothing and the detail rows would remain.
            sql.Append("; DELETE d FROM ctdcomprmm d WHERE d.empresa=");
            sql.Append(NumeroSql(empresa));
            sql.Append(" AND EXISTS (SELECT 1 FROM ctccomprmm c ");
            sql.Append("WHERE c.empresa=d.empresa AND c.subsistema=d.subsistema ");
            sql.Append("AND c.f_comp=d.f_comp AND c.documento=d.documento ");
            sql.Append("AND c.num_docum=d.num_docum AND c.subsistema='01' ");
            sql.Append("AND c.concepto=").Append(concepto);
            sql.Append(" AND c.libro='CONTABLES' AND RTRIM(c.rut_persona)='' ");
            sql.Append("AND RTRIM(c.num_ref)=").Append(referencia);
            sql.Append(" AND c.doc_libro='B. ELECTRONICA')");
            sql.Append("; DELETE c FROM ctccomprmm c WHERE c.empresa=");
            sql.Append(NumeroSql(empresa));
            sql.Append(" AND c.subsistema='01' AND c.concepto=").Append(concepto);
            sql.Append(" AND c.libro='CONTABLES' AND RTRIM(c.rut_persona)='' ");
            sql.Append("AND RTRIM(c.num_ref)=").Append(referencia);
            sql.Append(" AND c.doc_libro='B. ELECTRONICA'");
            // Rows are filtered by the header's year and month and by the load id in num_ref, so
            // rows from other loads in the same period are kept.
            sql.Append("; DELETE FROM ctmlibroCP WHERE empresa=");
            sql.Append(NumeroSql(empresa));
            sql.Append(" AND anio=").Append(NumeroSql(anio));
            sql.Append(" AND mes=").Append(NumeroSql(periodo));
            sql.Append(" AND RTRIM(num_ref)=").Append(referencia);
            // The transaction opens only after the whole batch text is built. On any exception
            // both parts are rolled back and the original exception is rethrown with its stack
            // intact.
            dbSql.BeginTrans();
            try
            {
                dbSql.update_sql(sql.ToString());
                new ComprobanteAjusteIvaNoRecuperable().EliminarAjusteDeCargaEnTransaccion(dbSql, empresa, idImportador);
                dbSql.Commit();
            }
            catch
            {
                dbSql.RollBack();
                throw;
            }
        }

        /// <summary>
        /// Puts the load back into a pending state in Access, with both updates committed together
        /// or rolled back together.
        /// </summary>
        private static void LimpiarCargaAccess(DB_access dbAccess, int empresa, int idImportador)
        {
            dbAccess.BeginTrans();
            try
            {
                // Detail rows lose their voucher keys and upload marks, which also keeps them out
                // of a later ObtenerClaves read.
                dbAccess.Update(
                    "UPDATE importador_excel_detalle SET subsistema=NULL, f_comp=NULL, documento=NULL, num_docum=NULL, subida='', fecha_subida=NULL " +
                    "WHERE empresa=" + NumeroSql(empresa) + " AND id_importador=" + NumeroSql(idImportador));
                // The header gets procesado 'P', zeroed ok and error counters, the PENDIENTE
                // status text and a NULL common-use VAT document number.
                dbAccess.Update(
                    "UPDATE importador_excel SET procesado='P', procesados_ok=0, procesados_error=0, glosa_estado='PENDIENTE', num_docum_iva_uso_comun=NULL " +
                    "WHERE empresa=" + NumeroSql(empresa) + " AND id_importador=" + NumeroSql(idImportador));
                dbAccess.Commit();
            }
            catch
            {
                dbAccess.RollBack();
                throw;
            }
        }

        /// <summary>
        /// Matches all five fields using ordinal, case-sensitive string comparison on the trimmed
        /// values, so keys that differ only in letter case are kept as separate entries.
        /// </summary>
        private static bool ContieneClave(IList<ClaveComprobante> claves, ClaveComprobante buscada)
        {
            foreach (ClaveComprobante actual in claves)
            {
                if (actual.Empresa == buscada.Empresa &&
                    string.Equals(actual.Subsistema, buscada.Subsistema, StringComparison.Ordinal) &&
                    actual.Fecha == buscada.Fecha &&
                    string.Equals(actual.Documento, buscada.Documento, StringComparison.Ordinal) &&
                    string.Equals(actual.NumeroDocumento, buscada.NumeroDocumento, StringComparison.Ordinal))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Invariant formatting keeps culture-specific signs out of the SQL text.
        /// </summary>
        private static string NumeroSql(int numero)
        {
            return numero.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Wraps text as an N-prefixed Unicode literal, doubling each single quote and turning null
        /// into an empty literal; for example, a'b becomes N'a''b'.
        /// </summary>
        private static string TextoSql(string texto)
        {
            return "N'" + (texto ?? string.Empty).Replace("'", "''") + "'";
        }

        /// <summary>
        /// The setters are internal, so code outside the assembly can read the outcome but not
        /// change it.
        /// </summary>
        public sealed class ResultadoEliminacion
        {
            /// <summary>
            /// Indica si la eliminacion se realizo completamente.
            /// </summary>
            public bool EliminacionRealizada { get; internal set; }

            /// <summary>
            /// Cantidad de pagos encontrados.
            /// </summary>
            public int PagosEncontrados { get; internal set; }

            /// <summary>
            /// Cantidad de claves contables procesadas.
            /// </summary>
            public int ClavesProcesadas { get; internal set; }

            /// <summary>
            /// Mensaje descriptivo del resultado.
            /// </summary>
            public string Mensaje { get; internal set; }
        }

        /// <summary>
        /// Holds the header values that select the period for the payment count and the ctmlibroCP
        /// rows to delete.
        /// </summary>
        private sealed class DatosCabecera
        {
            /// <summary>
            /// Libro contable de la cabecera.
            /// </summary>
            public string Libro { get; set; }

            /// <summary>
            /// Ano de la cabecera.
            /// </summary>
            public int Anio { get; set; }

            /// <summary>
            /// Periodo/mes de la cabecera.
            /// </summary>
            public int Periodo { get; set; }
        }

        /// <summary>
        /// Holds the five values compared by ContieneClave and inserted into the temporary table;
        /// Empresa is the company passed to EliminarCarga.
        /// </summary>
        private sealed class ClaveComprobante
        {
            /// <summary>
            /// Empresa del comprobante.
            /// </summary>
            public int Empresa { get; set; }

            /// <summary>
            /// Subsistema del comprobante.
            /// </summary>
            public string Subsistema { get; set; }

            /// <summary>
            /// Fecha del comprobante.
            /// </summary>
            public DateTime Fecha { get; set; }

            /// <summary>
            /// Codigo del documento.
            /// </summary>
            public string Documento { get; set; }

            /// <summary>
            /// Numero del comprobante.
            /// </summary>
            public string NumeroDocumento { get; set; }
        }
    }
}
