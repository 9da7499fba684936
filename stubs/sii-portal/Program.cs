/*
 * Stand-in for the SII tax portal, for runs and tests on this machine; it is not the portal. A
 * loopback HTTP server that answers the calls of the sii_api client: the login (a TOKEN cookie for
 * a taxpayer listed in datos.txt, nothing for any other), the purchase and sales register services,
 * the daily receipt totals and the fee-receipt report pages. Every answer is computed from the
 * documents in datos.txt. Point the programs at it with the appSettings key SiiPortalUrl.
 *
 *     mono stubs/sii-portal/bin/Debug/net48/sii-portal.exe [port, default 8089] [data file]
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace sii_portal
{
    /// <summary>
    /// Reads LOGIN lines into a map from RUT with check digit to password, and keeps each DOC line
    /// as its split fields, where fields 1 to 3 (company, book, period) pick documents and fields 4
    /// to 12 fill the answers. One background thread accepts requests and hands each one to the
    /// thread pool, so the token, request and file maps are locked wherever they are read or
    /// changed. Every path except the login needs a TOKEN cookie that an earlier successful login
    /// added, and neither tokens nor generated files are ever removed while the process runs. The
    /// asynchronous export is tracked per company, period and operation: with no earlier request a
    /// poll answers SIN_SOLICITUD; a poll with solicitar true resets the count and answers
    /// EN_PROCESO; the first poll after that also answers EN_PROCESO; and each later poll builds
    /// the CSV under a fresh id that is served from /archivo/. Any exception inside a handler
    /// becomes a 500 answer carrying the exception message.
    /// </summary>
    public sealed class PortalSii : IDisposable
    {
        /// <summary>A sales detail export of more documents than this is refused, as the
        /// portal does for large books, so the asynchronous file has to be requested.</summary>
        private const int LimiteDetalleVentas = 3;

        private readonly HttpListener _listener = new HttpListener();
        private readonly string _base;
        private readonly Dictionary<string, string> _claves = new Dictionary<string, string>();
        private readonly List<string[]> _documentos = new List<string[]>();
        private readonly HashSet<string> _tokens = new HashSet<string>();
        private readonly Dictionary<string, string> _archivos = new Dictionary<string, string>();
        private readonly Dictionary<string, int> _pedidos = new Dictionary<string, int>();

        public static void Main(string[] args)
        {
            int puerto = args.Length > 0 ? int.Parse(args[0], CultureInfo.InvariantCulture) : 8089;
            string datos = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos.txt");
            using (new PortalSii(puerto, datos))
            {
                Console.WriteLine("SII portal stand-in on http://127.0.0.1:" + puerto + "/ (Ctrl+C ends it)");
                Thread.Sleep(Timeout.Infinite);
            }
        }

        public PortalSii(int puerto, string rutaDatos)
        {
            foreach (string linea in File.ReadAllLines(rutaDatos))
            {
                string[] campos = linea.Split(';');
                if (campos[0] == "LOGIN") _claves[campos[1]] = campos[2];
                else if (campos[0] == "DOC") _documentos.Add(campos);
            }
            _base = "http://127.0.0.1:" + puerto + "/";
            _listener.Prefixes.Add(_base);
            _listener.Start();
            new Thread(Escuchar) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Close();
        }

        private void Escuchar()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext contexto;
                try { contexto = _listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Atender(contexto));
            }
        }

        private void Atender(HttpListenerContext contexto)
        {
            HttpListenerResponse respuesta = contexto.Response;
            try
            {
                string ruta = contexto.Request.Url.AbsolutePath;
                string cuerpo;
                using (StreamReader lector = new StreamReader(contexto.Request.InputStream, Encoding.UTF8)) cuerpo = lector.ReadToEnd();

                if (ruta == "/cgi_AUT2000/CAutInicio.cgi")
                {
                    Login(Formulario(cuerpo), respuesta);
                    return;
                }

                Cookie token = contexto.Request.Cookies["TOKEN"];
                lock (_tokens)
                {
                    if (token == null || !_tokens.Contains(token.Value))
                    {
                        Escribir(respuesta, 401, "text/plain", "Sesion no valida");
                        return;
                    }
                }

                if (ruta.StartsWith("/archivo/"))
                {
                    string archivo;
                    lock (_archivos) _archivos.TryGetValue(ruta.Substring("/archivo/".Length), out archivo);
                    Escribir(respuesta, archivo == null ? 404 : 200, "text/csv", archivo ?? "");
                }
                else if (ruta.StartsWith("/consdcvinternetui/services/data/facadeService/"))
                    Escribir(respuesta, 200, "application/json", Rcv(ruta.Substring(ruta.LastIndexOf('/') + 1), (JObject)JObject.Parse(cuerpo)["data"]));
                else if (ruta == "/cgi_IMT/TMBCOC_InformeMensualBhe.cgi")
                    Escribir(respuesta, 200, "text/html", InformeHonorarios(Formulario(cuerpo)));
                else if (ruta == "/cgi_IMT/TMBCOC_InformeMensualBteRec.cgi")
                    Escribir(respuesta, 200, "text/html", InformeTerceros(Formulario(cuerpo)));
                else
                    Escribir(respuesta, 404, "text/plain", "No existe " + ruta);
            }
            catch (Exception ex)
            {
                Escribir(respuesta, 500, "text/plain", ex.Message);
            }
        }

        private void Login(Dictionary<string, string> formulario, HttpListenerResponse respuesta)
        {
            string rut = Valor(formulario, "rut") + "-" + Valor(formulario, "dv").ToUpperInvariant();
            string clave;
            if (!_claves.TryGetValue(rut, out clave) || clave != Valor(formulario, "clave"))
            {
                Escribir(respuesta, 200, "text/html", "<html><body>RUT o clave incorrectos.</body></html>");
                return;
            }
            string token = Guid.NewGuid().ToString("N");
            lock (_tokens) _tokens.Add(token);
            respuesta.AppendHeader("Set-Cookie", "TOKEN=" + token + "; path=/");
            respuesta.RedirectLocation = Valor(formulario, "referencia");
            Escribir(respuesta, 302, "text/html", "");
        }

        private string Rcv(string servicio, JObject data)
        {
            string empresa = (string)data["rutEmisor"] + "-" + (string)data["dvEmisor"];
            string periodo = (string)data["ptributario"];
            string operacion = (string)data["operacion"];
            List<string[]> docs = Documentos(empresa, operacion ?? "BOLETA", periodo);
            object respuesta;

            switch (servicio)
            {
                case "getDetalleCompraExport":
                case "getDetalleVentaExport":
                    if (operacion == "VENTA" && docs.Count > LimiteDetalleVentas)
                        return Json(null, 1, "La cantidad de documentos supera el maximo del detalle; solicite el archivo.");
                    respuesta = docs.Count == 0 ? new List<string>() : LineasCsv(operacion, docs);
                    break;
                case "getResumen":
                    respuesta = docs.GroupBy(d => d[4]).Select(g => new
                    {
                        rsmnTipoDocInteger = int.Parse(g.Key, CultureInfo.InvariantCulture),
                        rsmnTotDoc = g.Count(),
                        rsmnMntTotal = g.Sum(d => long.Parse(d[12], CultureInfo.InvariantCulture))
                    }).ToList();
                    break;
                case "getCtrlAsync":
                    string clave = empresa + "|" + periodo + "|" + operacion;
                    lock (_pedidos)
                    {
                        int consultas;
                        bool solicitar = (bool)data["solicitar"];
                        if (solicitar) _pedidos[clave] = 0;
                        if (!_pedidos.TryGetValue(clave, out consultas))
                            respuesta = new { estado = "SIN_SOLICITUD" };
                        else if (solicitar || consultas == 0)
                        {
                            // The first poll after a request still finds the file in process.
                            if (!solicitar) _pedidos[clave] = 1;
                            respuesta = new { estado = "EN_PROCESO" };
                        }
                        else
                        {
                            string id = Guid.NewGuid().ToString("N");
                            lock (_archivos) _archivos[id] = string.Join("\r\n", LineasCsv(operacion, docs)) + "\r\n";
                            respuesta = new { estado = "TERMINADO", urlObtenerArchivoBlob = _base + "archivo/" + id };
                        }
                    }
                    break;
                case "obtieneListaBoletasMes":
                    respuesta = docs.Where(d => d[4] == (string)data["codTipoDoc"]).GroupBy(d => d[8]).Select(g => new
                    {
                        fecha = g.Key,
                        cantidad = g.Count(),
                        montoExento = Suma(g, 9),
                        montoNeto = Suma(g, 10),
                        montoIva = Suma(g, 11),
                        montoTotal = Suma(g, 12)
                    }).ToList();
                    break;
                default:
                    return Json(null, 1, "Servicio no disponible: " + servicio);
            }
            return Json(respuesta, 0, "OK");
        }

        /// <summary>The first line holds the headers; documents are numbered from 1.</summary>
        private static List<string> LineasCsv(string operacion, List<string[]> docs)
        {
            List<string> lineas = new List<string>();
            if (operacion == "COMPRA")
            {
                lineas.Add("Nro;Tipo Doc;Tipo Compra;RUT Proveedor;Razon Social;Folio;Fecha Docto;Fecha Recepcion;Fecha Acuse;Monto Exento;Monto Neto;Monto IVA Recuperable;Monto Iva No Recuperable;Codigo IVA No Rec.;Monto Total");
                lineas.AddRange(docs.Select((d, i) => (i + 1) + ";" + d[4] + ";Del Giro;" + d[5] + ";" + d[6] + ";" + d[7] + ";" + d[8] + ";" + d[8] + ";;" + d[9] + ";" + d[10] + ";" + d[11] + ";0;;" + d[12]));
            }
            else
            {
                lineas.Add("Nro;Tipo Doc;Tipo Venta;Rut cliente;Razon Social;Folio;Fecha Docto;Fecha Recepcion;Fecha Acuse Recibo;Fecha Reclamo;Monto Exento;Monto Neto;Monto IVA;Monto total");
                lineas.AddRange(docs.Select((d, i) => (i + 1) + ";" + d[4] + ";Del Giro;" + d[5] + ";" + d[6] + ";" + d[7] + ";" + d[8] + ";" + d[8] + ";;;" + d[9] + ";" + d[10] + ";" + d[11] + ";" + d[12]));
            }
            return lineas;
        }

        /// <summary>The received fee receipts, written into the page script as the portal does.</summary>
        private string InformeHonorarios(Dictionary<string, string> formulario)
        {
            List<string[]> docs = DocumentosInforme(formulario, "HONORARIO");
            StringBuilder html = new StringBuilder("<html><head><script>\n");
            foreach (string campo in new[] { "rut_arrastre", "dv_arrastre", "anio_consulta", "mes_consulta" })
                html.Append("xml_values['" + campo + "'] = \"" + Valor(formulario, campo) + "\";\n");
            html.Append("xml_values['cant_boletas'] = \"" + docs.Count(d => d[4] == "N") + "\";\nCantidadFilas = " + docs.Count + ";\n");
            for (int i = 0; i < docs.Count; i++)
            {
                string[] d = docs[i];
                string[] rut = d[5].Split('-');
                string n = (i + 1).ToString(CultureInfo.InvariantCulture);
                html.Append("arr_informe_mensual['nroboleta_" + n + "'] = \"" + d[7] + "\";\n");
                html.Append("arr_informe_mensual['estado_" + n + "'] = \"" + d[4] + "\";\n");
                html.Append("arr_informe_mensual['rutemisor_" + n + "'] = \"" + rut[0] + "\";\n");
                html.Append("arr_informe_mensual['dvemisor_" + n + "'] = \"" + rut[1] + "\";\n");
                html.Append("arr_informe_mensual['nombre_emisor_" + n + "'] = \"" + d[6] + "\";\n");
                html.Append("arr_informe_mensual['fecha_boleta_" + n + "'] = \"" + d[8] + "\";\n");
                html.Append("arr_informe_mensual['totalhonorarios_" + n + "'] = formatMiles(\"" + d[10] + "\");\n");
                html.Append("arr_informe_mensual['retencion_receptor_" + n + "'] = formatMiles(\"" + d[11] + "\");\n");
                html.Append("arr_informe_mensual['honorariosliquidos_" + n + "'] = formatMiles(\"" + d[12] + "\");\n");
                html.Append("arr_informe_mensual['codigobarras_" + n + "'] = \"" + rut[0] + d[7] + "\";\n");
            }
            return html.Append("</script></head><body></body></html>").ToString();
        }

        /// <summary>The third-party receipts, as a form of hidden inputs and a table.</summary>
        private string InformeTerceros(Dictionary<string, string> formulario)
        {
            List<string[]> docs = DocumentosInforme(formulario, "HONORARIO_TERCERO");
            StringBuilder html = new StringBuilder("<html><body><form>");
            foreach (string campo in new[] { "rut_arrastre", "dv_arrastre", "anio_consulta", "mes_consulta" })
                html.Append("<input type=\"hidden\" name=\"" + campo + "\" value=\"" + Valor(formulario, campo) + "\">");
            html.Append("<input type=\"hidden\" name=\"cant_boletas\" value=\"" + docs.Count(d => d[4] == "VIGENTE") + "\"></form><table>");
            html.Append("<tr><th>N</th><th>Estado</th><th>Fecha</th><th>RUT</th><th>Nombre</th><th>Brutos</th><th>Retenidos</th><th>Pagado</th></tr>");
            foreach (string[] d in docs)
                html.Append("<tr><td>" + d[7] + "</td><td>" + d[4] + "</td><td>" + d[8] + "</td><td>" + d[5] + "</td><td>" + WebUtility.HtmlEncode(d[6]) +
                    "</td><td>" + d[10] + "</td><td>" + d[11] + "</td><td>" + d[12] + "</td></tr>");
            return html.Append("</table></body></html>").ToString();
        }

        private List<string[]> DocumentosInforme(Dictionary<string, string> formulario, string libro)
        {
            return Documentos(Valor(formulario, "rut_arrastre") + "-" + Valor(formulario, "dv_arrastre"), libro,
                Valor(formulario, "anio_consulta") + Valor(formulario, "mes_consulta"));
        }

        private List<string[]> Documentos(string empresa, string libro, string periodo)
        {
            return _documentos.Where(d => d[1].Equals(empresa, StringComparison.OrdinalIgnoreCase) && d[2] == libro && d[3] == periodo).ToList();
        }

        private static long Suma(IEnumerable<string[]> docs, int columna)
        {
            return docs.Sum(d => long.Parse(d[columna], CultureInfo.InvariantCulture));
        }

        private static string Json(object data, int codigo, string mensaje)
        {
            return JsonConvert.SerializeObject(new { data, respEstado = new { codRespuesta = codigo, msgeRespuesta = mensaje } });
        }

        private static Dictionary<string, string> Formulario(string cuerpo)
        {
            Dictionary<string, string> valores = new Dictionary<string, string>();
            foreach (string par in cuerpo.Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int igual = par.IndexOf('=');
                if (igual > 0) valores[Uri.UnescapeDataString(par.Substring(0, igual))] = Uri.UnescapeDataString(par.Substring(igual + 1).Replace('+', ' '));
            }
            return valores;
        }

        private static string Valor(Dictionary<string, string> valores, string clave)
        {
            string valor;
            return valores.TryGetValue(clave, out valor) ? valor : "";
        }

        private static void Escribir(HttpListenerResponse respuesta, int estado, string tipo, string texto)
        {
            try
            {
                byte[] datos = Encoding.UTF8.GetBytes(texto);
                respuesta.StatusCode = estado;
                respuesta.ContentType = tipo + "; charset=utf-8";
                respuesta.ContentLength64 = datos.Length;
                respuesta.OutputStream.Write(datos, 0, datos.Length);
                respuesta.Close();
            }
            catch (Exception)
            {
                // The client went away; nothing is left to answer.
            }
        }
    }
}
