/*
 * Signs in to the tax portal and holds the session cookies, and carries the HTTP plumbing the
 * other portal calls share. Every portal address passes through SiiPortal.Url: when the appSettings
 * key SiiPortalUrl is set (for example http://127.0.0.1:8089/), the scheme, host and port of the
 * real address are replaced by it and the path is kept; when it is blank the real host is used.
 * Session cookies are sent as a Cookie header built from the cookie list, so a list restored from
 * storage works whatever domain its cookies carry.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;

namespace sii_api
{
    public sealed class SiiLoginResult
    {
        public bool Success { get; set; }
        public HttpStatusCode StatusCode { get; set; }
        public CookieContainer Cookies { get; set; }
        public List<Cookie> CookieList { get; set; }
    }

    public static class SiiPortalLogin
    {
        private const string UrlLogin = "https://zeusr.sii.cl/cgi_AUT2000/CAutInicio.cgi";

        /// <summary>
        /// Posts the credentials without following the redirect, so the cookies the portal sets on
        /// its answer are kept. Success means the answer carried a TOKEN cookie with a value; a
        /// refused login gives Success false and no TOKEN.
        /// </summary>
        public static SiiLoginResult Login(string rutConDv, string rut, string dv, string clave, string urlDestino)
        {
            string formulario = "rutcntr=" + Uri.EscapeDataString(rutConDv ?? "") +
                "&rut=" + Uri.EscapeDataString(rut ?? "") +
                "&dv=" + Uri.EscapeDataString(dv ?? "") +
                "&referencia=" + Uri.EscapeDataString(urlDestino ?? "") +
                "&clave=" + Uri.EscapeDataString(clave ?? "");

            Uri uri = SiiPortal.Url(UrlLogin);
            CookieContainer contenedor = new CookieContainer();
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uri);
            request.Method = "POST";
            request.AllowAutoRedirect = false;
            request.CookieContainer = contenedor;
            request.ContentType = "application/x-www-form-urlencoded";
            byte[] cuerpo = Encoding.UTF8.GetBytes(formulario);
            using (Stream s = request.GetRequestStream()) s.Write(cuerpo, 0, cuerpo.Length);

            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse)
            {
                response = (HttpWebResponse)ex.Response;
            }

            using (response)
            {
                List<Cookie> cookies = contenedor.GetCookies(uri).Cast<Cookie>().ToList();
                return new SiiLoginResult
                {
                    Success = cookies.Any(c => c.Name.Equals("TOKEN", StringComparison.OrdinalIgnoreCase) && c.Value.Length > 0),
                    StatusCode = response.StatusCode,
                    Cookies = contenedor,
                    CookieList = cookies
                };
            }
        }
    }

    internal static class SiiPortal
    {
        public static Uri Url(string urlReal)
        {
            string base_ = ConfigurationManager.AppSettings["SiiPortalUrl"];
            Uri real = new Uri(urlReal);
            return string.IsNullOrWhiteSpace(base_) ? real : new Uri(new Uri(base_.Trim()), real.PathAndQuery);
        }

        /// <summary>
        /// Posts a body and returns the answer text; an HTTP error status raises WebException.
        /// </summary>
        public static string Post(Uri uri, List<Cookie> cookies, string contentType, string cuerpo)
        {
            HttpWebRequest request = Crear(uri, cookies);
            request.Method = "POST";
            request.ContentType = contentType;
            byte[] datos = Encoding.UTF8.GetBytes(cuerpo);
            using (Stream s = request.GetRequestStream()) s.Write(datos, 0, datos.Length);
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                return reader.ReadToEnd();
        }

        /// <summary>
        /// Posts the request the RCV services take: metaData with the session token as
        /// conversationId, and the given data.
        /// </summary>
        public static string PostRcv(string servicio, List<Cookie> cookies, string token, object data)
        {
            var cuerpo = new
            {
                metaData = new { @namespace = "facadeService/" + servicio, conversationId = token, transactionId = Guid.NewGuid().ToString(), page = (object)null },
                data
            };
            return Post(Url("https://www4.sii.cl/consdcvinternetui/services/data/facadeService/" + servicio), cookies,
                "application/json", JsonConvert.SerializeObject(cuerpo));
        }

        public static HttpWebRequest Crear(Uri uri, List<Cookie> cookies)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uri);
            string encabezado = string.Join("; ", (cookies ?? new List<Cookie>()).Where(c => c != null).Select(c => c.Name + "=" + c.Value));
            if (encabezado.Length > 0) request.Headers[HttpRequestHeader.Cookie] = encabezado;
            return request;
        }
    }
}
