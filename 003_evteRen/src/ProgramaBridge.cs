/*
 * Forwards the page's program choice to the host callback after converting the id text to an
 * integer.
 */
using System;
using System.Runtime.InteropServices;

namespace evteRen
{
    [ComVisible(true)]
    public class ProgramaBridge
    {
        private readonly Action<int, string> _onAceptar;

        public ProgramaBridge(Action<int, string> onAceptar)
        {
            _onAceptar = onAceptar;
        }

        public void Aceptar(string id, string nombre)
        {
            int p = 0;
            // A non-numeric id is passed on as 0, and the name is forwarded unchanged.
            int.TryParse(id, out p);
            _onAceptar(p, nombre);
        }
    }
}
