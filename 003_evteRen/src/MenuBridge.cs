/*
 * Lets the menu page report a chosen action. Accion shows the action type, company and year in an
 * information message box and does nothing else.
 */
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace evteRen
{
    [ComVisible(true)]
    public class MenuBridge
    {
        public void Accion(string tipo, string empresa, string anio)
        {
            MessageBox.Show(
                "Tipo: " + tipo + "\nEmpresa: " + empresa + "\nAño: " + anio,
                "Acción seleccionada",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information);
        }
    }
}
