/*
 * Data access and error logging. DB runs raw SQL text against SQL Server, DB_access runs it
 * against Access .mdb files through OLE DB, and ErrorLog records their failures to a daily text
 * file. The query methods of both classes log each failure with ErrorLog.Write, then rethrow it
 * wrapped with the SQL after ErrorLog.SanitizarSql has cleaned it. DB_access shares one static
 * active .mdb path across all instances. SeleccionarBaseDatosLocal sets that path and the
 * parameterless constructor reads it, so the selection must come first if a new instance is to
 * open a site file.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Configuration;
using System.IO;
using System.Text.RegularExpressions;

namespace evteRen
{
    /// <summary>
    /// Wraps one SqlConnection and at most one transaction. None of the query methods open the
    /// connection, so Open must be called before any query. While a transaction from BeginTrans is
    /// active, every query is enlisted in otrans.
    /// </summary>
    public class DB
    {
        private SqlConnection oconn;
        private SqlTransaction otrans;

        public string ConnectionString
        {
            get { return oconn == null ? string.Empty : oconn.ConnectionString; }
        }

        /// <summary>
        /// bopen and btrans record only successful calls to Open and BeginTrans. They stop Close,
        /// Commit and RollBack from acting on a connection or transaction that was never started.
        /// </summary>
        private bool bopen = false;
        private bool btrans = false;

        public DB(string servidor, string baseDatos, string usuario, string clave)
        {
            // The two known servers are reached at the hosts that the appSettings keys ServidorSql1
            // and ServidorSql2 name, when set.
            if (servidor == "203.0.113.1")
            {
                clave = "<clave_servidor_1>";
                // When ServidorSql1 is not set, ?? keeps the original server value. The password
                // is replaced in either case.
                servidor = ConfigurationManager.AppSettings["ServidorSql1"] ?? servidor;
            }
            if (servidor == "203.0.113.2")
            {
                clave = "<clave_servidor_2>";
                servidor = ConfigurationManager.AppSettings["ServidorSql2"] ?? servidor;
            }
            string strconexion = "Server=" + servidor
                + ";Database=" + baseDatos
                + ";User Id=" + usuario
                + ";Password=" + clave + ";";

            // The connection is only built here; it is not opened.
            oconn = new SqlConnection(strconexion);
        }

        /// <summary>
        /// bopen is set only after Open succeeds, so Close does nothing after a failed Open.
        /// </summary>
        public void Open()
        {
            try
            {
                oconn.Open();
                bopen = true;
            }
            catch (Exception ex)
            {
                ErrorLog.Write("SQL Server", "Abrir conexión", null, ex, ContextoConexion(), null);
                throw new Exception("Problemas para abrir conexion " + ex.Message);
            }
        }

        /// <summary>
        /// Needs an open connection, because SqlConnection.BeginTransaction throws otherwise. That
        /// error is logged and rethrown as a new Exception.
        /// </summary>
        public void BeginTrans()
        {
            try
            {
                otrans = oconn.BeginTransaction();
                btrans = true;
            }
            catch (Exception ex)
            {
                ErrorLog.Write("SQL Server", "Iniciar transacción", null, ex, ContextoConexion(), null);
                throw new Exception("Problemas para abrir transaccion " + ex.Message);
            }
        }

        /// <summary>
        /// Commit and RollBack do nothing when no transaction was started, so cleanup code can call
        /// either one without checking first.
        /// </summary>
        public void Commit()
        {
            if (btrans)
            {
                otrans.Commit();
                btrans = false;
            }
        }

        public void RollBack()
        {
            if (btrans)
            {
                otrans.Rollback();
                btrans = false;
            }
        }

        public void Close()
        {
            if (bopen) oconn.Close();
            bopen = false;
        }

        /// <summary>
        /// Returns the rows as XML named after the DataSet and the table. For example, a result
        /// with columns id and nombre becomes
        /// &lt;tabla&gt;&lt;fila&gt;&lt;id&gt;1&lt;/id&gt;&lt;nombre&gt;..&lt;/nombre&gt;&lt;/fila&gt;&lt;/tabla&gt;,
        /// with one fila element per row and null columns left out of their row.
        /// </summary>
        public string query_sql(string strsql)
        {
            try
            {
                SqlCommand ocmd = new SqlCommand(strsql, oconn);
                if (btrans) ocmd.Transaction = otrans;
                SqlDataAdapter odat = new SqlDataAdapter(ocmd);
                DataSet ds = new DataSet("tabla");
                odat.Fill(ds, "fila");
                string xml = ds.GetXml();
                ocmd.Dispose();
                odat.Dispose();
                ds.Dispose();
                return xml;
            }
            catch (Exception excepcion)
            {
                ErrorLog.Write("SQL Server", "SELECT / lectura XML", strsql, excepcion, ContextoConexion(), "Este método ejecuta SQL sin parámetros.");
                // The rethrown message carries the sanitized SQL, and the original exception stays
                // attached as the inner exception.
                throw new Exception(excepcion.Message + " sql:" + ErrorLog.SanitizarSql(strsql), excepcion);
            }
        }

        public DataTable query_dataTable(string strsql)
        {
            try
            {
                using (SqlCommand ocmd = new SqlCommand(strsql, oconn))
                using (SqlDataAdapter odat = new SqlDataAdapter(ocmd))
                {
                    if (btrans) ocmd.Transaction = otrans;
                    DataTable dt = new DataTable();
                    odat.Fill(dt);
                    return dt;
                }
            }
            catch (Exception excepcion)
            {
                ErrorLog.Write("SQL Server", "SELECT / lectura DataTable", strsql, excepcion, ContextoConexion(), "Este método ejecuta SQL sin parámetros.");
                throw new Exception(excepcion.Message + " sql:" + ErrorLog.SanitizarSql(strsql), excepcion);
            }
        }

        public int update_sql(string strsql)
        {
            try
            {
                SqlCommand ocmd = new SqlCommand(strsql, oconn);
                if (btrans) ocmd.Transaction = otrans;
                int r = ocmd.ExecuteNonQuery();
                ocmd.Dispose();
                return r;
            }
            catch (Exception excepcion)
            {
                ErrorLog.Write("SQL Server", "INSERT / UPDATE / DELETE", strsql, excepcion, ContextoConexion(), "Este método ejecuta SQL sin parámetros.");
                throw new Exception(excepcion.Message + " sql:" + ErrorLog.SanitizarSql(strsql), excepcion);
            }
        }

        /// <summary>
        /// Only the server and database names go into the log context, so no part of the connection
        /// string that holds the password is written out.
        /// </summary>
        private string ContextoConexion()
        {
            return "Servidor=" + oconn.DataSource + "; Base=" + oconn.Database;
        }
    }

    /// <summary>
    /// Wraps one OleDbConnection to an Access file. Unlike DB, its queries open the connection on
    /// first use and leave it open until Close or Dispose. Once a transaction is begun, it is
    /// attached to every command created afterwards.
    /// </summary>
    public sealed class DB_access : IDisposable
    {
        /// <summary>
        /// A static lock and path shared by all instances in the process. _activeAccessPath holds
        /// the .mdb chosen by SeleccionarBaseDatosLocal. The lock keeps that choice, and the file
        /// copy, from overlapping with a reader that is building a connection string.
        /// </summary>
        private static readonly object _accessPathLock = new object();
        private static string _activeAccessPath;

        private readonly string gstrconexion_access;
        private readonly OleDbConnection _connection;
        private OleDbTransaction _transaction;

        /// <summary>
        /// Builds its connection string from configuration and the active path, and throws if the
        /// resolved file does not exist.
        /// </summary>
        public DB_access()
            : this(GetConfiguredConnectionString())
        {
        }

        public DB_access(string connectionString)
        {
            if (string.IsNullOrWhiteSpace(connectionString)) throw new ArgumentException("La cadena de conexión Access está vacía.", "connectionString");
            gstrconexion_access = connectionString;
            _connection = new OleDbConnection(gstrconexion_access);
        }

        /// <summary>
        /// Returns a connection string for the file that RutaArchivoAccess resolves to, ignoring
        /// any site file chosen with SeleccionarBaseDatosLocal. The Data Source in the configured
        /// string is overwritten.
        /// </summary>
        public static string CrearConexionImportadorCentral()
        {
            ConnectionStringSettings settings = ConfigurationManager.ConnectionStrings["ImportadorAccess"];
            string rutaConfigurada = ConfigurationManager.AppSettings["RutaArchivoAccess"];
            if (settings == null || string.IsNullOrWhiteSpace(rutaConfigurada))
            {
                throw new ConfigurationErrorsException("Falta configurar la conexion central de importador.mdb.");
            }

            OleDbConnectionStringBuilder builder = new OleDbConnectionStringBuilder(settings.ConnectionString);
            builder["Data Source"] = ResolverRutaArchivoAccess(rutaConfigurada);
            return builder.ConnectionString;
        }

        public static string SeleccionarBaseDatosLocal(string nombreBaseDatosSqlServer)
        {
            if (string.IsNullOrWhiteSpace(nombreBaseDatosSqlServer))
            {
                throw new ArgumentException("No se recibio el nombre de la base SQL Server para seleccionar Access.", "nombreBaseDatosSqlServer");
            }

            // The trimmed name becomes the file name: a base named empresa1 maps to empresa1.mdb,
            // in the folder of the resolved RutaArchivoAccess file.
            string baseSeleccionada = nombreBaseDatosSqlServer.Trim();
            string nombreArchivoMdb = baseSeleccionada + ".mdb";
            string rutaConfigurada = ConfigurationManager.AppSettings["RutaArchivoAccess"];
            if (string.IsNullOrWhiteSpace(rutaConfigurada))
            {
                throw new ConfigurationErrorsException("Debe indicar la ruta de Access en appSettings, clave 'RutaArchivoAccess'.");
            }

            // Rejecting the dot names, invalid characters and both separators keeps the resulting
            // file inside the MDB folder.
            if (baseSeleccionada == "." || baseSeleccionada == ".." || baseSeleccionada.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0
                || baseSeleccionada.IndexOf(Path.DirectorySeparatorChar) >= 0 || baseSeleccionada.IndexOf(Path.AltDirectorySeparatorChar) >= 0)
            {
                throw new ArgumentException("El nombre de la base SQL Server no es valido como nombre de archivo MDB.", "nombreBaseDatosSqlServer");
            }
            if (string.Equals(nombreArchivoMdb, "blanco.mdb", StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("La base SQL Server 'blanco' no se puede usar porque blanco.mdb es la plantilla.");
            }
            if (string.Equals(nombreArchivoMdb, "importador.mdb", StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("importador.mdb esta reservada para uso futuro y no se puede usar para un sitio.");
            }

            // RutaArchivoAccess must resolve to an existing file, even though only its folder is
            // used here.
            string rutaConfiguradaResuelta = ResolverRutaArchivoAccess(rutaConfigurada);
            string carpetaMdb = Path.GetDirectoryName(rutaConfiguradaResuelta);
            string blancoPath = Path.Combine(carpetaMdb, "blanco.mdb");
            string selectedMdb = Path.Combine(carpetaMdb, nombreArchivoMdb);

            lock (_accessPathLock)
            {
                if (!File.Exists(selectedMdb))
                {
                    if (!File.Exists(blancoPath))
                    {
                        throw new FileNotFoundException("No se encontro blanco.mdb para crear la base local del sitio.", blancoPath);
                    }

                    try
                    {
                        // Overwrite is false, so an existing site file is never replaced by the
                        // template.
                        File.Copy(blancoPath, selectedMdb, false);
                    }
                    catch (IOException)
                    {
                        // An IOException is tolerated only when the target file now exists, for
                        // example when another process created it between the check and the copy.
                        // The lock covers only the threads of this process.
                        if (!File.Exists(selectedMdb))
                        {
                            throw;
                        }
                    }
                }

                // The path is recorded even when the file already existed, so every later
                // parameterless DB_access opens this file.
                _activeAccessPath = selectedMdb;
            }

            return selectedMdb;
        }

        public ConnectionState State
        {
            get { return _connection.State; }
        }

        public string ConnectionString
        {
            get { return _connection.ConnectionString; }
        }

        public void Open()
        {
            // Calling Open on a connection that is already open does nothing. If opening fails,
            // the error is logged with the file path and rethrown unchanged.
            if (_connection.State != ConnectionState.Open)
            {
                try
                {
                    _connection.Open();
                }
                catch (Exception excepcion)
                {
                    ErrorLog.Write("Access", "Abrir conexión", null, excepcion, "Archivo MDB: " + _connection.DataSource, null);
                    throw;
                }
            }
        }

        public void Close()
        {
            // A pending transaction is rolled back before the connection closes, so Close never
            // commits work implicitly.
            if (_transaction != null) RollBack();
            if (_connection.State != ConnectionState.Closed) _connection.Close();
        }

        public void BeginTrans()
        {
            EnsureOpen();
            // A second BeginTrans while one is pending keeps the existing transaction instead of
            // nesting a new one.
            if (_transaction == null) _transaction = _connection.BeginTransaction();
        }

        public void Commit()
        {
            if (_transaction == null) return;
            try { _transaction.Commit(); }
            finally
            {
                _transaction.Dispose();
                _transaction = null;
            }
        }

        public void RollBack()
        {
            if (_transaction == null) return;
            try { _transaction.Rollback(); }
            finally
            {
                _transaction.Dispose();
                _transaction = null;
            }
        }

        public DataTable Query(string sql)
        {
            try
            {
                // EnsureOpen and CreateCommand run inside the try. An empty SQL string or a failed
                // open therefore also ends up as the wrapped InvalidOperationException.
                EnsureOpen();
                using (OleDbCommand command = CreateCommand(sql))
                using (OleDbDataAdapter adapter = new OleDbDataAdapter(command))
                {
                    DataTable dt = new DataTable();
                    adapter.Fill(dt);
                    return dt;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.Write("Access", "SELECT / lectura", sql, ex, "Archivo MDB: " + _connection.DataSource, null);
                throw new InvalidOperationException("Error al consultar Access. SQL: " + ErrorLog.SanitizarSql(sql) + ". " + ex.Message, ex);
            }
        }

        public string QueryXml(string sql)
        {
            try
            {
                EnsureOpen();
                using (OleDbCommand command = CreateCommand(sql))
                using (OleDbDataAdapter adapter = new OleDbDataAdapter(command))
                using (DataSet dataSet = new DataSet("tabla"))
                {
                    // Produces the same XML shape as DB.query_sql: a tabla root with one fila
                    // element per row.
                    adapter.Fill(dataSet, "fila");
                    return dataSet.GetXml();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.Write("Access", "SELECT / lectura XML", sql, ex, "Archivo MDB: " + _connection.DataSource, null);
                throw new InvalidOperationException("Error al consultar Access. SQL: " + ErrorLog.SanitizarSql(sql) + ". " + ex.Message, ex);
            }
        }

        public int Update(string sql)
        {
            try
            {
                EnsureOpen();
                using (OleDbCommand command = CreateCommand(sql)) return command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                ErrorLog.Write("Access", "INSERT / UPDATE / DELETE", sql, ex, "Archivo MDB: " + _connection.DataSource, null);
                throw new InvalidOperationException("Error al actualizar Access. SQL: " + ErrorLog.SanitizarSql(sql) + ". " + ex.Message, ex);
            }
        }

        public bool TableExists(string tableName)
        {
            EnsureOpen();
            // The restriction array is catalog, schema, table name and table type. Passing TABLE
            // keeps views and system tables out of the result. Errors here are neither logged nor
            // wrapped.
            DataTable schema = _connection.GetSchema("Tables", new[] { null, null, tableName, "TABLE" });
            return schema.Rows.Count > 0;
        }

        private OleDbCommand CreateCommand(string sql)
        {
            if (string.IsNullOrWhiteSpace(sql)) throw new ArgumentException("La consulta Access esta vacia.", "sql");
            OleDbCommand command = _connection.CreateCommand();
            command.CommandText = sql;
            // Assigns _transaction, which is null when none is pending, so every command joins the
            // open transaction. OLE DB rejects commands without it while a transaction is pending.
            command.Transaction = _transaction;
            return command;
        }

        private void EnsureOpen()
        {
            if (_connection.State != ConnectionState.Open) Open();
        }

        private static string GetConfiguredConnectionString()
        {
            ConnectionStringSettings settings = ConfigurationManager.ConnectionStrings["ImportadorAccess"];
            if (settings == null)
            {
                throw new ConfigurationErrorsException("No existe la cadena de conexion 'ImportadorAccess' en App.config.");
            }

            string configuredPath = ConfigurationManager.AppSettings["RutaArchivoAccess"];
            if (string.IsNullOrWhiteSpace(configuredPath))
            {
                throw new ConfigurationErrorsException("Debe indicar la ruta del MDB en appSettings, clave 'RutaArchivoAccess'.");
            }

            string resolvedPath;
            lock (_accessPathLock)
            {
                // The active path set by SeleccionarBaseDatosLocal wins; otherwise the configured
                // path is resolved. In both cases the file must exist.
                resolvedPath = string.IsNullOrWhiteSpace(_activeAccessPath)
                    ? ResolverRutaArchivoAccess(configuredPath)
                    : _activeAccessPath;
            }
            if (!File.Exists(resolvedPath))
            {
                throw new FileNotFoundException("No se encontro el archivo Access. Ruta resuelta: " + resolvedPath, resolvedPath);
            }

            OleDbConnectionStringBuilder builder = new OleDbConnectionStringBuilder(settings.ConnectionString);
            builder["Data Source"] = resolvedPath;
            return builder.ConnectionString;
        }

        /// <summary>
        /// Finds the configured .mdb file. A rooted path is used as given and must exist. A
        /// relative path is tried against the executable's folder and then its parents. With a base
        /// of ...\bin\Debug\ and datos\x.mdb, it checks bin\Debug\datos, then bin\datos, and so on
        /// upward, and returns the first match.
        /// </summary>
        private static string ResolverRutaArchivoAccess(string configuredPath)
        {
            string rutaAplicacion = AppDomain.CurrentDomain.BaseDirectory;

            if (Path.IsPathRooted(configuredPath))
            {
                string rutaConfigurada = Path.GetFullPath(configuredPath);
                if (File.Exists(rutaConfigurada))
                {
                    return rutaConfigurada;
                }

                throw new FileNotFoundException(
                    "No se encontro el archivo Access configurado en 'RutaArchivoAccess'. Ruta resuelta: " + rutaConfigurada,
                    rutaConfigurada);
            }

            string ultimaRutaRevisada = Path.GetFullPath(Path.Combine(rutaAplicacion, configuredPath));
            DirectoryInfo carpetaActual = new DirectoryInfo(rutaAplicacion);
            const int maximoNiveles = 4;
            int nivelActual = 0;

            // nivelActual runs from 0 to 4, so at most five folders are checked. Fewer are checked
            // if the root is reached first and Parent becomes null.
            while (carpetaActual != null && nivelActual <= maximoNiveles)
            {
                string rutaActual = Path.GetFullPath(Path.Combine(carpetaActual.FullName, configuredPath));
                if (File.Exists(rutaActual))
                {
                    return rutaActual;
                }

                ultimaRutaRevisada = rutaActual;
                carpetaActual = carpetaActual.Parent;
                nivelActual++;
            }

            throw new FileNotFoundException(
                "No se encontro el archivo Access configurado en 'RutaArchivoAccess'. Se revisaron las carpetas del ejecutable y sus directorios superiores. Ultima ruta revisada: " + ultimaRutaRevisada,
                ultimaRutaRevisada);
        }

        /// <summary>
        /// Dispose goes through Close, so a pending transaction is rolled back before the
        /// connection is released.
        /// </summary>
        public void Dispose()
        {
            Close();
            _connection.Dispose();
        }
    }

    /// <summary>
    /// Appends error records to a per-day log file. It writes first to a logs folder under the
    /// executable and falls back to the user's local application data folder.
    /// </summary>
    public static class ErrorLog
    {
        private static readonly object LockObject = new object();
        /// <summary>
        /// Holds the path of the last successful write; it stays null until a write succeeds.
        /// </summary>
        private static string _rutaUltimoLog;

        public static string RutaUltimoLog
        {
            get { return string.IsNullOrWhiteSpace(_rutaUltimoLog) ? ObtenerRutaPreferida() : _rutaUltimoLog; }
        }

        public static void Write(string origen, string operacion, Exception exception, string detalle = null)
        {
            // The short overload passes detalle as the context line, with no SQL and no parameter
            // names.
            Write(origen, operacion, null, exception, detalle, null);
        }

        public static void Write(string origen, string operacion, string sql, Exception exception, string contexto, string parametros)
        {
            try
            {
                // The record is built outside the lock, so only the file writes are serialized.
                string registro = CrearRegistro(origen, operacion, sql, exception, contexto, parametros);

                lock (LockObject)
                {
                    // The path is worked out on every write, so records written after midnight go
                    // to the next day's file.
                    string rutaPreferida = ObtenerRutaPreferida();
                    if (IntentarEscribir(rutaPreferida, registro))
                    {
                        _rutaUltimoLog = rutaPreferida;
                        return;
                    }

                    string rutaAlternativa = ObtenerRutaAlternativa();
                    // When both writes fail, the record is dropped and _rutaUltimoLog keeps its
                    // previous value.
                    if (IntentarEscribir(rutaAlternativa, registro))
                    {
                        _rutaUltimoLog = rutaAlternativa;
                    }
                }
            }
            catch
            {
                // Nunca debe usar el logger para esconder el error original.
            }
        }

        public static string SanitizarSql(string sql)
        {
            if (string.IsNullOrEmpty(sql))
            {
                return string.Empty;
            }

            // Replaces quoted values assigned to sensitive keys, ignoring case and allowing
            // doubled quotes inside. For example, clave = N'a''b' becomes clave='[REDACTADO]': the
            // key keeps its original spelling and the N prefix is dropped. Unquoted values are
            // left as they are.
            string sanitizado = Regex.Replace(
                sql,
                @"(?i)\b(clave_sii|clave|password|pwd|token|sesion|cookie|cookies)\s*=\s*N?'(?:(?:'')|[^'])*'",
                match => match.Groups[1].Value + "='[REDACTADO]'");

            // Redacts the third value of an INSERT into sii_sesion, but only with the columns rut,
            // fecha_uso and sesion in that order and GETDATE() as the second value. Group 1 keeps
            // the rut literal. Any other column order or form does not match.
            sanitizado = Regex.Replace(
                sanitizado,
                @"(?is)(INSERT\s+INTO\s+(?:\[?\w+\]?\.)?\[?sii_sesion\]?\s*\(\s*rut\s*,\s*fecha_uso\s*,\s*sesion\s*\)\s*VALUES\s*\(\s*N?'(?:''|[^'])*'\s*,\s*GETDATE\(\)\s*,\s*)N?'(?:''|[^'])*'(\s*\))",
                "$1N'[REDACTADO]'$2");

            return sanitizado;
        }

        private static string CrearRegistro(string origen, string operacion, string sql, Exception exception, string contexto, string parametros)
        {
            var sb = new System.Text.StringBuilder();
            sb.AppendLine("============================================================");
            sb.AppendLine("Fecha: " + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"));
            sb.AppendLine("Origen: " + (origen ?? "No especificado"));
            sb.AppendLine("Operación: " + (operacion ?? "No especificada"));
            if (!string.IsNullOrWhiteSpace(contexto)) sb.AppendLine("Contexto: " + contexto);
            if (!string.IsNullOrWhiteSpace(sql)) sb.AppendLine("SQL: " + SanitizarSql(sql));
            if (!string.IsNullOrWhiteSpace(parametros)) sb.AppendLine("Parámetros (sin valores): " + parametros);
            sb.AppendLine("Excepción:");
            sb.AppendLine(exception == null ? "No se recibió información de excepción." : exception.ToString());
            sb.AppendLine("Traza al registrar:");
            // Skipping one frame leaves CrearRegistro itself out of the trace. File and line
            // numbers appear only when symbols are available.
            sb.AppendLine(new System.Diagnostics.StackTrace(1, true).ToString());
            sb.AppendLine();
            return sb.ToString();
        }

        private static string ObtenerRutaPreferida()
        {
            string carpeta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs");
            return Path.Combine(carpeta, "errores_" + DateTime.Now.ToString("yyyyMMdd") + ".log");
        }

        private static string ObtenerRutaAlternativa()
        {
            string carpeta = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            return Path.Combine(carpeta, "EvteRen", "logs", "errores_" + DateTime.Now.ToString("yyyyMMdd") + ".log");
        }

        /// <summary>
        /// Creates the folder if needed and appends the record as UTF-8. Any exception, such as a
        /// folder that cannot be written, returns false so that Write can try the next location.
        /// </summary>
        private static bool IntentarEscribir(string ruta, string registro)
        {
            try
            {
                string carpeta = Path.GetDirectoryName(ruta);
                if (!Directory.Exists(carpeta)) Directory.CreateDirectory(carpeta);
                File.AppendAllText(ruta, registro, System.Text.Encoding.UTF8);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
