/*
 * Handles login, back and saved-user requests from the page. Login calls the validation callback
 * with the client id, user and key (LoginBridge.cs). On success it stores the trimmed user name in
 * the settings and calls the success callback; otherwise, or when the check throws, it sends an
 * error text to the failure callback.
 */
using System;
using System.Runtime.InteropServices;

namespace evteRen
{
    [ComVisible(true)]
    public partial class LoginBridge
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
    }
}
