/*
 * Keeps a reusable tax-portal login for each RUT. inicio_sesion first asks Leer for a stored row
 * whose fecha_uso falls within the last MinutosVigencia minutes and rebuilds a SiiLoginResult from
 * its cookies. If that result has a TOKEN cookie, it refreshes fecha_uso through RegistrarUso and
 * returns the result; otherwise it deletes the row, logs in through SiiPortalLogin and saves the
 * new cookies with Guardar. Cookies go into the sesion column as a JSON list of CookieGuardada,
 * written by SerializarCookies and read back by DeserializarCookies. Each method that takes a RUT
 * passes it through NormalizarRut, so rows are keyed by the cleaned, upper-case form, and every
 * text value enters the SQL through TextoSql.
 */
using Newtonsoft.Json;
using drasario;
using sii_api;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;

namespace evteRen
{
    /// <summary>
    /// Administra las cookies de la sesión del SII.
    ///
    /// Se guarda solamente el RUT normalizado, la fecha de uso y las cookies
    /// necesarias en SQL Server. No se guarda la clave. La tabla sii_sesion debe
    /// existir previamente con una clave única por rut.
    /// </summary>
    public sealed class sii_sesion
    {
        /// <summary>
        /// Sliding freshness window in minutes, compared by Leer against fecha_uso using the
        /// database server's clock. Each reuse resets fecha_uso, so a session used every 30 minutes
        /// never expires by this check, while one left idle for 46 minutes is no longer returned.
        /// </summary>
        private const int MinutosVigencia = 45;

        public string Rut { get; private set; }
        public DateTime FechaUso { get; private set; }
        public List<Cookie> Cookies { get; private set; }

        /// <summary>
        /// Private, so instances come only from Leer and Guardar. A null cookie list becomes an
        /// empty one, which means Cookies is never null.
        /// </summary>
        private sii_sesion(string rut, DateTime fechaUso, List<Cookie> cookies)
        {
            Rut = rut;
            FechaUso = fechaUso;
            Cookies = cookies ?? new List<Cookie>();
        }

        /// <summary>
        /// Reutiliza la sesión cuando existe una fila para el RUT usada dentro del
        /// tiempo de vigencia y esa fila tiene una cookie TOKEN válida. En otro caso
        /// se inicia sesión y el login exitoso se guarda (UPDATE o INSERT).
        ///
        /// La fecha_uso se actualiza cada vez que la sesión se usa o se renueva,
        /// y determina si la sesión guardada sigue vigente.
        /// </summary>
        public static SiiLoginResult inicio_sesion(
            DB dbSql,
            string strrut,
            string strdvr,
            string strclave,
            bool reutilizarSesion = true,
            bool guardarSesion = true)
        {
            ValidarConexion(dbSql);
            // Only strrut is normalized and used as the row key, without the check digit. For
            // example, strrut "12.345.678" with strdvr "5" is stored under "12345678".
            string rut = NormalizarRut(strrut);

            // Se inicia sesión cuando no existe sesión vigente o la cookie viene vacía.
            if (reutilizarSesion)
            {
                // Leer returns null when no row was used within MinutosVigencia minutes. It throws
                // InvalidDataException when the row's date or cookies cannot be read, and that
                // exception is not caught here, so it reaches the caller.
                sii_sesion existente = Leer(dbSql, rut);
                if (existente != null)
                {
                    SiiLoginResult resultado = CrearResultado(existente);
                    if (!string.IsNullOrWhiteSpace(ObtenerToken(resultado)))
                    {
                        // Restarts the freshness window. RegistrarUso throws if the row has been
                        // removed since Leer read it.
                        existente.RegistrarUso(dbSql);
                        return resultado;
                    }
                    // A fresh row without a usable TOKEN is removed before logging in again, so
                    // the same row is not read again even if the new login fails and nothing is
                    // saved.
                    Eliminar(dbSql, rut);
                }
            }

            // The first argument joins the raw inputs with a dash, so "12.345.678" and "5" give
            // "12.345.678-5". The RUT and check digit are also passed separately.
            SiiLoginResult login = SiiPortalLogin.Login(
                strrut + "-" + strdvr,
                strrut,
                strdvr,
                strclave,
                "https://www4.sii.cl/consdcvinternetui/"
                );

            // Si el SII rechaza el login, no se rompe el programa: se devuelve
            // null para que el módulo llamador muestre el mensaje correspondiente.
            if (string.IsNullOrWhiteSpace(ObtenerToken(login)))
            {
                return null;
            }

            // With guardarSesion false the new cookies are returned but not written, and the table
            // keeps whatever row it had after the reuse step.
            if (guardarSesion)
            {
                // Guardar throws if CookieList holds no non-null cookie. That cannot happen here,
                // because a TOKEN cookie with a value was just found.
                Guardar(dbSql, rut, login.CookieList);
            }

            return login;
        }

