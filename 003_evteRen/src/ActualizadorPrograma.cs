/*
 * Downloads a ZIP over HTTPS into a new temporary folder, extracts the one executable whose name
 * matches the ZIP's, and returns that executable's path. DescargarEjecutable first passes the
 * configured address through CrearDireccionSegura, which adds a missing scheme and rejects
 * anything that is not HTTPS. Every failed check ends in InvalidOperationException.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Net;

namespace evteRen
{
    internal static class ActualizadorPrograma
    {
        public static string DescargarEjecutable(string urlConfigurada)
        {
            Uri origen = CrearDireccionSegura(urlConfigurada);
            // AbsolutePath leaves out any query string, so a trailing ?v=2 does not become part of
            // the file name.
            string nombreZip = Path.GetFileName(origen.AbsolutePath);
            if (!nombreZip.EndsWith(".zip", StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("La URL de actualizacion debe apuntar a un archivo ZIP.");
            }

            // The executable name comes from the ZIP name: evteRen_2.zip leads to a search for
            // evteRen_2.exe.
            string nombreExe = Path.GetFileNameWithoutExtension(nombreZip) + ".exe";
            // Each call gets its own folder, named with a 32-digit GUID, so an earlier download is
            // never overwritten.
            string carpetaTemporal = Path.Combine(
                Path.GetTempPath(),
                "EvteRen_Actualizacion_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(carpetaTemporal);

            string rutaZip = Path.Combine(carpetaTemporal, nombreZip);
            string rutaExe = Path.Combine(carpetaTemporal, nombreExe);

            // The OR adds TLS 1.2 to the process-wide protocol set and keeps the protocols that
            // are already enabled.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
            using (WebClient cliente = new WebClient())
            {
                cliente.DownloadFile(origen, rutaZip);
            }

            using (ZipArchive zip = ZipFile.OpenRead(rutaZip))
            {
                ZipArchiveEntry entrada = null;
                // Entries are matched by file name alone and ignore case, so the executable may
                // sit in any folder of the archive. A second match is rejected rather than picking
                // one of them.
                foreach (ZipArchiveEntry item in zip.Entries)
                {
                    if (string.Equals(Path.GetFileName(item.FullName), nombreExe, StringComparison.OrdinalIgnoreCase))
                    {
                        if (entrada != null)
                        {
                            throw new InvalidOperationException("El ZIP contiene mas de un ejecutable llamado " + nombreExe + ".");
                        }
                        entrada = item;
                    }
                }

                if (entrada == null)
                {
                    throw new InvalidOperationException("El ZIP no contiene el ejecutable esperado: " + nombreExe + ".");
                }

                using (Stream origenEntrada = entrada.Open())
                using (FileStream destinoExe = File.Create(rutaExe))
                {
                    origenEntrada.CopyTo(destinoExe);
                }
            }

            return rutaExe;
        }

        private static Uri CrearDireccionSegura(string urlConfigurada)
        {
            string url = (urlConfigurada ?? string.Empty).Trim();
            if (string.IsNullOrWhiteSpace(url))
            {
                throw new InvalidOperationException("No esta configurada la URL de actualizacion en parametro.url_version.");
            }

            if (!url.StartsWith("http://", StringComparison.OrdinalIgnoreCase)
                && !url.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
            {
                url = "https://" + url;
            }

            Uri destino;
            if (!Uri.TryCreate(url, UriKind.Absolute, out destino)
                || !string.Equals(destino.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("La URL del instalador debe usar HTTPS.");
            }

            return destino;
        }
    }
}
