/*
 * Tests for the data helpers. They check how DB builds its connection string and how VersionSql
 * reports a failed batch. They also cover which Access files DB_access.SeleccionarBaseDatosLocal
 * accepts, the argument checks of the VAT adjustment, the redaction done by ErrorLog.SanitizarSql,
 * and the URL checks of the program updater.
 */
using System;
using System.IO;
using Xunit;

namespace evteRen.Tests
{
    public class DatosTests
    {
        [Fact]
        public void Db_ServidorConocidoVaAlHostDelAjuste()
        {
            Assert.Contains("Server=127.0.0.1;", new DB("203.0.113.1", "drasario_prueba", "desarrollo", "x").ConnectionString);
            Assert.Contains("Server=sql.example;", new DB("sql.example", "drasario_prueba", "desarrollo", "x").ConnectionString);
        }

        [Fact]
        public void VersionSql_EjecutaElScriptEntregadoPorLotes()
        {
            // With no SQL Server the first batch fails, and the error carries its text.
            var ex = Assert.Throws<Exception>(() => new VersionSql().Aplicar(new DB("sql.example", "drasario_prueba", "desarrollo", "x")));
            // The failing batch's SQL text must appear in the exception message.
            Assert.Contains("CREATE TABLE sii_sesion", ex.Message);
        }

        [Fact]
        public void Access_BaseDelSitioSeCreaDesdeBlancoYLasReservadasNo()
        {
            // The output folder's base directory gets fixture files for importador.mdb and
            // blanco.mdb. The target file is deleted so that selection has to create it.
            string carpeta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "base");
            Directory.CreateDirectory(carpeta);
            File.WriteAllText(Path.Combine(carpeta, "importador.mdb"), "central");
            File.WriteAllText(Path.Combine(carpeta, "blanco.mdb"), "plantilla");
            File.Delete(Path.Combine(carpeta, "drasario_prueba.mdb"));

            // The returned path must hold the blanco.mdb content, so a missing database file is
            // created as a copy of it.
            string ruta = DB_access.SeleccionarBaseDatosLocal("drasario_prueba");

            Assert.Equal("plantilla", File.ReadAllText(ruta));
            // The names blanco and importador are refused with InvalidOperationException, and a
            // name with a relative path is refused with ArgumentException.
            Assert.Throws<InvalidOperationException>(() => DB_access.SeleccionarBaseDatosLocal("blanco"));
            Assert.Throws<InvalidOperationException>(() => DB_access.SeleccionarBaseDatosLocal("importador"));
            Assert.Throws<ArgumentException>(() => DB_access.SeleccionarBaseDatosLocal("../otra"));
        }

        [Fact]
        public void IvaUsoComun_PeriodoYCargaFueraDeRangoSeRechazanAntesDeConsultar()
        {
            var iva = new ComprobanteAjusteIvaUsoComun();
            var db = new DB("sql.example", "drasario_prueba", "desarrollo", "x");

            // Month 13, company 0 and import id 0 must each throw before any query reaches the
            // server, and ParamName names the argument at fault.
            Assert.Equal("mes", Assert.Throws<ArgumentOutOfRangeException>(() => iva.LeerFactorGuardado(db, 1, 2026, 13)).ParamName);
            Assert.Equal("empresa", Assert.Throws<ArgumentOutOfRangeException>(() => iva.CalcularFactorVariable(db, 0, 2026, 7)).ParamName);
            Assert.Equal("idImportador", Assert.Throws<ArgumentOutOfRangeException>(() => iva.LeerNumeroComprobanteGuardado(db, 1, 0, 2026, 7)).ParamName);
        }

        [Fact]
        public void ErrorLog_OcultaClavesYSesionesDelSql()
        {
            // Both the clave_sii value and the session text inserted into sii_sesion must be gone,
            // and the key value must be replaced by [REDACTADO].
            string sql = ErrorLog.SanitizarSql("UPDATE admempresa SET clave_sii='secreta' WHERE empresa=1; " +
                "INSERT INTO sii_sesion (rut, fecha_uso, sesion) VALUES (N'1', GETDATE(), N'[cookies]')");

            Assert.DoesNotContain("secreta", sql);
            Assert.DoesNotContain("[cookies]", sql);
            Assert.Contains("clave_sii='[REDACTADO]'", sql);
        }

        [Fact]
        public void Actualizador_SoloAceptaZipPorHttps()
        {
            // A plain http address is refused with a message naming HTTPS, and an address of a
            // .exe file with one naming ZIP.
            Assert.Contains("HTTPS", Assert.Throws<InvalidOperationException>(() => ActualizadorPrograma.DescargarEjecutable("http://127.0.0.1/evteRen.zip")).Message);
            Assert.Contains("ZIP", Assert.Throws<InvalidOperationException>(() => ActualizadorPrograma.DescargarEjecutable("127.0.0.1/evteRen.exe")).Message);
        }
    }
}
