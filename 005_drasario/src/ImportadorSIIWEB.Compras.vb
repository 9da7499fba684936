' Turns one semicolon-separated purchase ledger line into rows of the shared glbdatos grid, then
' passes them with header values to p_Procesar. procesa_linea_compra reads fields by fixed
' position and calls doc_libro for the book description used in the gloss and suma_impuesto for
' the other-tax total. It then fills an expense row, a VAT row, a payable row and optional
' other-tax rows; credit notes get the amount columns swapped, and receipts get no VAT row.
' doc_libro and valrut look up document descriptions and supplier names through lazily created
' dictionaries, so each key reaches the database at most once per instance. ConsultarTexto runs
' those lookups and leaves the connection open or closed as it found it.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class ImportadorSIIWEB

    ''' <summary>
    ''' Builds the rows for one ledger line by reading fields at fixed positions. A line with too
    ''' few fields raises an index error, and the errores handler reports it instead of stopping the
    ''' caller.
    ''' </summary>
    Private Sub procesa_linea_compra(ByVal strfecha As String, ByVal strlinea As String, strlibro As String)

        Dim detalle() As String
        Dim strtipo_doc As String
        Dim strperiodo As String
        Dim strfolio As String
        Dim strrut As String
        Dim strtotal As String
        Dim striva As String
        Dim totimp As String
        Dim str_neto As String
        Dim codigo As String
        Dim glosa As String
        Dim x As Long
        Dim impuesto As String = ""

        Dim strnumero_centro_costo As String
        Dim strnombre_centro_costo As String
        Dim strexento_iva As String
        Dim strnuevo_neto As String

        On Error GoTo errores
        strtipo_doc = "F"
        detalle = Split(strlinea, ";")
        If detalle(1) <> "" Then
            strtipo_doc = detalle(1)
        End If

        detalle = Split(strlinea, ";")
        str_neto = detalle(14)
        strtotal = "0"
        ' VAT is fields 11, 12 and 17 added as whole numbers. It feeds the VAT row and is
        ' subtracted from the total to get the expense amount.
        strimpuesto = CStr(convertir_long(detalle(11)) + convertir_long(detalle(12)) + convertir_long(detalle(17)))

        Dim sstrcuenta_contable As String = detalle(27)
        ' para cuenta de detalle
        If Not String.IsNullOrWhiteSpace(cuenta_detalle) Then
            sstrcuenta_contable = cuenta_detalle
        End If
        Dim esstrcuenta_contable As String = detalle(28)

        ' Example: book "COMPRAS", description "FACTURA" and folio 1234 give "COMPRAS
        ' FACTURA/1234". Rows keep only its first 60 characters.
        glosa = cmblibro + " " + doc_libro(strtipo_doc) + "/" + detalle(5)
        strexento_iva = "0"

        If Len(detalle(16)) = 0 Then
            gstractivo_fijo = "0"
        Else
            gstractivo_fijo = "1"
        End If

        strnumero_centro_costo = ""
        strnombre_centro_costo = ""

        strnuevo_neto = "0"

        ' Field 25 is the extra net amount, and fields 26 and 24 are the cost centre number and
        ' name. The next block replaces all three when the line has at least 27 fields.
        If UBound(detalle) > 12 Then
            If Len(Trim(detalle(25))) > 0 Then
                ' Buscar el valor neto
                strnuevo_neto = detalle(25)

            End If
            strnumero_centro_costo = detalle(26)
            strnombre_centro_costo = detalle(24)

        End If

        If UBound(detalle) > 25 Then
            ' Example: field 18 "1.300" and field 25 "200" give "1500". This becomes "-1500" when
            ' signo reports field 24 as negative.
            strnuevo_neto = CStr(Val(Replace(detalle(18), ".", "")) + Val(Replace(detalle(25), ".", "")))
            If signo(detalle(24)) < 0 Then
                strnuevo_neto = "-" & strnuevo_neto
            End If

            strnumero_centro_costo = detalle(26)
            strnombre_centro_costo = detalle(24)
        End If


        ' totimp is text. It is later compared with 0 and converted by CLng, so a non-numeric
        ' result ends in the error handler.
        totimp = suma_impuesto(detalle(1), detalle(5))
        strrut = ObtenerAuxiliarPorRut(detalle(3), detalle(4))

        Dim strnuevo_total As String


        ' Invoices and receipts take this branch. NC, NCE and NCEXP take the Else branch, which
        ' writes the same amounts with columns 3 and 4 swapped.
        If detalle(1) <> codigo_doc("NC") And detalle(1) <> codigo_doc("NCE") And detalle(1) <> codigo_doc("NCEXP") Then

            ' se quita el detalle 18 por resta sobre neto iva
            strnuevo_total = Format(Val(Replace(str_neto, ".", "")) - Val(Replace(strtotal, ".", "")) - Val(Replace(strimpuesto, ".", "")) - Val(Replace(totimp, ".", "")) - Val(Replace(strnuevo_neto, ".", "")), "#,##0")

            glbdatos(0, 0) = "1"
            glbdatos(1, 0) = sstrcuenta_contable
            glbdatos(2, 0) = esstrcuenta_contable
            glbdatos(3, 0) = strnuevo_total  ' Importa Total es Neto
            glbdatos(4, 0) = "0"
            glbdatos(5, 0) = Mid(glosa, 1, 60)
            ' A line with more than 16 fields must carry a cost centre in field 29 that
            ' valida_centro_cc accepts. Otherwise the message goes to impuesto and txtmensaje, and
            ' the line jumps to errores without reaching p_Procesar.
            If UBound(detalle) > 15 Then
                If valida_centro_cc(detalle(29)) Then
                    glbdatos(6, 0) = detalle(29)
                Else
                    impuesto = "Centro costo invalido =" & detalle(29) & " "
                    txtmensaje = impuesto
                    GoTo errores
                End If
            End If



            ' Every code other than the four receipt codes gets a VAT row 1 and a payable row 2
            ' for the full total.
            If detalle(1) <> codigo_doc("B") And detalle(1) <> codigo_doc("BE") And detalle(1) <> codigo_doc("BX") And detalle(1) <> codigo_doc("BXE") Then
                glbdatos(0, 1) = 2
                glbdatos(1, 1) = gstriva_compra
                glbdatos(2, 1) = ""
                glbdatos(3, 1) = strimpuesto     '  Importe IVA
                glbdatos(4, 1) = "0"
                glbdatos(5, 1) = Mid(glosa, 1, 60)
                If gstrfactura_pagar_req = "0" Then
                    strrut = ""
                End If
                glbdatos(0, 2) = 3
                glbdatos(1, 2) = gstrfactura_pagar
                glbdatos(2, 2) = strrut
                glbdatos(3, 2) = "0"
                glbdatos(4, 2) = str_neto
                glbdatos(5, 2) = Mid(glosa, 1, 60)
                glbfilas = 2
                ' A positive extra net goes to column 3 of row 3, and a negative one goes to
                ' column 4 without its sign. Zero adds no row, so other taxes start at row 3.
                If Val(Replace(strnuevo_neto, ".", "")) > 0 Then
                    glbdatos(0, 3) = 4
                    glbdatos(1, 3) = gstrotros_impuestos_compra
                    glbdatos(2, 3) = ""
                    glbdatos(3, 3) = strnuevo_neto     ' Importa Total es Neto
                    glbdatos(4, 3) = "0"
                    glbdatos(5, 3) = Mid(glosa, 1, 60)
                    glbfilas = 3

                End If

                If Val(Replace(strnuevo_neto, ".", "")) < 0 Then
                    glbdatos(0, 3) = 4
                    glbdatos(1, 3) = gstrotros_impuestos_compra
                    glbdatos(2, 3) = ""
                    glbdatos(3, 3) = "0"
                    glbdatos(4, 3) = Replace(strnuevo_neto, "-", "")     ' Importa Total es Neto
                    glbdatos(5, 3) = Mid(glosa, 1, 60)

                    glbfilas = 3

                End If

                ' Appends one row per glbimpuestos entry that matches this line's document type
                ' and folio. Column 0 gets glbfilas + 1, so line numbers stay 1-based. Negative
                ' amounts go to column 4 and positive ones to column 3, both without the sign.
                If totimp <> 0 Then
                    For x = 0 To glbidimpuesto - 1
                        If glbimpuestos(0, x) = detalle(1) And glbimpuestos(1, x) = detalle(5) Then

                            glbfilas = glbfilas + 1
                            glbdatos(0, glbfilas) = glbfilas + 1
                            glbdatos(1, glbfilas) = gstrotros_impuestos_compra
                            glbdatos(2, glbfilas) = ""
                            If Val(glbimpuestos(3, x)) < 0 Then
                                glbdatos(3, glbfilas) = "0"

                                glbdatos(4, glbfilas) = Replace(glbimpuestos(3, x), "-", "")
                            Else

                                glbdatos(4, glbfilas) = "0"

                                glbdatos(3, glbfilas) = Replace(glbimpuestos(3, x), "-", "")
                            End If


                            glbdatos(5, glbfilas) = Mid(glosa, 1, 60)
                            glbdatos(8, glbfilas) = glbimpuestos(2, x)   ' Codigo de otros impuestos
                            glbdatos(9, glbfilas) = glbimpuestos(4, x)   ' Clase de instrumento
                        End If
                    Next
                End If
            Else   ' aca pasa si es boleta
                ' Receipts get no VAT row, only payable row 1 on the receipt account for the full
                ' total.
                If gstrboleta_pagar_req = "0" Then
                    strrut = ""
                End If
                glbdatos(0, 1) = 2
                glbdatos(1, 1) = gstrboleta_pagar
                glbdatos(2, 1) = strrut
                glbdatos(3, 1) = "0"
                glbdatos(4, 1) = str_neto
                glbdatos(5, 1) = Mid(glosa, 1, 60)
                glbfilas = 1
            End If

        Else
            ' Same expense calculation as for invoices, but the result goes to column 4 with any
            ' minus removed.
            strnuevo_total = Format(Val(Replace(str_neto, ".", "")) - Val(Replace(strtotal, ".", "")) - Val(Replace(strimpuesto, ".", "")) - Val(Replace(totimp, ".", "")) - Val(Replace(strnuevo_neto, ".", "")), "#,##0")
            glbdatos(0, 0) = 1
            glbdatos(1, 0) = sstrcuenta_contable
            glbdatos(2, 0) = esstrcuenta_contable
            glbdatos(3, 0) = "0"
            glbdatos(4, 0) = Replace(strnuevo_total, "-", "")
            glbdatos(5, 0) = Mid(glosa, 1, 60)

            If UBound(detalle) > 15 Then
                If valida_centro_cc(detalle(29)) Then
                    glbdatos(6, 0) = detalle(29)
                Else
                    impuesto = "Centro costo invalido = " & detalle(29) & " "
                    txtmensaje = impuesto
                    GoTo errores
                End If
            End If

            ' The VAT, payable and extra-net rows follow the invoice layout with their amount
            ' columns swapped.
            glbdatos(0, 1) = 2
            glbdatos(1, 1) = gstriva_compra
            glbdatos(2, 1) = ""
            glbdatos(3, 1) = "0"
            glbdatos(4, 1) = Replace(strimpuesto, "-", "")
            glbdatos(5, 1) = Mid(glosa, 1, 60)

            If gstrfactura_pagar_req = "0" Then
                strrut = ""
            End If

            glbdatos(0, 2) = 3
            glbdatos(1, 2) = gstrfactura_pagar
            glbdatos(2, 2) = strrut
            glbdatos(3, 2) = Replace(str_neto, "-", "")
            glbdatos(4, 2) = "0"
            glbdatos(5, 2) = Mid(glosa, 1, 60)
            glbfilas = 2
            If Val(Replace(strnuevo_neto, ".", "")) > 0 Then
                glbdatos(0, 3) = 4
                glbdatos(1, 3) = gstrotros_impuestos_compra
                glbdatos(2, 3) = ""
                glbdatos(3, 3) = "0"
                glbdatos(4, 3) = strnuevo_neto     ' Importa Total es Neto
                glbdatos(5, 3) = Mid(glosa, 1, 60)
                glbfilas = 3
            End If
            If Val(Replace(strnuevo_neto, ".", "")) < 0 Then
                glbdatos(0, 3) = 4
                glbdatos(1, 3) = gstrotros_impuestos_compra
                glbdatos(2, 3) = ""
                glbdatos(3, 3) = Replace(strnuevo_neto, "-", "")
                glbdatos(4, 3) = "0"
                glbdatos(5, 3) = Mid(glosa, 1, 60)
                glbfilas = 3
            End If


            Console.WriteLine(detalle(1))
            Console.WriteLine(codigo_doc("NC"))
            ' Within this branch, only NCEXP keeps the invoice orientation for other-tax rows. NC
            ' and NCE put negative amounts in column 3 and positive ones in column 4.
            If detalle(1) <> codigo_doc("NC") And detalle(1) <> codigo_doc("NCE") Then
                If totimp <> 0 Then
                    For x = 0 To glbidimpuesto - 1
                        If glbimpuestos(0, x) = detalle(1) And glbimpuestos(1, x) = detalle(5) Then

                            glbfilas = glbfilas + 1
                            glbdatos(0, glbfilas) = glbfilas + 1
                            glbdatos(1, glbfilas) = gstrotros_impuestos_compra
                            glbdatos(2, glbfilas) = ""
                            If Val(glbimpuestos(3, x)) < 0 Then
                                glbdatos(3, glbfilas) = "0"
                                glbdatos(4, glbfilas) = Replace(glbimpuestos(3, x), "-", "")
                            Else
                                glbdatos(4, glbfilas) = "0"
                                glbdatos(3, glbfilas) = Replace(glbimpuestos(3, x), "-", "")
                            End If

                            glbdatos(5, glbfilas) = Mid(glosa, 1, 60)
                            glbdatos(8, glbfilas) = glbimpuestos(2, x)   ' Codigo de otros impuestos
                            glbdatos(9, glbfilas) = glbimpuestos(4, x)   ' Clase de instrumento
                        End If
                    Next
                End If
            Else

                If totimp <> 0 Then
                    For x = 0 To glbidimpuesto - 1
                        If glbimpuestos(0, x) = detalle(1) And glbimpuestos(1, x) = detalle(5) Then

                            glbfilas = glbfilas + 1
                            glbdatos(0, glbfilas) = glbfilas + 1
                            glbdatos(1, glbfilas) = gstrotros_impuestos_compra
                            glbdatos(2, glbfilas) = ""
                            If Val(glbimpuestos(3, x)) < 0 Then
                                glbdatos(3, glbfilas) = Replace(glbimpuestos(3, x), "-", "")
                                glbdatos(4, glbfilas) = "0"
                            Else
                                glbdatos(4, glbfilas) = Replace(glbimpuestos(3, x), "-", "")
                                glbdatos(3, glbfilas) = "0"
                            End If


                            glbdatos(5, glbfilas) = Mid(glosa, 1, 60)
                            glbdatos(8, glbfilas) = glbimpuestos(2, x)   ' Codigo de otros impuestos
                            glbdatos(9, glbfilas) = glbimpuestos(4, x)   ' Clase de instrumento
                        End If
                    Next
                End If

            End If
        End If


        ' Always "0" here, and passed to p_Procesar unchanged.
        Dim cerodeudor As String
        cerodeudor = "0"
        ' This applies to an invoice whose field 10 is zero and field 9 positive, when conta_ter
        ' is "S" and row 1 is still the VAT account. Field 9 then becomes the expense amount and
        ' both VAT columns are zeroed. Example: field 9 "50.000" puts 50000 in row 0, column 3.
        If conta_ter = "S" And Val(Replace(Nulo(detalle(10)), ".", "")) = 0 And Val(Replace(Nulo(detalle(9)), ".", "")) > 0 And detalle(1) <> codigo_doc("NC") And detalle(1) <> codigo_doc("NCE") And detalle(1) <> codigo_doc("NCEXP") And detalle(1) <> codigo_doc("B") And detalle(1) <> codigo_doc("BE") And detalle(1) <> codigo_doc("BX") And detalle(1) <> codigo_doc("BXE") And Nulo(glbdatos(1, 1)) = Nulo(gstriva_compra) Then
            glbdatos(3, 0) = Val(Replace(Nulo(detalle(9)), ".", ""))
            glbdatos(3, 1) = "0"
            glbdatos(4, 1) = "0"
        End If

        ' A non-blank field 30 other than "X" replaces the gloss given to p_Procesar. Rows already
        ' in glbdatos keep the gloss built earlier.
        If Not String.IsNullOrWhiteSpace(detalle(30)) Then
            If Trim(detalle(30)).ToUpper <> "X" Then
                glosa = detalle(30)
            End If
        End If
        ' Set just before p_Procesar, so these shared fields hold this line's values during the
        ' call.
        global_codigo_otro_imp = detalle(24)
        global_valor_otro_imp = detalle(25)
        ' CLng(totimp) raises an error on non-numeric text, which lands in errores.
        p_Procesar(strfecha, "005", cerodeudor, glosa, detalle(6), gstrrut, detalle(5), detalle(14), strlibro, detalle(1), gstrnombre, detalle(10), detalle(9), strnombre_centro_costo, strnumero_centro_costo, strnuevo_neto, strimpuesto, CLng(totimp))
        ' Exit Sub keeps a successful line from running the error handler.
        Exit Sub

errores:
        ' Two cases reach here. On a runtime error Err.Description carries the text; on an invalid
        ' cost centre, impuesto holds the message and Err.Description is empty. The line number
        ' shown comes from the linea field set by the caller.
        actualiza_detalle_error(impuesto + " " + Err.Description)

        MsgBox("7.1) linea " & linea.ToString & " " & impuesto + " " + Err.Description, MsgBoxStyle.Critical, "Mensaje")


    End Sub
    ''' <summary>
    ''' Normalises gstrrut to carry a check-digit hyphen and clears it when validarut rejects it.
    ''' When no name is set yet, it fills gstrnombre from the latest purchase record for that RUT.
    ''' </summary>
    Private Sub valrut(ByVal correlativo As String)
        If gstrrut <> "" Then
            If InStr(1, gstrrut, "-") = 0 Then
                ' Example: "123456785" becomes "12345678-5", while a value that already has a
                ' hyphen is left alone.
                gstrrut = Left(gstrrut, Len(gstrrut) - 1) & "-" & Right(gstrrut, 1)
            End If
        End If
        If validarut(gstrrut, correlativo) = False Then
            gstrrut = ""
        Else

            If gstrrut <> "" Then
                If gstrnombre = "" Then
                    Dim ee As Xml
                    Dim nomprov As String = ""

                    If cacheNombrePorRut Is Nothing Then
                        cacheNombrePorRut = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    End If

                    Dim clavecacheRut As String = ObtenerClaveRutCache(gstrrut)
                    Dim nombreCache As String
                    If cacheNombrePorRut.ContainsKey(clavecacheRut) Then
                        nombreCache = cacheNombrePorRut(clavecacheRut)
                    Else
                        ' Takes the name from the row with the latest f_comp for this RUT and
                        ' company. No match yields "" through ConsultarTexto, and that empty
                        ' result is cached as well.
                        Using cmd As New SqlCommand("Set dateformat ymd;Select top 1 nombre from ctccomprmm where rut_persona=@rut " & "and empresa = @empresa order by f_comp desc ", Conexion)
                            cmd.Parameters.AddWithValue("@rut", gstrrut)
                            cmd.Parameters.AddWithValue("@empresa", empresa)
                            nombreCache = ConsultarTexto(cmd)
                        End Using
                        cacheNombrePorRut(clavecacheRut) = nombreCache
                    End If

                    nomprov = nombreCache
                    ' An empty lookup leaves gstrnombre unchanged.
                    If nomprov <> "" Then
                        gstrnombre = nomprov
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the book description for a document code, from the cache or ctmctcldoc. The key is
    ''' the code trimmed and upper-cased, and an unknown code yields "". The return type is Object,
    ''' since none is declared.
    ''' </summary>
    Private Function doc_libro(ByVal doc As String)
        Dim resp
        Dim strsql As String
        Dim ee As Xml
        Dim nombrecorto As String = Nulo(doc).Trim().ToUpperInvariant()

        If cacheDocumentoSii Is Nothing Then
            cacheDocumentoSii = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End If

        Dim documentoLibroCache As String
        If cacheDocumentoSii.ContainsKey(nombrecorto) Then
            documentoLibroCache = cacheDocumentoSii(nombrecorto)
        Else
            strsql = "select doc_libro from ctmctcldoc where codigo_sii = @codigo"
            Using cmd As New SqlCommand(strsql, Conexion)
                cmd.Parameters.AddWithValue("@codigo", nombrecorto)
                documentoLibroCache = ConsultarTexto(cmd)
            End Using

            cacheDocumentoSii(nombrecorto) = documentoLibroCache
        End If

        resp = documentoLibroCache
        ' The "B" override checks the raw argument, so a padded or lower-case "b" keeps the table
        ' value. The PAGO_ELECT book then overrides everything. A result of "B. ELECTRONICA", from
        ' the table or the override, also sets global_documento, which nothing here resets.
        If doc = "B" Then
            resp = "B. ELECTRONICA"
        End If

        If global_libro = "PAGO_ELECT" Then
            resp = "VALES TRANSBANK"
        End If

        If resp = "B. ELECTRONICA" Then
            global_documento = "BOLETA"
        End If
        Return resp

    End Function

    ''' <summary>
    ''' Runs a scalar query and returns the first column of the first row as text, or "" when there
    ''' is no row or the value is NULL. It opens the shared connection only if it was closed, and
    ''' then closes it even when the query throws. A caller that keeps the connection open therefore
    ''' keeps it open.
    ''' </summary>
    Private Function ConsultarTexto(ByVal cmd As SqlCommand) As String
        Dim abrir As Boolean = (Conexion.State <> ConnectionState.Open)
        If abrir Then Conexion.Open()
        Try
            Dim valor As Object = cmd.ExecuteScalar()
            If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
            Return CStr(valor)
        Finally
            If abrir Then Conexion.Close()
        End Try
    End Function


End Class
