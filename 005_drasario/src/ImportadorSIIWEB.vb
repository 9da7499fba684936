' Imports the tax authority's purchase or sales book for one company, year, month and book into
' voucher rows, using an open SqlConnection held in Conexion. limpiar_cache_importacion must run
' first; it creates the per-run dictionaries and resets batch state. The Cargar/cargar routines
' then fill those dictionaries from the database, so per-line lookups of existing vouchers, tax
' signs, cost centres and auxiliaries hit memory. iniciar_lote opens one transaction,
' AgregarSqlLote buffers statements and ObtenerNumeroSiguienteLote hands out voucher numbers in
' memory. confirmar_lote_comprobantes then sends the buffer as a single batch, commits, and only
' afterwards marks each detail row and raises progress.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Common

Partial Public Class ImportadorSIIWEB

    ''' <summary>
    ''' Shared text slots that hold the line, book, document and due date being handled, so that
    ''' routines can pass values without parameters.
    ''' </summary>
    Public global_strlinea, global_libro, global_documento, Global_fecha_vencimiento As String
    Public Global_Error As Boolean
    Public id_importador As String
    Public id_importador_detalle As String
    Public Global_strfecha, Global_strlibro, Global_id_importador, global_valor_otro_imp As String
    ''' <summary>
    ''' Incremented by MsgBox once per message, so it counts every message sent during the run.
    ''' </summary>
    Public conteo As Integer = 0
    Public Event Imprimir As EventHandler                                         'GLOBAL EVENTS AVISAR DE UN CAMBIO A LA INTERFAZ
    Public Event AvanceImportacion As EventHandler(Of ImportadorProgresoEventArgs)

    ''' <summary>
    ''' Visual Basic array bounds are inclusive, so this allocates rows 0 to 5 and columns 0 to
    ''' 2000.
    ''' </summary>
    Public glbimpuestos(5, 2000) As String '5 para 5 campos (0 codigo, 1 nombre, 2 tasa, 3 recuperable, 4 exento), 2000 como límite de otros impuestos
    Public strimpuesto As String
    Public glb_strmonto_otro As String
    Public glbidimpuesto As Long
    ''' <summary>
    ''' Message, line number and line total published by MsgBox for the duration of the Imprimir
    ''' event; the getters below return them.
    ''' </summary>
    Public pmensaje, plinea, pnumlineas As String
    Public maximo_arreglo As Long, linea As Long, numlineas As Long
    Public txtmensaje_aux, empresa, mensaje_de_proceso, cmbbase, txtarchivo, cmblibro, txtnumero, txtmensaje, txtfecha, txtanio, txtperiodo As String
    Public global_cuenta_exenta As String
    Public strconexion, strconexion_blanco As String
    Public conta_ter As String = "N"
    Public strimpuesto_credito_constructora As String
    Public global_codigo_otro_imp As String

    Private gstrrut, gstrnombre, gstractivo_fijo As String
    Public glbfilas As Integer
    Private glbdatos(0 To 10, 0 To 15) As String
    Private gstrfactura_cobrar, gstrboleta_cobrar, gstrfactura_cobrar_req, gstrboleta_cobrar_req As String
    Private gstrfactura_pagar, gstrboleta_pagar, gstrfactura_pagar_req, gstrboleta_pagar_req As String
    Public gstriva, gstrotros_impuestos, gstriva_compra, gstrotros_impuestos_compra As String
    Private gstrhonorarios_pagar, gstrretencion_seg_cat, gstrhonorarios_pagar_req As String
    Private gstrhonorario_cobrar, gstrretencion_cobrar, gstrretencion_pagar, gstrhonorario_cobrar_req As String
    Dim gstrcuenta_venta, gstrauxiliar_venta, gstrn_cuenta_venta, gstrn_auxiliar_venta As String
    Dim gstrcuenta_compra, gstrauxiliar_compra, gstrn_cuenta_compra, gstrn_auxiliar_compra As String
    Dim gstrcuenta_honorario, gstrauxiliar_honorario, gstrn_cuenta_honorario, gstrn_auxiliar_honorario As String
    Public glbCorrelativo As String

    Public Conexion As SqlConnection                                                        'DECLARA CONEXION AL MOTOR DE BASE DE DATOS
    Private db_access As OleDbConnection                                                    'conexión para el caso que se deba leer el archivo de access
    ''' <summary>
    ''' Nothing means no batch is open. iniciar_lote sets it; confirmar_lote and cancelar_lote
    ''' dispose it and set it back to Nothing.
    ''' </summary>
    Private currentTransaction As SqlTransaction                                            'contenedor para la transacción actual abierta con la base de datos
    Public modo_silencioso As Boolean                                               'modo silencioso valor booleano para indicar si se desea mostrar los anuncios, se utiliza principalmente para el caso de realizar pruebas y poder tomar todos los avisos a variables públicas
    Private resultado_linea_ok As Boolean                                                   'indica si el resultado obtenido en la función recorrer_linea fue OK TRUE es una linea buena para procesar
    Private cuenta_detalle As String
    Private cuenta2_detalle As String
    Private auxiliar_detalle As String
    Private centro_costo_detalle As String
    Private cuenta_venta_afecta_local As String
    Private cuenta_venta_exenta_local As String
    Private f_comp_detalle_procesado As String
    Private documento_detalle_procesado As String
    Private num_docum_detalle_procesado As String
    Private reprocesoDetalleActual As Boolean
    Private datosReprocesoDetalleActual() As String
    ''' <summary>
    ''' All six dictionaries are created by limpiar_cache_importacion with case-insensitive
    ''' ordinal keys. Each loader except signo's expects them to exist already.
    ''' </summary>
    Private cacheAuxiliaresPorRut As Dictionary(Of String, String)
    Private cacheDocumentoSii As Dictionary(Of String, String)
    Private cacheNombrePorRut As Dictionary(Of String, String)
    Private cacheCentroCosto As Dictionary(Of String, Boolean)
    Private cacheSignoPorImpuesto As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Value is {voucher date as yyyymmdd, voucher type, voucher number}, keyed by
    ''' ClaveCacheComprobante.
    ''' </summary>
    Private cacheComprobantesPorClave As Dictionary(Of String, String())
    Private cacheCentroCostoPrecargada As Boolean
    Private cacheComprobantesPrecargada As Boolean
    ''' <summary>
    ''' Statements buffered for the open batch. They are sent to the server only by
    ''' confirmar_lote, as one text joined by line breaks.
    ''' </summary>
    Private comandosSqlLote As List(Of String)
    ''' <summary>
    ''' Next voucher number to hand out. It is valid only while claveNumeroLote matches the
    ''' company, type and year asked for.
    ''' </summary>
    Private numeroSiguienteLote As Long
    Private claveNumeroLote As String
    Private numeroLoteInicializado As Boolean
    Private cacheTipoAuxPsInicializado As Boolean
    Private siguienteAuxiliarDisponible As Long
    Public strcodigo_no_recuperable As String                                   'utilizado en caso de encontrarse implicado un impuesto no recuperable
    Public striva_uso_comun As String

    Public Sub SetConnectionString(ByVal strconexion As String)
    End Sub

    Private Sub verificar_campo_iva_uso_comun()

        Dim sentencia As String

        ' Adds the nullable INT column only when sys.columns has no such column on ctccomprmm,
        ' so running it again once the column exists does nothing.
        sentencia = "IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('ctccomprmm') AND name = 'iva_uso_comun') " +
                   "BEGIN " +
                   "ALTER TABLE ctccomprmm ADD iva_uso_comun INT NULL " +
                   "END"

        Update(sentencia, Conexion, Nothing)

    End Sub

    Public Sub MsgBox(ByVal mensaje As String, ByVal numero1 As String, ByVal numero2 As String)
        'subrutina especial para utilizar en el proceso de javascript cuando se ejecuta el archivo de consola
        'se utiliza para poder entregar mediante comandos stdin los mensajes que irán entregando a cada paso del proceso de importación
        'se instanciará una referencia a this que controlará el proceso de mandar updates a los archivos línea
        mensaje = mensaje.Replace("'", "´")

        ' Keeps at most the first 1000 characters.
        mensaje = Mid(mensaje, 1, 1000)

        mensaje_de_proceso = mensaje

        conteo = conteo + 1

        ' These values are readable through getmensaje, getlinea and gettotal only while
        ' Imprimir handlers run. pmensaje and plinea are blanked right after, but pnumlineas
        ' keeps its value.
        pmensaje = mensaje
        plinea = linea.ToString
        pnumlineas = numlineas.ToString

        'enviar el mensaje a la consola para poder capturarlo como stdin en el proceso de generación de asientos
        Console.WriteLine(pmensaje)

        RaiseEvent Imprimir(Me, EventArgs.Empty)

        'setear como en blanco
        pmensaje = ""
        plinea = ""

    End Sub

    Public Function getmensaje() As String
        Return pmensaje
    End Function

    Public Function getlinea() As String
        Return plinea
    End Function

    Public Function gettotal() As String
        Return pnumlineas
    End Function

    Public Function signo(ByVal strcodigo As String) As Integer

        ' The lazy load fires only while the dictionary is Nothing. After
        ' limpiar_cache_importacion it exists but is empty, so every code resolves to 1 until
        ' cargar_cache_signo_impuestos is called.
        If cacheSignoPorImpuesto Is Nothing Then
            cargar_cache_signo_impuestos()
        End If

        Dim clave As String = Nulo(strcodigo).Trim()
        ' Unknown or blank codes default to a positive sign.
        Dim valor As Integer = 1

        If cacheSignoPorImpuesto.ContainsKey(clave) Then
            valor = cacheSignoPorImpuesto(clave)
        End If

        Return valor

    End Function

    Public Function IsNull(ByVal dato As String) As Boolean

        ' In Visual Basic, comparing a String with Nothing using = is also true for "", so
        ' both Nothing and an empty string count as null here.
        If dato = Nothing Then
            IsNull = True
        Else
            IsNull = False
        End If

    End Function

    Public Function Nulo(ByVal dato As String) As String

        ' Turns Nothing into "" so callers can Trim or Replace without a null check.
        If dato = Nothing Then
            dato = ""
        End If

        Return dato

    End Function

    Private Function EscaparTextoSql(ByVal valor As String) As String
        valor = Nulo(valor)
        ' Doubles single quotes for use inside a T-SQL string literal; for example, O'Hara
        ' becomes O''Hara.
        Return valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Normalises a RUT for dictionary lookups by removing dots and spaces and uppercasing; for
    ''' example, " 12.345.678-k" gives "12345678-K".
    ''' </summary>
    Private Function ObtenerClaveRutCache(ByVal rut As String) As String
        Dim clave As String = Nulo(rut).Trim()
        clave = clave.Replace(".", "")
        clave = clave.Replace(" ", "")
        Return UCase(clave)
    End Function

    Public Sub limpiar_cache_importacion()
        cacheAuxiliaresPorRut = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        cacheDocumentoSii = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        cacheNombrePorRut = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        cacheCentroCosto = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        cacheSignoPorImpuesto = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        cacheComprobantesPorClave = New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        comandosSqlLote = New List(Of String)
        cacheCentroCostoPrecargada = False
        cacheComprobantesPrecargada = False
        numeroSiguienteLote = 0
        claveNumeroLote = ""
        numeroLoteInicializado = False
        reprocesoDetalleActual = False
        datosReprocesoDetalleActual = Nothing
        cacheTipoAuxPsInicializado = False
        siguienteAuxiliarDisponible = 0
        currentTransaction = Nothing
    End Sub

    ''' <summary>
    ''' Builds the lookup key for an existing voucher from five trimmed, uppercased fields
    ''' joined by control character 31. The separator keeps field borders apart, so "A"+"BC" and
    ''' "AB"+"C" give different keys.
    ''' </summary>
    Private Function ClaveCacheComprobante(ByVal empresaClave As String, ByVal libroClave As String,
                                           ByVal rutClave As String, ByVal folioClave As String,
                                           ByVal tipoDocumentoClave As String) As String
        Return String.Join(Chr(31), {
            Nulo(empresaClave).Trim().ToUpperInvariant(),
            Nulo(libroClave).Trim().ToUpperInvariant(),
            Nulo(rutClave).Trim().ToUpperInvariant(),
            Nulo(folioClave).Trim().ToUpperInvariant(),
            Nulo(tipoDocumentoClave).Trim().ToUpperInvariant()
        })
    End Function

    ''' <summary>
    ''' Loads every voucher of subsystem '01' for the chosen company, year, month and book.
    ''' Later lines can then find an already-imported document by company, book, RUT, folio and
    ''' document type without querying.
    ''' </summary>
    Private Sub CargarCacheComprobantesPeriodo()

        Dim sentencia As String
        Dim registros As Xml
        Dim i As Integer
        Dim clave As String
        Dim datosComprobante() As String

        ' Without an open connection it returns and leaves cacheComprobantesPrecargada
        ' unchanged.
        If Conexion Is Nothing OrElse Conexion.State <> ConnectionState.Open Then
            Return
        End If

        ' Clear needs the dictionary that limpiar_cache_importacion creates.
        cacheComprobantesPorClave.Clear()

        ' Numeric inputs go through Val and CLng/CInt and are formatted with the invariant
        ' culture. Non-numeric text becomes 0 (for example, "12abc" becomes 12), and no
        ' culture-specific separators reach the SQL text. Style 112 returns the date as
        ' yyyymmdd.
        sentencia = "set dateformat ymd;" &
                    "select empresa, subsistema, convert(varchar, f_comp, 112) as f_compf, documento, num_docum, t_debe as total, libro, " &
                    "rut_persona, num_ref as folio, doc_libro, nombre, fecha_factura as fecha_documento " &
                    "from ctccomprmm where empresa=" & CLng(Val(empresa)).ToString(Globalization.CultureInfo.InvariantCulture) & " and subsistema='01'  and year(f_comp)=" & CInt(Val(txtanio)).ToString(Globalization.CultureInfo.InvariantCulture) &
                    " and month(f_comp)=" & CInt(Val(txtperiodo)).ToString(Globalization.CultureInfo.InvariantCulture) &
                    " and libro='" & EscaparTextoSql(cmblibro) & "'"

        registros = Query(sentencia, Conexion, Nothing)

        For i = 0 To registros.count() - 1
            clave = ClaveCacheComprobante(registros.get("empresa", i), registros.get("libro", i),
                                          registros.get("rut_persona", i), registros.get("folio", i),
                                          registros.get("doc_libro", i))

            ' When several rows share a key, the first row returned is kept and later ones are
            ' ignored.
            If Not cacheComprobantesPorClave.ContainsKey(clave) Then
                datosComprobante = {
                    Nulo(registros.get("f_compf", i)),
                    Nulo(registros.get("documento", i)),
                    Nulo(registros.get("num_docum", i))
                }
                cacheComprobantesPorClave(clave) = datosComprobante
            End If
        Next

        cacheComprobantesPrecargada = True

    End Sub

    ''' <summary>
    ''' Maps each other-tax code to -1 when its rate is negative and 1 otherwise. For example, a
    ''' rate of "-19" gives -1, while "10" or a blank rate (Val gives 0) gives 1.
    ''' </summary>
    Private Sub cargar_cache_signo_impuestos()

        Dim sentencia As String
        Dim registros As Xml
        Dim i As Integer
        Dim clave As String
        Dim tasa As String

        If Conexion Is Nothing OrElse Conexion.State <> ConnectionState.Open Then
            Return
        End If

        ' Replaces the dictionary, so this loader works even before limpiar_cache_importacion
        ' has run.
        cacheSignoPorImpuesto = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        sentencia = "select otro_impuesto, tasa from ctmotroimp"
        registros = Query(sentencia, Conexion, Nothing)

        For i = 0 To registros.count() - 1
            clave = Nulo(registros.get("otro_impuesto", i)).Trim()
            tasa = Nulo(registros.get("tasa", i)).Trim()
            cacheSignoPorImpuesto(clave) = If(Val(tasa) < 0, -1, 1)
        Next

    End Sub

    ''' <summary>
    ''' Caches the company's active cost centres as a set. The Boolean value is always True, and
    ''' presence is what matters.
    ''' </summary>
    Private Sub cargar_cache_centros_costo()

        Dim sentencia As String
        Dim registros As Xml
        Dim i As Integer
        Dim centro As String

        If Conexion Is Nothing OrElse Conexion.State <> ConnectionState.Open Then
            Return
        End If

        cacheCentroCosto.Clear()

        sentencia = "select centro from ctmcentroc where empresa=" & CLng(Val(empresa)).ToString(Globalization.CultureInfo.InvariantCulture) & " and activo=1"
        registros = Query(sentencia, Conexion, Nothing)

        For i = 0 To registros.count() - 1
            centro = Nulo(registros.get("centro", i)).Trim()
            ' Blank codes are skipped; duplicates collapse because the dictionary ignores
            ' case.
            If centro <> "" AndAlso Not cacheCentroCosto.ContainsKey(centro) Then
                cacheCentroCosto(centro) = True
            End If
        Next

        cacheCentroCostoPrecargada = True

    End Sub

    ''' <summary>
    ''' Maps each normalised RUT to the first active auxiliary code found for this company. The
    ''' dictionary is not cleared here, so entries already present are kept.
    ''' </summary>
    Private Sub cargar_cache_auxiliares_empresa()

        Dim sentencia As String
        Dim registros As Xml
        Dim i As Integer
        Dim claveRut As String
        Dim rutOriginal As String
        Dim auxiliarOriginal As String

        If Conexion Is Nothing OrElse Conexion.State <> ConnectionState.Open Then
            Return
        End If

        sentencia = "select rut, auxiliar from ctxaux_cod where empresa=" & CLng(Val(empresa)).ToString(Globalization.CultureInfo.InvariantCulture) & " and activo='1'"
        registros = Query(sentencia, Conexion, Nothing)

        For i = 0 To registros.count() - 1
            rutOriginal = Nulo(registros.get("rut", i)).Trim()
            auxiliarOriginal = Nulo(registros.get("auxiliar", i)).Trim()

            claveRut = ObtenerClaveRutCache(rutOriginal)
            ' Rows with a blank RUT or a blank auxiliary code are skipped.
            If claveRut <> "" AndAlso auxiliarOriginal <> "" AndAlso Not cacheAuxiliaresPorRut.ContainsKey(claveRut) Then
                cacheAuxiliaresPorRut(claveRut) = auxiliarOriginal
            End If
        Next

    End Sub

    ''' <summary>
    ''' Opens the batch. With no open connection, or a transaction already open, it does
    ''' nothing, so repeated calls do not start a second batch.
    ''' </summary>
    Private Sub iniciar_lote()

        If Conexion Is Nothing Then
            Exit Sub
        End If

        If Conexion.State <> ConnectionState.Open Then
            Exit Sub
        End If

        If currentTransaction Is Nothing Then
            currentTransaction = Conexion.BeginTransaction()
            ' A new batch starts with an empty buffer. Numbering for type "005" in the current
            ' year is primed from the database.
            comandosSqlLote = New List(Of String)
            numeroLoteInicializado = False
            claveNumeroLote = ""
            InicializarCorrelativoLote(empresa, "005", txtanio)
        End If

    End Sub

    Private Sub AgregarSqlLote(ByVal sentencia As String, Optional ByVal filasEsperadas As Integer = 0,
                               Optional ByVal descripcion As String = "")
        If comandosSqlLote Is Nothing Then
            comandosSqlLote = New List(Of String)
        End If
        comandosSqlLote.Add(sentencia)

        If filasEsperadas > 0 Then
            ' The description is escaped because it ends up inside a quoted RAISERROR literal.
            Dim mensajeError As String = EscaparTextoSql("No se pudo grabar " & descripcion)
            comandosSqlLote.Add("IF @@ROWCOUNT <> " & filasEsperadas.ToString(Globalization.CultureInfo.InvariantCulture) & " BEGIN RAISERROR('" & mensajeError & "',16,1); RETURN; END")
        End If
    End Sub

    ''' <summary>
    ''' Reads the highest numeric voucher number for the company, type and calendar year and
    ''' starts one above it. For example, a maximum of 41 gives 42. When there are no rows,
    ''' isnull yields 0+1, which is 1.
    ''' </summary>
    Private Sub InicializarCorrelativoLote(ByVal empresaCorrelativo As String,
                                           ByVal tipoComprobante As String,
                                           ByVal anioCorrelativo As String)
        ' Remembers which company, type and year the counter belongs to, so
        ' ObtenerNumeroSiguienteLote can tell when it must re-read.
        claveNumeroLote = String.Join(Chr(31), {
            Nulo(empresaCorrelativo).Trim(),
            Nulo(tipoComprobante).Trim(),
            Nulo(anioCorrelativo).Trim()
        })

        Dim registros As Xml = Query("set dateformat ymd;" &
                                      "select isnull(max(convert(bigint,num_docum)),0)+1 as sec from ctccomprmm where empresa=" &
                                      CLng(Val(empresaCorrelativo)).ToString(Globalization.CultureInfo.InvariantCulture) &
                                      " and documento='" & EscaparTextoSql(tipoComprobante) & "' and year(f_comp)=" &
                                      CLng(Val(anioCorrelativo)).ToString(Globalization.CultureInfo.InvariantCulture), Conexion, Nothing)
        Dim correlativoInicial As String = "1"
        If registros IsNot Nothing AndAlso registros.count() > 0 Then
            correlativoInicial = Nulo(registros.get("sec")).Trim()
        End If

        numeroSiguienteLote = CLng(Val(correlativoInicial))
        ' Any result below 1, including a non-numeric "sec" that Val turns into 0, falls back
        ' to 1.
        If numeroSiguienteLote < 1 Then
            numeroSiguienteLote = 1
        End If

        numeroLoteInicializado = True
    End Sub

    ''' <summary>
    ''' Returns the current number and then advances it; after priming at 42, successive calls
    ''' return "42", "43" and so on. Numbers live only in memory until confirmar_lote sends the
    ''' batch.
    ''' </summary>
    Private Function ObtenerNumeroSiguienteLote(ByVal empresaCorrelativo As String,
                                                ByVal tipoComprobante As String,
                                                ByVal anioCorrelativo As String) As String
        Dim claveActual As String = String.Join(Chr(31), {
            Nulo(empresaCorrelativo).Trim(),
            Nulo(tipoComprobante).Trim(),
            Nulo(anioCorrelativo).Trim()
        })

        ' A different company, type or year re-reads the starting number from the table.
        If Not numeroLoteInicializado OrElse claveNumeroLote <> claveActual Then
            InicializarCorrelativoLote(empresaCorrelativo, tipoComprobante, anioCorrelativo)
        End If

        ObtenerNumeroSiguienteLote = numeroSiguienteLote.ToString(Globalization.CultureInfo.InvariantCulture)
        numeroSiguienteLote += 1
    End Function

    ''' <summary>
    ''' Sends the whole buffer as one command and then commits. With no open transaction it does
    ''' nothing. An empty buffer skips the command but still commits.
    ''' </summary>
    Private Sub confirmar_lote()

        If currentTransaction Is Nothing Then
            Exit Sub
        End If

        Try
            If Not comandosSqlLote Is Nothing AndAlso comandosSqlLote.Count > 0 Then
                ' XACT_ABORT ON makes a run-time error in any buffered statement abort the
                ' transaction. DATEFORMAT YMD fixes how date literals in the buffer are read.
                Dim loteSql As String = "SET XACT_ABORT ON;" & vbCrLf &
                                        "SET DATEFORMAT YMD;" & vbCrLf &
                                        String.Join(vbCrLf, comandosSqlLote.ToArray()) & vbCrLf &
                                        "SET XACT_ABORT OFF;"
                Update(loteSql, Conexion, Nothing)
            End If
            currentTransaction.Commit()
        Catch
            ' On any failure it rolls back and rethrows, so the caller sees the original
            ' exception. The buffer is emptied either way.
            cancelar_lote()
            Throw
        Finally
            ' cancelar_lote may already have released the transaction, so this block checks it
            ' again before disposing.
            If Not currentTransaction Is Nothing Then
                currentTransaction.Dispose()
                currentTransaction = Nothing
            End If
            If Not comandosSqlLote Is Nothing Then
                comandosSqlLote.Clear()
            End If
        End Try

    End Sub

    Private Sub cancelar_lote()
        If currentTransaction Is Nothing Then
            Exit Sub
        End If

        ' Rollback errors are swallowed so that disposal and clearing still happen.
        Try
            currentTransaction.Rollback()
        Catch
        Finally
            currentTransaction.Dispose()
            currentTransaction = Nothing
        End Try
        If Not comandosSqlLote Is Nothing Then
            comandosSqlLote.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Cuts the buffer back to its first indiceInicial statements. A caller that noted Count
    ''' before adding a voucher's statements can drop just those; for example, with 10 buffered
    ''' and index 7, statements 7 to 9 are removed. An out-of-range index leaves the buffer
    ''' untouched.
    ''' </summary>
    Private Sub DescartarSqlDesde(ByVal indiceInicial As Integer)
        If comandosSqlLote Is Nothing Then
            Exit Sub
        End If

        If indiceInicial < 0 OrElse indiceInicial >= comandosSqlLote.Count Then
            Exit Sub
        End If

        comandosSqlLote.RemoveRange(indiceInicial, comandosSqlLote.Count - indiceInicial)
    End Sub

    ''' <summary>
    ''' Commits the batch first and only then records each pending voucher. If confirmar_lote
    ''' throws, no detail row is updated and the pending list is not cleared. Each entry holds
    ''' the detail id in slot 0, the four arguments for actualiza_detalle_interno in slots 1 to
    ''' 4, and an "S"/other flag in slot 5.
    ''' </summary>
    Private Sub confirmar_lote_comprobantes(ByVal comprobantesPendientes As List(Of String()),
                                            ByRef avanceActual As Integer,
                                            ByRef erroresActuales As Integer,
                                            ByVal totalProgreso As Integer,
                                            ByVal numeroRegistro As Integer)
        confirmar_lote()

        For Each comprobante As String() In comprobantesPendientes
            id_importador_detalle = comprobante(0)
            actualiza_detalle_interno(comprobante(1), comprobante(2), comprobante(3), comprobante(4), False)
            avanceActual += 1

            ' An "S" flag takes one off the error count, never below zero.
            If comprobante(5) = "S" AndAlso erroresActuales > 0 Then
                erroresActuales -= 1
            End If
        Next

        comprobantesPendientes.Clear()

        ' The header progress goes to the Access source when that connection is available;
        ' otherwise it goes through actualiza_avance with the record number.
        If conexion_access_disponible() Then
            ActualizarEstadoCabeceraAccess()
        Else
            actualiza_avance(numeroRegistro.ToString())
        End If

        RaiseEvent AvanceImportacion(Me, New ImportadorProgresoEventArgs(avanceActual, totalProgreso, erroresActuales))

    End Sub

    ''' <summary>
    ''' Rewrites an OLE DB-style connection string into SqlClient form. It drops Provider and
    ''' maps the common key aliases. For example,
    ''' "Provider=SQLOLEDB.1;Server=s;Database=d;UID=u;PWD=p" becomes a string with Data
    ''' Source=s, Initial Catalog=d, User ID=u and Password=p. Blank input returns "".
    ''' </summary>
    Private Function NormalizarCadenaConexionSqlServer(ByVal cadenaOriginal As String) As String
        If Trim(Nulo(cadenaOriginal)) = "" Then
            Return ""
        End If

        Try
            Dim builderGenerico As New DbConnectionStringBuilder()
            builderGenerico.ConnectionString = cadenaOriginal

            Dim builderSqlServer As New SqlConnectionStringBuilder()
            Dim clave As Object
            For Each clave In builderGenerico.Keys
                Dim nombreClave As String = CStr(clave)
                Dim valor As String = CStr(builderGenerico(nombreClave))
                Select Case LCase(nombreClave)
                    Case "provider"
                        Continue For
                    Case "user id", "uid"
                        builderSqlServer.UserID = valor
                    Case "pwd", "password"
                        builderSqlServer.Password = valor
                    Case "initial catalog", "database"
                        builderSqlServer.InitialCatalog = valor
                    Case "data source", "server", "address", "addr", "network address"
                        builderSqlServer.DataSource = valor
                    ' Other keys are passed through as they are; a keyword
                    ' SqlConnectionStringBuilder does not accept throws and lands in the Catch
                    ' below.
                    Case Else
                        builderSqlServer(nombreClave) = valor
                End Select
            Next

            Return builderSqlServer.ConnectionString
        Catch
            ' Fallback when parsing fails: it only strips the two SQLOLEDB provider spellings,
            ' ignoring case, and returns the rest unchanged.
            Dim cadenaLimpia As String = cadenaOriginal
            cadenaLimpia = Replace(cadenaLimpia, "provider=sqloledb.1;", "", 1, -1, CompareMethod.Text)
            cadenaLimpia = Replace(cadenaLimpia, "provider=sqloledb;", "", 1, -1, CompareMethod.Text)
            Return cadenaLimpia
        End Try
    End Function

    Public Function cmdImportar_Click(ByVal strid_importador As String, ByVal ruta_log As String, ByVal strempresa As String, ByVal libro As String, ByVal numero As String,
                                          ByVal cadena_conexion As String, ByVal fecha_comp As String, ByVal anio As String, ByVal periodo As String) As String

        ' Runs the import with no Access connection string.
        Return cmdImportar_Click(strid_importador, ruta_log, strempresa, libro, numero, cadena_conexion, fecha_comp, anio, periodo, String.Empty)

    End Function

    Public Function cmdImportar_Click(ByVal strid_importador As String, ByVal ruta_log As String, ByVal strempresa As String, ByVal libro As String, ByVal numero As String,
                                          ByVal cadena_conexion As String, ByVal fecha_comp As String, ByVal anio As String, ByVal periodo As String, ByVal conexion_access As String) As String

        ' Passes two further empty strings to the twelve-argument overload, which does the
        ' import.
        Return cmdImportar_Click(strid_importador, ruta_log, strempresa, libro, numero, cadena_conexion, fecha_comp, anio, periodo, conexion_access, String.Empty, String.Empty)

    End Function

End Class
