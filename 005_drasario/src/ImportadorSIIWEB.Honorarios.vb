' Turns semicolon-separated fee-book lines into accounting entry rows, after checking each line.
' The two procesa methods split a line, check its accounts and cost centre, and write rows into
' the shared glbdatos table. They set glbfilas to the last row index, then call p_Procesar.
' valida_linea screens a line first and reports each failure three ways: in txtmensaje, in a
' message box and through actualiza_detalle_error. The processing methods pass gstrrut and
' gstrnombre, which only valida_linea sets, so a line should be validated before it is processed.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic

Partial Public Class ImportadorSIIWEB


    ''' <summary>
    ''' Posts one fee line as a three-row entry: gross fee, withholding and net fee payable. Field 7
    ''' is the gross and field 8 the withholding, field 10 the account and field 12 the cost centre.
    ''' </summary>
    Private Sub procesa_linea_honorario(strfecha As String, strlinea As String, strlibro As String)
        On Error GoTo L1


        Dim linea_dato() As String
        Dim strcomprobante, txtmonto As String
        Dim subdiario As String = "B"
        Dim txtcta, glbcta, txtcencos As String

        Dim txtaux, strtxtaux, txtrut_aux As String
        Dim txtdetalle As String
        Dim txtneto, txtiva, txtimpuesto, txtexento As String
        Dim txtcto1 As String

        ' Any field index past the end of the split raises an error, which On Error sends to L1,
        ' so the line is not posted.
        linea_dato = Split(strlinea, ";")
        If linea_dato(0) <> "" Then
            subdiario = "B"
        End If
        txtdetalle = linea_dato(7)
        txtneto = "0"
        strimpuesto = linea_dato(8)
        txtiva = linea_dato(10)
        If String.IsNullOrWhiteSpace(txtiva) AndAlso Not String.IsNullOrWhiteSpace(cuenta_detalle) Then
            txtiva = cuenta_detalle
        End If
        txtcencos = ""
        strtxtaux = cmblibro & " " & doc_libro(subdiario) & "/" & linea_dato(0)
        txtexento = "0"
        txtaux = ""
        ' The auxiliary comes from fields 1 and 2. It is looked up even when the payable account
        ' does not use it.
        txtrut_aux = ObtenerAuxiliarPorRut(linea_dato(1), linea_dato(2))
        ' Rows are built only when field 0 is not empty. txtneto and txtexento are fixed at "0",
        ' so txtmonto is gross minus withholding. For example, 1.000.000 and 100.000 give 900000
        ' once the dots are removed. Row 0 then holds 1000000 in column 3, matching 100000 plus
        ' 900000 in column 4.
        If Len(linea_dato(0)) > 0 Then
            'monto
            'CategoriaS 2 Retencion de 10 % 
            'categoriaS 1 monto 90% 
            txtmonto = Format((Val(Replace(txtdetalle, ".", "")) - Val(Replace(txtneto, ".", "")) - Val(Replace(strimpuesto, ".", "")) - Val(Replace(txtexento, ".", ""))), "#,##0")
            'CONDICION 1  
            glbdatos(0, 0) = "1"
            glbdatos(1, 0) = txtiva
            glbdatos(2, 0) = txtcencos
            glbdatos(3, 0) = Replace(txtdetalle, ".", "")
            glbdatos(4, 0) = "0"
            glbdatos(5, 0) = Mid(strtxtaux, 1, 60)
            ' The cost centre is checked and written only for lines with at least 15 fields. With
            ' fewer fields, column 6 of row 0 is not set here.
            If UBound(linea_dato) >= 14 Then
                If valida_centro_cc(linea_dato(12)) Then
                    glbdatos(6, 0) = linea_dato(12)
                Else
                    strtxtaux = "Centro costo invalido"
                    ' Skips posting. The handler shows the line counter and this reason.
                    GoTo L1
                End If
            End If


            'CATEGORIA 2
            'Retencion de 10 % 
            glbdatos(0, 1) = 2
            glbdatos(1, 1) = gstrretencion_seg_cat
            glbdatos(2, 1) = ""
            glbdatos(3, 1) = "0"
            glbdatos(4, 1) = Replace(strimpuesto, ".", "")
            glbdatos(5, 1) = Mid(strtxtaux, 1, 60)


            If gstrhonorarios_pagar_req = "0" Then
                txtrut_aux = ""
            End If

            'Categoria 3 Honorario Pagar
            glbdatos(0, 2) = 3
            glbdatos(1, 2) = gstrhonorarios_pagar
            glbdatos(2, 2) = txtrut_aux
            glbdatos(3, 2) = "0"
            glbdatos(4, 2) = Replace(txtmonto, ".", "")
            glbdatos(5, 2) = Mid(strtxtaux, 1, 60)


            ' Rows 0 to 2 are filled.
            glbfilas = 2

        End If

        txtcto1 = "0"
        ' Called whether or not the row block above ran. The voucher amount passed is the raw
        ' gross text in field 7.
        p_Procesar(strfecha, "005", txtcto1, strtxtaux, linea_dato(3), gstrrut, linea_dato(0), linea_dato(7), strlibro, "B", gstrnombre, 0, 0, strcomprobante, txtaux, txtexento, strimpuesto, 0)
        Console.WriteLine("ok")
        Exit Sub
