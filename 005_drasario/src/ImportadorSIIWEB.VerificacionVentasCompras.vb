' Checks imported sales and purchase ledger lines, each a semicolon-separated row, by turning them
' into voucher rows and then verifying totals and looking for a matching voucher in ctcComprmm.
' verificar_linea_venta and verifica_linea_compra parse a line and set module-level fields such as
' strimpuesto, strimpuesto_credito_constructora and glb_strmonto_otro. They also fill the shared
' glbdatos array and glbfilas, then call p_verificar. p_verificar reads those fields back and
' records the outcome through actualiza_detalle_marca_ok or actualiza_detalle_error. Two functions
' ask an external validator over HTTP and extract a database name or a permission from the
' returned XML, and the rest count or read importador_excel rows and pick a batch size from a
' record count.
Imports System.Xml
Imports System.Text

Partial Public Class ImportadorSIIWEB

    ''' <summary>
    ''' Parses one sales line into glbdatos as a voucher. Column 0 is the row number, 1 the account,
    ''' 2 the cost centre or auxiliary, 3 and 4 the two opposing amount columns, 5 the description
    ''' cut to 60 characters and 6 the validated cost centre. Row 0 holds the net amount, followed
    ''' by a VAT row and a receivable row for facturas, or only a receivable row for boletas.
    ''' </summary>
    Private Sub verificar_linea_venta(strfecha As String, strlinea As String, strlibro As String)
        Dim rut As String
        Dim strnum As String
        Dim strglosa As String
        Dim strfecha_doc As String
        Dim iva_retenido As String
        Dim strcta As String
        Dim strerror As String = ""
        Dim strmonto_otro As String
        Dim strimpuesto_credito As String
        Dim strcodigo_otro As String
        Dim lngiva_sobre_otro As Long
        Dim strcentro_costo As String

        ' Any runtime error, and every explicit jump to catcherror, ends in the handler that
        ' records the error for the current line; p_verificar is then not called.
        On Error GoTo catcherror

        Dim strversion_libro As String
        ' Document type code from column 1 when present, otherwise "F"; it is only used to build
        ' the description through doc_libro.
        strversion_libro = "F"

        Dim datos() As String

        datos = Split(strlinea, ";")
        If Not datos(1) = "" Then
            strversion_libro = datos(1)
        End If
        datos = Split(strlinea, ";")

        ' Column 28 goes to a module-level field that p_verificar also reads, and column 40 is the
        ' other-tax code that decides there whether the sum check runs. A nonzero value without a
        ' minus sign is negated, so "350" becomes "-350", while "0", "" and "-350" stay as they
        ' are.
        strimpuesto_credito_constructora = datos(28)
        global_codigo_otro_imp = datos(40)
        If InStr(1, strimpuesto_credito_constructora, "-") = 0 And Val(strimpuesto_credito_constructora) <> 0 Then
            strimpuesto_credito_constructora = "-" & strimpuesto_credito_constructora
        End If

        If Not strimpuesto_credito_constructora = "0" And Not strimpuesto_credito_constructora = "" Then
            strimpuesto_credito = strimpuesto_credito_constructora
        End If

        ' Column 13 is used from here on as the document total: it is the minuend of the net
        ' calculation and the amount of the receivable row.
        strfecha_doc = datos(13)
        iva_retenido = "0"

        ' strimpuesto is a module-level field holding column 12 as the VAT amount, later passed to
        ' p_verificar as the VAT.
        strimpuesto = convertir_long(datos(12))
        strcta = datos(43)
        strcentro_costo = datos(44)
        strglosa = cmblibro + " " + doc_libro(strversion_libro) + "/" + datos(5)

        ' The other-tax amount comes from suma_impuesto for this document type and folio and is
        ' deducted from the total to get the net.
        lngiva_sobre_otro = suma_impuesto(datos(1), datos(5))

        ' strimpuesto_credito restarts at "0" and only takes the constructora credit when that is
        ' neither "0" nor empty.
        strimpuesto_credito = "0"
        If Not strimpuesto_credito_constructora = "0" And Not strimpuesto_credito_constructora = "" Then
            strimpuesto_credito = strimpuesto_credito_constructora
        End If

        ' When column 41 has content it replaces the credit amount, and it is negated when signo
        ' reports column 40 as negative.
        If UBound(datos) > 12 Then
            If Len(Trim(datos(41))) > 0 Then
                strimpuesto_credito = datos(41)
                If signo(datos(40)) < 0 Then
                    strimpuesto_credito = "-" & strimpuesto_credito
                End If
            End If
            strmonto_otro = datos(42)
            strcodigo_otro = datos(40)
        End If

        ' Auxiliary looked up from columns 3 and 4; it is blanked below when the receivable
        ' account does not require an auxiliary.
        rut = ObtenerAuxiliarPorRut(datos(3), datos(4))

        'Si NO es Nota  credito 
        If datos(1) <> codigo_doc("NC") And
            datos(1) <> codigo_doc("NCE") And
            datos(1) <> codigo_doc("NCEXP") Then


            ' Net is the total minus retained VAT (fixed at 0), other tax and VAT, after removing
            ' dot thousands separators. Example: total "1.190", VAT 190 and other tax 0 give 1190
            ' - 0 - 0 - 190 = 1000, then formatted with "#,##0".
            strnum = Format(Val(Replace(strfecha_doc, ".", "")) -
                            Val(Replace(iva_retenido, ".", "")) -
                            Val(Replace(lngiva_sobre_otro, ".", "")) -
                            Val(Replace(strimpuesto, ".", "")), "#,##0")

            glbdatos(0, 0) = "1"
            glbdatos(1, 0) = strcta
            glbdatos(2, 0) = strcentro_costo
            glbdatos(4, 0) = strnum
            glbdatos(3, 0) = "0"
            glbdatos(5, 0) = Mid(strglosa, 1, 60)


            ' Column 45 is checked only when the line has more than 16 fields. An invalid centre
            ' sets strerror and jumps to the handler, where Err.Description is empty, so only
            ' strerror describes the problem.
            If UBound(datos) > 15 Then
                If valida_centro_cc(datos(45)) Then
                    glbdatos(6, 0) = datos(45)
                Else
                    strerror = "Centro costo invalido"
                    GoTo catcherror
                End If
            End If

            ' Facturas get a VAT row on gstriva plus a receivable row carrying the full total.
            ' Boleta types B, BE, BX and BXE get no VAT row, and the whole total goes to the
            ' boleta receivable account in row 1.
            If datos(1) <> codigo_doc("B") And datos(1) <> codigo_doc("BE") And datos(1) <> codigo_doc("BX") And datos(1) <> codigo_doc("BXE") Then
                glbdatos(0, 1) = 2
                glbdatos(1, 1) = gstriva
                glbdatos(2, 1) = ""
                glbdatos(4, 1) = strimpuesto
                glbdatos(3, 1) = "0"
                glbdatos(5, 1) = Mid(strglosa, 1, 60)

                ' When the factura receivable account is flagged "0" for required auxiliary, its
                ' row is written without a RUT.
                If gstrfactura_cobrar_req = "0" Then
                    rut = ""
                End If

                glbdatos(0, 2) = 3
                glbdatos(1, 2) = gstrfactura_cobrar
                glbdatos(2, 2) = rut
                glbdatos(4, 2) = "0"
                glbdatos(3, 2) = strfecha_doc
                glbdatos(5, 2) = Mid(strglosa, 1, 60)

                ' glbfilas is the index of the last filled row, not the row count: three rows here
                ' give 2.
                glbfilas = 2
            Else
                If gstrboleta_cobrar_req = "0" Then
                    rut = ""
                End If

                glbdatos(0, 1) = 2
                glbdatos(1, 1) = gstrboleta_cobrar
                glbdatos(2, 1) = rut
                glbdatos(4, 1) = "0"
                glbdatos(3, 1) = strfecha_doc
                glbdatos(5, 1) = Mid(strglosa, 1, 60)

                glbfilas = 1
            End If
        Else
            'Nota de credito

            strnum = Format(Val(Replace(strfecha_doc, ".", "")) -
                            Val(Replace(iva_retenido, ".", "")) -
                            Val(Replace(strimpuesto, ".", "")) -
                            Val(Replace(lngiva_sobre_otro, ".", "")), "#,##0")

            ' Credit notes put the net, VAT and receivable amounts in the opposite columns from a
            ' sale, reversing the entry. Boletas are not split out in this branch, so a credit
            ' note always gets three rows.
            glbdatos(0, 0) = 1
            glbdatos(1, 0) = strcta
            glbdatos(2, 0) = strcentro_costo
            glbdatos(4, 0) = "0"
            glbdatos(3, 0) = strnum
            glbdatos(5, 0) = Mid(strglosa, 1, 60)
            If UBound(datos) > 15 Then
                If valida_centro_cc(datos(45)) Then
                    glbdatos(6, 0) = datos(45)
                Else
                    strerror = "Centro costo invalido"
                    GoTo catcherror
                End If
            End If

            glbdatos(0, 1) = 2
            glbdatos(1, 1) = gstriva
            glbdatos(2, 1) = ""
            glbdatos(4, 1) = "0"
            glbdatos(3, 1) = strimpuesto
            glbdatos(5, 1) = Mid(strglosa, 1, 60)

            If gstrfactura_cobrar_req = "0" Then
                rut = ""
            End If

            glbdatos(0, 2) = 3
            glbdatos(1, 2) = gstrfactura_cobrar
            glbdatos(2, 2) = rut
            glbdatos(4, 2) = strfecha_doc
            glbdatos(3, 2) = "0"
            glbdatos(5, 2) = Mid(strglosa, 1, 60)

            glbfilas = 2
        End If

        ' strmonto_otro is reset to "0" before the call, so p_verificar receives "0" as strnumero;
        ' the other amount travels instead through glb_strmonto_otro, taken from column 41.
        strmonto_otro = "0"
        ' The call passes column 6 as document date, gstrrut as person RUT, column 5 as folio and
        ' column 13 as total. It also passes columns 11 and 10 as net and exempt, the other-tax
        ' amount, strimpuesto as VAT and strimpuesto_credito as the credit tested against zero.
        glb_strmonto_otro = datos(41)

        'verificar el comprobante (referencia al documento de origen
        p_verificar(strfecha, "005", strmonto_otro, strglosa, datos(6), gstrrut, datos(5), datos(13), strlibro, datos(1), gstrnombre, datos(11), datos(10), lngiva_sobre_otro, strimpuesto, strimpuesto_credito)
        Exit Sub
