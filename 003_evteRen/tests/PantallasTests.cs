/*
 * Exercises the bridges between the screens and the window by calling them directly and recording
 * what reaches their callbacks. Login tests share one xUnit class fixture that starts a
 * `validador.Validador` on port 18090 over a temporary copy of usuarios.txt with one extra user
 * added. The other tests build each bridge with lambdas, so a test sees what the bridge passed on
 * and which message it raised.
 */
using System;
using System.IO;
using Newtonsoft.Json;
using Xunit;

namespace evteRen.Tests
{
    /// <summary>
    /// The screens' bridges as the window joins them; the login asks the sign-in stand-in in
    /// stubs/validador, which App.config points the program at.
    /// </summary>
    public class PantallasTests : IClassFixture<PantallasTests.Validador>
    {
        /// <summary>
        /// Class fixture. xUnit builds it once for the class and disposes it after the last test,
        /// so every login test talks to the same validator.
        /// </summary>
        public sealed class Validador : IDisposable
        {
            /// <summary>
            /// GetTempFileName already creates an empty file, which is why the copy below must be
            /// allowed to overwrite.
            /// </summary>
            private readonly string _datos = Path.GetTempFileName();
            private readonly validador.Validador _validador;
            public Validador()
            {
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "usuarios.txt"), _datos, true);
                // The leading newline keeps the appended record on its own line even when the
                // copied file does not end with one. The name and password carry spaces, &, =, +
                // and #, so a login is tried with characters that have meaning in form bodies.
                File.AppendAllText(_datos, "\nUSUARIO;drasario_prueba;socia & co;pan&vino=2+1 #a;S\n");
                _validador = new validador.Validador(18090, _datos);
            }
            /// <summary>
            /// Stops the validator before deleting its data file.
            /// </summary>
            public void Dispose() { _validador.Dispose(); File.Delete(_datos); }
        }

        /// <summary>
        /// xUnit creates a new instance of the class for each test, so this field and the next
        /// start null in every test.
        /// </summary>
        private string _error;
        private string _ingreso;

        private LoginBridge Login()
        {
            // Each call builds a new bridge whose success callback records "client/user" and whose
            // error callback records the message.
            return new LoginBridge(drasario_descarga.ValidarLogin, (cliente, usuario) => _ingreso = cliente + "/" + usuario, m => _error = m, null);
        }

        [Fact]
        public void Login_UsuarioDelClienteEntraYGuardaElUsuario()
        {
            // The user name has surrounding spaces on purpose.
            Login().Login("1001", " contador ", "clave-prueba");

            // The success callback gets the name with its spaces intact, while the saved last user
            // is expected trimmed.
            Assert.Equal("1001/ contador ", _ingreso);
            Assert.Null(_error);
            Assert.Equal("contador", Properties.Settings.Default.UltimoUsuario);
            // Uses the user appended by the fixture, so the special characters must reach the
            // validator unchanged for this login to succeed.
            Login().Login("1001", "socia & co", "pan&vino=2+1 #a");
            Assert.Equal("1001/socia & co", _ingreso);
        }

        [Fact]
        public void Login_ClaveOClienteDesconocidoNoEntra()
        {
            Login().Login("1001", "contador", "otra");
            Assert.Equal("Credenciales incorrectas o cliente no válido.", _error);
            // Cleared so the next assertion checks a message raised by the second attempt and not
            // one left over.
            _error = null;
            Login().Login("9999", "contador", "clave-prueba");
            Assert.Equal("Credenciales incorrectas o cliente no válido.", _error);
            Assert.Null(_ingreso);
        }

        [Fact]
        public void Login_ErrorAlValidarVuelveComoMensaje()
        {
            bool entro = false;
            // This bridge takes a parameterless success callback and a validator that throws. The
            // test expects the exception's text to come back prefixed with "Error en login: ",
            // with no entry.
            new LoginBridge((c, u, k) => { throw new InvalidOperationException("sin red"); }, () => entro = true, m => _error = m).Login("1", "u", "k");

            Assert.False(entro);
            Assert.Equal("Error en login: sin red", _error);
        }

        [Fact]
        public void Menu_EntregaLaAccionElegidaALaVentana()
        {
            string accion = null;
            new MenuBridge((tipo, empresa, anio) => accion = tipo + "|" + empresa + "|" + anio).Accion("cargas", "1 - 76.086.428-5", "2026");
            Assert.Equal("cargas|1 - 76.086.428-5|2026", accion);
        }

        [Fact]
        public void Rut_VacioNoValidaYElEncontradoSeGuarda()
        {
            string ok = null;
            var rut = new RutBridge(r => r == "76086428", r => ok = r, m => _error = m);

            // A blank RUT is refused with its own message before the validator is asked.
            rut.ValidarRut("  ");
            Assert.Equal("Ingrese el RUT.", _error);
            rut.ValidarRut("11111111");
            Assert.Equal("RUT no encontrado o sin contrato asociado.", _error);
            rut.ValidarRut(" 76086428 ");
            Assert.Equal("76086428", ok);
            Assert.Equal("76086428", rut.ObtenerRutGuardado());
        }

        [Fact]
        public void Empresa_AnioFueraDeRangoNoSeGuardaYLosIdsMalosLleganEnCero()
        {
            string descarga = null;
            var empresa = new EmpresaBridge(id => { }, (e, p, r, c, a, m, f) => descarga = e + "," + p + "," + r + "," + a + "," + m,
                () => { }, id => null, (id, c, n) => null, (id, c, n) => true, false);

            empresa.GuardarUltimoAnioSeleccionado("2021");
            // 2019 is expected to fall outside the accepted range and be ignored, leaving 2021
            // stored.
            empresa.GuardarUltimoAnioSeleccionado("2019");
            Assert.Equal("2021", empresa.ObtenerUltimoAnioSeleccionado());
            // The search callback returns null, yet the bridge is expected to answer an empty JSON
            // array.
            Assert.Equal("[]", empresa.BuscarCuentas("x", "1", ""));

            // The non-numeric company id "x" reaches the download callback as 0.
            empresa.Descargar("x", "2", "76086428-5", "clave", "2026", "7", "");
            Assert.Equal("0,2,76086428-5,2026,7", descarga);
        }

        [Fact]
        public void IvaUsoComun_PorcentajeConComaPasaYElFueraDeReglaSeRechaza()
        {
            decimal recibido = -1;
            // The second callback throws, to check how CalcularFactorVariable reports failures.
            // The third records the factor it receives and answers OK.
            var iva = new IvaUsoComunBridge(null, () => { throw new InvalidOperationException("sin base"); },
                (factor, sinVentas) => { recibido = factor; return new ComprobanteAjusteIvaUsoComun.Resultado { Ok = true, Estado = "OK" }; });

            // A comma decimal is expected to be read as 12.5.
            Assert.True(JsonConvert.DeserializeObject<ComprobanteAjusteIvaUsoComun.Resultado>(iva.Contabilizar("12,5", false)).Ok);
            Assert.Equal(12.5m, recibido);
            // Three or more decimals, above 100 and negative are each expected to give Ok false.
            foreach (string malo in new[] { "12.345", "101", "-1" })
                Assert.False(JsonConvert.DeserializeObject<ComprobanteAjusteIvaUsoComun.Resultado>(iva.Contabilizar(malo, false)).Ok);
            // The thrown exception comes back as JSON with Estado "ERROR" and the exception's
            // message.
            var error = JsonConvert.DeserializeObject<ComprobanteAjusteIvaUsoComun.Resultado>(iva.CalcularFactorVariable());
            Assert.Equal("ERROR", error.Estado);
            Assert.Equal("sin base", error.Mensaje);
        }

        [Fact]
        public void ErroresImportador_IdNoNumericoNoLlegaAlRepositorio()
        {
            bool guardo = false;
            // The save callback sets guardo, so the assertions can tell whether the repository was
            // reached.
            var errores = new ErroresImportadorBridge("1", "07/2026", "COMPRAS", "[]", () => "[]", (id, n, t) => { guardo = true; return null; }, () => { });

            // "12a" is refused with a message before the repository is called; "12" passes and
            // yields an empty string.
            Assert.Equal("Identificador de detalle no válido.", errores.GuardarDetalleError("12a", "1", "2"));
            Assert.False(guardo);
            Assert.Equal(string.Empty, errores.GuardarDetalleError("12", "1", "2"));
            Assert.True(guardo);
        }
    }
}
