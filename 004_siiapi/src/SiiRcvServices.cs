/*
 * Calls of the purchase and sales register (RCV) services. Each answer is JSON with a data part
 * and a respEstado whose codRespuesta is 0 when the call was served. The detail exports give the
 * file's lines in data, the first being the column headers; the summary gives one entry per
 * document type with its count in rsmnTotDoc; the asynchronous control gives the state of a
 * requested sales file and, once ready, the address it is downloaded from.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace sii_api
{
    public static class SiiDetalleCompraExportService
    {
        public static string GetDetalleCompraExport(List<Cookie> cookies, string rut, string dv, string periodo, int codTipoDoc, string accion, string token)
        {
            return SiiPortal.PostRcv("getDetalleCompraExport", cookies, token, new
            {
                rutEmisor = rut, dvEmisor = dv, ptributario = periodo, codTipoDoc, operacion = "COMPRA", estadoContab = "REGISTRO", accionRecaptcha = accion
            });
        }
    }

    public static class SiiDetalleVentaExportService
    {
        public static string GetDetalleVentaExport(List<Cookie> cookies, string rut, string dv, string periodo, int codTipoDoc, string accion, string token)
        {
            return SiiPortal.PostRcv("getDetalleVentaExport", cookies, token, new
            {
                rutEmisor = rut, dvEmisor = dv, ptributario = periodo, codTipoDoc, operacion = "VENTA", estadoContab = "REGISTRO", accionRecaptcha = accion
            });
        }
    }

    public static class SiiExportSaver
    {
        /// <summary>
        /// Writes the export's lines to a new CSV in the folder and returns its path. A refused
        /// call throws with the portal's message, and an export without lines throws "Respuesta
        /// sin data", which the download service reads as a period without documents.
        /// </summary>
        public static string SaveCsvFromJson(string json, string carpeta)
        {
            JObject respuesta = SiiRcv.Leer(json);
            JArray lineas = respuesta["data"] as JArray;
            if (lineas == null || lineas.Count == 0)
                throw new Exception("Respuesta sin data");

            Directory.CreateDirectory(carpeta);
            string ruta = Path.Combine(carpeta, "RCV_" + DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture) + ".csv");
            File.WriteAllText(ruta, string.Join("\r\n", lineas.Select(l => (string)l)) + "\r\n", new UTF8Encoding(false));
            return ruta;
        }
    }

    public static class SiiRcvResumenService
    {
        public static string GetResumen(List<Cookie> cookies, string rut, string dv, string periodo, string operacion, string estadoContab, string token)
        {
            return SiiPortal.PostRcv("getResumen", cookies, token, new
            {
                rutEmisor = rut, dvEmisor = dv, ptributario = periodo, operacion, estadoContab
            });
        }

        /// <summary>
        /// Adds the document counts of every type in the summary; a refused call throws.
        /// </summary>
        public static long GetTotDocRes(string respuesta)
        {
            JObject json = SiiRcv.Leer(respuesta);
            JArray tipos = json["data"] as JArray;
            return tipos == null ? 0 : tipos.Sum(t => (long?)t["rsmnTotDoc"] ?? 0);
        }
    }

    public static class SiiGetCtrlAsync
    {
        /// <summary>
        /// With solicitar true the portal starts preparing the file; otherwise it reports how far
        /// the last request got.
        /// </summary>
        public static string GetCtrlAsync(List<Cookie> cookies, string rut, string dv, string periodo, string operacion, string codTipoDoc,
            string totalDocumentos, bool solicitar, string token)
        {
            return SiiPortal.PostRcv("getCtrlAsync", cookies, token, new
            {
                rutEmisor = rut, dvEmisor = dv, ptributario = periodo, operacion, codTipoDoc, totalDocumentos, solicitar
            });
        }
    }

    public static class SiiCtrlAsyncHelper
    {
        /// <summary>
        /// Returns the file address once the portal gives one, "EN_PROCESO" while it is still
        /// preparing it, and an empty text when nothing was requested.
        /// </summary>
        public static string GetUrlObtenerArchivoBlob(string respuesta)
        {
            JObject json = SiiRcv.Leer(respuesta);
            JToken data = json["data"];
            if (data == null || data.Type != JTokenType.Object) return string.Empty;
            string url = (string)data["urlObtenerArchivoBlob"];
            if (!string.IsNullOrEmpty(url)) return url;
            return (string)data["estado"] == "EN_PROCESO" ? "EN_PROCESO" : string.Empty;
        }
    }

    public static class SiiArchivoDownloader
    {
        /// <summary>
        /// Saves the file at the address given by the portal to destino, replacing any file
        /// there, and returns destino.
        /// </summary>
        public static string DescargarArchivo(string url, string destino, List<Cookie> cookies)
        {
            HttpWebRequest request = SiiPortal.Crear(new Uri(url), cookies);
            string carpeta = Path.GetDirectoryName(destino);
            if (!string.IsNullOrEmpty(carpeta)) Directory.CreateDirectory(carpeta);
            using (WebResponse response = request.GetResponse())
            using (Stream origen = response.GetResponseStream())
            using (FileStream archivo = File.Create(destino))
                origen.CopyTo(archivo);
            return destino;
        }
    }

    internal static class SiiRcv
    {
        /// <summary>
        /// Parses an answer and throws with the portal's message when it refused the call.
        /// </summary>
        public static JObject Leer(string json)
        {
            JObject respuesta = JObject.Parse(json);
            JToken estado = respuesta["respEstado"];
            if (estado != null && ((int?)estado["codRespuesta"] ?? 0) != 0)
                throw new Exception((string)estado["msgeRespuesta"] ?? "El SII rechazo la consulta.");
            return respuesta;
        }
    }
}