        /// <summary>Obtiene el valor de la cookie TOKEN.</summary>
        public static string ObtenerToken(SiiLoginResult login)
        {
            if (login == null || login.CookieList == null)
            {
                return string.Empty;
            }

            // Returns the value of the first cookie named TOKEN, in any letter case, whose value
            // is not blank. A TOKEN cookie with a blank value is skipped, so a later TOKEN entry
            // can still be returned.
            foreach (Cookie cookie in login.CookieList)
            {
                if (cookie != null &&
                    string.Equals(cookie.Name, "TOKEN", StringComparison.OrdinalIgnoreCase) &&
                    !string.IsNullOrWhiteSpace(cookie.Value))
                {
                    return cookie.Value;
                }
            }
            return string.Empty;
        }

        private static SiiLoginResult CrearResultado(sii_sesion sesion)
        {
            // Builds a result as if a login had just succeeded: Success is true and StatusCode is
            // Found (HTTP 302). CookieList is the same list object held by the session, not a
            // copy.
            return new SiiLoginResult
            {
                Success = true,
                StatusCode = HttpStatusCode.Found,
                Cookies = CrearContenedorCookies(sesion.Cookies),
                CookieList = sesion.Cookies
            };
        }

        /// <summary>
        /// Las cookies sin dominio se registran en el dominio del SII.
        /// </summary>
        private static CookieContainer CrearContenedorCookies(IEnumerable<Cookie> cookies)
        {
            CookieContainer contenedor = new CookieContainer();
            // Fallback origin for cookies stored without a Domain. CookieContainer.Add(Cookie) on
            // its own requires the cookie to carry a domain, while Add(Uri, Cookie) takes it from
            // the Uri.
            Uri dominioSii = new Uri("https://zeusr.sii.cl/");

            foreach (Cookie cookie in cookies ?? Enumerable.Empty<Cookie>())
            {
                if (cookie == null)
                {
                    continue;
                }
                // Only CookieException is swallowed. A rejected cookie is then missing from the
                // container but still present in CookieList, so the two can differ.
                try
                {
                    if (string.IsNullOrWhiteSpace(cookie.Domain))
                    {
                        contenedor.Add(dominioSii, cookie);
                    }
                    else
                    {
                        contenedor.Add(cookie);
                    }
                }
                catch (CookieException)
                {
                    // Al restaurar una sesión no conviene romper el login completo
                    // por una sola cookie malformada.
                }
            }

            return contenedor;
        }

