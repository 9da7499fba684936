/*
 * Stand-in for the sign-in service that the desktop login asks (drasario.ImportadorSIIWEB's
 * buscar_base_datos and valida_usuario); it is not that service. A loopback HTTP server with the
 * two pages they read: valida_cliente.aspx?cliente= gives the client's nombre_base, and
 * valida_cliente_usuario.aspx?usuario=&nombre_base=&clave= gives the user's permiso, both as
 * <tabla><fila>...</fila></tabla>, and an empty <tabla/> for anyone not listed in usuarios.txt.
 * Point the program at it with the appSettings key UrlValidador.
 *
 *     mono stubs/validador/bin/Debug/net48/validador.exe [port, default 8090] [data file]
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security;
using System.Text;
using System.Threading;

namespace validador
{
    public sealed class Validador : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly Dictionary<string, string> _bases = new Dictionary<string, string>();
        private readonly Dictionary<string, string> _permisos = new Dictionary<string, string>();

        public static void Main(string[] args)
        {
            int puerto = args.Length > 0 ? int.Parse(args[0], CultureInfo.InvariantCulture) : 8090;
            string datos = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "usuarios.txt");
            using (new Validador(puerto, datos))
            {
                Console.WriteLine("Sign-in stand-in on http://127.0.0.1:" + puerto + "/ (Ctrl+C ends it)");
                Thread.Sleep(Timeout.Infinite);
            }
        }

        public Validador(int puerto, string rutaDatos)
        {
            foreach (string linea in File.ReadAllLines(rutaDatos))
            {
                string[] campos = linea.Split(';');
                if (campos[0] == "CLIENTE") _bases[campos[1]] = campos[2];
                else if (campos[0] == "USUARIO") _permisos[campos[1] + ";" + campos[2] + ";" + campos[3]] = campos[4];
            }
            _listener.Prefixes.Add("http://127.0.0.1:" + puerto + "/");
            _listener.Start();
            new Thread(Escuchar) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Close();
        }

        private void Escuchar()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext contexto;
                try { contexto = _listener.GetContext(); }
                catch (Exception) { return; }
                string valor = null;
                var consulta = contexto.Request.QueryString;
                string pagina = contexto.Request.Url.AbsolutePath;
                if (pagina.EndsWith("/valida_cliente.aspx", StringComparison.OrdinalIgnoreCase))
                    _bases.TryGetValue(consulta["cliente"] ?? "", out valor);
                else if (pagina.EndsWith("/valida_cliente_usuario.aspx", StringComparison.OrdinalIgnoreCase))
                    _permisos.TryGetValue(consulta["nombre_base"] + ";" + consulta["usuario"] + ";" + consulta["clave"], out valor);
                string campo = pagina.EndsWith("usuario.aspx", StringComparison.OrdinalIgnoreCase) ? "permiso" : "nombre_base";
                string xml = valor == null ? "<tabla />"
                    : "<tabla><fila><" + campo + ">" + SecurityElement.Escape(valor) + "</" + campo + "></fila></tabla>";
                byte[] cuerpo = Encoding.UTF8.GetBytes(xml);
                contexto.Response.ContentType = "text/xml; charset=utf-8";
                contexto.Response.OutputStream.Write(cuerpo, 0, cuerpo.Length);
                contexto.Response.Close();
            }
        }
    }
}
