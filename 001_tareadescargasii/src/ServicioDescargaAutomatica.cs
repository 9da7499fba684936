/*
 * Polls the central task table every 15 seconds and queues each active task whose configured HH:mm
 * equals the current minute, provided the attempt log shows no start at that minute today. A
 * single background worker drains the queue. For each task it loads the company's RUT, portal
 * password and client number, signs in to the tax portal once, then downloads and imports the five
 * books for each period of the day, trying each book up to three times. _lock guards the queue,
 * the set of queued ids and the three flags. _colaTerminada is signaled whenever no worker is
 * running, and Detener waits on it. Outcomes go to the attempt log, and also to the per-period
 * status when a book ends with no data or with errors.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;

namespace tarea_descarga_sii
{
    internal sealed class ServicioDescargaAutomatica : IDisposable
    {
        /// <summary>
        /// Guards _colaTareas, _tareasEnCola, _timer, _detener, _revisando and _procesandoCola;
        /// every read or write of these takes this lock.
        /// </summary>
        private readonly object _lock = new object();
        private readonly Queue<TareaProgramada> _colaTareas = new Queue<TareaProgramada>();
        /// <summary>
        /// Ids that are queued or running. A 15-second timer ticks up to four times inside one
        /// HH:mm minute, and this set keeps those ticks from queuing the same task twice.
        /// </summary>
        private readonly HashSet<int> _tareasEnCola = new HashSet<int>();
        /// <summary>
        /// Starts signaled because no worker exists yet. It is reset under _lock when a worker is
        /// started and set by the worker as it exits, so a wait on it blocks only while a worker
        /// runs.
        /// </summary>
        private readonly ManualResetEvent _colaTerminada = new ManualResetEvent(true);
        private System.Timers.Timer _timer;
        /// <summary>
        /// Set only by Detener. Checked before queuing, before taking each task, and before each
        /// book and each attempt, so a stop ends work at the next such point.
        /// </summary>
        private bool _detener;
        /// <summary>
        /// True while one check of the schedule is running; overlapping timer ticks are dropped
        /// instead of querying the database twice.
        /// </summary>
        private bool _revisando;
        /// <summary>
        /// True from the moment a worker is started until it exits; ensures at most one worker
        /// drains the queue.
        /// </summary>
        private bool _procesandoCola;

        /// <summary>
        /// Order in which books are processed within each period; also the set marked as failed
        /// when sign-in fails.
        /// </summary>
        private static readonly string[] Libros = { "COMPRAS", "VENTAS", "BOLETA", "PAGO_ELEC", "RETENCION" };
        private const int MaximoIntentosPorLibro = 3;

        /// <summary>
        /// Creates an auto-resetting 15-second timer, giving each minute about four chances to
        /// match a task's HH:mm. It then runs a check at once instead of waiting for the first
        /// tick.
        /// </summary>
        public void Iniciar()
        {
            lock (_lock)
            {
                _detener = false;
                _timer = new System.Timers.Timer(15000);
                _timer.AutoReset = true;
                _timer.Elapsed += Timer_Elapsed;
                _timer.Start();
            }

            RevisarTareasProgramadas();
        }

        public void Detener()
        {
            Detener(Timeout.Infinite);
        }

        /// <summary>
        /// Sets the stop flag and disposes the timer under the lock, then waits outside the lock.
        /// Waiting inside would deadlock, because the worker needs _lock to set _colaTerminada.
        /// Returns false if the worker has not exited within the timeout; with no worker running
        /// the event is already set and this returns true at once.
        /// </summary>
        public bool Detener(int tiempoEsperaMilisegundos)
        {
            lock (_lock)
            {
                _detener = true;
                if (_timer != null)
                {
                    _timer.Stop();
                    _timer.Elapsed -= Timer_Elapsed;
                    _timer.Dispose();
                    _timer = null;
                }
            }

            return _colaTerminada.WaitOne(tiempoEsperaMilisegundos);
        }

        /// <summary>
        /// Blocks with no timeout until the worker exits, and only then releases the event it waits
        /// on.
        /// </summary>
        public void Dispose()
        {
            Detener();
            _colaTerminada.Dispose();
        }

        private void Timer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            RevisarTareasProgramadas();
        }

        /// <summary>
        /// Called from the timer's thread-pool callback and from Iniciar. The flag check and set
        /// happen under the lock so only one check runs at a time. The check runs on a task so the
        /// caller returns immediately; its exceptions are logged, and the flag is cleared in
        /// finally so the next tick can run even after a failure.
        /// </summary>
        private void RevisarTareasProgramadas()
        {
            lock (_lock)
            {
                if (_detener || _revisando) return;
                _revisando = true;
            }

            Task.Factory.StartNew(() =>
            {
                try
                {
                    ProcesarTareasQueCorrespondenAhora();
                }
                catch (Exception ex)
                {
                    evteRen.ErrorLog.Write("Servicio de descargas", "Revisar tareas", ex, null);
                }
                finally
                {
                    lock (_lock) _revisando = false;
                }
            });
        }

        /// <summary>
        /// Compares the current minute as an "HH:mm" string with each task's normalized hour. For
        /// example, a task at "08:30" matches ticks at 08:30:05, :20, :35 and :50. The first tick
        /// queues it. Later ticks skip it because its id is still in _tareasEnCola, or, once it has
        /// finished, because the log already has a start at 08:30.
        /// </summary>
        private void ProcesarTareasQueCorrespondenAhora()
        {
            DateTime ahora = DateTime.Now;
            List<TareaProgramada> tareas = LeerTareasActivas();
            bool iniciarColaTareas = false;

            foreach (TareaProgramada tarea in tareas)
            {
                if (!string.Equals(tarea.HoraEjecucion, ahora.ToString("HH:mm", CultureInfo.InvariantCulture), StringComparison.Ordinal))
                    continue;

                // Cheap in-memory test before the database lookup below.
                lock (_lock)
                {
                    if (_detener || _tareasEnCola.Contains(tarea.IdTarea))
                        continue;
                }

                // Runs outside the lock because it opens a database connection.
                if (YaSeInicioHoy(tarea.IdTarea, ahora))
                    continue;

                // Re-checks under the lock, since a stop or another path may have acted since the
                // first test. Add returning false means the id is already queued.
                lock (_lock)
                {
                    if (_detener || !_tareasEnCola.Add(tarea.IdTarea))
                        continue;

                    // Stamps the minute the task was queued for. The worker re-tests this date and
                    // HH:mm, so a task that waits past midnight is dropped rather than run on the
                    // wrong day.
                    tarea.FechaProgramada = ahora;
                    _colaTareas.Enqueue(tarea);
                    // Only the check that flips _procesandoCola starts a worker. Resetting the
                    // event in the same lock means Detener cannot see it signaled while a worker
                    // is about to start.
                    if (!_procesandoCola)
                    {
                        _procesandoCola = true;
                        _colaTerminada.Reset();
                        iniciarColaTareas = true;
                    }
                }
            }

            if (iniciarColaTareas)
                Task.Factory.StartNew(ProcesarColaTareas);
        }

        /// <summary>
        /// Takes tasks one at a time until the queue is empty or a stop is requested. The exit
        /// clears the queue and the id set, so a stop discards pending tasks, and it signals
        /// _colaTerminada. Because the emptiness test and the flag reset share the lock with
        /// enqueuing, a task added concurrently either gets taken here or makes the enqueuer start
        /// a new worker.
        /// </summary>
        private void ProcesarColaTareas()
        {
            while (true)
            {
                TareaProgramada tarea;
                lock (_lock)
                {
                    if (_detener || _colaTareas.Count == 0)
                    {
                        _colaTareas.Clear();
                        _tareasEnCola.Clear();
                        _procesandoCola = false;
                        _colaTerminada.Set();
                        return;
                    }

                    tarea = _colaTareas.Dequeue();
                }

                try
                {
                    // Skips the task if the day has changed since it was queued, or if the log
                    // already shows a start at its scheduled minute. The continue still runs the
                    // finally below.
                    if (DateTime.Today != tarea.FechaProgramada.Date || YaSeInicioHoy(tarea.IdTarea, tarea.FechaProgramada))
                        continue;

                    EjecutarTarea(tarea, tarea.FechaProgramada);
                }
                catch (Exception ex)
                {
                    evteRen.ErrorLog.Write("Servicio de descargas", "Procesar tarea", ex,
                        "Tarea=" + tarea.IdTarea + "; Empresa=" + tarea.Empresa);
                }
                finally
                {
                    // Releases the id whether the task ran, was skipped or threw.
                    lock (_lock) _tareasEnCola.Remove(tarea.IdTarea);
                }
            }
        }

        /// <summary>
        /// Loads active tasks from the central database. Rows whose hora_ejecucion does not parse
        /// with the invariant culture are skipped. The hour is rewritten as "HH:mm", so "8:30" and
        /// "08:30:00" both become "08:30" and compare equal to DateTime.Now formatted the same way.
        /// </summary>
        private List<TareaProgramada> LeerTareasActivas()
        {
            List<TareaProgramada> tareas = new List<TareaProgramada>();
            using (evteRen.DB_access db = new evteRen.DB_access(evteRen.DB_access.CrearConexionImportadorCentral()))
            {
                db.Open();
                DataTable tabla = db.Query("SELECT id_tarea, empresa, servidor, [base], hora_ejecucion FROM tarea_descarga WHERE activa='S'");
                foreach (DataRow fila in tabla.Rows)
                {
                    DateTime hora;
                    if (!DateTime.TryParse(Convert.ToString(fila["hora_ejecucion"], CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, out hora))
                        continue;

                    tareas.Add(new TareaProgramada
                    {
                        IdTarea = Convert.ToInt32(fila["id_tarea"], CultureInfo.InvariantCulture),
                        Empresa = Convert.ToInt32(fila["empresa"], CultureInfo.InvariantCulture),
                        Servidor = Convert.ToString(fila["servidor"], CultureInfo.InvariantCulture),
                        BaseDatos = Convert.ToString(fila["base"], CultureInfo.InvariantCulture),
                        HoraEjecucion = hora.ToString("HH:mm", CultureInfo.InvariantCulture)
                    });
                }
            }
            return tareas;
        }

        /// <summary>
        /// Asks the log for starts on the scheduled day, using #MM/dd/yyyy# literals over a
        /// half-open range from that day to the next. Only a start in the same HH:mm minute counts.
        /// A row at 08:30:12 blocks an 08:30 task, while a row at 14:00 the same day does not. Null
        /// start times are ignored.
        /// </summary>
        private bool YaSeInicioHoy(int idTarea, DateTime fechaProgramada)
        {
            DateTime inicio = fechaProgramada.Date;
            DateTime fin = inicio.AddDays(1);
            string desde = "#" + inicio.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "#";
            string hasta = "#" + fin.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "#";

            using (evteRen.DB_access db = new evteRen.DB_access(evteRen.DB_access.CrearConexionImportadorCentral()))
            {
                db.Open();
                DataTable tabla = db.Query("SELECT fecha_inicio FROM tarea_descarga_log WHERE id_tarea=" + idTarea.ToString(CultureInfo.InvariantCulture) +
                    " AND fecha_inicio >= " + desde + " AND fecha_inicio < " + hasta);
                string horaProgramada = fechaProgramada.ToString("HH:mm", CultureInfo.InvariantCulture);
                foreach (DataRow fila in tabla.Rows)
                {
                    if (fila["fecha_inicio"] == DBNull.Value)
                        continue;
                    DateTime fechaInicio = Convert.ToDateTime(fila["fecha_inicio"], CultureInfo.InvariantCulture);
                    string horaInicio = fechaInicio.ToString("HH:mm", CultureInfo.InvariantCulture);
                    if (string.Equals(horaInicio, horaProgramada, StringComparison.Ordinal))
                        return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Runs in three phases: prepare the company context, sign in once, then process every
        /// period and book with that single session and token. The first two phases share one
        /// attempt-log row. A failure in either ends the task after logging.
        /// </summary>
        private void EjecutarTarea(TareaProgramada tarea, DateTime ahora)
        {
            evteRen.TareasDescargaRepository registroTareas = new evteRen.TareasDescargaRepository();
            ContextoEmpresa contexto;
            int idInicio = 0;

            try
            {
                // If recording the start itself throws, idInicio stays 0 and the catch closes no
                // log row.
                idInicio = registroTareas.RegistrarInicioIntento(tarea.IdTarea, 1, "Preparando empresa " + tarea.Empresa);
                contexto = PrepararEmpresa(tarea);
            }
            catch (Exception ex)
            {
                if (idInicio > 0)
                    IntentarFinalizarLog(registroTareas, idInicio, "ERROR", ex.Message);
                evteRen.ErrorLog.Write("Servicio de descargas", "Preparar empresa", ex,
                    "Empresa=" + tarea.Empresa + "; Servidor=" + tarea.Servidor + "; Base=" + tarea.BaseDatos);
                return;
            }

            sii_api.SiiLoginResult login = null;
            string token;

            try
            {
                // Sign-in opens a connection to the company's own database with the configured SQL
                // credentials. The finally closes it whether or not the login call throws.
                evteRen.DB cuenta = new evteRen.DB(tarea.Servidor, tarea.BaseDatos,
                    Configuracion("UsuarioSql", "desarrollo"), Configuracion("ClaveSql", ""));
                try
                {
                    cuenta.Open();
                    login = evteRen.sii_sesion.inicio_sesion(cuenta, contexto.Rut, contexto.Dv, contexto.ClaveSii, true, true);
                }
                finally
                {
                    cuenta.Close();
                }

                // An empty token is treated as rejected credentials and routed to the catch below.
                token = ObtenerToken(login);
                if (token.Length == 0)
                    throw new ErrorCredencialesSiiException("No se pudo iniciar sesion en el SII; revise el RUT y la clave SII.");

                registroTareas.FinalizarIntento(idInicio, "OK", "Sesion SII iniciada; se reutilizara para los cinco libros.");
            }
            catch (ErrorCredencialesSiiException ex)
            {
                IntentarFinalizarLog(registroTareas, idInicio, "ERROR", ex.Message);
                evteRen.ErrorLog.Write("Servicio de descargas", "Iniciar sesion SII", ex,
                    "Empresa=" + tarea.Empresa + "; RUT=" + contexto.Rut + "-" + contexto.Dv);
                RegistrarErrorInicioSesion(tarea, contexto, ObtenerPeriodosDelDia(ahora), ex.Message);
                return;
            }
            catch (Exception ex)
            {
                IntentarFinalizarLog(registroTareas, idInicio, "ERROR", ex.Message);
                evteRen.ErrorLog.Write("Servicio de descargas", "Iniciar sesion SII", ex, "Empresa=" + tarea.Empresa);
                RegistrarErrorInicioSesion(tarea, contexto, ObtenerPeriodosDelDia(ahora),
                    "No se pudo establecer una sesion SII: " + ex.Message);
                return;
            }

            // Periods come oldest first, so the previous month is completed before the current
            // one.
            List<int> periodos = ObtenerPeriodosDelDia(ahora);
            foreach (int periodo in periodos)
            {
                foreach (string libro in Libros)
                {
                    if (DetenerSolicitado()) return;
                    ProcesarLibro(registroTareas, tarea, contexto, login, token, libro, periodo);
                }
            }
        }

        /// <summary>
        /// Writes each period-and-book status in its own try, so one failed write does not stop the
        /// rest. A period yyyymm splits into year and month with /100 and %100.
        /// </summary>
        private static void RegistrarErrorInicioSesion(TareaProgramada tarea, ContextoEmpresa contexto, IEnumerable<int> periodos, string detalle)
        {
            foreach (int periodo in periodos)
            {
                foreach (string libro in Libros)
                {
                    try
                    {
                        evteRen.ImportadorAccessRepository repositorio = new evteRen.ImportadorAccessRepository();
                        repositorio.RegistrarEstadoPeriodo(tarea.Empresa, contexto.IdCliente, libro, periodo / 100, periodo % 100,
                            "ERROR CONEXION SII", detalle);
                    }
                    catch (Exception ex)
                    {
                        evteRen.ErrorLog.Write("Servicio de descargas", "Registrar error de credenciales", ex,
                            "Empresa=" + tarea.Empresa + "; Libro=" + libro + "; Periodo=" + periodo);
                    }
                }
            }
        }

        /// <summary>
        /// Reads ruc and clave_sii for the company from its own database. The RUT has dots removed
        /// and is split at the last hyphen into number and check digit, with the digit upper-cased:
        /// "12.345.678-k" gives Rut "12345678" and Dv "K". It then finds the client row for this
        /// server and base in the central database. The flag below is set when the program id is 3
        /// or the client number starts with T.
        /// </summary>
        private ContextoEmpresa PrepararEmpresa(TareaProgramada tarea)
        {
            string usuario = Configuracion("UsuarioSql", "desarrollo");
            string clave = Configuracion("ClaveSql", "");
            string servidorCentral = Configuracion("ServidorCentral", "sql-central.example");
            string baseCentral = Configuracion("BaseCentral", "drasario_prod_drasario");

            string sqlEmpresa = "SELECT ruc, clave_sii FROM admempresa WHERE empresa=" + tarea.Empresa.ToString(CultureInfo.InvariantCulture);
            drasario.Xml empresa = ConsultarSql(tarea.Servidor, tarea.BaseDatos, usuario, clave, sqlEmpresa);
            if (empresa.count() == 0) throw new InvalidOperationException("No se encontro la empresa en admempresa.");

            string ruc = empresa.get("ruc", 0);
            string claveSii = empresa.get("clave_sii", 0);
            string rutLimpio = (ruc ?? string.Empty).Replace(".", "").Trim();
            int guion = rutLimpio.LastIndexOf('-');
            // Rejects a RUT with no hyphen, nothing before it (guion <= 0) or nothing after it
            // (guion >= Length - 1).
            if (guion <= 0 || guion >= rutLimpio.Length - 1)
                throw new InvalidOperationException("El RUT de la empresa no tiene un formato valido.");

            // Only decides which of programs 1 and 3 sorts first; either one still matches the
            // query.
            string prefijo = tarea.BaseDatos.IndexOf("drasario_ter", StringComparison.OrdinalIgnoreCase) >= 0 ? "3" : "1";
            string sqlCliente = "SELECT TOP 1 c.nro_cliente, c.id_programa_web FROM cliente_producto_web c " +
                "INNER JOIN servidor s ON s.servidor=c.servidor " +
                "WHERE s.instancia=" + SqlTexto(tarea.Servidor) + " AND c.base=" + SqlTexto(tarea.BaseDatos) +
                " AND c.id_programa_web IN (1,3) ORDER BY CASE WHEN c.id_programa_web=" + prefijo + " THEN 0 ELSE 1 END";
            drasario.Xml cliente = ConsultarSql(servidorCentral, baseCentral, usuario, clave, sqlCliente);
            if (cliente.count() == 0) throw new InvalidOperationException("No se encontro el numero de cliente asociado al servidor y base SQL.");

            string idCliente = cliente.get("nro_cliente", 0);
            int idPrograma = Convert.ToInt32(cliente.get("id_programa_web", 0), CultureInfo.InvariantCulture);
            // Reached only after both lookups succeed.
            evteRen.DB_access.SeleccionarBaseDatosLocal(tarea.BaseDatos);

            return new ContextoEmpresa
            {
                Rut = rutLimpio.Substring(0, guion),
                Dv = rutLimpio.Substring(guion + 1).ToUpperInvariant(),
                ClaveSii = claveSii,
                IdCliente = idCliente,
                ContabilidadSimplificada = idPrograma == 3 || (idCliente ?? string.Empty).StartsWith("T", StringComparison.OrdinalIgnoreCase)
            };
        }

        /// <summary>
        /// Opens a connection, runs one query and wraps the result. The connection is closed in
        /// finally even if the query throws.
        /// </summary>
        private static drasario.Xml ConsultarSql(string servidor, string baseDatos, string usuario, string clave, string sql)
        {
            evteRen.DB db = new evteRen.DB(servidor, baseDatos, usuario, clave);
            try
            {
                db.Open();
                return new drasario.Xml(db.query_sql(sql));
            }
            finally
            {
                db.Close();
            }
        }

        /// <summary>
        /// Gives each attempt its own log row. The first success returns at once, and a "SIN DATOS"
        /// result is logged under that status instead of OK. A stop request returns without writing
        /// any period status. After three failures the last exception's message is stored as "ERROR
        /// CONEXION SII" for the period.
        /// </summary>
        private void ProcesarLibro(evteRen.TareasDescargaRepository registroTareas, TareaProgramada tarea, ContextoEmpresa contexto,
            sii_api.SiiLoginResult login, string token, string libro, int periodo)
        {
            Exception ultimoError = null;
            for (int intento = 1; intento <= MaximoIntentosPorLibro; intento++)
            {
                if (DetenerSolicitado()) return;

                int idLog = registroTareas.RegistrarInicioIntento(tarea.IdTarea, intento,
                    "Libro=" + libro + "; Periodo=" + periodo.ToString(CultureInfo.InvariantCulture));

                try
                {
                    string resultado = DescargarEImportar(tarea, contexto, login, token, libro, periodo);
                    // Only an exact "SIN DATOS" result gets that status; any other returned text
                    // is logged as OK.
                    registroTareas.FinalizarIntento(idLog, resultado == "SIN DATOS" ? "SIN DATOS" : "OK",
                        "Libro=" + libro + "; Periodo=" + periodo.ToString(CultureInfo.InvariantCulture) + "; " + resultado);
                    return;
                }
                catch (Exception ex)
                {
                    ultimoError = ex;
                    IntentarFinalizarLog(registroTareas, idLog, "ERROR", "Libro=" + libro + "; Periodo=" + periodo.ToString(CultureInfo.InvariantCulture) + "; Error=" + ex.Message);
                    evteRen.ErrorLog.Write("Servicio de descargas", "Descargar libro", ex,
                        "Empresa=" + tarea.Empresa + "; Libro=" + libro + "; Periodo=" + periodo + "; Intento=" + intento);
                }
            }

            try
            {
                evteRen.ImportadorAccessRepository repositorio = new evteRen.ImportadorAccessRepository();
                repositorio.RegistrarEstadoPeriodo(tarea.Empresa, contexto.IdCliente, libro, periodo / 100, periodo % 100,
                    "ERROR CONEXION SII", ultimoError == null ? "La descarga fallo." : ultimoError.Message);
            }
            catch (Exception ex)
            {
                evteRen.ErrorLog.Write("Servicio de descargas", "Guardar estado de error", ex,
                    "Empresa=" + tarea.Empresa + "; Libro=" + libro + "; Periodo=" + periodo);
            }
        }

        /// <summary>
        /// Files go under the configured CarpetaDescargas, defaulting to
        /// CommonApplicationData\EvteRen\Descargas, then into
        /// &lt;Rut&gt;-&lt;Dv&gt;\&lt;libro&gt;, which is created if missing. A blank path from
        /// DescargarLibro means the portal returned no documents, so the status is recorded without
        /// importing. Otherwise the file is imported, and an importer answer of "SIN DATOS" in any
        /// case is recorded as well.
        /// </summary>
        private string DescargarEImportar(TareaProgramada tarea, ContextoEmpresa contexto,
            sii_api.SiiLoginResult login, string token, string libro, int periodo)
        {
            string raiz = Configuracion("CarpetaDescargas", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EvteRen", "Descargas"));
            string carpeta = Path.Combine(raiz, contexto.Rut + "-" + contexto.Dv, libro);
            Directory.CreateDirectory(carpeta);

            string archivo = DescargarLibro(login, token, contexto, libro, periodo, carpeta);
            if (string.IsNullOrWhiteSpace(archivo))
            {
                evteRen.ImportadorAccessRepository repositorio = new evteRen.ImportadorAccessRepository();
                repositorio.RegistrarEstadoPeriodo(tarea.Empresa, contexto.IdCliente, libro, periodo / 100, periodo % 100,
                    "SIN DATOS", "El SII no informo documentos para este periodo.");
                return "SIN DATOS";
            }

            evteRen.ImportadorAccessRepository importador = new evteRen.ImportadorAccessRepository();
            string texto = importador.ImportarArchivo(tarea.Empresa, contexto.IdCliente, libro, periodo / 100, periodo % 100,
                archivo, contexto.ContabilidadSimplificada, null);
            if (string.Equals(texto, "SIN DATOS", StringComparison.OrdinalIgnoreCase))
                new evteRen.ImportadorAccessRepository().RegistrarEstadoPeriodo(tarea.Empresa, contexto.IdCliente, libro, periodo / 100, periodo % 100,
                    "SIN DATOS", "El archivo descargado no contiene registros.");
            return texto;
        }

        /// <summary>
        /// Chooses the portal calls per book and returns the path of the saved file, or null for no
        /// data. For COMPRAS and RETENCION, only exceptions whose message EsSinDatos recognizes
        /// become null; any other exception propagates and counts as a failed attempt. BOLETA
        /// merges two document-type lists and PAGO_ELEC uses one. Both are written through
        /// GenerarCsvRangosDiarios.
        /// </summary>
        private static string DescargarLibro(sii_api.SiiLoginResult login, string token, ContextoEmpresa contexto,
            string libro, int periodo, string carpeta)
        {
            string periodoTexto = periodo.ToString(CultureInfo.InvariantCulture);
            switch (libro)
            {
                case "COMPRAS":
                    string compras = sii_api.SiiDetalleCompraExportService.GetDetalleCompraExport(
                        login.CookieList, contexto.Rut, contexto.Dv, periodoTexto, 0, "RCV_DDETC", token);
                    try { return sii_api.SiiExportSaver.SaveCsvFromJson(compras, carpeta); }
                    catch (Exception ex) { if (EsSinDatos(ex)) return null; throw; }
                case "VENTAS":
                    return DescargarVentas(login, token, contexto, periodoTexto, carpeta);
                case "BOLETA":
                    string boletas39 = sii_api.SiiObtieneListaBoletaMes.obtieneListaBoletasMes(
                        login.CookieList, contexto.Rut, contexto.Dv, periodoTexto, "39", token);
                    string boletas41 = sii_api.SiiObtieneListaBoletaMes.obtieneListaBoletasMes(
                        login.CookieList, contexto.Rut, contexto.Dv, periodoTexto, "41", token);
                    string xmlBoletas = sii_api.BoletasCsvGenerator.GenerarXmlBoletas(boletas39, boletas41);
                    string rutaBoletas = Path.Combine(carpeta, "BOLETAS_" + contexto.Rut + "-" + contexto.Dv + "_" + periodoTexto + ".csv");
                    return GenerarCsvRangosDiarios(xmlBoletas, rutaBoletas, true);
                case "PAGO_ELEC":
                    string pagoElecXml = sii_api.SiiObtieneListaBoletaMes.obtieneListaBoletasMes(
                        login.CookieList, contexto.Rut, contexto.Dv, periodoTexto, "48", token);
                    string xmlPago = sii_api.PagoElectronicasCsvGenerator.GenerarXml(pagoElecXml);
                    string rutaPago = Path.Combine(carpeta, "PAGO_ELEC_" + contexto.Rut + "-" + contexto.Dv + "_" + periodoTexto + ".csv");
                    return GenerarCsvRangosDiarios(xmlPago, rutaPago, false);
                case "RETENCION":
                    // Splits the yyyymm text into a four-digit year and a two-digit month, which
                    // assumes six digits, as ObtenerPeriodosDelDia always produces.
                    string historico = sii_api.getDetalleHonorario.GetInformeMensualHtml(
                        login.CookieList, periodoTexto.Substring(0, 4), periodoTexto.Substring(4, 2), contexto.Rut, contexto.Dv, 0);
                    string terceros = sii_api.getDetalleHonorarioTercero.GetInformeMensualHtml(
                        login.CookieList, periodoTexto.Substring(0, 4), periodoTexto.Substring(4, 2), contexto.Rut, contexto.Dv, 0);
                    string rutaHon = Path.Combine(carpeta, "honorario_" + contexto.Rut + contexto.Dv + "_" + periodoTexto + ".csv");
                    try { return sii_api.HonorarioCsvConverter.ConvertirHtmlACsvTercero(historico, terceros, rutaHon); }
                    catch (Exception ex) { if (EsSinDatos(ex)) return null; throw; }
                default:
                    throw new InvalidOperationException("Libro no reconocido: " + libro);
            }
        }

        /// <summary>
        /// First tries the detail export. On success it returns that file, and a recognized no-data
        /// error returns null. Any other error falls through to the summary route. There, a
        /// document total of zero or less also returns null. Otherwise it asks the
        /// asynchronous-control service for a file URL. If none is given yet, it calls once with the
        /// flag true, then polls up to ten times one second apart until the URL is non-empty and
        /// not "EN_PROCESO". If no URL arrives, the TimeoutException counts as a failed attempt in
        /// ProcesarLibro.
        /// </summary>
        private static string DescargarVentas(sii_api.SiiLoginResult login, string token, ContextoEmpresa contexto,
            string periodo, string carpeta)
        {
            string detalle = sii_api.SiiDetalleVentaExportService.GetDetalleVentaExport(
                login.CookieList, contexto.Rut, contexto.Dv, periodo, 0, "RCV_DDETV", token);
            try
            {
                return sii_api.SiiExportSaver.SaveCsvFromJson(detalle, carpeta);
            }
            catch (Exception ex)
            {
                if (EsSinDatos(ex)) return null;
            }

            string respuesta = sii_api.SiiRcvResumenService.GetResumen(login.CookieList, contexto.Rut, contexto.Dv, periodo, "VENTA", "REGISTRO", token);
            long totalDocumentos = sii_api.SiiRcvResumenService.GetTotDocRes(respuesta);
            if (totalDocumentos <= 0) return null;

            respuesta = sii_api.SiiGetCtrlAsync.GetCtrlAsync(login.CookieList, contexto.Rut, contexto.Dv, periodo, "VENTA", string.Empty,
                totalDocumentos.ToString(CultureInfo.InvariantCulture), false, token);
            string url = sii_api.SiiCtrlAsyncHelper.GetUrlObtenerArchivoBlob(respuesta);
            if (string.IsNullOrEmpty(url) || url == "EN_PROCESO")
            {
                respuesta = sii_api.SiiGetCtrlAsync.GetCtrlAsync(login.CookieList, contexto.Rut, contexto.Dv, periodo, "VENTA", string.Empty,
                    totalDocumentos.ToString(CultureInfo.InvariantCulture), true, token);
                for (int intento = 0; intento < 10; intento++)
                {
                    System.Threading.Thread.Sleep(1000);
                    respuesta = sii_api.SiiGetCtrlAsync.GetCtrlAsync(login.CookieList, contexto.Rut, contexto.Dv, periodo, "VENTA", string.Empty,
                        totalDocumentos.ToString(CultureInfo.InvariantCulture), false, token);
                    url = sii_api.SiiCtrlAsyncHelper.GetUrlObtenerArchivoBlob(respuesta);
                    if (!string.IsNullOrEmpty(url) && url != "EN_PROCESO") break;
                }
            }

            if (string.IsNullOrEmpty(url) || url == "EN_PROCESO")
                throw new TimeoutException("El SII no termino de preparar el archivo de ventas.");

            string destino = Path.Combine(carpeta, "RCV_VENTA_" + contexto.Rut + "_" + periodo + ".csv");
            return sii_api.SiiArchivoDownloader.DescargarArchivo(url, destino, login.CookieList);
        }

        private static string ObtenerToken(sii_api.SiiLoginResult login)
        {
            return evteRen.sii_sesion.ObtenerToken(login);
        }

        /// <summary>
        /// Builds a sales-book style CSV with one line per /tabla/fila. A null xml loads an empty
        /// table, giving a header-only file whose path is still returned, so the importer decides
        /// whether it has data. The resolver is cleared so the document loads no external
        /// resources.
        /// </summary>
        private static string GenerarCsvRangosDiarios(string xml, string ruta, bool esBoleta)
        {
            StringBuilder csv = new StringBuilder();
            csv.AppendLine("Nro;Tipo Doc;Tipo Venta;Rut cliente;Razon Social;Folio;Fecha Docto;Fecha Recepcion;Fecha Acuse Recibo;Fecha Reclamo;Monto Exento;Monto Neto;Monto IVA;Monto total;IVA Retenido Total;IVA Retenido Parcial;IVA no retenido;IVA propio;IVA Terceros;RUT Emisor Liquid. Factura;Neto Comision Liquid. Factura;Exento Comision Liquid. Factura;IVA Comision Liquid. Factura;IVA fuera de plazo;Tipo Docto. Referencia;Folio Docto. Referencia;Num. Ident. Receptor Extranjero;Nacionalidad Receptor Extranjero;Credito empresa constructora;Impto. Zona Franca (Ley 18211);Garantia Dep. Envases;Indicador Venta sin Costo;Indicador Servicio Periodico;Monto No facturable;Total Monto Periodo;Venta Pasajes Transporte Nacional;Venta Pasajes Transporte Internacional;Numero Interno;Codigo Sucursal;NCE o NDE sobre Fact. de Compra;Codigo Otro Imp.;Valor Otro Imp.;Tasa Otro Imp.");

            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(xml ?? "<tabla />");
            int desde = 1;
            int hasta = 1;
            int numero = 0;
            XmlNodeList filas = doc.SelectNodes("/tabla/fila");
            foreach (XmlNode fila in filas)
            {
                numero++;
                string tipoDoc = ValorXml(fila, "tipo_doc");
                string fecha = ValorXml(fila, "fecha");
                string cantidad = ValorXml(fila, "totalDocumentos");
                string total = ValorXml(fila, "montoTotal");
                string neto = ValorXml(fila, "montoNeto");
                string iva = ValorXml(fila, "montoIva");
                string exento = ValorXml(fila, "montoExento");
                string tercero = ValorXml(fila, "iva3ros");
                string folios = "1";
                // Folio ranges are made up only for rows with a 10-character date. The first row
                // starts at (yy*100 + mm)*100000 + 1, taking characters 8–9 and 3–4 of the date.
                // For example, yy=24 and mm=3 give 240300001, and 50 documents give the range up
                // to 240300050. Each later row continues from the previous end plus 1; the largest
                // start, about 991200001, still fits in an int. An empty or non-numeric count
                // makes int.Parse throw, failing the attempt.
                if (fecha.Length == 10)
                {
                    // Only the first row seeds the range. If that row's date is not 10 characters,
                    // the next dated row continues from hasta = 1 and starts at 2.
                    if (numero == 1)
                    {
                        desde = int.Parse(fecha.Substring(8, 2), CultureInfo.InvariantCulture) * 100 +
                            int.Parse(fecha.Substring(3, 2), CultureInfo.InvariantCulture);
                        desde = desde * 100000 + 1;
                        hasta = desde + int.Parse(cantidad, CultureInfo.InvariantCulture) - 1;
                    }
                    else
                    {
                        desde = hasta + 1;
                        hasta = desde + int.Parse(cantidad, CultureInfo.InvariantCulture) - 1;
                    }
                    folios = desde.ToString(CultureInfo.InvariantCulture) + "-" + hasta.ToString(CultureInfo.InvariantCulture);
                }

                // Each line uses a fixed customer RUT and name chosen by esBoleta, because these
                // rows are daily totals rather than individual invoices.
                string rut = esBoleta ? "66666666-6" : "66666667-4";
                string razon = esBoleta ? "CLIENTE BOLETA" : "CLIENTE PAGO ELECTRONICO";
                csv.AppendLine(numero.ToString(CultureInfo.InvariantCulture) + ";" + tipoDoc + ";Del Giro;" + rut + ";" + razon + ";" +
                    folios + ";" + fecha + ";" + fecha + ";;;" + exento + ";" + neto + ";" + iva + ";" + total +
                    ";0;0;0;0;" + tercero + ";-;0;0;0;0;;;;;0;;0;1;0;0;0;;;;0;;;;");
            }

            string carpeta = Path.GetDirectoryName(ruta);
            if (!string.IsNullOrEmpty(carpeta)) Directory.CreateDirectory(carpeta);
            // Writes UTF-8 without a byte-order mark and replaces any existing file at that path.
            File.WriteAllText(ruta, csv.ToString(), new UTF8Encoding(false));
            return ruta;
        }

        /// <summary>
        /// A missing child element yields an empty string rather than null.
        /// </summary>
        private static string ValorXml(XmlNode fila, string nombre)
        {
            XmlNode nodo = fila.SelectSingleNode(nombre);
            return nodo == null ? string.Empty : nodo.InnerText;
        }

        /// <summary>
        /// Treats an exception as "no data" when its lower-cased message contains any of the listed
        /// phrases; a null exception yields false.
        /// </summary>
        private static bool EsSinDatos(Exception ex)
        {
            string texto = ex == null ? string.Empty : ex.Message.ToLowerInvariant();
            return texto.Contains("sin datos") || texto.Contains("no hay datos") || texto.Contains("sin data") ||
                texto.Contains("no existen registros") || texto.Contains("respuesta sin data");
        }

        /// <summary>
        /// Returns yyyymm for the given month, preceded by the previous month on days 1 to 3.
        /// AddMonths handles the year change: on the 2nd of January of year y the result is
        /// [(y-1)*100+12, y*100+1].
        /// </summary>
        private static List<int> ObtenerPeriodosDelDia(DateTime fecha)
        {
            List<int> periodos = new List<int> { fecha.Year * 100 + fecha.Month };
            if (fecha.Day <= 3)
            {
                DateTime anterior = fecha.AddMonths(-1);
                periodos.Insert(0, anterior.Year * 100 + anterior.Month);
            }
            return periodos;
        }

        /// <summary>
        /// The four SQL connection keys come from ConfiguracionCifrada and every other key from
        /// AppSettings. A null or whitespace value falls back to the default, and any other value
        /// is trimmed.
        /// </summary>
        private static string Configuracion(string clave, string valorPredeterminado)
        {
            string valor;
            if (string.Equals(clave, "UsuarioSql", StringComparison.OrdinalIgnoreCase) ||
                string.Equals(clave, "ClaveSql", StringComparison.OrdinalIgnoreCase) ||
                string.Equals(clave, "ServidorCentral", StringComparison.OrdinalIgnoreCase) ||
                string.Equals(clave, "BaseCentral", StringComparison.OrdinalIgnoreCase))
                valor = ConfiguracionCifrada.LeerConfiguracionSql(clave);
            else
                valor = ConfigurationManager.AppSettings[clave];

            return string.IsNullOrWhiteSpace(valor) ? valorPredeterminado : valor.Trim();
        }

        /// <summary>
        /// Wraps the value in single quotes and doubles embedded quotes, so O'Hara becomes
        /// 'O''Hara'; null becomes ''.
        /// </summary>
        private static string SqlTexto(string valor)
        {
            return "'" + (valor ?? string.Empty).Replace("'", "''") + "'";
        }

        /// <summary>
        /// Reads the stop flag under the lock so the worker sees a stop set on another thread.
        /// </summary>
        private bool DetenerSolicitado()
        {
            lock (_lock) return _detener;
        }

        /// <summary>
        /// Catches and logs failures to close a log row, so they neither hide the original error
        /// nor stop further attempts.
        /// </summary>
        private static void IntentarFinalizarLog(evteRen.TareasDescargaRepository repositorio, int idLog, string estado, string detalle)
        {
            try
            {
                repositorio.FinalizarIntento(idLog, estado, detalle ?? string.Empty);
            }
            catch (Exception ex)
            {
                evteRen.ErrorLog.Write("Servicio de descargas", "Cerrar registro de intento", ex, "IdLog=" + idLog.ToString());
            }
        }

        /// <summary>
        /// One active row of tarea_descarga, plus FechaProgramada, which is set when the task is
        /// queued and re-tested by the worker.
        /// </summary>
        private sealed class TareaProgramada
        {
            public int IdTarea { get; set; }
            public int Empresa { get; set; }
            public string Servidor { get; set; }
            public string BaseDatos { get; set; }
            public string HoraEjecucion { get; set; }
            public DateTime FechaProgramada { get; set; }
        }

        /// <summary>
        /// Built once per run by PrepararEmpresa and shared by every book and period of that run.
        /// </summary>
        private sealed class ContextoEmpresa
        {
            public string Rut { get; set; }
            public string Dv { get; set; }
            public string ClaveSii { get; set; }
            public string IdCliente { get; set; }
            public bool ContabilidadSimplificada { get; set; }
        }

        /// <summary>
        /// Raised only when sign-in yields an empty token, letting EjecutarTarea tell rejected
        /// credentials apart from other sign-in failures.
        /// </summary>
        private sealed class ErrorCredencialesSiiException : Exception
        {
            public ErrorCredencialesSiiException(string mensaje) : base(mensaje)
            {
            }
        }
    }
}
