/*
 * Asks the portal for the monthly report of fee receipts: getDetalleHonorario for the receipts the
 * company received, read by HonorarioCsvConverter and HonConvierteXml from the page script, and
 * getDetalleHonorarioTercero for the third-party receipts, read by HonorarioTerceroHtmlParser from
 * the page's inputs and table. Both return the page as text.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;

namespace sii_api
{
    public static class getDetalleHonorario
    {
        public static string GetInformeMensualHtml(List<Cookie> cookies, string anio, string mes, string rut, string dv, int pagina)
        {
            return Informe("https://loa.sii.cl/cgi_IMT/TMBCOC_InformeMensualBhe.cgi", cookies, anio, mes, rut, dv, pagina);
        }

        internal static string Informe(string url, List<Cookie> cookies, string anio, string mes, string rut, string dv, int pagina)
        {
            string formulario = "rut_arrastre=" + Uri.EscapeDataString(rut ?? "") +
                "&dv_arrastre=" + Uri.EscapeDataString(dv ?? "") +
                "&anio_consulta=" + Uri.EscapeDataString(anio ?? "") +
                "&mes_consulta=" + Uri.EscapeDataString(mes ?? "") +
                "&pagina_solicitada=" + pagina.ToString(CultureInfo.InvariantCulture);
            return SiiPortal.Post(SiiPortal.Url(url), cookies, "application/x-www-form-urlencoded", formulario);
        }
    }

    public static class getDetalleHonorarioTercero
    {
        public static string GetInformeMensualHtml(List<Cookie> cookies, string anio, string mes, string rut, string dv, int pagina)
        {
            return getDetalleHonorario.Informe("https://loa.sii.cl/cgi_IMT/TMBCOC_InformeMensualBteRec.cgi", cookies, anio, mes, rut, dv, pagina);
        }
    }
}
