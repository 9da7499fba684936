/*
 * Tests the download service from the outside and from the inside. One test runs the built
 * executable under mono and checks its exit codes. Another round-trips values through
 * ConfiguracionCifrada. The last one reaches the non-public book download by reflection and runs
 * it against a local portal that serves fixture data.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Xunit;

namespace tarea_descarga_sii.Tests
{
    public class ServicioTests
    {
        /// <summary>
        /// The test run's output folder. Ejecutar starts the executable from here, and the local
        /// portal reads datos.txt from here.
        /// </summary>
        private static readonly string Carpeta = AppDomain.CurrentDomain.BaseDirectory;

        /// <summary>
        /// Starts "mono tarea_descarga_sii.exe" plus the arguments and returns the process exit
        /// code, so mono must be reachable and the executable copied next to the tests.
        /// </summary>
        private static int Ejecutar(string argumentos)
        {
            var inicio = new ProcessStartInfo("mono", "tarea_descarga_sii.exe " + argumentos)
            {
                WorkingDirectory = Carpeta,
                UseShellExecute = false,
                RedirectStandardError = true
            };
            using (Process proceso = Process.Start(inicio))
            {
                // Standard error is drained before WaitForExit so that a full redirected pipe
                // cannot block the child while the test waits for it.
                proceso.StandardError.ReadToEnd();
                proceso.WaitForExit();
                return proceso.ExitCode;
            }
        }

        [Fact]
        public void Comandos_ArgumentosMalosDan1YServicioNoRegistradoDa2()
        {
            // Only the final argument differs from the next call but one: 0 is rejected as a bad
            // argument (1), while 1 gets past validation to the service lookup, which gives 2 for
            // a name with no registered service.
            Assert.Equal(1, Ejecutar("--detener-servicio tarea_descarga_sii tarea_descarga_sii.exe 0"));
            Assert.Equal(1, Ejecutar("--ESPERAR-INICIO tarea_descarga_sii"));
            Assert.Equal(2, Ejecutar("--detener-servicio tarea_descarga_sii tarea_descarga_sii.exe 1"));
        }

        [Fact]
        public void Configuracion_CifradoVuelveAlTextoYElAlteradoSeRechaza()
        {
            // The result is "ENC1:" plus Base64. Encrypting the same text twice gives different
            // outputs, and Leer returns text without the prefix unchanged.
            string cifrado = ConfiguracionCifrada.Cifrar("clave de prueba");

            Assert.StartsWith("ENC1:", cifrado);
            Assert.NotEqual(cifrado, ConfiguracionCifrada.Cifrar("clave de prueba"));
            Assert.Equal("clave de prueba", ConfiguracionCifrada.Leer(cifrado));
            Assert.Equal("texto plano", ConfiguracionCifrada.Leer("texto plano"));

            // Substring(5) drops the "ENC1:" prefix. Flipping one bit of byte 20 must make Leer
            // fail with the validation message, and "AAAA" (three bytes) must be rejected as well.
            byte[] bytes = Convert.FromBase64String(cifrado.Substring(5));
            bytes[20] ^= 1;
            var ex = Assert.Throws<InvalidOperationException>(() => ConfiguracionCifrada.Leer("ENC1:" + Convert.ToBase64String(bytes)));
            Assert.Equal("No se pudo validar un valor cifrado del archivo de configuración.", ex.Message);
            Assert.Throws<InvalidOperationException>(() => ConfiguracionCifrada.Leer("ENC1:AAAA"));
        }

        [Fact]
        public void Configuracion_LeeLasClavesSqlDelArchivoAuxiliar()
        {
            // The key usuariosql must yield "desarrollo", and an absent key yields null rather
            // than an exception.
            Assert.Equal("desarrollo", ConfiguracionCifrada.LeerConfiguracionSql("usuariosql"));
            Assert.Null(ConfiguracionCifrada.LeerConfiguracionSql("Otra"));
        }

        [Fact]
        public void Descarga_GuardaComprasVentasYHonorariosDelMesDesdeElPortal()
        {
            // The local portal listens on port 18092 for the whole using block and serves what
            // datos.txt holds.
            using (new sii_portal.PortalSii(18092, Path.Combine(Carpeta, "datos.txt")))
            {
                sii_api.SiiLoginResult login = sii_api.SiiPortalLogin.Login("76086428-5", "76086428", "5", "clave-prueba", "https://www4.sii.cl/consdcvinternetui/");
                string token = evteRen.sii_sesion.ObtenerToken(login);
                Type servicio = typeof(ServicioDescargaAutomatica);
                // ContextoEmpresa is a non-public nested type and DescargarLibro a non-public
                // static method, so both are found by name; renaming either breaks this test only
                // when it runs.
                object contexto = Activator.CreateInstance(servicio.GetNestedType("ContextoEmpresa", BindingFlags.NonPublic));
                contexto.GetType().GetProperty("Rut").SetValue(contexto, "76086428");
                contexto.GetType().GetProperty("Dv").SetValue(contexto, "5");
                MethodInfo descargar = servicio.GetMethod("DescargarLibro", BindingFlags.NonPublic | BindingFlags.Static);
                // A new GUID-named temp folder per run keeps files from earlier runs from
                // satisfying the assertions.
                string carpeta = Path.Combine(Path.GetTempPath(), "tarea_descarga_sii_tests", Guid.NewGuid().ToString("N"));
                Directory.CreateDirectory(carpeta);

                // DescargarLibro takes the login, the token, the company context, the book name,
                // the period as a yyyymm integer and the target folder, and returns the saved
                // file's path.
                string compras = File.ReadAllText((string)descargar.Invoke(null, new object[] { login, token, contexto, "COMPRAS", 202607, carpeta }));
                string ventas = File.ReadAllText((string)descargar.Invoke(null, new object[] { login, token, contexto, "VENTAS", 202607, carpeta }));
                // A file that the portal is still preparing is waited for.
                sii_api.SiiGetCtrlAsync.GetCtrlAsync(login.CookieList, "76086428", "5", "202607", "VENTA", "", "4", true, token);
                // The sales book is downloaded a second time after that call, and the new file
                // must still hold the customer.
                Assert.Contains("MARIA SOTO", File.ReadAllText((string)descargar.Invoke(null, new object[] { login, token, contexto, "VENTAS", 202607, carpeta })));
                string honorarios = File.ReadAllText((string)descargar.Invoke(null, new object[] { login, token, contexto, "RETENCION", 202607, carpeta }));

                Assert.Contains("FERRETERIA EL CLAVO LTDA", compras);
                Assert.Contains("1501", compras);
                Assert.Contains("MARIA SOTO", ventas);
                Assert.Contains("403", ventas);
                // The fee lines are semicolon-separated, with the RUT number and its check digit
                // in separate fields before the name.
                Assert.Contains("55;12345678;5;MARIA SOTO", honorarios);
                Assert.Contains("7;11111111;1;JUAN PEREZ", honorarios);
            }
        }
    }
}
