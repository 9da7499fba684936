/*
 * Reads SQL connection settings from an XML side file in the application folder, and decrypts
 * values that carry the "ENC1:" prefix; Cifrar produces such values. The settings are parsed once,
 * on the first LeerConfiguracionSql call, into a dictionary that ignores key case, and each lookup
 * passes the stored text through Leer. An encrypted value is base64 of salt, IV, AES-256-CBC
 * ciphertext and an HMAC-SHA256 tag. A 64-byte PBKDF2 output from the fixed password and that salt
 * supplies both the encryption key and the signing key. Leer checks the tag before decrypting, so
 * an altered value throws instead of decrypting.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace tarea_descarga_sii
{
    internal static class ConfiguracionCifrada
    {
        private const string ArchivoDatosSql = "drasario_datos.dll";
        private const string PrefijoCifrado = "ENC1:";
        private const string ContrasenaConfiguracion = "<CONTRASENA_CONFIGURACION>";
        /// <summary>
        /// Each value has its own salt, so Leer repeats the 100,000-iteration derivation for every
        /// encrypted value it reads.
        /// </summary>
        private const int IteracionesDerivacion = 100000;
        private const int LargoSal = 16;
        private const int LargoVector = 16;
        private const int LargoFirma = 32;
        private static readonly object BloqueoLectura = new object();
        /// <summary>
        /// This is null until the first lookup, then filled once and afterwards only read.
        /// </summary>
        private static Dictionary<string, string> _valoresSql;

        public static string LeerConfiguracionSql(string clave)
        {
            // The double check means only one thread parses the file, and later calls skip the
            // lock.
            if (_valoresSql == null)
            {
                lock (BloqueoLectura)
                {
                    if (_valoresSql == null)
                    {
                        _valoresSql = CargarValoresSql();
                    }
                }
            }

            string valor;
            // An unknown key gives null. A known key is run through Leer on every lookup, because
            // only the stored text is kept.
            return _valoresSql.TryGetValue(clave, out valor) ? Leer(valor) : null;
        }

        private static Dictionary<string, string> CargarValoresSql()
        {
            // The file is looked up in the application base folder, not in the current working
            // directory.
            string ruta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ArchivoDatosSql);
            if (!File.Exists(ruta))
            {
                throw new FileNotFoundException("No se encontró el archivo auxiliar de conexiones SQL: " + ruta, ruta);
            }

            XmlDocument documento = new XmlDocument();
            // With no resolver, external DTDs or entities referenced by the file are not fetched.
            documento.XmlResolver = null;
            documento.Load(ruta);
            XmlNodeList nodos = documento.SelectNodes("/configuration/appSettings/add");
            Dictionary<string, string> valores = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            // Only add elements with a non-blank key and a value attribute are kept, and a
            // repeated key keeps its last value.
            foreach (XmlNode nodo in nodos)
            {
                XmlAttribute clave = nodo.Attributes["key"];
                XmlAttribute valor = nodo.Attributes["value"];
                if (clave != null && valor != null && !string.IsNullOrWhiteSpace(clave.Value))
                {
                    valores[clave.Value] = valor.Value;
                }
            }

            return valores;
        }

        public static string Leer(string valor)
        {
            // Null, empty or unprefixed text is returned unchanged, so plain settings are read as
            // they are.
            if (string.IsNullOrEmpty(valor) || !valor.StartsWith(PrefijoCifrado, StringComparison.Ordinal))
            {
                return valor;
            }

            byte[] bytes;

            try
            {
                bytes = Convert.FromBase64String(valor.Substring(PrefijoCifrado.Length));
            }
            catch (FormatException ex)
            {
                throw new InvalidOperationException("Un valor cifrado del archivo de configuración no tiene formato válido.", ex);
            }

            // The minimum is 16 salt + 16 IV + 32 tag + one 16-byte AES block = 80 bytes; a
            // five-character value encrypts to one block and so to exactly 80 bytes.
            int longitudMinimaCifrada = LargoVector + LargoSal + LargoFirma + 16;
            if (bytes.Length < longitudMinimaCifrada)
            {
                throw new InvalidOperationException("Un valor cifrado del archivo de configuración está incompleto.");
            }

            byte[] sal = new byte[LargoSal];
            byte[] vector = new byte[LargoVector];
            Buffer.BlockCopy(bytes, 0, sal, 0, sal.Length);
            Buffer.BlockCopy(bytes, sal.Length, vector, 0, vector.Length);

            // The remaining ciphertext must be a whole number of 16-byte blocks, which is what CBC
            // with PKCS7 padding produces.
            int largoCifrado = bytes.Length - LargoSal - LargoVector - LargoFirma;
            if (largoCifrado <= 0 || largoCifrado % 16 != 0)
            {
                throw new InvalidOperationException("Un valor cifrado del archivo de configuración está dañado.");
            }

            // The signed span is everything before the tag: 32 + n bytes, that is, the 16-byte
            // salt plus the 16-byte IV plus the n-byte ciphertext, the same span Cifrar signs.
            byte[] datosFirmados = new byte[LargoSal + LargoVector + largoCifrado];
            Buffer.BlockCopy(bytes, 0, datosFirmados, 0, datosFirmados.Length);

            byte[] firmaRecibida = new byte[LargoFirma];
            Buffer.BlockCopy(bytes, datosFirmados.Length, firmaRecibida, 0, firmaRecibida.Length);

            byte[] llave = DerivarLlave(sal);
            byte[] firmaCalculada;
            using (HMACSHA256 hmac = new HMACSHA256(ExtraerLlaveFirma(llave)))
            {
                firmaCalculada = hmac.ComputeHash(datosFirmados);
            }

            // A failed tag check throws before any decryption is attempted.
            if (!CompararFirmas(firmaRecibida, firmaCalculada))
            {
                throw new InvalidOperationException("No se pudo validar un valor cifrado del archivo de configuración.");
            }

            // The ciphertext starts at offset 32, right after the salt and IV.
            byte[] cifrado = new byte[largoCifrado];
            Buffer.BlockCopy(bytes, LargoSal + LargoVector, cifrado, 0, cifrado.Length);

            using (AesManaged aes = new AesManaged())
            {
                aes.KeySize = 256;
                aes.BlockSize = 128;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (MemoryStream entrada = new MemoryStream(cifrado))
                using (ICryptoTransform transformador = aes.CreateDecryptor(ExtraerLlaveCifrado(llave), vector))
                using (CryptoStream flujo = new CryptoStream(entrada, transformador, CryptoStreamMode.Read))
                using (StreamReader lector = new StreamReader(flujo))
                {
                    // The text is decoded by StreamReader as UTF-8, matching the StreamWriter in
                    // Cifrar.
                    return lector.ReadToEnd();
                }
            }
        }

        /// <summary>
        /// Null is encrypted as an empty string, so Leer later returns "" rather than null for it.
        /// </summary>
        public static string Cifrar(string valor)
        {
            if (valor == null)
            {
                valor = string.Empty;
            }

            byte[] sal = new byte[LargoSal];
            byte[] vector = new byte[LargoVector];
            // A fresh random salt and IV on each call make two encryptions of the same text
            // differ.
            using (RandomNumberGenerator generador = RandomNumberGenerator.Create())
            {
                generador.GetBytes(sal);
                generador.GetBytes(vector);
            }

            byte[] llave = DerivarLlave(sal);

            byte[] cifrado;
            using (AesManaged aes = new AesManaged())
            {
                aes.KeySize = 256;
                aes.BlockSize = 128;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (MemoryStream salida = new MemoryStream())
                using (ICryptoTransform transformador = aes.CreateEncryptor(ExtraerLlaveCifrado(llave), vector))
                using (CryptoStream flujo = new CryptoStream(salida, transformador, CryptoStreamMode.Write))
                using (StreamWriter escritor = new StreamWriter(flujo))
                {
                    escritor.Write(valor);
                    escritor.Flush();
                    // FlushFinalBlock writes the padded last block before ToArray is read; without
                    // it, the output would lack that block.
                    flujo.FlushFinalBlock();
                    cifrado = salida.ToArray();
                }
            }

            byte[] datosFirmados = new byte[sal.Length + vector.Length + cifrado.Length];
            Buffer.BlockCopy(sal, 0, datosFirmados, 0, sal.Length);
            Buffer.BlockCopy(vector, 0, datosFirmados, sal.Length, vector.Length);
            Buffer.BlockCopy(cifrado, 0, datosFirmados, sal.Length + vector.Length, cifrado.Length);

            byte[] firma;
            using (HMACSHA256 hmac = new HMACSHA256(ExtraerLlaveFirma(llave)))
            {
                firma = hmac.ComputeHash(datosFirmados);
            }

            // The output layout is salt(16) | IV(16) | ciphertext | tag(32), base64-encoded after
            // "ENC1:"; the 80-byte minimum case becomes 108 base64 characters.
            byte[] resultado = new byte[datosFirmados.Length + firma.Length];
            Buffer.BlockCopy(datosFirmados, 0, resultado, 0, datosFirmados.Length);
            Buffer.BlockCopy(firma, 0, resultado, datosFirmados.Length, firma.Length);
            return PrefijoCifrado + Convert.ToBase64String(resultado);
        }

        /// <summary>
        /// Bytes 0–31 of the 64-byte output become the AES key and bytes 32–63 the HMAC key.
        /// </summary>
        private static byte[] DerivarLlave(byte[] sal)
        {
            using (Rfc2898DeriveBytes derivador = new Rfc2898DeriveBytes(ContrasenaConfiguracion, sal, IteracionesDerivacion))
            {
                return derivador.GetBytes(64);
            }
        }

        private static byte[] ExtraerLlaveCifrado(byte[] llave)
        {
            byte[] resultado = new byte[LargoFirma];
            Buffer.BlockCopy(llave, 0, resultado, 0, resultado.Length);
            return resultado;
        }

        private static byte[] ExtraerLlaveFirma(byte[] llave)
        {
            byte[] resultado = new byte[LargoFirma];
            Buffer.BlockCopy(llave, LargoFirma, resultado, 0, resultado.Length);
            return resultado;
        }

        /// <summary>
        /// Every byte is compared and the differences are ORed together, so the loop runs the full
        /// length wherever a mismatch occurs; null or unequal lengths return false.
        /// </summary>
        private static bool CompararFirmas(byte[] primera, byte[] segunda)
        {
            if (primera == null || segunda == null || primera.Length != segunda.Length)
            {
                return false;
            }

            int diferencia = 0;
            for (int i = 0; i < primera.Length; i++)
            {
                diferencia |= primera[i] ^ segunda[i];
            }

            return diferencia == 0;
        }
    }
}
