/*
 * Acts as the object that the web page's script calls into. The page can read the last accepted
 * RUT, or ask for one to be validated. The result goes back through the ok or fail callback given
 * at construction, and exceptions are turned into fail messages so none reach the script.
 */
using System;
using System.Runtime.InteropServices;

namespace evteRen
{
    /// <summary>
    /// WebBrowser.ObjectForScripting rejects objects that are not COM-visible.
    /// </summary>
    [ComVisible(true)]
    public class RutBridge
    {
        private readonly Func<string, bool> _validarRut;
        private readonly Action<string> _ok;
        private readonly Action<string> _fail;

        public RutBridge(Func<string, bool> validarRut, Action<string> ok, Action<string> fail)
        {
            _validarRut = validarRut;
            _ok = ok;
            _fail = fail;
        }

        public string ObtenerRutGuardado()
        {
            // Coalescing to an empty string means the script never receives null.
            return evteRen.Properties.Settings.Default.UltimoRut ?? string.Empty;
        }

        public void ValidarRut(string rutSinDv)
        {
            try
            {
                rutSinDv = (rutSinDv ?? "").Trim();
                if (rutSinDv.Length == 0) { _fail.Invoke("Ingrese el RUT."); return; }

                bool ok = _validarRut(rutSinDv);
                if (ok)
                {
                    // The RUT is saved before the ok callback runs. If saving or the callback
                    // throws, the catch reports a fail message instead.
                    evteRen.Properties.Settings.Default.UltimoRut = rutSinDv;
                    evteRen.Properties.Settings.Default.Save();
                    _ok.Invoke(rutSinDv);
                }
                else _fail.Invoke("RUT no encontrado o sin contrato asociado.");
            }
            catch (Exception ex) { _fail.Invoke("Error validando RUT: " + ex.Message); }
        }
    }
}
