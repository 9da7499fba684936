/*
 * Plain data holders: every type here is a set of auto-properties with no logic, validation or
 * constructor. Members that are never set keep the language defaults: 0 for int, false for bool,
 * and null for strings and for the IdDetalles lists. Dates are kept as strings, so their format is
 * whatever the code that fills them writes.
 */
using System.Collections.Generic;

namespace evteRen
{
    /// <summary>
    /// CargaItem and DatosCargaContable repeat most fields under the same names, except that the
    /// record count is Registros here and RegistrosTotal there. Unlike the other types, neither
    /// class is sealed.
    /// </summary>
    public class CargaItem
    {
        public int IdImportador { get; set; }
        public int Empresa { get; set; }
        public string Libro { get; set; }
        public int Anio { get; set; }
        public int Periodo { get; set; }
        public int Registros { get; set; }
        public int ProcesadosOk { get; set; }
        public int RegistrosPendientes { get; set; }
        public int ProcesadosError { get; set; }
        public int ComprobantesSubidos { get; set; }
        public int CuentasPendientes { get; set; }
        public string FechaCarga { get; set; }
        public string Estado { get; set; }
        public string DetalleEstado { get; set; }
        public string IvaUsoComun { get; set; }
        public string NumeroComprobanteIvaUsoComun { get; set; }
        public string FechaComprobante { get; set; }
        public string FechaVencimiento { get; set; }
        /// <summary>
        /// NroComprobante is an int while NumeroComprobanteIvaUsoComun is a string. A missing
        /// number therefore shows as 0 in the first and as null in the second.
        /// </summary>
        public int NroComprobante { get; set; }
    }

    public class DatosCargaContable
    {
        public int Empresa { get; set; }
        public int IdImportador { get; set; }
        public string Libro { get; set; }
        public int Anio { get; set; }
        public int Periodo { get; set; }
        public int NroComprobante { get; set; }
        public string FechaComprobante { get; set; }
        public string FechaVencimiento { get; set; }
        public int RegistrosTotal { get; set; }
        public int ProcesadosOk { get; set; }
        public int ProcesadosError { get; set; }
        public int RegistrosPendientes { get; set; }
        public int CuentasPendientes { get; set; }
        public string CuentaVentaAfecta { get; set; }
        public string CuentaVentaExenta { get; set; }
    }

    /// <summary>
    /// Total and Neto are strings here, not decimals like MontoTotal in the document types, so any
    /// arithmetic on them needs parsing first.
    /// </summary>
    public sealed class DetalleErrorImportadorItem
    {
        public int IdDetalle { get; set; }
        public string Libro { get; set; }
        public string Rut { get; set; }
        public string RazonSocial { get; set; }
        public string TipoDocumento { get; set; }
        public string Folio { get; set; }
        public string FechaDocumento { get; set; }
        public string Total { get; set; }
        public string Neto { get; set; }
        public string GlosaError { get; set; }
    }

    public sealed class CuentaPlanItem
    {
        public string Codigo { get; set; }
        public string Nombre { get; set; }
        public bool RequiereAuxiliar { get; set; }
    }

    public sealed class AuxiliarPlanItem
    {
        public string Tipo { get; set; }
        public string Codigo { get; set; }
        public string Nombre { get; set; }
        public string Rut { get; set; }
    }

    public sealed class CuentasDefectoItem
    {
        public string Compra { get; set; }
        public string Retencion { get; set; }
        public string VentaAfecta { get; set; }
        public string VentaExenta { get; set; }
    }

    /// <summary>
    /// Documentos is an int count and MontoTotal a decimal amount. Cuenta, Auxiliar and CentroCosto
    /// each have their own bool flag, and nothing here ties a flag to its value, so a non-empty
    /// Cuenta can still carry CuentaGuardada false.
    /// </summary>
    public sealed class ProveedorCompraItem
    {
        public string Rut { get; set; }
        public string RazonSocial { get; set; }
        public int Documentos { get; set; }
        public decimal MontoTotal { get; set; }
        public string Cuenta { get; set; }
        public string NombreCuenta { get; set; }
        public bool CuentaGuardada { get; set; }
        public string Auxiliar { get; set; }
        public string NombreAuxiliar { get; set; }
        public bool AuxiliarGuardado { get; set; }
        public bool RequiereAuxiliar { get; set; }
        public string FoliosBusqueda { get; set; }
        public string CentroCosto { get; set; }
        public bool CentroGuardado { get; set; }
        public string Observacion { get; set; }
    }

    public sealed class DocumentoCompraItem
    {
        public string Rut { get; set; }
        public string TipoDocumento { get; set; }
        public string RazonSocial { get; set; }
        public string Folio { get; set; }
        public string Fecha { get; set; }
        public decimal MontoTotal { get; set; }
        /// <summary>
        /// IdDetalles is not initialised, so it stays null until a caller assigns a list. Adding to
        /// it before then throws NullReferenceException.
        /// </summary>
        public List<int> IdDetalles { get; set; }
        public string Cuenta { get; set; }
        public string NombreCuenta { get; set; }
        public bool CuentaGuardada { get; set; }
        public string Auxiliar { get; set; }
        public string NombreAuxiliar { get; set; }
        public bool AuxiliarGuardado { get; set; }
        public bool RequiereAuxiliar { get; set; }
        public string CentroCosto { get; set; }
        public bool CentroGuardado { get; set; }
        public string Observacion { get; set; }
    }

    public sealed class DocumentoVentaItem
    {
        public string Rut { get; set; }
        public string TipoDocumento { get; set; }
        public string RazonSocial { get; set; }
        public string Folio { get; set; }
        public string Fecha { get; set; }
        public decimal MontoTotal { get; set; }
        public List<int> IdDetalles { get; set; }
        /// <summary>
        /// Unlike DocumentoCompraItem, this type has two account fields, CuentaAfecta and
        /// CuentaExenta, with a single CuentaGuardada flag for both, and no auxiliary fields.
        /// </summary>
        public string CuentaAfecta { get; set; }
        public string NombreCuentaAfecta { get; set; }
        public string CuentaExenta { get; set; }
        public string NombreCuentaExenta { get; set; }
        public bool CuentaGuardada { get; set; }
        public string CentroCosto { get; set; }
        public bool CentroGuardado { get; set; }
        public string Observacion { get; set; }
    }
}
