/*
 * Reads the month's daily totals of sales receipts (boletas, types 39 and 41) and electronic
 * payment vouchers (type 48) from the portal, and turns them into the tabla/fila XML the download
 * service writes as a daily sales file. The portal answers JSON whose data holds one entry per day:
 * fecha (dd/MM/yyyy), cantidad, montoExento, montoNeto, montoIva and montoTotal.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;

namespace sii_api
{
    public static class SiiObtieneListaBoletaMes
    {
        public static string obtieneListaBoletasMes(List<Cookie> cookies, string rut, string dv, string periodo, string tipoDoc, string token)
        {
            return SiiPortal.PostRcv("obtieneListaBoletasMes", cookies, token, new
            {
                rutEmisor = rut, dvEmisor = dv, ptributario = periodo, codTipoDoc = tipoDoc
            });
        }
    }

    public static class BoletasCsvGenerator
    {
        /// <summary>
        /// Merges both lists into one table ordered by day and then type, so each day's type 39
        /// row comes before its type 41 row.
        /// </summary>
        public static string GenerarXmlBoletas(string boletas39, string boletas41)
        {
            return Tabla(Filas(boletas39, "39").Concat(Filas(boletas41, "41")));
        }

        /// <summary>
        /// A blank answer gives no rows; a refused one throws with the portal's message.
        /// </summary>
        internal static IEnumerable<XElement> Filas(string json, string tipoDoc)
        {
            if (string.IsNullOrWhiteSpace(json)) return Enumerable.Empty<XElement>();
            JObject respuesta = SiiRcv.Leer(json);
            JArray dias = respuesta["data"] as JArray ?? new JArray();
            return dias.Select(d => new XElement("fila",
                new XElement("tipo_doc", tipoDoc),
                new XElement("fecha", (string)d["fecha"]),
                new XElement("totalDocumentos", (string)d["cantidad"]),
                new XElement("montoTotal", (string)d["montoTotal"]),
                new XElement("montoNeto", (string)d["montoNeto"]),
                new XElement("montoIva", (string)d["montoIva"]),
                new XElement("montoExento", (string)d["montoExento"]))).ToList();
        }

        internal static string Tabla(IEnumerable<XElement> filas)
        {
            return new XElement("tabla", filas
                .OrderBy(f => DateTime.ParseExact((string)f.Element("fecha"), "dd/MM/yyyy", CultureInfo.InvariantCulture))
                .ThenBy(f => (string)f.Element("tipo_doc"))).ToString(SaveOptions.DisableFormatting);
        }
    }

    public static class PagoElectronicasCsvGenerator
    {
        public static string GenerarXml(string pagos48)
        {
            return BoletasCsvGenerator.Tabla(BoletasCsvGenerator.Filas(pagos48, "48"));
        }
    }
}
