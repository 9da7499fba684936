' Turns one semicolon-separated sales-register line into the rows of an accounting entry and
' passes them to p_Procesar. procesa_linea_venta fills the shared glbdatos grid with rows for
' revenue, VAT, receivable, optional other-tax and exempt rows, and one row per matching entry of
' glbimpuestos. The account codes come from the gstr* fields, and the glbimpuestos table and its
' glbidimpuesto count must be loaded before a line is processed. Invoices and credit notes build
' mirror-image rows, and a negative total swaps the debit and credit columns of every row before
' posting.
Partial Public Class ImportadorSIIWEB

#Region "archivo ctsii"


    '8.1 Procesa_linea
    Private Sub procesa_linea_venta(strfecha As String, strlinea As String, strlibro As String)
        Dim strdivision As String
        Dim strcampo40, strcampo41 As String
        Dim strdetalle_aux As String
        Dim strmontoneto, struf, strmontomontoafectoprod, strcuentaproducto, strmontoiva, strcuentadiferencia, strcodigoclienteproveedor, strauxiliar As String
        Dim strdetalle1 As String
        Dim bolnegativo As Boolean
        Dim intindice As Integer
        Dim mensaje As String = ""
        Dim strsiglaOC As String
        Dim strmontoaux, strmontorecibo, strdocumento As String

        ' Cleared first because columns 6, 8 and 9 and the rows past glbfilas are only written on
        ' some paths, so values from the previous line would otherwise leak into this entry.
        For i = 0 To glbdatos.GetLength(0) - 1
            For j = 0 To glbdatos.GetLength(1) - 1
                glbdatos(i, j) = Nothing
            Next
        Next

        Try
            Dim tmpArray As String() = Split(strlinea, ";")

            Dim strcodigocuenta As String

            strcodigocuenta = "F"
            strmontomontoafectoprod = "0"
            ' Field 28 is forced negative here. It only serves as the default other-tax amount
            ' below and is overwritten by field 11 before posting.
            struf = ConvertirANumero(tmpArray(28))
            If InStr(1, struf, "-") = 0 Then
                struf = "-" & struf
            End If
            global_cuenta_exenta = ""

            ' Exempt data is read only when the line has at least 49 fields, so shorter lines keep
            ' an exempt amount of "0".
            If (tmpArray.Length > 48) And (global_libro <> "") Then
                global_cuenta_exenta = ConvertirANumero(tmpArray(48))
                strmontomontoafectoprod = ConvertirANumero(tmpArray(10))
            End If
            If Not String.IsNullOrWhiteSpace(cuenta2_detalle) Then
                global_cuenta_exenta = cuenta2_detalle
            End If
            ' Dots are removed so a value such as "5.000" reads as 5000 in the Val checks further
            ' down.
            strmontomontoafectoprod = Replace(strmontomontoafectoprod, ".", "")

            If tmpArray(1) <> "" Then
                strcodigocuenta = tmpArray(1)
            End If
            strmontoneto = ConvertirANumero(tmpArray(13))
            ' The sign of the total (field 13) decides negativity for the whole entry. The amounts
            ' are then kept unsigned, and columns 3 and 4 are swapped at the end.
            bolnegativo = Val(Replace(ConvertirANumero(strmontoneto), ".", "")) < 0
            strcuentaproducto = "0"
            strsiglaOC = convertir_long(ConvertirANumero(tmpArray(12)))

            strcuentadiferencia = tmpArray(43)
            If Not String.IsNullOrWhiteSpace(cuenta_detalle) Then
                strcuentadiferencia = cuenta_detalle
            End If
            strcodigoclienteproveedor = tmpArray(44)
            ' Description is the book, the document type label and the number, for example "VENTAS
            ' FACT/1234". Rows keep only its first 60 characters.
            strdetalle1 = cmblibro & " " & doc_libro(strcodigocuenta) & "/" & tmpArray(5)

            strmontoiva = "0"
            global_codigo_otro_imp = ConvertirANumero(tmpArray(40))
            If struf <> "0" And struf <> "" Then strmontoiva = struf

            ' A non-blank field 41 overrides the other-tax amount and takes its sign from field
            ' 40.
            If UBound(tmpArray) > 12 Then
                If Len(Trim(tmpArray(41))) > 0 Then
                    strmontoiva = ConvertirANumero(tmpArray(41))
                    If signo(tmpArray(40)) < 0 Then
                        strmontoiva = "-" & strmontoiva
                    End If
                End If
                strcampo41 = ConvertirANumero(tmpArray(42))
                strcampo40 = ConvertirANumero(tmpArray(40))
            End If

            ' Total of the extra taxes for this document type and number. It is subtracted from
            ' the revenue amount and, when non-zero, triggers the per-tax rows from glbimpuestos.
            strdetalle_aux = suma_impuesto(tmpArray(1), tmpArray(5))

            struf = ConvertirANumero(tmpArray(11))
            strmontoaux = ConvertirANumero(tmpArray(10))

            ' With a negative total every amount loses its sign, so the rows below are built as
            ' for a positive document and flipped by the swap loop near the end.
            If bolnegativo Then
                strmontoneto = Replace(strmontoneto, "-", "")
                struf = Replace(struf, "-", "")
                strmontoaux = Replace(strmontoaux, "-", "")
                strsiglaOC = Replace(strsiglaOC, "-", "")
                strmontomontoafectoprod = Replace(strmontomontoafectoprod, "-", "")
                strmontoiva = Replace(strmontoiva, "-", "")
                strdetalle_aux = Replace(strdetalle_aux, "-", "")
            End If

            strauxiliar = ObtenerAuxiliarPorRut(tmpArray(3), tmpArray(4))

            ' Any type other than the three credit-note codes is posted as a sale (revenue and VAT
            ' credited, receivable debited). Credit notes take the mirrored branch below.
            If (tmpArray(1) <> codigo_doc("NC") And tmpArray(1) <> codigo_doc("NCE") And tmpArray(1) <> codigo_doc("NCEXP")) Then

                If True Then

                    ' Revenue is the total minus VAT, extra taxes and the other-tax amount.
                    ' Example: total 119000 and VAT 19000 with the rest 0 gives 100000, and an
                    ' exempt 5000 inside a total of 124000 is taken off next, giving 100000 again.
                    strmontorecibo = Val(Replace(ConvertirANumero(strmontoneto), ".", "")) - Val(Replace(ConvertirANumero(strcuentaproducto), ".", "")) - Val(Replace(ConvertirANumero(strsiglaOC), ".", "")) - Val(Replace(ConvertirANumero(strdetalle_aux), ".", "")) - Val(Replace(ConvertirANumero(strmontoiva), ".", ""))

                    If Val(strmontomontoafectoprod) > 0 Then
                        strmontorecibo = Val(ConvertirANumero(strmontorecibo)) - Val(ConvertirANumero(strmontomontoafectoprod))
                    End If

                    If strcuentadiferencia = "" And global_cuenta_exenta <> "" Then
                        strcuentadiferencia = global_cuenta_exenta
                    End If

                    ' If nothing remains after removing the exempt part, the whole amount is moved
                    ' onto the revenue row under the exempt account, and the exempt amount is
                    ' zeroed so no separate exempt row is added.
                    If (Val(ConvertirANumero(strmontomontoafectoprod)) > 0 And Val(ConvertirANumero(strmontorecibo)) = 0 And global_cuenta_exenta <> "") Then
                        strmontorecibo = strmontomontoafectoprod
                        strmontomontoafectoprod = 0
                        strcuentadiferencia = global_cuenta_exenta
                    End If

                    glbdatos(0, 0) = "1"
                    glbdatos(1, 0) = strcuentadiferencia
                    glbdatos(2, 0) = strcodigoclienteproveedor
                    glbdatos(4, 0) = strmontorecibo
                    glbdatos(3, 0) = "0"
                    glbdatos(5, 0) = Mid(strdetalle1, 1, 60)
                    ' Here an invalid cost centre is simply left blank, while the credit-note
                    ' branch rejects the line.
                    If UBound(tmpArray) >= 15 Then
                        If valida_centro_cc(tmpArray(45)) Then
                            glbdatos(6, 0) = tmpArray(45)
                        End If
                    End If

                    glbdatos(0, 1) = "2"
                    glbdatos(1, 1) = gstriva
                    glbdatos(2, 1) = ""
                    glbdatos(4, 1) = strsiglaOC
                    glbdatos(3, 1) = "0"
                    glbdatos(5, 1) = Mid(strdetalle1, 1, 60)

                    ' For PAGO_ELECT or BOLETA the boleta requirement flag applies, otherwise the
                    ' invoice one.
                    If global_libro = "PAGO_ELECT" Or global_documento = "BOLETA" Then
                        If gstrboleta_cobrar_req = "0" Then
                            strauxiliar = ""
                        End If
                    Else
                        If gstrfactura_cobrar_req = "0" Then
                            strauxiliar = ""
                        End If
                    End If

                    glbdatos(0, 2) = "3"
                    If global_libro = "PAGO_ELECT" Or global_documento = "BOLETA" Then
                        glbdatos(1, 2) = gstrboleta_cobrar
                    Else
                        glbdatos(1, 2) = gstrfactura_cobrar
                    End If
                    glbdatos(2, 2) = strauxiliar
                    glbdatos(4, 2) = "0"
                    glbdatos(3, 2) = strmontoneto
                    glbdatos(5, 2) = Mid(strdetalle1, 1, 60)
                    glbfilas = 2

                    ' A positive other-tax amount is credited and a negative one debited without
                    ' its sign, in both cases as row 3. When it is zero, glbfilas stays 2.
                    If Val(Replace(ConvertirANumero(strmontoiva), ".", "")) > 0 Then
                        glbdatos(0, 3) = "4"
                        glbdatos(1, 3) = gstrotros_impuestos
                        glbdatos(2, 3) = ""
                        glbdatos(3, 3) = "0"
                        glbdatos(4, 3) = strmontoiva
                        glbdatos(5, 3) = Mid(strdetalle1, 1, 60)
                        glbfilas = 3
                    End If
                    If Val(Replace(ConvertirANumero(strmontoiva), ".", "")) < 0 Then
                        glbdatos(0, 3) = "4"
                        glbdatos(1, 3) = gstrotros_impuestos
                        glbdatos(2, 3) = ""
                        glbdatos(3, 3) = Replace(strmontoiva, "-", "")
                        glbdatos(4, 3) = "0"
                        glbdatos(5, 3) = Mid(strdetalle1, 1, 60)
                        glbfilas = 3
                    End If

                    '*************** OJO ----

                    strdocumento = tmpArray(5)
                    ' From here strmontorecibo holds the raw field 11 text, and the exempt checks
                    ' below compare that text with "0".
                    strmontorecibo = tmpArray(11)

                    ' The exempt row goes right after the last fixed row: index 3, or 4 when the
                    ' other-tax row occupies index 3. Its row number is index plus one.
                    If cmblibro = "VENTAS" And strmontorecibo <> "0" And global_cuenta_exenta <> "" And strmontomontoafectoprod <> "0" Then
                        intindice = 3
                        If glbdatos(0, 3) = "4" Then
                            intindice = intindice + 1
                        End If
                        If global_cuenta_exenta = "" Then
                            glbdatos(3, 2) = strmontoneto + 0 + strmontomontoafectoprod
                        Else
                            glbdatos(3, 2) = strmontoneto
                        End If
                        glbdatos(0, intindice) = intindice + 1
                        glbdatos(1, intindice) = global_cuenta_exenta
                        glbdatos(2, intindice) = ""
                        glbdatos(3, intindice) = "0"
                        glbdatos(4, intindice) = strmontomontoafectoprod
                        glbdatos(5, intindice) = Mid(strdetalle1, 1, 60)
                        glbfilas = intindice
                    End If

                    ' When field 11 is "0", the revenue row itself is booked to the exempt account
                    ' instead of getting a separate exempt row.
                    If cmblibro = "VENTAS" And strmontorecibo = "0" And global_cuenta_exenta <> "" And strmontomontoafectoprod <> "0" Then
                        glbdatos(1, 0) = global_cuenta_exenta
                    End If
                    ' Each glbimpuestos row with the same type and number adds one row. A positive
                    ' amount is credited and a negative one debited. For a negative document the
                    ' amount goes to credit here and ends up as debit after the swap.
                    If strdetalle_aux <> 0 Then
                        For j = 0 To glbidimpuesto - 1
                            If (glbimpuestos(0, j) = tmpArray(1)) And (glbimpuestos(1, j) = tmpArray(5)) Then
                                glbfilas = glbfilas + 1
                                glbdatos(0, glbfilas) = glbfilas + 1
                                glbdatos(1, glbfilas) = gstrotros_impuestos
                                glbdatos(2, glbfilas) = ""
                                If bolnegativo Then
                                    glbdatos(3, glbfilas) = "0"
                                    glbdatos(4, glbfilas) = Replace(glbimpuestos(3, j), "-", "")
                                Else
                                    If Val(glbimpuestos(3, j)) < 0 Then
                                        glbdatos(4, glbfilas) = "0"
                                        glbdatos(3, glbfilas) = Replace(glbimpuestos(3, j), "-", "")
                                    Else
                                        glbdatos(3, glbfilas) = "0"
                                        glbdatos(4, glbfilas) = Replace(glbimpuestos(3, j), "-", "")
                                    End If
                                End If

                                glbdatos(5, glbfilas) = Mid(strdetalle1, 1, 60)
                                glbdatos(8, glbfilas) = glbimpuestos(2, j)
                                glbdatos(9, glbfilas) = glbimpuestos(4, j)
                            End If
                        Next
                    End If

                End If

            Else
                ' Same revenue formula as the sale branch. Format with "0" yields a whole-number
                ' string, which is then posted as a debit without its sign.
                strmontorecibo = Format(Val(Replace(ConvertirANumero(strmontoneto), ".", "")) - Val(Replace(ConvertirANumero(strcuentaproducto), ".", "")) - Val(Replace(strsiglaOC, ".", "")) - Val(Replace(ConvertirANumero(strdetalle_aux), ".", "")) - Val(Replace(ConvertirANumero(strmontoiva), ".", "")), "0")

                If Val(strmontomontoafectoprod) > 0 Then
                    strmontorecibo = Val(strmontorecibo.Replace(".", "")) - Val(strmontomontoafectoprod)
                End If

                If strcuentadiferencia = "" And global_cuenta_exenta <> "" Then
                    strcuentadiferencia = global_cuenta_exenta
                End If

                If (Val(strmontomontoafectoprod) > 0 And Val(strmontorecibo) = 0 And global_cuenta_exenta <> "") Then
                    strmontorecibo = strmontomontoafectoprod
                    strmontomontoafectoprod = 0
                    strcuentadiferencia = global_cuenta_exenta

                End If

                glbdatos(0, 0) = "1"
                glbdatos(1, 0) = strcuentadiferencia
                glbdatos(2, 0) = strcodigoclienteproveedor
                glbdatos(4, 0) = "0"
                glbdatos(3, 0) = Replace(strmontorecibo, "-", "")
                glbdatos(5, 0) = Mid(strdetalle1, 1, 60)

                ' A credit note needs more than 16 fields for this check. An invalid cost centre
                ' jumps to salir, which shows the message and returns without posting.
                If UBound(tmpArray) > 15 Then
                    If valida_centro_cc(tmpArray(45)) Then
                        glbdatos(6, 0) = tmpArray(45)
                    Else
                        mensaje = "Centro costo invalido"
                        txtmensaje = mensaje
                        GoTo salir
                    End If
                End If

                glbdatos(0, 1) = "2"
                glbdatos(1, 1) = gstriva
                glbdatos(2, 1) = ""
                glbdatos(4, 1) = "0"
                glbdatos(3, 1) = Replace(strsiglaOC, "-", "")
                glbdatos(5, 1) = Mid(strdetalle1, 1, 60)

                ' Credit notes always use the invoice receivable account and its requirement flag,
                ' whatever the book.
                If gstrfactura_cobrar_req = "0" Then
                    strauxiliar = ""
                End If

                glbdatos(0, 2) = "3"
                glbdatos(1, 2) = gstrfactura_cobrar
                glbdatos(2, 2) = strauxiliar
                glbdatos(4, 2) = Replace(strmontoneto, "-", "")
                glbdatos(3, 2) = "0"
                glbdatos(5, 2) = Mid(strdetalle1, 1, 60)
                glbfilas = 2

                ' Mirrors the sale branch: a positive other-tax amount is debited here and a
                ' negative one credited.
                If Val(Replace(strmontoiva, ".", "")) > 0 Then
                    glbdatos(0, 3) = "4"
                    glbdatos(1, 3) = gstrotros_impuestos
                    glbdatos(2, 3) = ""
                    glbdatos(3, 3) = strmontoiva
                    glbdatos(4, 3) = "0"
                    glbdatos(5, 3) = Mid(strdetalle1, 1, 60)
                    glbfilas = 3
                End If
                If Val(Replace(strmontoiva, ".", "")) < 0 Then
                    glbdatos(0, 3) = "4"
                    glbdatos(1, 3) = gstrotros_impuestos
                    glbdatos(2, 3) = ""
                    glbdatos(3, 3) = "0"
                    glbdatos(4, 3) = Replace(strmontoiva, "-", "")
                    glbdatos(5, 3) = Mid(strdetalle1, 1, 60)
                    glbfilas = 3
                End If

                strmontorecibo = tmpArray(11)

                If cmblibro = "VENTAS" And strmontorecibo <> "0" And global_cuenta_exenta <> "" And strmontomontoafectoprod <> "0" Then
                    intindice = 3
                    If glbdatos(0, 3) = "4" Then
                        intindice = intindice + 1
                    End If
                    If global_cuenta_exenta = "" Then
                        glbdatos(3, 2) = strmontoneto + 0 + strmontomontoafectoprod
                    Else
                        ' Inside this branch the type is always a credit-note code, so the
                        ' receivable's column 3 is set to 0 and its credit from above is kept.
                        If tmpArray(1) <> codigo_doc("NC") And tmpArray(1) <> codigo_doc("NCE") And tmpArray(1) <> codigo_doc("NCEXP") Then
                            glbdatos(3, 2) = strmontoneto
                        Else
                            glbdatos(3, 2) = 0
                        End If
                    End If
                    glbdatos(0, intindice) = intindice + 1
                    glbdatos(1, intindice) = global_cuenta_exenta

                    glbdatos(2, intindice) = ""
                    glbdatos(3, intindice) = strmontomontoafectoprod
                    glbdatos(4, intindice) = "0"
                    glbdatos(5, intindice) = Mid(strdetalle1, 1, 60)
                    glbfilas = intindice
                End If

                If cmblibro = "VENTAS" And strmontorecibo = "0" And global_cuenta_exenta <> "" And strmontomontoafectoprod <> "0" Then
                    glbdatos(1, 0) = global_cuenta_exenta

                End If
                ' Sign rule mirrored from the sale branch: positive amounts and every amount of a
                ' negative document are debited, and the rest are credited.
                If strdetalle_aux <> 0 Then
                    For j = 0 To glbidimpuesto - 1
                        If (glbimpuestos(0, j) = tmpArray(1)) And (glbimpuestos(1, j) = tmpArray(5)) Then
                            glbfilas = glbfilas + 1
                            glbdatos(0, glbfilas) = glbfilas + 1
                            glbdatos(1, glbfilas) = gstrotros_impuestos
                            glbdatos(2, glbfilas) = ""
                            If bolnegativo Then
                                glbdatos(3, glbfilas) = Replace(glbimpuestos(3, j), "-", "")
                                glbdatos(4, glbfilas) = "0"
                            Else
                                If Val(glbimpuestos(3, j)) > 0 Then
                                    glbdatos(3, glbfilas) = Replace(glbimpuestos(3, j), "-", "")
                                    glbdatos(4, glbfilas) = "0"
                                Else
                                    glbdatos(4, glbfilas) = Replace(glbimpuestos(3, j), "-", "")
                                    glbdatos(3, glbfilas) = "0"
                                End If

                            End If
                            glbdatos(5, glbfilas) = Mid(strdetalle1, 1, 60)
                            glbdatos(8, glbfilas) = glbimpuestos(2, j)
                            glbdatos(9, glbfilas) = glbimpuestos(4, j)

                        End If
                    Next
                End If

            End If

            strdivision = "0"

            ' Swaps debit and credit on every row 0 To glbfilas, turning a negative invoice into a
            ' credit-style entry and a negative credit note into a sale-style one.
            If bolnegativo Then
                Dim strtemporal As String
                For intcampos As Integer = 0 To glbfilas
                    strtemporal = glbdatos(3, intcampos)
                    glbdatos(3, intcampos) = glbdatos(4, intcampos)
                    glbdatos(4, intcampos) = strtemporal
                Next
            End If

            ' Field 50, when the line has it, replaces the description passed to p_Procesar unless it
            ' is blank or "X".
            ' The rows already built keep the generated description.
            If UBound(tmpArray) >= 50 AndAlso (Trim(tmpArray(50)).ToUpper() <> "X" And Trim(tmpArray(50)).ToUpper() <> "") Then
                strdetalle1 = tmpArray(50)
            End If

            ' Raw fields 40 and 41 are published for later use, with the value made unsigned for
            ' negative documents.
            global_codigo_otro_imp = tmpArray(40)
            global_valor_otro_imp = tmpArray(41)

            If bolnegativo Then
                global_valor_otro_imp = Replace(global_valor_otro_imp, "-", "")
            End If
            ' The extra-tax total is converted to Long here, so non-numeric text throws and ends
            ' up in the Catch handler without posting.
            p_Procesar(strfecha, "005", strdivision, strdetalle1, tmpArray(6), gstrrut, tmpArray(5), strmontoneto, strlibro, tmpArray(1), gstrnombre, struf, strmontoaux, strcampo40, strcampo41, strmontoiva, strsiglaOC, CType(strdetalle_aux, Long))

            ' Leaves before the salir label so the error message box only appears on the
            ' cost-centre jump.
            Exit Sub

salir:
            MsgBox(txtmensaje, vbCritical, "Mensaje")

        Catch ex As Exception

            ' Any exception, such as a line with too few fields for the indexes used above, is
            ' logged with the pending message and shown with the line counter, and nothing is
            ' posted.
            actualiza_detalle_error(mensaje & " " & ex.Message)

            MsgBox("6.1) linea " & mensaje & linea.ToString & " " & ex.Message, vbCritical, "Mensaje")
            Exit Sub
        End Try

    End Sub


#End Region

End Class
