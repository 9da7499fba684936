' Turns one semicolon-separated line of a sales book into journal rows and passes them, with the
' line's key fields, to p_Procesar. procesa_linea_ventax splits the line and derives net, VAT,
' exempt and other-tax amounts. It fills the glbdatos grid row by row, and glbfilas records the
' last row index used. suma_impuesto and the glbimpuestos table supply extra taxes per document,
' and codigo_doc maps document names to the codes compared against column 1. The grid, the tax
' table and the configured accounts are class fields, so they must be set before a line is
' processed, and each call rewrites grid rows from 0 up to glbfilas.
Partial Public Class ImportadorSIIWEB

    ''' <summary>
    ''' Fields 28, 40 to 44 and 46 are read unconditionally, so a line with fewer than 47 fields
    ''' raises an error and ends in the handler at L1 without posting.
    ''' </summary>
    Private Sub procesa_linea_ventax(strfecha As String, strlinea As String, strlibro As String)
        Dim otroimpuesto_cc As String = Nothing
        Dim codigo_otroimp As String = Nothing
        Dim datos() As String
        Dim impuesto As String
        Dim exento As String
        Dim neto As String
        Dim ICC As String
        Dim cuenta As String
        Dim auxiliar_cuenta As String
        Dim rut As String
        Dim strtipodoc As String
        Dim total As String
        Dim glosa As String
        Dim otroimpuesto As String
        Dim linea_rechazo As String = ""
        Dim marca_eliminar As String
        On Error GoTo L1
        strtipodoc = "F"
        datos = Split(strlinea, ";")
        exento = "0"
        strimpuesto_credito_constructora = datos(28)
        If InStr(1, strimpuesto_credito_constructora, "-") = 0 Then
            strimpuesto_credito_constructora = "-" & strimpuesto_credito_constructora
        End If
        global_cuenta_exenta = ""
        ' Exempt stays "0" unless the line carries the exempt account in field 48, in which
        ' case field 10 supplies the amount.
        If datos.Length > 48 And global_libro <> "" Then
            global_cuenta_exenta = datos(48)
            exento = datos(10)
        End If
        If datos(1) <> "" Then
            strtipodoc = datos(1)
        End If
        datos = Split(strlinea, ";")
        total = datos(13)
        ICC = "0"
        ' VAT comes from field 12 and the total from field 13; both are later passed through
        ' Val after removing dots, so "1.190" counts as 1190.
        strimpuesto = CStr(convertir_long(datos(12)))
        cuenta = datos(43)
        auxiliar_cuenta = datos(44)
        glosa = CStr((cmblibro & " ") + doc_libro(strtipodoc) + "/" + datos(5))
        otroimpuesto = "0"
        global_codigo_otro_imp = datos(40)
        ' Start from the credit value in field 28. If field 41 is non-empty, it replaces that
        ' value, and it is negated when signo of the tax code in field 40 is negative.
        If strimpuesto_credito_constructora <> "0" And strimpuesto_credito_constructora <> "" Then
            otroimpuesto = strimpuesto_credito_constructora
        End If
        If UBound(datos) > 12 Then
            If Len(Trim(datos(41))) > 0 Then
                otroimpuesto = datos(41)
                If signo(datos(40)) < 0 Then
                    otroimpuesto = "-" & otroimpuesto
                End If
            End If
            otroimpuesto_cc = datos(42)
            codigo_otroimp = datos(40)
        End If
        ' Sum of the extra taxes recorded for this document type and folio; it is subtracted
        ' from the net, and when non-zero it also triggers one extra row per matching
        ' glbimpuestos entry.
        impuesto = CStr(suma_impuesto(datos(1), datos(5)))
        rut = CStr(ObtenerAuxiliarPorRut(datos(3), datos(4)))
        ' Anything other than the three credit-note codes is posted on the invoice side;
        ' credit notes take the Else branch with the amount sides swapped.
        If datos(1) <> codigo_doc("NC") And datos(1) <> codigo_doc("NCE") And datos(1) <> codigo_doc("NCEXP") Then
            ' Net is the total minus VAT, extra taxes and other tax, formatted with group
            ' separators; e.g. total "1.190", VAT 190 and no taxes gives 1190 - 190 = 1000.
            neto = Format(Val(Replace(total, ".", "")) - Val(Replace(ICC, ".", "")) - Val(Replace(strimpuesto, ".", "")) - Val(Replace(impuesto, ".", "")) - Val(Replace(otroimpuesto, ".", "")), "#,##0")
            ' For the BOLETAS book or VENTAS selection, the exempt amount is also removed from
            ' net (1000 - 200 = 800 with exento 200), except for BEXE documents, whose whole
            ' net goes to the exempt account instead.
            If (global_libro = "BOLETAS" Or cmblibro = "VENTAS") And global_cuenta_exenta <> "" And exento <> "0" And codigo_doc("BEXE") <> datos(1) Then
                neto = CStr(CDbl(neto) - Val(exento))
            End If
            If (global_libro = "BOLETAS" Or cmblibro = "VENTAS") And codigo_doc("BEXE") = datos(1) And global_cuenta_exenta <> "" Then
                cuenta = global_cuenta_exenta
            End If
            glbdatos(0, 0) = "1"
            glbdatos(1, 0) = cuenta
            glbdatos(2, 0) = auxiliar_cuenta
            glbdatos(4, 0) = neto
            glbdatos(3, 0) = "0"
            glbdatos(5, 0) = Mid(glosa, 1, 60)
            ' In this branch an invalid cost centre is simply left off the row, whereas the
            ' credit-note branch rejects the line.
            If Not (UBound(datos) < 15) Then
                If valida_centro_cc(datos(45)) Then
                    glbdatos(6, 0) = datos(45)
                End If
            End If
            ' BEX and BEXE documents get only the net row and a receivable row (glbfilas = 1);
            ' every other type also gets a VAT row, a receivable row and optional exempt,
            ' other-tax and extra-tax rows.
            If datos(1) <> codigo_doc("BEX") And datos(1) <> codigo_doc("BEXE") Then
                glbdatos(0, 1) = 2
                glbdatos(1, 1) = gstriva
                glbdatos(2, 1) = ""
                glbdatos(4, 1) = strimpuesto
                glbdatos(3, 1) = "0"
                glbdatos(5, 1) = Mid(glosa, 1, 60)
                ' The PAGO_ELECT book uses the boleta receivable account and its requirement
                ' flag; every other book uses the invoice ones.
                If global_libro = "PAGO_ELECT" Then
                    If gstrboleta_cobrar_req = "0" Then
                        rut = ""
                    End If
                Else
                    If gstrfactura_cobrar_req = "0" Then
                        rut = ""
                    End If
                End If
                glbdatos(0, 2) = 3
                If global_libro = "PAGO_ELECT" Then
                    glbdatos(1, 2) = gstrboleta_cobrar
                Else
                    glbdatos(1, 2) = gstrfactura_cobrar
                End If
                glbdatos(2, 2) = rut
                glbdatos(4, 2) = "0"
                glbdatos(3, 2) = total
                glbdatos(5, 2) = Mid(glosa, 1, 60)
                glbfilas = 2
                ' The exempt row, when present, takes index 3 and the other-tax row follows it.
                If (global_libro = "BOLETAS" Or cmblibro = "VENTAS") And global_cuenta_exenta <> "" And exento <> "0" Then
                    glbdatos(0, 3) = 4
                    glbdatos(1, 3) = global_cuenta_exenta
                    glbdatos(2, 3) = ""
                    glbdatos(3, 3) = "0"
                    glbdatos(4, 3) = exento
                    glbdatos(5, 3) = Mid(glosa, 1, 60)
                    glbfilas = 3
                End If
                ' A positive other tax sits on the same side as net and VAT. A negative one
                ' goes to the opposite side with its minus removed, e.g. "-50" becomes 50 in
                ' column 3.
                If Val(Replace(otroimpuesto, ".", "")) > 0 Then
                    glbfilas = glbfilas + 1
                    glbdatos(0, glbfilas) = glbfilas + 1
                    glbdatos(1, glbfilas) = gstrotros_impuestos
                    glbdatos(2, glbfilas) = ""
                    glbdatos(3, glbfilas) = "0"
                    glbdatos(4, glbfilas) = otroimpuesto
                    glbdatos(5, glbfilas) = Mid(glosa, 1, 60)
                End If
                If Val(Replace(otroimpuesto, ".", "")) < 0 Then
                    glbfilas = glbfilas + 1
                    glbdatos(0, glbfilas) = glbfilas + 1
                    glbdatos(1, glbfilas) = gstrotros_impuestos
                    glbdatos(2, glbfilas) = ""
                    glbdatos(3, glbfilas) = Replace(otroimpuesto, "-", "")
                    glbdatos(4, glbfilas) = "0"
                    glbdatos(5, glbfilas) = Mid(glosa, 1, 60)
                End If
                If Not CDbl(impuesto) = 0 Then
                    ' Each matching tax entry appends a row after the current last one,
                    ' numbered one past its index. A negative amount is posted, unsigned, on
                    ' the receivable's side; a positive amount goes on the side of net and
                    ' VAT.
                    For idx As Long = 0 To glbidimpuesto - 1
                        If glbimpuestos(0, idx) = datos(1) And glbimpuestos(1, idx) = datos(5) Then
                            glbfilas = glbfilas + 1
                            glbdatos(0, glbfilas) = glbfilas + 1
                            glbdatos(1, glbfilas) = gstrotros_impuestos_compra
                            glbdatos(2, glbfilas) = ""
                            If Val(glbimpuestos(3, idx)) < 0 Then
                                glbdatos(4, glbfilas) = "0"
                                glbdatos(3, glbfilas) = Replace(glbimpuestos(3, idx), "-", "")
                            Else
                                glbdatos(3, glbfilas) = "0"
                                glbdatos(4, glbfilas) = Replace(glbimpuestos(3, idx), "-", "")
                            End If
                            glbdatos(5, glbfilas) = Mid(glosa, 1, 60)
                            glbdatos(8, glbfilas) = glbimpuestos(2, idx)
                            glbdatos(9, glbfilas) = glbimpuestos(4, idx)
                        End If
                    Next
                End If
            Else
                If gstrboleta_cobrar_req = "0" Then
                    rut = ""
                End If
                glbdatos(0, 1) = 2
                glbdatos(1, 1) = gstrboleta_cobrar
                glbdatos(2, 1) = rut
                glbdatos(4, 1) = "0"
                glbdatos(3, 1) = total
                glbdatos(5, 1) = Mid(glosa, 1, 60)
                glbfilas = 1
            End If
        Else
            ' Credit notes carry negative amounts, so the minus signs are stripped and each
            ' amount is placed on the side opposite to the one an invoice would use.
            neto = Format(Val(Replace(total, ".", "")) - Val(Replace(ICC, ".", "")) - Val(Replace(strimpuesto, ".", "")) - Val(Replace(impuesto, ".", "")) - Val(Replace(otroimpuesto, ".", "")), "#,##0")
            glbdatos(0, 0) = 1
            glbdatos(1, 0) = cuenta
            glbdatos(2, 0) = auxiliar_cuenta
            glbdatos(4, 0) = "0"
            glbdatos(3, 0) = Replace(neto, "-", "")
            glbdatos(5, 0) = Mid(glosa, 1, 60)
            ' Here an invalid cost centre stops the whole line: the message is shown and the
            ' sub exits before p_Procesar, so nothing is posted.
            If UBound(datos) > 15 Then
                If valida_centro_cc(datos(45)) Then
                    glbdatos(6, 0) = datos(45)
                Else
                    linea_rechazo = "Centro costo invalido"
                    txtmensaje = linea_rechazo
                    MsgBox(txtmensaje, 16, "Mensaje")
                    Exit Sub
                End If
            End If
            glbdatos(0, 1) = 2
            glbdatos(1, 1) = gstriva
            glbdatos(2, 1) = ""
            glbdatos(4, 1) = "0"
            glbdatos(3, 1) = Replace(strimpuesto, "-", "")
            glbdatos(5, 1) = Mid(glosa, 1, 60)
            If gstrfactura_cobrar_req = "0" Then
                rut = ""
            End If
            glbdatos(0, 2) = 3
            glbdatos(1, 2) = gstrfactura_cobrar
            glbdatos(2, 2) = rut
            glbdatos(4, 2) = Replace(total, "-", "")
            glbdatos(3, 2) = "0"
            glbdatos(5, 2) = Mid(glosa, 1, 60)
            glbfilas = 2
            ' Opposite of the invoice branch: a positive other tax goes to column 3 and a
            ' negative one, unsigned, to column 4.
            If Val(Replace(otroimpuesto, ".", "")) > 0 Then
                glbdatos(0, 3) = 4
                glbdatos(1, 3) = gstrotros_impuestos
                glbdatos(2, 3) = ""
                glbdatos(3, 3) = otroimpuesto
                glbdatos(4, 3) = "0"
                glbdatos(5, 3) = Mid(glosa, 1, 60)
                glbfilas = 3
            End If
            If Val(Replace(otroimpuesto, ".", "")) < 0 Then
                glbdatos(0, 3) = 4
                glbdatos(1, 3) = gstrotros_impuestos
                glbdatos(2, 3) = ""
                glbdatos(3, 3) = "0"
                glbdatos(4, 3) = Replace(otroimpuesto, "-", "")
                glbdatos(5, 3) = Mid(glosa, 1, 60)
                glbfilas = 3
            End If
            ' NCEXP credit notes post negative extra taxes to column 4 and positive ones to
            ' column 3; NC and NCE, in the Else part, use the same layout as invoices.
            If datos(1) <> codigo_doc("NC") And datos(1) <> codigo_doc("NCE") Then
                If Not CDbl(impuesto) = 0 Then
                    For idx As Long = 0 To glbidimpuesto - 1
                        If glbimpuestos(0, idx) = datos(1) And glbimpuestos(1, idx) = datos(5) Then
                            glbfilas = glbfilas + 1
                            glbdatos(0, glbfilas) = glbfilas + 1
                            glbdatos(1, glbfilas) = gstrotros_impuestos_compra
                            glbdatos(2, glbfilas) = ""
                            If Val(glbimpuestos(3, idx)) < 0 Then
                                glbdatos(3, glbfilas) = "0"
                                glbdatos(4, glbfilas) = Replace(glbimpuestos(3, idx), "-", "")
                            Else
                                glbdatos(4, glbfilas) = "0"
                                glbdatos(3, glbfilas) = Replace(glbimpuestos(3, idx), "-", "")
                            End If
                            glbdatos(5, glbfilas) = Mid(glosa, 1, 60)
                            glbdatos(8, glbfilas) = glbimpuestos(2, idx)
                            glbdatos(9, glbfilas) = glbimpuestos(4, idx)
                        End If
                    Next
                End If
            Else
                If Not CDbl(impuesto) = 0 Then
                    For idx As Long = 0 To glbidimpuesto - 1
                        If glbimpuestos(0, idx) = datos(1) And glbimpuestos(1, idx) = datos(5) Then
                            glbfilas = glbfilas + 1
                            glbdatos(0, glbfilas) = glbfilas + 1
                            glbdatos(1, glbfilas) = gstrotros_impuestos_compra
                            glbdatos(2, glbfilas) = ""
                            If Val(glbimpuestos(3, idx)) < 0 Then
                                glbdatos(3, glbfilas) = Replace(glbimpuestos(3, idx), "-", "")
                                glbdatos(4, glbfilas) = "0"
                            Else
                                glbdatos(4, glbfilas) = Replace(glbimpuestos(3, idx), "-", "")
                                glbdatos(3, glbfilas) = "0"
                            End If
                            glbdatos(5, glbfilas) = Mid(glosa, 1, 60)
                            glbdatos(8, glbfilas) = glbimpuestos(2, idx)
                            glbdatos(9, glbfilas) = glbimpuestos(4, idx)
                        End If
                    Next
                End If
            End If
        End If
        marca_eliminar = "0"
        ' A description in field 46 replaces the computed one unless it is blank or "X". This
        ' happens after the rows are built, so it reaches p_Procesar but not the grid rows.
        If Not String.IsNullOrWhiteSpace(datos(46)) AndAlso Trim(datos(46)).ToUpper() <> "X" Then
            glosa = datos(46)
        End If
        global_codigo_otro_imp = datos(40)
        global_valor_otro_imp = datos(41)
        ' Hands the built grid and the raw line fields to p_Procesar with marca_eliminar "0";
        ' impuesto is converted to Long here, so it must be numeric.
        p_Procesar(strfecha, "005", marca_eliminar, glosa, datos(6), gstrrut, datos(5), datos(13), strlibro, datos(1), gstrnombre, datos(11), datos(10), codigo_otroimp, otroimpuesto_cc, otroimpuesto, strimpuesto, CLng(impuesto))
        Exit Sub
        'despliega mensaje en caso de error
