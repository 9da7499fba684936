' Validates rows of one import batch and turns them into accounting voucher detail lines.
' cmdverificar_Click opens the SQL connection and, optionally, an OLE DB connection, and loads
' configuration. It reads the batch rows in nro order, joins each row's five text columns, splits
' the result on semicolons and sends it to the verifier for its book. The retention verifier fills
' the shared glbdatos grid and glbfilas count and then calls p_verificar, while f_grabarDetalle
' turns that grid into a delete plus a multi-row insert queued through AgregarSqlLote. Messages
' build up in txtmensaje and mensaje_de_proceso, and the latter is returned to the caller.
Imports System.Timers
Imports System.Data.SqlClient
Partial Public Class ImportadorSIIWEB


#Region "Funciones de Importacion"





    ''' <summary>
    ''' Checks a RUT by its modulo-11 check digit. Example 12345678-5: the digits from the right
    ''' times 2,3,4,5,6,7,2,3 sum to 138, 138 mod 11 = 6 and 11-6 = 5, which matches. An empty RUT
    ''' counts as valid. On success gstrrut receives the dotted form, such as 12.345.678-5.
    ''' </summary>
    Public Function validarut(ByVal strrut As String, ByVal strcorrelativo As String) As Boolean
        Dim strdigitoverifcador As String
        Dim res_multiplicador As Integer
        Dim res_suma As Integer
        Dim strdv As String
        Dim strnumero As Integer

        validarut = False
        ' Dots are removed first, so formatted and plain input are both accepted.
        strrut = Replace(strrut, ".", "")

        If Len(strrut) = 0 Then
            validarut = True
            Exit Function
        End If
        If InStr(strrut, "-") = 0 Then
            txtmensaje_aux = "El rut no es válido " + strrut + " correlativo " + strcorrelativo
            txtmensaje = txtmensaje + vbNewLine + txtmensaje_aux
            MsgBox(txtmensaje_aux, MsgBoxStyle.Critical, "Mensaje")
            Exit Function
        End If
        If strrut = "0-0" Then
            txtmensaje_aux = "El rut no es válido " + strrut + " correlativo " + strcorrelativo
            txtmensaje = txtmensaje + vbNewLine + txtmensaje_aux
            MsgBox(txtmensaje_aux, MsgBoxStyle.Critical, "Mensaje")
            Exit Function
        End If

        ' The hyphen must be the second-to-last character, leaving exactly one check digit after
        ' it.
        If InStr(strrut, "-") <> Len(strrut) - 1 Then
            txtmensaje_aux = "El rut no es válido " + strrut + " correlativo " + strcorrelativo
            txtmensaje = txtmensaje + vbNewLine + txtmensaje_aux
            MsgBox(txtmensaje_aux, MsgBoxStyle.Critical, "Mensaje")
            Exit Function
        End If

        strdv = Right(strrut, 1)
        strrut = Left(strrut, InStr(strrut, "-") - 1)
        res_multiplicador = 2
        res_suma = 0
        Dim i As Integer

        For i = Len(strrut) To 1 Step -1
            ' A non-digit before the hyphen makes CLng raise an error, and this function has no
            ' handler, so the error reaches the caller's.
            res_suma = res_suma + (CLng(Mid(strrut, i, 1)) * res_multiplicador)
            res_multiplicador = res_multiplicador + 1
            ' The weights cycle 2..7 and then restart at 2.
            If res_multiplicador = 8 Then res_multiplicador = 2
        Next

        strdigitoverifcador = 11 - (res_suma Mod 11)

        ' The string variable receives the number; 10 maps to "k" and 11 to "0", and the
        ' comparison below ignores case, so "K" also matches.
        If strdigitoverifcador = 10 Then
            strdigitoverifcador = "k"
        ElseIf strdigitoverifcador = 11 Then
            strdigitoverifcador = 0
        Else
            strdigitoverifcador = strdigitoverifcador
        End If

        If UCase(Trim(strdigitoverifcador)) = UCase(Trim(strdv)) Then
            validarut = True
            strnumero = Replace(strrut, ".", "")
            strrut = Format(strnumero, "##,##00")
            strrut = Replace(strrut, ",", ".")
            gstrrut = strrut + "-" + strdv
        Else
            txtmensaje_aux = "El rut no es Válido " + strrut + " correlativo " + strcorrelativo
            txtmensaje = txtmensaje + vbNewLine + txtmensaje_aux
            MsgBox(txtmensaje_aux, MsgBoxStyle.Critical, "Mensaje")

        End If
    End Function
    ''' <summary>
    ''' Returns the RUT as dotted number, hyphen and digit, for example 12345678-5 becomes
    ''' 12.345.678-5.
    ''' </summary>
    Public Function formato_rut(ByVal strrut As String)
        Dim strnumero As Integer
        Dim strdigito As String

        On Error GoTo errores
        strrut = Trim(strrut)
        ' The trimmed input is set as the result first, so input without a hyphen (Left with -1
        ' fails) jumps to errores and returns it unchanged.
        formato_rut = strrut
        strrut = Replace(strrut, ".", "")
        strrut = Replace(strrut, ",", "")
        strdigito = Right(strrut, 1)
        strrut = Left(strrut, InStr(strrut, "-") - 1)
        strnumero = strrut
        strrut = Format(strnumero, "##,##00")
        strrut = Replace(strrut, ",", ".")
        formato_rut = strrut + "-" + strdigito

errores:

    End Function

    ''' <summary>
    ''' Returns a quoted SQL date literal. Input longer than 8 characters loses its apostrophes and
    ''' is cut to 10, month names become numbers, and dd-mm-yyyy or dd/mm/yyyy is reordered to
    ''' yyyymmdd; other forms just lose their separators. Example "15/03/2018 00:00" becomes
    ''' '20180315'. Shorter input is only escaped and quoted.
    ''' </summary>
    Private Function formato_fecha(ByVal fecha As String)
        If Len(fecha) > 8 Then
            fecha = Trim(fecha).Replace("'", "")
            fecha = Microsoft.VisualBasic.Left(fecha, 10)
            fecha = fun_cfecha(fecha)
            Dim sep As String = Microsoft.VisualBasic.Mid(fecha, 3, 1)
            If sep = "-" Or sep = "/" Then
                fecha = Microsoft.VisualBasic.Mid(fecha, 7, 4) & Microsoft.VisualBasic.Mid(fecha, 4, 2) & Microsoft.VisualBasic.Mid(fecha, 1, 2)
            Else
                fecha = fecha.Replace("-", "")
                fecha = fecha.Replace("/", "")
                fecha = Microsoft.VisualBasic.Mid(fecha, 1, 8)
            End If
        End If
        Return "'" & EscaparTextoSql(fecha) & "'"
    End Function
    ''' <summary>
    ''' Position 1 of the literal is the quote, so characters 6-7 are the month, for example
    ''' '20180315' gives 03.
    ''' </summary>
    Private Function getmes(ByVal strfecha As String) As String
        strfecha = formato_fecha(strfecha)
        getmes = Mid(strfecha, 6, 2)
    End Function
    ''' <summary>
    ''' Characters 2-5 of the quoted literal are the year.
    ''' </summary>
    Private Function getanio(ByVal strfecha As String) As String
        strfecha = formato_fecha(strfecha)
        getanio = Mid(strfecha, 2, 4)
    End Function


    ''' <summary>
    ''' Lowercases the text, expands two-digit years 17-99 when the first hyphen is not at position
    ''' 5 (05-01-18 becomes 05-01-2018, 05-ene-24 becomes 05-01-2024), and replaces English or
    ''' Spanish month abbreviations with their numbers.
    ''' </summary>
    Public Function fun_cfecha(ByVal strfecha As String) As String
        strfecha = LCase(strfecha)
        If InStr(strfecha, "-") <> 5 Then
            strfecha = Text.RegularExpressions.Regex.Replace(strfecha, "-(1[7-9]|[2-9][0-9])(?![0-9])", "-20$1")
        End If
        strfecha = Replace(strfecha, "jan", "01")
        strfecha = Replace(strfecha, "ene", "01")
        strfecha = Replace(strfecha, "feb", "02")
        strfecha = Replace(strfecha, "mar", "03")
        strfecha = Replace(strfecha, "apr", "04")
        strfecha = Replace(strfecha, "abr", "04")
        strfecha = Replace(strfecha, "may", "05")
        strfecha = Replace(strfecha, "jun", "06")
        strfecha = Replace(strfecha, "jul", "07")
        strfecha = Replace(strfecha, "aug", "08")
        strfecha = Replace(strfecha, "ago", "08")
        ' "sept" is replaced before "sep" so no trailing t is left behind.
        strfecha = Replace(strfecha, "sept", "09")
        strfecha = Replace(strfecha, "sep", "09")
        strfecha = Replace(strfecha, "oct", "10")
        strfecha = Replace(strfecha, "nov", "11")
        strfecha = Replace(strfecha, "dec", "12")
        strfecha = Replace(strfecha, "dic", "12")
        Return strfecha
    End Function
    ''' <summary>
    ''' True when a header with the same company, document type, year of f_comp and document number
    ''' is already stored.
    ''' </summary>
    Private Function existe(ByVal strempresa As String, ByVal strdocumento As String, ByVal stranio As String, ByVal strnumero As String) As Boolean
        existe = False
        Dim strselect As String
        strselect = "set dateformat ymd;select num_docum from ctccomprmm where empresa=" & Val(strempresa) & " and documento ='" & EscaparTextoSql(strdocumento) & "' and year(f_comp) =" & Val(stranio)
        strselect = strselect & " and num_docum ='" & EscaparTextoSql(strnumero) & "'"
        Dim xmdatos As Xml
        xmdatos = Query(strselect, Conexion, Nothing)
        If xmdatos.count > 0 Then
            existe = True
        Else
            existe = False
        End If
    End Function

    ''' <summary>
    ''' Next document number for a company, type and year: the largest num_docum with hyphens
    ''' removed, plus one. For example, a stored 123-4 is read as 1234 and the result is 1235, and
    ''' with no rows isnull yields 0 and so 1.
    ''' </summary>
    Private Function numero(ByVal strempresa As String, ByVal strdocumento As String, ByVal stranio As String) As Object
        numero = 1
        Dim strselect As String
        strselect = "set dateformat ymd;select isnull(max(abs(Replace(num_docum,'-',''))),0) as sec from ctccomprmm where empresa=" & Val(strempresa) & " and documento ='" & EscaparTextoSql(strdocumento) & "' and year(f_comp) =" & Val(stranio)
        strselect = strselect + ""
        Dim xmdatos As Xml
        xmdatos = Query(strselect, Conexion, Nothing)
        If xmdatos.count > 0 Then
            numero = Format(Val(IIf(IsNull(xmdatos.get("sec")), 0, xmdatos.get("sec"))) + 1, "0")
        End If
    End Function

    ''' <summary>
    ''' Removes dots, hyphens and commas so the value can be placed unquoted in SQL, for example
    ''' 1.234 becomes 1234 and -500 becomes 500. Empty input gives 0.
    ''' </summary>
    Private Function valformato(ByVal strnumero As String) As String
        If strnumero <> "" Then
            Return Replace(Replace(Replace(strnumero, ".", ""), "-", ""), ",", "")
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Queues the voucher detail held in glbdatos rows 0..glbfilas and returns 0, or -1000 if any
    ''' runtime error occurs. The optional delete of existing lines for the same company, subsystem
    ''' 01, date, document and number is queued before the insert.
    ''' </summary>
    Private Function f_grabarDetalle(ByVal strfecha As String, ByVal strdocumento As String, ByVal strnumero As String, Optional ByVal borrarDetalleAnterior As Boolean = True) As Long
        On Error GoTo L0
        Dim strinsert As String, itemins As Integer, strdelete As String, strfec As String
        Dim strlin() As String
        Dim i As Integer
        Dim lstItemsInc As New List(Of String)

        f_grabarDetalle = 0
        strfec = formato_fecha(strfecha)
        Dim strdocumentoSql = EscaparTextoSql(strdocumento)
        Dim strnumeroSql = EscaparTextoSql(strnumero)

        If borrarDetalleAnterior Then
            strdelete = " set dateformat ymd;delete from ctdcomprmm  where empresa=" & Val(empresa) & " and subsistema='01' and f_comp=" & strfec
            strdelete = strdelete & " and documento='" & strdocumentoSql & "' and num_docum='" & strnumeroSql & "'"
            AgregarSqlLote(strdelete, 0, "")
        End If

        strlin = Split(global_strlinea, ";")

        ' glbfilas is an inclusive upper index; the exempt-line skip below applies only from the
        ' fourth line on (i > 2).
        For i = 0 To glbfilas
            ' si es una linea con monto de exento es omitida si no corresponde 
            If glbdatos(1, i) = global_cuenta_exenta And i > 2 And (global_libro = "BOLETAS" Or cmblibro = "VENTAS") And codigo_doc("BEXE") = strlin(1) And global_cuenta_exenta <> "" Then
                Continue For
            End If

            ' Field order: 1 centro, 2 auxiliar, 3 debit, 4 credit, 5 glosa cut to 60 characters,
            ' then 6 to 9. secuencia is i+1, so skipped lines leave gaps in the numbering.
            lstItemsInc.Add("(" & Val(empresa) & ",'01'," & strfec & ",'" & strdocumentoSql & "','" & strnumeroSql & "'," & (i + 1) & _
                                 ",'" & EscaparTextoSql(glbdatos(1, i)) & "','" & EscaparTextoSql(glbdatos(2, i)) & "'," & valformato(glbdatos(3, i)) & _
                                 "," & valformato(glbdatos(4, i)) & ",'" & EscaparTextoSql(Mid(Nulo(glbdatos(5, i)), 1, 60)) & _
                                 "','" & EscaparTextoSql(glbdatos(6, i)) & "','" & EscaparTextoSql(glbdatos(7, i)) & "','" & EscaparTextoSql(glbdatos(8, i)) & "','" & EscaparTextoSql(glbdatos(9, i)) & "')")
            itemins = itemins + 1
        Next

        ' When every line was skipped, only the delete is queued.
        If (itemins > 0) Then
            strinsert = "set dateformat ymd;Insert into ctdcomprmm(empresa,  subsistema, f_comp, documento, num_docum,  secuencia, centro, auxiliar, debe_nacional," & _
                                "  haber_nacional, glosa, centro2, conciliado,codigo_otro_impuesto,tasa_impuesto_otro)" & _
                                " values " & String.Join(",", lstItemsInc.ToArray)
            AgregarSqlLote(strinsert, itemins, "el detalle del folio " + strnumero)
        End If

        Exit Function
L0:
        f_grabarDetalle = -1000
    End Function
    ''' <summary>
    ''' Overload without an Access connection string, so no OLE DB connection is opened.
    ''' </summary>
    Public Function cmdverificar_Click(ByVal strid_importador As String, ByVal ruta_log As String, ByVal strempresa As String, ByVal libro As String, ByVal numero As String, ByVal conexion As String, ByVal reprocesar As String) As String
        Return cmdverificar_Click(strid_importador, ruta_log, strempresa, libro, numero, conexion, reprocesar, String.Empty)
    End Function
    ''' <summary>
    ''' Entry point: verifies every row of batch strid_importador and returns the accumulated
    ''' process messages, also on error.
    ''' </summary>
    Public Function cmdverificar_Click(ByVal strid_importador As String, ByVal ruta_log As String, ByVal strempresa As String, ByVal libro As String, ByVal numero As String, ByVal conexion As String,
                                       ByVal reprocesar As String, ByVal conexion_access As String) As String
        Dim strlinea As String
        Dim intArray() As String
        Dim fecha_hora As System.DateTime
        Dim s_fecha_hora As String
        Dim itemerror As Integer

        On Error GoTo errores

        id_importador = strid_importador
        txtnumero = numero
        cmblibro = libro
        cmbbase = strempresa
        empresa = strempresa
        strconexion = conexion
        strconexion = NormalizarCadenaConexionSqlServer(strconexion)

        ' Nulo is applied before the search.
        If InStr(1, Nulo(conexion), "drasario_ter", CompareMethod.Text) > 0 Then
            conta_ter = "S"
        Else
            conta_ter = "N"
        End If


        fecha_hora = DateTime.Now()
        s_fecha_hora = fecha_hora.ToString("yyyyMMddhhmmss")

        Me.Conexion = New SqlConnection(strconexion)
        Me.Conexion.Open()

        ' Any earlier OLE DB connection is closed before a new one may be opened.
        cerrar_conexion_access()

        If Not String.IsNullOrWhiteSpace(conexion_access) Then
            db_access = New OleDb.OleDbConnection(conexion_access)
            db_access.Open()
        Else
            db_access = Nothing

        End If

        limpiar_cache_importacion()
        datos_libros(id_importador)

        Dim li_fecha_destino As String
        Dim li_libro_destino As String
        li_fecha_destino = Global_strfecha
        li_libro_destino = Global_strlibro
        leer_configuracion_libros()
        leer_impuestos()
        numlineas = num_detalle_factura()

        Dim xm_importador_detalle As Xml
        Dim strquery As String

        strquery = "select * from importador_excel_detalle "
        strquery = strquery + " where id_importador = " & Val(id_importador) & " "
        ' On reprocessing, only rows flagged with error 'S' or with no flag are read again.
        If reprocesar = "S" Then
            strquery = strquery + " and ( [error] ='S' or [error] is null ) "
        End If
        strquery = strquery + " order by nro  "

        xm_importador_detalle = query_importador(strquery)

        ' The book names are collapsed to RETENCIONES, VENTAS and COMPRAS for the dispatch below.
        If cmblibro = "RETENCION" Then
            cmblibro = "RETENCIONES"
        End If

        If cmblibro = "BOLETAS" Then
            cmblibro = "VENTAS"
        End If

        If cmblibro = "PAGO_ELECT" Then
            cmblibro = "VENTAS"
        End If


        Dim salidaSegundaValidacion = False
        Dim linea As Integer
        For linea = 0 To xm_importador_detalle.count() - 1
            itemerror = itemerror + 1
            Me.linea = itemerror
            ' A source line is split across the columns linea to linea5 and must be joined before
            ' splitting on semicolons.
            strlinea = xm_importador_detalle.get("linea", linea) & xm_importador_detalle.get("linea2", linea) & xm_importador_detalle.get("linea3", linea)

            strlinea = strlinea & xm_importador_detalle.get("linea4", linea) & xm_importador_detalle.get("linea5", linea)

            id_importador_detalle = xm_importador_detalle.get("id_importador_detalle", linea)

            intArray = Split(strlinea, ";")


            ' Rows whose first field is empty are not verified but still advance the counter and
            ' the progress report.
            If intArray(0) <> "" Then
                If itemerror > 0 Then
                    If cmblibro = "RETENCIONES" Then
                        If valida_linea_hon(strlinea) = True Then
                            verifica_linea_retenciones(li_fecha_destino, strlinea, UCase(li_libro_destino))
                        End If
                    Else
                        If valida_linea(strlinea) = True Then 'Valida las columnas y datos obligatorios
                            ' A mismatch between the file's book and the selected book stops the
                            ' whole loop and suppresses the "Libro Verificado" message.
                            If UCase(li_libro_destino) = UCase(cmblibro) Then 'Compara el libro a importar con el libro seleccionado
                                If cmblibro = "VENTAS" Then
                                    verificar_linea_venta(li_fecha_destino, strlinea, UCase(li_libro_destino))
                                Else
                                    If cmblibro = "COMPRAS" Then
                                        verifica_linea_compra(li_fecha_destino, strlinea, UCase(li_libro_destino))
                                    End If
                                End If
                            Else
                                MsgBox("Libro seleccionado y libro de archivo son diferentes", MsgBoxStyle.Critical, "Mensaje")
                                salidaSegundaValidacion = True
                                Exit For
                            End If
                        End If
                    End If
                End If
            End If

            actualiza_avance(itemerror.ToString)
        Next


        If Not salidaSegundaValidacion Then
            MsgBox("Libro Verificado", MsgBoxStyle.Information, "Mensaje")
        End If

        ' Returns the messages gathered by the verifiers, then closes the SQL connection.
        cmdverificar_Click = mensaje_de_proceso
        Me.Conexion.Close()

        cerrar_conexion_access()
        Exit Function

