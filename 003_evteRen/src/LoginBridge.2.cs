/*
 * Handles login, back and saved-user requests from the page. Login calls the validation callback
 * with the client id, user and key. On success it stores the trimmed user name in the settings and
 * calls the success callback; otherwise it sends a fixed error text to the failure callback.
 */
using System;
using System.Runtime.InteropServices;

namespace evteRen
{
    [ComVisible(true)]
    public class LoginBridge
    {
        private Func<string, string, string, bool> _validar;
        private Action<string, string> _ok;
        private Action<string> _fail;
        private Action _volver;

        public LoginBridge(Func<string, string, string, bool> validar,
                           Action<string, string> ok,
                           Action<string> fail,
                           Action volver)
        {
            _validar = validar;
            _ok = ok;
            _fail = fail;
            _volver = volver;
        }

        public void Volver()
        {
            // A null back callback makes this call do nothing.
            if (_volver != null) _volver();
        }

        public string ObtenerUsuarioGuardado()
        {
            // An unset setting returns an empty string instead of null to the page.
            return Properties.Settings.Default.UltimoUsuario ?? string.Empty;
        }

        public void Login(string idCliente, string usuario, string clave)
        {
            if (_validar(idCliente, usuario, clave))
            {
                // The name is saved before _ok runs, so it is kept even if the success handler
                // throws.
                Properties.Settings.Default.UltimoUsuario = (usuario ?? string.Empty).Trim();
                Properties.Settings.Default.Save();
                _ok(idCliente, usuario);
            }
            else _fail("Credenciales incorrectas.");
        }
    }
}
