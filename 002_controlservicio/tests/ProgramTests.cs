/*
 * Calls the control program's entry point in-process through reflection and checks the exit codes
 * it returns: 1 for an unknown option or bad arguments, 2 once valid arguments name a service that
 * is not registered.
 */
using System.IO;
using Xunit;

namespace control_servicio.Tests
{
    public class ProgramTests
    {
        private static int Ejecutar(params string[] args)
        {
            // The cast needs Main to take a string array and return int.
            return (int)typeof(FormularioServicio).Assembly.EntryPoint.Invoke(null, new object[] { args });
        }

        [Fact]
        public void ModoLineaDeComandosDevuelveElCodigoDeSalida()
        {
            // This executable is never created; only the last argument, 0 or 1, decides between
            // exit codes 1 and 2.
            string ruta = Path.Combine(Path.GetTempPath(), "servicio_no_registrado", "servicio_no_registrado.exe");

            Assert.Equal(1, Ejecutar("--desconocido"));
            Assert.Equal(1, Ejecutar("--detener-servicio", "servicio_no_registrado", ruta, "0"));
            Assert.Equal(1, Ejecutar("--esperar-inicio", "servicio_no_registrado", "x"));
            Assert.Equal(2, Ejecutar("--detener-servicio", "servicio_no_registrado", ruta, "1"));
        }
    }
}
