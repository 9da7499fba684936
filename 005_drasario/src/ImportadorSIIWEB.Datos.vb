' Reads and writes the importer's header table importador_excel and detail table
' importador_excel_detalle, sending each statement either to an open OleDb (Access) connection in
' db_access or to the SQL Server connection Conexion, with conexion_access_disponible deciding at
' every call. The detail routines act on the row named by the shared field id_importador_detalle,
' so that field must be set before they are called. On the Access path the header is rebuilt from
' detail counts by ActualizarEstadoCabeceraAccess. On SQL Server the header is written from
' subqueries and parameters. SQL Server commands join currentTransaction when it is set.
Partial Public Class ImportadorSIIWEB

    ''' <summary>
    ''' Turns a voucher date into compact yyyyMMdd text. A Date value is used as is. Any other value
    ''' is tried with the current culture, then the invariant culture, then exact yyyyMMdd, and the
    ''' first parse that succeeds wins, so "20240315" still parses through the last attempt if the
    ''' general parses reject it.
    ''' </summary>
    Private Function ObtenerFechaCompactaReproceso(ByVal valor As Object) As String
        ' Nothing or DBNull raises an exception instead of giving back an empty text, so callers
        ' never receive a blank date.
        If valor Is Nothing OrElse IsDBNull(valor) Then
            Throw New InvalidOperationException("La línea marcada R no tiene fecha de comprobante.")
        End If

        Dim fecha As Date
        If TypeOf valor Is Date Then
            fecha = CDate(valor)
        Else
            ' The value is converted to text with the invariant culture, so numbers and other
            ' non-string values become text in a fixed way before parsing.
            Dim textoFecha As String = Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture).Trim()
            If Not Date.TryParse(textoFecha, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, fecha) AndAlso
               Not Date.TryParse(textoFecha, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) AndAlso
               Not Date.TryParseExact(textoFecha, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                Throw New FormatException("No se pudo interpretar la fecha del comprobante marcado R: " & textoFecha)
            End If
        End If

        ' The result is always eight digits; for example, a Date of 15 March 2024 gives
        ' "20240315".
        Return fecha.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds deletes for one voucher's rows in ctdcomprmm and ctccomprmm, keyed by empresa,
    ''' subsystem, date, document and number. It hands them to AgregarSqlLote after iniciar_lote
    ''' rather than running a command itself.
    ''' </summary>
    Private Sub EliminarComprobanteReproceso(ByVal subsistema As String, ByVal fComp As Object, ByVal documento As String, ByVal numDocum As String)
        ' Whitespace-only text is rejected here as well as Nothing and DBNull. The parse below
        ' tries only the current culture and then the invariant culture.
        If fComp Is Nothing OrElse IsDBNull(fComp) OrElse String.IsNullOrWhiteSpace(Convert.ToString(fComp)) Then
            Throw New InvalidOperationException("La línea marcada R no tiene fecha de comprobante.")
        End If

        Dim fechaComprobante As String
        Dim fecha As Date
        If TypeOf fComp Is Date Then
            fecha = CDate(fComp)
        ElseIf Not Date.TryParse(Convert.ToString(fComp), System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, fecha) AndAlso
               Not Date.TryParse(Convert.ToString(fComp), System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
            Throw New FormatException("No se pudo interpretar la fecha del comprobante marcado R: " & Convert.ToString(fComp))
        End If

        fechaComprobante = fecha.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        ' The text keys go through EscaparTextoSql because they are placed between quotes in the
        ' statement. empresa is placed without quotes.
        subsistema = EscaparTextoSql(subsistema)
        documento = EscaparTextoSql(documento)
        numDocum = EscaparTextoSql(numDocum)

        iniciar_lote()
        ' Both deletes share one string and use the same key. The detail table comes first and the
        ' header table second.
        Dim strsql As String = "set dateformat ymd;" &
            "delete from ctdcomprmm where empresa=" & empresa &
            " and subsistema='" & subsistema & "' and f_comp='" & fechaComprobante & "' and documento='" & documento & "' and num_docum='" & numDocum & "';" &
            "delete from ctccomprmm where empresa=" & empresa &
            " and subsistema='" & subsistema & "' and f_comp='" & fechaComprobante & "' and documento='" & documento & "' and num_docum='" & numDocum & "'"
        AgregarSqlLote(strsql, 0, "")
    End Sub

    ' ActualizarEstadoCabeceraAccess:
    ' - Cuenta los detalles cargados en Access para el importador
    '   activo (id_importador) y calcula el estado final:
    '     * E  si hay al menos un registro con error = 'S'
    '     * P  si hay pendientes (sin cuentas completas)
    '     * S  si TODOS los registros fueron procesados correctamente
    ' - Actualiza importador_excel con nro_registros, procesados_ok,
    '   procesados_error, glosa_estado y procesado.
    Private Sub ActualizarEstadoCabeceraAccess()
        ' Three counts over the active importer's details: rows that have a nro, rows uploaded
        ' (subida='S'), and rows flagged as errors.
        Dim nroRegistros As Integer = ContarDetallesPorCondicion("nro IS NOT NULL"),
            procesadosOk As Integer = ContarDetallesPorCondicion("subida='S'"),
            procesadosError As Integer = ContarDetallesPorCondicion("[error]='S'")

        Dim pendientes As Integer = 0
        ' A row is pending when it has a nro, is not uploaded (subida is null, empty or 'R') and
        ' has no account. VENTAS also counts a row as pending when cuenta2 is missing. For any
        ' other book, pendientes stays 0.
        If global_libro = "COMPRAS" Or global_libro = "RETENCION" Then
            pendientes = ContarDetallesPorCondicion("nro IS NOT NULL AND (subida IS NULL OR subida='' OR subida='R') AND (cuenta IS NULL OR Trim(cuenta)='')")
        ElseIf global_libro = "VENTAS" Then
            pendientes = ContarDetallesPorCondicion("nro IS NOT NULL AND (subida IS NULL OR subida='' OR subida='R') AND (cuenta IS NULL OR Trim(cuenta)='' OR cuenta2 IS NULL OR Trim(cuenta2)='')")
        End If

        ' Estado final:
        '   E  si hay errores reales (marcados 'S')
        '   P  si hay pendientes o si aún no todos los detalles pueden considerarse procesados
        '   S  si todos los detalles fueron procesados correctamente
        Dim procesado As String
        ' Errors take precedence. For example, 10 rows with 1 error gives E. 10 rows with 8 ok, 0
        ' errors and 0 pending falls through to the last branch and gives P. Only 10 of 10 ok
        ' gives S.
        If procesadosError > 0 Then
            procesado = "E"
        ElseIf pendientes > 0 Then
            procesado = "P"
        ElseIf nroRegistros = procesadosOk Then
            procesado = "S"
        Else
            procesado = "P"
        End If

        ' glosa_estado: "PROCESADO" cuando todos fueron procesados y no hay errores
        Dim glosaEstado As String = ""
        ' 10/10 ok with 0 errors gives PROCESADO. 10 rows with 8 ok gives CORREGIR ERRORES even
        ' when no row has an error. With 0 rows the glosa stays empty.
        If nroRegistros > 0 AndAlso procesadosOk = nroRegistros AndAlso procesadosError = 0 Then
            glosaEstado = "PROCESADO"
        ElseIf nroRegistros > 0 Then
            glosaEstado = "CORREGIR ERRORES"
        End If

        Dim strsql As String
        strsql = "UPDATE importador_excel SET " &
                 "procesado='" & procesado & "'," &
                 "nro_registros=" & nroRegistros & ", " &
                 "procesados_ok=" & procesadosOk & ", " &
                 "procesados_error=" & procesadosError
        ' glosa_estado is written only when it is non-empty, so with no detail rows the stored
        ' value is left as it was.
        If glosaEstado <> "" Then
            strsql &= ", glosa_estado='" & glosaEstado & "'"
        End If
        ' The header is matched on both id_importador and empresa.
        strsql &= " WHERE id_importador=" & id_importador &
                  " AND empresa=" & empresa

        update_importador(strsql)

    End Sub

    ''' <summary>
    ''' The public entry point always recomputes the header on the Access path and always returns
    ''' "OK" unless an exception is thrown.
    ''' </summary>
    Public Function actualiza_detalle(ByVal subsistema As String, ByVal f_comp As String, ByVal documento As String, ByVal num_docum As String) As String
        Return actualiza_detalle_interno(subsistema, f_comp, documento, num_docum, True)
    End Function

    ''' <summary>
    ''' Stores the voucher keys on the current detail row. On Access it also sets subida='S' and
    ''' fecha_subida, and clears the error flag and message. On SQL Server it writes only the four
    ''' key columns. On Access, f_comp must be yyyyMMdd, because FechaSqlAccess throws otherwise.
    ''' </summary>
    Private Function actualiza_detalle_interno(ByVal subsistema As String, ByVal f_comp As String, ByVal documento As String, ByVal num_docum As String, ByVal recalcularCabecera As Boolean) As String

        Dim strsql As String
        Dim iResult As Integer

        ' Access
        If conexion_access_disponible() Then
            ' Access receives a #MM/dd/yyyy# date literal from FechaSqlAccess, and its text values
            ' are escaped with EscaparTextoSql.
            strsql = "UPDATE importador_excel_detalle SET " &
                     "subsistema='" & EscaparTextoSql(subsistema) & "'," &
                     "f_comp=" & FechaSqlAccess(f_comp) & "," &
                     "documento='" & EscaparTextoSql(documento) & "'," &
                     "num_docum='" & EscaparTextoSql(num_docum) & "'," &
                     "subida='S', " &
                     "fecha_subida=Now(), " &
                     "[error]='N', " &
                     "glosa_error=NULL " &
             "WHERE id_importador_detalle=" & id_importador_detalle
            iResult = update_importador(strsql)
        Else
            ' SQL Server (MANTENER EXACTAMENTE ESE FORMATO VB6)
            strsql = "set dateformat ymd;" &
                "update  importador_excel_detalle " &
                " set subsistema=@subsistema, f_comp=@f_comp,documento=@documento,num_docum=@num_docum " &
                " where id_importador_detalle=@id_importador_detalle"
            ' Every value goes as NVarChar, including the id. f_comp loses its quotes and outer
            ' spaces, so "'20240315'" is sent as 20240315, and set dateformat ymd applies when SQL
            ' Server converts that text.
            iResult = UpdateConParametros(strsql,
                                          ParametroTexto("@subsistema", subsistema),
                                          ParametroTexto("@f_comp", Nulo(f_comp).Replace("'", "").Trim()),
                                          ParametroTexto("@documento", documento),
                                          ParametroTexto("@num_docum", num_docum),
                                          ParametroTexto("@id_importador_detalle", id_importador_detalle))
        End If

        ' Recalcula cabecera en Access sin invalidar SQL Server.
        ' Debe entrar a ActualizarEstadoCabeceraAccess cuando cambia cuenta,
        ' documento, etc. sin que cambie nro/subida; por eso no depende de iResult.
        If conexion_access_disponible() AndAlso recalcularCabecera Then
            ' With recalcularCabecera False the caller skips the header recount. The recount never
            ' depends on iResult.
            ActualizarEstadoCabeceraAccess()
        End If

        Return "OK"

    End Function

    ''' <summary>
    ''' Marks the current detail row as failed. glosa_error must not be Nothing, since Replace is
    ''' called on it straight away.
    ''' </summary>
    Public Function actualiza_detalle_error(ByVal glosa_error As String) As String
        ' Limpiar el mensaje de error
        glosa_error = glosa_error.Replace("\", "")
        glosa_error = glosa_error.Replace("'", "")
        glosa_error = glosa_error.Substring(0, Math.Min(200, glosa_error.Length))

        ' Validaciones especiales
        If glosa_error.Contains("PRIMARY filegroup is full") Then
            glosa_error = " ERROR : ESPACIO DE DISCO LLENO, PORFAVOR COMUNIQUESE CON SOPORTE "
        End If

        Dim strsql As String

        ' Access
        If conexion_access_disponible() Then
            strsql = "UPDATE importador_excel_detalle SET " &
                     "glosa_error='" & glosa_error & "'," &
                     "[error]='S' " &
             "WHERE id_importador_detalle=" & id_importador_detalle
        Else
            ' SQL Server (MANTENER EXACTAMENTE ESE FORMATO VB6)
            strsql = "set dateformat ymd;" &
             "update  importador_excel_detalle  " &
             "set glosa_error='" & glosa_error & "', error='S' " &
             "where id_importador_detalle=" & id_importador_detalle
        End If

        ' The affected-row count is ignored, and "OK" is returned even when no row matched.
        update_importador(strsql)
        Return "OK"

    End Function


    ''' <summary>
    ''' Clears the error flag and message of the current detail row and leaves subida and the
    ''' voucher keys as they are.
    ''' </summary>
    Public Function actualiza_detalle_marca_ok() As String
        Dim strsql As String

        ' Access
        If conexion_access_disponible() Then
            strsql = "UPDATE importador_excel_detalle SET " &
                     "[error]='N', " &
                     "glosa_error=NULL " &
                     "WHERE id_importador_detalle=" & id_importador_detalle
        Else
            ' SQL Server (MANTENER EXACTAMENTE ESE FORMATO VB6)
            strsql = "set dateformat ymd;" &
                     "update  importador_excel_detalle " &
                     " set  error='N' , glosa_error=null " &
             " where id_importador_detalle=" & id_importador_detalle
        End If

        update_importador(strsql)
        Return "OK"
    End Function

    ''' <summary>
    ''' On Access this only recomputes the header counts, and the voucher number, date, year and
    ''' period fields are not written.
    ''' </summary>
    Public Function actualiza_marca_procesado() As String
        Dim strsql As String

        ' Access
        If conexion_access_disponible() Then
            ActualizarEstadoCabeceraAccess()
            Return "OK"
        End If

        ' SQL Server (MANTENER EXACTAMENTE ESE FORMATO VB6)
        strsql = "set dateformat ymd;" &
                 "update  importador_excel " &
                 " set  procesado='S' ," &
                 "  nro_comp = @nro_comp, " &
                 "fecha_comp =@fecha_comp , " &
                 "anio =@anio , " &
                 "periodo =@periodo , " &
                 " nro_registros = (select count(*) from importador_excel_detalle where id_importador = @id_importador ) , " &
                 " procesados_ok = (select count(*) from importador_excel_detalle where id_importador = @id_importador and error ='N') , " &
                 " procesados_error = (select count(*) from importador_excel_detalle where id_importador = @id_importador and error ='S') " &
                 " where id_importador=@id_importador"

        ' All values are sent as NVarChar, and SQL Server converts them to the column types.
        UpdateConParametros(strsql,
                            ParametroTexto("@nro_comp", txtnumero),
                            ParametroTexto("@fecha_comp", txtfecha),
                            ParametroTexto("@anio", txtanio),
                            ParametroTexto("@periodo", txtperiodo),
                            ParametroTexto("@id_importador", id_importador))
        Return "OK"
    End Function

    ''' <summary>
    ''' registros arrives as text and is used only on SQL Server. On Access it is ignored and the
    ''' header is recounted from the details.
    ''' </summary>
    Public Function actualiza_avance(ByVal registros As String) As String
        ' Actualiza el avance de registros procesados en la cabecera del importador
        If conexion_access_disponible() Then
            ' En modo Access recalculamos todos los contadores de cabecera
            ' usando ActualizarEstadoCabeceraAccess (cuenta detalles, errores, procesados).
            ActualizarEstadoCabeceraAccess()
        Else
            Dim strsql As String = "set dateformat ymd;" &
                "update importador_excel  " &
                "set nro_registros = @registros  " &
                "where id_importador = @id_importador and empresa =@empresa"
            UpdateConParametros(strsql,
                                ParametroTexto("@registros", registros),
                                ParametroTexto("@id_importador", id_importador),
                                ParametroTexto("@empresa", empresa))
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' Routes a SELECT the same way the updates are routed, and both branches return the same Xml
    ''' wrapper.
    ''' </summary>
    Private Function query_importador(ByVal strsql As String) As Xml
        If conexion_access_disponible() Then
            Return query_access(strsql, db_access)
        Else
            Return Query(strsql, Conexion, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Returns the affected-row count from whichever connection is chosen.
    ''' </summary>
    Private Function update_importador(ByVal strsql As String) As Integer
        If conexion_access_disponible() Then
            Return update_access(strsql, db_access)
        Else
            Return Update(strsql, Conexion, Nothing)
        End If
    End Function

    ''' <summary>
    ''' The Access path is chosen only for a non-null, open connection. A closed or released
    ''' db_access sends every caller down its SQL Server branch.
    ''' </summary>
    Private Function conexion_access_disponible() As Boolean
        Return db_access IsNot Nothing AndAlso db_access.State = ConnectionState.Open
    End Function

    ''' <summary>
    ''' Always runs on Conexion, the SQL Server connection, and joins currentTransaction when it is
    ''' set. Each SqlParameter can belong to only one command, which is why ParametroTexto builds
    ''' fresh ones for every call.
    ''' </summary>
    Private Function UpdateConParametros(ByVal strsql As String, ByVal ParamArray parametros() As SqlClient.SqlParameter) As Integer
        Using ocmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(strsql, Conexion)
            If Me.currentTransaction IsNot Nothing Then
                ocmd.Transaction = Me.currentTransaction
            End If
            ocmd.Parameters.AddRange(parametros)
            Return ocmd.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Function ParametroTexto(ByVal nombre As String, ByVal valor As String) As SqlClient.SqlParameter
        ' Nothing becomes an empty string, so a missing value is stored as "" rather than DBNull.
        Return New SqlClient.SqlParameter(nombre, SqlDbType.NVarChar) With {.Value = If(valor, "")}
    End Function

    ''' <summary>
    ''' Fills a DataSet named "tabla" with a table "fila" and wraps GetXml in Xml, giving the same
    ''' shape as Query. No transaction is attached on this path.
    ''' </summary>
    Public Function query_access(ByVal strsql As String, ByVal oconn As OleDb.OleDbConnection) As Xml
        Using ocmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(strsql, oconn)
            Using odrp As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(ocmd)
                Dim ods As DataSet
                ods = New DataSet("tabla")
                odrp.Fill(ods, "fila")

                Dim strxml As String = ods.GetXml()
                Dim data As Xml = New Xml(strxml)

                Return data
            End Using
        End Using
    End Function

    Public Function update_access(ByVal strsql As String, ByVal oconn As OleDb.OleDbConnection) As Integer
        Using ocmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(strsql, oconn)
            Return ocmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' For example, "'20240315'" is stripped to "20240315" and becomes #03/15/2024#, the
    ''' month-first literal that Access expects. Any text that is not exact yyyyMMdd throws
    ''' FormatException.
    ''' </summary>
    Private Function FechaSqlAccess(ByVal fechaSql As String) As String
        Dim textoFecha As String = Nulo(fechaSql).Replace("'", "").Trim()
        Dim fecha As Date
        If Not Date.TryParseExact(textoFecha, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture,
                                  Globalization.DateTimeStyles.None, fecha) Then
            Throw New FormatException("La fecha del comprobante no tiene formato AAAAMMDD: " & textoFecha)
        End If

        Return "#" & fecha.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#"
    End Function

    ''' <summary>
    ''' Reads the column "salida" from a count query's result. An empty result or non-numeric text
    ''' gives "0". Numeric text goes through Val and CLng, so "12.0" gives "12".
    ''' </summary>
    Private Function ObtenerConteo(ByVal rcdConteo As Xml) As String
        If rcdConteo Is Nothing OrElse rcdConteo.count() = 0 Then
            Return "0"
        End If

        Dim textoConteo As String = Nulo(rcdConteo.[get]("salida")).Trim()
        If Not IsNumeric(textoConteo) Then
            Return "0"
        End If

        Return CLng(Val(textoConteo)).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' After this runs, db_access is Nothing, so conexion_access_disponible returns False and later
    ''' calls go to SQL Server. A second call returns at once.
    ''' </summary>
    Private Sub cerrar_conexion_access()
        If db_access Is Nothing Then
            Return
        End If

        If db_access.State <> ConnectionState.Closed Then
            db_access.Close()
        End If

        db_access.Dispose()
        db_access = Nothing
    End Sub

    ''' <summary>
    ''' An explicit otrans takes priority, then currentTransaction; with neither, the command runs
    ''' without a transaction. Any exception is thrown on to the caller.
    ''' </summary>
    Public Function Query(ByVal strsql As String, ByVal oconn As SqlClient.SqlConnection, ByVal otrans As SqlClient.SqlTransaction) As Xml
        Dim ocmd As SqlClient.SqlCommand
        Dim odrp As SqlClient.SqlDataAdapter
        Dim ods As DataSet
        Try
            Dim effectiveTransaction As SqlClient.SqlTransaction = otrans
            If effectiveTransaction Is Nothing Then
                effectiveTransaction = Me.currentTransaction
            End If

            ocmd = New SqlClient.SqlCommand(strsql, oconn)
            If effectiveTransaction IsNot Nothing Then
                ocmd.Transaction = effectiveTransaction
            End If

            odrp = New SqlClient.SqlDataAdapter(ocmd)
            ods = New DataSet("tabla")
            odrp.Fill(ods, "fila")

            Dim strxml As String = ods.GetXml()
            Dim data As Xml = New Xml(strxml)

            ocmd = Nothing
            ods = Nothing
            odrp = Nothing

            Return data

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Uses the same transaction choice as Query and returns the number of affected rows.
    ''' </summary>
    Public Function Update(ByVal strsql As String, ByVal oconn As SqlClient.SqlConnection, ByVal otrans As SqlClient.SqlTransaction) As Integer
        Dim ocmd As SqlClient.SqlCommand
        Dim resp As Integer
        Try
            Dim effectiveTransaction As SqlClient.SqlTransaction = otrans
            If effectiveTransaction Is Nothing Then
                effectiveTransaction = Me.currentTransaction
            End If

            ocmd = New SqlClient.SqlCommand(strsql, oconn)
            If effectiveTransaction IsNot Nothing Then
                ocmd.Transaction = effectiveTransaction
            End If

            resp = ocmd.ExecuteNonQuery()
            ocmd = Nothing

            Return resp
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function prueba() As String
        Return "Hola mundo"
    End Function

    ''' <summary>
    ''' Runs one import through cmdImportar_Click with fixed sample inputs for importer, company,
    ''' book and currency. It passes the voucher date, year and period as text and writes the
    ''' returned text to the console.
    ''' </summary>
    Public Shared Sub Main()

        Dim oimportador As ImportadorSIIWEB

        ' Variables de entrada
        Dim strconn As String
        Dim empresa As String
        Dim id_importador As String
        Dim libro As String
        Dim dir As String
        Dim url_carpeta As String

        '------------------
        ' carga archivo
        '------------------

        ' conexion
        strconn = "provider=sqloledb.1; user id=desarrollo; initial catalog=conta_demo; pwd=<password>; data source=sqlserver.example\SQLEXPRESS"

        id_importador = "189"

        empresa = "2"

        ' Libro a importar :
        ' VENTAS - COMPRAS - RETENCION
        Dim moneda As String
        moneda = "1"

        ' directorio donde se van a cargar los archivos
        dir = "D:\desarrollo\conta-drasario\dll\ImportadorSIIWEB\"
        url_carpeta = "http://conta.example/migrador/"

        ' utilizar clase
        oimportador = New ImportadorSIIWEB()

        ' libro
        libro = "RETENCION"

        Dim razon As String
        razon = oimportador.formato_rut("11111111-1")
        moneda = "1"

        Dim resp As String
        ' The arguments are, in order: importer id, folder, company, book, currency, connection
        ' string, voucher date as yyyyMMdd, year and period.
        resp = oimportador.cmdImportar_Click(id_importador, dir, empresa, libro, moneda, strconn, "20260731", "2026", "07")

        Console.Write(resp)

    End Sub
End Class
