/*
 * Applies the SQL update script shipped with the application: it locates version_sql.sql from the
 * folder named by the RutaScriptsSql app setting, splits it into batches and runs each one against
 * the SQL database. The folder is searched from the application base directory upward, then from
 * the current directory, and the first match wins.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Text;

namespace evteRen
{
    public sealed class VersionSql
    {
        private const string NombreArchivo = "version_sql.sql";
        private const string ClaveRuta = "RutaScriptsSql";

        /// <summary>
        /// Returns how many batches ran. Batches are split only on the exact text ";GO",
        /// case-sensitive, so a GO without a semicolon right before it stays inside its batch.
        /// </summary>
        public int Aplicar(DB dbSql)
        {
            if (dbSql == null)
                throw new ArgumentNullException("dbSql");

            var rutaArchivo = ResolverRutaArchivo();
            var script = File.ReadAllText(rutaArchivo, Encoding.UTF8);
            var bloques = script.Split(new[] { ";GO" }, StringSplitOptions.RemoveEmptyEntries);
            var ejecutados = 0;

            foreach (var bloque in bloques)
            {
                if (string.IsNullOrWhiteSpace(bloque))
                    continue;

                dbSql.update_sql(bloque);
                ejecutados++;
            }

            // Whitespace-only batches are skipped, so a file holding only separators and blanks
            // still ends here and throws.
            if (ejecutados == 0)
                throw new InvalidDataException("El archivo de versión SQL no contiene instrucciones: " + rutaArchivo);

            return ejecutados;
        }

        private static string ResolverRutaArchivo()
        {
            var rutaConfigurada = ConfigurationManager.AppSettings[ClaveRuta];
            if (string.IsNullOrWhiteSpace(rutaConfigurada))
                throw new ConfigurationErrorsException("Falta configurar " + ClaveRuta + " en App.config.");

            var relativa = rutaConfigurada.Trim().Replace('/', Path.DirectorySeparatorChar);
            var carpetaInicial = new List<string>();
            var carpetaBase = AppDomain.CurrentDomain.BaseDirectory;

            // Collects the base directory and up to five ancestors, six folders at most, nearest
            // first.
            for (var nivel = 0; !string.IsNullOrWhiteSpace(carpetaBase) && nivel <= 5; nivel++)
            {
                AgregarCarpetaUnica(carpetaInicial, carpetaBase);
                var padre = Directory.GetParent(carpetaBase);
                carpetaBase = padre == null ? null : padre.FullName;
            }

            AgregarCarpetaUnica(carpetaInicial, Environment.CurrentDirectory);

            // For each folder, tries folder plus the configured path first, then only the last
            // segment of that path; for Scripts/Sql the second try is folder/Sql/version_sql.sql.
            foreach (var carpeta in carpetaInicial)
            {
                var directa = Path.GetFullPath(Path.Combine(carpeta, relativa));
                var archivoDirecto = Path.Combine(directa, NombreArchivo);
                if (File.Exists(archivoDirecto))
                    return archivoDirecto;

                var nombreCarpeta = Path.GetFileName(relativa.TrimEnd(Path.DirectorySeparatorChar));
                if (!string.IsNullOrWhiteSpace(nombreCarpeta))
                {
                    var porNombre = Path.Combine(carpeta, nombreCarpeta, NombreArchivo);
                    if (File.Exists(porNombre))
                        return porNombre;
                }
            }

            throw new FileNotFoundException(
                "No se encontró " + NombreArchivo + " en la ruta configurada '" + rutaConfigurada + "'.",
                rutaConfigurada);
        }

        /// <summary>
        /// Normalizes to a full path and compares case-insensitively, so a folder reached two ways
        /// is searched once; insertion order is kept as search priority.
        /// </summary>
        private static void AgregarCarpetaUnica(List<string> carpetas, string carpeta)
        {
            if (string.IsNullOrWhiteSpace(carpeta))
                return;

            var completa = Path.GetFullPath(carpeta);
            foreach (var existente in carpetas)
            {
                if (string.Equals(existente, completa, StringComparison.OrdinalIgnoreCase))
                    return;
            }

            carpetas.Add(completa);
        }
    }
}