        public static sii_sesion Leer(DB dbSql, string rut)
        {
            ValidarConexion(dbSql);
            string rutNormalizado = NormalizarRut(rut);
            // The freshness test runs in SQL against the server's GETDATE(). With MinutosVigencia
            // at 45 it reads fecha_uso >= DATEADD(MINUTE, -45, GETDATE()), so a row used exactly
            // 45 minutes ago still qualifies.
            string sql = "SELECT rut, fecha_uso, sesion FROM sii_sesion WHERE rut=" +
                TextoSql(rutNormalizado) +
                " AND fecha_uso >= DATEADD(MINUTE, -" + MinutosVigencia.ToString() +
                ", GETDATE())";

            Xml xml = new Xml(dbSql.query_sql(sql));
            if (xml.count() == 0)
            {
                return null;
            }

            DateTime fechaUso;
            // fecha_uso is read as text and parsed with the invariant culture. An unreadable value
            // raises InvalidDataException instead of being treated as expired.
            if (!DateTime.TryParse(
                xml.get("fecha_uso", 0),
                CultureInfo.InvariantCulture,
                DateTimeStyles.AllowWhiteSpaces,
                out fechaUso))
            {
                throw new InvalidDataException("La fecha de uso de la sesión SII no es válida.");
            }

            string json = xml.get("sesion", 0);
            // DeserializarCookies returns an empty list for a blank column and skips entries
            // without a name. Both cases end in the exception below rather than in an empty
            // session.
            List<Cookie> cookies = DeserializarCookies(json);
            if (cookies.Count == 0)
            {
                throw new InvalidDataException("La sesión SII guardada no contiene cookies.");
            }

            // The object keeps the normalized RUT, so a later RegistrarUso on it matches the
            // stored key.
            return new sii_sesion(rutNormalizado, fechaUso, cookies);
        }

        /// <summary>
        /// Indica si existe alguna sesión SII utilizada en las últimas 24 horas.
        /// Este consumo es solo informativo y no debe usarse como criterio para
        /// reutilizar directamente las cookies de una sesión guardada.
        /// </summary>
        public static bool TieneUsoEnUltimas24Horas(DB dbSql, string rut)
        {
            ValidarConexion(dbSql);
            string rutNormalizado = NormalizarRut(rut);
            // Besides the 24-hour lower bound, the query leaves out rows dated after the server's
            // current time and rows whose sesion column is empty or null.
            string sql = "SELECT TOP 1 rut FROM sii_sesion WHERE rut=" +
                TextoSql(rutNormalizado) +
                " AND fecha_uso >= DATEADD(HOUR, -24, GETDATE()) AND fecha_uso <= GETDATE() AND DATALENGTH(sesion) > 0";

            Xml xml = new Xml(dbSql.query_sql(sql));
            return xml.count() > 0;
        }

        /// <summary>
        /// Guarda o actualiza la sesión. La consulta con UPDLOCK/HOLDLOCK evita que
        /// dos ejecuciones simultáneas para el mismo RUT intenten insertar la misma
        /// clave primaria al mismo tiempo. Requiere la tabla sii_sesion previa.
        /// </summary>
        public static sii_sesion Guardar(DB dbSql, string rut, IEnumerable<Cookie> cookies)
        {
            ValidarConexion(dbSql);
            string rutNormalizado = NormalizarRut(rut);
            // Null entries are dropped first, so a list made only of nulls fails the same way as
            // an empty one.
            List<Cookie> cookiesNormalizadas = (cookies ?? Enumerable.Empty<Cookie>())
                .Where(cookie => cookie != null)
                .ToList();
            if (cookiesNormalizadas.Count == 0)
            {
                throw new ArgumentException("No hay cookies para guardar.", "cookies");
            }

            // Serializing and quoting happen before the transaction opens, so a failure here
            // leaves no transaction to roll back.
            string sesionJson = TextoSql(SerializarCookies(cookiesNormalizadas));
            string rutSql = TextoSql(rutNormalizado);

            dbSql.BeginTrans();
            try
            {
                // UPDLOCK with HOLDLOCK locks this key until Commit, even when no row matches. A
                // second call for the same RUT therefore waits here and then takes the UPDATE
                // branch.
                string sqlSelect = "SELECT rut FROM sii_sesion WITH (UPDLOCK, HOLDLOCK) WHERE rut=" +
                    rutSql;
                Xml xml = new Xml(dbSql.query_sql(sqlSelect));
                if (xml.count() > 0)
                {
                    dbSql.update_sql(
                        "UPDATE sii_sesion SET sesion=" + sesionJson +
                        ", fecha_uso=GETDATE() WHERE rut=" + rutSql);
                }
                else
                {
                    dbSql.update_sql(
                        "INSERT INTO sii_sesion (rut, fecha_uso, sesion) VALUES (" +
                        rutSql + ", GETDATE(), " + sesionJson + ")");
                }

                dbSql.Commit();
            }
            catch
            {
                // Any failure in the select, update or insert is rolled back and the original
                // exception is rethrown.
                dbSql.RollBack();
                throw;
            }

            // FechaUso here comes from the local machine's clock, while the row holds the server's
            // GETDATE(), so the two can differ.
            return new sii_sesion(rutNormalizado, DateTime.Now, cookiesNormalizadas);
        }