catcherror:
        ' The failure is stored on the import detail and shown with the current line number from
        ' linea.
        actualiza_detalle_error(strerror & " " & Err.Description)
        MsgBox("1) linea " & linea.ToString & " " & strerror & " " & Err.Description, vbCritical, "Mensaje")
    End Sub

    ''' <summary>
    ''' Purchase counterpart of the sales check, with other columns and mirrored amount sides: net
    ''' and VAT go in column 3 and the payable total in column 4. Credit notes swap those two
    ''' columns.
    ''' </summary>
    Private Sub verifica_linea_compra(strfecha As String, strlinea As String, strlibro As String)
        Dim rut As String
        Dim strnum As String
        Dim strglosa As String
        Dim strfecha_doc As String
        Dim iva_retenido As String
        Dim strcta As String
        Dim strerror As String = ""
        Dim strmonto_otro As String
        Dim strimpuesto_credito As String
        Dim strcodigo_otro As String
        Dim lngIVA_OTRO As Long
        Dim strcentro_costo As String

        On Error GoTo catcherror

        Dim strversion_libro As String
        strversion_libro = "F"

        Dim datos() As String

        datos = Split(strlinea, ";")
        If Not datos(1) = "" Then
            strversion_libro = datos(1)
        End If
        datos = Split(strlinea, ";")
        ' Column 14 is used as the document total, both for the net calculation and for the
        ' payable row.
        strfecha_doc = datos(14)
        iva_retenido = "0"

        ' VAT is the sum of columns 11, 12 and 17, each converted by convertir_long, stored in the
        ' module-level strimpuesto.
        strimpuesto = convertir_long(datos(11)) + convertir_long(datos(12)) + convertir_long(datos(17))

        ' For lines with more than 13 fields, column 25 gives the credit amount and columns 26 and
        ' 24 the other amount and its code.
        If UBound(datos) > 12 Then
            If Len(Trim(datos(25))) > 0 Then
                strimpuesto_credito = datos(25)
            End If
            strmonto_otro = datos(26)
            strcodigo_otro = datos(24)
        End If

        ' Lines with more than 26 fields override the credit with column 18 plus column 25, dots
        ' removed. For example "1.000" and "500" give 1500, which becomes "-1500" when signo
        ' reports column 24 as negative.
        If UBound(datos) > 25 Then
            strimpuesto_credito = Val(Replace(datos(18), ".", "")) + Val(Replace(datos(25), ".", ""))
            If signo(datos(24)) < 0 Then
                strimpuesto_credito = "-" & strimpuesto_credito
            End If
            strmonto_otro = datos(26)
            strcodigo_otro = datos(24)
        End If

        ' Account and cost centre come from columns 27 and 28; column 29 is the centre validated
        ' further down.
        strcta = datos(27)
        strcentro_costo = datos(28)
        strglosa = cmblibro + " " + doc_libro(strversion_libro) + "/" + datos(5)

        ' Other-tax amount for this document type and folio, subtracted from the total along with
        ' VAT to get the net.
        lngIVA_OTRO = suma_impuesto(datos(1), datos(5))
        rut = ObtenerAuxiliarPorRut(datos(3), datos(4))

        'Si NO es Nota credito
        If datos(1) <> codigo_doc("NC") And
           datos(1) <> codigo_doc("NCE") And
           datos(1) <> codigo_doc("NCEXP") Then

            strnum = Format(Val(Replace(strfecha_doc, ".", "")) -
                            Val(Replace(iva_retenido, ".", "")) -
                            Val(Replace(strimpuesto, ".", "")) -
                            Val(Replace(lngIVA_OTRO, ".", "")), "#,##0")

            glbdatos(0, 0) = "1"
            glbdatos(1, 0) = strcta
            glbdatos(2, 0) = strcentro_costo
            glbdatos(3, 0) = strnum
            glbdatos(4, 0) = "0"
            glbdatos(5, 0) = Mid(strglosa, 1, 60)


            ' Column 29 is validated only when the line has more than 16 fields; an invalid centre
            ' ends in the handler with strerror as the message.
            If UBound(datos) > 15 Then
                If valida_centro_cc(datos(29)) Then
                    glbdatos(6, 0) = datos(29)
                Else
                    strerror = "Centro costo invalido"
                    GoTo catcherror
                End If
            End If
            'NO es boleta o boleta canc
            If datos(1) <> codigo_doc("B") And datos(1) <> codigo_doc("BE") And datos(1) <> codigo_doc("BX") And datos(1) <> codigo_doc("BXE") Then
                glbdatos(0, 1) = 2
                glbdatos(1, 1) = gstriva_compra
                glbdatos(2, 1) = ""
                glbdatos(3, 1) = strimpuesto
                glbdatos(4, 1) = "0"
                glbdatos(5, 1) = Mid(strglosa, 1, 60)

                ' Without a required auxiliary on the factura payable account, the payable row
                ' carries no RUT.
                If gstrfactura_pagar_req = "0" Then
                    rut = ""
                End If

                glbdatos(0, 2) = 3
                glbdatos(1, 2) = gstrfactura_pagar
                glbdatos(2, 2) = rut
                glbdatos(3, 2) = "0"
                glbdatos(4, 2) = strfecha_doc
                glbdatos(5, 2) = Mid(strglosa, 1, 60)

                ' Three rows, so the last index is 2; the boleta branch below fills two rows and
                ' sets 1.
                glbfilas = 2
            Else
                If gstrboleta_pagar_req = "0" Then
                    rut = ""
                End If

                glbdatos(0, 1) = 2
                glbdatos(1, 1) = gstrboleta_pagar
                glbdatos(2, 1) = rut
                glbdatos(3, 1) = "0"
                glbdatos(4, 1) = strfecha_doc
                glbdatos(5, 1) = Mid(strglosa, 1, 60)

                glbfilas = 1
            End If
        Else
            'Es nota credito
            strnum = Format(Val(Replace(strfecha_doc, ".", "")) -
                            Val(Replace(iva_retenido, ".", "")) -
                            Val(Replace(lngIVA_OTRO, ".", "")) -
                            Val(Replace(strimpuesto, ".", "")), "#,##0")

            ' Credit note: net and VAT move to column 4 and the payable total to column 3, the
            ' reverse of a purchase invoice.
            glbdatos(0, 0) = 1
            glbdatos(1, 0) = strcta
            glbdatos(2, 0) = strcentro_costo
            glbdatos(3, 0) = "0"
            glbdatos(4, 0) = strnum
            glbdatos(5, 0) = Mid(strglosa, 1, 60)
            If UBound(datos) > 15 Then
                If valida_centro_cc(datos(29)) Then
                    glbdatos(6, 0) = datos(29)
                Else
                    strerror = "Centro costo invalido"
                    GoTo catcherror
                End If
            End If


            glbdatos(0, 1) = 2
            glbdatos(1, 1) = gstriva_compra
            glbdatos(2, 1) = ""
            glbdatos(3, 1) = "0"
            glbdatos(4, 1) = strimpuesto
            glbdatos(5, 1) = Mid(strglosa, 1, 60)

            If gstrfactura_pagar_req = "0" Then
                rut = ""
            End If

            glbdatos(0, 2) = 3
            glbdatos(1, 2) = gstrfactura_pagar
            glbdatos(2, 2) = rut
            glbdatos(3, 2) = strfecha_doc
            glbdatos(4, 2) = "0"
            glbdatos(5, 2) = Mid(strglosa, 1, 60)

            glbfilas = 2
        End If

        ' As in the sales check, p_verificar receives "0" as strnumero, and the other amount is
        ' handed over through glb_strmonto_otro from column 25.
        strmonto_otro = "0"

        glb_strmonto_otro = datos(25)

        'verificar el comprobante (referencia al documento de origen
        p_verificar(strfecha, "005", strmonto_otro, strglosa, datos(6), gstrrut, datos(5), datos(14), strlibro, datos(1), gstrnombre, datos(10), datos(9), lngIVA_OTRO, strimpuesto, strimpuesto_credito)
        Exit Sub

catcherror:
        ' The detail record includes strerror, while the message box shows only Err.Description.
        actualiza_detalle_error(strerror & " " & Err.Description)
        MsgBox("2) Linea " & linea.ToString & " " & Err.Description, vbCritical, "Mensaje")
    End Sub


    ''' <summary>
    ''' Verifies the sum of a ledger line, then looks up the voucher already posted for that
    ''' document and shows the result. strfecha, strdocumento and strnumero are ByVal and only
    ''' reused locally for the message. The parameter strmonto_otro receives the callers' credit
    ''' amount, and strmonto_otro2 the other-tax amount.
    ''' </summary>
    Private Sub p_verificar(ByVal strfecha As String,
                           ByVal strdocumento As String,
                           ByVal strnumero As String,
                           ByVal strglosa As String,
                           ByVal strfecha_docx As String,
                           ByVal strrut_persona As String,
                           ByVal strnum_ref As String,
                           ByVal strtotal As String,
                           ByVal strlibro As String,
                           ByVal strdoc_libro As String,
                           ByVal strnombre As String,
                           ByVal strneto As String,
                           ByVal strexento As String, ByVal strmonto_otro2 As Long, striva As String, strmonto_otro As String)



        Dim flg, existe As Boolean
        Dim x(10) As Integer


        On Error GoTo catcherror
        Dim qry As String
        Dim error_resultado As String = ""
        flg = True

        ' The sum check runs only when the other-tax code is not "28", the credit amount is
        ' positive and the book selection is not RETENCIONES, so a credit such as "-350" skips it.
        ' Example: neto 1000, exento 0, VAT 190 and credit 50 with other tax 0 must equal a total
        ' of 1240. A non-numeric credit makes CDbl raise and ends in the handler.
        If Not global_codigo_otro_imp = "28" And CDbl(strmonto_otro) > 0 Then

            If Not cmblibro = "RETENCIONES" Then
                If Not (Val(strneto) + Val(strexento) + Val(striva) + Val(strmonto_otro) + strmonto_otro2) = Val(strtotal) Then
                    Dim sumatotal As String

                    ' The reported sum also adds strimpuesto_credito_constructora, which the
                    ' comparison above does not include.
                    sumatotal = (Val(strimpuesto_credito_constructora) + Val(strneto) + Val(strexento) + Val(striva) + Val(strmonto_otro) + Val(strmonto_otro2))
                    error_resultado = "Problemas verificar la suma de neto + impuesto no es igual al total factura " & strtotal & ", la suma da " & sumatotal
                    error_resultado = error_resultado & " ->  neto:" & strneto & " + exento:" & strexento & " +  iva:" & striva & "  +  otro monto:" & strmonto_otro & " + otro monto 2:" & strmonto_otro2
                    GoTo catcherror
                End If

            End If

        End If


        existe = True
        ' Quotes in the RUT and folio are doubled. "set dateformat ymd" makes SQL Server read the
        ' date literal from formato_fecha as year, month, day.
        qry = "set dateformat ymd;" +
                "select * from ctcComprmm where  subsistema='01' " +
                " and fecha_factura=" + formato_fecha(strfecha_docx) +
                " and rut_persona='" + Replace(strrut_persona, "'", "''") + "' and num_ref='" + Replace(strnum_ref, "'", "''") + "' and empresa=" + empresa + " and doc_libro='" + doc_libro(strdoc_libro) + "'"

        Dim consulta_verificacion As Xml

        consulta_verificacion = Query(qry, Conexion, Nothing)

        ' On a match, the voucher date formatted as yyyyMMdd plus its document and number replace
        ' the local values for the message. Otherwise the date is empty and the number reads "NO
        ' ENCONTRADO".
        If consulta_verificacion.count > 0 Then
            existe = False
            strfecha = Format(consulta_verificacion.get("f_comp"), "yyyyMMdd")
            strdocumento = consulta_verificacion.get("documento")
            strnumero = consulta_verificacion.get("num_docum")
        Else
            strfecha = ""
            strnumero = "NO ENCONTRADO"
        End If

        ' For COMPRAS and VENTAS, an empty or blank glb_strmonto_otro is normalised to "0".
        If strlibro = "COMPRAS" Or strlibro = "VENTAS" Then
            If Len(Trim(glb_strmonto_otro)) = 0 Or glb_strmonto_otro = "" Then
                glb_strmonto_otro = "0"
            End If
        End If

        txtmensaje_aux = "FECHA:" & strfecha_docx & "- RUT:" & strrut_persona & " -NUMERO:" & strnum_ref & " - FECHA COMP:" & strfecha & " - NUM COMP:" & strnumero

        txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux

        ' The result is shown whether or not the voucher was found, txtmensaje is emptied
        ' afterwards, and the detail is marked OK in both cases.
        If strnumero = "NO ENCONTRADO" Then txtmensaje = ""


        MsgBox(txtmensaje_aux, vbCritical, "Mensaje") 'MESSAGE BOX 

        txtmensaje = ""

        actualiza_detalle_marca_ok()

        Exit Sub


catcherror:

        ' When reached through the jump from the sum check, Err.Description is empty and
        ' error_resultado carries the explanation.
        txtmensaje_aux = Err.Description
        txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
        actualiza_detalle_error(error_resultado & " " & txtmensaje)

        MsgBox(Trim(error_resultado & " " & txtmensaje_aux), vbCritical, "Mensaje") 'MESSAGE BOX 
        txtmensaje_aux = ""


    End Sub


    ''' <summary>
    ''' Asks the validator service which database belongs to a client. It returns the text of the
    ''' last tabla/fila/nombre_base node, or "" when there is none or anything fails.
    ''' </summary>
    Public Function buscar_base_datos(ByVal cliente As String, ByVal url_validador As String) As String

        On Error GoTo catcherror
        Dim LINK As String
        LINK = url_validador & "/valida_cliente.aspx?cliente=" & Uri.EscapeDataString(cliente)

        Dim xmlDoc As XmlTextReader
        xmlDoc = New XmlTextReader(LINK)
        ' With DTD processing prohibited, a response containing a DTD raises and ends in the
        ' handler, which returns "".
        xmlDoc.DtdProcessing = DtdProcessing.Prohibit
        Dim fullXML As StringBuilder
        fullXML = New StringBuilder()
        ' Rebuilds the response from element, attribute, text and end-element nodes only, so
        ' comments, whitespace, CDATA and processing instructions are dropped. Values pass through
        ' SecurityElement.Escape, so "A&B" is written as "A&amp;B" and an apostrophe inside a
        ' single-quoted attribute is escaped too, keeping the text loadable by LoadXml.
        While (xmlDoc.Read())
            Select Case (xmlDoc.NodeType)

                Case XmlNodeType.Element
                    fullXML.Append("<" & xmlDoc.Name)
                    While (xmlDoc.MoveToNextAttribute())
                        fullXML.Append(" " & xmlDoc.Name & "='" & System.Security.SecurityElement.Escape(xmlDoc.Value) & "'")
                    End While
                    fullXML.Append(">")

                Case XmlNodeType.Text
                    fullXML.Append(System.Security.SecurityElement.Escape(xmlDoc.Value))

                Case XmlNodeType.EndElement
                    fullXML.Append("</" & xmlDoc.Name)
                    fullXML.Append(">")

            End Select
        End While
        xmlDoc.Close()


        Dim doc As New XmlDocument
        doc.LoadXml(fullXML.ToString())

        Dim list As XmlNodeList = doc.SelectNodes("tabla/fila/nombre_base")
        Dim resultado As String
        resultado = ""
        ' Each match overwrites resultado, so with several rows the last one wins.
        For Each n As XmlNode In list
            resultado = n.InnerText
        Next

        Return resultado

catcherror:
        ' The reader may already be closed when the error came from LoadXml or SelectNodes; it is
        ' closed again before returning "".
        If xmlDoc IsNot Nothing Then xmlDoc.Close()
        Return ""
    End Function

    ''' <summary>
    ''' Returns the req_auxiliar flag of a cost centre for the current company. An unknown centre
    ''' appends a message with the current line number to txtmensaje and returns "".
    ''' </summary>
    Public Function cuenta_req_aux(ByVal strcentro As String) As String
        Dim qry As String

        cuenta_req_aux = ""
        qry = "select * from ctmcentros   where centro='" & Replace(strcentro, "'", "''") & "' and empresa=" & empresa
        Dim registro As Xml
        registro = Query(qry, Conexion, Nothing)
        If registro.count = 0 Then
            txtmensaje = txtmensaje & vbCrLf & "El cuenta no es válido " + strcentro & " linea " & linea.ToString
            Exit Function
        End If
        cuenta_req_aux = registro.get("req_auxiliar")

    End Function

    ''' <summary>
    ''' Asks the validator service for a user's permission on a database, with user, database and
    ''' password URL-escaped. The response is rebuilt and parsed the same way as in
    ''' buscar_base_datos, returning the last tabla/fila/permiso text, or "" on any error.
    ''' </summary>
    Public Function valida_usuario(ByVal usuario As String, ByVal clave As String, ByVal nombre_base As String, ByVal url_validador As String) As String

        On Error GoTo catcherror
        Dim LINK As String
        LINK = url_validador & "/valida_cliente_usuario.aspx?usuario=" & Uri.EscapeDataString(usuario) & "&nombre_base=" & Uri.EscapeDataString(nombre_base) & "&clave=" & Uri.EscapeDataString(clave)

        Dim xmlDoc As XmlTextReader
        xmlDoc = New XmlTextReader(LINK)
        xmlDoc.DtdProcessing = DtdProcessing.Prohibit
        Dim fullXML As StringBuilder
        fullXML = New StringBuilder()
        While (xmlDoc.Read())
            Select Case (xmlDoc.NodeType)

                Case XmlNodeType.Element
                    fullXML.Append("<" & xmlDoc.Name)
                    While (xmlDoc.MoveToNextAttribute())
                        fullXML.Append(" " & xmlDoc.Name & "='" & System.Security.SecurityElement.Escape(xmlDoc.Value) & "'")
                    End While
                    fullXML.Append(">")

                Case XmlNodeType.Text
                    fullXML.Append(System.Security.SecurityElement.Escape(xmlDoc.Value))

                Case XmlNodeType.EndElement
                    fullXML.Append("</" & xmlDoc.Name)
                    fullXML.Append(">")

            End Select
        End While
        xmlDoc.Close()


        Dim doc As New XmlDocument
        doc.LoadXml(fullXML.ToString())

        Dim list As XmlNodeList = doc.SelectNodes("tabla/fila/permiso")
        Dim resultado As String
        resultado = ""
        For Each n As XmlNode In list
            resultado = n.InnerText
        Next

        Return resultado

