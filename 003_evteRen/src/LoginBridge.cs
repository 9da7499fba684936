using System;

// Puente COM: expone el login al HTML vía window.external.
// La validación la provee un delegado.

namespace evteRen
{
    public partial class LoginBridge
    {
        public LoginBridge(Func<string, string, string, bool> validar, Action ok, Action<string> fail)
            : this(validar, (idCliente, usuario) => ok(), fail, null)
        {
        }

        // Llamado desde el HTML: window.external.Login(idCliente, usuario, clave)
        public void Login(string idCliente, string usuario, string clave)
        {
            try
            {
                bool ok = _validar(idCliente, usuario ?? "", clave ?? "");
                if (ok)
                {
                    // The name is saved before _ok runs, so it is kept even if the success handler
                    // throws.
                    Properties.Settings.Default.UltimoUsuario = (usuario ?? string.Empty).Trim();
                    Properties.Settings.Default.Save();
                    _ok(idCliente, usuario);
                }
                else _fail("Credenciales incorrectas o cliente no válido.");
            }
            catch (Exception ex)
            {
                _fail("Error en login: " + ex.Message);
            }
        }
    }
}
