' Finds or creates supplier auxiliary codes and writes the voucher header for each imported
' document line. ObtenerAuxiliarPorRut looks up an active ctxaux_cod row for a RUT. When there is
' none it inserts one, taking its six-digit code from an in-memory counter, and it caches the
' result per normalised RUT key. p_Procesar first applies the detail overrides to the shared
' glbdatos grid through AplicarAsignacionLocalAlDetalle and checks that the amounts add up to the
' total. It then queues an insert or an update of the ctcComprmm header with AgregarSqlLote and
' hands the rows to f_grabarDetalle. Failures are appended to txtmensaje and passed to
' actualiza_detalle_error, and balance mismatches are logged without a message box.
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class ImportadorSIIWEB
#Region "importacion"


	''' <summary>
	''' Returns the auxiliary code for a RUT, either from the cache, from an existing active row, or
	''' from a newly inserted row. No return type is declared, so it returns Object. After an error
	''' it shows a message and falls off the end, returning Nothing and caching nothing, so the next
	''' call for that RUT queries again.
	''' </summary>
	Private Function ObtenerAuxiliarPorRut(strrut As String, strnombre As String)

		On Error GoTo errores

		Dim vb6RETDATX As Xml
		Dim strSQLx As String
		Dim rut As String
		Dim num_d As String
		Dim dv As String

		' The cache is created through limpiar_cache_importacion when it does not exist yet, and
		' the ContainsKey call below depends on it being there.
		If cacheAuxiliaresPorRut Is Nothing Then
			limpiar_cache_importacion()
		End If

		' NORMALIZO FORMATO DE RUT 
		rut = formato_rut(strrut)
		Dim claveRut As String = ObtenerClaveRutCache(rut)

		' SI EL RUT YA EXISTE EN CACHE, LO RETORNA INMEDIATAMENTE
		If cacheAuxiliaresPorRut.ContainsKey(claveRut) Then
			Return cacheAuxiliaresPorRut(claveRut)
		End If

		' A placeholder only: both branches below replace it, either with a newly allocated code
		' or with the one already stored.
		Dim codigo_auxiliar As String = "000001"

		' Matches both the raw and the formatted RUT, so a row stored in either form is found.
		' When several rows match, the code is read from the first row returned.
		strSQLx = "set dateformat ymd;" &
					"select * from ctxaux_cod a " &
					" where a.activo='1' and rut in('" & EscaparTextoSql(strrut) & "','" & EscaparTextoSql(rut) & "') and empresa=" & empresa

		vb6RETDATX = Query(strSQLx, Conexion, Nothing)

		If vb6RETDATX.count = 0 Then

			' The PS auxiliary type is checked, and created if missing, at most once per instance,
			' guarded by cacheTipoAuxPsInicializado.
			If Not cacheTipoAuxPsInicializado Then
				strSQLx = "set dateformat ymd;" &
						"select * from ctmtipoaux " &
						" where tipo_aux='PS' and empresa= " & empresa

				vb6RETDATX = Query(strSQLx, Conexion, Nothing)

				If vb6RETDATX.count = 0 Then
                       strSQLx = "set dateformat ymd;" &
                                   "insert into ctmtipoaux(tipo_aux, n_tipo_aux,sistema, activo,empresa)values ("
                       strSQLx = strSQLx & " 'PS',"
                       strSQLx = strSQLx & " 'PERSONAS NATURALES Y JURIDICAS',"
                       strSQLx = strSQLx & " '0',"
                       strSQLx = strSQLx & " '1'," & empresa & ")"

					Update(strSQLx, Conexion, Nothing)
				End If

				cacheTipoAuxPsInicializado = True
			End If

               ' OBTENER EL SIGUIENTE AUXILIAR
               If siguienteAuxiliarDisponible <= 0 Then
                   ' The counter is read from the database only while it is zero or less. Later
                   ' calls increment it in memory, so several suppliers created in one run get
                   ' consecutive codes. Example: a stored maximum of 41 gives "000042" now and
                   ' "000043" for the next new RUT.
                   strSQLx = "set dateformat ymd;" &
                           "select isnull(max(auxiliar),0) as max_aux from ctxaux_cod a " &
                           " where empresa=" & empresa
                   vb6RETDATX = Query(strSQLx, Conexion, Nothing)

                   Dim maxAuxActual As Long
                   If vb6RETDATX.count > 0 Then
                       ' IIf evaluates both of its arguments. Val then turns a NULL-free value
                       ' into a number, and CLng makes it whole.
                       maxAuxActual = CLng(Val(IIf(IsNull(vb6RETDATX.get("max_aux")), 0, vb6RETDATX.get("max_aux"))))
                   Else
                       maxAuxActual = 0
                   End If
                   siguienteAuxiliarDisponible = maxAuxActual + 1
               End If

               ' Pads the counter to six digits, so 7 becomes "000007".
               codigo_auxiliar = Format$(siguienteAuxiliarDisponible, "000000")
               siguienteAuxiliarDisponible = siguienteAuxiliarDisponible + 1


			' Verificar si las columnas numrut y dvr existen antes de hacer el insert
			strSQLx = "select count(*) as cantidad_campos from sys.columns where object_id = object_id('ctxaux_cod') and name in ('numrut','dvr')"
			' Counts how many of numrut and dvr exist on the table. Only a count of 2 enables the
			' extended insert.
			vb6RETDATX = Query(strSQLx, Conexion, Nothing)

			Dim existeNumrutDvr As Boolean = False
			If vb6RETDATX.count > 0 Then
				existeNumrutDvr = (Val(IIf(IsNull(vb6RETDATX.get("cantidad_campos")), 0, vb6RETDATX.get("cantidad_campos"))) = 2)
			End If

			' SEPARAR EL RUT EN PARTE NUMÉRICA Y DV
			Dim formatoValido As Boolean = False
			If existeNumrutDvr Then
				' Quitar puntos y dividir por guión
				Dim rut_sin_puntos As String = Replace(Nulo(rut), ".", "")
				' Dots are removed first. Example: "12.345.678-5" splits into num_d "12345678" and
				' dv "5". A value with no hyphen or a non-numeric body falls back to the short
				' insert.
				If Len(rut_sin_puntos) > 0 And InStr(rut_sin_puntos, "-") > 0 Then
					Dim partes() As String = Split(rut_sin_puntos, "-")
					If UBound(partes) >= 1 Then
						num_d = Trim(partes(0))
						dv = Trim(partes(1))
						If Len(num_d) > 0 And IsNumeric(num_d) And Len(dv) > 0 Then
							formatoValido = True
						End If
					End If
				End If
			End If

			If existeNumrutDvr And formatoValido Then
				strSQLx = "set dateformat ymd;" &
					 "insert into ctxaux_cod(empresa,auxiliar, n_auxiliar,tipo, activo,rut,numrut,dvr)values (" & empresa & ","
				strSQLx = strSQLx & " '" & codigo_auxiliar & "',"
                   ' The stored name is the RUT, a space and the supplier name, cut to 80
                   ' characters.
                   strSQLx = strSQLx & " '" & EscaparTextoSql(Mid(rut & " " & strnombre, 1, 80)) & "',"
                   strSQLx = strSQLx & " 'PS',"
                   strSQLx = strSQLx & " '1',"
				strSQLx = strSQLx & " '" & EscaparTextoSql(rut) & "',"
				' num_d is written unquoted as a number, which the IsNumeric check above allows.
				strSQLx = strSQLx & " " & num_d & ","
				strSQLx = strSQLx & " '" & EscaparTextoSql(dv) & "')"
			Else
				strSQLx = "set dateformat ymd;" &
					 "insert into ctxaux_cod(empresa,auxiliar, n_auxiliar,tipo, activo,rut)values (" & empresa & ","
				strSQLx = strSQLx & " '" & codigo_auxiliar & "',"
                   strSQLx = strSQLx & " '" & EscaparTextoSql(Mid(rut & " " & strnombre, 1, 80)) & "',"
                   strSQLx = strSQLx & " 'PS',"
                   strSQLx = strSQLx & " '1',"
                   strSQLx = strSQLx & " '" & EscaparTextoSql(rut) & "')"
			End If

			Update(strSQLx, Conexion, Nothing)
		Else
			' An existing active row supplies the code, and nothing is inserted.
			codigo_auxiliar = vb6RETDATX.get("auxiliar")
		End If

		' GUARDA EN CACHE TANTO EL RUT NORMALIZADO COMO EL ORIGINAL DEL XML
		cacheAuxiliaresPorRut(claveRut) = codigo_auxiliar
		cacheAuxiliaresPorRut(ObtenerClaveRutCache(strrut)) = codigo_auxiliar

		Return codigo_auxiliar

		errores:


		MsgBox("Problemas al generar auxiliar : " & Nulo(Err.Description), vbCritical, "Mensaje")

	End Function

	''' <summary>
	''' Only the wording of the first balance check contains this text. The second check's message
	''' includes "verificar" and does not match, so it still produces a message box.
	''' </summary>
	Private Function EsErrorDescuadreContable(mensaje As String) As Boolean
		Return Nulo(mensaje).IndexOf("Problemas la suma de neto + impuesto no es igual al total factura", StringComparison.OrdinalIgnoreCase) >= 0
	End Function


	''' <summary>
	''' Writes one voucher header for the rows in glbdatos and then their detail. strnumero arrives
	''' as the caller's placeholder, here "0", and is replaced by a reused or a new number. It
	''' combines Try/Catch for exceptions with GoTo errores for its own validation failures.
	''' </summary>
	Private Sub p_Procesar(ByVal strfecha As String, ByVal strdocumento As String, ByVal strnumero As String, ByVal strglosa As String, ByVal strfecha_docx As String, ByVal strrut_persona As String, ByVal strnum_ref As String, ByVal strtotal As String, ByVal strlibro As String, ByVal strdoc_libro As String, ByVal strnombre As String, ByVal strneto As String, ByVal strexento As String, ByVal strcod_otro_imp As String, ByVal strtasa_otro_imp As String, ByVal strmonto_otro As String, ByVal striva As String, ByVal strmonto_otro2 As Long)

           Dim procesando As Boolean
           Dim dblccText(10) As Integer

           Dim vb6RETDATX As Xml
           Dim strSQLx As String
           Dim mensaje_contable_error As String = ""

           Try
               ' Overrides are applied before any step reads the grid, so the detail writer sees
               ' the final accounts and cost centres.
               AplicarAsignacionLocalAlDetalle()

               ' Example: an empty gloss, document code "33" and reference "1234" give "COMPRAS
               ' 33/1234".
               If cmblibro = "COMPRAS" AndAlso String.IsNullOrWhiteSpace(strglosa) Then
                   strglosa = "COMPRAS"
                   If Not String.IsNullOrWhiteSpace(strdoc_libro) Then strglosa = strglosa & " " & strdoc_libro.Trim()
                   If Not String.IsNullOrWhiteSpace(strnum_ref) Then strglosa = strglosa & "/" & strnum_ref.Trim()
               End If

               'MENSAJE IMPUESTO LUEGO DE PROCESAR LA ETAPA ANTERIOR
               If global_valor_otro_imp = "" Then global_valor_otro_imp = 0
               'check suma de impuestos
               Dim suma_imp As Long
               suma_imp = suma_impuesto(strdoc_libro, strnum_ref)
               ' Outside the retention books, when the other-tax value is positive and its code is
               ' not "28", neto + exento + iva + monto_otro + monto_otro2 must equal the total.
               ' Example: 1000 + 0 + 190 + 0 + 0 against 1190 passes, while against 1200 it jumps
               ' to errores. The reported sum also adds strimpuesto_credito_constructora.
               If (global_valor_otro_imp > 0 And global_codigo_otro_imp <> "28") Then
                   If (cmblibro <> "RETENCIONES" And cmblibro <> "ING.RETEN.") Then
                       If Not Val(strneto) + Val(strexento) + Val(striva) + Val(strmonto_otro) + strmonto_otro2 = Val(strtotal) Then
						Dim suma As String
						suma = Val(strimpuesto_credito_constructora) + Val(strneto) + Val(strexento) + Val(striva) + Val(strmonto_otro) + Val(strmonto_otro2)
						mensaje_contable_error = "Problemas la suma de neto + impuesto no es igual al total factura " + strtotal + ", la suma da " + suma
						mensaje_contable_error = mensaje_contable_error + " ->  neto:" + strneto + " + exento:" + strexento + " +  iva:" + striva + "  +  otro monto:" + strmonto_otro + " + otro monto 2:" & strmonto_otro2
						GoTo errores
					End If 
                   End If
               End If

               '<error solo para mensaje>
               If (global_codigo_otro_imp <> "28" And strmonto_otro > 0) Then
				' Same equality test, this time triggered by a positive strmonto_otro, the
				' caller's extra net, instead of the shared other-tax value.
				If (cmblibro <> "RETENCIONES" And cmblibro <> "ING.RETEN.") Then
					If Not Val(strneto) + Val(strexento) + Val(striva) + Val(strmonto_otro) + strmonto_otro2 = Val(strtotal) Then
						Dim suma As String
						suma = Val(strimpuesto_credito_constructora) + Val(strneto) + Val(strexento) + Val(striva) + Val(strmonto_otro) + Val(strmonto_otro2)
						mensaje_contable_error = "Problemas verificar la suma de neto + impuesto no es igual al total factura " + strtotal + ", la suma da " + suma
						mensaje_contable_error = mensaje_contable_error + " ->  neto:" + strneto + " + exento:" + strexento + " +  iva:" + striva + "  +  otro monto:" + strmonto_otro + " + otro monto 2:" & strmonto_otro2
						GoTo errores
					End If
				End If
			End If

			'</error solo para mensaje>

			If global_valor_otro_imp = "" Then global_valor_otro_imp = 0

			'notas de credito
			If (cmblibro = "COMPRAS" Or cmblibro = "VENTAS") And global_valor_otro_imp < 0 And global_codigo_otro_imp = "28" Then
                   ' For a negative code-"28" value in COMPRAS or VENTAS, the total becomes neto
                   ' plus IVA only. Example: 1000 and 190 give 1190.
                   strtotal = Val(strneto) + Val(striva)
               End If

               procesando = True

			Dim strcod_otro_impx As String = ""

               If Len(strcod_otro_imp) > 0 Then strcod_otro_impx = strcod_otro_imp

               'codigo no recuperable y monto_otro = impuesto credito constructora

               If strimpuesto_credito_constructora <> "0" And strimpuesto_credito_constructora <> "" Then
                   strmonto_otro = strimpuesto_credito_constructora
               End If
               Dim strtasa_otro_impx As String = "0"
               ' A blank rate is stored as "0".
               If Len(strtasa_otro_imp) > 0 Then strtasa_otro_impx = strtasa_otro_imp

               Dim existeCabeceraPrevia As Boolean = True
			' The cache key uses the same fields as the lookup query below: company, book, RUT,
			' reference and book description.
			Dim claveComprobante As String = ClaveCacheComprobante(empresa, cmblibro, strrut_persona, strnum_ref, doc_libro(strdoc_libro))
			Dim datosCabeceraPrevia As String() = Nothing

			' Once the cache is preloaded, a miss means no earlier header, and the database is not
			' queried. Otherwise a found header is stored as date (yyyymmdd), document and number.
			If cacheComprobantesPrecargada Then
				If cacheComprobantesPorClave.ContainsKey(claveComprobante) Then
					datosCabeceraPrevia = cacheComprobantesPorClave(claveComprobante)
				End If
			Else
				strSQLx = "set dateformat ymd;" &
					"select *, convert(varchar, f_comp, 112) f_compf from ctcComprmm" &
					" where empresa=" & empresa &
					" and subsistema='01'" &
					" and libro ='" & EscaparTextoSql(cmblibro) & "'" &
					" and rut_persona='" & Replace(strrut_persona, "'", "''") & "'" &
					" and num_ref='" & Replace(strnum_ref, "'", "''") & "'" &
					" and doc_libro='" & EscaparTextoSql(doc_libro(strdoc_libro)) & "'"
				vb6RETDATX = Query(strSQLx, Conexion, Nothing)

				If vb6RETDATX.count > 0 Then
					datosCabeceraPrevia = {Nulo(vb6RETDATX.get("f_compf")), Nulo(vb6RETDATX.get("documento")), Nulo(vb6RETDATX.get("num_docum"))}
					cacheComprobantesPorClave(claveComprobante) = datosCabeceraPrevia
				End If
			End If


			' Reprocess data wins first, then an existing header, and otherwise a new number is
			' drawn. existeCabeceraPrevia True leads to the insert branch below, and False leads
			' to the update of the header found.
			If reprocesoDetalleActual AndAlso datosReprocesoDetalleActual IsNot Nothing Then
				existeCabeceraPrevia = True
				strfecha = datosReprocesoDetalleActual(0)
				strdocumento = datosReprocesoDetalleActual(1)
				strnumero = datosReprocesoDetalleActual(2)
			ElseIf datosCabeceraPrevia IsNot Nothing Then
				existeCabeceraPrevia = False
				strfecha = datosCabeceraPrevia(0)
				strdocumento = datosCabeceraPrevia(1)
				strnumero = datosCabeceraPrevia(2)
			Else
				' Mid skips the first character of the formatted date and takes the next four. The
				' cache update below shows that formato_fecha's result carries quote characters.
				strnumero = ObtenerNumeroSiguienteLote(empresa, strdocumento, Mid(formato_fecha(strfecha), 2, 4))
				txtnumero = numeroSiguienteLote.ToString(System.Globalization.CultureInfo.InvariantCulture)
			End If
			' Written into the usuario column of the header.
			Dim gstrCorrela As String = 1

			Dim strfecha_facturax As String
			' An empty document date becomes the unquoted SQL literal null.
			If strfecha_docx <> "" Then
                   strfecha_facturax = "" & formato_fecha(strfecha_docx) & ""
               Else
                   strfecha_facturax = "null"
               End If

               Dim strfecha_pagox As String
               If strfecha_docx <> "" Then
                   strfecha_pagox = "" & formato_fecha(strfecha_facturax) & ""
               Else
                   strfecha_pagox = "null"
               End If

               ' A set due date replaces the payment date, quoted as text.
               If Global_fecha_vencimiento <> "" And Not IsNull(Global_fecha_vencimiento) Then
                   strfecha_pagox = "'" & EscaparTextoSql(Global_fecha_vencimiento) & "'"
               End If

               ' "RETENCION" is normalised, so headers always carry the plural book name.
               If (strlibro = "RETENCION") Then
                   strlibro = "RETENCIONES"
               End If


               ' The insert is only queued through AgregarSqlLote, not run here, and debit and
               ' credit totals are both set to the document total.
               If existeCabeceraPrevia Then
                   'INSERT CABECERA 
                   strSQLx = "set dateformat ymd;" &
                                   "insert into ctcComprmm(" &
                                   " empresa,subsistema,f_comp, documento, num_docum,moneda, " &
                                   " t_debe, t_haber, concepto, usuario, " &
                                   " f_ult_modificacion, cotizacion,estado, libro, doc_libro, " &
                                   " num_ref, fecha_factura, fecha_pago, rut_persona,nombre, " &
                                   " apertura,monto_neto,monto_exento, codigo_otro_impuesto, " &
                                   " tasa_impuesto_otro,activo_fijo, codigo_no_recuperable, ifrs,nro_correlativo,iva_uso_comun) " &
                                   " values(" & empresa & ",'01'," & formato_fecha(strfecha) & ",'" & EscaparTextoSql(strdocumento) & "','" & EscaparTextoSql(strnumero) & "','" & "PS" & "'," &
                                   "" & valformato(strtotal) & "," & valformato(strtotal) & ",'" & strglosa.Replace("'", "") & "'," & gstrCorrela & ",'" & Format(Now, "yyyyMMdd") & "',1,"
                   strSQLx = strSQLx & "'" & "P" & "','" & EscaparTextoSql(strlibro) & "','" & EscaparTextoSql(doc_libro(strdoc_libro)) & "','" & Replace(strnum_ref, "'", "''") & "'," 'estado y libro
                   strSQLx = strSQLx & "" & "" & strfecha_facturax & "," 'fecha factura
                   strSQLx = strSQLx & "" & "" & strfecha_pagox & "," 'fecha pago
                   strSQLx = strSQLx & "'" & Replace(strrut_persona, "'", "''") & " ','" & Replace(Mid(strnombre, 1, 50), "'", "''") & " ','" & "0" & "'," 'apertura
                   strSQLx = strSQLx & "" & valformato(strneto) & "," & "0" & valformato(strexento) & ","
                   strSQLx = strSQLx & "'" & EscaparTextoSql(strcod_otro_impx) & "',"
                   strSQLx = strSQLx & "'" & EscaparTextoSql(strtasa_otro_impx) & "',"
                   strSQLx = strSQLx & "'" & EscaparTextoSql(gstractivo_fijo) & "',"
                   strSQLx = strSQLx & "'" & EscaparTextoSql(strcodigo_no_recuperable) & "',"
                   strSQLx = strSQLx & "'" & "0" & "'," & glbCorrelativo & "," & valformato(striva_uso_comun) + ")"

                   AgregarSqlLote(strSQLx, 1, "la cabecera del folio " & strnum_ref)
               Else

                   ' The update is keyed by company, subsystem, date, document and number, all
                   ' taken from the earlier header or the reprocess data.
                   strSQLx = "set dateformat ymd;" &
                                   "update  ctcComprmm " &
                                   " set concepto='" & strglosa.Replace("'", "") & "', t_debe=" & valformato(strtotal) & ", t_haber=" & valformato(strtotal) & ", f_ult_modificacion='" & Format(Now, "yyyyMMdd") & "', cotizacion=1, nro_correlativo='" & glbCorrelativo & "', usuario=1, estado='P', libro='" & EscaparTextoSql(strlibro) & "', doc_libro='" & EscaparTextoSql(doc_libro(strdoc_libro)) & "'," &
                                   " num_ref='" & Replace(strnum_ref, "'", "''") & " ',"
				strSQLx = strSQLx & " fecha_factura=" & strfecha_facturax & ","
				strSQLx = strSQLx & " fecha_pago=" & strfecha_pagox & ","
				strSQLx = strSQLx & " rut_persona='" & Replace(Trim(strrut_persona), "'", "''") & " ',"
				strSQLx = strSQLx & " nombre='" & Replace(Mid(strnombre, 1, 50), "'", "''") & " ',"
				strSQLx = strSQLx & " apertura='" & "0" & "'"

				strSQLx = strSQLx & ",monto_neto=" & valformato(strneto) & " ,monto_exento=" & valformato(strexento) & " "
				strSQLx = strSQLx & ", codigo_otro_impuesto='" & EscaparTextoSql(strcod_otro_impx) & "' "
				' Formats the rate with two decimals and turns commas into dots, so the stored
				' text uses a dot as the decimal separator.
				strSQLx = strSQLx & ", tasa_impuesto_otro='" & EscaparTextoSql(Replace(Format(strtasa_otro_impx, "0.00"), ",", ".")) & "' "
				strSQLx = strSQLx & ", activo_fijo='" & EscaparTextoSql(gstractivo_fijo) & "' "
				strSQLx = strSQLx & ", codigo_no_recuperable='" & EscaparTextoSql(strcodigo_no_recuperable) & "'"
                   strSQLx = strSQLx & ", ifrs='0'" 'campo para manejar el IFRS 16
                   strSQLx = strSQLx & ", iva_uso_comun=" & valformato(striva_uso_comun)
                   strSQLx = strSQLx & " where empresa=" & empresa &
                                        " and subsistema='01'" &
                                        " and f_comp=" & formato_fecha(strfecha) &
                                        " and documento='" & EscaparTextoSql(strdocumento) & "'" &
                                        " and num_docum='" & EscaparTextoSql(strnumero) & "'"

                   AgregarSqlLote(strSQLx, 1, "la cabecera del folio " & strnum_ref)
               End If

               'INSERT DETALLE
               Dim resDetalle As Integer = f_grabarDetalle(strfecha, strdocumento, strnumero, Not existeCabeceraPrevia)
               ' A nonzero result from f_grabarDetalle counts as a failure. Its last argument is
               ' True when an existing header is being updated.
               If resDetalle <> 0 Then
                   mensaje_contable_error = "Problemas al grabar detalle"
                   GoTo errores
               End If

			' The date is stored without quotes, matching the f_compf form, so later lines for the
			' same document reuse this header and take the update branch.
			cacheComprobantesPorClave(claveComprobante) = {formato_fecha(strfecha).Replace("'", ""), strdocumento, strnumero}
               ' These shared fields and resultado_linea_ok are set only after both the header and
               ' the detail succeed.
               f_comp_detalle_procesado = strfecha
               documento_detalle_procesado = strdocumento
               num_docum_detalle_procesado = strnumero
               resultado_linea_ok = True

               procesando = False
               Exit Sub

           Catch ex As Exception
               Dim textoerror_ex As String = ex.Message
               ' A primary-key violation is reported as a repeated number instead of the database
               ' text.
               If InStr(textoerror_ex, "PRIMARY") > 0 Then textoerror_ex = " NUMERO REPETIDO "
               txtmensaje_aux = "numero :" & strnumero & " folio: " & strnum_ref & " fecha: " & strfecha & " - error:" & textoerror_ex & mensaje_contable_error
               txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
               actualiza_detalle_error(mensaje_contable_error & " " & ex.Message)

               ' Balance mismatches are logged through actualiza_detalle_error only. Any other
               ' error also shows a message box.
               If Not EsErrorDescuadreContable(mensaje_contable_error & " " & ex.Message) Then
                   MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
               End If
           End Try

           ' Keeps the Catch path from falling through into the errores block.
           Exit Sub

       ' Reached by GoTo from the balance checks and from a detail failure. Those jumps raise no
       ' error, so the message comes mainly from mensaje_contable_error.
       errores:

           Dim textoerror As String = Err.Description
           If InStr(textoerror, "PRIMARY") > 0 Then textoerror = " NUMERO REPETIDO "
           txtmensaje_aux = "numero :" & strnumero & " folio: " & strnum_ref & " fecha: " & strfecha & " - error:" & textoerror & mensaje_contable_error
           txtmensaje = txtmensaje & vbCrLf & txtmensaje_aux
           actualiza_detalle_error(mensaje_contable_error & " " & Err.Description)

		If Not EsErrorDescuadreContable(mensaje_contable_error & " " & textoerror) Then
			MsgBox(txtmensaje_aux, vbCritical, "Mensaje")
		End If

	End Sub

       ''' <summary>
       ''' Applies the per-line account, auxiliary and cost-centre overrides to grid rows 0 through
       ''' glbfilas inclusive. For sales-type books any row can change. For other books only row 0
       ''' can change, and only COMPRAS takes the auxiliary.
       ''' </summary>
       Private Sub AplicarAsignacionLocalAlDetalle()
           For idxDetalle As Integer = 0 To glbfilas
               ' The account is read before any replacement, so the cost-centre test below
               ' compares against the row's original account.
               Dim codigoCuentaDetalleActual As String = Nulo(glbdatos(1, idxDetalle)).Trim()

               If global_libro = "VENTAS" Or global_libro = "BOLETA" Or
                  global_libro = "PAGO_ELEC" Or global_libro = "PAGO_ELECT" Or
                  global_libro = "BOLETAS" Then
                   ' A row on the exempt account goes to cuenta2_detalle. Otherwise only row 0
                   ' takes cuenta_detalle, so a non-exempt row other than row 0 keeps its account.
                   If codigoCuentaDetalleActual = Nulo(global_cuenta_exenta).Trim() AndAlso Not String.IsNullOrWhiteSpace(cuenta2_detalle) Then
                       glbdatos(1, idxDetalle) = cuenta2_detalle
                   ElseIf idxDetalle = 0 AndAlso Not String.IsNullOrWhiteSpace(cuenta_detalle) Then
                       glbdatos(1, idxDetalle) = cuenta_detalle
                   End If

                   ' The cost centre goes to row 0 and to any row whose original account already
                   ' equals cuenta2_detalle.
                   If Not String.IsNullOrWhiteSpace(centro_costo_detalle) AndAlso
                      (idxDetalle = 0 OrElse codigoCuentaDetalleActual = Nulo(cuenta2_detalle).Trim()) Then
                       glbdatos(6, idxDetalle) = centro_costo_detalle
                   End If
               Else
                   If idxDetalle = 0 Then
                       If Not String.IsNullOrWhiteSpace(cuenta_detalle) Then
                           glbdatos(1, idxDetalle) = cuenta_detalle
                       End If

                       If cmblibro = "COMPRAS" AndAlso Not String.IsNullOrWhiteSpace(auxiliar_detalle) Then
                           glbdatos(2, idxDetalle) = auxiliar_detalle
                       End If

                       If Not String.IsNullOrWhiteSpace(centro_costo_detalle) Then
                           glbdatos(6, idxDetalle) = centro_costo_detalle
                       End If
                   End If
               End If
           Next
       End Sub

#End Region

End Class