catcherror:
        If xmlDoc IsNot Nothing Then xmlDoc.Close()
        Return ""

    End Function


    ''' <summary>
    ''' Number of detail rows of the current import as text, or "0" when the query yields no row.
    ''' </summary>
    Public Function num_detalle_factura() As String
        Dim result As String = "0"

        Dim qry As String
        qry = "select count(*) as salida  from importador_excel_detalle where id_importador = " & id_importador & "  "
        Dim consulta_verificacion As Xml
        consulta_verificacion = query_importador(qry)
        If consulta_verificacion.count > 0 Then
            result = consulta_verificacion.get("salida")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Loads the voucher date and book of the given import into Global_strfecha and
    ''' Global_strlibro. An unknown id leaves both unchanged, and "OK" is returned in every case.
    ''' </summary>
    Public Function datos_libros(ByVal id_importador As String) As String
        Dim qry As String
        qry = "select * from importador_excel where id_importador = " & id_importador & " "
        Dim registro As Xml
        registro = query_importador(qry)
        If registro.count > 0 Then
            Global_strfecha = registro.get("fecha_comp")
            Global_strlibro = registro.get("libro")
        End If

        Return "OK"

    End Function

    ''' <summary>
    ''' Cuenta los detalles que realmente se enviarán a la contabilidad:
    ''' - No están subidos (subida IS NULL OR subida='' OR subida='R')
    ''' - Tienen datos completos requeridos para contabilizar (nro, cuenta/cuenta2 según libro, etc.)
    ''' </summary>
    ''' <returns>Número de detalles carga contables</returns>
    Private Function ContarDetallesCargaContables() As Integer
        ' A subida of 'R' counts as pending together with NULL and empty. Books other than
        ' COMPRAS, RETENCION and VENTAS add no account condition.
        Dim qry As String = "SELECT COUNT(*) AS salida " &
                           "FROM importador_excel_detalle " &
                           "WHERE id_importador=" & id_importador & " " &
                           "AND nro IS NOT NULL  " &
                           "AND ([subida] IS NULL OR [subida]='' OR [subida]='R')"

        ' Agregar condiciones según el libro
        If global_libro = "COMPRAS" Or global_libro = "RETENCION" Then
            ' Para compras/retención: requiere cuenta
            qry = qry & " AND [cuenta] IS NOT NULL AND Trim([cuenta])<>''"
        ElseIf global_libro = "VENTAS" Then
            ' Para ventas: requiere cuenta y cuenta2
            qry = qry & " AND [cuenta] IS NOT NULL AND Trim([cuenta])<>'' AND [cuenta2] IS NOT NULL AND Trim([cuenta2])<>''"
        End If

        Dim consulta As Xml = query_importador(qry)
        ' The count text from ObtenerConteo goes through Val and is converted to Integer on
        ' return.
        Return Val(ObtenerConteo(consulta))
    End Function

    ''' <summary>
    ''' Cuenta detalles según condiciones específicas
    ''' </summary>
    ''' <param name="condicion">Condición WHERE adicional (sin el WHERE, solo la condición)</param>
    ''' <returns>Número de detalles que cumplen la condición</returns>
    Private Function ContarDetallesPorCondicion(condicion As String) As Integer
        Dim qry As String = "SELECT COUNT(*) AS salida " &
                           "FROM importador_excel_detalle " &
                           "WHERE id_importador=" & id_importador

        ' The condition is wrapped in parentheses so an OR inside it stays within the
        ' id_importador filter. It is inserted as SQL text as is, and a blank condition counts
        ' every detail of the import.
        If Not String.IsNullOrWhiteSpace(condicion) Then
            qry = qry & " AND (" & condicion & ")"
        End If

        Dim consulta As Xml = query_importador(qry)
        Return Val(ObtenerConteo(consulta))
    End Function

    ''' <summary>
    ''' Determina el tamaño de lote óptimo según cantidad de registros
    ''' </summary>
    ''' <param name="totalRegistros">Total de registros a importar</param>
    ''' <returns>Tamaño de lote recomendado</returns>
    Private Function ObtenerTamanoLoteImportacion(totalRegistros As Integer) As Integer
        ' Thresholds are strictly greater-than: 2500 gives 90 and 2501 gives 120, 201 gives 30,
        ' and 200 or less, including 0 and negative values, gives 15.
        If totalRegistros > 2500 Then Return 120
        If totalRegistros > 1200 Then Return 90
        If totalRegistros > 600 Then Return 50
        If totalRegistros > 200 Then Return 30
        Return 15
    End Function

End Class
