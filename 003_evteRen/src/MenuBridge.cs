/*
 * Lets the menu page report a chosen action. Accion hands the action type, company and year to the
 * host's callback; without one it shows them in an information message box.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace evteRen
{
    [ComVisible(true)]
    public class MenuBridge
    {
        private readonly Action<string, string, string> _onAccion;

        public MenuBridge(Action<string, string, string> onAccion = null)
        {
            _onAccion = onAccion;
        }

        public void Accion(string tipo, string empresa, string anio)
        {
            if (_onAccion != null) { _onAccion(tipo, empresa, anio); return; }
            MessageBox.Show(
                "Tipo: " + tipo + "\nEmpresa: " + empresa + "\nAño: " + anio,
                "Acción seleccionada",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information);
        }
    }
}