L1:
        ' Any runtime error in the sub lands here: it is logged through
        ' actualiza_detalle_error and shown with the current value of the linea field.
        actualiza_detalle_error(linea_rechazo & " " & Err.Description)
        MsgBox("6.1) linea " & linea_rechazo & linea.ToString & " " & Err.Description, 16, "Mensaje")
    End Sub

    ''' <summary>
    ''' Adds up column 3 of every glbimpuestos row whose type and folio both match; it returns 0
    ''' when there is no match or glbidimpuesto is 0.
    ''' </summary>
    Public Function suma_impuesto(tipodoc As String, folio As String) As Long
        Dim i As Integer
        Dim suma As Long = 0
        For i = 0 To glbidimpuesto - 1
            If glbimpuestos(0, i) = tipodoc And glbimpuestos(1, i) = folio Then suma = suma + Val(glbimpuestos(3, i))
        Next
        Return suma
    End Function

    ''' <summary>
    ''' Each If is checked in turn, so the last matching line sets the result. An unknown name
    ''' returns Nothing, and BX and BXE return an empty string, which never equals a non-empty
    ''' field from column 1. Several names share a code, e.g. E, AF and AFE all give "33".
    ''' </summary>
    Public Function codigo_doc(nom As String) As Object
        Dim codigo As Object = Nothing
        If nom = "B" Then codigo = "35"
        If nom = "BE" Then codigo = "39"
        If nom = "BX" Then codigo = ""
        If nom = "BXE" Then codigo = ""
        If nom = "NC" Then codigo = "60"
        If nom = "NCE" Then codigo = "61"
        If nom = "" Then codigo = "30"
        If nom = "E" Then codigo = "33"
        If nom = "EX" Then codigo = "32"
        If nom = "EXE" Then codigo = "34"
        If nom = "AF" Then codigo = "33"
        If nom = "AFE" Then codigo = "33"
        If nom = "TBANK" Then codigo = "758"
        If nom = "TBANK" Then codigo = "758"
        If nom = "BEX" Then codigo = "38"
        If nom = "BEXE" Then codigo = "41"
        If nom = "BEXE" Then codigo = "41"
        If nom = "FC" Then codigo = "45"
        If nom = "FCE" Then codigo = "46"
        If nom = "FEXP" Then codigo = "101"
        If nom = "FEXPE" Then codigo = "110"
        If nom = "NCEXP" Then codigo = "112"
        Return codigo
    End Function
End Class