' Reached by runtime errors and by the validation jumps, which show their reason. Either way,
' nothing is posted for the line.
L1:
        MsgBox("5.1) linea " & linea.ToString & " " & If(Err.Number = 0, strtxtaux, Err.Description), vbCritical, "Mensaje")

    End Sub


    ''' <summary>
    ''' Posts one fee income line. The case depends on whether field 10, the fee expense, is
    ''' positive. Field 13 is the income account, 15 the expense account, 16 the auxiliary and 17
    ''' the cost centre.
    ''' </summary>
    Private Sub procesa_linea_ing_honorario(strfecha As String, strlinea As String, strlibro As String)
        On Error GoTo L1


        Dim linea_dato() As String
        Dim strcomprobante, strmonto As String
        Dim subdiario As String = "B"
        Dim txtcta, glbcta, txtcencos As String

        Dim txtaux, strtxtaux, txtrut_aux As String
        Dim txtdetalle As String
        Dim txtneto, txtiva, txtimpuesto, txtexento, txtiva_retenido As String
        Dim txtcto1 As String

        Dim total, egreso_total, ingreso_total, egreso_honorarios, egreso_retencion, ing_hon_rut As String

        linea_dato = Split(strlinea, ";")
        If linea_dato(0) <> "" Then
            subdiario = "B"
        End If

        ' Amounts in fields 9 to 12 are trimmed and have their dot separators removed, e.g. "
        ' 1.000.000 " becomes "1000000".
        ingreso_total = Trim(Replace(linea_dato(9), ".", ""))
        egreso_honorarios = Trim(Replace(linea_dato(10), ".", ""))
        egreso_retencion = Trim(Replace(linea_dato(11), ".", ""))
        egreso_total = Trim(Replace(linea_dato(12), ".", ""))

        txtneto = linea_dato(13)
        txtiva = linea_dato(14)
        txtiva_retenido = linea_dato(15)
        txtaux = linea_dato(16)
        txtcencos = linea_dato(17)
        strtxtaux = cmblibro & " " & doc_libro(subdiario) & "/" & linea_dato(0)


        ' These two checks run before field 0 is examined, so they apply to every line.
        If Len(txtneto) = 0 Then
            strtxtaux = "cuenta ingreso invalido"
            GoTo L1
        End If
        If Len(gstrhonorario_cobrar) = 0 Then
            strtxtaux = "cuenta honorarios por cobrar no configurada en contabilidad para libro ingreso honorario"
            GoTo L1
        End If

        If Len(linea_dato(0)) > 0 Then
            'CASOS
            'Si tiene EGRESO TOTAL & TIENE MONTO PAGAR HONORARIOS                 caso A
            'Si sólo tiene INGRESO TOTAL y NO EXISTE MONTO POR PAGAR HONORARIOS   caso B 

            If Val(egreso_honorarios) > 0 Then
                'CASO A
                'cuenta egreso invalido
                If Len(txtiva_retenido) = 0 Then
                    ' In case A, field 15 is the expense account and must be present.
                    strtxtaux = "cuenta egreso invalido"
                    GoTo L1
                End If

                ' Case A has four rows. Income in column 4 and receivable in column 3 both take
                ' field 9. The expense in column 3 and the withholding payable in column 4 both
                ' take field 10. For example, 1000000 and 150000 give the total "1150000", and
                ' both sides sum to it.
                total = Format((Val(ingreso_total) + Val(egreso_honorarios)), "0")

                'CONDICION 1 INGRESO HONORARIO (total)
                'cuenta ingreso 
                glbdatos(0, 0) = "1"
                glbdatos(1, 0) = txtneto
                glbdatos(2, 0) = txtiva
                glbdatos(3, 0) = "0"
                glbdatos(4, 0) = ingreso_total
                glbdatos(5, 0) = Mid(strtxtaux, 1, 60)
                If valida_centro_cc(linea_dato(17)) Then
                    glbdatos(6, 0) = linea_dato(17)
                Else
                    strtxtaux = "Centro costo invalido"
                    GoTo L1
                End If

                'CONDICION 2 HOnorario por cobrar (ingreso_total)
                'cuenta deudores por honorarios (HOnorarios por cobrar - CLIENTES)
                glbdatos(0, 1) = "2"
                glbdatos(1, 1) = gstrhonorario_cobrar
                ' An auxiliary is attached only when configured as "1"; otherwise it stays blank.
                If gstrhonorario_cobrar_req = "1" Then
                    'Si requiere auxiliar
                    ing_hon_rut = ObtenerAuxiliarPorRut(linea_dato(7), linea_dato(8))
                    glbdatos(2, 1) = ing_hon_rut
                Else
                    glbdatos(2, 1) = ""
                End If
                glbdatos(3, 1) = ingreso_total
                glbdatos(4, 1) = "0"
                glbdatos(5, 1) = Mid(strtxtaux, 1, 60)
                glbdatos(6, 1) = ""

                ' glbfilas is raised after each row, ending at 3 for case A.
                glbfilas = 1


                'CONDICION 3 EGRESO HONORARIO (egreso honorarios)
                'cuenta gasto honorarios
                glbdatos(0, 2) = "3"
                glbdatos(1, 2) = txtiva_retenido
                glbdatos(2, 2) = txtaux
                glbdatos(3, 2) = egreso_honorarios
                glbdatos(4, 2) = "0"
                glbdatos(5, 2) = Mid(strtxtaux, 1, 60)
                glbdatos(6, 2) = txtcencos
                glbfilas = 2


                'CONDICION 4 RETENCIONES (egreso honorarios)
                glbdatos(0, 3) = "4"
                glbdatos(1, 3) = gstrretencion_pagar
                glbdatos(2, 3) = txtaux
                glbdatos(4, 3) = egreso_honorarios
                glbdatos(3, 3) = "0"
                glbdatos(5, 3) = Mid(strtxtaux, 1, 60)
                glbdatos(6, 3) = txtcencos
                glbfilas = 3

            Else
                'CASO B
                total = ingreso_total

                'CONDICION 1 INGRESO HONORARIO (total)
                'cuenta ingreso 
                glbdatos(0, 0) = "1"
                glbdatos(1, 0) = txtneto
                glbdatos(2, 0) = txtiva
                glbdatos(3, 0) = "0"
                glbdatos(4, 0) = ingreso_total
                glbdatos(5, 0) = Mid(strtxtaux, 1, 60)
                If valida_centro_cc(linea_dato(17)) Then
                    glbdatos(6, 0) = linea_dato(17)
                Else
                    strtxtaux = "Centro costo invalido"
                    GoTo L1
                End If

                'CONDICION 2 RETENIDO (egreso_retencion)
                'cuenta retenido
                glbdatos(0, 1) = "2"
                ' Case B balances only when field 11 plus field 12 equals field 9. For example,
                ' 1000000 against 100000 and 900000 balances.
                glbdatos(1, 1) = gstrretencion_cobrar
                glbdatos(2, 1) = txtaux
                glbdatos(4, 1) = "0"
                glbdatos(3, 1) = egreso_retencion
                glbdatos(5, 1) = Mid(strtxtaux, 1, 60)
                glbdatos(6, 1) = txtcencos
                glbfilas = 1


                'CONDICION 3 HOnorario por cobrar (egreso_total)
                'cuenta deudores por honorarios (HOnorarios por cobrar - CLIENTES)
                glbdatos(0, 2) = "3"
                glbdatos(1, 2) = gstrhonorario_cobrar
                If gstrhonorario_cobrar_req = "1" Then
                    'Si requiere auxiliar
                    ing_hon_rut = ObtenerAuxiliarPorRut(linea_dato(7), linea_dato(8))
                    glbdatos(2, 2) = ing_hon_rut
                Else
                    glbdatos(2, 2) = ""
                End If
                glbdatos(3, 2) = egreso_total
                glbdatos(4, 2) = "0"
                glbdatos(5, 2) = Mid(strtxtaux, 1, 60)
                glbdatos(6, 2) = ""
                ' Case B ends with rows 0 to 2.
                glbfilas = 2
            End If


        End If

        txtcto1 = "0"
        ' The voucher total is the computed total. Here the document reference comes from field 5,
        ' not field 3 as in procesa_linea_honorario.
        p_Procesar(strfecha, "005", txtcto1, strtxtaux, linea_dato(5), gstrrut, linea_dato(0), total, strlibro, "B", gstrnombre, 0, 0, "", "", "0", "", 0)
        Console.WriteLine("ok")
        Exit Sub
L1:
        MsgBox("5.1) linea " & linea.ToString & " " & If(Err.Number = 0, strtxtaux, Err.Description), vbCritical, "Mensaje")

    End Sub

    ''' <summary>
    ''' Returns True only when every check passes. It stops at the first failure, showing one
    ''' message and logging it with actualiza_detalle_error.
    ''' </summary>
    Private Function valida_linea(ByVal strlinea As String) As Boolean

        Dim linea_dato() As String
        Dim lngrut As String

        valida_linea = False
        linea_dato = Split(strlinea, ";")
        ' lngrut holds formato_fecha of field 6. After trimming, it must be exactly 10 characters
        ' long.
        lngrut = formato_fecha(linea_dato(6))


        Dim dato As String
        Dim largo As Integer
        dato = Trim(lngrut)
        largo = Len(dato)

        ' An empty field 1 returns False without any message.
        If Len(linea_dato(1)) = 0 Then
            Exit Function
        End If

        'fecha 
        If Len(lngrut) = 0 Or largo <> 10 Then
            'mensaje de error
            txtmensaje_aux = " a) Fecha " & lngrut & "no valida en correlativo " & linea_dato(0)
            txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
            MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
            actualiza_detalle_error("b) Fecha " & lngrut & "no valida en correlativo " & linea_dato(0))
            Exit Function
        End If

        If Len(linea_dato(3)) = 0 Then
            'mensaje de error
            txtmensaje_aux = "Rut no valida en correlativo " & linea_dato(0)
            txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
            MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
            actualiza_detalle_error("Rut no valida en correlativo " & linea_dato(0))
            Exit Function
        End If

        ' Sets the values that the procesa methods pass on to p_Procesar.
        gstrrut = Trim(linea_dato(3))
        gstrnombre = linea_dato(4)

        Call valrut(linea_dato(1))
        ' Checked after valrut, so a field 3 holding only blanks fails here.
        If Len(gstrrut) = 0 Then
            'mensaje de error
            txtmensaje_aux = "Rut no valida en correlativo " & linea_dato(0)
            txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
            MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
            actualiza_detalle_error("Rut no valida en correlativo " & linea_dato(0))
            Exit Function
        End If
        If Len(Trim(linea_dato(5))) = 0 Then
            'mensaje de error 
            txtmensaje_aux = "Nro documento no valida en correlativo " & linea_dato(0)
            txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
            MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
            actualiza_detalle_error("Nro documento no valida en correlativo " & linea_dato(0))
            Exit Function
        End If

        ' This writes only to the local array. It lets a line with field 12 pass the IVA check
        ' below, and the processing methods split the raw line again.
        If Len(Trim(linea_dato(11))) = 0 And linea_dato(0) <> "" Then
            If Len(Trim(linea_dato(12))) > 0 Then
                linea_dato(11) = "0"
            End If
        End If
        ' And evaluates every operand, so the line needs at least 18 fields. This function has no
        ' error handler, so a shorter line throws to the caller.
        If Len(Trim(linea_dato(11))) = 0 And Len(Trim(linea_dato(10))) = 0 And linea_dato(0) <> "" And Len(Trim(linea_dato(17))) = 0 Then
            'mensaje de error 
            txtmensaje_aux = "IVA no valida en correlativo " & linea_dato(0)
            txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
            MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
            actualiza_detalle_error("IVA no valida en correlativo " & linea_dato(0))
            Exit Function
        End If

        If Len(Trim(linea_dato(14))) = 0 And cmblibro = "COMPRAS" Then
            'mensaje de error 
            txtmensaje_aux = "TOTAL no valida en correlativo " & linea_dato(0)
            txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
            MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
            actualiza_detalle_error("TOTAL no valida en correlativo " & linea_dato(0))
            Exit Function
        End If

        If Len(Trim(linea_dato(9))) = 0 And Len(Trim(linea_dato(10))) = 0 And cmblibro = "COMPRAS" Then
            'mensaje de error 
            txtmensaje_aux = "NETO Y EXENTO no validos en correlativo " & linea_dato(0)
            txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
            MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
            actualiza_detalle_error("NETO Y EXENTO no validos en correlativo " & linea_dato(0))
            Exit Function
        End If


        If Len(Trim(linea_dato(13))) = 0 And cmblibro = "VENTAS" Then
            'mensaje de error 
            txtmensaje_aux = "TOTAL no valida en correlativo " & linea_dato(0)
            txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
            MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
            actualiza_detalle_error("TOTAL no valida en correlativo " & linea_dato(0))
            Exit Function
        End If


        ' A purchases line needs an account in field 27. If it is blank, cuenta_detalle fills it,
        ' but only when conexion_access_disponible returns True.
        If cmblibro = "COMPRAS" Then
            If Len(Trim(linea_dato(27))) = 0 Then
                If conexion_access_disponible() AndAlso Not String.IsNullOrWhiteSpace(cuenta_detalle) Then
                    linea_dato(27) = cuenta_detalle
                Else
                    'mensaje de error 
                    txtmensaje_aux = "CUENTA no valida en correlativo " & linea_dato(0)
                    txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
                    MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
                    actualiza_detalle_error("CUENTA no valida en correlativo " & linea_dato(0))
                    Exit Function
                End If
            End If
        Else

            Dim lngupper As Integer
            lngupper = UBound(linea_dato)
            ' For other books, the account check runs only on lines with 49 or more fields. It
            ' requires field 43 or cuenta_detalle when field 48 is blank on a sales line.
            If lngupper >= 48 Then
                'VENTAS
                If cmblibro = "VENTAS" And Len(Trim(linea_dato(48))) = 0 Then
                    If Len(Trim(linea_dato(43))) = 0 AndAlso String.IsNullOrWhiteSpace(cuenta_detalle) Then
                        'mensaje de error 
                        txtmensaje_aux = "CUENTA no valida en correlativo " & linea_dato(0)
                        txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
                        MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
                        actualiza_detalle_error("CUENTA no valida en correlativo =" & linea_dato(0))
                        Exit Function
                    End If
                End If
            End If
        End If
        valida_linea = True
    End Function

    ''' <summary>
    ''' Text that is not numeric becomes 0. Numeric text beyond the Long range still reaches CLng
    ''' and raises an OverflowException. CLng also rounds fractions, e.g. "2,5" in a comma-decimal
    ''' culture gives 2.
    ''' </summary>
    Public Function convertir_long(ByVal dato As String) As Long
        If Not IsNumeric(dato) Then
            dato = "0"
        End If
        convertir_long = CLng(dato)
    End Function

    ''' <summary>
    ''' Returns the input text unchanged when it parses under the current culture with any number
    ''' style, and "0" otherwise. The caller gets the original separators and symbols back, not a
    ''' normalised number; "abc" gives "0".
    ''' </summary>
    Public Function ConvertirANumero(texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return "0"

        Dim estilo As Globalization.NumberStyles = Globalization.NumberStyles.Any

        ' Detecta el formato de la cultura actual, incluyendo puntos, comas y símbolos
        Dim cultura As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture

        Dim resultado As Double
        If Double.TryParse(texto, estilo, cultura, resultado) Then
            Return texto
        End If
        Return "0"
    End Function

End Class
