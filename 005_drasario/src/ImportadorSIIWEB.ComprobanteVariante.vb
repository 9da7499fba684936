' Writes one imported book document as a voucher header in ctcComprmm and checks cost centres
' against ctmcentroc through a shared cache. p_Procesarx first checks that the amounts add up to
' the total. It then looks for a header with the same book, RUT, folio and document type. If one
' exists, it reuses that voucher's date, document and number and updates the row; otherwise it
' picks a voucher number and inserts a new row. After the header it calls f_grabarDetalle, and
' every failure jumps to LabelError, which appends to txtmensaje, logs through
' actualiza_detalle_error and shows a message box. valida_centro_cc accepts blanks and "X" and
' caches each lookup in cacheCentroCosto, whose mode depends on cacheCentroCostoPrecargada.
Partial Public Class ImportadorSIIWEB

    ''' <summary>
    ''' Amounts arrive as text and are read with Val, so a non-numeric amount counts as 0 and a dot
    ''' is read as a decimal point. strfecha, strdocumento and strnumero are overwritten when a
    ''' matching header already exists, and those values then key every later statement.
    ''' </summary>
    Private Sub p_Procesarx(ByVal strfecha As String, ByVal strdocumento As String, ByVal strnumero As String, ByVal strglosa As String, ByVal strfecha_docx As String, ByVal strrut_persona As String, ByVal strnum_ref As String, ByVal strtotal As String, ByVal strlibro As String, ByVal strdoc_libro As String, ByVal strnombre As String, ByVal strneto As String, ByVal strexento As String, ByVal strcod_otro_imp As String, ByVal strtasa_otro_imp As String, ByVal strmonto_otro As String, ByVal striva As String, ByVal strmonto_otro2 As Long)
        Dim i As Integer
        Dim j As Integer
        Dim m_l As Integer
        Dim strsql As String
        Dim error_proc As Boolean
        Dim k As Integer
        Dim l As Integer
        Dim gr As Xml
        Dim mensaje As String = ""
        Dim strusuario As String
        Dim strsum_tot_doc As String
        Dim centro As Object

        Dim maximo(10) As Integer
        Dim p As Integer
        Dim m As Integer
        Dim pos As Integer
        Dim strErrorCabecera As String
        Dim suma_imp As Long
        Dim strFechaVencimiento As String

        ' Runtime errors, including database errors from Query or Update, reach the same handler
        ' as the explicit jumps, and the handler reports Err.Description together with mensaje.
        On Error GoTo LabelError
        ' An empty global_valor_otro_imp becomes 0 so the numeric comparisons that follow have a
        ' value.
        If global_valor_otro_imp = "" Then
            global_valor_otro_imp = 0
        End If
        suma_imp = suma_impuesto(strdoc_libro, strnum_ref)
        ' The sum check runs only when the other tax value is positive and its code is not "28",
        ' and never for the RETENCIONES book. For example, neto 100000, exento 0 and iva 19000,
        ' with both other amounts 0, pass against a total of 119000 but fail against 120000.
        If global_valor_otro_imp > 0 And global_codigo_otro_imp <> "28" Then

            If cmblibro <> "RETENCIONES" Then
                If Val(strneto) + Val(strexento) + Val(striva) + Val(strmonto_otro) + strmonto_otro2 <> Val(strtotal) Then
                    strsum_tot_doc = Val(strimpuesto_credito_constructora) + Val(strneto) + Val(strexento) + Val(striva) + Val(strmonto_otro) + Val(strmonto_otro2)
                    mensaje = "Problemas la suma de neto + impuesto no es igual al total factura " & strtotal & ", la suma da " & strsum_tot_doc
                    mensaje = mensaje & " ->  neto:" & strneto & " + exento:" & strexento & " +  iva:" & striva & "  +  otro monto:" & strmonto_otro & " + otro monto 2:" & strmonto_otro2
                    GoTo LabelError
                End If
            End If
        End If
        If global_valor_otro_imp = "" Then
            global_valor_otro_imp = 0
        End If
        ' For purchases or sales with tax code 28 and a negative value, the total becomes neto
        ' plus iva, e.g. 100000 + 19000 gives 119000. That total is later written as both t_debe
        ' and t_haber.
        If (cmblibro = "COMPRAS" Or cmblibro = "VENTAS") And global_valor_otro_imp < 0 And global_codigo_otro_imp = "28" Then
            strtotal = Val(strneto) + Val(striva)
        End If

        error_proc = True
        'actualiza valores
        Dim codigo_otro_impuesto As String = ""
        ' An empty code is written as an empty string, not as null.
        If Len(strcod_otro_imp) > 0 Then codigo_otro_impuesto = strcod_otro_imp

        If strimpuesto_credito_constructora <> "0" And strimpuesto_credito_constructora <> "" Then
            strmonto_otro = strimpuesto_credito_constructora
        End If

        ' The rate defaults to "0". Only the update path reformats it to two decimals with a dot,
        ' e.g. "19" becomes "19.00"; the insert path writes it as given.
        Dim tasa_impuesto_otro As String = "0"
        If Len(strtasa_otro_imp) > 0 Then tasa_impuesto_otro = strtasa_otro_imp
        ' Decides whether the header step inserts a new row or updates the existing one.
        Dim f_nueva As Boolean = True

        ' Style 112 gives f_compf the voucher date as yyyymmdd, which is fed back as strfecha when
        ' a row is found.
        strsql = "set dateformat ymd;select *, convert(varchar, f_comp, 112) f_compf from ctcComprmm where empresa=" + empresa + " and subsistema='01' " + _
        " and libro ='" + EscaparTextoSql(cmblibro) + "' and rut_persona='" + Replace(strrut_persona, "'", "''") + "' and num_ref='" + Replace(strnum_ref, "'", "''") + "' and doc_libro='" + doc_libro(strdoc_libro) + "'"
        gr = Query(strsql, Conexion, Nothing)
        ' A found header keeps its own date, document and number, so the update later matches
        ' exactly that row.
        If gr.count > 0 Then
            f_nueva = False
            strfecha = gr.get("f_compf")
            strdocumento = gr.get("documento")
            strnumero = gr.get("num_docum")
        Else
            ' With no usable txtnumero, numero() supplies the voucher number from the company, the
            ' document and the four characters of formato_fecha's result starting at position 2.
            If Len(txtnumero) = 0 Or txtnumero = "0" Or IsNumeric(txtnumero) = False Then
                strnumero = numero(empresa, strdocumento, Mid(formato_fecha(strfecha), 2, 4))
            Else
                ' A txtnumero already taken for that key is not reused: numero() supplies the
                ' number and txtnumero stays as it was.
                If existe(empresa, strdocumento, Mid(formato_fecha(strfecha), 2, 4), txtnumero) Then
                    strnumero = numero(empresa, strdocumento, Mid(formato_fecha(strfecha), 2, 4))
                Else
                    strnumero = txtnumero
                    Dim largo As Integer
                    Dim aux_cor As Integer
                    ' txtnumero advances for the next document, keeping at least its current width
                    ' with zero padding. "0099" becomes "0100", while "999" becomes "1000" because
                    ' the width grows to four.
                    largo = Len(txtnumero)
                    aux_cor = Len(CStr(Val("0" & txtnumero) + 1))
                    If largo < aux_cor Then
                        largo = aux_cor
                    End If
                    txtnumero = Right("000000" & (Val("0" & txtnumero) + 1), largo)
                End If
            End If
        End If

        strsql = "set dateformat ymd;select * from ctdcomprmm  where empresa=" & empresa & " and subsistema='01' and f_comp=" & formato_fecha(strfecha) & "" & _
            " and documento='" & EscaparTextoSql(strdocumento) & "'" & " and num_docum='" & EscaparTextoSql(strnumero) & "'"
        gr = Query(strsql, Conexion, Nothing)

        ' From here on, a runtime error reports this generic text unless a later step sets a more
        ' specific one.
        mensaje = "Problemas para procesar"


        ' ojo temporal no grabara detalle
        GoTo GrabaEncabezado
        For k = 0 To gr.count - 1
            'ASIENTOS DE LA CUENTA 
            strsql = "set dateformat ymd;select b.* from ctmcentros a, ctmgcuenta b " & _
            " where a.g_cuenta=b.g_cuenta and a.centro='" & EscaparTextoSql(gr.get("centro", k)) & "' and a.empresa=" & empresa & " and b.empresa= " & empresa
            centro = Query(strsql, Conexion, Nothing)
            If centro.count = 0 Then
                mensaje = "Problemas al buscar grupo de cuenta1 "
                GoTo LabelError
            End If
            m_l = centro.get("num_nivel", k)
            strErrorCabecera = centro.get("formato_centro", k)
            pos = 0
            maximo(0) = 0
            maximo(1) = 0
            maximo(2) = 0
            maximo(3) = 0
            maximo(4) = 0
            maximo(5) = 0
            maximo(6) = 0
            maximo(6) = 0
            maximo(8) = 0
            maximo(9) = 0
            For p = 1 To Len(strErrorCabecera)
                If Mid(strErrorCabecera, p, 1) = "." Then
                    pos = pos + 1
                    maximo(pos) = maximo(pos - 1)
                Else
                    maximo(pos) = maximo(pos) + 1
                End If
            Next
            'ACTUALIZA VALORES A LOS ARREGLOS
            For j = 1 To m_l
                strsql = "set dateformat ymd;update  ctmsdcenth  set debe" & getmes(strfecha) & "= debe" & getmes(strfecha) & " - " & Format(gr.get("debe_nacional", k), "0") & "," & _
                    "    haber" & getmes(strfecha) & "=haber" & getmes(strfecha) & " - " & Format(gr.get("haber_nacional", k), "0") & _
                    " where empresa=" & empresa & " and centro='" & EscaparTextoSql(Mid(gr.get("centro", k), 1, maximo(j - 1))) & "'" & _
                    " and anio=" & getanio(strfecha)
                Update(strsql, Conexion, Nothing)
                l = 1
                If l = 0 Then
                    mensaje = "Problemas al desprocesar centros"
                    GoTo LabelError
                End If
            Next
            ' auxiliar
            If gr.get("auxiliar", k) <> "" Then
                strsql = "set dateformat ymd;update  ctmsdmayor  set debe" & getmes(strfecha) & "= debe" & getmes(strfecha) & " - " & Format(gr.get("debe_nacional", k), "0") & "," & _
                    "    haber" & getmes(strfecha) & "=haber" & getmes(strfecha) & " - " & Format(gr.get("haber_nacional", k), "0") & _
                    " where empresa=" & empresa & " and centro='" & EscaparTextoSql(gr.get("centro", k)) & "' and auxiliar='" & EscaparTextoSql(gr.get("auxiliar", k)) & "'" & _
                    " and anio=" & getanio(strfecha)
                Update(strsql, Conexion, Nothing)
                l = 1
                If l = 0 Then
                    mensaje = "Problemas al desprocesar auxiliar"
                    GoTo LabelError
                End If
            End If
        Next
        'PROCESAR LOS ASIENTOS NUEVOS
        For i = 0 To glbfilas
            'ASIENTOS DE LA CUENTA 
            strsql = "set dateformat ymd;select b.* from ctmcentros a, ctmgcuenta b " & _
            " where a.g_cuenta=b.g_cuenta and a.centro='" & EscaparTextoSql(glbdatos(1, i)) & "' and a.empresa=" & empresa & " and b.empresa= " & empresa
            centro = Query(strsql, Conexion, Nothing)
            If centro.count = 0 Then
                mensaje = "Problemas al buscar grupo de cuenta2 " & glbdatos(1, i)
                GoTo LabelError
            End If
            m_l = centro.get("num_nivel")
            strErrorCabecera = centro.get("formato_centro")
            pos = 0
            maximo(0) = 0
            maximo(1) = 0
            maximo(2) = 0
            maximo(3) = 0
            maximo(4) = 0
            maximo(5) = 0
            maximo(6) = 0
            maximo(6) = 0
            maximo(8) = 0
            maximo(9) = 0
            For p = 1 To Len(strErrorCabecera)
                If Mid(strErrorCabecera, p, 1) = "." Then
                    pos = pos + 1
                    maximo(pos) = maximo(pos - 1)
                Else
                    maximo(pos) = maximo(pos) + 1
                End If
            Next
            'ACTUALIZA VALORES A LOS ARREGLOS
            For j = 1 To m_l
                strsql = "set dateformat ymd;update  ctmsdcenth  set debe" & getmes(strfecha) & "= debe" & getmes(strfecha) & " + " & valformato(glbdatos(3, i)) & "," & _
                    "    haber" & getmes(strfecha) & "=haber" & getmes(strfecha) & " + " & valformato(glbdatos(4, i)) & _
                    " where empresa=" & empresa & " and centro='" & EscaparTextoSql(Mid(glbdatos(1, i), 1, maximo(j - 1))) & "'" & _
                    " and anio=" & getanio(strfecha)
                Update(strsql, Conexion, Nothing)
                l = 1
                If l = 0 Then
                    strsql = "set dateformat ymd;insert into ctmsdcenth (empresa,centro,anio,debe" & getmes(strfecha) & ",haber" & getmes(strfecha) & ") values (" & empresa & ",'" & EscaparTextoSql(Mid(glbdatos(1, i), 1, maximo(j - 1))) & "'," & getanio(strfecha) & "," & valformato(glbdatos(3, i)) & "," & valformato(glbdatos(4, i)) & ")"
                    Update(strsql, Conexion, Nothing)
                    l = 1
                    If l = 0 Then
                        mensaje = "Problemas al procesar centro"
                        GoTo LabelError
                    End If
                End If
            Next
            ' auxiliar
            If glbdatos(2, i) <> "" Then
                strsql = "set dateformat ymd;update  ctmsdmayor  set debe" & getmes(strfecha) & "= debe" & getmes(strfecha) & " + " & valformato(glbdatos(3, i)) & "," & _
                    "    haber" & getmes(strfecha) & "=haber" & getmes(strfecha) & " + " & valformato(glbdatos(4, i)) & _
                    " where empresa=" & empresa & " and centro='" & EscaparTextoSql(glbdatos(1, i)) & "' and auxiliar='" & EscaparTextoSql(glbdatos(2, i)) & "'" & _
                    " and anio=" & getanio(strfecha)
                l = Update(strsql, Conexion, Nothing)
                If l = 0 Then
                    strsql = "set dateformat ymd;insert into ctmsdmayor (empresa,centro,auxiliar,anio,debe" & getmes(strfecha) & ",haber" & getmes(strfecha) & ") values (" & empresa & ",'" & EscaparTextoSql(glbdatos(1, i)) & "','" & EscaparTextoSql(glbdatos(2, i)) & "'," & getanio(strfecha) & "," & valformato(glbdatos(3, i)) & "," & valformato(glbdatos(4, i)) & ")"
                    l = Update(strsql, Conexion, Nothing)
                    If l = 0 Then
                        mensaje = "Problemas al procesar auxiliar"
                        GoTo LabelError
                    End If
                End If
            End If
        Next

GrabaEncabezado:

        ' The insert writes this value as the user; the update path writes usuario=1 directly.
        strusuario = 1
        Dim strmoneda As String
        ' Despite its name, strmoneda holds the invoice date literal or null and is written to
        ' fecha_factura.
        If strfecha_docx <> "" Then
            strmoneda = "" & formato_fecha(strfecha_docx) & ""
        Else
            strmoneda = "null"
        End If

        If strFechaVencimiento <> "" Then
            strFechaVencimiento = "" & formato_fecha(strmoneda) & ""
        Else
            strFechaVencimiento = "null"
        End If

        ' When set, Global_fecha_vencimiento is quoted and becomes fecha_pago in both the insert
        ' and the update.
        If Global_fecha_vencimiento <> "" And IsNull(Global_fecha_vencimiento) = False Then
            strFechaVencimiento = "'" & EscaparTextoSql(Global_fecha_vencimiento) & "'"
        End If

        'tabla de asientos
        If strlibro = "RETENCION" Then strlibro = "RETENCIONES"
        ' New header: both t_debe and t_haber take the total, so the header balances. Currency
        ' 'PS', cotizacion 1, estado 'P', apertura '0' and ifrs '0' are fixed. Quotes are stripped
        ' from the gloss rather than doubled, the name is cut to 50 characters, and
        ' f_ult_modificacion is today's date as yyyyMMdd.
        If f_nueva = True Then
            strsql = "set dateformat ymd;insert into ctcComprmm( " & _
                "empresa,subsistema,f_comp, documento, num_docum," & _
                "moneda,  t_debe, t_haber, concepto, usuario, " & _
                " f_ult_modificacion, cotizacion," & _
                "estado, libro, doc_libro, num_ref, fecha_factura," & _
                " fecha_pago, rut_persona,nombre, apertura,monto_neto," & _
                "monto_exento, codigo_otro_impuesto, tasa_impuesto_otro,activo_fijo, " & _
                "codigo_no_recuperable, ifrs,nro_correlativo,iva_uso_comun) values(" & empresa & ",'01'," & formato_fecha(strfecha) & _
                ",'" & EscaparTextoSql(strdocumento) & "','" & EscaparTextoSql(strnumero) & "','PS'," & valformato(strtotal) & "," & valformato(strtotal) & ",'" & strglosa.Replace("'", "") & "'," & strusuario & ",'" & Format(Now, "yyyyMMdd") & "',1" & ",'P','" & EscaparTextoSql(strlibro) & "','" & doc_libro(strdoc_libro) & "','" & Replace(strnum_ref, "'", "''") & "'," & strmoneda & "," & strFechaVencimiento & ",'" & Replace(strrut_persona, "'", "''") & " ','" & Replace(Mid(strnombre, 1, 50), "'", "''") & " ','" & 0 & "'," & valformato(strneto) & ",0" & valformato(strexento) & ","
            ' The remaining values are appended in the same order as the trailing columns of the
            ' insert list: tax code, rate, fixed asset, non-recoverable code, then ifrs,
            ' correlative and common-use VAT.
            strsql = strsql & "'" & EscaparTextoSql(codigo_otro_impuesto) & "',"
            strsql = strsql & "'" & EscaparTextoSql(tasa_impuesto_otro) & "',"
            strsql = strsql & "'" & EscaparTextoSql(gstractivo_fijo) & "',"
            strsql = strsql & "'" & EscaparTextoSql(strcodigo_no_recuperable) & "',"
            strsql = strsql & "'0'," & glbCorrelativo & "," & valformato(striva_uso_comun) & ")"
            ' A result of 0 from Update is treated as a failed write.
            l = Update(strsql, Conexion, Nothing)
            If l = 0 Then
                mensaje = "Problemas al grabar cabecera"
                GoTo LabelError
            End If
        Else
            ' Existing header: the same fields are rewritten, and the where clause uses the date,
            ' document and number taken from the row found earlier.
            strsql = "set dateformat ymd;update  ctcComprmm  set concepto='" & strglosa.Replace("'", "") & "'," & _
            " t_debe=" & valformato(strtotal) & ", t_haber=" & valformato(strtotal) & ", f_ult_modificacion='" & Format(Now, "yyyyMMdd") & "', cotizacion=1," & _
            " nro_correlativo='" & EscaparTextoSql(glbCorrelativo) & "'," + _
            " usuario=1, estado='P', libro='" + EscaparTextoSql(strlibro) + "', doc_libro='" + doc_libro(strdoc_libro) + "'," + " num_ref='" + Replace(strnum_ref, "'", "''") + " '," & _
            " fecha_factura=" & strmoneda & "," & " fecha_pago=" & strFechaVencimiento & ", rut_persona='" & Replace(Trim(strrut_persona), "'", "''") & " ', nombre='" & Replace(Mid(strnombre, 1, 50), "'", "''") & " ',apertura='" & 0 & "'"

            strsql = strsql & ",monto_neto=" & valformato(strneto) & " ,monto_exento=" & valformato(strexento) & " "

            strsql = strsql & ", codigo_otro_impuesto='" & EscaparTextoSql(codigo_otro_impuesto) & "' "

            ' Format with "0.00" may give a comma decimal under some cultures, so the comma is
            ' replaced to keep a dot in the SQL literal.
            strsql = strsql & ", tasa_impuesto_otro='" & EscaparTextoSql(Replace(Format(tasa_impuesto_otro, "0.00"), ",", ".")) & "' "
            strsql = strsql & ", activo_fijo='" & EscaparTextoSql(gstractivo_fijo) & "' "

            strsql = strsql & ", codigo_no_recuperable='" & EscaparTextoSql(strcodigo_no_recuperable) & "'"
            strsql = strsql & ", ifrs='0'"
            strsql = strsql & ", iva_uso_comun=" & valformato(striva_uso_comun)

            strsql = strsql & " where empresa=" & empresa & " and subsistema='01' and f_comp=" & formato_fecha(strfecha) & "" & _
                " and documento='" & EscaparTextoSql(strdocumento) & "'" & " and num_docum='" & EscaparTextoSql(strnumero) & "'"
            l = Update(strsql, Conexion, Nothing)
            If l = 0 Then
                mensaje = "Problemas para actualizar cabecera"
                GoTo LabelError
            End If
        End If

        ' Only a return of 0 from f_grabarDetalle counts as success and leaves the sub. Any other
        ' value falls through into the error handler with the detail message.
        m = f_grabarDetalle(strfecha, strdocumento, strnumero, True)
        If m = 0 Then
            error_proc = False
            Exit Sub
        Else
            mensaje = "Problemas al grabar detalle"
        End If

' Shared by the explicit jumps and by runtime errors. For an explicit jump Err.Description is
' normally empty, so mensaje carries the reason.
LabelError:
        Dim msjeErr As String

        msjeErr = Err.Description
        ' A database error mentioning PRIMARY, such as a duplicate-key violation, is shown as a
        ' repeated number instead of the raw error text.
        If InStr(msjeErr, "PRIMARY") > 0 Then
            msjeErr = " NUMERO REPETIDO "
        End If
        txtmensaje_aux = "numero :" & strnumero & " folio: " & strnum_ref & " fecha:  " & strfecha & " - error:" & msjeErr & mensaje

        ' txtmensaje accumulates one line per failed document across calls, while the message box
        ' shows only the current one.
        txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
        actualiza_detalle_error(mensaje & " " & Err.Description)
        MsgBox(txtmensaje_aux, 16, "Mensaje")

        Exit Sub
        Resume

    End Sub

    ''' <summary>
    ''' Returns True for a blank code or "X" without any lookup, and otherwise reports whether an
    ''' active cost centre with that trimmed code exists for the company.
    ''' </summary>
    Public Function valida_centro_cc(centro_cc As String) As Boolean
        ' A missing cache is set up through limpiar_cache_importacion before any lookup.
        If cacheCentroCosto Is Nothing Then
            limpiar_cache_importacion()
        End If

        Dim valor As String
        ' Nulo handles a null input before trimming, and UCase makes "x" count the same as "X".
        valor = Trim(Nulo(centro_cc))
        If valor = "" Or UCase(valor) = "X" Then
            Return True
        End If

        ' In preloaded mode only membership counts: a code absent from the cache is invalid and no
        ' query is run.
        If cacheCentroCostoPrecargada Then
            Return cacheCentroCosto.ContainsKey(valor)
        End If

        ' In lazy mode the stored result is returned as is, so a cached False also skips the
        ' query.
        If cacheCentroCosto.ContainsKey(valor) Then
            Return cacheCentroCosto(valor)
        End If

        Dim mr As Xml
        Dim resultado As Boolean
        ' RTRIM and LTRIM on the column let a stored code with padding match the trimmed input,
        ' e.g. " 101 " matches "101".
        Dim existe As String = "set dateformat ymd;select * from ctmcentroc where RTRIM(LTRIM(centro)) " +
            "='" + EscaparTextoSql(valor) + "' and activo = 1 and empresa = " + empresa

        mr = Query(existe, Conexion, Nothing)
        resultado = mr.count > 0
        ' Both outcomes are stored, so each distinct code is queried at most once until the cache
        ' is rebuilt.
        cacheCentroCosto(valor) = resultado

        Return resultado
    End Function
End Class
