/*
 * Keeps one scheduled download task per server, database and company in a central database that
 * uses Access-style SQL, plus a log of run attempts for each task. Every public method opens its
 * own connection through CrearConexionCentral, calls AsegurarTablas so both tables exist before
 * any query, and disposes the connection when it finishes. GuardarTarea and EliminarTarea wrap
 * their writes in a transaction, while the other methods run single statements. To record an
 * attempt, a caller takes the id returned by RegistrarInicioIntento and passes it to
 * FinalizarIntento. Several methods call LimpiarLogAntiguo, so log rows older than thirty days are
 * removed during ordinary reads and writes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

namespace evteRen
{
    /// <summary>
    /// Holds no fields, so each call stands alone and all state lives in the two tables.
    /// </summary>
    public sealed class TareasDescargaRepository
    {
        /// <summary>
        /// Looks up the task for one server, database and company. When there is none, it returns
        /// Existe=false with a default time of 09:00. Otherwise it turns the stored DATETIME into
        /// HH:mm text and the S/N flag into a bool.
        /// </summary>
        public TareaDescargaItem ObtenerTarea(string servidor, string baseDatos, int empresa)
        {
            using (DB_access db = CrearConexionCentral())
            {
                db.Open();
                AsegurarTablas(db);
                string sql = "SELECT id_tarea, activa, hora_ejecucion FROM tarea_descarga " +
                             "WHERE servidor=" + SqlTexto(servidor) +
                             " AND [base]=" + SqlTexto(baseDatos) +
                             " AND empresa=" + empresa.ToString(CultureInfo.InvariantCulture);
                DataTable table = db.Query(sql);
                if (table.Rows.Count == 0)
                {
                    return new TareaDescargaItem { Existe = false, Activa = false, HoraEjecucion = "09:00" };
                }

                DataRow row = table.Rows[0];
                // If the stored value cannot be read back, ToDateTime falls back to 09:00, the
                // same as the default for a missing task.
                DateTime hora = ToDateTime(row["hora_ejecucion"]);
                // Any value other than S, ignoring case and surrounding spaces, counts as
                // inactive.
                return new TareaDescargaItem
                {
                    IdTarea = ToInt(row["id_tarea"]),
                    Existe = true,
                    Activa = string.Equals(ToText(row["activa"]).Trim(), "S", StringComparison.OrdinalIgnoreCase),
                    HoraEjecucion = hora.ToString("HH:mm", CultureInfo.InvariantCulture)
                };
            }
        }

        /// <summary>
        /// Validates the time, then inserts or updates the single row for this site and company,
        /// and returns that row's id.
        /// </summary>
        public int GuardarTarea(string servidor, string baseDatos, int empresa, string horaEjecucion, bool activa)
        {
            TimeSpan hora;
            // For example, "07:45" parses to 7 h 45 min. Text that does not match the pattern
            // throws before any connection is opened.
            if (!TimeSpan.TryParseExact(horaEjecucion, "hh\\:mm", CultureInfo.InvariantCulture, out hora))
            {
                throw new ArgumentException("La hora debe tener formato HH:mm.", "horaEjecucion");
            }

            using (DB_access db = CrearConexionCentral())
            {
                db.Open();
                AsegurarTablas(db);
                db.BeginTrans();
                try
                {
                    // The same filter drives the existence check, the update and the final id
                    // lookup. The unique index on these three columns limits it to one row.
                    string where = "servidor=" + SqlTexto(servidor) +
                                   " AND [base]=" + SqlTexto(baseDatos) +
                                   " AND empresa=" + empresa.ToString(CultureInfo.InvariantCulture);
                    DataTable existente = db.Query("SELECT id_tarea FROM tarea_descarga WHERE " + where);
                    // Only the time matters, so it is pinned to 1 January 2000 to fill the NOT
                    // NULL DATETIME column: "07:45" becomes #01/01/2000 07:45:00#.
                    string hora_sql = SqlFecha(new DateTime(2000, 1, 1).Add(hora));
                    string activa_sql = activa ? "'S'" : "'N'";

                    if (existente.Rows.Count == 0)
                    {
                        db.Update("INSERT INTO tarea_descarga (empresa, servidor, [base], hora_ejecucion, activa) " +
                                               "VALUES (" + empresa.ToString(CultureInfo.InvariantCulture) + "," +
                                               SqlTexto(servidor) + "," + SqlTexto(baseDatos) + "," +
                                               hora_sql + "," + activa_sql + ")");
                    }
                    else
                    {
                        db.Update("UPDATE tarea_descarga SET hora_ejecucion=" + hora_sql + ", activa=" + activa_sql + " WHERE " + where);
                    }

                    // Reading the row again with the same filter gives the id in both branches,
                    // including the new autonumber after an insert.
                    DataTable resultante = db.Query("SELECT id_tarea FROM tarea_descarga WHERE " + where);
                    int idTarea = ToInt(resultante.Rows[0]["id_tarea"]);
                    // Pruning runs inside the transaction, so any failure before Commit undoes it
                    // along with the rest.
                    LimpiarLogAntiguo(db);
                    db.Commit();
                    return idTarea;
                }
                catch
                {
                    // Undoes the insert or update and the pruning, then rethrows the original
                    // exception.
                    db.RollBack();
                    throw;
                }
            }
        }

        /// <summary>
        /// Lists every task for one server and database, ordered by company, and adds each task's
        /// newest log entry. Tasks with no log get empty strings for the last date, state and
        /// detail.
        /// </summary>
        public List<TareaDescargaItem> ListarTareas(string servidor, string baseDatos)
        {
            using (DB_access db = CrearConexionCentral())
            {
                db.Open();
                AsegurarTablas(db);
                string sql = "SELECT id_tarea, empresa, activa, hora_ejecucion FROM tarea_descarga " +
                             "WHERE servidor=" + SqlTexto(servidor) +
                             " AND [base]=" + SqlTexto(baseDatos) +
                             " ORDER BY empresa";
                DataTable table = db.Query(sql);
                List<TareaDescargaItem> lista = new List<TareaDescargaItem>();
                foreach (DataRow row in table.Rows)
                {
                    int idTarea = ToInt(row["id_tarea"]);
                    DateTime hora = ToDateTime(row["hora_ejecucion"]);
                    // Runs one extra query per task on the same open connection, so N tasks mean
                    // N+1 queries.
                    TareaDescargaLogItem ultimoLog = ObtenerUltimoLog(db, idTarea);
                    lista.Add(new TareaDescargaItem
                    {
                        IdTarea = idTarea,
                        IdEmpresa = ToInt(row["empresa"]),
                        Existe = true,
                        Activa = string.Equals(ToText(row["activa"]).Trim(), "S", StringComparison.OrdinalIgnoreCase),
                        HoraEjecucion = hora.ToString("HH:mm", CultureInfo.InvariantCulture),
                        UltimaFecha = ultimoLog == null ? string.Empty : ultimoLog.FechaInicio,
                        UltimoEstado = ultimoLog == null ? string.Empty : ultimoLog.Estado,
                        UltimoDetalle = ultimoLog == null ? string.Empty : ultimoLog.Detalle
                    });
                }
                // Pruning comes after the rows above have been read, so this call's result is
                // built before old entries are removed.
                LimpiarLogAntiguo(db);
                return lista;
            }
        }

        /// <summary>
        /// Sets the S/N flag by id alone, without a transaction. This method does not check how
        /// many rows the update changed.
        /// </summary>
        public void CambiarEstado(int idTarea, bool activa)
        {
            using (DB_access db = CrearConexionCentral())
            {
                db.Open();
                AsegurarTablas(db);
                db.Update("UPDATE tarea_descarga SET activa=" + (activa ? "'S'" : "'N'") +
                                       " WHERE id_tarea=" + idTarea.ToString(CultureInfo.InvariantCulture));
            }
        }

        /// <summary>
        /// Removes a task together with all of its log rows.
        /// </summary>
        public void EliminarTarea(int idTarea)
        {
            using (DB_access db = CrearConexionCentral())
            {
                db.Open();
                AsegurarTablas(db);
                db.BeginTrans();
                try
                {
                    // The schema has no foreign key, so log rows must be deleted explicitly. The
                    // transaction ensures that either both deletes take effect or neither does.
                    db.Update("DELETE FROM tarea_descarga_log WHERE id_tarea=" + idTarea.ToString(CultureInfo.InvariantCulture));
                    db.Update("DELETE FROM tarea_descarga WHERE id_tarea=" + idTarea.ToString(CultureInfo.InvariantCulture));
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
        /// Returns null when the task has no log, and ListarTareas turns that into empty strings.
        /// Sorting by start time descending and taking the first row gives the most recent attempt.
        /// A null end time, as on an attempt still marked INICIADO, becomes an empty string.
        /// </summary>
        private static TareaDescargaLogItem ObtenerUltimoLog(DB_access db, int idTarea)
        {
            DataTable table = db.Query("SELECT TOP 1 fecha_inicio, fecha_fin, intento, estado, detalle " +
                                     "FROM tarea_descarga_log WHERE id_tarea=" + idTarea.ToString(CultureInfo.InvariantCulture) +
                                     " ORDER BY fecha_inicio DESC");
            if (table.Rows.Count == 0) return null;
            DataRow row = table.Rows[0];
            DateTime? inicio = ToNullableDateTime(row["fecha_inicio"]);
            DateTime? fin = ToNullableDateTime(row["fecha_fin"]);
            return new TareaDescargaLogItem
            {
                FechaInicio = inicio == null ? string.Empty : inicio.Value.ToString("dd-MM-yyyy HH:mm:ss", CultureInfo.InvariantCulture),
                FechaFin = fin == null ? string.Empty : fin.Value.ToString("dd-MM-yyyy HH:mm:ss", CultureInfo.InvariantCulture),
                Intento = ToInt(row["intento"]),
                Estado = ToText(row["estado"]),
                Detalle = ToText(row["detalle"])
            };
        }

        /// <summary>
        /// Returns at most the 100 newest log entries, with dates formatted day first, as in
        /// ObtenerUltimoLog. Pruning runs first, so entries older than the cut-off are never
        /// listed.
        /// </summary>
        public List<TareaDescargaLogItem> ListarLog(int idTarea)
        {
            using (DB_access db = CrearConexionCentral())
            {
                db.Open();
                AsegurarTablas(db);
                LimpiarLogAntiguo(db);
                string sql = "SELECT TOP 100 fecha_inicio, fecha_fin, intento, estado, detalle " +
                             "FROM tarea_descarga_log WHERE id_tarea=" + idTarea.ToString(CultureInfo.InvariantCulture) +
                             " ORDER BY fecha_inicio DESC";
                DataTable table = db.Query(sql);
                List<TareaDescargaLogItem> lista = new List<TareaDescargaLogItem>();
                foreach (DataRow row in table.Rows)
                {
                    DateTime? inicio = ToNullableDateTime(row["fecha_inicio"]);
                    DateTime? fin = ToNullableDateTime(row["fecha_fin"]);
                    lista.Add(new TareaDescargaLogItem
                    {
                        FechaInicio = inicio == null ? string.Empty : inicio.Value.ToString("dd-MM-yyyy HH:mm:ss", CultureInfo.InvariantCulture),
                        FechaFin = fin == null ? string.Empty : fin.Value.ToString("dd-MM-yyyy HH:mm:ss", CultureInfo.InvariantCulture),
                        Intento = ToInt(row["intento"]),
                        Estado = ToText(row["estado"]),
                        Detalle = ToText(row["detalle"])
                    });
                }
                return lista;
            }
        }

        /// <summary>
        /// Opens a log entry with state INICIADO, a start time from the database clock via Now()
        /// and no end time. It returns the new id for FinalizarIntento.
        /// </summary>
        public int RegistrarInicioIntento(int idTarea, int intento, string detalle)
        {
            using (DB_access db = CrearConexionCentral())
            {
                db.Open();
                AsegurarTablas(db);
                LimpiarLogAntiguo(db);
                db.Update("INSERT INTO tarea_descarga_log (id_tarea, fecha_inicio, fecha_fin, intento, estado, detalle) " +
                                       "VALUES (" + idTarea.ToString(CultureInfo.InvariantCulture) + ",Now(),NULL," +
                                       intento.ToString(CultureInfo.InvariantCulture) + ",'INICIADO'," + SqlTexto(detalle) + ")");
                // @@IDENTITY reports the autonumber from the last insert on this connection, so it
                // must run on the same open db right after the INSERT. The result goes through
                // ToInt, which yields 0 if the value cannot be read.
                DataTable ident = db.Query("SELECT @@IDENTITY AS id_log");
                return ToInt(ident.Rows[0]["id_log"]);
            }
        }

        /// <summary>
        /// Closes an entry created by RegistrarInicioIntento: it stamps the end time and replaces
        /// the state and detail. An unknown idLog matches no row, and this method does not check
        /// for that.
        /// </summary>
        public void FinalizarIntento(int idLog, string estado, string detalle)
        {
            using (DB_access db = CrearConexionCentral())
            {
                db.Open();
                AsegurarTablas(db);
                db.Update("UPDATE tarea_descarga_log SET fecha_fin=Now(), estado=" + SqlTexto(estado) +
                                       ", detalle=" + SqlTexto(detalle) + " WHERE id_log=" + idLog.ToString(CultureInfo.InvariantCulture));
                LimpiarLogAntiguo(db);
            }
        }

        /// <summary>
        /// Each public method gets a fresh wrapper around the central importer connection and
        /// disposes of it with using.
        /// </summary>
        private static DB_access CrearConexionCentral()
        {
            return new DB_access(DB_access.CrearConexionImportadorCentral());
        }

        /// <summary>
        /// Creates each table only when it is missing, so the first call on a new database builds
        /// the schema and later calls skip this step. COUNTER gives autonumber ids. The unique
        /// index allows at most one task per server, base and company, which GuardarTarea and
        /// ObtenerTarea rely on.
        /// </summary>
        private static void AsegurarTablas(DB_access db)
        {
            if (!db.TableExists("tarea_descarga"))
            {
                db.Update("CREATE TABLE tarea_descarga (" +
                                       "id_tarea COUNTER CONSTRAINT PK_tarea_descarga PRIMARY KEY," +
                                       "empresa LONG NOT NULL," +
                                       "servidor TEXT(100) NOT NULL," +
                                       "[base] TEXT(100) NOT NULL," +
                                       "hora_ejecucion DATETIME NOT NULL," +
                                       "activa TEXT(1) NOT NULL)");
                db.Update("CREATE UNIQUE INDEX UX_tarea_descarga_sitio_empresa ON tarea_descarga (servidor, [base], empresa)");
            }

            if (!db.TableExists("tarea_descarga_log"))
            {
                db.Update("CREATE TABLE tarea_descarga_log (" +
                                       "id_log COUNTER CONSTRAINT PK_tarea_descarga_log PRIMARY KEY," +
                                       "id_tarea LONG NOT NULL," +
                                       "fecha_inicio DATETIME," +
                                       "fecha_fin DATETIME," +
                                       "intento SHORT NOT NULL," +
                                       "estado TEXT(12)," +
                                       "detalle MEMO)");
                // Speeds up the per-task lookups, sorts and deletes on the log, all of which
                // filter by id_tarea.
                db.Update("CREATE INDEX IX_tarea_descarga_log_tarea ON tarea_descarga_log (id_tarea)");
            }
        }

        /// <summary>
        /// The cut-off is midnight thirty days back, not now minus thirty days. Whatever hour it
        /// runs on day D, rows started before 00:00 of D-30 are deleted and rows from later on D-30
        /// stay. Rows with a NULL start time never match the comparison and are kept.
        /// </summary>
        private static void LimpiarLogAntiguo(DB_access db)
        {
            DateTime limite = DateTime.Now.Date.AddDays(-30);
            db.Update("DELETE FROM tarea_descarga_log WHERE fecha_inicio < " + SqlFecha(limite));
        }

        /// <summary>
        /// Quotes text for SQL by doubling single quotes, and null becomes an empty literal. For
        /// example, it's becomes 'it''s'.
        /// </summary>
        private static string SqlTexto(string valor)
        {
            return "'" + (valor ?? string.Empty).Replace("'", "''") + "'";
        }

        /// <summary>
        /// Builds a #...# date literal in month-first order with the invariant culture, so the text
        /// does not depend on the machine's culture. For example, 07:45 on 1 January 2000 becomes
        /// #01/01/2000 07:45:00#.
        /// </summary>
        private static string SqlFecha(DateTime fecha)
        {
            return "#" + fecha.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "#";
        }

        /// <summary>
        /// Null and DBNull both become an empty string, which the other converters then treat as
        /// unparsable.
        /// </summary>
        private static string ToText(object valor)
        {
            return valor == null || valor == DBNull.Value ? string.Empty : Convert.ToString(valor, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Anything missing or not a plain integer becomes 0 rather than throwing.
        /// </summary>
        private static int ToInt(object valor)
        {
            int resultado;
            return int.TryParse(ToText(valor), NumberStyles.Integer, CultureInfo.InvariantCulture, out resultado) ? resultado : 0;
        }

        /// <summary>
        /// Converts the value to invariant text and parses it back. A NULL or unreadable value
        /// falls back to 1 January 2000 09:00, so a broken time shows as 09:00.
        /// </summary>
        private static DateTime ToDateTime(object valor)
        {
            DateTime resultado;
            return DateTime.TryParse(ToText(valor), CultureInfo.InvariantCulture, DateTimeStyles.None, out resultado) ? resultado : new DateTime(2000, 1, 1, 9, 0, 0);
        }

        /// <summary>
        /// Unlike ToDateTime, a missing or unreadable value gives null instead of a default, which
        /// callers turn into an empty string.
        /// </summary>
        private static DateTime? ToNullableDateTime(object valor)
        {
            if (valor == null || valor == DBNull.Value) return null;
            DateTime resultado;
            return DateTime.TryParse(ToText(valor), CultureInfo.InvariantCulture, DateTimeStyles.None, out resultado) ? resultado : (DateTime?)null;
        }
    }
}
