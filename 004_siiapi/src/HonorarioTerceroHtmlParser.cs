/*
 * Holds one third-party fee receipt and the parsed report that groups those receipts with the
 * report's period, RUT and count. Every value is kept as text.
 */
using System.Collections.Generic;

namespace sii_api
{
    internal sealed class HonorarioTerceroRow
    {
        public string Numero { get; set; }
        public string Estado { get; set; }
        public string FechaBoleta { get; set; }
        public string RutReceptor { get; set; }
        public string DvReceptor { get; set; }
        public string NombreReceptor { get; set; }
        public string Brutos { get; set; }
        public string Retenidos { get; set; }
        public string Pagado { get; set; }
    }

    internal sealed class HonorarioTerceroReport
    {
        public string Periodo { get; set; }
        public string Rut { get; set; }
        public string Dv { get; set; }
        public string CantidadBoletas { get; set; }
        /// <summary>
        /// Both converters write every entry of this list, and they count its rows when
        /// CantidadBoletas has no digits.
        /// </summary>
        public List<HonorarioTerceroRow> FilasVigentes { get; set; }
    }
}