        /// <summary>Actualiza solo la fecha de uso de una sesión cuya cookie sigue válida.</summary>
        public void RegistrarUso(DB dbSql)
        {
            ValidarConexion(dbSql);
            string sql = "UPDATE sii_sesion SET fecha_uso=GETDATE() WHERE rut=" +
                TextoSql(Rut);

            // Zero affected rows means the row was removed after it was read, for example by
            // Eliminar from another run. FechaUso changes only after a successful update.
            int afectados = dbSql.update_sql(sql);
            if (afectados == 0)
            {
                throw new InvalidOperationException(
                    "No se encontró la sesión SII para actualizar su fecha de uso.");
            }
            FechaUso = DateTime.Now;
        }

        public static void Eliminar(DB dbSql, string rut)
        {
            ValidarConexion(dbSql);
            string sql = "DELETE FROM sii_sesion WHERE rut=" +
                TextoSql(NormalizarRut(rut));
            // The affected-row count is ignored, so deleting a RUT that has no stored row is not
            // an error.
            dbSql.update_sql(sql);
        }

        private static string SerializarCookies(IEnumerable<Cookie> cookies)
        {
            // Cookie.Expires equals DateTime.MinValue when no expiry was set, and such cookies are
            // stored with TieneVencimiento false and a null date. Other expiries are stored in UTC
            // and turned back to local time when read, so a saved time survives a change of the
            // machine's time zone.
            List<CookieGuardada> lista = cookies
                .Where(cookie => cookie != null)
                .Select(cookie => new CookieGuardada
                {
                    Nombre = cookie.Name,
                    Valor = cookie.Value,
                    Dominio = cookie.Domain,
                    Ruta = cookie.Path,
                    Segura = cookie.Secure,
                    HttpOnly = cookie.HttpOnly,
                    TieneVencimiento = cookie.Expires != DateTime.MinValue,
                    VencimientoUtc = cookie.Expires == DateTime.MinValue
                        ? null
                        : new DateTime?(cookie.Expires.ToUniversalTime()),
                    Descartar = cookie.Discard,
                    Version = cookie.Version,
                    Puerto = cookie.Port,
                    Comentario = cookie.Comment,
                    ComentarioUri = cookie.CommentUri == null
                        ? null
                        : cookie.CommentUri.ToString()
                })
                .ToList();

            return JsonConvert.SerializeObject(lista);
        }

