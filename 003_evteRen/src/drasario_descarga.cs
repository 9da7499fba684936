/*
 * The program's window: one WebBrowser that shows the HTML screens in turn and joins their
 * callbacks to the repositories. The login asks the sign-in service (appSettings UrlValidador)
 * for the client's database and the user's permission, then opens the menu. The menu's entries
 * open the program choice (central SQL database, keys ServidorCentral and BaseCentral), the
 * company search by RUT, the loads of a company (the Access importer), a new download from the
 * SII and the scheduled downloads. A chosen program fixes the SQL server and database that the
 * company screens use, with the credentials in UsuarioSql and ClaveSql.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace evteRen
{
    public class drasario_descarga : Form
    {
        /// <summary>
        /// Indexed by idProceso minus one in Descargar: 1 is COMPRAS, 2 is VENTAS and 3 is
        /// RETENCION. Any other id throws IndexOutOfRangeException.
        /// </summary>
        private static readonly string[] Procesos = { "COMPRAS", "VENTAS", "RETENCION" };

        /// <summary>
        /// The only control; each screen object writes its page into this same browser, replacing
        /// the previous one.
        /// </summary>
        private readonly WebBrowser _browser = new WebBrowser { Dock = DockStyle.Fill };
        private readonly ImportadorAccessRepository _repositorio = new ImportadorAccessRepository();
        private readonly TareasDescargaRepository _tareas = new TareasDescargaRepository();
        /// <summary>
        /// Refilled together in ElegirPrograma. The list holds the display names, and the
        /// dictionary maps a company id to its RUT without dots, for example "76.086.428-5" stored
        /// as "76086428-5".
        /// </summary>
        private readonly List<EmpresaItem> _empresas = new List<EmpresaItem>();
        private readonly Dictionary<int, string> _rutEmpresas = new Dictionary<int, string>();
        /// <summary>
        /// _idCliente and _usuario are set by the login, _servidor and _baseDatos by the program
        /// choice. Until then they are empty strings, and CrearDb receives them as they are.
        /// </summary>
        private string _idCliente = string.Empty;
        private string _usuario = string.Empty;
        private string _servidor = string.Empty;
        private string _baseDatos = string.Empty;
        /// <summary>
        /// Set in ElegirPrograma, then passed to the new-load screen and to every import made by
        /// Descargar.
        /// </summary>
        private bool _contabilidadSimplificada;
        /// <summary>
        /// Id of the current company. It is 0 when the chosen program has no companies, and many
        /// callbacks overwrite it before redrawing a screen.
        /// </summary>
        private int _empresa;

        public drasario_descarga()
        {
            Text = "Descargas SII";
            Width = 1100;
            Height = 760;
            Controls.Add(_browser);
            Load += (sender, e) => MostrarLogin();
        }

        /// <summary>
        /// Returns the trimmed appSettings value, or the default when the key is missing, empty or
        /// only whitespace; for example "  valor " gives "valor".
        /// </summary>
        private static string Ajuste(string clave, string valorPredeterminado)
        {
            string valor = ConfigurationManager.AppSettings[clave];
            return string.IsNullOrWhiteSpace(valor) ? valorPredeterminado : valor.Trim();
        }

        private void MostrarLogin()
        {
            // LoginHtml gets three things: the validator, a success callback that stores the
            // trimmed client and user (null becomes empty) and opens the menu, and Close, which
            // shuts the window.
            new LoginHtml(_browser, ValidarLogin, (cliente, usuario) =>
            {
                _idCliente = (cliente ?? string.Empty).Trim();
                _usuario = (usuario ?? string.Empty).Trim();
                MostrarMenu();
            }, Close).Mostrar();
        }

        /// <summary>
        /// The client number must name a database, and the user must have a permission on it.
        /// </summary>
        internal static bool ValidarLogin(string idCliente, string usuario, string clave)
        {
            // Trailing slashes are removed from the validator URL. A missing setting leaves an
            // empty URL.
            string url = Ajuste("UrlValidador", string.Empty).TrimEnd('/');
            var validador = new drasario.ImportadorSIIWEB();
            string baseDatos = validador.buscar_base_datos((idCliente ?? string.Empty).Trim(), url);
            // An unknown client fails before the user is checked, so the password only ever
            // reaches valida_usuario.
            if (string.IsNullOrWhiteSpace(baseDatos)) return false;
            string permiso = validador.valida_usuario(usuario.Trim(), clave, baseDatos, url);
            return !string.IsNullOrWhiteSpace(permiso);
        }

        private void MostrarMenu()
        {
            // The menu lists the company names of the chosen program, so it is empty before a
            // program is picked.
            new MenuHtml(_browser, _usuario, _empresas.Select(e => e.Nombre).ToArray(), AccionMenu).Mostrar();
        }

        /// <summary>
        /// tipo is one of the menu page's entries; a company named on the menu becomes the
        /// current one.
        /// </summary>
        internal void AccionMenu(string tipo, string empresa, string anio)
        {
            // The company is matched by its exact display name "id - ruc". No match leaves
            // _empresa unchanged, and an unknown tipo does nothing.
            EmpresaItem elegida = _empresas.FirstOrDefault(e => e.Nombre == empresa);
            if (elegida != null) _empresa = elegida.Id;
            switch (tipo)
            {
                case "programa": MostrarProgramas(); break;
                case "rut": MostrarRut(); break;
                case "cargas": MostrarCargas(); break;
                case "nueva_carga": MostrarNuevaCarga(); break;
                case "automatizacion": MostrarAutomatizacion(); break;
            }
        }

        private DB CrearDb(string servidor, string baseDatos)
        {
            // Server and database come from the caller; the SQL user and password always come from
            // UsuarioSql and ClaveSql.
            return new DB(servidor, baseDatos, Ajuste("UsuarioSql", "desarrollo"), Ajuste("ClaveSql", ""));
        }

        /// <summary>
        /// Fill opens and closes the connection itself. Each SqlParameter can belong to only one
        /// command, so callers must build new parameters for every call.
        /// </summary>
        private DataTable Consultar(string servidor, string baseDatos, string sql, params SqlParameter[] parametros)
        {
            using (var conexion = new SqlConnection(CrearDb(servidor, baseDatos).ConnectionString))
            using (var comando = new SqlCommand(sql, conexion))
            using (var adaptador = new SqlDataAdapter(comando))
            {
                comando.Parameters.AddRange(parametros);
                var tabla = new DataTable();
                adaptador.Fill(tabla);
                return tabla;
            }
        }

        private void MostrarProgramas()
        {
            // The central database is located by ServidorCentral and BaseCentral, and the client's
            // programs come back ordered by id_programa_web.
            DataTable filas = Consultar(Ajuste("ServidorCentral", "sql-central.example"), Ajuste("BaseCentral", "drasario_prod_drasario"),
                "SELECT c.id_programa_web, c.base, s.instancia FROM cliente_producto_web c " +
                "INNER JOIN servidor s ON s.servidor=c.servidor WHERE c.nro_cliente=@cliente ORDER BY c.id_programa_web",
                new SqlParameter("@cliente", _idCliente));
            // ProgramaItem.Id is the row index, not the program id. The callback maps that index
            // back into the captured filas table to read the program id, instance and database.
            var programas = filas.Rows.Cast<DataRow>()
                .Select((fila, i) => new ProgramaItem { Id = i, Nombre = Convert.ToString(fila["base"], CultureInfo.InvariantCulture) })
                .ToList();
            new ProgramaHtml(_browser, programas, (i, nombre) =>
            {
                DataRow fila = filas.Rows[i];
                ElegirPrograma(Convert.ToInt32(fila["id_programa_web"], CultureInfo.InvariantCulture),
                    Convert.ToString(fila["instancia"], CultureInfo.InvariantCulture), Convert.ToString(fila["base"], CultureInfo.InvariantCulture));
                MostrarMenu();
            }).Mostrar();
        }

        /// <summary>
        /// As the download service does: program 3, or a client number starting with T, is
        /// simplified accounting. The database's SQL version scripts run, its Access file is
        /// selected and its companies are read.
        /// </summary>
        private void ElegirPrograma(int idPrograma, string servidor, string baseDatos)
        {
            _servidor = servidor;
            _baseDatos = baseDatos;
            // For example, program 3 with any client, or any program with client "t100" (the
            // comparison ignores case), turns on simplified accounting.
            _contabilidadSimplificada = idPrograma == 3 || _idCliente.StartsWith("T", StringComparison.OrdinalIgnoreCase);
            // ConSql connects using _servidor and _baseDatos, so they must be assigned first. The
            // version scripts run before the company table is read.
            ConSql(db => new VersionSql().Aplicar(db));
            DB_access.SeleccionarBaseDatosLocal(_baseDatos);
            _empresas.Clear();
            _rutEmpresas.Clear();
            // Both company collections are cleared first, so companies from a previous program
            // cannot remain. A repeated id appears twice in the list but keeps only its last RUT
            // in the dictionary.
            foreach (DataRow fila in Consultar(_servidor, _baseDatos, "SELECT empresa, ruc FROM admempresa ORDER BY empresa").Rows)
            {
                int id = Convert.ToInt32(fila["empresa"], CultureInfo.InvariantCulture);
                string ruc = Convert.ToString(fila["ruc"], CultureInfo.InvariantCulture).Trim();
                _empresas.Add(new EmpresaItem { Id = id, Nombre = id + " - " + ruc });
                _rutEmpresas[id] = ruc.Replace(".", "");
            }
            // The first company becomes the current one; with no companies the current id is 0.
            _empresa = _empresas.Count > 0 ? _empresas[0].Id : 0;
        }

        /// <summary>
        /// Opens a new DB on the chosen server and database for each call. It closes the DB in
        /// finally even when accion throws, and the exception still reaches the caller.
        /// </summary>
        private T ConSql<T>(Func<DB, T> accion)
        {
            DB db = CrearDb(_servidor, _baseDatos);
            db.Open();
            try { return accion(db); }
            finally { db.Close(); }
        }

        private void MostrarRut()
        {
            // The search callback sets _empresa on a match. The continuation ignores the RUT it
            // receives and shows the loads of whatever company is current.
            new RutHtml(_browser, BuscarEmpresaPorRut, rut => MostrarCargas()).Mostrar();
        }

        /// <summary>
        /// Finds, among the chosen program's companies, the one whose RUT has this number.
        /// </summary>
        internal bool BuscarEmpresaPorRut(string rutSinDv)
        {
            // A match needs the stored RUT to start with the number plus a hyphen. "76086428"
            // matches "76086428-5" but not "760864280-1", and input with dots never matches
            // because stored RUTs have none.
            foreach (var par in _rutEmpresas)
            {
                if (par.Value.StartsWith(rutSinDv + "-", StringComparison.OrdinalIgnoreCase))
                {
                    _empresa = par.Key;
                    return true;
                }
            }
            return false;
        }

        private string NombreEmpresa()
        {
            EmpresaItem item = _empresas.FirstOrDefault(e => e.Id == _empresa);
            // Falls back to the bare id when the current company is not in the list, for example 0
            // with no program chosen.
            return item == null ? _empresa.ToString(CultureInfo.InvariantCulture) : item.Nombre;
        }

        private static string PeriodoTexto(DatosCargaContable datos)
        {
            // For example, period 7 of 2026 gives "07/2026".
            return datos.Periodo.ToString("00", CultureInfo.InvariantCulture) + "/" + datos.Anio;
        }

        private string RutEmpresa(int empresa)
        {
            string rut;
            return _rutEmpresas.TryGetValue(empresa, out rut) ? rut : string.Empty;
        }

        private void MostrarCargas()
        {
            // The loads screen receives the current company's loads and one callback per action.
            // The last callback deletes an unprocessed month and then redraws the screen.
            new CargasHtml(_browser, _empresas, _empresa, _repositorio.ListarCargas(_empresa),
                MostrarSeleccionEmpresa, MostrarNuevaCarga, MostrarAutomatizacion, ConfigurarCuentas,
                GenerarComprobantes, AbrirIvaUsoComun, VerErrores, EliminarComprobantes,
                id => { _repositorio.BorrarMesSinProcesar(_empresa, id); MostrarCargas(); }).Mostrar();
        }

        private void MostrarSeleccionEmpresa()
        {
            new SeleccionEmpresaHtml(_browser, _empresas, _empresa, id => { _empresa = id; MostrarCargas(); }, MostrarCargas).Mostrar();
        }

        private void MostrarNuevaCarga()
        {
            // Picking a company here only sets _empresa without redrawing. Descargar is the action
            // that starts a download.
            new EmpresaHtml(_browser, _empresas, id => _empresa = id, Descargar, MostrarCargas,
                id => _repositorio.ObtenerCuentasDefecto(id),
                (id, codigo, nombre) => _repositorio.BuscarCuentasPlan(id, codigo, nombre),
                (id, campo, codigo) => { _repositorio.GuardarCuentaDefecto(id, campo, codigo); return true; },
                _contabilidadSimplificada).Mostrar();
        }

        /// <summary>
        /// idProceso 1, 2 and 3 are the purchase, sales and fee books. The book of the month is
        /// downloaded with the company's SII key, saved under CarpetaDescargas and imported.
        /// </summary>
        private void Descargar(int empresa, int idProceso, string rut, string claveSii, string anio, string mes, string fechaVencimiento)
        {
            _empresa = empresa;
            string libro = Procesos[idProceso - 1];
            string rutLimpio = (rut ?? string.Empty).Replace(".", "").Trim();
            // The RUT must contain a hyphen; without one LastIndexOf returns -1 and Substring
            // throws. For example, "76.086.428-k" gives number "76086428" and check digit "K".
            int guion = rutLimpio.LastIndexOf('-');
            string numero = rutLimpio.Substring(0, guion);
            string dv = rutLimpio.Substring(guion + 1).ToUpperInvariant();
            // For example, year "2026" and month "7" give "202607".
            string periodo = anio + mes.PadLeft(2, '0');
            // The session is started with the program's SQL database open. An empty token stops
            // the download with a message before any folder is created.
            sii_api.SiiLoginResult login = ConSql(db => sii_sesion.inicio_sesion(db, numero, dv, claveSii));
            string token = sii_sesion.ObtenerToken(login);
            if (token.Length == 0)
            {
                MessageBox.Show("No se pudo iniciar sesion en el SII; revise el RUT y la clave SII.", "Nueva carga");
                return;
            }
            // For example, purchases of 76086428-5 go to CarpetaDescargas\76086428-5\COMPRAS, or
            // to the temp folder's EvteRen\Descargas when the setting is missing.
            string carpeta = Path.Combine(Ajuste("CarpetaDescargas", Path.Combine(Path.GetTempPath(), "EvteRen", "Descargas")), numero + "-" + dv, libro);
            Directory.CreateDirectory(carpeta);
            string archivo;
            // Purchases and sales are fetched as export JSON and saved as CSV. Fees merge two
            // monthly HTML reports into one CSV, for example honorario_760864285_202607.csv.
            if (libro == "COMPRAS")
                archivo = sii_api.SiiExportSaver.SaveCsvFromJson(sii_api.SiiDetalleCompraExportService.GetDetalleCompraExport(
                    login.CookieList, numero, dv, periodo, 0, "RCV_DDETC", token), carpeta);
            else if (libro == "VENTAS")
                archivo = sii_api.SiiExportSaver.SaveCsvFromJson(sii_api.SiiDetalleVentaExportService.GetDetalleVentaExport(
                    login.CookieList, numero, dv, periodo, 0, "RCV_DDETV", token), carpeta);
            else
                archivo = sii_api.HonorarioCsvConverter.ConvertirHtmlACsvTercero(
                    sii_api.getDetalleHonorario.GetInformeMensualHtml(login.CookieList, anio, mes.PadLeft(2, '0'), numero, dv, 0),
                    sii_api.getDetalleHonorarioTercero.GetInformeMensualHtml(login.CookieList, anio, mes.PadLeft(2, '0'), numero, dv, 0),
                    Path.Combine(carpeta, "honorario_" + numero + dv + "_" + periodo + ".csv"));
            // The year and month are parsed only here, after the file has been saved, so
            // non-numeric text throws FormatException at this point.
            string resultado = _repositorio.ImportarArchivo(empresa, _idCliente, libro, int.Parse(anio, CultureInfo.InvariantCulture),
                int.Parse(mes, CultureInfo.InvariantCulture), archivo, _contabilidadSimplificada, fechaVencimiento);
            MessageBox.Show(resultado, "Nueva carga");
            MostrarCargas();
        }

        private void ConfigurarCuentas(int idImportador)
        {
            // Sales-like books (VENTAS, BOLETA, PAGO_ELEC) open the document screen for sales. Any
            // other book opens the supplier screen, and RETENCION turns it into the fee-provider
            // version.
            DatosCargaContable datos = _repositorio.ObtenerDatosCargaContable(_empresa, idImportador);
            string periodo = PeriodoTexto(datos);
            List<CuentaPlanItem> centros = _repositorio.ListarCentrosCosto(_empresa);
            // Both lookups are shared by the supplier screen and, through MostrarDocumentosCompra,
            // by the document screen.
            Func<string, string, List<CuentaPlanItem>> buscar = (codigo, nombre) => _repositorio.BuscarCuentasPlan(_empresa, codigo, nombre);
            Func<string, CuentaPlanItem> validar = codigo => _repositorio.BuscarCuentaPlanExacta(_empresa, codigo);
            if (datos.Libro == "VENTAS" || datos.Libro == "BOLETA" || datos.Libro == "PAGO_ELEC")
            {
                new DocumentosVentaHtml(_browser, NombreEmpresa(), periodo, _repositorio.ListarDocumentosVenta(_empresa, idImportador), centros,
                    MostrarCargas, buscar, validar,
                    (ids, afecta, exenta, centro) => _repositorio.GuardarDocumentoVenta(_empresa, idImportador, ids, afecta, exenta, centro),
                    json => _repositorio.GuardarCuentasSugeridasVentas(_empresa, idImportador, JsonConvert.DeserializeObject<List<DocumentoVentaItem>>(json))).Mostrar();
                return;
            }
            bool honorarios = datos.Libro == "RETENCION";
            // The last argument of the save calls is !honorarios, so it is true for purchases and
            // false for fees.
            List<ProveedorCompraItem> proveedores = honorarios ? _repositorio.ListarProveedoresHonorarios(_empresa, idImportador) : _repositorio.ListarProveedoresCompras(_empresa, idImportador);
            new CuentasComprasHtml(_browser, NombreEmpresa(), periodo, honorarios ? "Configurar cuentas de honorarios" : "Configurar cuentas de compras",
                honorarios ? "prestador" : "proveedor", proveedores, centros, MostrarCargas, buscar, validar,
                (rut, cuenta, auxiliar, centro) => _repositorio.GuardarCuentaProveedor(_empresa, idImportador, rut, cuenta, auxiliar, centro, !honorarios),
                json => _repositorio.GuardarCuentasSugeridas(_empresa, idImportador, JsonConvert.DeserializeObject<List<ProveedorCompraItem>>(json), !honorarios),
                () => MostrarDocumentosCompra(idImportador, periodo, centros, buscar, validar, honorarios)).Mostrar();
        }

        /// <summary>
        /// Shows the documents of a purchase or fee load. Its final callback goes back to
        /// ConfigurarCuentas, so the supplier and document screens can alternate without returning
        /// to the loads.
        /// </summary>
        private void MostrarDocumentosCompra(int idImportador, string periodo, List<CuentaPlanItem> centros,
            Func<string, string, List<CuentaPlanItem>> buscar, Func<string, CuentaPlanItem> validar, bool honorarios)
        {
            new DocumentosCompraHtml(_browser, NombreEmpresa(), periodo,
                honorarios ? _repositorio.ListarDocumentosHonorarios(_empresa, idImportador) : _repositorio.ListarDocumentosCompra(_empresa, idImportador),
                centros, MostrarCargas, buscar, validar,
                (ids, cuenta, auxiliar, centro) => _repositorio.GuardarDocumentoCompra(_empresa, idImportador, ids, cuenta, auxiliar, centro, !honorarios),
                json => _repositorio.GuardarCuentasSugeridasCompras(_empresa, idImportador, JsonConvert.DeserializeObject<List<DocumentoCompraItem>>(json), !honorarios),
                () => ConfigurarCuentas(idImportador)).Mostrar();
        }

        /// <summary>
        /// Brings the company's accounts from the SQL database, then posts the load's vouchers
        /// through the importer and, for purchases, the non-recoverable VAT adjustment.
        /// </summary>
        private void GenerarComprobantes(int idImportador)
        {
            DatosCargaContable datos = _repositorio.ObtenerDatosCargaContable(_empresa, idImportador);
            // All steps share one open SQL connection: references are synced first, then the
            // importer posts the vouchers. For purchases, the adjustment then runs with an Access
            // connection that is disposed right after it.
            string mensaje = ConSql(db =>
            {
                _repositorio.SincronizarReferencias(db, _empresa);
                string texto = new drasario.ImportadorSIIWEB().cmdImportar_Click(
                    idImportador.ToString(CultureInfo.InvariantCulture), ErrorLog.RutaUltimoLog, _empresa.ToString(CultureInfo.InvariantCulture),
                    datos.Libro, datos.NroComprobante.ToString(CultureInfo.InvariantCulture), db.ConnectionString, datos.FechaComprobante,
                    datos.Anio.ToString(CultureInfo.InvariantCulture), datos.Periodo.ToString(CultureInfo.InvariantCulture),
                    DB_access.CrearConexionImportadorCentral(), datos.CuentaVentaAfecta, datos.CuentaVentaExenta);
                // Only the purchase book gets the non-recoverable VAT adjustment, and its message
                // is appended on a new line.
                if (datos.Libro == "COMPRAS")
                    using (var access = new DB_access())
                        texto += Environment.NewLine + new ComprobanteAjusteIvaNoRecuperable().Generar(db, access, _empresa, idImportador).Mensaje;
                return texto;
            });
            MessageBox.Show(mensaje, "Generar comprobantes");
            MostrarCargas();
        }

        private void AbrirIvaUsoComun(int idImportador)
        {
            DatosCargaContable datos = _repositorio.ObtenerDatosCargaContable(_empresa, idImportador);
            var iva = new ComprobanteAjusteIvaUsoComun();
            // Both saved values are read over one connection: index 0 is the factor, index 1 the
            // voucher number.
            string[] guardado = ConSql(db => new[]
            {
                iva.LeerFactorGuardado(db, _empresa, datos.Anio, datos.Periodo),
                iva.LeerNumeroComprobanteGuardado(db, _empresa, idImportador, datos.Anio, datos.Periodo)
            });
            // The calculate and post callbacks each open their own connection when the page calls
            // them, using the load's year and period read beforehand.
            new IvaUsoComunHtml(_browser, NombreEmpresa(), PeriodoTexto(datos), guardado[0], guardado[1],
                MostrarCargas,
                () => ConSql(db => iva.CalcularFactorVariable(db, _empresa, datos.Anio, datos.Periodo)),
                (porcentaje, sinVentas) => ConSql(db =>
                {
                    using (var access = new DB_access())
                        return iva.Contabilizar(db, access, _empresa, idImportador, datos.Anio, datos.Periodo, porcentaje, sinVentas);
                })).Mostrar();
        }

        private void VerErrores(int idImportador)
        {
            DatosCargaContable datos = _repositorio.ObtenerDatosCargaContable(_empresa, idImportador);
            // The refresh callback re-reads the lines with errors and returns them as JSON. Saving
            // a correction returns an empty string.
            new ErroresImportadorHtml(_browser, NombreEmpresa(), PeriodoTexto(datos), datos.Libro,
                _repositorio.ListarDetallesConError(_empresa, idImportador),
                () => JsonConvert.SerializeObject(_repositorio.ListarDetallesConError(_empresa, idImportador)),
                (idDetalle, neto, total) =>
                {
                    _repositorio.GuardarCorreccionDetalleError(_empresa, idImportador, idDetalle, neto, total);
                    return string.Empty;
                },
                MostrarCargas).Mostrar();
        }

        private void EliminarComprobantes(int idImportador)
        {
            // Shows the message returned by the deletion, then redraws the loads.
            MessageBox.Show(ConSql(db => new EliminacionCargaImportador().EliminarCarga(db, _empresa, idImportador)).Mensaje, "Eliminar comprobantes");
            MostrarCargas();
        }

        private List<AutomatizacionEmpresaItem> EmpresasAutomatizacion()
        {
            // The RUT comes from the dictionary and is empty when the company has none.
            return _empresas.Select(e => new AutomatizacionEmpresaItem
            {
                Id = e.Id,
                Nombre = e.Nombre,
                Rut = RutEmpresa(e.Id)
            }).ToList();
        }

        private void MostrarAutomatizacion()
        {
            // The task list is captured by the edit callback, which looks an id up in this
            // snapshot. First throws if the id is not there.
            List<TareaDescargaItem> tareas = _tareas.ListarTareas(_servidor, _baseDatos);
            new AutomatizacionGestionHtml(_browser, tareas, EmpresasAutomatizacion(),
                new AutomatizacionGestionBridge(MostrarCargas, MostrarSeleccionEmpresa, MostrarNuevaCarga, MostrarAutomatizacionNueva,
                    MostrarAutomatizacion,
                    id => MostrarAutomatizacionEmpresa(tareas.First(t => t.IdTarea == id).IdEmpresa),
                    (id, activa) => { _tareas.CambiarEstado(id, activa); MostrarAutomatizacion(); },
                    id => { _tareas.EliminarTarea(id); MostrarAutomatizacion(); },
                    MostrarLog)).Mostrar();
        }

        private void MostrarLog(int idTarea, string nombre, string rut)
        {
            new AutomatizacionLogHtml(_browser, nombre, rut, _tareas.ListarLog(idTarea),
                new AutomatizacionLogBridge(MostrarCargas, MostrarAutomatizacion, MostrarSeleccionEmpresa, MostrarNuevaCarga)).Mostrar();
        }

        private void MostrarAutomatizacionNueva()
        {
            new AutomatizacionNuevaHtml(_browser, EmpresasAutomatizacion(), new AutomatizacionNuevaBridge(MostrarAutomatizacion,
                MostrarCargas, MostrarSeleccionEmpresa, MostrarNuevaCarga,
                ValidarClaveSii,
                id =>
                {
                    _empresa = id;
                    // BeginInvoke posts the screen change to the message loop, so this callback
                    // can return its JSON to the page before the browser content is replaced.
                    BeginInvoke((Action)(() => MostrarAutomatizacionEmpresa(id)));
                    return JsonConvert.SerializeObject(new { Ok = true, Mensaje = string.Empty });
                })).Mostrar();
        }

        /// <summary>
        /// Signs in to the SII with the company's RUT and the key typed on the page.
        /// </summary>
        internal string ValidarClaveSii(int empresa, string clave)
        {
            // Uses the stored RUT, which has no dots. A RUT with no hyphen, or with the hyphen
            // first, returns Ok false without contacting the SII. For example, "76086428-5" signs
            // in as number "76086428" and check digit "5".
            string rut = RutEmpresa(empresa);
            int guion = rut.LastIndexOf('-');
            if (guion <= 0) return JsonConvert.SerializeObject(new { Ok = false, Mensaje = "La empresa no tiene un RUT valido." });
            sii_api.SiiLoginResult login = sii_api.SiiPortalLogin.Login(rut, rut.Substring(0, guion), rut.Substring(guion + 1),
                clave, "https://www4.sii.cl/consdcvinternetui/");
            // The key counts as valid exactly when a non-empty token is obtained.
            bool ok = sii_sesion.ObtenerToken(login).Length > 0;
            return JsonConvert.SerializeObject(new { Ok = ok, Mensaje = ok ? "Clave SII valida." : "El SII rechazo la clave." });
        }

        private void MostrarAutomatizacionEmpresa(int empresa)
        {
            _empresa = empresa;
            // The save callback stores the default accounts before the task and answers "OK". The
            // log callback looks the task up again when it is clicked, so a task saved on this
            // screen is found.
            new AutomatizacionDescargaHtml(_browser, NombreEmpresa(), empresa, _servidor, _baseDatos,
                _tareas.ObtenerTarea(_servidor, _baseDatos, empresa), _repositorio.ObtenerCuentasDefecto(empresa),
                MostrarAutomatizacion,
                (activa, hora, cuentas) =>
                {
                    _repositorio.GuardarCuentasDefecto(empresa, cuentas);
                    _tareas.GuardarTarea(_servidor, _baseDatos, empresa, hora, activa);
                    return "OK";
                },
                (codigo, nombre) => _repositorio.BuscarCuentasPlan(empresa, codigo, nombre),
                codigo => _repositorio.BuscarCuentaPlanExacta(empresa, codigo),
                () => MostrarLog(_tareas.ObtenerTarea(_servidor, _baseDatos, empresa).IdTarea, NombreEmpresa(), RutEmpresa(empresa)),
                MostrarSeleccionEmpresa, MostrarNuevaCarga).Mostrar();
        }
    }
}
