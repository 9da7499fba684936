' Imports one period's sales, purchase or fee book from the staged rows in
' importador_excel_detalle into accounting vouchers. cmdImportar_Click copies its parameters into
' class-level fields that the other helpers read, opens the SQL Server connection and the optional
' OLE DB one, and loads caches, configured accounts and tax rows. It then walks the detail rows in
' nro order and sends each semicolon-separated line to the validator and processor for its book
' type. Rows that succeed are queued and committed in batches through confirmar_lote_comprobantes.
' A row that fails has its own SQL discarded, and the rows queued before it are committed.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class ImportadorSIIWEB

    ''' <summary>
    ''' Runs one whole import and returns mensaje_de_proceso on both the normal path and the error
    ''' path. Progress is reported through AvanceImportacion as counts of rows done, the total and
    ''' rows with errors.
    ''' </summary>
    Function cmdImportar_Click(ByVal strid_importador As String, ByVal ruta_log As String, ByVal strempresa As String, ByVal libro As String, ByVal numero As String, ByVal conexion As String, ByVal fecha_comp As String, ByVal anio As String, ByVal periodo As String, ByVal conexion_access As String,
                         ByVal cuenta_venta_afecta As String, ByVal cuenta_venta_exenta As String) As String
        ' Any runtime error jumps to ErrPro, which cancels the pending batch and closes both
        ' connections before returning.
        On Error GoTo ErrPro

        Dim i As Int32
        Dim numero_linea As Int32
        Dim strlinea As String
        Dim laxml As Xml
        Dim strsql As String

        Dim libro_archivo As String

        Dim fecha As String

        Dim strarreglo_linea() As String
        Dim lote_actual As Int32
        Dim lote_fallido_actual As Boolean
        Dim comandos_sql_antes_linea As Int32
        Dim max_comandos_por_lote As Int32
        Dim total_detalles_import As Int32
        Dim detalles_ok_import As Int32
        Dim detalles_error_import As Int32
        Dim ids_lote_comprobantes As List(Of String())

        ' These class fields are the state shared with every helper called below, so they must be
        ' assigned before any of those helpers runs.
        global_libro = libro
        id_importador = strid_importador
        txtanio = anio
        txtperiodo = periodo
        txtnumero = numero
        cmblibro = libro
        cmbbase = strempresa

        empresa = strempresa

        ' conta_ter becomes "S" when the raw connection string contains "drasario_ter", compared
        ' without regard to case, and "N" otherwise.
        strconexion = NormalizarCadenaConexionSqlServer(conexion)
        If InStr(1, nulo(conexion), "drasario_ter", CompareMethod.Text) > 0 Then
            conta_ter = "S"
        Else
            conta_ter = "N"
        End If

        txtfecha = fecha_comp
        cuenta_venta_afecta_local = cuenta_venta_afecta
        cuenta_venta_exenta_local = cuenta_venta_exenta

        Me.Conexion = New SqlConnection(strconexion)
        Me.Conexion.Open()
        ' Any OLE DB connection left from an earlier run is closed first. When conexion_access is
        ' blank, db_access stays Nothing.
        cerrar_conexion_access()
        If Not String.IsNullOrWhiteSpace(conexion_access) Then
            db_access = New OleDbConnection(conexion_access)
            db_access.Open()
        Else
            db_access = Nothing
        End If

        ' The caches are cleared before they are reloaded, so lookups start from the current
        ' company's data.
        limpiar_cache_importacion()
        cargar_cache_auxiliares_empresa()
        cargar_cache_signo_impuestos()
        cargar_cache_centros_costo()

        'agarra impuestos 
        leer_configuracion_libros()
        datos_libros(id_importador)

        ' At this point cmblibro still holds the raw book name, so leer_impuestos loads tax rows
        ' only when it is exactly "COMPRAS" or "VENTAS"; BOLETA and RETENCION books load none.
        leer_impuestos()

        numlineas = num_detalle_factura()
        ' The extra filters apply only when an OLE DB connection is available. They keep rows not
        ' yet uploaded (subida empty, null or "R") that carry an account. For COMPRAS a row must
        ' also have an auxiliary, unless its account is not a ctmcentros center whose req_auxiliar
        ' is set to something other than "0" or "N". VENTAS rows need both cuenta and cuenta2.
        strsql = "select * from importador_excel_detalle "
        strsql = strsql & " where   id_importador = " & id_importador
        If conexion_access_disponible() Then
            strsql &= " AND ([subida] IS NULL OR [subida]='' OR [subida]='R')"
            If cmblibro = "COMPRAS" Or cmblibro = "RETENCION" Then
                strsql &= " AND [cuenta] IS NOT NULL AND Trim([cuenta])<>''"
                If cmblibro = "COMPRAS" Then
                    strsql &= " AND (([auxiliar] IS NOT NULL AND Trim([auxiliar])<>'') OR NOT EXISTS "
                    strsql &= "(SELECT centro FROM ctmcentros WHERE ctmcentros.empresa = importador_excel_detalle.empresa "
                    strsql &= "AND ctmcentros.centro = importador_excel_detalle.cuenta "
                    strsql &= "AND ctmcentros.req_auxiliar IS NOT NULL AND Trim(ctmcentros.req_auxiliar)<>'' "
                    strsql &= "AND Trim(ctmcentros.req_auxiliar)<>'0' AND UCase(Trim(ctmcentros.req_auxiliar))<>'N'))"
                End If
            ElseIf global_libro = "VENTAS" Then
                strsql &= " AND [cuenta] IS NOT NULL AND Trim([cuenta])<>''"
                strsql &= " AND [cuenta2] IS NOT NULL AND Trim([cuenta2])<>''"
            End If
        End If
        ' Rows are processed in nro order, which also fixes numero_linea and the line number shown
        ' in error messages.
        strsql &= "   order by nro "
        laxml = query_importador(strsql)

        fecha = Global_strfecha
        libro_archivo = Global_strlibro
        ' Both of these are overwritten from fields 13 and 17 of each COMPRAS line before
        ' procesa_linea_compra runs.
        strcodigo_no_recuperable = ""
        striva_uso_comun = "0"

        verificar_campo_iva_uso_comun()

        ' These book aliases are mapped onto the names the processing branches test. BOLETA and
        ' PAGO_ELEC variants take the VENTAS path, while global_libro keeps the original name for
        ' the account override below.
        If cmblibro = "RETENCION" Then
            cmblibro = "RETENCIONES"
        End If

        If cmblibro = "BOLETAS" Or cmblibro = "BOLETA" Then
            cmblibro = "VENTAS"
        End If

        If cmblibro = "PAGO_ELECT" Or cmblibro = "PAGO_ELEC" Then
            cmblibro = "VENTAS"
        End If

        CargarCacheComprobantesPeriodo()

        'contador de comprobantes procesados, por cada uno se va creando las lineas
        Dim bolseta As Boolean = False
        ' total_detalles_import counts every staged row, while the ok and error counts start from
        ' the marks left by earlier runs, so a progress report is correct on a re-run.
        ' ObtenerTamanoLoteImportacion derives the batch size from the total.
        lote_actual = 0
        ids_lote_comprobantes = New List(Of String())()
        comandos_sql_antes_linea = 0
        total_detalles_import = ContarDetallesPorCondicion("nro IS NOT NULL")
        max_comandos_por_lote = ObtenerTamanoLoteImportacion(total_detalles_import)
        detalles_ok_import = ContarDetallesPorCondicion("subida='S'")
        detalles_error_import = ContarDetallesPorCondicion("[error]='S'")
        RaiseEvent AvanceImportacion(Me, New ImportadorProgresoEventArgs(detalles_ok_import, total_detalles_import, detalles_error_import))
        For i = 0 To laxml.count - 1
            numero_linea += 1
            linea = numero_linea
            ' The five column fragments are joined back into one line. The 30 appended semicolons
            ' guarantee at least 31 fields, so fixed indexes such as 13 and 17 stay in range: for
            ' example, "5;abc" splits into 32 fields.
            strlinea = laxml.get("linea", i) & laxml.get("linea2", i) & laxml.get("linea3", i)
            strlinea = strlinea & laxml.get("linea4", i) & laxml.get("linea5", i)
            strlinea += ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"
            id_importador_detalle = laxml.get("id_importador_detalle", i)
            ' A row marked "R" is a reprocess. Its compact voucher date, document type and number
            ' are kept in datosReprocesoDetalleActual for the helpers that rebuild it.
            reprocesoDetalleActual = String.Equals(nulo(laxml.get("subida", i)).Trim(), "R", StringComparison.OrdinalIgnoreCase)
            datosReprocesoDetalleActual = Nothing
            If reprocesoDetalleActual Then
                datosReprocesoDetalleActual = New String() {
                    ObtenerFechaCompactaReproceso(laxml.get("f_comp", i)),
                    nulo(laxml.get("documento", i)).Trim(),
                    nulo(laxml.get("num_docum", i)).Trim()
                }
            End If
            ' A row already marked with error='S' is not counted again as a new error, and it is
            ' flagged "S" in its batch entry.
            lote_fallido_actual = String.Equals(nulo(laxml.get("error", i)).Trim(), "S", StringComparison.OrdinalIgnoreCase)
            global_strlinea = strlinea
            strarreglo_linea = Split(strlinea, ";")
            maximo_arreglo = strarreglo_linea.Length

            ' Rows with an empty first field are skipped here. These are the tax rows that
            ' leer_impuestos reads into glbimpuestos.
            If strarreglo_linea(0) <> "" Then
                cuenta_detalle = nulo(laxml.get("cuenta", i)).Trim()
                cuenta2_detalle = nulo(laxml.get("cuenta2", i)).Trim()
                auxiliar_detalle = nulo(laxml.get("auxiliar", i)).Trim()
                centro_costo_detalle = nulo(laxml.get("centro_costo", i)).Trim()

                ' For receipt and electronic-payment books, the accounts given to the import
                ' replace the per-row accounts: cuenta receives the taxable sales account and
                ' cuenta2 the exempt one.
                If global_libro = "BOLETA" Or global_libro = "BOLETAS" Or global_libro = "PAGO_ELEC" Or global_libro = "PAGO_ELECT" Then
                    cuenta_detalle = nulo(cuenta_venta_afecta_local).Trim
                    cuenta2_detalle = nulo(cuenta_venta_exenta_local).Trim
                End If

                If cmblibro = "RETENCIONES" Then
                    ' Fee lines are reshaped into the 15-field layout that valida_linea_hon and
                    ' procesa_linea_honorario index into.
                    strlinea = AdaptarLineaHonorariosActual(strlinea, cuenta_detalle, centro_costo_detalle)
                    strarreglo_linea = Split(strlinea, ";")
                    global_strlinea = strlinea
                End If

                ' The processors set these outputs. They are reset here so a row never inherits
                ' the previous row's result or voucher keys.
                resultado_linea_ok = False
                f_comp_detalle_procesado = ""
                documento_detalle_procesado = ""
                num_docum_detalle_procesado = ""
                iniciar_lote()
                ' The command count is recorded before this row adds any SQL, so that
                ' DescartarSqlDesde can drop only this row's commands if it fails.
                comandos_sql_antes_linea = If(comandosSqlLote Is Nothing, 0, comandosSqlLote.Count)

                ' Reprocesa los comprobantes y los elimina para re-ingresarlos
                If nulo(laxml.get("subida", i)).Trim().ToUpperInvariant() = "R" Then
                    ' A reprocessed row first deletes its existing voucher, inside the same batch
                    ' as its re-insertion, so the delete is discarded or committed together with
                    ' the new voucher.
                    EliminarComprobanteReproceso(laxml.get("subsistema", i), laxml.get("f_comp", i), laxml.get("documento", i), laxml.get("num_docum", i))
                End If

                If numero_linea > 0 Then
                    glbCorrelativo = strarreglo_linea(0)

                    If cmblibro = "RETENCIONES" Then

                        If valida_linea_hon(strlinea) Then
                            procesa_linea_honorario(fecha, strlinea, UCase(libro_archivo))
                        End If

                    Else
                        If cmblibro = "ING.RETEN." Then
                            If valida_linea_hon_ing(strlinea) Then
                                procesa_linea_ing_honorario(fecha, strlinea, UCase(libro_archivo))
                            End If
                        Else
                            If valida_linea(strlinea) Then
                                If libro_archivo = "BOLETAS" Or libro_archivo = "BOLETA" Then
                                    libro_archivo = "VENTAS"
                                End If

                                If libro_archivo = "PAGO_ELECT" Or libro_archivo = "PAGO_ELEC" Then
                                    libro_archivo = "VENTAS"
                                End If
                                ' After the same alias mapping, the book named in the file must
                                ' match the selected book. On a mismatch the pending batch is
                                ' cancelled, any uncommitted queued rows are dropped, and the loop
                                ' ends.
                                If UCase(libro_archivo) = UCase(cmblibro) Then
                                    If cmblibro = "VENTAS" Then
                                        procesa_linea_venta(fecha, strlinea, UCase(libro_archivo)) 'procesa el detalle del libro
                                    ElseIf cmblibro = "COMPRAS" Then
                                        ' For purchases, field 13 (strcodigo_no_recuperable) and
                                        ' field 17 (striva_uso_comun) are copied into shared
                                        ' fields read by procesa_linea_compra.
                                        strcodigo_no_recuperable = strarreglo_linea(13)
                                        striva_uso_comun = strarreglo_linea(17)
                                        procesa_linea_compra(fecha, strlinea, UCase(libro_archivo)) 'procesa el detalle del libro
                                    End If

                                Else
                                    MsgBox("Libro seleccionado y libro de archivo son diferentes", 16, "Mensaje")
                                    bolseta = True
                                    cancelar_lote()
                                    ids_lote_comprobantes.Clear()
                                    lote_actual = 0
                                    RaiseEvent AvanceImportacion(Me, New ImportadorProgresoEventArgs(detalles_ok_import, total_detalles_import, detalles_error_import))
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                End If

                If resultado_linea_ok Then
                    ' Each queued entry holds the row id, "01", the processed voucher date,
                    ' document type and number, and the earlier-error flag, for
                    ' confirmar_lote_comprobantes to mark.
                    ids_lote_comprobantes.Add(New String() {
                        id_importador_detalle,
                        "01",
                        f_comp_detalle_procesado,
                        documento_detalle_procesado,
                        num_docum_detalle_procesado,
                        If(lote_fallido_actual, "S", "N")
                    })
                Else
                    ' On failure this row's SQL is dropped. Rows queued earlier are committed so
                    ' their work is kept, or an empty batch is cancelled. bolseta then suppresses
                    ' the final success message.
                    DescartarSqlDesde(comandos_sql_antes_linea)
                    If ids_lote_comprobantes.Count > 0 Then
                        confirmar_lote_comprobantes(ids_lote_comprobantes, detalles_ok_import, detalles_error_import, total_detalles_import, numero_linea)
                    Else
                        cancelar_lote()
                    End If
                    lote_actual = 0
                    If Not lote_fallido_actual Then
                        detalles_error_import += 1
                    End If
                    bolseta = True
                    RaiseEvent AvanceImportacion(Me, New ImportadorProgresoEventArgs(detalles_ok_import, total_detalles_import, detalles_error_import))
                    Continue For
                End If

                ' A batch is committed after every max_comandos_por_lote successful rows: with a
                ' size of 50, commits happen after rows 50, 100 and so on.
                lote_actual += 1
                If lote_actual >= max_comandos_por_lote Then
                    confirmar_lote_comprobantes(ids_lote_comprobantes, detalles_ok_import, detalles_error_import, total_detalles_import, numero_linea)
                    lote_actual = 0
                End If
            End If
        Next

        ' The remaining queued rows, or a transaction still open, are committed after the loop.
        If lote_actual > 0 OrElse Not currentTransaction Is Nothing Then
            confirmar_lote_comprobantes(ids_lote_comprobantes, detalles_ok_import, detalles_error_import, total_detalles_import, numero_linea)
        End If

        actualiza_marca_procesado()

        If Not bolseta Then
            MsgBox("Libro Importado", 64, "Mensaje")
        End If
        cmdImportar_Click = mensaje_de_proceso
        Me.Conexion.Close()
        cerrar_conexion_access()
        Exit Function

ErrPro:
        cancelar_lote()
        MsgBox("3.1) linea " & linea.ToString & " " & Err.Description, 16, "Mensaje")
        cmdImportar_Click = mensaje_de_proceso
        Me.Conexion.Close()
        cerrar_conexion_access()
        Exit Function
    End Function

    ''' <summary>
    ''' Reads the company's ctmconfigu row for its latest year and copies each account column into
    ''' its gstr field, using "" when the column is null. For the invoice, fee and receivable
    ''' accounts it also stores whether the account requires an auxiliary, and those _req fields are
    ''' assigned only when the account is present.
    ''' </summary>
    Private Sub leer_configuracion_libros()
        On Error GoTo ErrPro
        Dim laxml As Xml
        Dim strsql As String
        ' empresa is concatenated without quotes, so it is compared as a numeric value. Set
        ' dateformat ymd fixes how date literals in the batch are parsed.
        strsql = "Set dateformat ymd;Select * from ctmconfigu where empresa=" & empresa
        strsql = strsql & " And anio In(Select max(anio) from ctmconfigu where empresa=" & empresa & " )"
        laxml = Query(strsql, Conexion, Nothing)
        If Not IsNull(laxml.get("factura_cobrar")) Then
            gstrfactura_cobrar = laxml.get("factura_cobrar")
            gstrfactura_cobrar_req = cuenta_req_aux(gstrfactura_cobrar)
        Else
            gstrfactura_cobrar = ""
        End If
        If Not IsNull(laxml.get("boleta_cobrar")) Then
            gstrboleta_cobrar = laxml.get("boleta_cobrar")
        Else
            gstrboleta_cobrar = ""
        End If
        If Not IsNull(laxml.get("factura_pagar")) Then
            gstrfactura_pagar = laxml.get("factura_pagar")
            gstrfactura_pagar_req = cuenta_req_aux(gstrfactura_pagar)
        Else
            gstrfactura_pagar = ""
        End If
        If Not IsNull(laxml.get("boleta_pagar")) Then
            gstrboleta_pagar = laxml.get("boleta_pagar")
        Else
            gstrboleta_pagar = ""
        End If
        If Not IsNull(laxml.get("iva")) Then
            gstriva = laxml.get("iva")
        Else
            gstriva = ""
        End If
        If Not IsNull(laxml.get("otros_impuestos")) Then
            gstrotros_impuestos = laxml.get("otros_impuestos")
        Else
            gstrotros_impuestos = ""
        End If
        If Not IsNull(laxml.get("iva_compra")) Then
            gstriva_compra = laxml.get("iva_compra")
        Else
            gstriva_compra = ""
        End If
        If Not IsNull(laxml.get("otros_impuestos_compra")) Then
            gstrotros_impuestos_compra = laxml.get("otros_impuestos_compra")
        Else
            gstrotros_impuestos_compra = ""
        End If
        If Not IsNull(laxml.get("honorarios_pagar")) Then
            gstrhonorarios_pagar = laxml.get("honorarios_pagar")
            gstrhonorarios_pagar_req = cuenta_req_aux(gstrhonorarios_pagar)
        Else
            gstrhonorarios_pagar = ""
        End If
        If Not IsNull(laxml.get("retencion_seg_cat")) Then
            gstrretencion_seg_cat = laxml.get("retencion_seg_cat")
        Else
            gstrretencion_seg_cat = ""
        End If
        If Not IsNull(laxml.get("honorario_cobrar")) Then
            gstrhonorario_cobrar = laxml.get("honorario_cobrar")
            gstrhonorario_cobrar_req = cuenta_req_aux(gstrhonorario_cobrar)
        Else
            gstrhonorario_cobrar = ""
        End If
        If Not IsNull(laxml.get("retencion_cobrar")) Then
            gstrretencion_cobrar = laxml.get("retencion_cobrar")
        Else
            gstrretencion_cobrar = ""
        End If
        If Not IsNull(laxml.get("retencion_pagar")) Then
            gstrretencion_pagar = laxml.get("retencion_pagar")
        Else
            gstrretencion_pagar = ""
        End If
        Exit Sub

ErrPro:
        MsgBox("4.1) linea " & linea.ToString & " " & Err.Description, 16, "Mensaje")
    End Sub

    ''' <summary>
    ''' Collects the tax rows, those with an empty first field, into glbimpuestos columns 0 to 4,
    ''' starting again from index 0. A COMPRAS row needs fields 1, 5 and 25 and supplies fields 1,
    ''' 5, 24, 25 and 26. A VENTAS row needs fields 1, 5 and 41 and supplies fields 1, 5, 40, 41 and
    ''' 42.
    ''' </summary>
    Sub leer_impuestos()
        Dim i As Int32
        Dim laxml As Xml
        Dim linea As String
        Dim strsql As String
        Dim strfecha As String
        Dim Libro As String

        Dim strarreglo_linea() As String
        Dim lote_no_procesa As Boolean
        Dim lote_actual As Int32

        lote_no_procesa = False
        numlineas = num_detalle_factura()

        strsql = "Select * from importador_excel_detalle where id_importador = " & id_importador & " order by id_importador_detalle"
        laxml = query_importador(strsql)
        strfecha = Global_strfecha
        Libro = Global_strlibro

        On Error GoTo ErrPro
        lote_no_procesa = False
        glbidimpuesto = 0
        For i = 0 To laxml.count - 1
            lote_actual += 1
            linea = laxml.get("linea", i) & laxml.get("linea2", i) & laxml.get("linea3", i)
            linea = linea & laxml.get("linea4", i) & laxml.get("linea5", i)
            ' These lines carry no semicolon padding, so the UBound checks below keep the fixed
            ' indexes in range.
            strarreglo_linea = Split(linea, ";")

            If lote_actual > 0 Then
                If cmblibro = "COMPRAS" Then
                    If UBound(strarreglo_linea) >= 26 AndAlso (strarreglo_linea(0) = "" And strarreglo_linea(1) <> "" And strarreglo_linea(5) <> "" And strarreglo_linea(25) <> "") Then
                        glbimpuestos(0, glbidimpuesto) = strarreglo_linea(1)
                        glbimpuestos(1, glbidimpuesto) = strarreglo_linea(5)
                        glbimpuestos(2, glbidimpuesto) = strarreglo_linea(24)
                        glbimpuestos(3, glbidimpuesto) = strarreglo_linea(25)
                        glbimpuestos(4, glbidimpuesto) = strarreglo_linea(26)
                        glbidimpuesto = glbidimpuesto + 1
                    End If
                End If
                If cmblibro = "VENTAS" Then
                    If UBound(strarreglo_linea) >= 42 AndAlso (strarreglo_linea(0) = "" And strarreglo_linea(1) <> "" And strarreglo_linea(5) <> "" And strarreglo_linea(41) <> "") Then
                        glbimpuestos(0, glbidimpuesto) = strarreglo_linea(1)
                        glbimpuestos(1, glbidimpuesto) = strarreglo_linea(5)
                        glbimpuestos(2, glbidimpuesto) = strarreglo_linea(40)
                        glbimpuestos(3, glbidimpuesto) = strarreglo_linea(41)
                        glbimpuestos(4, glbidimpuesto) = strarreglo_linea(42)

                        glbidimpuesto = glbidimpuesto + 1
                    End If
                End If
            End If
        Next i
        Exit Sub

ErrPro:
        MsgBox(Err.Description, 16, "Mensaje")

    End Sub

    ''' <summary>
    ''' Validates a fee line and leaves gstrrut and gstrnombre set for procesa_linea_honorario. A
    ''' line with an empty first field returns False without any message. Every other rejection
    ''' appends its text to txtmensaje and shows it in a message box.
    ''' </summary>
    Private Function valida_linea_hon(ByVal strlinea As String) As Boolean
        Dim strarreglo() As String

        valida_linea_hon = False
        strarreglo = Split(strlinea, ";")

        Dim strVocales As String = Trim(strarreglo(8))

        If Len(strarreglo(0)) = 0 Then
        ElseIf Len(strarreglo(3)) = 0 Or Len(Trim(strarreglo(3))) <> 10 Then
            txtmensaje_aux = "Fecha no valida en honorarios en correlativo " & strarreglo(1)
            txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
            MsgBox(txtmensaje_aux, 16, "Mensaje")
        Else
            gstrrut = Trim(strarreglo(1))
            gstrnombre = strarreglo(2)
            valrut(strarreglo(1))
            ' The check relies on gstrrut after valrut runs. An empty result rejects the line
            ' unless the raw field was empty or "0-0". Those two cases instead receive the generic
            ' RUT "66.666.666-6".
            If Len(gstrrut) = 0 And strarreglo(1) <> "" And strarreglo(1) <> "0-0" Then
                txtmensaje_aux = "Rut no valida en correlativo " & strarreglo(1)
                txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
                MsgBox(txtmensaje_aux, 16, "Mensaje")

            Else
                If gstrrut = "" Or gstrrut = "0-0" Then
                    gstrrut = "66.666.666-6"
                End If

                ' The gross amount in field 7 and the account in field 10 are required.
                If Len(Trim(strarreglo(7))) = 0 Then
                    txtmensaje_aux = "Bruto no valida en correlativo " & strarreglo(1)
                    txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
                    MsgBox(txtmensaje_aux, 16, "Mensaje")

                ElseIf Len(Trim(strarreglo(10))) = 0 Then
                    txtmensaje_aux = "CUENTA no valida en correlativo--> " & strarreglo(1)
                    txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
                    MsgBox(txtmensaje_aux, 16, "Mensaje")
                Else
                    valida_linea_hon = True
                End If

            End If
        End If
    End Function

    ''' <summary>
    ''' Rewrites a fee line into the 15-field layout. The line is returned unchanged when it has
    ''' fewer than 10 fields, when field 4 is not a d/M/yyyy date (dashes are accepted), or when
    ''' field 3 already parses as such a date. Otherwise fields 1 and 2 are joined with a dash,
    ''' fields 5 and 6 move to 7 and 8, and the given account and cost center go to 10 and 12. Unset
    ''' slots become empty fields.
    ''' </summary>
    Private Function AdaptarLineaHonorariosActual(ByVal strlinea As String, ByVal cuentaAsignada As String, ByVal centroCostoAsignado As String) As String
        Dim strarreglo() As String
        Dim salida(14) As String
        Dim fechaEmision As Date
        Dim fechaPago As Date
        Dim fechaEmisionTexto As String
        Dim fechaPagoTexto As String

        strarreglo = Split(strlinea, ";")
        If strarreglo.Length < 10 Then
            Return strlinea
        End If

        fechaEmisionTexto = Trim(strarreglo(4)).Replace("-", "/")
        If Not Date.TryParseExact(fechaEmisionTexto, New String() {"dd/MM/yyyy", "d/M/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fechaEmision) Then
            Return strlinea
        End If

        fechaPagoTexto = Trim(strarreglo(3))
        If Date.TryParseExact(fechaPagoTexto, New String() {"dd/MM/yyyy", "d/M/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fechaPago) Then
            Return strlinea
        End If

        salida(0) = Trim(strarreglo(0))
        salida(1) = Trim(strarreglo(1)) & "-" & Trim(strarreglo(2))
        salida(2) = strarreglo(3)
        ' The emission date is written as dd/MM/yyyy, which is always 10 characters and so passes
        ' valida_linea_hon's length check on field 3.
        salida(3) = fechaEmision.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        salida(7) = Trim(strarreglo(5))
        salida(8) = Trim(strarreglo(6))
        salida(10) = Trim(cuentaAsignada)
        salida(12) = Trim(centroCostoAsignado)

        Return String.Join(";", salida)
    End Function

    ''' <summary>
    ''' Validates an incoming-fee line in its own layout: boleta number in field 0, date in field 5,
    ''' RUT in field 7, name in field 8, gross in field 9 and amounts in fields 10 to 12. Unlike fee
    ''' lines, an empty RUT here is never replaced by a generic one.
    ''' </summary>
    Private Function valida_linea_hon_ing(ByVal strlinea As String) As Boolean
        Dim strarreglo() As String

        valida_linea_hon_ing = False
        strarreglo = Split(strlinea, ";")

        If Len(strarreglo(0)) = 0 Then
        ElseIf Len(strarreglo(5)) = 0 Or Len(Trim(strarreglo(5))) <> 10 Then
            txtmensaje_aux = "Fecha no valida en honorarios en boleta " & strarreglo(0)
            txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
            MsgBox(txtmensaje_aux, 16, "Mensaje")
        Else
            gstrrut = Trim(strarreglo(7))
            gstrnombre = strarreglo(8)
            valrut(strarreglo(7))
            If Len(gstrrut) = 0 Then
                txtmensaje_aux = "Rut no valida en boleta " & strarreglo(0)
                txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
                MsgBox(txtmensaje_aux, 16, "Mensaje")

            Else
                If Len(Trim(strarreglo(9))) = 0 Then
                    txtmensaje_aux = "Bruto no valida en boleta " & strarreglo(0)
                    txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
                    MsgBox(txtmensaje_aux, 16, "Mensaje")

                ElseIf Len(Trim(strarreglo(10))) = 0 Or Len(Trim(strarreglo(11))) = 0 Or Len(Trim(strarreglo(12))) = 0 Then
                    txtmensaje_aux = "RETENIDO Y PAGADO no validos en boleta " & strarreglo(0)
                    txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
                    MsgBox(txtmensaje_aux, 16, "Mensaje")
                ElseIf Len(Trim(strarreglo(13))) = 0 Then
                    txtmensaje_aux = "CUENTA INGRESO no valida en boleta--> " & strarreglo(0)
                    txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
                    MsgBox(txtmensaje_aux, 16, "Mensaje")
                ElseIf Len(Trim(strarreglo(15))) = 0 And Val("0" & Trim(strarreglo(10))) > 0 Then
                    txtmensaje_aux = "CUENTA EGRESO no valida en boleta--> " & strarreglo(0)
                    txtmensaje = txtmensaje & vbNewLine & txtmensaje_aux
                    MsgBox(txtmensaje_aux, 16, "Mensaje")
                Else
                    valida_linea_hon_ing = True
                End If
            End If
        End If
    End Function

End Class