        private static List<Cookie> DeserializarCookies(string json)
        {
            if (string.IsNullOrWhiteSpace(json))
            {
                return new List<Cookie>();
            }

            List<CookieGuardada> guardadas;
            try
            {
                // Malformed JSON becomes an InvalidDataException with the original as its inner
                // exception, the same type Leer uses for its other read failures.
                guardadas = JsonConvert.DeserializeObject<List<CookieGuardada>>(json);
            }
            catch (JsonException ex)
            {
                throw new InvalidDataException(
                    "La sesión SII guardada no tiene un formato válido.", ex);
            }

            List<Cookie> cookies = new List<Cookie>();
            // A JSON null deserializes to a null list, which is treated as empty.
            foreach (CookieGuardada guardada in guardadas ?? new List<CookieGuardada>())
            {
                if (guardada == null || string.IsNullOrWhiteSpace(guardada.Nombre))
                {
                    continue;
                }

                // Entries without a name are skipped above. A missing value is stored as an empty
                // string.
                Cookie cookie = new Cookie(guardada.Nombre, guardada.Valor ?? string.Empty);
                // Domain, Path, Port and Comment are set only when non-blank, so otherwise the
                // Cookie defaults stay in place.
                if (!string.IsNullOrWhiteSpace(guardada.Dominio))
                {
                    cookie.Domain = guardada.Dominio;
                }
                if (!string.IsNullOrWhiteSpace(guardada.Ruta))
                {
                    cookie.Path = guardada.Ruta;
                }
                cookie.Secure = guardada.Segura;
                cookie.HttpOnly = guardada.HttpOnly;
                cookie.Discard = guardada.Descartar;
                cookie.Version = guardada.Version;
                if (!string.IsNullOrWhiteSpace(guardada.Puerto))
                {
                    cookie.Port = guardada.Puerto;
                }
                if (!string.IsNullOrWhiteSpace(guardada.Comentario))
                {
                    cookie.Comment = guardada.Comentario;
                }
                Uri commentUri;
                if (!string.IsNullOrWhiteSpace(guardada.ComentarioUri) &&
                    Uri.TryCreate(guardada.ComentarioUri, UriKind.Absolute, out commentUri))
                {
                    cookie.CommentUri = commentUri;
                }
                // The expiry is restored only when both the flag and the date are present;
                // otherwise Expires stays unset.
                if (guardada.TieneVencimiento && guardada.VencimientoUtc.HasValue)
                {
                    cookie.Expires = guardada.VencimientoUtc.Value.ToLocalTime();
                }

                cookies.Add(cookie);
            }

            return cookies;
        }

        private static void ValidarConexion(DB dbSql)
        {
            if (dbSql == null)
            {
                throw new ArgumentNullException("dbSql");
            }
        }

        /// <summary>
        /// Removes dots, dashes and spaces, trims and upper-cases the text, so "12.345.678-k"
        /// becomes "12345678K". Input that is null or made only of those characters throws
        /// ArgumentException.
        /// </summary>
        private static string NormalizarRut(string rut)
        {
            string normalizado = (rut ?? string.Empty)
                .Replace(".", string.Empty)
                .Replace("-", string.Empty)
                .Replace(" ", string.Empty)
                .Trim()
                .ToUpperInvariant();

            if (normalizado.Length == 0)
            {
                throw new ArgumentException("El RUT es obligatorio.", "rut");
            }
            return normalizado;
        }

        private static string TextoSql(string valor)
        {
            // Wraps a value as a Unicode SQL literal and doubles any single quotes. For example,
            // a'b becomes N'a''b' and null becomes N''.
            return "N'" + (valor ?? string.Empty).Replace("'", "''") + "'";
        }

        /// <summary>
        /// Flat shape written to and read from the JSON in the sesion column. The property names
        /// are the JSON keys, so renaming one makes rows saved earlier lose that field when read.
        /// </summary>
        private sealed class CookieGuardada
        {
            public string Nombre { get; set; }
            public string Valor { get; set; }
            public string Dominio { get; set; }
            public string Ruta { get; set; }
            public bool Segura { get; set; }
            public bool HttpOnly { get; set; }
            public bool TieneVencimiento { get; set; }
            public DateTime? VencimientoUtc { get; set; }
            public bool Descartar { get; set; }
            public int Version { get; set; }
            public string Puerto { get; set; }
            public string Comentario { get; set; }
            public string ComentarioUri { get; set; }
        }
    }
}
