/*
 * Gives the company page's script access to the screen's actions: choosing a company, starting a
 * download, going back, and reading, searching and saving default accounts. Each method parses the
 * string ids sent by the page and forwards them to callbacks supplied by the host, returning JSON
 * text or a boolean. It also reads and writes, in the user settings, the last year chosen for a
 * new load, limited to a fixed range.
 */
using System;
using System.Runtime.InteropServices;
using Newtonsoft.Json;

namespace evteRen
{
    /// <summary>
    /// ComVisible is required for WebBrowser.ObjectForScripting to accept the instance, and the
    /// page calls these public methods through window.external.
    /// </summary>
    [ComVisible(true)]
    public class EmpresaBridge
    {
        private readonly Action<int> _onSeleccion;
        private readonly Action<int, int, string, string, string, string, string> _onDescargar;
        private readonly Action _onVolver;
		private readonly Func<int, CuentasDefectoItem> _onObtenerCuentas;
        private readonly Func<int, string, string, System.Collections.Generic.List<CuentaPlanItem>> _onBuscarCuentas;
        private readonly Func<int, string, string, bool> _onGuardarCuenta;
        private readonly bool _contabilidadSimplificada;

        public EmpresaBridge(Action<int> onSeleccion, Action<int, int, string, string, string, string, string> onDescargar, Action onVolver, Func<int, CuentasDefectoItem> onObtenerCuentas, Func<int, string, string, System.Collections.Generic.List<CuentaPlanItem>> onBuscarCuentas, Func<int, string, string, bool> onGuardarCuenta, bool contabilidadSimplificada)
        {
            _onSeleccion = onSeleccion;
            _onDescargar = onDescargar;
            _onVolver = onVolver;
            _onObtenerCuentas = onObtenerCuentas;
            _onBuscarCuentas = onBuscarCuentas;
            _onGuardarCuenta = onGuardarCuenta;
            _contabilidadSimplificada = contabilidadSimplificada;
        }

        public void EmpresaSeleccionada(string id)
        {
            int val;
            if (int.TryParse(id, out val))
                _onSeleccion(val);
        }

        public string ObtenerCuentasDefecto(string idEmpresa)
        {
            int id;
            // An id that cannot be parsed returns an empty JSON object without calling the
            // callback. A null result from the callback serializes as the text null.
            if (!int.TryParse(idEmpresa, out id)) return "{}";
            var item = _onObtenerCuentas(id);
            return JsonConvert.SerializeObject(item);
        }

        public string BuscarCuentas(string idEmpresa, string codigo, string nombre)
        {
            int id;
            // A bad id returns an empty JSON array, so the page can always treat the result as a
            // list.
            if (!int.TryParse(idEmpresa, out id)) return "[]";
            var items = _onBuscarCuentas(id, codigo, nombre);
            return JsonConvert.SerializeObject(items);
        }

        public bool GuardarCuentaDefecto(string idEmpresa, string campo, string codigo)
        {
            int id;
            // A bad id reports failure without calling the save callback.
            if (!int.TryParse(idEmpresa, out id)) return false;
            return _onGuardarCuenta(id, campo, codigo);
        }
		
        public void Descargar(
            string idEmpresa,
            string idProceso,
            string rut,
            string claveSii,
            string anio,
            string mes,
            string fechaVencimiento)
        {
            int empresa;
			// Parse failures are ignored, so a non-numeric idEmpresa or idProceso reaches the
			// callback as 0. The other values pass through as unparsed text.
			int.TryParse(idEmpresa, out empresa);

            int proceso;
            int.TryParse(idProceso, out proceso);

            _onDescargar(empresa, proceso, rut, claveSii, anio, mes, fechaVencimiento);
        }

        public string ObtenerUltimoAnioSeleccionado()
        {
            string config = Properties.Settings.Default.UltimoAnioNuevaCarga;
            int anio;
            // The accepted range is 2020 through the later of the current year and 2032. For
            // example, a stored 2019, an empty setting or non-numeric text all make the method
            // return the current year.
            int max = Math.Max(DateTime.Now.Year, 2032);
            if (!int.TryParse(config, out anio) || anio < 2020 || anio > max)
            {
                anio = DateTime.Now.Year;
            }
            return anio.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }

        public void GuardarUltimoAnioSeleccionado(string valor)
        {
            int anio;
            int max = Math.Max(DateTime.Now.Year, 2032);
            // Uses the same range as the read side, so an out-of-range or non-numeric value is
            // ignored and the previous setting stays.
            if (!int.TryParse(valor, out anio) || anio < 2020 || anio > max)
            {
                return;
            }
            Properties.Settings.Default.UltimoAnioNuevaCarga = anio.ToString(System.Globalization.CultureInfo.InvariantCulture);
            // Save persists the setting, so the choice survives a restart.
            Properties.Settings.Default.Save();
        }

        public bool EsContabilidadSimplificada()
        {
            return _contabilidadSimplificada;
        }

        public void Volver()
        {
            _onVolver();
        }
    }
}