' Reports the failing row and still returns the messages and closes both connections.
errores:

        MsgBox("a)linea " + Me.linea.ToString + " " + Err.Description, MsgBoxStyle.Critical, "Mensaje")
        cmdverificar_Click = mensaje_de_proceso
        Me.Conexion.Close()
        cerrar_conexion_access()
    End Function
    ''' <summary>
    ''' Builds a three-line voucher in glbdatos for a fee-withholding row: the debit of the gross
    ''' amount (field 4) on the account from field 10, the credit of the withheld tax (field 5) on
    ''' gstrretencion_seg_cat, and the credit of the net on gstrhonorarios_pagar. It then calls
    ''' p_verificar.
    ''' </summary>
    Private Sub verifica_linea_retenciones(ByVal strfecha As String, ByVal strlinea As String, ByVal strlibro As String)
        Dim intArray() As String
        Dim strmensaje As String
        Dim ind_error As String
        Dim glosa1 As String
        Dim valor_cliente As String
        Dim rut As String
        Dim valor_bruto As String
        Dim glosa As String
        Dim total As String
        Dim mnto_retenido As String

        On Error GoTo errores

        ind_error = "B"
        intArray = Split(strlinea, ";")

        If intArray(0) <> "" Then
            ind_error = "B"
        End If

        valor_bruto = intArray(4)
        mnto_retenido = "0"
        strimpuesto = intArray(5)

        total = intArray(10)
        glosa = ""

        glosa1 = cmblibro + " " + doc_libro(ind_error) + "/" + intArray(0)

        ' The auxiliary is resolved from fields 1 and 2 of the row.
        rut = ObtenerAuxiliarPorRut(intArray(1), intArray(2))


        If Len(intArray(0)) > 0 Then
            ' Net = gross - withheld (always 0 here) - tax; for example 100.000 - 0 - 11.500 gives
            ' 88500 once the grouping dots are removed below.
            valor_cliente = Format(Val(Replace(valor_bruto, ".", "")) - Val(Replace(mnto_retenido, ".", "")) - Val(Replace(strimpuesto, ".", "")), "#,##0")

            glbdatos(0, 0) = "1"
            glbdatos(1, 0) = total
            glbdatos(2, 0) = glosa
            glbdatos(3, 0) = valor_bruto
            glbdatos(4, 0) = "0"
            glbdatos(5, 0) = Mid(glosa1, 1, 60)

            ' centro costo

            If UBound(intArray) > 15 Then
                ' The cost centre is checked only when the row has more than 16 fields; an invalid
                ' one replaces txtmensaje and leaves without calling p_verificar.
                If valida_centro_cc(intArray(15)) = True Then
                    glbdatos(6, 0) = intArray(15)
                Else
                    strmensaje = "Centro costo invalido"
                    txtmensaje = strmensaje
                    Exit Sub
                End If
            End If

            glbdatos(0, 1) = "2"
            glbdatos(1, 1) = gstrretencion_seg_cat
            glbdatos(2, 1) = ""
            glbdatos(3, 1) = "0"
            glbdatos(4, 1) = strimpuesto
            glbdatos(5, 1) = Mid(glosa1, 1, 60)


            ' When the configuration says the payable account needs no auxiliary, the RUT is
            ' blanked on that line.
            If gstrhonorarios_pagar_req = "0" Then
                rut = ""
            End If

            glbdatos(0, 2) = "3"
            glbdatos(1, 2) = gstrhonorarios_pagar
            glbdatos(2, 2) = rut
            glbdatos(3, 2) = "0"
            glbdatos(4, 2) = Replace(valor_cliente, ".", "")
            glbdatos(5, 2) = Mid(glosa1, 1, 60)
            ' Three lines, indexes 0-2, which f_grabarDetalle reads as 0..glbfilas.
            glbfilas = 2
        End If


        Dim otro_impuesto As String
        otro_impuesto = "0"

        ' Calls p_verificar with document code 005, indicator B and gstrrut, the formatted RUT
        ' left by the last successful validarut call.
        p_verificar(strfecha, "005", otro_impuesto, glosa1, intArray(3), gstrrut, intArray(0), intArray(4), strlibro, "B", gstrnombre, 0, 0, 0, 0, 0)

        Exit Sub

errores:
        MsgBox("b)linea " + Me.linea.ToString + " " + Err.Description, MsgBoxStyle.Critical, "Mensaje")
    End Sub

#End Region 'Funcionales


#Region "Variables"

#End Region 'Variables


End Class
