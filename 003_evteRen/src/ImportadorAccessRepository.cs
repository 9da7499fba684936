using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace evteRen
{
    /// <summary>
    /// The class has no fields. Each public method opens and disposes its own DB_access. Private
    /// static helpers receive the caller's open connection, so their statements run inside whatever
    /// transaction the caller began.
    /// </summary>
    public sealed class ImportadorAccessRepository
    {
        /// <summary>
        /// Builds one CargaItem per header of the company. It joins three per-load figures computed
        /// in memory: uploaded detail rows, rows flagged with an error, and account groups still
        /// pending. A load missing from a dictionary gets 0, because TryGetValue leaves the out
        /// value at its default.
        /// </summary>
        public List<CargaItem> ListarCargas(int empresa)
        {
            // Only the given company's headers are read; the newest year and period come first,
            // and books within a period sort by name.
            string sql = "SELECT id_importador, libro, anio, periodo, fecha_carga, nro_registros, " +
                         "procesados_error, procesado, glosa_estado, error_sii, iva_uso_comun, " +
                         "num_docum_iva_uso_comun " +
                         "FROM importador_excel WHERE empresa = " + SqlNumero(empresa) +
                         " ORDER BY anio DESC, periodo DESC, libro";

            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable tabla = db.Query(sql);
                // The three counts are gathered once for the whole company on the same connection
                // instead of once per header row, so the loop below only does dictionary lookups.
                Dictionary<int, int> cuentasPendientes = ContarCuentasPendientesPorCarga(db, empresa);
                Dictionary<int, int> erroresPorCarga = ContarErroresPorCarga(db, empresa);
                Dictionary<int, int> comprobantesPorCarga = ContarComprobantesSubidosPorCarga(db, empresa);
                List<CargaItem> resultado = new List<CargaItem>();
                foreach (DataRow fila in tabla.Rows)
                {
                    int idImportador = ToInt(fila["id_importador"]);
                    int comprobantesSubidos;
                    int filasConError;
                    int registros = ToInt(fila["nro_registros"]);
                    int comprobantesSubidosCarga;
                    string estadoBase = ToText(fila["glosa_estado"]);
                    string detalleError = ToText(fila["error_sii"]);

                    // Despite its name, comprobantesSubidos receives the pending account-group
                    // count here and ends up in CuentasPendientes; the uploaded count goes to
                    // comprobantesSubidosCarga.
                    cuentasPendientes.TryGetValue(idImportador, out comprobantesSubidos);
                    erroresPorCarga.TryGetValue(idImportador, out filasConError);
                    comprobantesPorCarga.TryGetValue(idImportador, out comprobantesSubidosCarga);
                    // ProcesadosOk and ComprobantesSubidos both take the count of subida='S' rows.
                    // RegistrosPendientes is clamped at zero: 10 registros with 12 uploaded rows
                    // gives 0, not -2.
                    resultado.Add(new CargaItem
                    {
                        IdImportador = idImportador,
                        Libro = ToText(fila["libro"]),
                        Anio = ToInt(fila["anio"]),
                        Periodo = ToInt(fila["periodo"]),
                        Registros = registros,
                        ProcesadosOk = comprobantesSubidosCarga,
                        RegistrosPendientes = Math.Max(0, registros - comprobantesSubidosCarga),
                        ProcesadosError = filasConError,
                        ComprobantesSubidos = comprobantesSubidosCarga,
                        CuentasPendientes = comprobantesSubidos,
                        FechaCarga = ToDate(fila["fecha_carga"]),
                        Estado = estadoBase,
                        DetalleEstado = detalleError,
                        IvaUsoComun = ToText(fila["iva_uso_comun"]),
                        NumeroComprobanteIvaUsoComun = ToText(fila["num_docum_iva_uso_comun"])
                    });
                }
                return resultado;
            }
        }

        /// <summary>
        /// Removes a whole monthly load, detail rows and header, but only while none of its details
        /// has subida='S'. Both deletes and the checks share one transaction, so any failure leaves
        /// both tables as they were.
        /// </summary>
        public void BorrarMesSinProcesar(int empresa, int idImportador)
        {
            // Non-positive identifiers are rejected before any connection is opened.
            if (empresa <= 0) throw new ArgumentOutOfRangeException(nameof(empresa));
            if (idImportador <= 0) throw new ArgumentOutOfRangeException(nameof(idImportador));

            using (DB_access db = new DB_access())
            {
                db.Open();
                db.BeginTrans();
                try
                {
                    string filtro = "empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador);
                    DataTable cabecera = db.Query("SELECT id_importador FROM importador_excel WHERE " + filtro);
                    if (cabecera.Rows.Count == 0)
                        throw new InvalidOperationException("No se encontró la carga mensual seleccionada.");

                    // Only rows marked 'S' block the delete; rows marked 'R' or left blank do not.
                    DataTable procesados = db.Query("SELECT COUNT(*) AS total FROM importador_excel_detalle WHERE " + filtro + " AND subida='S'");
                    int cantidadProcesados = procesados.Rows.Count == 0 ? 0 : ToInt(procesados.Rows[0]["total"]);
                    if (cantidadProcesados > 0)
                        throw new InvalidOperationException("La carga ya tiene comprobantes procesados. Use la opción Eliminar.");

                    // Detail rows go first and the header last, so no detail is ever left pointing
                    // at a removed header once the commit happens.
                    db.Update("DELETE FROM importador_excel_detalle WHERE " + filtro);
                    db.Update("DELETE FROM importador_excel WHERE " + filtro);
                    db.Commit();
                }
                catch
                {
                    db.RollBack();
                    throw;
                }
            }
        }

        /// <summary>
        /// Returns id_importador mapped to the number of subida='S' detail rows for the company.
        /// Loads with no such rows are absent from the dictionary, and callers read absence as
        /// zero.
        /// </summary>
        private static Dictionary<int, int> ContarComprobantesSubidosPorCarga(DB_access db, int empresa)
        {
            Dictionary<int, int> resultado = new Dictionary<int, int>();
            DataTable tabla = db.Query("SELECT id_importador, COUNT(*) AS total FROM importador_excel_detalle " +
                "WHERE empresa=" + SqlNumero(empresa) + " AND subida='S' GROUP BY id_importador");
            foreach (DataRow fila in tabla.Rows)
                resultado[ToInt(fila["id_importador"])] = ToInt(fila["total"]);
            return resultado;
        }

        /// <summary>
        /// Same shape as the uploaded counter, but it counts rows whose [error] flag is 'S'; loads
        /// without errors do not appear in the result.
        /// </summary>
        private static Dictionary<int, int> ContarErroresPorCarga(DB_access db, int empresa)
        {
            Dictionary<int, int> resultado = new Dictionary<int, int>();
            DataTable tabla = db.Query("SELECT id_importador, COUNT(*) AS total FROM importador_excel_detalle " +
                "WHERE empresa=" + SqlNumero(empresa) + " AND [error]='S' GROUP BY id_importador");
            foreach (DataRow fila in tabla.Rows)
                resultado[ToInt(fila["id_importador"])] = ToInt(fila["total"]);
            return resultado;
        }

        /// <summary>
        /// Lists the error-flagged rows of a COMPRAS or VENTAS load, reading neto and total back
        /// out of the stored raw line. A missing header or any other book gives an empty list
        /// instead of an exception.
        /// </summary>
        public List<DetalleErrorImportadorItem> ListarDetallesConError(int empresa, int idImportador)
        {
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable cabecera = db.Query("SELECT libro FROM importador_excel WHERE empresa=" +
                    SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
                if (cabecera.Rows.Count == 0) return new List<DetalleErrorImportadorItem>();
                // The book is trimmed and upper-cased before comparison, so a stored 'compras '
                // still qualifies.
                string libro = ToText(cabecera.Rows[0]["libro"]).Trim().ToUpperInvariant();
                if (libro != "COMPRAS" && libro != "VENTAS") return new List<DetalleErrorImportadorItem>();

                // Rows come in file order (nro) with the detail id as tie-breaker, so the grid
                // lists them as they appeared in the CSV.
                DataTable tabla = db.Query("SELECT id_importador_detalle, rut, razon_social, tipo_documento_sii, fecha_doc, folio, total, glosa_error, linea, linea2, linea3, linea4, linea5 FROM importador_excel_detalle WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador) + " AND [error]='S' ORDER BY nro, id_importador_detalle");
                List<DetalleErrorImportadorItem> resultado = new List<DetalleErrorImportadorItem>();
                // Column positions: COMPRAS keeps neto at index 10 and total at 14, VENTAS keeps
                // neto at 11 and total at 13. GuardarCorreccionDetalleError writes to the same
                // positions, so both places must change together.
                int indiceMonto = libro == "COMPRAS" ? 10 : 11;
                foreach (DataRow fila in tabla.Rows)
                {
                    // The raw line was split into five 255-character columns on insert;
                    // concatenating them in order restores it.
                    string lineaCompleta = ToText(fila["linea"]) + ToText(fila["linea2"]) + ToText(fila["linea3"]) + ToText(fila["linea4"]) + ToText(fila["linea5"]);
                    // A leading ';' keeps its empty first field, as the importer splits the line.
                    string[] columnas = SepararLineaParaCorreccion(lineaCompleta);
                    resultado.Add(new DetalleErrorImportadorItem
                    {
                        IdDetalle = ToInt(fila["id_importador_detalle"]),
                        Libro = libro,
                        Rut = ToText(fila["rut"]),
                        RazonSocial = ToText(fila["razon_social"]),
                        TipoDocumento = ToText(fila["tipo_documento_sii"]),
                        Folio = ToText(fila["folio"]),
                        FechaDocumento = ToText(fila["fecha_doc"]),
                        Total = ObtenerColumnaCorreccion(columnas, libro == "COMPRAS" ? 14 : 13),
                        Neto = ObtenerColumnaCorreccion(columnas, indiceMonto),
                        GlosaError = ToText(fila["glosa_error"])
                    });
                }
                return resultado;
            }
        }

        /// <summary>
        /// Replaces the neto and total fields inside one error row's stored line, clears its error
        /// flag and recomputes the load status. The row must still carry [error]='S' in this load,
        /// otherwise an InvalidOperationException is thrown.
        /// </summary>
        public void GuardarCorreccionDetalleError(int empresa, int idImportador, int idDetalle, string neto, string total)
        {
            // Amounts are normalized before the connection opens, so non-numeric input raises
            // ArgumentException without touching the database.
            neto = NormalizarImporteCorreccion(neto);
            total = NormalizarImporteCorreccion(total);

            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable cabecera = db.Query("SELECT libro FROM importador_excel WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
                if (cabecera.Rows.Count == 0)
                    throw new InvalidOperationException("No se encontró la carga seleccionada.");
                string libro = ToText(cabecera.Rows[0]["libro"]).Trim().ToUpperInvariant();
                if (libro != "COMPRAS" && libro != "VENTAS")
                    throw new InvalidOperationException("La corrección manual solo está disponible para compras y ventas.");

                // Filtering on [error]='S' means a row corrected a moment ago by another screen is
                // reported as no longer having an error.
                DataTable linea = db.Query("SELECT subida, linea, linea2, linea3, linea4, linea5 FROM importador_excel_detalle WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador) + " AND id_importador_detalle=" + SqlNumero(idDetalle) + " AND [error]='S'");
                if (linea.Rows.Count == 0)
                    throw new InvalidOperationException("El documento ya no tiene error o no pertenece a esta carga.");

                DataRow fila = linea.Rows[0];
                string textoOriginal = ToText(fila["linea"]) + ToText(fila["linea2"]) + ToText(fila["linea3"]) + ToText(fila["linea4"]) + ToText(fila["linea5"]);
                string[] columnas = SepararLineaParaCorreccion(textoOriginal);
                int indiceMonto = libro == "COMPRAS" ? 10 : 11;
                int indiceTotal = libro == "COMPRAS" ? 14 : 13;
                // The length check runs before the assignments so a short line fails with a clear
                // message instead of an IndexOutOfRangeException. The larger of the two indices is
                // used: 14 for COMPRAS, 13 for VENTAS.
                AsegurarColumnaCorreccion(columnas, Math.Max(indiceMonto, indiceTotal));
                columnas[indiceMonto] = neto;
                columnas[indiceTotal] = total;

                // The edited fields are joined with ';' again and cut back into five 255-character
                // segments, the same layout InsertarDetalle uses.
                object[] lineas = SepararLineaEnSegmentos(string.Join(";", columnas));
                string subidaAnterior = ToText(fila["subida"]).Trim();
                // A row already uploaded ('S') becomes 'R' so it is sent again with the new
                // amounts; any other mark, including blank, is kept as it was.
                string subida = subidaAnterior.Equals("S", StringComparison.OrdinalIgnoreCase) ? "R" : subidaAnterior;
                // The UPDATE repeats the [error]='S' condition. The total column gets the
                // normalized total text so listings that sum total see the corrected value.
                string sql = "UPDATE importador_excel_detalle SET linea=" + SqlTexto(lineas[0].ToString()) + ",linea2=" + SqlTexto(lineas[1].ToString()) + ",linea3=" + SqlTexto(lineas[2].ToString()) + ",linea4=" + SqlTexto(lineas[3].ToString()) + ",linea5=" + SqlTexto(lineas[4].ToString()) + ",total=" + SqlTexto(total) + ",subida=" + SqlTexto(subida) + ",[error]='N', glosa_error=NULL WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador) + " AND id_importador_detalle=" + SqlNumero(idDetalle) + " AND [error]='S'";
                // The transaction starts only after all reads; the status recount runs inside it
                // so the header and the corrected row commit together.
                db.BeginTrans();
                try
                {
                    db.Update(sql);
                    ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                }
                catch
                {
                    db.RollBack();
                    throw;
                }
            }
        }

        /// <summary>
        /// Splits on every ';' with no quote handling, unlike SepararCsv. For example ';A;B' gives
        /// ['', A, B] and 'A;;B' gives [A, '', B]; a null line gives a single empty field.
        /// </summary>
        private static string[] SepararLineaParaCorreccion(string linea)
        {
            return (linea ?? string.Empty).Split(new[] { ';' }, StringSplitOptions.None);
        }

        /// <summary>
        /// Returns an empty string for a null array or an index outside it, so short stored lines
        /// show blank amounts instead of failing.
        /// </summary>
        private static string ObtenerColumnaCorreccion(string[] columnas, int indice)
        {
            return columnas != null && indice >= 0 && indice < columnas.Length ? columnas[indice] : string.Empty;
        }

        /// <summary>
        /// Throws when the array has no element at indice. Callers pass the highest index they are
        /// about to write.
        /// </summary>
        private static void AsegurarColumnaCorreccion(string[] columnas, int indice)
        {
            if (indice >= columnas.Length)
                throw new InvalidOperationException("La línea almacenada no contiene las columnas de neto y total esperadas.");
        }

        /// <summary>
        /// Removes dots, commas and spaces, then parses as a whole number with an optional leading
        /// sign. '1.234.567' becomes '1234567' and '-1,000' becomes '-1000'; '12,5' becomes '125'
        /// because the comma is simply removed. Blank input returns an empty string, and text
        /// outside the long range or with letters raises ArgumentException.
        /// </summary>
        private static string NormalizarImporteCorreccion(string importe)
        {
            string numero = (importe ?? string.Empty).Trim().Replace(".", string.Empty).Replace(",", string.Empty).Replace(" ", string.Empty);
            if (numero.Length == 0)
                return string.Empty;
            long valor;
            if (!long.TryParse(numero, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out valor))
                throw new ArgumentException("Ingrese un importe numérico entero.");
            return valor.ToString(CultureInfo.InvariantCulture);
        }
        /// <summary>
        /// Gathers the header fields and counters that the accounting screen needs for one load. It
        /// returns null when the company has no such header.
        /// </summary>
        public DatosCargaContable ObtenerDatosCargaContable(int empresa, int idImportador)
        {
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable cabecera = db.Query("SELECT empresa,id_importador,libro,anio,periodo,fecha_comp,nro_comp,nro_registros,fecha_vencimiento FROM importador_excel WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
                if (cabecera.Rows.Count == 0)
                    return null;
                DataRow fila = cabecera.Rows[0];
                int total = ToInt(fila["nro_registros"]);
                // Sales default accounts are read here so daily-sales screens can show them; a
                // company without a cuentas_defecto row gets empty strings.
                DataTable cuentasDefecto = db.Query("SELECT venta_afecta,venta_exenta FROM cuentas_defecto WHERE empresa=" + SqlNumero(empresa));
                // These counts filter by load id only, not by company; a load id comes from
                // SiguienteId over the whole table.
                int procesadosOk = ContarDetallesCarga(db, idImportador, "subida='S'");
                int procesadosError = ContarDetallesCarga(db, idImportador, "error='S'");
                // Pending records are the header's nro_registros minus uploaded rows, clamped at
                // zero.
                int registrosPendientes = Math.Max(0, total - procesadosOk);
                // The pending count is computed for every load of the company and this one picked
                // out. FirstOrDefault on an int sequence yields 0 when the load has no grouped
                // lines, for example a BOLETA load, whose book the counter skips.
                int cuentasPendientes = ContarCuentasPendientesPorCarga(db, empresa).Where(par => par.Key == idImportador).Select(par => par.Value).FirstOrDefault();
                return new DatosCargaContable
                {
                    Empresa = ToInt(fila["empresa"]),
                    IdImportador = ToInt(fila["id_importador"]),
                    Libro = ToText(fila["libro"]).Trim(),
                    Anio = ToInt(fila["anio"]),
                    Periodo = ToInt(fila["periodo"]),
                    NroComprobante = ToInt(fila["nro_comp"]),
                    FechaComprobante = ToText(fila["fecha_comp"]).Trim(),
                    FechaVencimiento = ToText(fila["fecha_vencimiento"]).Trim(),
                    RegistrosTotal = total,
                    ProcesadosOk = procesadosOk,
                    ProcesadosError = procesadosError,
                    RegistrosPendientes = registrosPendientes,
                    CuentasPendientes = cuentasPendientes,
                    CuentaVentaAfecta = cuentasDefecto.Rows.Count == 0 ? string.Empty : ToText(cuentasDefecto.Rows[0]["venta_afecta"]).Trim(),
                    CuentaVentaExenta = cuentasDefecto.Rows.Count == 0 ? string.Empty : ToText(cuentasDefecto.Rows[0]["venta_exenta"]).Trim()
                };
            }
        }
        /// <summary>
        /// Fills blank sale accounts of a BOLETA or PAGO_ELEC load from the company defaults and
        /// then refreshes its status, all in one transaction. Other books and unknown loads return
        /// without doing anything.
        /// </summary>
        public void CompletarCuentasVentaDiariaPorDefecto(int empresa, int idImportador)
        {
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable cabecera = db.Query("SELECT libro FROM importador_excel WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
                if (cabecera.Rows.Count == 0)
                    return;
                string libro = ToText(cabecera.Rows[0]["libro"]).Trim();
                // The book test here ignores case, matching CompletarCuentasVentaDiaria, which
                // repeats the same check.
                if (!string.Equals(libro, "BOLETA", StringComparison.OrdinalIgnoreCase) && !string.Equals(libro, "PAGO_ELEC", StringComparison.OrdinalIgnoreCase))
                    return;

                db.BeginTrans();
                try
                {
                    CompletarCuentasVentaDiaria(db, empresa, idImportador, libro);
                    ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                }
                catch
                {
                    db.RollBack();
                    throw;
                }
            }
        }

        /// <summary>
        /// Counts a load's detail rows that match a raw SQL condition. The condition is pasted into
        /// the statement as is, so callers pass only fixed literals such as "subida='S'".
        /// </summary>
        private static int ContarDetallesCarga(DB_access db, int idImportador, string filtro)
        {
            DataTable tabla = db.Query("SELECT COUNT(*) AS total FROM importador_excel_detalle WHERE id_importador=" + SqlNumero(idImportador) + " AND " + filtro);
            return tabla.Rows.Count == 0 ? 0 : ToInt(tabla.Rows[0]["total"]);
        }

        /// <summary>
        /// Counts, per load, the account groups that still need a decision. COMPRAS and RETENCION
        /// lines are grouped by normalized RUT, with each RUT-less line in a group of its own;
        /// VENTAS lines are grouped by RUT, type and folio; other books are skipped. A group is
        /// pending when its lines hold zero or several distinct accounts, when fewer COMPRAS lines
        /// have an auxiliary than lines whose account requires one, or, for VENTAS, when cuenta2 is
        /// not exactly one distinct value.
        /// </summary>
        private static Dictionary<int, int> ContarCuentasPendientesPorCarga(DB_access db, int empresa)
        {
            // Maps each account code to whether it requires an auxiliary; blank codes are skipped
            // and the first row wins when a code repeats.
            Dictionary<string, bool> centrosQueRequierenAuxiliar = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
            DataTable tablaCentros = db.Query("SELECT centro, req_auxiliar FROM ctmcentros WHERE empresa = " + SqlNumero(empresa));
            foreach (DataRow fila in tablaCentros.Rows)
            {
                string codigo = ToText(fila["centro"]).Trim();
                if (!string.IsNullOrEmpty(codigo) && !centrosQueRequierenAuxiliar.ContainsKey(codigo))
                    centrosQueRequierenAuxiliar.Add(codigo, RequiereAuxiliar(fila["req_auxiliar"]));
            }

            // The header join supplies the book of each detail line, so one query covers every
            // load of the company.
            string sqlRegistros =
                "SELECT d.id_importador, d.id_importador_detalle, h.libro, d.rut, d.tipo_documento_sii, d.folio, d.cuenta, d.cuenta2, d.auxiliar, d.linea, d.linea2, d.linea3, d.linea4, d.linea5 " +
                "FROM importador_excel_detalle d INNER JOIN importador_excel h " +
                "ON h.id_importador = d.id_importador AND h.empresa = d.empresa " +
                "WHERE d.empresa = " + SqlNumero(empresa);

            DataTable registros = db.Query(sqlRegistros);
            Dictionary<int, Dictionary<string, CuentaCargaGrupo>> gruposPorCarga =
                new Dictionary<int, Dictionary<string, CuentaCargaGrupo>>();
            foreach (DataRow registro in registros.Rows)
            {
                int idImportador = ToInt(registro["id_importador"]);
                string libro = ToText(registro["libro"]).Trim().ToUpperInvariant();
                string rut = ToText(registro["rut"]).Trim();
                string cuenta1 = ToText(registro["cuenta"]).Trim();
                string cuenta2 = ToText(registro["cuenta2"]).Trim();
                string auxiliar = ToText(registro["auxiliar"]).Trim();

                string clave;
                bool requiereCuenta2;
                // Purchases and fee receipts are decided per supplier, so the key is the
                // normalized RUT. A line without RUT is keyed by its own detail id and never
                // merges with another.
                if (libro == "COMPRAS" || libro == "RETENCION")
                {
                    clave = string.IsNullOrWhiteSpace(rut)
                        ? "DETALLE|" + ToText(registro["id_importador_detalle"])
                        : "RUT|" + Normalizar(rut);
                    requiereCuenta2 = false;
                }
                else if (libro == "VENTAS")
                {
                    // The five stored segments are joined so the document type can be recovered
                    // from the raw line when tipo_documento_sii is blank.
                    string lineaDocumento = ToText(registro["linea"]) + ToText(registro["linea2"]) + ToText(registro["linea3"]) + ToText(registro["linea4"]) + ToText(registro["linea5"]);
                    string tipoDocumento = ToText(registro["tipo_documento_sii"]).Trim();
                    if (string.IsNullOrWhiteSpace(tipoDocumento))
                        tipoDocumento = ObtenerTipoDocumentoSii(lineaDocumento);
                    clave = CrearClaveDocumentoVenta(rut, tipoDocumento, ToText(registro["folio"]).Trim(), ToInt(registro["id_importador_detalle"]));
                    requiereCuenta2 = true;
                }
                else
                {
                    // BOLETA, PAGO_ELEC and any other book never produce groups, so their loads
                    // always count zero pending here.
                    continue;
                }

                Dictionary<string, CuentaCargaGrupo> grupos;
                if (!gruposPorCarga.TryGetValue(idImportador, out grupos))
                {
                    grupos = new Dictionary<string, CuentaCargaGrupo>(StringComparer.OrdinalIgnoreCase);
                    gruposPorCarga.Add(idImportador, grupos);
                }
                CuentaCargaGrupo grupo;
                if (!grupos.TryGetValue(clave, out grupo))
                {
                    grupo = new CuentaCargaGrupo();
                    grupos.Add(clave, grupo);
                }
                // Every line of one load shares a book, so overwriting this flag on each row
                // leaves it consistent within the group.
                grupo.RequiereCuenta2 = requiereCuenta2;

                // Blank accounts are not added to the set. A group whose lines hold 'A' and blank
                // still has one distinct account and is not pending for that reason; a group whose
                // lines are all blank has none and is pending.
                if (!string.IsNullOrWhiteSpace(cuenta1))
                    grupo.Cuentas.Add(cuenta1);
                if (!string.IsNullOrWhiteSpace(cuenta2))
                    grupo.Cuentas2.Add(cuenta2);
                if (libro == "COMPRAS")
                {
                    bool lineaRequiereAuxiliar;
                    // Only COMPRAS lines whose account is in the plan with the auxiliary flag set
                    // count toward the auxiliary check; RETENCION lines never do.
                    if (centrosQueRequierenAuxiliar.TryGetValue(cuenta1, out lineaRequiereAuxiliar) && lineaRequiereAuxiliar)
                    {
                        grupo.LineasQueRequierenAuxiliar++;
                        if (!string.IsNullOrWhiteSpace(auxiliar))
                            grupo.LineasConAuxiliar++;
                    }
                }
            }

            Dictionary<int, int> pendientesPorCarga = new Dictionary<int, int>();
            foreach (KeyValuePair<int, Dictionary<string, CuentaCargaGrupo>> cargaPar in gruposPorCarga)
            {
                // For example, a VENTAS document with cuenta {'A'} and cuenta2 {} is pending,
                // because RequiereCuenta2 is set and Cuentas2 holds zero values.
                pendientesPorCarga[cargaPar.Key] = cargaPar.Value.Count(grupo =>
                    grupo.Value.Cuentas.Count != 1 ||
                    (grupo.Value.LineasConAuxiliar < grupo.Value.LineasQueRequierenAuxiliar) ||
                    (grupo.Value.RequiereCuenta2 && grupo.Value.Cuentas2.Count != 1));
            }
            return pendientesPorCarga;
        }

        /// <summary>
        /// Turns the pending count of one load into the status text: 'PENDIENTE' when nothing is
        /// pending, 'ASIGNAR CUENTAS' otherwise.
        /// </summary>
        private static string ObtenerEstadoCargaPorCuentas(DB_access db, int empresa, int idImportador)
        {
            Dictionary<int, int> pendientesPorCarga = ContarCuentasPendientesPorCarga(db, empresa);
            int pendientes;
            pendientesPorCarga.TryGetValue(idImportador, out pendientes);
            return pendientes == 0 ? "PENDIENTE" : "ASIGNAR CUENTAS";
        }

        /// <summary>
        /// Recomputes the procesado flag, counters and glosa_estado of one header from its detail
        /// rows. Callers run it after every change to details, inside their transaction.
        /// </summary>
        private static void ActualizarEstadoCargaPorCuentas(DB_access db, int empresa, int idImportador)
        {
            DataTable cabecera = db.Query("SELECT glosa_estado, nro_registros FROM importador_excel " +
                "WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
            if (cabecera.Rows.Count == 0) return;
            DataRow fila = cabecera.Rows[0];
            string estadoActual = ToText(fila["glosa_estado"]).Trim();
            // Loads with zero registros, or whose status starts with 'ERROR' or 'SIN DATOS', keep
            // their current header untouched.
            bool teniaDatos = ToInt(fila["nro_registros"]) > 0 && !estadoActual.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase);
            if (!teniaDatos || estadoActual.StartsWith("SIN DATOS", StringComparison.OrdinalIgnoreCase))
                return;

            // Only rows with a parsed nro count toward the total. Lines whose number column could
            // not be read as an integer are left out of totalDetalles and of the nro_registros
            // written below.
            int totalDetalles = ContarDetallesCarga(db, idImportador, "nro IS NOT NULL");
            if (totalDetalles <= 0)
                return;

            int procesadosOk = ContarDetallesCarga(db, idImportador, "subida='S'");
            int procesadosError = ContarDetallesCarga(db, idImportador, "[error]='S'");
            int cuentasPendientes = ContarCuentasPendientesPorCarga(db, empresa)
                .Where(par => par.Key == idImportador)
                .Select(par => par.Value)
                .FirstOrDefault();

            // The flag gives errors priority over pending work: any error gives 'E'; pending
            // accounts or fewer uploads than rows give 'P'; otherwise 'S'.
            string procesado;
            if (procesadosError > 0)
                procesado = "E";
            else if (cuentasPendientes > 0 || procesadosOk < totalDetalles)
                procesado = "P";
            else
                procesado = "S";

            // Same priority for the text. With 10 counted rows, no errors, no pending accounts and
            // 10 uploaded rows the result is 'PROCESADO'; with 8 uploaded it is 'PENDIENTE'.
            string estado;
            if (procesadosError > 0)
                estado = "CORREGIR ERRORES";
            else if (cuentasPendientes > 0)
                estado = "ASIGNAR CUENTAS";
            else if (procesadosOk == totalDetalles)
                estado = "PROCESADO";
            else
                estado = "PENDIENTE";

            // nro_registros is overwritten with the count of rows that have nro, so ListarCargas
            // and the next recount use that figure.
            db.Update("UPDATE importador_excel SET procesado=" + SqlTexto(procesado) +
                ", nro_registros=" + SqlNumero(totalDetalles) + ", procesados_ok=" + SqlNumero(procesadosOk) +
                ", procesados_error=" + SqlNumero(procesadosError) + ", glosa_estado=" + SqlTexto(estado) +
                " WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
        }

        /// <summary>
        /// Records a status and an optional error text for a book and period, creating an empty
        /// header first when none exists. The header creation and the update share one transaction.
        /// </summary>
        public void RegistrarEstadoPeriodo(int empresa, string cliente, string libro, int anio, int periodo, string estado, string detalleError)
        {
            using (DB_access db = new DB_access())
            {
                db.Open();
                db.BeginTrans();
                try
                {
                    // Header lookup is by company, book, year and period; a 0 result means none
                    // exists yet, and a new id is taken as the table's MAX plus one.
                    int id = ObtenerCabecera(db, empresa, libro, anio, periodo);
                    if (id == 0)
                    {
                        id = SiguienteId(db, "importador_excel", "id_importador");
                        InsertarCabecera(db, id, empresa, cliente, libro, anio, periodo, 0);
                    }
                    // A blank error text is stored as NULL; other text is trimmed and cut to 255
                    // characters, and the status to 50.
                    string detalle = string.IsNullOrWhiteSpace(detalleError) ? string.Empty : Truncar(detalleError.Trim(), 255);
                    db.Update("UPDATE importador_excel SET fecha_carga = " + SqlFecha(DateTime.Now) +
                        ", glosa_estado = " + SqlTexto(Truncar(estado, 50)) +
                        ", error_sii = " + (string.IsNullOrEmpty(detalle) ? "NULL" : SqlTexto(detalle)) +
                        " WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(id));
                    db.Commit();
                }
                catch
                {
                    db.RollBack();
                    throw;
                }
            }
        }

        /// <summary>
        /// Returns the last synchronization time stored for the company. It returns null when there
        /// is no row or when the stored value cannot be read as a date.
        /// </summary>
        public DateTime? ObtenerFechaUltimaCarga(int empresa)
        {
            string sql = "SELECT fecha_ultima_carga FROM empresa_carga WHERE empresa = " + SqlNumero(empresa);
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable tabla = db.Query(sql);
                if (tabla.Rows.Count == 0)
                {
                    return null;
                }
                return ToNullableDateTime(tabla.Rows[0]["fecha_ultima_carga"]);
            }
        }

        /// <summary>
        /// Returns the four default accounts as stored, without trimming. A company without a row
        /// gets an item whose properties were never set.
        /// </summary>
        public CuentasDefectoItem ObtenerCuentasDefecto(int empresa)
        {
            string sql = "SELECT compra, retencion, venta_afecta, venta_exenta FROM cuentas_defecto WHERE empresa = " + SqlNumero(empresa);
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable tabla = db.Query(sql);
                CuentasDefectoItem resultado = new CuentasDefectoItem();
                if (tabla.Rows.Count == 0)
                {
                    return resultado;
                }

                DataRow fila = tabla.Rows[0];
                resultado.Compra = ToText(fila["compra"]);
                resultado.Retencion = ToText(fila["retencion"]);
                resultado.VentaAfecta = ToText(fila["venta_afecta"]);
                resultado.VentaExenta = ToText(fila["venta_exenta"]);
                return resultado;
            }
        }

        /// <summary>
        /// Searches the account plan (ctmcentros) by partial code and name. Blank filters become
        /// '%', and results come back ordered by code.
        /// </summary>
        public List<CuentaPlanItem> BuscarCuentasPlan(int empresa, string codigo, string nombre)
        {
            string codigoFiltro = CrearFiltro(codigo);
            string nombreFiltro = CrearFiltro(nombre);
            string sql = "SELECT centro, n_centro, req_auxiliar FROM ctmcentros WHERE empresa = " + SqlNumero(empresa) +
                         " AND centro LIKE " + SqlTexto(codigoFiltro) +
                         " AND n_centro LIKE " + SqlTexto(nombreFiltro) +
                         " ORDER BY centro";

            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable tabla = db.Query(sql);
                List<CuentaPlanItem> resultado = new List<CuentaPlanItem>();
                foreach (DataRow fila in tabla.Rows)
                {
                    resultado.Add(new CuentaPlanItem
                    {
                        Codigo = ToText(fila["centro"]),
                        Nombre = ToText(fila["n_centro"]),
                        RequiereAuxiliar = RequiereAuxiliar(fila["req_auxiliar"])
                    });
                }
                return resultado;
            }
        }

        /// <summary>
        /// Looks up one account by its trimmed code. It returns null for a blank code without
        /// querying, and also when the code is not in the plan.
        /// </summary>
        public CuentaPlanItem BuscarCuentaPlanExacta(int empresa, string codigo)
        {
            if (string.IsNullOrWhiteSpace(codigo))
            {
                return null;
            }

            string sql = "SELECT centro, n_centro, req_auxiliar FROM ctmcentros WHERE empresa = " + SqlNumero(empresa) +
                         " AND centro = " + SqlTexto(codigo.Trim());
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable tabla = db.Query(sql);
                if (tabla.Rows.Count == 0)
                {
                    return null;
                }
                return new CuentaPlanItem
                {
                    Codigo = ToText(tabla.Rows[0]["centro"]).Trim(),
                    Nombre = ToText(tabla.Rows[0]["n_centro"]).Trim(),
                    RequiereAuxiliar = RequiereAuxiliar(tabla.Rows[0]["req_auxiliar"])
                };
            }
        }

        /// <summary>
        /// Searches auxiliaries by type, code, name and RUT using the same partial filters, capped
        /// at 200 rows ordered by type and code.
        /// </summary>
        public List<AuxiliarPlanItem> BuscarAuxiliaresPlan(int empresa, string tipo, string codigo, string nombre, string rut)
        {
            string sql = "SELECT TOP 200 tipo, auxiliar, n_auxiliar, rut FROM ctxaux_cod WHERE empresa = " + SqlNumero(empresa) +
                         " AND tipo LIKE " + SqlTexto(CrearFiltro(tipo)) +
                         " AND auxiliar LIKE " + SqlTexto(CrearFiltro(codigo)) +
                         " AND n_auxiliar LIKE " + SqlTexto(CrearFiltro(nombre)) +
                         " AND rut LIKE " + SqlTexto(CrearFiltro(rut)) +
                         " ORDER BY tipo, auxiliar";

            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable tabla = db.Query(sql);
                List<AuxiliarPlanItem> resultado = new List<AuxiliarPlanItem>();
                foreach (DataRow fila in tabla.Rows)
                {
                    resultado.Add(new AuxiliarPlanItem
                    {
                        Tipo = ToText(fila["tipo"]).Trim(),
                        Codigo = ToText(fila["auxiliar"]).Trim(),
                        Nombre = ToText(fila["n_auxiliar"]).Trim(),
                        Rut = ToText(fila["rut"]).Trim()
                    });
                }
                return resultado;
            }
        }

        /// <summary>
        /// Exact lookup by auxiliary code. TOP 1 keeps a single row when the same code exists under
        /// several types; the code is trimmed first and a blank code returns null.
        /// </summary>
        public AuxiliarPlanItem BuscarAuxiliarPlanExacto(int empresa, string codigo)
        {
            if (string.IsNullOrWhiteSpace(codigo))
            {
                return null;
            }

            string sql = "SELECT TOP 1 tipo, auxiliar, n_auxiliar, rut FROM ctxaux_cod WHERE empresa = " + SqlNumero(empresa) +
                         " AND auxiliar = " + SqlTexto(codigo.Trim());
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable tabla = db.Query(sql);
                if (tabla.Rows.Count == 0)
                {
                    return null;
                }

                DataRow fila = tabla.Rows[0];
                return new AuxiliarPlanItem
                {
                    Tipo = ToText(fila["tipo"]).Trim(),
                    Codigo = ToText(fila["auxiliar"]).Trim(),
                    Nombre = ToText(fila["n_auxiliar"]).Trim(),
                    Rut = ToText(fila["rut"]).Trim()
                };
            }
        }

        /// <summary>
        /// In-memory accumulator for one account group in the pending-account count. The sets are
        /// case-insensitive, so 'a1' and 'A1' count as one account.
        /// </summary>
        private sealed class CuentaCargaGrupo
        {
            public CuentaCargaGrupo()
            {
                Cuentas = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                Cuentas2 = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            }
            public HashSet<string> Cuentas { get; private set; }
            public HashSet<string> Cuentas2 { get; private set; }
            public bool RequiereCuenta2 { get; set; }
            /// <summary>
            /// These counters compare how many COMPRAS lines need an auxiliary with how many of
            /// those lines have one; fewer with than needed makes the group pending.
            /// </summary>
            public int LineasQueRequierenAuxiliar { get; set; }
            public int LineasConAuxiliar { get; set; }
        }

        /// <summary>
        /// Auxiliary plan row keyed by RUT, supplying the suggested account (numctacon) and cost
        /// centre (numcencos) for documents of that RUT.
        /// </summary>
        private sealed class CuentaAuxiliarItem
        {
            public string CodigoAuxiliar { get; set; }
            public string NombreAuxiliar { get; set; }
            public string Cuenta { get; set; }
            public string CentroCosto { get; set; }
        }

        /// <summary>
        /// Accumulates the lines of one sales document: their ids, summed total, and the distinct
        /// taxed accounts, exempt accounts and cost centres already stored on them.
        /// </summary>
        private sealed class DocumentoVentaAcumulado
        {
            public DocumentoVentaAcumulado()
            {
                IdDetalles = new List<int>();
                CuentasAfectasExistentes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                CuentasExentasExistentes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                CentrosExistentes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            }
            public string Rut { get; set; }
            public string TipoDocumento { get; set; }
            public string RazonSocial { get; set; }
            public string Folio { get; set; }
            public string Fecha { get; set; }
            public decimal MontoTotal { get; set; }
            public List<int> IdDetalles { get; private set; }
            public HashSet<string> CuentasAfectasExistentes { get; private set; }
            public HashSet<string> CuentasExentasExistentes { get; private set; }
            public HashSet<string> CentrosExistentes { get; private set; }
        }

        /// <summary>
        /// Accumulates every line of one supplier: document count, summed total, distinct accounts,
        /// auxiliaries, centres and folios, plus how many lines carry an account or an auxiliary.
        /// </summary>
        private sealed class ProveedorCompraAcumulado
        {
            public ProveedorCompraAcumulado()
            {
                CuentasExistentes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                AuxiliaresExistentes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                CentrosExistentes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                Folios = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            }
            public string Rut { get; set; }
            public string RazonSocial { get; set; }
            public int Documentos { get; set; }
            public int LineasConCuenta { get; set; }
            public int LineasConAuxiliar { get; set; }
            public decimal MontoTotal { get; set; }
            public HashSet<string> CuentasExistentes { get; private set; }
            public HashSet<string> AuxiliaresExistentes { get; private set; }
            public HashSet<string> CentrosExistentes { get; private set; }
            public HashSet<string> Folios { get; private set; }
        }

        /// <summary>
        /// Accumulates the lines of one purchase or fee document, keeping line ids so a later save
        /// can write every line of that document.
        /// </summary>
        private sealed class DocumentoCompraAcumulado
        {
            public DocumentoCompraAcumulado()
            {
                IdDetalles = new List<int>();
                CuentasExistentes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                AuxiliaresExistentes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                CentrosExistentes = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            }

            public string Rut { get; set; }
            public string TipoDocumento { get; set; }
            public string RazonSocial { get; set; }
            public string Folio { get; set; }
            public string Fecha { get; set; }
            public decimal MontoTotal { get; set; }
            public int LineasConCuenta { get; set; }
            public int LineasConAuxiliar { get; set; }
            public List<int> IdDetalles { get; private set; }
            public HashSet<string> CuentasExistentes { get; private set; }
            public HashSet<string> AuxiliaresExistentes { get; private set; }
            public HashSet<string> CentrosExistentes { get; private set; }
        }

        /// <summary>
        /// Purchase documents take the 'compra' default account, and only this path checks whether
        /// the chosen account requires an auxiliary.
        /// </summary>
        public List<DocumentoCompraItem> ListarDocumentosCompra(int empresa, int idImportador)
        {
            return ListarDocumentosPorFolio(empresa, idImportador, "compra");
        }

        /// <summary>
        /// Fee documents use the 'retencion' default and never report an auxiliary requirement.
        /// </summary>
        public List<DocumentoCompraItem> ListarDocumentosHonorarios(int empresa, int idImportador)
        {
            return ListarDocumentosPorFolio(empresa, idImportador, "retencion");
        }

        /// <summary>
        /// Groups a load's detail rows into documents and suggests account, auxiliary and cost
        /// centre for each. It uses the lines' own values first, then the auxiliary plan entry for
        /// the RUT, then the company default.
        /// </summary>
        private List<DocumentoCompraItem> ListarDocumentosPorFolio(int empresa, int idImportador, string columnaCuentaDefecto)
        {
            // The column name is pasted into the SQL text inside brackets, so only the two literal
            // names are accepted.
            if (columnaCuentaDefecto != "compra" && columnaCuentaDefecto != "retencion")
                throw new ArgumentException("Columna de cuenta por defecto no permitida.");

            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable cuentasDefecto = db.Query("SELECT [" + columnaCuentaDefecto + "] FROM cuentas_defecto WHERE empresa = " + SqlNumero(empresa));
                string cuentaDefecto = cuentasDefecto.Rows.Count == 0 ? string.Empty : ToText(cuentasDefecto.Rows[0][columnaCuentaDefecto]).Trim();

                // Account names and auxiliary flags come from the local plan; blank codes are
                // skipped and the first occurrence of a code wins.
                Dictionary<string, string> centros = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                Dictionary<string, bool> requierenAuxiliar = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
                DataTable tablaCentros = db.Query("SELECT centro, n_centro, req_auxiliar FROM ctmcentros WHERE empresa = " + SqlNumero(empresa));
                foreach (DataRow fila in tablaCentros.Rows)
                {
                    string codigo = ToText(fila["centro"]).Trim();
                    if (string.IsNullOrEmpty(codigo) || centros.ContainsKey(codigo))
                        continue;
                    centros.Add(codigo, ToText(fila["n_centro"]).Trim());
                    requierenAuxiliar.Add(codigo, RequiereAuxiliar(fila["req_auxiliar"]));
                }

                // Auxiliaries are read in code order; the first one per normalized RUT is the plan
                // entry used for suggestions.
                Dictionary<string, CuentaAuxiliarItem> auxiliaresPorRut = new Dictionary<string, CuentaAuxiliarItem>(StringComparer.OrdinalIgnoreCase);
                Dictionary<string, string> nombresAuxiliar = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                DataTable tablaAuxiliares = db.Query("SELECT rut, auxiliar, n_auxiliar, numctacon, numcencos FROM ctxaux_cod WHERE empresa = " + SqlNumero(empresa) + " ORDER BY auxiliar");
                foreach (DataRow fila in tablaAuxiliares.Rows)
                {
                    string codigoAuxiliar = ToText(fila["auxiliar"]).Trim();
                    // Names are collected before the RUT check, so an auxiliary without RUT still
                    // resolves its name when a line already stores its code.
                    if (!string.IsNullOrEmpty(codigoAuxiliar) && !nombresAuxiliar.ContainsKey(codigoAuxiliar))
                        nombresAuxiliar.Add(codigoAuxiliar, ToText(fila["n_auxiliar"]).Trim());

                    string rut = Normalizar(ToText(fila["rut"]));
                    if (string.IsNullOrEmpty(rut) || auxiliaresPorRut.ContainsKey(rut))
                        continue;
                    auxiliaresPorRut.Add(rut, new CuentaAuxiliarItem
                    {
                        CodigoAuxiliar = ToText(fila["auxiliar"]).Trim(),
                        NombreAuxiliar = ToText(fila["n_auxiliar"]).Trim(),
                        Cuenta = ToText(fila["numctacon"]).Trim(),
                        CentroCosto = ToText(fila["numcencos"]).Trim()
                    });
                }

                string sql = "SELECT id_importador_detalle, rut, razon_social, fecha_doc, folio, total, " +
                             "tipo_documento_sii, cuenta, auxiliar, centro_costo, linea, linea2, linea3, linea4, linea5 " +
                             "FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) +
                             " AND id_importador = " + SqlNumero(idImportador) + " ORDER BY id_importador_detalle";
                DataTable detalles = db.Query(sql);

                Dictionary<string, DocumentoCompraAcumulado> acumulados = new Dictionary<string, DocumentoCompraAcumulado>(StringComparer.OrdinalIgnoreCase);
                foreach (DataRow fila in detalles.Rows)
                {
                    int idDetalle = ToInt(fila["id_importador_detalle"]);
                    string rut = ToText(fila["rut"]).Trim();
                    string razonSocial = ToText(fila["razon_social"]).Trim();
                    string folio = ToText(fila["folio"]).Trim();
                    string lineaCompleta = ToText(fila["linea"]) + ToText(fila["linea2"]) + ToText(fila["linea3"]) + ToText(fila["linea4"]) + ToText(fila["linea5"]);
                    string tipoDocumento = ToText(fila["tipo_documento_sii"]).Trim();
                    if (string.IsNullOrWhiteSpace(tipoDocumento))
                        tipoDocumento = ObtenerTipoDocumentoSii(lineaCompleta);

                    // Lines sharing RUT, type and folio form one document; a line missing any of
                    // the three becomes its own 'DETALLE|id' document.
                    string clave = CrearClaveDocumentoCompra(rut, tipoDocumento, folio, idDetalle);
                    DocumentoCompraAcumulado acumulado;
                    if (!acumulados.TryGetValue(clave, out acumulado))
                    {
                        acumulado = new DocumentoCompraAcumulado
                        {
                            Rut = rut,
                            TipoDocumento = tipoDocumento,
                            RazonSocial = razonSocial,
                            Folio = folio,
                            Fecha = ToText(fila["fecha_doc"]).Trim()
                        };
                        acumulados.Add(clave, acumulado);
                    }

                    acumulado.IdDetalles.Add(idDetalle);
                    // Totals are parsed with ParseImporte, so text that cannot be read adds 0
                    // instead of failing.
                    acumulado.MontoTotal += ParseImporte(ToText(fila["total"]));

                    string cuentaLinea = ToText(fila["cuenta"]).Trim();
                    if (!string.IsNullOrEmpty(cuentaLinea))
                    {
                        acumulado.CuentasExistentes.Add(cuentaLinea);
                        acumulado.LineasConCuenta++;
                    }

                    string auxiliarLinea = ToText(fila["auxiliar"]).Trim();
                    if (!string.IsNullOrEmpty(auxiliarLinea))
                    {
                        acumulado.AuxiliaresExistentes.Add(auxiliarLinea);
                        acumulado.LineasConAuxiliar++;
                    }

                    string centroLinea = ToText(fila["centro_costo"]).Trim();
                    if (!string.IsNullOrEmpty(centroLinea))
                    {
                        acumulado.CentrosExistentes.Add(centroLinea);
                    }
                }

                List<DocumentoCompraItem> resultado = new List<DocumentoCompraItem>();
                foreach (DocumentoCompraAcumulado acumulado in acumulados.Values)
                {
                    CuentaAuxiliarItem auxiliarPlan;
                    auxiliaresPorRut.TryGetValue(Normalizar(acumulado.Rut), out auxiliarPlan);
                    // Account priority: exactly one stored account, then the auxiliary's
                    // numctacon, then the default. Lines holding 'A' and 'B' fall through to the
                    // plan or default, as do lines with no account at all.
                    string cuenta = acumulado.CuentasExistentes.Count == 1 ? acumulado.CuentasExistentes.First() : string.Empty;
                    if (string.IsNullOrWhiteSpace(cuenta))
                    {
                        cuenta = auxiliarPlan != null && !string.IsNullOrWhiteSpace(auxiliarPlan.Cuenta)
                            ? auxiliarPlan.Cuenta
                            : cuentaDefecto;
                    }
                    // An auxiliary is suggested from the lines when they hold one value, otherwise
                    // from the plan; with two or more stored values it is blanked so the user
                    // chooses.
                    string auxiliar = acumulado.AuxiliaresExistentes.Count == 1 ? acumulado.AuxiliaresExistentes.First() : (auxiliarPlan == null ? string.Empty : auxiliarPlan.CodigoAuxiliar);
                    if (acumulado.AuxiliaresExistentes.Count > 1)
                        auxiliar = string.Empty;
                    // The cost centre follows the same rule: one stored value, else the plan's
                    // numcencos, blanked when the lines disagree.
                    string centroCosto = acumulado.CentrosExistentes.Count == 1 ? acumulado.CentrosExistentes.First() : (auxiliarPlan == null ? string.Empty : auxiliarPlan.CentroCosto);
                    if (acumulado.CentrosExistentes.Count > 1)
                        centroCosto = string.Empty;
                    string nombreCuenta;
                    centros.TryGetValue(cuenta, out nombreCuenta);
                    bool cuentaRequiereAuxiliar = false;
                    // The auxiliary requirement is looked up only for purchases; for fee documents
                    // it stays false whatever the plan says.
                    if (columnaCuentaDefecto == "compra")
                        requierenAuxiliar.TryGetValue(cuenta, out cuentaRequiereAuxiliar);
                    string nombreAuxiliarDetalle;
                    // NombreAuxiliar stays null when the code is blank or not in the plan.
                    nombresAuxiliar.TryGetValue(auxiliar, out nombreAuxiliarDetalle);

                    string observacion = string.Empty;
                    // A document missing RUT, type or folio gets this note.
                    // GuardarCuentasSugeridasCompras skips any item whose Observacion is not
                    // blank.
                    if (string.IsNullOrWhiteSpace(acumulado.Rut) || string.IsNullOrWhiteSpace(acumulado.TipoDocumento) || string.IsNullOrWhiteSpace(acumulado.Folio))
                        observacion = "Falta RUT, tipo SII o folio; revisa la línea original.";

                    resultado.Add(new DocumentoCompraItem
                    {
                        Rut = acumulado.Rut,
                        TipoDocumento = acumulado.TipoDocumento,
                        RazonSocial = acumulado.RazonSocial,
                        Folio = acumulado.Folio,
                        Fecha = acumulado.Fecha,
                        MontoTotal = acumulado.MontoTotal,
                        IdDetalles = acumulado.IdDetalles,
                        Cuenta = cuenta,
                        NombreCuenta = nombreCuenta ?? string.Empty,
                        CuentaGuardada = acumulado.CuentasExistentes.Count == 1 &&
                                         acumulado.LineasConCuenta == acumulado.IdDetalles.Count &&
                                         (!cuentaRequiereAuxiliar || (acumulado.AuxiliaresExistentes.Count == 1 && acumulado.LineasConAuxiliar == acumulado.IdDetalles.Count)),
                        Auxiliar = auxiliar,
                        NombreAuxiliar = nombreAuxiliarDetalle,
                        AuxiliarGuardado = acumulado.AuxiliaresExistentes.Count == 1 && acumulado.LineasConAuxiliar == acumulado.IdDetalles.Count,
                        RequiereAuxiliar = cuentaRequiereAuxiliar,
                        CentroCosto = centroCosto,
                        CentroGuardado = acumulado.CentrosExistentes.Count == 1,
                        Observacion = observacion
                    });
                }

                // The list is sorted by company name and then folio, ignoring case under the
                // current culture.
                return resultado
                    .OrderBy(d => d.RazonSocial, StringComparer.CurrentCultureIgnoreCase)
                    .ThenBy(d => d.Folio, StringComparer.CurrentCultureIgnoreCase)
                    .ToList();
            }
        }

        /// <summary>
        /// Fee-receipt suppliers, grouped by RUT, with the 'retencion' default account.
        /// </summary>
        public List<ProveedorCompraItem> ListarProveedoresHonorarios(int empresa, int idImportador)
        {
            return ListarBeneficiariosConCuentaDefecto(empresa, idImportador, "retencion");
        }

        /// <summary>
        /// Purchase suppliers, grouped by RUT, with the 'compra' default account and the auxiliary
        /// check.
        /// </summary>
        public List<ProveedorCompraItem> ListarProveedoresCompras(int empresa, int idImportador)
        {
            return ListarBeneficiariosConCuentaDefecto(empresa, idImportador, "compra");
        }

        /// <summary>
        /// Writes the purchase or fee default account into every detail row of the load whose
        /// cuenta is NULL or blank, and returns how many rows were filled. The out parameter
        /// reports the default used, or stays empty when the company has none.
        /// </summary>
        public int CompletarCuentasVaciasConCuentaDefecto(int empresa, int idImportador, bool esHonorarios, out string cuentaDefecto)
        {
            string columna = esHonorarios ? "retencion" : "compra";
            cuentaDefecto = string.Empty;
            using (DB_access db = new DB_access())
            {
                db.Open();
                // The column name is one of two fixed literals chosen from the flag, so bracketing
                // it in the SQL text is enough.
                DataTable cuentas = db.Query("SELECT [" + columna + "] FROM cuentas_defecto WHERE empresa = " + SqlNumero(empresa));
                if (cuentas.Rows.Count == 0) return 0;
                cuentaDefecto = ToText(cuentas.Rows[0][columna]).Trim();
                if (string.IsNullOrWhiteSpace(cuentaDefecto)) return 0;
                // A default missing from the local plan aborts before any write, naming the
                // missing account.
                DataTable planCuentas = db.Query("SELECT centro FROM ctmcentros WHERE empresa = " + SqlNumero(empresa) + " AND centro = " + SqlTexto(cuentaDefecto));
                if (planCuentas.Rows.Count == 0)
                    throw new InvalidOperationException("La cuenta por defecto " + cuentaDefecto + " no existe en el plan de cuentas local.");
                db.BeginTrans();
                try
                {
                    // The count is taken with the same condition the UPDATE uses, so the returned
                    // number matches the rows changed.
                    DataTable resultado = db.Query("SELECT COUNT(*) AS cantidad FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) + " AND (cuenta IS NULL OR Trim(cuenta) = '')");
                    int cantidad = resultado.Rows.Count == 0 ? 0 : ToInt(resultado.Rows[0]["cantidad"]);
                    // IIf turns an uploaded 'S' into 'R' so filled rows are sent again; other
                    // marks stay unchanged.
                    if (cantidad > 0)
                        db.Update("UPDATE importador_excel_detalle SET cuenta = " + SqlTexto(cuentaDefecto) + ", subida = IIf(subida = 'S', 'R', subida) WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) + " AND (cuenta IS NULL OR Trim(cuenta) = '')");
                    // The status is recomputed only when rows actually changed; with zero rows the
                    // transaction commits with no writes.
                    if (cantidad > 0)
                        ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                    return cantidad;
                }
                catch { db.RollBack(); throw; }
            }
        }

        /// <summary>
        /// Groups a load's lines by supplier RUT and suggests one account, auxiliary and cost
        /// centre per supplier, with notes where the lines disagree.
        /// </summary>
        private List<ProveedorCompraItem> ListarBeneficiariosConCuentaDefecto(int empresa, int idImportador, string columnaCuentaDefecto)
        {
            // Only the two literal column names are accepted because the name is concatenated into
            // the SQL.
            if (columnaCuentaDefecto != "compra" && columnaCuentaDefecto != "retencion")
                throw new ArgumentException("Columna de cuenta por defecto no permitida.");
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable cuentasDefecto = db.Query("SELECT [" + columnaCuentaDefecto + "] FROM cuentas_defecto WHERE empresa = " + SqlNumero(empresa));
                string cuentaDefecto = cuentasDefecto.Rows.Count == 0 ? string.Empty : ToText(cuentasDefecto.Rows[0][columnaCuentaDefecto]).Trim();
                Dictionary<string, string> centrosCosto = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                Dictionary<string, bool> requierenAuxiliar = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
                DataTable tablaCentros = db.Query("SELECT centro, n_centro, req_auxiliar FROM ctmcentros WHERE empresa = " + SqlNumero(empresa));
                foreach (DataRow fila in tablaCentros.Rows)
                {
                    string codigo = ToText(fila["centro"]).Trim();
                    if (!string.IsNullOrEmpty(codigo) && !centrosCosto.ContainsKey(codigo))
                    {
                        centrosCosto.Add(codigo, ToText(fila["n_centro"]).Trim());
                        requierenAuxiliar.Add(codigo, RequiereAuxiliar(fila["req_auxiliar"]));
                    }
                }
                DataTable auxiliares = db.Query("SELECT rut, auxiliar, n_auxiliar, numctacon, numcencos FROM ctxaux_cod WHERE empresa = " + SqlNumero(empresa) + " ORDER BY auxiliar");
                Dictionary<string, CuentaAuxiliarItem> auxiliaresPorRut = new Dictionary<string, CuentaAuxiliarItem>(StringComparer.OrdinalIgnoreCase);
                Dictionary<string, string> nombresAuxiliar = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (DataRow fila in auxiliares.Rows)
                {
                    string codigoAuxiliar = ToText(fila["auxiliar"]).Trim();
                    if (!string.IsNullOrEmpty(codigoAuxiliar) && !nombresAuxiliar.ContainsKey(codigoAuxiliar))
                        nombresAuxiliar.Add(codigoAuxiliar, ToText(fila["n_auxiliar"]).Trim());
                    string rut = Normalizar(ToText(fila["rut"]));
                    if (!string.IsNullOrEmpty(rut) && !auxiliaresPorRut.ContainsKey(rut))
                        auxiliaresPorRut.Add(rut, new CuentaAuxiliarItem
                        {
                            CodigoAuxiliar = ToText(fila["auxiliar"]).Trim(),
                            NombreAuxiliar = ToText(fila["n_auxiliar"]).Trim(),
                            Cuenta = ToText(fila["numctacon"]).Trim(),
                            CentroCosto = ToText(fila["numcencos"]).Trim()
                        });
                }
                DataTable detalles = db.Query("SELECT rut, razon_social, total, cuenta, auxiliar, centro_costo, folio FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) + " ORDER BY id_importador_detalle");
                Dictionary<string, ProveedorCompraAcumulado> porProveedor = new Dictionary<string, ProveedorCompraAcumulado>(StringComparer.OrdinalIgnoreCase);
                foreach (DataRow fila in detalles.Rows)
                {
                    string rut = ToText(fila["rut"]).Trim();
                    string clave = Normalizar(rut);
                    // Lines without a RUT get a 'SIN_RUT_n' key, where n is the number of groups
                    // at that moment, so each such line forms its own group.
                    if (string.IsNullOrEmpty(clave)) clave = "SIN_RUT_" + porProveedor.Count.ToString(CultureInfo.InvariantCulture);
                    ProveedorCompraAcumulado proveedor;
                    if (!porProveedor.TryGetValue(clave, out proveedor))
                    {
                        proveedor = new ProveedorCompraAcumulado { Rut = rut, RazonSocial = ToText(fila["razon_social"]).Trim() };
                        porProveedor.Add(clave, proveedor);
                    }
                    // If the first line of a supplier had a blank company name, a later line's
                    // name fills it.
                    if (string.IsNullOrWhiteSpace(proveedor.RazonSocial))
                        proveedor.RazonSocial = ToText(fila["razon_social"]).Trim();
                    proveedor.Documentos++;
                    proveedor.MontoTotal += ParseImporte(ToText(fila["total"]));
                    string cuenta = ToText(fila["cuenta"]).Trim();
                    if (!string.IsNullOrEmpty(cuenta))
                    {
                        proveedor.CuentasExistentes.Add(cuenta);
                        proveedor.LineasConCuenta++;
                    }
                    string centro = ToText(fila["centro_costo"]).Trim();
                    if (!string.IsNullOrEmpty(centro))
                        proveedor.CentrosExistentes.Add(centro);
                    string auxiliar = ToText(fila["auxiliar"]).Trim();
                    if (!string.IsNullOrEmpty(auxiliar))
                    {
                        proveedor.AuxiliaresExistentes.Add(auxiliar);
                        proveedor.LineasConAuxiliar++;
                    }
                    string folio = ToText(fila["folio"]).Trim();
                    // Distinct folios are kept so the grid can search a supplier by any of its
                    // document numbers.
                    if (!string.IsNullOrEmpty(folio)) proveedor.Folios.Add(folio);
                }
                List<ProveedorCompraItem> resultado = new List<ProveedorCompraItem>();
                foreach (KeyValuePair<string, ProveedorCompraAcumulado> par in porProveedor)
                {
                    ProveedorCompraAcumulado proveedor = par.Value;
                    CuentaAuxiliarItem auxiliarPlan;
                    auxiliaresPorRut.TryGetValue(par.Key, out auxiliarPlan);
                    // Each value is chosen by ObtenerValorConfigurado: one value stored on the
                    // lines, else the auxiliary plan value, else the given default.
                    string cuenta = ObtenerValorConfigurado(proveedor.CuentasExistentes, auxiliarPlan == null ? string.Empty : auxiliarPlan.Cuenta, cuentaDefecto);
                    string centroCosto = ObtenerValorConfigurado(proveedor.CentrosExistentes, auxiliarPlan == null ? string.Empty : auxiliarPlan.CentroCosto, string.Empty);
                    string auxiliar = ObtenerValorConfigurado(proveedor.AuxiliaresExistentes, auxiliarPlan == null ? string.Empty : auxiliarPlan.CodigoAuxiliar, string.Empty);
                    string observacion = string.Empty;
                    // Conflicting accounts blank the suggestion and add a note; conflicting cost
                    // centres append to it. A missing RUT replaces the note entirely, which makes
                    // the save methods skip the supplier.
                    if (proveedor.CuentasExistentes.Count > 1) { observacion = "Las facturas de este proveedor tienen cuentas distintas."; cuenta = string.Empty; }
                    if (proveedor.CentrosExistentes.Count > 1) { observacion = string.IsNullOrEmpty(observacion) ? "Las facturas de este proveedor tienen centros de costo distintos." : observacion + " Hay centros de costo distintos."; centroCosto = string.Empty; }
                    if (proveedor.Rut.Length == 0) observacion = "No se puede asignar por proveedor porque falta el RUT.";
                    string nombreCuenta;
                    centrosCosto.TryGetValue(cuenta, out nombreCuenta);
                    bool cuentaRequiereAuxiliar = false;
                    // Only purchases check whether the account needs an auxiliary; fee receipts
                    // always report false.
                    if (columnaCuentaDefecto == "compra")
                        requierenAuxiliar.TryGetValue(cuenta, out cuentaRequiereAuxiliar);
                    string nombreAuxiliarDetalle;
                    nombresAuxiliar.TryGetValue(auxiliar, out nombreAuxiliarDetalle);
                    resultado.Add(new ProveedorCompraItem
                    {
                        Rut = proveedor.Rut,
                        RazonSocial = proveedor.RazonSocial,
                        Documentos = proveedor.Documentos,
                        MontoTotal = proveedor.MontoTotal,
                        Cuenta = cuenta,
                        NombreCuenta = nombreCuenta ?? string.Empty,
                        CuentaGuardada = proveedor.CuentasExistentes.Count == 1 &&
                                         proveedor.LineasConCuenta == proveedor.Documentos &&
                                         (!cuentaRequiereAuxiliar || (proveedor.AuxiliaresExistentes.Count == 1 && proveedor.LineasConAuxiliar == proveedor.Documentos)),
                        Auxiliar = auxiliar,
                        NombreAuxiliar = nombreAuxiliarDetalle,
                        AuxiliarGuardado = proveedor.AuxiliaresExistentes.Count == 1 && proveedor.LineasConAuxiliar == proveedor.Documentos,
                        RequiereAuxiliar = cuentaRequiereAuxiliar,
                        FoliosBusqueda = string.Join(", ", proveedor.Folios.OrderBy(folio => folio, StringComparer.CurrentCultureIgnoreCase).ToArray()),
                        CentroCosto = centroCosto,
                        CentroGuardado = proveedor.CentrosExistentes.Count == 1,
                        Observacion = observacion
                    });
                }
                // Suppliers are returned in company-name order, ignoring case.
                return resultado.OrderBy(p => p.RazonSocial, StringComparer.CurrentCultureIgnoreCase).ToList();
            }
        }

        /// <summary>
        /// Lists active cost centres from ctmcentroc, the table synchronized as cost centres; the
        /// account plan is ctmcentros.
        /// </summary>
        public List<CuentaPlanItem> ListarCentrosCosto(int empresa)
        {
            string sql = "SELECT centro, n_centro FROM ctmcentroc WHERE empresa = " + SqlNumero(empresa) + " AND activo = '1' ORDER BY centro";
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable tabla = db.Query(sql);
                List<CuentaPlanItem> resultado = new List<CuentaPlanItem>();
                foreach (DataRow fila in tabla.Rows)
                {
                    resultado.Add(new CuentaPlanItem { Codigo = ToText(fila["centro"]), Nombre = ToText(fila["n_centro"]) });
                }
                return resultado;
            }
        }

        /// <summary>
        /// Groups a sales load into documents by RUT, type and folio and suggests the taxed and
        /// exempt accounts. Stored values are preferred, then the company's sales defaults.
        /// </summary>
        public List<DocumentoVentaItem> ListarDocumentosVenta(int empresa, int idImportador)
        {
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable cuentasDefecto = db.Query("SELECT venta_afecta, venta_exenta FROM cuentas_defecto WHERE empresa = " + SqlNumero(empresa));
                string ventaAfectaDefecto = cuentasDefecto.Rows.Count == 0 ? string.Empty : ToText(cuentasDefecto.Rows[0]["venta_afecta"]).Trim();
                string ventaExentaDefecto = cuentasDefecto.Rows.Count == 0 ? string.Empty : ToText(cuentasDefecto.Rows[0]["venta_exenta"]).Trim();
                Dictionary<string, string> centros = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                DataTable tablaCentros = db.Query("SELECT centro, n_centro FROM ctmcentros WHERE empresa = " + SqlNumero(empresa));
                foreach (DataRow fila in tablaCentros.Rows)
                {
                    string codigo = ToText(fila["centro"]).Trim();
                    if (!string.IsNullOrEmpty(codigo) && !centros.ContainsKey(codigo))
                        centros.Add(codigo, ToText(fila["n_centro"]).Trim());
                }
                string sql = "SELECT id_importador_detalle, rut, razon_social, fecha_doc, folio, total, " +
                             "tipo_documento_sii, cuenta, cuenta2, centro_costo, linea, linea2, linea3, linea4, linea5 " +
                             "FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) +
                             " AND id_importador = " + SqlNumero(idImportador) + " ORDER BY id_importador_detalle";
                DataTable detalles = db.Query(sql);
                Dictionary<string, DocumentoVentaAcumulado> acumulados = new Dictionary<string, DocumentoVentaAcumulado>(StringComparer.OrdinalIgnoreCase);
                foreach (DataRow fila in detalles.Rows)
                {
                    int idDetalle = ToInt(fila["id_importador_detalle"]);
                    string rut = ToText(fila["rut"]).Trim();
                    string folio = ToText(fila["folio"]).Trim();
                    string lineaCompleta = ToText(fila["linea"]) + ToText(fila["linea2"]) + ToText(fila["linea3"]) + ToText(fila["linea4"]) + ToText(fila["linea5"]);
                    string tipoDocumento = ToText(fila["tipo_documento_sii"]).Trim();
                    if (string.IsNullOrWhiteSpace(tipoDocumento)) tipoDocumento = ObtenerTipoDocumentoSii(lineaCompleta);
                    string clave = CrearClaveDocumentoVenta(rut, tipoDocumento, folio, idDetalle);
                    DocumentoVentaAcumulado acumulado;
                    if (!acumulados.TryGetValue(clave, out acumulado))
                    {
                        acumulado = new DocumentoVentaAcumulado { Rut = rut, TipoDocumento = tipoDocumento, RazonSocial = ToText(fila["razon_social"]).Trim(), Folio = folio, Fecha = ToText(fila["fecha_doc"]).Trim() };
                        acumulados.Add(clave, acumulado);
                    }
                    acumulado.IdDetalles.Add(idDetalle);
                    acumulado.MontoTotal += ParseImporte(ToText(fila["total"]));
                    string cuentaAfecta = ToText(fila["cuenta"]).Trim();
                    if (!string.IsNullOrEmpty(cuentaAfecta)) acumulado.CuentasAfectasExistentes.Add(cuentaAfecta);
                    string cuentaExenta = ToText(fila["cuenta2"]).Trim();
                    if (!string.IsNullOrEmpty(cuentaExenta)) acumulado.CuentasExentasExistentes.Add(cuentaExenta);
                    string centro = ToText(fila["centro_costo"]).Trim();
                    if (!string.IsNullOrEmpty(centro)) acumulado.CentrosExistentes.Add(centro);
                }
                List<DocumentoVentaItem> resultado = new List<DocumentoVentaItem>();
                foreach (DocumentoVentaAcumulado acumulado in acumulados.Values)
                {
                    // One stored taxed account is kept; none or several fall back to the default,
                    // and several are blanked again below with a note.
                    string cuentaAfecta = acumulado.CuentasAfectasExistentes.Count == 1 ? acumulado.CuentasAfectasExistentes.First() : ventaAfectaDefecto;
                    string cuentaExenta = acumulado.CuentasExentasExistentes.Count == 1 ? acumulado.CuentasExentasExistentes.First() : ventaExentaDefecto;
                    // No default cost centre exists for sales, so only a single stored centre is
                    // suggested.
                    string centroCosto = acumulado.CentrosExistentes.Count == 1 ? acumulado.CentrosExistentes.First() : string.Empty;
                    string nombreAfecta; centros.TryGetValue(cuentaAfecta, out nombreAfecta);
                    string nombreExenta; centros.TryGetValue(cuentaExenta, out nombreExenta);
                    string observacion = string.Empty;
                    if (acumulado.CuentasAfectasExistentes.Count > 1) { observacion = "Las líneas de esta factura tienen cuentas afectas distintas."; cuentaAfecta = string.Empty; }
                    if (acumulado.CuentasExentasExistentes.Count > 1) { observacion = string.IsNullOrEmpty(observacion) ? "Las líneas de esta factura tienen cuentas exentas distintas." : observacion + " También hay cuentas exentas distintas."; cuentaExenta = string.Empty; }
                    if (acumulado.CentrosExistentes.Count > 1) { observacion = string.IsNullOrEmpty(observacion) ? "Las líneas de esta factura tienen centros de costo distintos." : observacion + " Hay centros de costo distintos."; centroCosto = string.Empty; }
                    // A missing RUT, type or folio replaces any earlier note, which makes
                    // GuardarCuentasSugeridasVentas skip the document.
                    if (string.IsNullOrWhiteSpace(acumulado.Rut) || string.IsNullOrWhiteSpace(acumulado.TipoDocumento) || string.IsNullOrWhiteSpace(acumulado.Folio)) observacion = "Falta RUT, tipo SII o folio; revisa la línea original.";
                    resultado.Add(new DocumentoVentaItem
                    {
                        Rut = acumulado.Rut,
                        TipoDocumento = acumulado.TipoDocumento,
                        RazonSocial = acumulado.RazonSocial,
                        Folio = acumulado.Folio,
                        Fecha = acumulado.Fecha,
                        MontoTotal = acumulado.MontoTotal,
                        IdDetalles = acumulado.IdDetalles,
                        CuentaAfecta = cuentaAfecta,
                        NombreCuentaAfecta = nombreAfecta ?? string.Empty,
                        CuentaExenta = cuentaExenta,
                        NombreCuentaExenta = nombreExenta ?? string.Empty,
                        CuentaGuardada = acumulado.CuentasAfectasExistentes.Count == 1 && acumulado.CuentasExentasExistentes.Count == 1,
                        CentroCosto = centroCosto,
                        CentroGuardado = acumulado.CentrosExistentes.Count == 1,
                        Observacion = observacion
                    });
                }
                // Sales documents are ordered by the date text and then folio, ignoring case.
                return resultado.OrderBy(d => d.Fecha, StringComparer.CurrentCultureIgnoreCase).ThenBy(d => d.Folio, StringComparer.CurrentCultureIgnoreCase).ToList();
            }
        }

        /// <summary>
        /// Writes the taxed and exempt accounts, and optionally a cost centre, into the given lines
        /// of one sales document. It then recounts the load status, all in one transaction.
        /// </summary>
        public void GuardarDocumentoVenta(int empresa, int idImportador, IEnumerable<int> idsDetalles, string cuentaAfecta, string cuentaExenta, string centroCosto)
        {
            // Each value is limited to 20 characters after trimming.
            if (cuentaAfecta.Trim().Length > 20 || cuentaExenta.Trim().Length > 20 || (centroCosto ?? string.Empty).Trim().Length > 20)
                throw new ArgumentException("La cuenta y el centro admiten hasta 20 caracteres.");
            // Ids are de-duplicated. An empty list or any id at or below zero raises
            // ArgumentException before the database is opened.
            List<int> ids = idsDetalles == null ? new List<int>() : idsDetalles.Distinct().ToList();
            if (ids.Count == 0 || ids.Any(id => id <= 0)) throw new ArgumentException("No se recibieron líneas válidas de la factura.", "idsDetalles");
            string filtro = string.Join(",", ids.Select(SqlNumero));
            string afecta = cuentaAfecta.Trim();
            string exenta = cuentaExenta.Trim();
            string centro = (centroCosto ?? string.Empty).Trim();
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable lineas = db.Query("SELECT id_importador_detalle, cuenta, cuenta2, centro_costo, subida FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) + " AND id_importador_detalle IN (" + filtro + ")");
                // Only the given ids that belong to this company and load are read; ids not found
                // are skipped, and the call fails only when none is found.
                if (lineas.Rows.Count == 0) throw new InvalidOperationException("No se encontraron las líneas de la factura en la carga seleccionada.");
                db.BeginTrans();
                try
                {
                    foreach (DataRow fila in lineas.Rows)
                    {
                        string cuentaActual = ToText(fila["cuenta"]).Trim();
                        string cuenta2Actual = ToText(fila["cuenta2"]).Trim();
                        string centroActual = ToText(fila["centro_costo"]).Trim();
                        // Rows already holding both accounts, compared without regard to case, are
                        // not rewritten, so their upload mark is not reset.
                        bool sinCambiosCuentas = string.Equals(cuentaActual, afecta, StringComparison.OrdinalIgnoreCase) && string.Equals(cuenta2Actual, exenta, StringComparison.OrdinalIgnoreCase);
                        // A blank cost centre leaves centro_costo untouched instead of clearing
                        // it.
                        bool manejaCentro = !string.IsNullOrEmpty(centro);
                        bool cambiaCentro = manejaCentro && !string.Equals(centroActual, centro, StringComparison.OrdinalIgnoreCase);
                        if (!sinCambiosCuentas || cambiaCentro)
                        {
                            string actualizacion = "UPDATE importador_excel_detalle SET cuenta = " + SqlTexto(afecta) + ", cuenta2 = " + SqlTexto(exenta);
                            if (manejaCentro) actualizacion += ", centro_costo = " + SqlTexto(centro);
                            // An uploaded row becomes 'R' so the new accounts are sent again.
                            if (ToText(fila["subida"]).Trim().Equals("S", StringComparison.OrdinalIgnoreCase))
                                actualizacion += ", subida = 'R'";
                            actualizacion += " WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) + " AND id_importador_detalle = " + SqlNumero(ToInt(fila["id_importador_detalle"]));
                            db.Update(actualizacion);
                        }
                    }
                    ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                }
                catch { db.RollBack(); throw; }
            }
        }

        /// <summary>
        /// Saves the suggested accounts of many sales documents at once and returns how many
        /// documents were accepted. Documents with no lines, no RUT, a blank account or any note
        /// are skipped.
        /// </summary>
        public int GuardarCuentasSugeridasVentas(int empresa, int idImportador, IEnumerable<DocumentoVentaItem> asignaciones)
        {
            List<DocumentoVentaItem> filas = (asignaciones ?? Enumerable.Empty<DocumentoVentaItem>()).Where(d => d != null && d.IdDetalles != null && d.IdDetalles.Count > 0 && !string.IsNullOrWhiteSpace(d.Rut) && !string.IsNullOrWhiteSpace(d.CuentaAfecta) && !string.IsNullOrWhiteSpace(d.CuentaExenta) && string.IsNullOrWhiteSpace(d.Observacion)).ToList();
            if (filas.Count == 0) return 0;
            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable cuentas = db.Query("SELECT centro FROM ctmcentros WHERE empresa = " + SqlNumero(empresa));
                // The account plan is read once into a case-insensitive set for the checks below.
                HashSet<string> planCuentas = new HashSet<string>(cuentas.Rows.Cast<DataRow>().Select(r => ToText(r["centro"]).Trim()), StringComparer.OrdinalIgnoreCase);
                // Every document is validated before the transaction opens, so one bad account
                // aborts the batch before anything is written.
                foreach (DocumentoVentaItem documento in filas)
                {
                    string afecta = documento.CuentaAfecta.Trim();
                    string exenta = documento.CuentaExenta.Trim();
                    string centro = (documento.CentroCosto ?? string.Empty).Trim();
                    if (afecta.Length > 20 || exenta.Length > 20 || centro.Length > 20)
                        throw new ArgumentException("Las cuentas y el centro admiten hasta 20 caracteres.");
                    if (!planCuentas.Contains(afecta)) throw new InvalidOperationException("La cuenta afecta " + afecta + " no existe en el plan de cuentas local.");
                    if (!planCuentas.Contains(exenta)) throw new InvalidOperationException("La cuenta exenta " + exenta + " no existe en el plan de cuentas local.");
                }
                DataTable lineasCarga = db.Query("SELECT id_importador_detalle, cuenta, cuenta2, centro_costo, subida FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador));
                // Lines of the whole load are indexed by detail id, so each document's ids can be
                // checked for membership in this load.
                Dictionary<int, DataRow> detallesVigentes = lineasCarga.Rows.Cast<DataRow>().ToDictionary(r => ToInt(r["id_importador_detalle"]));
                db.BeginTrans();
                try
                {
                    foreach (DocumentoVentaItem documento in filas)
                    {
                        string afecta = documento.CuentaAfecta.Trim();
                        string exenta = documento.CuentaExenta.Trim();
                        string centro = (documento.CentroCosto ?? string.Empty).Trim();
                        foreach (int idDetalle in documento.IdDetalles.Distinct())
                        {
                            DataRow fila;
                            // An id outside the load throws inside the transaction, and the catch
                            // rolls back the documents already written.
                            if (!detallesVigentes.TryGetValue(idDetalle, out fila))
                                throw new InvalidOperationException("No se encontró la línea " + idDetalle + " en la carga de ventas seleccionada.");

                            string cuentaActual = ToText(fila["cuenta"]).Trim();
                            string cuenta2Actual = ToText(fila["cuenta2"]).Trim();
                            string centroActual = ToText(fila["centro_costo"]).Trim();
                            bool manejaCentro = !string.IsNullOrEmpty(centro);
                            bool cambiaCuentaAfecta = !string.Equals(cuentaActual, afecta, StringComparison.OrdinalIgnoreCase);
                            bool cambiaCuentaExenta = !string.Equals(cuenta2Actual, exenta, StringComparison.OrdinalIgnoreCase);
                            bool cambiaCentro = manejaCentro && !string.Equals(centroActual, centro, StringComparison.OrdinalIgnoreCase);
                            // A line already holding the same accounts, and the same centre when
                            // one is given, is left untouched and keeps its upload mark.
                            if (!cambiaCuentaAfecta && !cambiaCuentaExenta && !cambiaCentro) continue;

                            string actualizacion = "UPDATE importador_excel_detalle SET cuenta = " + SqlTexto(afecta) + ", cuenta2 = " + SqlTexto(exenta);
                            if (manejaCentro)
                                actualizacion += ", centro_costo = " + SqlTexto(centro);
                            if (ToText(fila["subida"]).Trim().Equals("S", StringComparison.OrdinalIgnoreCase))
                                actualizacion += ", subida = 'R'";
                            actualizacion += " WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) + " AND id_importador_detalle = " + SqlNumero(idDetalle);
                            db.Update(actualizacion);
                        }
                    }
                    ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                    // The count returned is of documents, not of lines updated.
                    return filas.Count;
                }
                catch { db.RollBack(); throw; }
            }
        }

        /// <summary>
        /// Writes account, auxiliary and cost centre into every line of one purchase or fee
        /// document, then recounts the load status. With manejarAuxiliar false the auxiliary column
        /// is not touched at all.
        /// </summary>
        public void GuardarDocumentoCompra(int empresa, int idImportador, IEnumerable<int> idsDetalles, string cuenta, string auxiliar, string centroCosto, bool manejarAuxiliar = true)
        {
            List<int> ids = idsDetalles == null ? new List<int>() : idsDetalles.Distinct().ToList();
            if (ids.Count == 0 || ids.Any(id => id <= 0))
                throw new ArgumentException("No se recibieron líneas válidas de la factura.", "idsDetalles");

            string cuentaLimpia = (cuenta ?? string.Empty).Trim();
            string auxiliarLimpio = (auxiliar ?? string.Empty).Trim();
            string centroLimpio = (centroCosto ?? string.Empty).Trim();
            // Length limits apply to the trimmed values; a blank account is allowed and clears the
            // lines' account.
            ValidarLongitudCuentaCentro(cuentaLimpia, centroLimpio);
            if (auxiliarLimpio.Length > 20)
                throw new ArgumentException("El auxiliar admite hasta 20 caracteres.");

            using (DB_access db = new DB_access())
            {
                db.Open();
                // A given account must exist in the local plan.
                ValidarCuentaCompraSiInformada(db, empresa, cuentaLimpia);
                // When manejarAuxiliar is true and the account does not require an auxiliary, the
                // auxiliary is blanked and that blank is then written, clearing any stored code.
                bool cuentaExigeAuxiliar = manejarAuxiliar && ValidarAuxiliarDeCuenta(db, empresa, cuentaLimpia, auxiliarLimpio);
                if (!cuentaExigeAuxiliar)
                    auxiliarLimpio = string.Empty;

                string sql = "SELECT id_importador_detalle, cuenta, auxiliar, centro_costo, subida FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) +
                             " AND id_importador = " + SqlNumero(idImportador) +
                             " AND id_importador_detalle IN (" + string.Join(",", ids.Select(SqlNumero).ToArray()) + ")";
                DataTable detalles = db.Query(sql);
                // Every requested id must belong to this company and load; a mismatch throws
                // before the transaction starts.
                if (detalles.Rows.Count != ids.Count)
                    throw new InvalidOperationException("No se encontraron todas las líneas de la factura en la carga seleccionada.");

                db.BeginTrans();
                try
                {
                    foreach (DataRow fila in detalles.Rows)
                    {
                        ActualizarCuentaCentroDocumentoCompra(db, empresa, idImportador, fila, cuentaLimpia, auxiliarLimpio, centroLimpio, manejarAuxiliar);
                    }
                    ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                }
                catch
                {
                    db.RollBack();
                    throw;
                }
            }
        }

        /// <summary>
        /// Saves suggested purchase accounts for many documents and returns how many documents were
        /// accepted. Items without lines, without account or with a note are skipped.
        /// </summary>
        public int GuardarCuentasSugeridasCompras(int empresa, int idImportador, IEnumerable<DocumentoCompraItem> asignaciones, bool manejarAuxiliar = true)
        {
            List<DocumentoCompraItem> items = (asignaciones ?? Enumerable.Empty<DocumentoCompraItem>())
                .Where(d => d != null && d.IdDetalles != null && d.IdDetalles.Count > 0 && !string.IsNullOrWhiteSpace(d.Cuenta) && string.IsNullOrWhiteSpace(d.Observacion))
                .ToList();
            if (items.Count == 0) return 0;

            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable cuentas = db.Query("SELECT centro FROM ctmcentros WHERE empresa = " + SqlNumero(empresa));
                HashSet<string> planCuentas = new HashSet<string>(cuentas.Rows.Cast<DataRow>().Select(r => ToText(r["centro"]).Trim()), StringComparer.OrdinalIgnoreCase);
                // All line ids of all documents are fetched in one query; if any is missing from
                // the load the batch stops before writing.
                List<int> idsBuscados = items.SelectMany(d => d.IdDetalles).Distinct().ToList();
                string filtroIds = string.Join(",", idsBuscados.Select(SqlNumero).ToArray());
                DataTable lineasCarga = db.Query("SELECT id_importador_detalle, cuenta, auxiliar, centro_costo, subida FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) + " AND id_importador_detalle IN (" + filtroIds + ")");
                if (lineasCarga.Rows.Count != idsBuscados.Count)
                    throw new InvalidOperationException("No se encontraron todas las líneas de las facturas seleccionadas.");
                Dictionary<int, DataRow> detallesPorId = lineasCarga.Rows.Cast<DataRow>().ToDictionary(r => ToInt(r["id_importador_detalle"]));

                // Validation runs for every document before the transaction. Auxiliary checks can
                // throw when a required auxiliary is missing or unknown.
                foreach (DocumentoCompraItem documento in items)
                {
                    string cuenta = documento.Cuenta.Trim();
                    string centro = (documento.CentroCosto ?? string.Empty).Trim();
                    string auxiliar = (documento.Auxiliar ?? string.Empty).Trim();
                    ValidarLongitudCuentaCentro(cuenta, centro);
                    if (auxiliar.Length > 20)
                        throw new ArgumentException("El auxiliar admite hasta 20 caracteres.");
                    if (!planCuentas.Contains(cuenta))
                        throw new InvalidOperationException("La cuenta " + cuenta + " no existe en el plan local.");
                    if (manejarAuxiliar)
                    {
                        bool cuentaExigeAuxiliar = ValidarAuxiliarDeCuenta(db, empresa, cuenta, auxiliar);
                        if (!cuentaExigeAuxiliar)
                            documento.Auxiliar = string.Empty;
                    }
                }

                db.BeginTrans();
                try
                {
                    foreach (DocumentoCompraItem documento in items)
                    {
                        // Ids repeated inside one document are written once.
                        foreach (int idDetalle in documento.IdDetalles.Distinct())
                        {
                            DataRow fila;
                            if (!detallesPorId.TryGetValue(idDetalle, out fila))
                                throw new InvalidOperationException("La línea " + idDetalle + " no pertenece a las facturas seleccionadas.");
                            ActualizarCuentaCentroDocumentoCompra(db, empresa, idImportador, fila, documento.Cuenta.Trim(), (documento.Auxiliar ?? string.Empty).Trim(), (documento.CentroCosto ?? string.Empty).Trim(), manejarAuxiliar);
                        }
                    }
                    ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                    return items.Count;
                }
                catch
                {
                    db.RollBack();
                    throw;
                }
            }
        }

        /// <summary>
        /// Updates one purchase detail row only when the account differs, or the auxiliary differs
        /// while managed, or a non-blank centre differs. The account is always part of the UPDATE;
        /// the auxiliary and centre are added only when managed.
        /// </summary>
        private static void ActualizarCuentaCentroDocumentoCompra(DB_access db, int empresa, int idImportador, DataRow detalle, string cuentaNueva, string auxiliarNuevo, string centroNuevo, bool manejarAuxiliar)
        {
            string cuentaActual = ToText(detalle["cuenta"]).Trim();
            string auxiliarActual = ToText(detalle["auxiliar"]).Trim();
            string centroActual = ToText(detalle["centro_costo"]).Trim();
            bool centroNuevoManejado = !string.IsNullOrEmpty(centroNuevo);
            bool cambia = !string.Equals(cuentaActual, cuentaNueva, StringComparison.OrdinalIgnoreCase) ||
                          (manejarAuxiliar && !string.Equals(auxiliarActual, auxiliarNuevo, StringComparison.OrdinalIgnoreCase)) ||
                          (centroNuevoManejado && !string.Equals(centroActual, centroNuevo, StringComparison.OrdinalIgnoreCase));
            if (!cambia) return;

            string actualizacion = "UPDATE importador_excel_detalle SET cuenta = " + SqlTexto(cuentaNueva);
            if (manejarAuxiliar) actualizacion += ", auxiliar = " + SqlTexto(auxiliarNuevo);
            if (centroNuevoManejado) actualizacion += ", centro_costo = " + SqlTexto(centroNuevo);
            // An uploaded row is marked 'R' so the change is uploaded again.
            if (ToText(detalle["subida"]).Trim().Equals("S", StringComparison.OrdinalIgnoreCase)) actualizacion += ", subida = 'R'";
            actualizacion += " WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) +
                             " AND id_importador_detalle = " + SqlNumero(ToInt(detalle["id_importador_detalle"]));
            db.Update(actualizacion);
        }

        /// <summary>
        /// A blank account passes; any other must exist in the company's plan.
        /// </summary>
        private static void ValidarCuentaCompraSiInformada(DB_access db, int empresa, string cuenta)
        {
            if (string.IsNullOrWhiteSpace(cuenta)) return;
            DataTable planCuentas = db.Query("SELECT centro FROM ctmcentros WHERE empresa = " + SqlNumero(empresa) + " AND centro = " + SqlTexto(cuenta));
            if (planCuentas.Rows.Count == 0)
                throw new InvalidOperationException("La cuenta " + cuenta + " no existe en el plan local.");
        }

        /// <summary>
        /// Returns true only when the account requires an auxiliary and the given code exists in
        /// the plan. Returns false for a blank account or one without the requirement. Throws for
        /// an account not in the plan, a blank auxiliary where one is required, or an unknown
        /// auxiliary.
        /// </summary>
        private static bool ValidarAuxiliarDeCuenta(DB_access db, int empresa, string cuenta, string auxiliar)
        {
            if (string.IsNullOrWhiteSpace(cuenta)) return false;
            DataTable cuentaPlan = db.Query("SELECT req_auxiliar FROM ctmcentros WHERE empresa = " + SqlNumero(empresa) + " AND centro = " + SqlTexto(cuenta));
            if (cuentaPlan.Rows.Count == 0)
                throw new InvalidOperationException("La cuenta " + cuenta + " no existe en el plan local.");
            if (!RequiereAuxiliar(cuentaPlan.Rows[0]["req_auxiliar"])) return false;
            if (string.IsNullOrWhiteSpace(auxiliar))
                throw new InvalidOperationException("La cuenta " + cuenta + " requiere un auxiliar. Selecciona uno antes de guardar.");
            DataTable auxiliarPlan = db.Query("SELECT auxiliar FROM ctxaux_cod WHERE empresa = " + SqlNumero(empresa) + " AND auxiliar = " + SqlTexto(auxiliar.Trim()));
            if (auxiliarPlan.Rows.Count == 0)
                throw new InvalidOperationException("El auxiliar " + auxiliar + " no existe en el plan local.");
            return true;
        }

        /// <summary>
        /// Expects non-null, already trimmed values and allows up to 20 characters each.
        /// </summary>
        private static void ValidarLongitudCuentaCentro(string cuenta, string centroCosto)
        {
            if (cuenta.Length > 20 || centroCosto.Length > 20)
                throw new ArgumentException("La cuenta y el centro admiten hasta 20 caracteres.");
        }

        /// <summary>
        /// Applies one account, auxiliary and cost centre to every line of the load whose trimmed
        /// RUT equals the given one, then recounts the status. The match is on exact text, so the
        /// same RUT written with different punctuation does not match.
        /// </summary>
        public void GuardarCuentaProveedor(int empresa, int idImportador, string rut, string cuenta, string auxiliar, string centroCosto, bool manejarAuxiliar = true)
        {
            if (string.IsNullOrWhiteSpace(rut)) throw new ArgumentException("El proveedor no tiene RUT.", "rut");
            string cuentaLimpia = (cuenta ?? string.Empty).Trim();
            string auxiliarLimpio = (auxiliar ?? string.Empty).Trim();
            string centroLimpio = (centroCosto ?? string.Empty).Trim();
            if (cuentaLimpia.Length > 20 || auxiliarLimpio.Length > 20 || centroLimpio.Length > 20)
                throw new ArgumentException("La cuenta, el auxiliar y el centro admiten hasta 20 caracteres.");
            using (DB_access db = new DB_access())
            {
                db.Open();
                ValidarCuentaCompraSiInformada(db, empresa, cuentaLimpia);
                bool cuentaExigeAuxiliar = manejarAuxiliar && ValidarAuxiliarDeCuenta(db, empresa, cuentaLimpia, auxiliarLimpio);
                if (!cuentaExigeAuxiliar)
                    auxiliarLimpio = string.Empty;
                DataTable detalles = db.Query("SELECT id_importador_detalle, cuenta, auxiliar, centro_costo, subida FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) + " AND Trim(rut) = " + SqlTexto(rut.Trim()));
                // A RUT with no lines in the load throws before the transaction opens.
                if (detalles.Rows.Count == 0) throw new InvalidOperationException("No se encontraron facturas de ese proveedor en la carga seleccionada.");
                db.BeginTrans();
                try
                {
                    bool centroNuevoManejado = !string.IsNullOrEmpty(centroLimpio);
                    foreach (DataRow fila in detalles.Rows)
                    {
                        string cuentaActual = ToText(fila["cuenta"]).Trim();
                        string auxiliarActual = ToText(fila["auxiliar"]).Trim();
                        string centroActual = ToText(fila["centro_costo"]).Trim();
                        // A line is rewritten only if its account, its managed auxiliary or a
                        // given centre differs; untouched lines keep their upload mark.
                        bool cambia = !string.Equals(cuentaActual, cuentaLimpia, StringComparison.OrdinalIgnoreCase) || (manejarAuxiliar && !string.Equals(auxiliarActual, auxiliarLimpio, StringComparison.OrdinalIgnoreCase)) || (centroNuevoManejado && !string.Equals(centroActual, centroLimpio, StringComparison.OrdinalIgnoreCase));
                        if (!cambia) continue;
                        string centroSql = centroNuevoManejado ? ", centro_costo = " + SqlTexto(centroLimpio) : string.Empty;
                        string auxiliarSql = manejarAuxiliar ? ", auxiliar = " + SqlTexto(auxiliarLimpio) : string.Empty;
                        string marcaRevision = ToText(fila["subida"]).Trim().Equals("S", StringComparison.OrdinalIgnoreCase) ? ", subida = 'R'" : string.Empty;
                        string actualizacion = "UPDATE importador_excel_detalle SET cuenta = " + SqlTexto(cuentaLimpia) + auxiliarSql + centroSql + marcaRevision +
                                               " WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) +
                                               " AND id_importador_detalle = " + SqlNumero(ToInt(fila["id_importador_detalle"]));
                        db.Update(actualizacion);
                    }
                    ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                }
                catch { db.RollBack(); throw; }
            }
        }

        /// <summary>
        /// Applies the suggested supplier assignments of a batch and returns how many distinct
        /// suppliers were processed. Items without RUT, without account or with a note are dropped,
        /// and duplicates by normalized RUT keep the first.
        /// </summary>
        public int GuardarCuentasSugeridas(int empresa, int idImportador, IEnumerable<ProveedorCompraItem> asignaciones, bool manejarAuxiliar = true)
        {
            List<ProveedorCompraItem> items = (asignaciones ?? Enumerable.Empty<ProveedorCompraItem>())
                .Where(p => p != null && !string.IsNullOrWhiteSpace(p.Rut) && !string.IsNullOrWhiteSpace(p.Cuenta) && string.IsNullOrWhiteSpace(p.Observacion))
                .GroupBy(p => Normalizar(p.Rut), StringComparer.OrdinalIgnoreCase)
                .Select(g => g.First())
                .ToList();
            if (items.Count == 0) return 0;

            using (DB_access db = new DB_access())
            {
                db.Open();
                // Here validation happens inside the transaction, so a failing supplier rolls back
                // the suppliers already written in this call.
                db.BeginTrans();
                try
                {
                    foreach (ProveedorCompraItem item in items)
                    {
                        string cuenta = item.Cuenta.Trim();
                        string auxiliar = (item.Auxiliar ?? string.Empty).Trim();
                        string centroCosto = (item.CentroCosto ?? string.Empty).Trim();
                        if (cuenta.Length > 20 || auxiliar.Length > 20 || centroCosto.Length > 20)
                            throw new ArgumentException("La cuenta, el auxiliar y el centro admiten hasta 20 caracteres.");
                        ValidarCuentaCompraSiInformada(db, empresa, cuenta);
                        if (manejarAuxiliar && !ValidarAuxiliarDeCuenta(db, empresa, cuenta, auxiliar))
                            auxiliar = string.Empty;

                        // Rows are matched by exact trimmed RUT text, while de-duplication above
                        // used the normalized RUT.
                        string sql = "SELECT id_importador_detalle, cuenta, auxiliar, centro_costo, subida FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) +
                                     " AND id_importador = " + SqlNumero(idImportador) +
                                     " AND Trim(rut) = " + SqlTexto(item.Rut.Trim());
                        DataTable detalles = db.Query(sql);
                        if (detalles.Rows.Count == 0)
                            throw new InvalidOperationException("No se encontraron facturas del RUT " + item.Rut + " en la carga seleccionada.");
                        foreach (DataRow fila in detalles.Rows)
                        {
                            string cuentaActual = ToText(fila["cuenta"]).Trim();
                            string auxiliarActual = ToText(fila["auxiliar"]).Trim();
                            string centroActual = ToText(fila["centro_costo"]).Trim();
                            bool cambiaCuenta = !string.Equals(cuentaActual, cuenta, StringComparison.OrdinalIgnoreCase);
                            // The centre is written only when given and different; a blank centre
                            // never clears a stored one.
                            bool cambiaCentro = !string.IsNullOrEmpty(centroCosto) && !string.Equals(centroActual, centroCosto, StringComparison.OrdinalIgnoreCase);
                            bool cambiaAuxiliar = manejarAuxiliar && !string.Equals(auxiliarActual, auxiliar, StringComparison.OrdinalIgnoreCase);
                            if (!cambiaCuenta && !cambiaCentro && !cambiaAuxiliar) continue;
                            string centroSql = cambiaCentro ? ", centro_costo = " + SqlTexto(centroCosto) : string.Empty;
                            string auxiliarSql = manejarAuxiliar ? ", auxiliar = " + SqlTexto(auxiliar) : string.Empty;
                            string marcaRevision = ToText(fila["subida"]).Trim().Equals("S", StringComparison.OrdinalIgnoreCase) ? ", subida = 'R'" : string.Empty;
                            string actualizacion = "UPDATE importador_excel_detalle SET cuenta = " + SqlTexto(cuenta) + auxiliarSql + centroSql + marcaRevision +
                                                   " WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) +
                                                   " AND id_importador_detalle = " + SqlNumero(ToInt(fila["id_importador_detalle"]));
                            db.Update(actualizacion);
                        }
                    }
                    ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                    return items.Count;
                }
                catch
                {
                    db.RollBack();
                    throw;
                }
            }
        }

        /// <summary>
        /// Saves all four default accounts of a company at once. When the sales defaults change,
        /// every uploaded daily-sales line is sent back for reprocessing in the same transaction.
        /// </summary>
        public void GuardarCuentasDefecto(int empresa, CuentasDefectoItem cuentas)
        {
            if (cuentas == null)
            {
                throw new ArgumentNullException("cuentas");
            }

            string compra = (cuentas.Compra ?? string.Empty).Trim();
            string retencion = (cuentas.Retencion ?? string.Empty).Trim();
            string ventaAfecta = (cuentas.VentaAfecta ?? string.Empty).Trim();
            string ventaExenta = (cuentas.VentaExenta ?? string.Empty).Trim();
            // Each non-blank default must exist in the plan; these lookups open their own
            // connections before the main one is opened.
            ValidarCuentaDefecto(empresa, compra, "compras");
            ValidarCuentaDefecto(empresa, retencion, "honorarios");
            ValidarCuentaDefecto(empresa, ventaAfecta, "ventas afecta");
            ValidarCuentaDefecto(empresa, ventaExenta, "ventas exenta");

            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable existente = db.Query("SELECT compra, retencion, venta_afecta, venta_exenta FROM cuentas_defecto WHERE empresa = " + SqlNumero(empresa));
                // With no existing row, any non-blank sales default counts as a change; otherwise
                // a case-insensitive comparison with the stored values decides.
                bool ventasDiariasCambian = existente.Rows.Count == 0
                    ? !string.IsNullOrEmpty(ventaAfecta) || !string.IsNullOrEmpty(ventaExenta)
                    : !string.Equals(ToText(existente.Rows[0]["venta_afecta"]).Trim(), ventaAfecta, StringComparison.OrdinalIgnoreCase) ||
                      !string.Equals(ToText(existente.Rows[0]["venta_exenta"]).Trim(), ventaExenta, StringComparison.OrdinalIgnoreCase);
                db.BeginTrans();
                try
                {
                    if (existente.Rows.Count == 0)
                        db.Update("INSERT INTO cuentas_defecto (empresa, compra, retencion, venta_afecta, venta_exenta) VALUES (" +
                            SqlNumero(empresa) + "," + SqlTexto(compra) + "," + SqlTexto(retencion) + "," + SqlTexto(ventaAfecta) + "," + SqlTexto(ventaExenta) + ")");
                    else
                        db.Update("UPDATE cuentas_defecto SET compra=" + SqlTexto(compra) + ", retencion=" + SqlTexto(retencion) + ", venta_afecta=" + SqlTexto(ventaAfecta) + ", venta_exenta=" + SqlTexto(ventaExenta) + " WHERE empresa=" + SqlNumero(empresa));
                    if (ventasDiariasCambian)
                        MarcarVentasDiariasParaReproceso(db, empresa);
                    db.Commit();
                }
                catch { db.RollBack(); throw; }
            }
        }

        /// <summary>
        /// Blank codes pass. A code over 20 characters is reported the same way as one missing from
        /// the plan.
        /// </summary>
        private void ValidarCuentaDefecto(int empresa, string codigo, string nombreCampo)
        {
            if (string.IsNullOrWhiteSpace(codigo)) return;
            if (codigo.Length > 20 || BuscarCuentaPlanExacta(empresa, codigo) == null)
                throw new InvalidOperationException("La cuenta de " + nombreCampo + " no existe en el plan local: " + codigo);
        }

        /// <summary>
        /// Saves a single default column chosen by name. The insert or update and the reprocess
        /// marking run without a transaction, and the code is stored as given, without trimming or
        /// plan check.
        /// </summary>
        public void GuardarCuentaDefecto(int empresa, string campo, string codigo)
        {
            // The field name is mapped through a fixed list because the column is concatenated
            // into the SQL; anything else raises ArgumentException.
            string columna = ObtenerColumnaCuenta(campo);
            if (string.IsNullOrEmpty(columna))
            {
                throw new ArgumentException("Campo de cuenta no permitido.", "campo");
            }

            using (DB_access db = new DB_access())
            {
                db.Open();
                DataTable existe = db.Query("SELECT empresa,[" + columna + "] AS cuenta_actual FROM cuentas_defecto WHERE empresa = " + SqlNumero(empresa));
                bool cuentaVentaDiariaCambia = false;
                // Only the two sales columns can trigger reprocessing; for them the new value is
                // compared with the stored one, trimmed and ignoring case.
                if (existe.Rows.Count > 0 && (columna == "venta_afecta" || columna == "venta_exenta"))
                    cuentaVentaDiariaCambia = !string.Equals(ToText(existe.Rows[0]["cuenta_actual"]).Trim(), (codigo ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase);
                if (existe.Rows.Count == 0)
                {
                    // A new row sets only the company and the one column; the other defaults stay
                    // NULL.
                    string insertar = "INSERT INTO cuentas_defecto (empresa,[" + columna + "]) VALUES (" +
                                      SqlNumero(empresa) + "," + SqlTexto(codigo) + ")";
                    db.Update(insertar);
                    // Creating the row with a sales column always counts as a change.
                    if (columna == "venta_afecta" || columna == "venta_exenta")
                        cuentaVentaDiariaCambia = true;
                    if (cuentaVentaDiariaCambia)
                        MarcarVentasDiariasParaReproceso(db, empresa);
                    return;
                }

                string actualizar = "UPDATE cuentas_defecto SET [" + columna + "] = " + SqlTexto(codigo) +
                                    " WHERE empresa = " + SqlNumero(empresa);
                db.Update(actualizar);
                if (cuentaVentaDiariaCambia)
                    MarcarVentasDiariasParaReproceso(db, empresa);
            }
        }

        /// <summary>
        /// Turns every 'S' line of the company's BOLETA and PAGO_ELEC loads into 'R'. It then sets
        /// glosa_estado to 'PENDIENTE' on each such load that now holds any 'R' line, including
        /// lines already marked 'R' before.
        /// </summary>
        private static void MarcarVentasDiariasParaReproceso(DB_access db, int empresa)
        {
            string sql = "UPDATE importador_excel_detalle SET subida='R' WHERE empresa = " + SqlNumero(empresa) +
                         " AND subida='S' AND id_importador IN (SELECT id_importador FROM importador_excel WHERE empresa = " + SqlNumero(empresa) +
                         " AND libro IN ('BOLETA','PAGO_ELEC'))";
            db.Update(sql);

            DataTable cargasAfectadas = db.Query("SELECT DISTINCT id_importador FROM importador_excel_detalle WHERE empresa=" + SqlNumero(empresa) +
                " AND subida='R' AND id_importador IN (SELECT id_importador FROM importador_excel WHERE empresa=" + SqlNumero(empresa) +
                " AND libro IN ('BOLETA','PAGO_ELEC'))");
            foreach (DataRow cargaAfectada in cargasAfectadas.Rows)
            {
                db.Update("UPDATE importador_excel SET glosa_estado='PENDIENTE' WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(ToInt(cargaAfectada["id_importador"])));
            }
        }

        /// <summary>
        /// Fixed mapping from field name to column name; unknown names give an empty string, which
        /// the caller rejects.
        /// </summary>
        private static string ObtenerColumnaCuenta(string campo)
        {
            if (campo == "compra") return "compra";
            if (campo == "retencion") return "retencion";
            if (campo == "venta_afecta") return "venta_afecta";
            if (campo == "venta_exenta") return "venta_exenta";
            return string.Empty;
        }

        /// <summary>
        /// Wraps a trimmed value in '%' for a contains-match; blank input returns '%', which places
        /// no restriction beyond LIKE itself. '  abc ' becomes '%abc%'.
        /// </summary>
        private static string CrearFiltro(string valor)
        {
            if (string.IsNullOrWhiteSpace(valor))
            {
                return "%";
            }

            return "%" + valor.Trim() + "%";
        }

        /// <summary>
        /// Copies the company's active accounts, cost centres and auxiliaries from the remote
        /// database into the local tables and then fills auxiliaries from recent purchases. All
        /// remote queries finish before the local transaction opens, so a remote failure leaves
        /// local data unchanged.
        /// </summary>
        public void SincronizarReferencias(DB nube, int empresa)
        {
            // Only active accounts whose code length equals the longitud of their g_cuenta group
            // are copied.
            DataTable centros = nube.query_dataTable("SELECT c.* FROM ctmcentros c " +
                "INNER JOIN ctmgcuenta g ON g.empresa = c.empresa AND g.g_cuenta = c.g_cuenta " +
                "WHERE c.empresa = " + empresa + " AND c.activo = '1' AND LEN(c.centro) = g.longitud");
            DataTable centroc = nube.query_dataTable("SELECT * FROM ctmcentroc WHERE empresa = " + empresa + " AND activo = '1'");
            DataTable auxiliares = nube.query_dataTable("SELECT * FROM ctxaux_cod WHERE empresa = " + empresa + " AND activo = '1'");
            DataTable cuentasUltimasCompras = nube.query_dataTable(ObtenerSqlCuentasComprasRecientes(empresa));

            using (DB_access db = new DB_access())
            {
                db.Open();
                db.BeginTrans();
                // paso names the step in progress so the wrapped exception says which stage
                // failed; every stage rolls back together.
                string paso = "sincronizar cuentas contables";
                try
                {
                    ReemplazarEmpresa(db, "ctmcentros", empresa, centros);
                    paso = "sincronizar centros de costo";
                    ReemplazarEmpresa(db, "ctmcentroc", empresa, centroc);
                    paso = "sincronizar auxiliares";
                    ReemplazarEmpresa(db, "ctxaux_cod", empresa, auxiliares);
                    paso = "completar auxiliares con el historial de compras";
                    CompletarAuxiliaresConCompras(db, empresa, cuentasUltimasCompras);
                    paso = "guardar la fecha de sincronización";
                    GuardarFechaUltimaCarga(db, empresa, DateTime.Now);
                    db.Commit();
                }
                catch (Exception ex)
                {
                    db.RollBack();
                    throw new InvalidOperationException("Falló el paso '" + paso + "' de la sincronización local. " + ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Creates or updates the company's single empresa_carga row with the given time.
        /// </summary>
        private static void GuardarFechaUltimaCarga(DB_access db, int empresa, DateTime fechaCarga)
        {
            DataTable resultado = db.Query("SELECT empresa FROM empresa_carga WHERE empresa = " + SqlNumero(empresa));
            if (resultado.Rows.Count == 0)
            {
                db.Update("INSERT INTO empresa_carga (empresa, fecha_ultima_carga) VALUES (" +
                          SqlNumero(empresa) + "," + SqlFecha(fechaCarga) + ")");
            }
            else
            {
                db.Update("UPDATE empresa_carga SET fecha_ultima_carga = " + SqlFecha(fechaCarga) +
                          " WHERE empresa = " + SqlNumero(empresa));
            }
        }

        /// <summary>
        /// Builds the remote query that suggests an account and a cost centre per supplier RUT. It
        /// looks at the first detail line (secuencia 1) of COMPRAS vouchers from the 24 months up
        /// to the latest COMPRAS voucher date. Accounts must be active; an inactive or missing cost
        /// centre is returned as NULL.
        /// </summary>
        private static string ObtenerSqlCuentasComprasRecientes(int empresa)
        {
            // The CTE finds the latest voucher date once, and the CROSS JOIN makes it available to
            // every row for the 24-month window.
            return "WITH fecha_maxima AS (" +
                   "    SELECT MAX(f_comp) AS max_f_comp " +
                   "    FROM ctccomprmm " +
                   "    WHERE empresa = " + empresa + " AND libro = 'COMPRAS'" +
                   ") " +
                   "SELECT DISTINCT c.rut_persona, d.centro, " +
                   "    CASE WHEN centroCostoActivo.centro IS NULL " +
                   "         THEN NULL ELSE d.centro2 END AS centro2 " +
                   "FROM ctccomprmm c " +
                   "INNER JOIN ctdcomprmm d " +
                   "    ON d.empresa = c.empresa " +
                   "    AND d.subsistema = c.subsistema " +
                   "    AND d.f_comp = c.f_comp " +
                   "    AND d.documento = c.documento " +
                   "    AND d.num_docum = c.num_docum " +
                   "    AND d.secuencia = 1 " +
                   "INNER JOIN ctmcentros cuentaActiva " +
                   "    ON cuentaActiva.empresa = c.empresa " +
                   "    AND cuentaActiva.centro = d.centro " +
                   "    AND cuentaActiva.activo = '1' " +
                   "LEFT JOIN ctmcentroc centroCostoActivo " +
                   "    ON centroCostoActivo.empresa = c.empresa " +
                   "    AND centroCostoActivo.centro = d.centro2 " +
                   "    AND centroCostoActivo.activo = '1' " +
                   "CROSS JOIN fecha_maxima fm " +
                   "WHERE c.empresa = " + empresa + " AND c.libro = 'COMPRAS' " +
                   "AND c.f_comp >= DATEADD(MONTH, -24, fm.max_f_comp) " +
                   "ORDER BY c.rut_persona, centro2 DESC";
        }

        /// <summary>
        /// Uses the first remote row per RUT to fill numctacon and numcencos in local auxiliaries
        /// whose value is NULL or blank; non-blank values are never overwritten. The remote query
        /// orders centro2 descending per RUT, and this method keeps only the first row for each
        /// RUT.
        /// </summary>
        private static void CompletarAuxiliaresConCompras(DB_access db, int empresa, DataTable cuentasCompras)
        {
            HashSet<string> ruts = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (DataRow compra in cuentasCompras.Rows)
            {
                string rut = ToText(compra["rut_persona"]).Trim();
                // HashSet.Add returns false for a RUT already seen, so later rows of the same
                // supplier are ignored.
                if (string.IsNullOrWhiteSpace(rut) || !ruts.Add(rut)) continue;

                string cuenta = ToText(compra["centro"]).Trim();
                string centroCosto = ToText(compra["centro2"]).Trim();
                if (!string.IsNullOrWhiteSpace(cuenta))
                {
                    // Matching uses the trimmed RUT text, and the account and the centre are
                    // filled independently of each other.
                    db.Update("UPDATE ctxaux_cod SET numctacon = " + SqlTexto(cuenta) +
                        " WHERE empresa = " + SqlNumero(empresa) + " AND Trim(rut) = " + SqlTexto(rut) +
                        " AND (numctacon IS NULL OR Trim(numctacon) = '')");
                }
                if (!string.IsNullOrWhiteSpace(centroCosto))
                {
                    db.Update("UPDATE ctxaux_cod SET numcencos = " + SqlTexto(centroCosto) +
                        " WHERE empresa = " + SqlNumero(empresa) + " AND Trim(rut) = " + SqlTexto(rut) +
                        " AND (numcencos IS NULL OR Trim(numcencos) = '')");
                }
            }
        }

        /// <summary>
        /// Loads one CSV into the header and detail tables of a company, book, year and period, and
        /// returns a summary text. The result is 'SIN DATOS' for an empty file, 'SIN CAMBIOS' when
        /// nothing was added or corrected, 'CARGADO: n' for a new header, or the counts of new,
        /// corrected, refoliated and reverted lines for an existing one.
        /// </summary>
        public string ImportarArchivo(int empresa, string cliente, string libro, int anio, int periodo, string ruta, bool contabilidadSimplificada = false, string fechaVencimientoManual = null)
        {
            // A due date is computed only for simplified accounting: the manual value if given,
            // otherwise the last day of the period.
            string fechaVencimiento = contabilidadSimplificada ? ObtenerFechaVencimientoImportacion(anio, periodo, fechaVencimientoManual) : null;
            List<FilaCsv> filas = LeerCsv(ruta);
            // An empty file returns before any database access, so no header is created.
            if (filas.Count == 0)
            {
                return "SIN DATOS";
            }

            // The header row is found first; every following non-blank line is prepared against
            // those headers.
            int filaEncabezados = BuscarIndiceEncabezados(filas, libro);
            List<string> encabezados = filas[filaEncabezados].Valores;
            List<ImportacionFila> importaciones = new List<ImportacionFila>();
            // Lines whose every value is blank or whitespace are skipped.
            foreach (FilaCsv fila in filas.Skip(filaEncabezados + 1).Where(f => f.Valores.Any(v => !string.IsNullOrWhiteSpace(v))))
            {
                importaciones.Add(PrepararFila(encabezados, fila, libro));
            }

            if (importaciones.Count == 0)
            {
                return "SIN DATOS";
            }

            using (DB_access db = new DB_access())
            {
                db.Open();
                db.BeginTrans();
                try
                {
                    // A header for the same company, book, year and period is reused, so a second
                    // import of a month merges into the first.
                    int idImportador = ObtenerCabecera(db, empresa, libro, anio, periodo);
                    bool nueva = idImportador == 0;
                    if (nueva)
                    {
                        idImportador = SiguienteId(db, "importador_excel", "id_importador");
                        // The header is created with the number of prepared lines; the real count
                        // replaces it once the lines are written.
                        InsertarCabecera(db, idImportador, empresa, cliente, libro, anio, periodo, importaciones.Count, fechaVencimiento);
                    }
                    else if (contabilidadSimplificada)
                    {
                        // For an existing header a changed due date is saved, and its uploaded
                        // lines become 'R'.
                        ActualizarFechaVencimientoCarga(db, empresa, idImportador, fechaVencimiento);
                    }

                    // Stored lines are re-parsed with the current file's headers, so their keys
                    // are built the same way as the new lines' keys.
                    List<DetalleExistente> existentes = nueva
                        ? new List<DetalleExistente>()
                        : LeerDetalleExistente(db, idImportador, empresa, libro, encabezados);
                    Dictionary<string, List<DetalleExistente>> existentesPorClave = existentes
                        .Where(d => !string.IsNullOrEmpty(d.Fila.ClaveDocumento))
                        .GroupBy(d => d.Fila.ClaveDocumento)
                        .ToDictionary(g => g.Key, g => g.ToList());
                    // Exact raw texts of stored lines detect duplicates among lines that have no
                    // document key.
                    HashSet<string> lineasExistentes = new HashSet<string>(existentes.Select(d => d.Fila.LineaOriginal), StringComparer.Ordinal);
                    // The next detail id is read once as the table's MAX plus one and then
                    // increased locally for each insert in this transaction.
                    int siguienteDetalle = SiguienteId(db, "importador_excel_detalle", "id_importador_detalle");
                    int agregados = 0;
                    int corregidos = 0;
                    int foliosCorregidos = 0;
                    int vueltosARevision = 0;
                    // Only BOLETA and PAGO_ELEC loads update documents already stored; for other
                    // books an existing key is skipped.
                    bool actualizarDocumentos = EsLibroConReproceso(libro);

                    foreach (var grupo in importaciones.Where(f => !string.IsNullOrEmpty(f.ClaveDocumento)).GroupBy(f => f.ClaveDocumento))
                    {
                        List<DetalleExistente> existentesGrupo;
                        if (existentesPorClave.TryGetValue(grupo.Key, out existentesGrupo))
                        {
                            if (actualizarDocumentos)
                            {
                                // Only the first new line and the first stored line of a key are
                                // compared, for amount by NormalizarMonto and for folio by
                                // Normalizar.
                                ImportacionFila actual = grupo.First();
                                DetalleExistente existente = existentesGrupo[0];
                                bool montoCambio = DocumentoCambioMonto(existente.Fila, actual);
                                bool folioCambio = FolioDocumentoCambio(existente.Fila.Folio, actual.Folio);
                                if (montoCambio || folioCambio)
                                {
                                    // A corrected line that had been uploaded ('S' or 'R') becomes
                                    // 'R'; otherwise its mark is cleared.
                                    string nuevoEstado = EstadoDespuesDeCorreccion(existente.Subida);
                                    ActualizarDetalle(db, existente.IdDetalle, empresa, anio, actual, nuevoEstado);
                                    if (montoCambio) corregidos++;
                                    if (folioCambio) foliosCorregidos++;
                                    if (nuevoEstado == "R") vueltosARevision++;
                                }
                            }
                            continue;
                        }

                        // A key not yet stored inserts all of its lines, so a document spread over
                        // several CSV lines keeps every line.
                        foreach (ImportacionFila fila in grupo)
                        {
                            InsertarDetalle(db, idImportador, siguienteDetalle++, empresa, anio, fila, string.Empty);
                            agregados++;
                        }
                        existentesPorClave[grupo.Key] = new List<DetalleExistente>();
                    }

                    // Lines without a key are inserted unless the same sanitized text is already
                    // stored or was added earlier in this file.
                    foreach (ImportacionFila fila in importaciones.Where(f => string.IsNullOrEmpty(f.ClaveDocumento)))
                    {
                        if (lineasExistentes.Contains(fila.LineaOriginal))
                        {
                            continue;
                        }

                        InsertarDetalle(db, idImportador, siguienteDetalle++, empresa, anio, fila, string.Empty);
                        lineasExistentes.Add(fila.LineaOriginal);
                        agregados++;
                    }

                    // Fee-receipt lines without a number get one from their position in the load.
                    if (string.Equals(libro, "RETENCION", StringComparison.OrdinalIgnoreCase))
                    {
                        AsignarNroSecuencialHonorarios(db, empresa, idImportador);
                    }
                    // Daily-sales lines get the default sale accounts before the status is
                    // computed, so they do not count as pending.
                    CompletarCuentasVentaDiaria(db, empresa, idImportador, libro);
                    // The IVA uso común mark is recomputed from all stored purchase lines, not
                    // only the ones added now.
                    ActualizarMarcaIvaUsoComun(db, empresa, idImportador, libro, encabezados);

                    if (agregados == 0 && corregidos == 0 && foliosCorregidos == 0)
                    {
                        // Even without changes the header count and status are refreshed, which
                        // clears an earlier error text on the header.
                        ActualizarCabeceraDespuesDeCarga(db, empresa, idImportador, ContarDetalles(db, idImportador));
                        ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                        db.Commit();
                        return "SIN CAMBIOS";
                    }

                    int total = ContarDetalles(db, idImportador);
                    // The header is refreshed first, so an earlier 'ERROR' status is replaced
                    // before ActualizarEstadoCargaPorCuentas, which skips headers in that state. A
                    // load with no lines is set to 'SIN DATOS' and is then skipped by the recount.
                    ActualizarCabeceraDespuesDeCarga(db, empresa, idImportador, total);
                    ActualizarEstadoCargaPorCuentas(db, empresa, idImportador);
                    db.Commit();
                    if (nueva)
                    {
                        return "CARGADO: " + agregados;
                    }
                    // For example 'NUEVOS: 3; CORREGIDOS: 1; FOLIOS ACTUALIZADOS: 0; CON R: 1'
                    // reports three inserts and one amount change on a line that was uploaded.
                    return "NUEVOS: " + agregados + "; CORREGIDOS: " + corregidos + "; FOLIOS ACTUALIZADOS: " + foliosCorregidos + "; CON R: " + vueltosARevision;
                }
                catch
                {
                    db.RollBack();
                    throw;
                }
            }
        }

        /// <summary>
        /// Deletes all of a company's rows in a local table and inserts the remote rows one by one.
        /// Every remote column except 'id' is copied under the same name, so the local table must
        /// have those columns. A null or empty source only deletes.
        /// </summary>
        private static void ReemplazarEmpresa(DB_access db, string tabla, int empresa, DataTable fuente)
        {
            db.Update("DELETE FROM [" + tabla + "] WHERE empresa = " + SqlNumero(empresa));
            if (fuente == null || fuente.Rows.Count == 0)
            {
                return;
            }

            List<DataColumn> columnas = fuente.Columns.Cast<DataColumn>()
                .Where(c => !string.Equals(c.ColumnName, "id", StringComparison.OrdinalIgnoreCase))
                .ToList();
            string columnasSql = string.Join(",", columnas.Select(c => "[" + c.ColumnName + "]").ToArray());
            foreach (DataRow fila in fuente.Rows)
            {
                string valores = string.Join(",", columnas.Select(c => SqlValor(fila[c])).ToArray());
                string sql = "INSERT INTO [" + tabla + "] (" + columnasSql + ") VALUES (" + valores + ")";
                db.Update(sql);
            }
        }

        /// <summary>
        /// Returns the header id for the exact company, book, year and period, or 0 when there is
        /// none.
        /// </summary>
        private static int ObtenerCabecera(DB_access db, int empresa, string libro, int anio, int periodo)
        {
            string sql = "SELECT id_importador FROM importador_excel WHERE empresa=" + SqlNumero(empresa) +
                         " AND libro=" + SqlTexto(libro) + " AND anio=" + SqlNumero(anio) + " AND periodo=" + SqlNumero(periodo);
            DataTable tabla = db.Query(sql);
            return tabla.Rows.Count == 0 ? 0 : ToInt(tabla.Rows[0][0]);
        }

        /// <summary>
        /// Inserts a header with fecha_comp set to the last day of the period as yyyyMMdd text;
        /// periodo 2 in a leap year gives day 29. DateTime.DaysInMonth throws for a periodo outside
        /// 1 to 12. The header starts with nro_comp 0, a blank procesado flag and the status 'CARGA
        /// LOCAL'.
        /// </summary>
        private static void InsertarCabecera(DB_access db, int id, int empresa, string cliente, string libro, int anio, int periodo, int cantidad, string fechaVencimiento = null)
        {
            string fechaComp = anio.ToString("0000") + periodo.ToString("00") + DateTime.DaysInMonth(anio, periodo).ToString("00");
            string sql = "INSERT INTO importador_excel (empresa,id_importador,id_cliente,libro,periodo,anio,fecha_comp,fecha_vencimiento,fecha_carga,nro_comp,procesado,nro_registros,procesados_ok,procesados_error,glosa_estado) VALUES (" +
                         SqlNumero(empresa) + "," + SqlNumero(id) + "," + SqlTexto(cliente) + "," + SqlTexto(libro) + "," + SqlNumero(periodo) + "," + SqlNumero(anio) + "," + SqlTexto(fechaComp) + "," + SqlTexto(fechaVencimiento) + "," + SqlFecha(DateTime.Now) + ",0,''," + SqlNumero(cantidad) + ",0,0," + SqlTexto("CARGA LOCAL") + ")";
            db.Update(sql);
        }

        /// <summary>
        /// A manual due date must be exactly yyyyMMdd text; anything else raises ArgumentException.
        /// Without one, the last day of the period is used.
        /// </summary>
        private static string ObtenerFechaVencimientoImportacion(int anio, int periodo, string fechaVencimientoManual)
        {
            if (!string.IsNullOrWhiteSpace(fechaVencimientoManual))
            {
                DateTime fecha;
                if (!DateTime.TryParseExact(fechaVencimientoManual.Trim(), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out fecha))
                    throw new ArgumentException("La fecha de vencimiento debe estar en formato dd/mm/aaaa.", "fechaVencimientoManual");
                return fecha.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            }

            return anio.ToString("0000", CultureInfo.InvariantCulture) +
                   periodo.ToString("00", CultureInfo.InvariantCulture) +
                   DateTime.DaysInMonth(anio, periodo).ToString("00", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Saves a new due date on the header and marks the load's uploaded lines 'R', since the
        /// date is part of what was uploaded. An unchanged date, compared exactly, writes nothing.
        /// </summary>
        private static void ActualizarFechaVencimientoCarga(DB_access db, int empresa, int idImportador, string fechaVencimiento)
        {
            DataTable cabecera = db.Query("SELECT fecha_vencimiento FROM importador_excel WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
            if (cabecera.Rows.Count == 0)
                throw new InvalidOperationException("No se encontró la cabecera de importación.");
            string fechaActual = ToText(cabecera.Rows[0]["fecha_vencimiento"]).Trim();
            if (string.Equals(fechaActual, fechaVencimiento, StringComparison.Ordinal))
                return;

            db.Update("UPDATE importador_excel SET fecha_vencimiento=" + SqlTexto(fechaVencimiento) + " WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
            db.Update("UPDATE importador_excel_detalle SET subida='R' WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador) + " AND subida='S'");
        }

        /// <summary>
        /// Reads a load's stored lines and re-parses each one with the given headers so it can be
        /// matched against a new file. While reading, it fills tipo_documento_sii on rows where
        /// that column is blank and parsing found a type.
        /// </summary>
        private static List<DetalleExistente> LeerDetalleExistente(DB_access db, int idImportador, int empresa, string libro, List<string> encabezados)
        {
            string sql = "SELECT id_importador_detalle, subida, tipo_documento_sii, " +
                         "linea,linea2,linea3,linea4,linea5 " +
                         "FROM importador_excel_detalle WHERE empresa=" + SqlNumero(empresa) +
                         " AND id_importador=" + SqlNumero(idImportador) + " ORDER BY id_importador_detalle";
            DataTable tabla = db.Query(sql);
            List<DetalleExistente> resultado = new List<DetalleExistente>();
            foreach (DataRow row in tabla.Rows)
            {
                // Columns 3 to 7 of the SELECT are linea to linea5, so the SELECT column order
                // must stay as written.
                string lineaCompleta = string.Concat(Enumerable.Range(3, 5).Select(i => ToText(row[i])));
                FilaCsv fila = CrearFilaCsvNormalizada(lineaCompleta);
                ImportacionFila importacion = PrepararFila(encabezados, fila, libro);
                string tipoSii = ToText(row["tipo_documento_sii"]).Trim();
                // A stored type overrides the parsed one, and the key is rebuilt with it, so a
                // type the user fixed keeps matching the same document.
                if (!string.IsNullOrWhiteSpace(tipoSii))
                {
                    importacion.TipoDocumento = tipoSii;
                    importacion.ClaveDocumento = CrearClaveDocumento(importacion.Rut, tipoSii, importacion.Folio, importacion.Fecha, libro);
                }
                else if (!string.IsNullOrWhiteSpace(importacion.TipoDocumento))
                {
                    // The back-filled type is cut to 10 characters, the same limit used on insert.
                    db.Update("UPDATE importador_excel_detalle SET tipo_documento_sii = " + SqlTexto(Truncar(importacion.TipoDocumento, 10)) +
                        " WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) +
                        " AND id_importador_detalle = " + SqlNumero(ToInt(row["id_importador_detalle"])) +
                        " AND (tipo_documento_sii IS NULL OR Trim(tipo_documento_sii) = '')");
                }
                resultado.Add(new DetalleExistente
                {
                    IdDetalle = ToInt(row["id_importador_detalle"]),
                    Subida = ToText(row["subida"]),
                    Fila = importacion
                });
            }
            return resultado;
        }

        /// <summary>
        /// Returns the index of the CSV row holding column headers. Fee-receipt files must carry
        /// them on the third row, and other books use the first of the first five rows that has a
        /// RUT, a folio and a date header. When none is found, row 0 is used.
        /// </summary>
        private static int BuscarIndiceEncabezados(List<FilaCsv> filas, string libro)
        {
            if (string.Equals(libro, "RETENCION", StringComparison.OrdinalIgnoreCase))
            {
                // En el archivo de honorarios los encabezados deben estar en la tercera línea.
                if (filas.Count < 3)
                    throw new InvalidDataException("El archivo de honorarios no contiene la tercera línea con encabezados.");

                List<string> encabezadosHonorarios = filas[2].Valores;
                bool tieneEncabezadosHonorarios = TieneEncabezado(encabezadosHonorarios, "rutemisor") &&
                    TieneEncabezado(encabezadosHonorarios, "nroboleta", "numboleta") &&
                    TieneEncabezado(encabezadosHonorarios, "fechaboleta");
                if (!tieneEncabezadosHonorarios)
                    throw new InvalidDataException("La tercera línea del archivo de honorarios no contiene los encabezados esperados.");

                return 2;
            }

            // Los encabezados se buscan entre las primeras cinco filas, comparando
            // valores normalizados.
            int limite = Math.Min(5, filas.Count);
            for (int i = 0; i < limite; i++)
            {
                List<string> columnas = filas[i].Valores;
                bool tieneRut = TieneEncabezado(columnas, "rutproveedor", "rutcliente", "rut", "rutemisor");
                bool tieneFolio = TieneEncabezado(columnas, "folio", "numerodocumento", "nrodocumento", "nroboleta", "numboleta");
                bool tieneFecha = TieneEncabezado(columnas, "fechadocto", "fechadocumento", "fecha", "fechaemision", "fechaboleta");
                if (tieneRut && tieneFolio && tieneFecha)
                {
                    return i;
                }
            }

            return 0;
        }

        /// <summary>
        /// Returns true when any column, normalized to lowercase letters and digits, equals one of
        /// the names; 'RUT Proveedor' becomes 'rutproveedor'.
        /// </summary>
        private static bool TieneEncabezado(List<string> columnas, params string[] nombres)
        {
            foreach (string columna in columnas)
            {
                string normalizado = Normalizar(columna);
                if (nombres.Contains(normalizado)) return true;
            }
            return false;
        }

        /// <summary>
        /// Turns one CSV row into an ImportacionFila holding its key fields and its document key.
        /// The tax rule runs first because it can change the row, and the stored line must reflect
        /// that change.
        /// </summary>
        private static ImportacionFila PrepararFila(List<string> encabezados, FilaCsv fila, string libro)
        {
            AplicarReglaImpuestoSinDerechoCredito(encabezados, fila, libro);
            // Buscar returns the first column from the left whose header is in the list, so column
            // order in the file decides between synonyms, not the order of the names.
            string rut = Buscar(encabezados, fila.Valores, "rutproveedor", "rutcliente", "rut", "rutemisor");
            string tipoDocumento = Buscar(encabezados, fila.Valores, "tipodoc", "tipodocumento", "codigotipodoc");
            string folio = Buscar(encabezados, fila.Valores, "folio", "numerodocumento", "nrodocumento", "nroboleta", "numboleta");
            string fecha = Buscar(encabezados, fila.Valores, "fechadocto", "fechadocumento", "fecha", "fechaemision", "fechaboleta");
            string monto = Buscar(encabezados, fila.Valores, "montototal", "total", "montodocumento", "totalhonorarios");
            string razonSocial = Buscar(encabezados, fila.Valores, "razonsocial", "nombreproveedor", "nombrecliente", "nombreemisor");
            // Numero feeds nro; InsertarDetalle stores it only when it parses as an integer.
            string numero = Buscar(encabezados, fila.Valores, "nro", "numero");
            string clave = CrearClaveDocumento(rut, tipoDocumento, folio, fecha, libro);
            return new ImportacionFila
            {
                LineaOriginal = fila.Original,
                Valores = fila.Valores,
                Rut = rut,
                TipoDocumento = tipoDocumento,
                Folio = folio,
                Fecha = fecha,
                Monto = monto,
                RazonSocial = razonSocial,
                Numero = numero,
                ClaveDocumento = clave
            };
        }

        /// <summary>
        /// For COMPRAS rows, when the other-tax column holds a positive amount, the non-creditable
        /// tax column is set to '0' and the stored line is rebuilt. An other-tax value of '1.500'
        /// parses as 1500 under es-CL and triggers the change.
        /// </summary>
        private static void AplicarReglaImpuestoSinDerechoCredito(List<string> encabezados, FilaCsv fila, string libro)
        {
            // En compras, si la columna de otro impuesto trae valor, el impuesto
            // sin derecho a crédito se deja en cero.
            if (!string.Equals(libro, "COMPRAS", StringComparison.OrdinalIgnoreCase)) return;
            // Both columns must exist in the headers and in this row; otherwise the row is left as
            // read.
            int indiceSinDerecho = BuscarIndiceColumna(encabezados, "imptosinderechoacredito", "impuestosinderechoacredito");
            int indiceNoRecuperable = BuscarIndiceColumna(encabezados, "valorotroimpuesto", "valorotroimp");
            if (indiceSinDerecho < 0 || indiceNoRecuperable < 0 || indiceSinDerecho >= fila.Valores.Count || indiceNoRecuperable >= fila.Valores.Count)
                return;
            if (ParseImporte(fila.Valores[indiceNoRecuperable]) > 0m)
            {
                fila.Valores[indiceSinDerecho] = "0";
                fila.Original = string.Join(";", fila.Valores);
            }
        }

        /// <summary>
        /// Returns the index of the first header whose normalized text is in the list, or -1.
        /// </summary>
        private static int BuscarIndiceColumna(List<string> encabezados, params string[] nombres)
        {
            for (int i = 0; i < encabezados.Count; i++)
            {
                if (nombres.Contains(Normalizar(encabezados[i]))) return i;
            }
            return -1;
        }

        /// <summary>
        /// Builds the key that identifies a document across imports: normalized RUT, the type or
        /// the book when the type is blank, and the folio. Daily books use the date as yyyyMMdd in
        /// place of the folio. A blank RUT, or a blank folio or date, gives an empty key, and such
        /// lines are deduplicated by raw text instead.
        /// </summary>
        private static string CrearClaveDocumento(string rut, string tipo, string folio, string fecha, string libro)
        {
            if (string.IsNullOrWhiteSpace(rut))
                return string.Empty;
            string tipoBase = string.IsNullOrWhiteSpace(tipo) ? libro : tipo;
            // Las boletas y pagos electrónicos diarios se identifican por la fecha
            // y no por el folio, para actualizar el documento en vez de duplicarlo.
            if (EsLibroConReproceso(libro))
            {
                if (string.IsNullOrWhiteSpace(fecha))
                    return string.Empty;

                return Normalizar(rut) + "|" + Normalizar(tipoBase) + "|" + NormalizarFechaDocumento(fecha);
            }

            if (string.IsNullOrWhiteSpace(folio)) return string.Empty;
            return Normalizar(rut) + "|" + Normalizar(tipoBase) + "|" + Normalizar(folio);
        }

        /// <summary>
        /// The comparison is ordinal and case-sensitive, so only the exact upper-case book names
        /// qualify.
        /// </summary>
        private static bool EsLibroConReproceso(string libro)
        {
            return libro == "BOLETA" || libro == "PAGO_ELEC";
        }

        /// <summary>
        /// Compares amounts after NormalizarMonto, so '$ 1.000' and '1000' count as equal.
        /// </summary>
        private static bool DocumentoCambioMonto(ImportacionFila anterior, ImportacionFila actual)
        {
            return NormalizarMonto(anterior.Monto) != NormalizarMonto(actual.Monto);
        }

        /// <summary>
        /// Folios are compared after Normalizar, so '00123' and '123' differ, while 'N° 123' and 'n
        /// 123' are equal.
        /// </summary>
        private static bool FolioDocumentoCambio(string folioAnterior, string folioActual)
        {
            return Normalizar(folioAnterior) != Normalizar(folioActual);
        }

        /// <summary>
        /// Tries day-first es-CL parsing first, then the invariant culture, and returns yyyyMMdd.
        /// Text that neither accepts falls back to Normalizar, so the key stays stable for the same
        /// text.
        /// </summary>
        private static string NormalizarFechaDocumento(string fecha)
        {
            DateTime valor;
            if (DateTime.TryParse(fecha, CultureInfo.GetCultureInfo("es-CL"), DateTimeStyles.AllowWhiteSpaces, out valor) ||
                DateTime.TryParse(fecha, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out valor))
            {
                return valor.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            }

            return Normalizar(fecha);
        }

        /// <summary>
        /// Lines that had been uploaded ('S') or were already waiting ('R') become 'R'; anything
        /// else becomes blank.
        /// </summary>
        private static string EstadoDespuesDeCorreccion(string subidaAnterior)
        {
            string estado = (subidaAnterior ?? string.Empty).Trim().ToUpperInvariant();
            if (estado == "S" || estado == "R") return "R";
            return string.Empty;
        }

        /// <summary>
        /// Removes '$', dots, commas and spaces, then leading zeros while more than one character
        /// remains. '007' gives '7' and '0' stays '0'.
        /// </summary>
        private static string NormalizarMonto(string monto)
        {
            string soloDigitos = (monto ?? string.Empty).Trim().Replace("$", string.Empty).Replace(".", string.Empty).Replace(",", string.Empty).Replace(" ", string.Empty);
            while (soloDigitos.Length > 1 && soloDigitos[0] == '0') soloDigitos = soloDigitos.Substring(1);
            return soloDigitos;
        }

        /// <summary>
        /// Fills blank cuenta and cuenta2 of a daily-sales load with the taxed and exempt defaults,
        /// line by line, and never overwrites a stored account. Other books, a company without
        /// defaults, or both defaults blank leave everything unchanged.
        /// </summary>
        private static void CompletarCuentasVentaDiaria(DB_access db, int empresa, int idImportador, string libro)
        {
            if (!string.Equals(libro, "BOLETA", StringComparison.OrdinalIgnoreCase) && !string.Equals(libro, "PAGO_ELEC", StringComparison.OrdinalIgnoreCase))
                return;

            DataTable cuentas = db.Query("SELECT venta_afecta, venta_exenta FROM cuentas_defecto WHERE empresa = " + SqlNumero(empresa));
            if (cuentas.Rows.Count == 0) return;
            string ventaAfecta = ToText(cuentas.Rows[0]["venta_afecta"]).Trim();
            string ventaExenta = ToText(cuentas.Rows[0]["venta_exenta"]).Trim();
            if (string.IsNullOrEmpty(ventaAfecta) && string.IsNullOrEmpty(ventaExenta)) return;

            DataTable detalles = db.Query("SELECT id_importador_detalle, cuenta, cuenta2, subida FROM importador_excel_detalle WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador));
            foreach (DataRow fila in detalles.Rows)
            {
                List<string> sets = new List<string>();
                if (string.IsNullOrWhiteSpace(ToText(fila["cuenta"])) && !string.IsNullOrEmpty(ventaAfecta))
                    sets.Add("cuenta = " + SqlTexto(ventaAfecta));
                if (string.IsNullOrWhiteSpace(ToText(fila["cuenta2"])) && !string.IsNullOrEmpty(ventaExenta))
                    sets.Add("cuenta2 = " + SqlTexto(ventaExenta));
                // A line that already has both accounts is skipped, so its upload mark is kept.
                if (sets.Count == 0) continue;
                // Only lines that actually received an account and were uploaded turn to 'R'.
                if (ToText(fila["subida"]).Trim().Equals("S", StringComparison.OrdinalIgnoreCase))
                    sets.Add("subida = 'R'");
                db.Update("UPDATE importador_excel_detalle SET " + string.Join(",", sets) + " WHERE empresa = " + SqlNumero(empresa) + " AND id_importador = " + SqlNumero(idImportador) + " AND id_importador_detalle = " + SqlNumero(ToInt(fila["id_importador_detalle"])));
            }
        }

        /// <summary>
        /// Sets the header's iva_uso_comun to 'S' when any stored purchase line has a positive
        /// amount in the column headed 'IVA uso común', and to 'N' otherwise. Non-COMPRAS loads are
        /// left untouched.
        /// </summary>
        private static void ActualizarMarcaIvaUsoComun(DB_access db, int empresa, int idImportador, string libro, List<string> encabezados)
        {
            if (!string.Equals(libro, "COMPRAS", StringComparison.OrdinalIgnoreCase))
                return;

            int indiceIva = -1;
            for (int i = 0; i < encabezados.Count; i++)
            {
                if (Normalizar(encabezados[i]) == "ivausocomun")
                {
                    indiceIva = i;
                    break;
                }
            }

            bool tieneIvaUsoComun = false;
            if (indiceIva >= 0)
            {
                DataTable detalles = db.Query("SELECT linea, linea2, linea3, linea4, linea5 FROM importador_excel_detalle WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
                foreach (DataRow fila in detalles.Rows)
                {
                    string original = ToText(fila["linea"]) + ToText(fila["linea2"]) + ToText(fila["linea3"]) + ToText(fila["linea4"]) + ToText(fila["linea5"]);
                    FilaCsv archivo = CrearFilaCsvNormalizada(original);
                    int columna = indiceIva;
                    // A stored line with more values than headers and an empty first value is read
                    // one column to the right, matching lines that start with ';'.
                    if (archivo.Valores.Count > encabezados.Count && archivo.Valores.Count > 0 && string.IsNullOrWhiteSpace(archivo.Valores[0]))
                        columna++;
                    // The scan stops at the first positive amount, since one line is enough to set
                    // the mark.
                    if (archivo.Valores.Count > columna && ParseImporte(archivo.Valores[columna]) > 0m)
                    {
                        tieneIvaUsoComun = true;
                        break;
                    }
                }
            }

            db.Update("UPDATE importador_excel SET iva_uso_comun=" + SqlTexto(tieneIvaUsoComun ? "S" : "N") + " WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador));
        }

        /// <summary>
        /// Inserts one detail row holding the raw line and its parsed fields, with error 'N' and
        /// the given upload mark. RUT is cut to 12 characters, type to 10, and the other text
        /// fields to 100.
        /// </summary>
        private static void InsertarDetalle(DB_access db, int idImportador, int idDetalle, int empresa, int anio, ImportacionFila fila, string subida)
        {
            object[] l = SepararLineaEnSegmentos(fila.LineaOriginal);
            // nro becomes NULL when the number does not parse, and such rows are left out of the
            // total counted by ActualizarEstadoCargaPorCuentas.
            string sql = "INSERT INTO importador_excel_detalle (empresa,id_importador,id_importador_detalle,linea,linea2,linea3,linea4,linea5,rut,razon_social,fecha_doc,folio,tipo_documento_sii,total,nro,error,anio,subida) VALUES (" +
                SqlNumero(empresa) + "," + SqlNumero(idImportador) + "," + SqlNumero(idDetalle) + "," + SqlTexto(l[0].ToString()) + "," + SqlTexto(l[1].ToString()) + "," + SqlTexto(l[2].ToString()) + "," + SqlTexto(l[3].ToString()) + "," + SqlTexto(l[4].ToString()) + "," + SqlTexto(Truncar(fila.Rut, 12)) + "," + SqlTexto(Truncar(fila.RazonSocial, 100)) + "," + SqlTexto(Truncar(fila.Fecha, 100)) + "," + SqlTexto(Truncar(fila.Folio, 100)) + "," + SqlTexto(Truncar(fila.TipoDocumento, 10)) + "," + SqlTexto(Truncar(fila.Monto, 100)) + "," + SqlValor(ToNullableInt(fila.Numero)) + "," + SqlTexto("N") + "," + SqlNumero(anio) + "," + SqlTexto(subida) + ")";
            db.Update(sql);
        }

        /// <summary>
        /// Rewrites an existing detail row with the fields of a newer file line and the given
        /// upload mark; accounts, centre and error flag are not touched.
        /// </summary>
        private static void ActualizarDetalle(DB_access db, int idDetalle, int empresa, int anio, ImportacionFila fila, string subida)
        {
            object[] l = SepararLineaEnSegmentos(fila.LineaOriginal);
            string sql = "UPDATE importador_excel_detalle SET linea=" + SqlTexto(l[0].ToString()) +
                         ",linea2=" + SqlTexto(l[1].ToString()) + ",linea3=" + SqlTexto(l[2].ToString()) +
                         ",linea4=" + SqlTexto(l[3].ToString()) + ",linea5=" + SqlTexto(l[4].ToString()) +
                         ",rut=" + SqlTexto(Truncar(fila.Rut, 12)) + ",razon_social=" + SqlTexto(Truncar(fila.RazonSocial, 100)) +
                         ",fecha_doc=" + SqlTexto(Truncar(fila.Fecha, 100)) + ",folio=" + SqlTexto(Truncar(fila.Folio, 100)) +
                         ",tipo_documento_sii=" + SqlTexto(Truncar(fila.TipoDocumento, 10)) + ",total=" + SqlTexto(Truncar(fila.Monto, 100)) +
                         ",nro=" + SqlValor(ToNullableInt(fila.Numero)) + ",anio=" + SqlNumero(anio) +
                         ",subida=" + SqlTexto(subida) +
                         " WHERE empresa=" + SqlNumero(empresa) + " AND id_importador_detalle=" + SqlNumero(idDetalle);
            db.Update(sql);
        }

        /// <summary>
        /// Cuts a line into five 255-character pieces for linea to linea5; a 300-character line
        /// gives 255, 45 and three empty pieces. Characters beyond 5 × 255 = 1275 are not stored.
        /// </summary>
        private static object[] SepararLineaEnSegmentos(string linea)
        {
            object[] columnas = new object[5];
            for (int i = 0; i < columnas.Length; i++)
            {
                int inicio = i * 255;
                int largo = Math.Min(255, Math.Max(0, linea.Length - inicio));
                columnas[i] = largo == 0 ? string.Empty : linea.Substring(inicio, largo);
            }
            return columnas;
        }

        /// <summary>
        /// Stamps the load time, count and a first status derived from pending accounts, and clears
        /// the error text; zero lines makes the status 'SIN DATOS'.
        /// </summary>
        private static void ActualizarCabeceraDespuesDeCarga(DB_access db, int empresa, int idImportador, int totalDetalles)
        {
            string estado = ObtenerEstadoCargaPorCuentas(db, empresa, idImportador);
            if (totalDetalles <= 0)
                estado = "SIN DATOS";
            string sql = "UPDATE importador_excel SET fecha_carga=" + SqlFecha(DateTime.Now) +
                         ", nro_registros=" + SqlNumero(totalDetalles) +
                         ", glosa_estado=" + SqlTexto(estado) + ", error_sii=NULL" +
                         " WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador);
            db.Update(sql);
        }

        /// <summary>
        /// Counts every detail row of the load, with or without nro.
        /// </summary>
        private static int ContarDetalles(DB_access db, int idImportador)
        {
            DataTable tabla = db.Query("SELECT COUNT(*) AS total FROM importador_excel_detalle WHERE id_importador=" + SqlNumero(idImportador));
            return tabla.Rows.Count == 0 ? 0 : ToInt(tabla.Rows[0]["total"]);
        }

        /// <summary>
        /// Gives lines without nro the position they hold in detail-id order. nro values already
        /// set are kept, so rows with nro NULL, 5 and NULL end up with 1, 5 and 3.
        /// </summary>
        private static void AsignarNroSecuencialHonorarios(DB_access db, int empresa, int idImportador)
        {
            DataTable tabla = db.Query("SELECT id_importador_detalle, nro FROM importador_excel_detalle WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador) + " ORDER BY id_importador_detalle");
            int siguiente = 0;
            foreach (DataRow fila in tabla.Rows)
            {
                siguiente++;
                if (fila["nro"] != DBNull.Value) continue;
                db.Update("UPDATE importador_excel_detalle SET nro=" + SqlNumero(siguiente) + " WHERE empresa=" + SqlNumero(empresa) + " AND id_importador=" + SqlNumero(idImportador) + " AND id_importador_detalle=" + SqlNumero(ToInt(fila["id_importador_detalle"])));
            }
        }

        /// <summary>
        /// Returns one more than the highest value in the column across the whole table, or 1 when
        /// the table is empty. The callers run it inside their transaction.
        /// </summary>
        private static int SiguienteId(DB_access db, string tabla, string campo)
        {
            DataTable tabla2 = db.Query("SELECT MAX([" + campo + "]) AS ultimo FROM [" + tabla + "]");
            if (tabla2.Rows.Count == 0 || tabla2.Rows[0][0] == DBNull.Value) return 1;
            return ToInt(tabla2.Rows[0][0]) + 1;
        }

        /// <summary>
        /// Recovers the document type from a raw line by taking the first candidate that is a 1 to
        /// 3 digit number; an empty string means no candidate matched.
        /// </summary>
        private static string ObtenerTipoDocumentoSii(string linea)
        {
            List<string> columnas = SepararCsv(linea ?? string.Empty);
            // Con una primera columna vacía el tipo está en la tercera posición;
            // en caso contrario se busca en la segunda y luego en la tercera.
            if (columnas.Count > 2 && string.IsNullOrWhiteSpace(columnas[0]) && EsNumeroTipoDocumentoSii(columnas[2]))
                return columnas[2].Trim();
            if (columnas.Count > 1 && EsNumeroTipoDocumentoSii(columnas[1])) return columnas[1].Trim();
            if (columnas.Count > 2 && EsNumeroTipoDocumentoSii(columnas[2])) return columnas[2].Trim();
            return string.Empty;
        }

        /// <summary>
        /// NumberStyles.None accepts digits only, with no sign or separators, and the length limit
        /// keeps longer numbers such as folios from being taken as types.
        /// </summary>
        private static bool EsNumeroTipoDocumentoSii(string valor)
        {
            int numero;
            string texto = (valor ?? string.Empty).Trim();
            return texto.Length > 0 && texto.Length <= 3 && int.TryParse(texto, NumberStyles.None, CultureInfo.InvariantCulture, out numero);
        }

        /// <summary>
        /// Returns true only for the eight listed codes after trimming; null, empty or any other
        /// value gives false.
        /// </summary>
        private static bool EsTipoDocumentoVentaExento(string tipoDocumento)
        {
            switch ((tipoDocumento ?? string.Empty).Trim())
            {
                case "32":
                case "34":
                case "41":
                case "101":
                case "102":
                case "110":
                case "111":
                case "112":
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Builds the sales document key; a line missing RUT, type or folio gets 'DETALLE|id' and
        /// stays a document on its own.
        /// </summary>
        private static string CrearClaveDocumentoVenta(string rut, string tipoDocumento, string folio, int idDetalle)
        {
            if (string.IsNullOrWhiteSpace(rut) || string.IsNullOrWhiteSpace(tipoDocumento) || string.IsNullOrWhiteSpace(folio))
                return "DETALLE|" + idDetalle.ToString(CultureInfo.InvariantCulture);
            return Normalizar(rut) + "|" + Normalizar(tipoDocumento) + "|" + Normalizar(folio);
        }

        private static string CrearClaveDocumentoCompra(string rut, string tipoDocumento, string folio, int idDetalle)
        {
            // Las líneas sin RUT o tipo SII no pueden agruparse de forma segura. Cada línea
            // conserva su identificador real de detalle para que la asignación sea exacta.
            if (string.IsNullOrWhiteSpace(rut) || string.IsNullOrWhiteSpace(tipoDocumento) || string.IsNullOrWhiteSpace(folio))
                return "DETALLE|" + idDetalle.ToString(CultureInfo.InvariantCulture);
            return Normalizar(rut) + "|" + Normalizar(tipoDocumento) + "|" + Normalizar(folio);
        }
        /// <summary>
        /// Picks a value by priority: exactly one value found on the lines, then the non-blank
        /// auxiliary plan value, then the default, or empty when the default is null. With two or
        /// more line values it falls through to the plan or default.
        /// </summary>
        private static string ObtenerValorConfigurado(HashSet<string> valoresDetalle, string valorAuxiliar, string valorDefecto)
        {
            if (valoresDetalle.Count == 1)
                return valoresDetalle.First();
            if (!string.IsNullOrWhiteSpace(valorAuxiliar))
                return valorAuxiliar;
            return valorDefecto ?? string.Empty;
        }

        /// <summary>
        /// Parses an amount with es-CL rules first, where '.' groups thousands and ',' is the
        /// decimal mark: '1.234' gives 1234 and '1,5' gives 1.5. Invariant rules are tried next,
        /// and unreadable text gives 0. Dollar signs and non-breaking spaces are removed
        /// beforehand.
        /// </summary>
        private static decimal ParseImporte(string valor)
        {
            string numero = (valor ?? string.Empty)
                .Replace("$", string.Empty)
                .Replace("\u00A0", string.Empty)
                .Trim();
            decimal resultado;
            if (decimal.TryParse(numero, NumberStyles.Number, CultureInfo.GetCultureInfo("es-CL"), out resultado))
                return resultado;
            return decimal.TryParse(numero, NumberStyles.Number, CultureInfo.InvariantCulture, out resultado) ? resultado : 0m;
        }

        /// <summary>
        /// Quotes text for SQL by doubling single quotes; null becomes the literal NULL.
        /// </summary>
        private static string SqlTexto(string valor)
        {
            if (valor == null) return "NULL";
            return "'" + valor.Replace("'", "''") + "'";
        }

        private static string SqlNumero(int valor)
        {
            return valor.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Formats a date-time as the #MM/dd/yyyy HH:mm:ss# literal of Access SQL, using invariant
        /// digits so the current culture does not change the text.
        /// </summary>
        private static string SqlFecha(DateTime valor)
        {
            return "#" + valor.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "#";
        }

        /// <summary>
        /// Converts a value to SQL text by type: NULL for null or DBNull, a date literal, quoted
        /// text, True or False for booleans, and invariant formatting for numbers. Any other type
        /// is quoted as text.
        /// </summary>
        private static string SqlValor(object valor)
        {
            if (valor == null || valor == DBNull.Value) return "NULL";
            if (valor is DateTime) return SqlFecha((DateTime)valor);
            if (valor is string || valor is char) return SqlTexto(Convert.ToString(valor, CultureInfo.InvariantCulture));
            if (valor is bool) return ((bool)valor) ? "True" : "False";
            if (valor is IFormattable) return ((IFormattable)valor).ToString(null, CultureInfo.InvariantCulture);
            return SqlTexto(Convert.ToString(valor, CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Reads the file line by line as UTF-8, letting a byte-order mark pick the encoding, and
        /// sanitizes every line.
        /// </summary>
        private static List<FilaCsv> LeerCsv(string ruta)
        {
            List<FilaCsv> filas = new List<FilaCsv>();
            using (StreamReader reader = new StreamReader(ruta, Encoding.UTF8, true))
            {
                string linea;
                while ((linea = reader.ReadLine()) != null) filas.Add(CrearFilaCsvNormalizada(linea));
            }
            return filas;
        }

        /// <summary>
        /// Splits and sanitizes a line. Original is rebuilt from the cleaned values joined with
        /// ';', so quotes are gone and that cleaned text is what gets stored and compared.
        /// </summary>
        private static FilaCsv CrearFilaCsvNormalizada(string linea)
        {
            List<string> valores = SepararCsv(linea).Select(SanitizarTextoArchivo).ToList();
            return new FilaCsv
            {
                Original = string.Join(";", valores),
                Valores = valores
            };
        }

        /// <summary>
        /// Reduces a CSV value to printable ASCII while keeping ñ and Ñ. '&amp;' becomes 'y',
        /// whitespace becomes a space, accents are stripped and quotes, '&lt;' and '&gt;' are
        /// dropped; 'Ángulo &amp; Cía' becomes 'Angulo y Cia'.
        /// </summary>
        private static string SanitizarTextoArchivo(string valor)
        {
            StringBuilder resultado = new StringBuilder();
            string texto = valor ?? string.Empty;
            for (int i = 0; i < texto.Length; i++)
            {
                char caracter = texto[i];
                if (caracter == '&')
                {
                    // El ampersand se reemplaza por la letra "y".
                    resultado.Append('y');
                    continue;
                }
                if (caracter == '\u00F1' || caracter == '\u00D1' || char.IsWhiteSpace(caracter))
                {
                    resultado.Append(caracter == '\u00F1' || caracter == '\u00D1' ? caracter : ' ');
                    continue;
                }
                // Surrogate halves are dropped, so characters outside the basic plane disappear
                // entirely.
                if (char.IsSurrogate(caracter)) continue;

                // Separa la letra de sus marcas combinadas y conserva la letra base.
                string normalizado = caracter.ToString().Normalize(NormalizationForm.FormD);
                foreach (char parte in normalizado)
                {
                    if (CharUnicodeInfo.GetUnicodeCategory(parte) == UnicodeCategory.NonSpacingMark) continue;
                    // Se descartan los caracteres fuera del ASCII imprimible,
                    // las comillas y los signos < y >.
                    if (parte < 32 || parte > 126 || parte == 39 || parte == 34 || parte == 60 || parte == 62) continue;
                    resultado.Append(parte);
                }
            }
            return resultado.ToString();
        }

        /// <summary>
        /// Splits on ';' outside double quotes; a doubled quote inside quotes yields one literal
        /// quote. 'a;"b;c";d' gives a, b;c and d, and an empty line gives one empty value.
        /// </summary>
        private static List<string> SepararCsv(string linea)
        {
            List<string> columnas = new List<string>();
            StringBuilder actual = new StringBuilder();
            bool entreComillas = false;
            for (int i = 0; i < linea.Length; i++)
            {
                char c = linea[i];
                if (c == '"')
                {
                    if (entreComillas && i + 1 < linea.Length && linea[i + 1] == '"')
                    {
                        actual.Append('"');
                        i++;
                    }
                    else entreComillas = !entreComillas;
                }
                else if (c == ';' && !entreComillas)
                {
                    columnas.Add(actual.ToString());
                    actual.Clear();
                }
                else actual.Append(c);
            }
            columnas.Add(actual.ToString());
            return columnas;
        }

        /// <summary>
        /// Returns the trimmed value under the first header, scanning left to right, whose
        /// normalized name is listed, or an empty string. Columns past the end of the row are never
        /// read.
        /// </summary>
        private static string Buscar(List<string> encabezados, List<string> valores, params string[] nombres)
        {
            for (int i = 0; i < encabezados.Count && i < valores.Count; i++)
            {
                string columna = Normalizar(encabezados[i]);
                if (nombres.Contains(columna)) return valores[i].Trim();
            }
            return string.Empty;
        }

        /// <summary>
        /// Keeps only letters and digits, lower-cased invariantly, after removing accent marks;
        /// 'Nro. Boleta' becomes 'nroboleta' and null becomes an empty string.
        /// </summary>
        private static string Normalizar(string valor)
        {
            string texto = (valor ?? string.Empty).Normalize(NormalizationForm.FormD);
            StringBuilder sb = new StringBuilder();
            foreach (char c in texto)
            {
                if (CharUnicodeInfo.GetUnicodeCategory(c) == UnicodeCategory.NonSpacingMark) continue;
                if (char.IsLetterOrDigit(c)) sb.Append(char.ToLowerInvariant(c));
            }
            return sb.ToString();
        }

        /// <summary>
        /// Reads the plan's flag as false for empty, '0', 'N', 'NO' or 'FALSE' in any case, and as
        /// true for anything else, such as '1' or 'S'.
        /// </summary>
        private static bool RequiereAuxiliar(object valor)
        {
            string texto = ToText(valor).Trim();
            return !string.IsNullOrEmpty(texto) &&
                   !string.Equals(texto, "0", StringComparison.OrdinalIgnoreCase) &&
                   !string.Equals(texto, "N", StringComparison.OrdinalIgnoreCase) &&
                   !string.Equals(texto, "NO", StringComparison.OrdinalIgnoreCase) &&
                   !string.Equals(texto, "FALSE", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Parses with the current culture; text that is not an integer gives DBNull so the column
        /// is stored as NULL.
        /// </summary>
        private static object ToNullableInt(string value)
        {
            int numero;
            return int.TryParse(value, out numero) ? (object)numero : DBNull.Value;
        }

        /// <summary>
        /// Returns an empty string for null and cuts longer text to the given length without adding
        /// a marker.
        /// </summary>
        private static string Truncar(string value, int length)
        {
            if (string.IsNullOrEmpty(value)) return value ?? string.Empty;
            return value.Length <= length ? value : value.Substring(0, length);
        }

        /// <summary>
        /// Returns 0 for null, DBNull or text that is not an integer, so missing counts read as
        /// zero.
        /// </summary>
        private static int ToInt(object value)
        {
            int numero;
            return value != null && value != DBNull.Value && int.TryParse(Convert.ToString(value), out numero) ? numero : 0;
        }

        private static string ToText(object value)
        {
            return value == null || value == DBNull.Value ? string.Empty : Convert.ToString(value);
        }

        /// <summary>
        /// Shows a parsable value as dd/MM/yyyy HH:mm and otherwise returns the raw text; null and
        /// DBNull give an empty string.
        /// </summary>
        private static string ToDate(object value)
        {
            if (value == null || value == DBNull.Value) return string.Empty;
            DateTime valor;
            return DateTime.TryParse(Convert.ToString(value), out valor) ? valor.ToString("dd/MM/yyyy HH:mm") : Convert.ToString(value);
        }

        /// <summary>
        /// Keeps DateTime values as they are, parses other values with the current culture, and
        /// returns null when that fails.
        /// </summary>
        private static DateTime? ToNullableDateTime(object value)
        {
            if (value == null || value == DBNull.Value) return null;
            if (value is DateTime) return (DateTime)value;
            DateTime valor;
            return DateTime.TryParse(Convert.ToString(value), CultureInfo.CurrentCulture, DateTimeStyles.None, out valor) ? (DateTime?)valor : null;
        }

        /// <summary>
        /// A CSV line as sanitized values plus the ';'-joined text rebuilt from them;
        /// AplicarReglaImpuestoSinDerechoCredito changes both together.
        /// </summary>
        private sealed class FilaCsv
        {
            public string Original { get; set; }
            public List<string> Valores { get; set; }
        }

        /// <summary>
        /// Parsed view of one line: the fields found through the headers and the ClaveDocumento
        /// used to match it against stored lines.
        /// </summary>
        private sealed class ImportacionFila
        {
            public string LineaOriginal { get; set; }
            public List<string> Valores { get; set; }
            public string Rut { get; set; }
            public string TipoDocumento { get; set; }
            public string Folio { get; set; }
            public string Fecha { get; set; }
            public string Monto { get; set; }
            public string RazonSocial { get; set; }
            public string Numero { get; set; }
            public string ClaveDocumento { get; set; }
        }

        /// <summary>
        /// A stored detail row re-parsed for matching, with its id and current upload mark, which
        /// decides the mark after a correction.
        /// </summary>
        private sealed class DetalleExistente
        {
            public int IdDetalle { get; set; }
            public string Subida { get; set; }
            public ImportacionFila Fila { get; set; }
        }
    }
}
