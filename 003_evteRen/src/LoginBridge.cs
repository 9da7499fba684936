using System;
using System.Runtime.InteropServices;

// Puente COM: expone el login al HTML vía window.external.
// La validación la provee un delegado.

[ComVisible(true)]
public class LoginBridge
{
    private readonly Func<string, string, string, bool> _validar;
    private readonly Action _ok;
    private readonly Action<string> _fail;

    public LoginBridge(Func<string, string, string, bool> validar, Action ok, Action<string> fail)
    {
        _validar = validar;
        _ok = ok;
        _fail = fail;
    }

    // Llamado desde el HTML: window.external.Login(idCliente, usuario, clave)
    public void Login(string idCliente, string usuario, string clave)
    {
        try
        {
            bool ok = _validar(idCliente, usuario ?? "", clave ?? "");
            if (ok) _ok();
            else _fail("Credenciales incorrectas o cliente no válido.");
        }
        catch (Exception ex)
        {
            _fail("Error en login: " + ex.Message);
        }
    }
}
