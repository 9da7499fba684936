/*
 * Repairs rows of one import that carry error='S' in importador_excel_detalle: each row's
 * semicolon-separated line is rebuilt from the five text fields linea to linea5, specific columns
 * are recomputed, and the result is written back through ActualizarDetalle, which sets error='N'.
 * Each public method opens its own DB_access and checks the book stored in importador_excel, so a
 * pass run against another book returns 0. CorregirCompras and CorregirVentas chain several passes
 * and add up the rows each one updated. Pass order matters: every pass queries flagged rows
 * afresh, so a row updated by an earlier pass is no longer seen by later ones.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

namespace evteRen
{
	/// <summary>
	/// Holds no fields; all state lives in the database and in the DB_access opened per public
	/// call.
	/// </summary>
	public sealed class CorreccionImportadorAccess
	{
		/// <summary>
		/// Matched as a case-insensitive substring of glosa_error, both to collect invoices with a
		/// sum error and to select rows for CorregirDiferenciasDeTotal.
		/// </summary>
		private const string ErrorSumaImporte = "Problemas la suma de neto + impuesto no es igual al total factura";

		/// <summary>
		/// Runs four passes on one connection and returns the total number of rows they updated.
		/// </summary>
		public int CorregirCompras(int idImportador)
		{
			ValidarIdImportador(idImportador);
			using (var db = new DB_access())
			{
				db.Open();
				// Collected before any pass clears flags, because the second-line pass reads every
				// row regardless of its flag and relies on this set to know which invoices were
				// flagged.
				var facturasConErrorSuma = ObtenerFacturasConErrorDeSuma(db, idImportador);
				var total = 0;
				total += CorregirImpuestoCombustible(db, idImportador, "COMPRAS");
				total += CorregirComprasImpuestoSinDerecho(db, idImportador);
				total += CorregirLibroComprasImportador(db, idImportador);
				total += CorregirImpuestoCombustibleCompraSegundaLinea(db, idImportador, facturasConErrorSuma);
				return total;
			}
		}

		/// <summary>
		/// Same scheme as CorregirCompras, with sales column positions and no pass for column
		/// 20/27.
		/// </summary>
		public int CorregirVentas(int idImportador)
		{
			ValidarIdImportador(idImportador);
			using (var db = new DB_access())
			{
				db.Open();
				var facturasConErrorSuma = ObtenerFacturasConErrorDeSuma(db, idImportador);
				var total = 0;
				total += CorregirImpuestoCombustible(db, idImportador, "VENTAS");
				total += CorregirLibroVentasImportador(db, idImportador);
				total += CorregirImpuestoCombustibleVentaSegundaLinea(db, idImportador, facturasConErrorSuma);
				return total;
			}
		}

		/// <summary>
		/// Receipts go through a single pass, which returns 0 when the import's book is not BOLETA.
		/// </summary>
		public int CorregirBoletas(int idImportador)
		{
			ValidarIdImportador(idImportador);
			using (var db = new DB_access())
			{
				db.Open();
				return CorregirDescuadreBoletas(db, idImportador);
			}
		}

		/// <summary>
		/// For each flagged row, compares column 13 with the sum of columns 11, 10 and 12. A gap
		/// below 10 rewrites the total, and a gap of exactly 10 is left as is. A larger gap is
		/// moved into columns 40/41. Example: 1000 − 840 − 159 − 0 = 1, so column 13 becomes "999".
		/// With 1000 − 800 − 152 − 0 = 48, column 40 becomes "35" and column 41 becomes "48".
		/// </summary>
		private int CorregirDescuadreBoletas(DB_access db, int idImportador)
		{
			if (!EsLibroImportador(db, idImportador, "BOLETA"))
			{
				return 0;
			}

			var total = 0;
			var detalles = ObtenerDetallesConError(db, idImportador);

			foreach (DataRow fila in detalles.Rows)
			{
				var lineaOriginal = ObtenerLineaCompleta(fila);
				// A leading ';' is dropped so that index 0 is the first real field, and it is put
				// back when the line is rebuilt.
				var lineaTieneSeparadorInicial = lineaOriginal.StartsWith(";", StringComparison.Ordinal);
				var lineaTrabajo = lineaTieneSeparadorInicial ? lineaOriginal.Substring(1) : lineaOriginal;
				var columnas = lineaTrabajo.Split(new[] { ';' }, StringSplitOptions.None);
				// Index 41 is the highest one read, so shorter lines are skipped rather than
				// indexed out of range.
				if (columnas.Length <= 41)
				{
					continue;
				}

				var monedaOtroImpuesto = columnas[40].Trim();
				var requiereOtroImpuesto = string.IsNullOrWhiteSpace(monedaOtroImpuesto) || monedaOtroImpuesto == "0";
				if (!requiereOtroImpuesto)
				{
					continue;
				}

				var valorOtroImpuesto = columnas[41].Trim();
				decimal valorOtroImpuestoActual = 0;
				// Skips the row when column 41 holds text that either does not parse or parses to
				// a non-zero value, so only blank or zero values go on.
				if (!string.IsNullOrWhiteSpace(valorOtroImpuesto) && (!TryParseDecimal(valorOtroImpuesto, out valorOtroImpuestoActual) || valorOtroImpuestoActual != 0))
				{
					continue;
				}

				decimal totalBoleta;
				if (!TryParseDecimal(columnas[13], out totalBoleta))
				{
					continue;
				}

				decimal neto;
				decimal iva;
				// Blank amounts count as zero, but the total in column 13 must parse.
				if (!TryParseMontoOpcional(columnas[11], out neto) ||
				    !TryParseMontoOpcional(columnas[10], out iva))
				{
					continue;
				}

				decimal exento;
				if (!TryParseMontoOpcional(columnas[12], out exento))
				{
					continue;
				}

				var diferencia = totalBoleta - neto - iva - exento;
				if (diferencia == 0)
				{
					continue;
				}

				if (Math.Abs(diferencia) < 10)
				{
					var totalCorregido = neto + iva + exento;
					// The format writes invariant digits with no group separators and no trailing
					// zeros, e.g. 999.50m becomes "999.5".
					var totalCorregidoTexto = totalCorregido.ToString("0.################", CultureInfo.InvariantCulture);
					columnas[13] = totalCorregidoTexto;
					var nuevaLineaAjusteExento = (lineaTieneSeparadorInicial ? ";" : string.Empty) + string.Join(";", columnas);
					// Clears glosa_error and also stores the new total in the total field.
					total += ActualizarDetalle(
						db,
						idImportador,
						ObtenerIdDetalle(fila),
						nuevaLineaAjusteExento,
						true,
						totalCorregidoTexto);
					continue;
				}

				// A gap of exactly ±10 matches neither branch and leaves the row flagged.
				if (Math.Abs(diferencia) == 10)
				{
					continue;
				}
				// The sign of the gap picks the code: "28" when the parts exceed the total, "35"
				// otherwise.
				var codigoOtroImpuesto = diferencia < 0 ? "28" : "35";
				columnas[40] = codigoOtroImpuesto;
				columnas[41] = diferencia.ToString("0.################", CultureInfo.InvariantCulture);
				var nuevaLinea = (lineaTieneSeparadorInicial ? ";" : string.Empty) + string.Join(";", columnas);
				total += ActualizarDetalle(db, idImportador, ObtenerIdDetalle(fila), nuevaLinea, true);
			}

			return total;
		}

		/// <summary>
		/// Treats null, empty or whitespace as a valid zero, and otherwise falls back to
		/// TryParseDecimal's two-culture parse.
		/// </summary>
		private bool TryParseMontoOpcional(string texto, out decimal monto)
		{
			if (string.IsNullOrWhiteSpace(texto))
			{
				monto = 0;
				return true;
			}

			return TryParseDecimal(texto, out monto);
		}

		/// <summary>
		/// Runs only the column 20/27 pass on its own connection.
		/// </summary>
		public int CorregirComprasImpuestoSinDerecho(int idImportador)
		{
			ValidarIdImportador(idImportador);
			using (var db = new DB_access())
			{
				db.Open();
				return CorregirComprasImpuestoSinDerecho(db, idImportador);
			}
		}

		/// <summary>
		/// Runs only the compras total-difference pass on its own connection.
		/// </summary>
		public int CorregirLibroComprasImportador(int idImportador)
		{
			ValidarIdImportador(idImportador);
			using (var db = new DB_access())
			{
				db.Open();
				return CorregirLibroComprasImportador(db, idImportador);
			}
		}

		/// <summary>
		/// Runs only the ventas total-difference pass on its own connection.
		/// </summary>
		public int CorregirLibroVentasImportador(int idImportador)
		{
			ValidarIdImportador(idImportador);
			using (var db = new DB_access())
			{
				db.Open();
				return CorregirLibroVentasImportador(db, idImportador);
			}
		}

		/// <summary>
		/// Handles flagged rows whose code column holds "28" or "35" with a value of exactly 1,
		/// replacing that 1 with total − neto − the other tax columns when the result is negative.
		/// Any book name other than "COMPRAS" takes the sales positions. Example (compras): 1000 −
		/// 900 − 171 = −71, so column 25 becomes "-71".
		/// </summary>
		private int CorregirImpuestoCombustible(DB_access db, int idImportador, string libroEsperado)
		{
			if (!EsLibroImportador(db, idImportador, libroEsperado))
			{
				return 0;
			}

			var indiceMoneda = libroEsperado == "COMPRAS" ? 24 : 40;
			var indiceValor = libroEsperado == "COMPRAS" ? 25 : 41;
			var indiceTotal = libroEsperado == "COMPRAS" ? 14 : 13;
			var indiceNeto = libroEsperado == "COMPRAS" ? 10 : 11;
			var indicesIva = libroEsperado == "COMPRAS"
				? new[] { 11, 12, 17 }
				: new[] { 12 };

			var total = 0;
			var detalles = ObtenerDetallesConError(db, idImportador);
			foreach (DataRow fila in detalles.Rows)
			{
				var lineaOriginal = ObtenerLineaCompleta(fila);
				var lineaTieneSeparadorInicial = lineaOriginal.StartsWith(";", StringComparison.Ordinal);
				var lineaTrabajo = lineaTieneSeparadorInicial ? lineaOriginal.Substring(1) : lineaOriginal;
				var columnas = lineaTrabajo.Split(new[] { ';' }, StringSplitOptions.None);
				// indiceValor is the highest index used for either book, so this single check
				// covers all later accesses.
				if (columnas.Length <= indiceValor)
				{
					continue;
				}

				var moneda = columnas[indiceMoneda].Trim();
				if (moneda != "28" && moneda != "35")
				{
					continue;
				}

				decimal valorModificado;
				if (!TryParseDecimal(columnas[indiceValor], out valorModificado) || valorModificado != 1m)
				{
					continue;
				}

				decimal totalFactura;
				decimal neto;
				if (!TryParseDecimal(columnas[indiceTotal], out totalFactura) ||
				    !TryParseDecimal(columnas[indiceNeto], out neto))
				{
					continue;
				}

				decimal sumaDemas = 0;
				var okSuma = true;
				foreach (var indice in indicesIva)
				{
					// Blank tax cells are ignored, but text that does not parse drops the whole
					// row.
					if (string.IsNullOrWhiteSpace(columnas[indice]))
					{
						continue;
					}

					decimal valor;
					if (!TryParseDecimal(columnas[indice], out valor))
					{
						okSuma = false;
						break;
					}

					sumaDemas += valor;
				}

				if (!okSuma)
				{
					continue;
				}

				var valorCorregido = totalFactura - neto - sumaDemas;
				// A zero or positive result leaves the value at 1 and the row flagged.
				if (valorCorregido >= 0)
				{
					continue;
				}

				columnas[indiceValor] = valorCorregido.ToString("0.################", CultureInfo.InvariantCulture);
				var nuevaLinea = (lineaTieneSeparadorInicial ? ";" : string.Empty) + string.Join(";", columnas);
				total += ActualizarDetalle(db, idImportador, ObtenerIdDetalle(fila), nuevaLinea, true);
			}

			return total;
		}

		/// <summary>
		/// Compras positions: exento 9, neto 10, total 14, taxes 11/12/16/17, code 24, value 25.
		/// </summary>
		private int CorregirImpuestoCombustibleCompraSegundaLinea(DB_access db, int idImportador, System.Collections.Generic.HashSet<string> facturasConError)
		{
			return CorregirImpuestoCombustibleSegundaLinea(db, idImportador, facturasConError, "COMPRAS", 9, 10, 14, new[] { 11, 12, 16, 17 }, 24, 25);
		}

		/// <summary>
		/// Ventas positions: exento 10, neto 11, total 13, tax 12, code 40, value 41.
		/// </summary>
		private int CorregirImpuestoCombustibleVentaSegundaLinea(DB_access db, int idImportador, System.Collections.Generic.HashSet<string> facturasConError)
		{
			return CorregirImpuestoCombustibleSegundaLinea(db, idImportador, facturasConError, "VENTAS", 10, 11, 13, new[] { 12 }, 40, 41);
		}

		/// <summary>
		/// Works on invoices split over exactly two consecutive rows, where the amounts sit on the
		/// first row and the code "28"/"35" with value 1 sits on the second. Lines are split as
		/// stored, without removing a leading ';'. Example: 1000 − 900 − 0 − 171 − 0 = −71 is
		/// written into the second row's value column.
		/// </summary>
		private int CorregirImpuestoCombustibleSegundaLinea(DB_access db, int idImportador, System.Collections.Generic.HashSet<string> facturasConError, string libroEsperado, int indiceExento, int indiceNeto, int indiceTotal, int[] indicesIva, int indiceCodigoOtroImpuesto, int indiceValorOtroImpuesto)
		{
			if (facturasConError == null || facturasConError.Count == 0 || !EsLibroImportador(db, idImportador, libroEsperado))
			{
				return 0;
			}

			// Reads all rows, flagged or not, in id order, so adjacent rows in the table can be
			// treated as consecutive lines of one invoice.
			var detalles = ObtenerTodosLosDetalles(db, idImportador);
			var cantidadesPorFactura = new System.Collections.Generic.Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
			foreach (DataRow fila in detalles.Rows)
			{
				var claveFactura = ObtenerClaveDocumento(fila);
				if (string.IsNullOrEmpty(claveFactura))
				{
					continue;
				}

				int cantidad;
				// When the key is absent, TryGetValue leaves cantidad at 0, so the first
				// occurrence stores 1.
				cantidadesPorFactura.TryGetValue(claveFactura, out cantidad);
				cantidadesPorFactura[claveFactura] = cantidad + 1;
			}

			var total = 0;
			// Starts at 1 so that each row is paired with the one before it.
			for (var i = 1; i < detalles.Rows.Count; i++)
			{
				var primeraLinea = detalles.Rows[i - 1];
				var segundaLinea = detalles.Rows[i];
				var claveFactura = ObtenerClaveDocumento(segundaLinea);
				int cantidadLineas;
				if (string.IsNullOrEmpty(claveFactura) ||
				    !facturasConError.Contains(claveFactura) ||
				    !string.Equals(ObtenerClaveDocumento(primeraLinea), claveFactura, StringComparison.OrdinalIgnoreCase) ||
				    !cantidadesPorFactura.TryGetValue(claveFactura, out cantidadLineas) ||
				    cantidadLineas != 2)
				{
					continue;
				}

				var folioSegundaLinea = ObtenerFolioDocumento(segundaLinea);
				// When a following row exists, its folio must be non-blank and different from the
				// second row's folio; the last pair in the table skips this check.
				if (i + 1 < detalles.Rows.Count)
				{
					var folioTerceraLinea = ObtenerFolioDocumento(detalles.Rows[i + 1]);
					if (string.IsNullOrWhiteSpace(folioTerceraLinea) || string.Equals(folioTerceraLinea, folioSegundaLinea, StringComparison.OrdinalIgnoreCase))
					{
						continue;
					}
				}

				var columnasSegunda = ObtenerLineaCompleta(segundaLinea).Split(new[] { ';' }, StringSplitOptions.None);
				var columnasPrimera = ObtenerLineaCompleta(primeraLinea).Split(new[] { ';' }, StringSplitOptions.None);
				// The first row must have a value in column 0 and the second must not, and columns
				// 1, 3 and 5 must match across both. The value index is the highest one used, so
				// this length check guards every access.
				if (columnasSegunda.Length <= indiceValorOtroImpuesto ||
				    columnasPrimera.Length <= indiceValorOtroImpuesto ||
				    string.IsNullOrWhiteSpace(columnasPrimera[0]) ||
				    !string.IsNullOrWhiteSpace(columnasSegunda[0]) ||
				    !string.Equals(columnasPrimera[1].Trim(), columnasSegunda[1].Trim(), StringComparison.OrdinalIgnoreCase) ||
				    string.IsNullOrWhiteSpace(columnasPrimera[3]) ||
				    string.IsNullOrWhiteSpace(columnasPrimera[5]) ||
				    !string.Equals(columnasPrimera[3].Trim(), columnasSegunda[3].Trim(), StringComparison.OrdinalIgnoreCase) ||
				    !string.Equals(columnasPrimera[5].Trim(), columnasSegunda[5].Trim(), StringComparison.OrdinalIgnoreCase))
				{
					continue;
				}

				var otroImpuestoSegunda = columnasSegunda[indiceCodigoOtroImpuesto].Trim();
				if (otroImpuestoSegunda != "28" && otroImpuestoSegunda != "35")
				{
					continue;
				}

				decimal valorModificado;
				if (!TryParseDecimal(columnasSegunda[indiceValorOtroImpuesto], out valorModificado) || valorModificado != 1m)
				{
					continue;
				}

				decimal totalFactura;
				decimal neto;
				decimal exento;
				decimal valorOtroImpuestoActual;
				if (!TryParseDecimal(columnasPrimera[indiceTotal], out totalFactura) ||
				    !TryParseDecimal(columnasPrimera[indiceNeto], out neto) ||
				    !TryParseMontoOpcional(columnasPrimera[indiceExento], out exento) ||
				    !TryParseMontoOpcional(columnasPrimera[indiceValorOtroImpuesto], out valorOtroImpuestoActual))
				{
					continue;
				}

				decimal sumaDemasImpuestos = 0;
				var okSuma = true;
				foreach (var indice in indicesIva)
				{
					decimal valor;
					if (!TryParseMontoOpcional(columnasPrimera[indice], out valor))
					{
						okSuma = false;
						break;
					}

					sumaDemasImpuestos += valor;
				}

				if (!okSuma)
				{
					continue;
				}

				// The first row's own other-tax value is subtracted too; only a negative remainder
				// is written.
				var diferenciaReal = totalFactura - neto - exento - sumaDemasImpuestos - valorOtroImpuestoActual;
				if (diferenciaReal >= 0)
				{
					continue;
				}

				columnasSegunda[indiceValorOtroImpuesto] = diferenciaReal.ToString("0.################", CultureInfo.InvariantCulture);
				// The line is joined back as it was split, so any leading ';' stays in place.
				total += ActualizarDetalle(db, idImportador, ObtenerIdDetalle(segundaLinea), string.Join(";", columnasSegunda), true);
			}

			return total;
		}

		/// <summary>
		/// Builds the set of document keys whose flagged rows mention the sum error; rows without a
		/// usable key are left out.
		/// </summary>
		private HashSet<string> ObtenerFacturasConErrorDeSuma(DB_access db, int idImportador)
		{
			var sqlDetalles = "SELECT rut, tipo_documento_sii, folio, linea, linea2, linea3, linea4, linea5, glosa_error "
				+ "FROM importador_excel_detalle WHERE id_importador=" + SqlNumero(idImportador) + " AND [error]='S'";
			var detalles = db.Query(sqlDetalles);
			var facturas = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
			foreach (DataRow detalle in detalles.Rows)
			{
				var glosa = ObtenerTexto(detalle["glosa_error"]);
				if (glosa.IndexOf(ErrorSumaImporte, StringComparison.OrdinalIgnoreCase) < 0)
				{
					continue;
				}

				var clave = ObtenerClaveDocumento(detalle);
				if (!string.IsNullOrEmpty(clave))
				{
					facturas.Add(clave);
				}
			}

			return facturas;
		}

		/// <summary>
		/// Ordering by id is what gives the row adjacency used by the second-line pass.
		/// </summary>
		private DataTable ObtenerTodosLosDetalles(DB_access db, int idImportador)
		{
			var sqlDetalles = "SELECT id_importador_detalle, rut, tipo_documento_sii, folio, linea, linea2, linea3, linea4, linea5 "
				+ "FROM importador_excel_detalle WHERE id_importador=" + SqlNumero(idImportador)
				+ " ORDER BY id_importador_detalle";
			return db.Query(sqlDetalles);
		}

		/// <summary>
		/// Builds "RUT|TIPO|FOLIO" in upper case, taking each blank field from line columns 3, 1
		/// and 5. For example, "ab", "33" and "7" give "AB|33|7". It returns empty when any part is
		/// still blank.
		/// </summary>
		private string ObtenerClaveDocumento(DataRow detalle)
		{
			var rut = ObtenerTexto(detalle["rut"]).Trim();
			var tipo = ObtenerTexto(detalle["tipo_documento_sii"]).Trim();
			var folio = ObtenerFolioDocumento(detalle);
			if (string.IsNullOrWhiteSpace(rut) || string.IsNullOrWhiteSpace(tipo) || string.IsNullOrWhiteSpace(folio))
			{
				var columnas = ObtenerLineaCompleta(detalle).Split(new[] { ';' }, StringSplitOptions.None);
				if (columnas.Length > 5)
				{
					if (string.IsNullOrWhiteSpace(rut)) rut = columnas[3].Trim();
					if (string.IsNullOrWhiteSpace(tipo)) tipo = columnas[1].Trim();
					if (string.IsNullOrWhiteSpace(folio)) folio = columnas[5].Trim();
				}
			}

			if (string.IsNullOrWhiteSpace(rut) || string.IsNullOrWhiteSpace(tipo) || string.IsNullOrWhiteSpace(folio))
			{
				return string.Empty;
			}

			return rut.ToUpperInvariant() + "|" + tipo.ToUpperInvariant() + "|" + folio.ToUpperInvariant();
		}

		/// <summary>
		/// Uses the folio field, falls back to line column 5, and returns empty when the line has
		/// six or fewer columns.
		/// </summary>
		private string ObtenerFolioDocumento(DataRow detalle)
		{
			var folio = ObtenerTexto(detalle["folio"]).Trim();
			if (!string.IsNullOrWhiteSpace(folio))
			{
				return folio;
			}

			var columnas = ObtenerLineaCompleta(detalle).Split(new[] { ';' }, StringSplitOptions.None);
			return columnas.Length > 5 ? columnas[5].Trim() : string.Empty;
		}

		/// <summary>
		/// Column numbers here are 1-based on the raw line. When both column 20 and column 27 are
		/// positive, column 20 is set to "0". Values that do not parse read as 0 and leave the row
		/// alone.
		/// </summary>
		private int CorregirComprasImpuestoSinDerecho(DB_access db, int idImportador)
		{
			if (!EsLibroImportador(db, idImportador, "COMPRAS"))
			{
				return 0;
			}

			var total = 0;
			var detalles = ObtenerDetallesConError(db, idImportador);

			foreach (DataRow fila in detalles.Rows)
			{
				var glosa = ObtenerTexto(fila["glosa_error"]);
				// Matches the start of the glosa only, a wider test than the full ErrorSumaImporte
				// text.
				if (!glosa.StartsWith("Problemas la suma de neto", StringComparison.OrdinalIgnoreCase))
				{
					continue;
				}

				var lineaCompleta = ObtenerLineaCompleta(fila);
				var impuestoIntereses = ObtenerDecimal(ObtenerColumnaLinea(lineaCompleta, 20));
				var impuestoSinDerecho = ObtenerDecimal(ObtenerColumnaLinea(lineaCompleta, 27));
				if (impuestoIntereses <= 0 || impuestoSinDerecho <= 0)
				{
					continue;
				}

				var nuevaLinea = ReemplazarColumnaLinea(lineaCompleta, 20, "0");
				total += ActualizarDetalle(db, idImportador, ObtenerIdDetalle(fila), nuevaLinea, true);
			}

			return total;
		}

		private int CorregirLibroComprasImportador(DB_access db, int idImportador)
		{
			if (!EsLibroImportador(db, idImportador, "COMPRAS"))
			{
				return 0;
			}

			// Column 15 is 1-based, i.e. index 14 of the raw line.
			return CorregirDiferenciasDeTotal(db, idImportador, 15);
		}

		private int CorregirLibroVentasImportador(DB_access db, int idImportador)
		{
			if (!EsLibroImportador(db, idImportador, "VENTAS"))
			{
				return 0;
			}

			// Column 14 is 1-based, i.e. index 13 of the raw line.
			return CorregirDiferenciasDeTotal(db, idImportador, 14);
		}

		/// <summary>
		/// Takes the invoice total and computed sum from the glosa text and, when they differ by at
		/// most 10 (10 included), writes the computed sum into the column and the total field.
		/// glosa_error is kept, although error becomes 'N'.
		/// </summary>
		private int CorregirDiferenciasDeTotal(DB_access db, int idImportador, int columnaTotal)
		{
			var total = 0;
			var detalles = ObtenerDetallesConError(db, idImportador);
			foreach (DataRow fila in detalles.Rows)
			{
				var glosa = ObtenerTexto(fila["glosa_error"]);
				if (glosa.IndexOf("la suma da", StringComparison.OrdinalIgnoreCase) < 0 ||
				    glosa.IndexOf(ErrorSumaImporte, StringComparison.OrdinalIgnoreCase) < 0)
				{
					continue;
				}

				decimal totalFactura;
				decimal totalCalculado;
				if (!TryObtenerTotales(glosa, out totalFactura, out totalCalculado))
				{
					continue;
				}

				if (Math.Abs(totalFactura - totalCalculado) > 10m)
				{
					continue;
				}

				var lineaCompleta = ObtenerLineaCompleta(fila);
				var totalCalculadoTexto = totalCalculado.ToString("0.################", CultureInfo.InvariantCulture);
				var nuevaLinea = ReemplazarColumnaLinea(lineaCompleta, columnaTotal, totalCalculadoTexto);
				total += ActualizarDetalle(
					db,
					idImportador,
					ObtenerIdDetalle(fila),
					nuevaLinea,
					false,
					totalCalculadoTexto);
			}

			return total;
		}

		/// <summary>
		/// Looks at the first row only, trimmed and compared case-insensitively; it returns false
		/// when the import has no row.
		/// </summary>
		private bool EsLibroImportador(DB_access db, int idImportador, string libroEsperado)
		{
			var sql = "SELECT libro FROM importador_excel WHERE id_importador=" + SqlNumero(idImportador);
			var dt = db.Query(sql);
			if (dt.Rows.Count == 0)
			{
				return false;
			}

			var libro = ObtenerTexto(dt.Rows[0]["libro"]);
			return string.Equals(libro.Trim(), libroEsperado, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Only rows with error='S' are returned, so rows handled by earlier passes drop out.
		/// </summary>
		private DataTable ObtenerDetallesConError(DB_access db, int idImportador)
		{
			var sqlDetalles = "SELECT id_importador_detalle, linea, linea2, linea3, linea4, linea5, glosa_error "
				+ "FROM importador_excel_detalle WHERE id_importador=" + SqlNumero(idImportador) + " AND [error]='S'";
			return db.Query(sqlDetalles);
		}

		/// <summary>
		/// Null fields add nothing, so the result is the line with its 255-character pieces put
		/// back together in order.
		/// </summary>
		private string ObtenerLineaCompleta(DataRow detalle)
		{
			return ObtenerTexto(detalle["linea"])
				+ ObtenerTexto(detalle["linea2"])
				+ ObtenerTexto(detalle["linea3"])
				+ ObtenerTexto(detalle["linea4"])
				+ ObtenerTexto(detalle["linea5"]);
		}

		/// <summary>
		/// Always sets error='N'. The WHERE clause also matches idImportador, so a detail id from
		/// another import updates nothing. Negative counts from db.Update are reported as 0.
		/// </summary>
		private int ActualizarDetalle(DB_access db, int idImportador, int idDetalle, string nuevaLinea, bool limpiarGlosa, string totalActualizado = null)
		{
			var segmentos = SepararLineaEnSegmentos(nuevaLinea);
			var sql = "UPDATE importador_excel_detalle SET "
				+ "linea=" + SqlTexto(segmentos[0]) + ", "
				+ "linea2=" + SqlTexto(segmentos[1]) + ", "
				+ "linea3=" + SqlTexto(segmentos[2]) + ", "
				+ "linea4=" + SqlTexto(segmentos[3]) + ", "
				+ "linea5=" + SqlTexto(segmentos[4]) + ", "
				+ "[error]='N'";
			if (totalActualizado != null)
			{
				sql += ", total=" + SqlTexto(totalActualizado);
			}
			if (limpiarGlosa)
			{
				sql += ", glosa_error=NULL";
			}
			sql += " WHERE id_importador_detalle=" + SqlNumero(idDetalle)
				+ " AND id_importador=" + SqlNumero(idImportador);

			var filasActualizadas = db.Update(sql);
			return filasActualizadas > 0 ? filasActualizadas : 0;
		}

		/// <summary>
		/// Cuts the line into five pieces of at most 255 characters. For example, 600 characters
		/// give 255, 255, 90, "" and "". Lines over 1275 characters throw before anything is
		/// written.
		/// </summary>
		private string[] SepararLineaEnSegmentos(string linea)
		{
			var valor = linea ?? string.Empty;
			const int maxPorCampo = 255;
			const int camposMaximos = 5;
			if (valor.Length > maxPorCampo * camposMaximos)
			{
				throw new InvalidOperationException("La línea corregida supera el espacio disponible en los cinco campos de Access.");
			}

			var segmentos = new string[camposMaximos];
			for (var i = 0; i < camposMaximos; i++)
			{
				var inicio = i * maxPorCampo;
				var largo = Math.Min(maxPorCampo, Math.Max(0, valor.Length - inicio));
				segmentos[i] = largo == 0 ? string.Empty : valor.Substring(inicio, largo);
			}

			return segmentos;
		}

		/// <summary>
		/// Reads the number between the first "factura" and the next comma, and the one between "la
		/// suma da" and the following "-&gt;". In "…al total factura 1000, la suma da 995 -&gt; …"
		/// the first "factura" ends the ErrorSumaImporte text, so the parse gives 1000 and 995.
		/// </summary>
		private bool TryObtenerTotales(string glosaError, out decimal totalFactura, out decimal totalCalculado)
		{
			totalFactura = 0;
			totalCalculado = 0;

			var idxFactura = glosaError.IndexOf("factura", StringComparison.OrdinalIgnoreCase);
			var idxSuma = glosaError.IndexOf("la suma da", StringComparison.OrdinalIgnoreCase);
			var idxComa = idxFactura >= 0 ? glosaError.IndexOf(',', idxFactura) : -1;
			var idxFlecha = idxSuma >= 0 ? glosaError.IndexOf("->", idxSuma, StringComparison.OrdinalIgnoreCase) : -1;
			if (idxFactura < 0 || idxSuma < 0 || idxComa < 0 || idxFlecha < 0)
			{
				return false;
			}

			var textoFactura = glosaError.Substring(idxFactura + "factura".Length, idxComa - (idxFactura + "factura".Length)).Trim();
			var textoSuma = glosaError.Substring(idxSuma + "la suma da".Length, idxFlecha - (idxSuma + "la suma da".Length)).Trim();
			return TryParseDecimal(textoFactura, out totalFactura) && TryParseDecimal(textoSuma, out totalCalculado);
		}

		/// <summary>
		/// The column number is 1-based; an empty line, a non-positive number or a short line all
		/// give empty.
		/// </summary>
		private string ObtenerColumnaLinea(string linea, int numeroColumna)
		{
			if (string.IsNullOrEmpty(linea) || numeroColumna <= 0)
			{
				return string.Empty;
			}

			var partes = linea.Split(new[] { ';' }, StringSplitOptions.None);
			if (partes.Length < numeroColumna)
			{
				return string.Empty;
			}

			return partes[numeroColumna - 1];
		}

		/// <summary>
		/// Returns the line unchanged, with null turned into empty, when the column does not exist.
		/// </summary>
		private string ReemplazarColumnaLinea(string linea, int numeroColumna, string nuevoValor)
		{
			var partes = (linea ?? string.Empty).Split(new[] { ';' }, StringSplitOptions.None);
			if (numeroColumna <= 0 || partes.Length < numeroColumna)
			{
				return linea ?? string.Empty;
			}

			partes[numeroColumna - 1] = nuevoValor ?? string.Empty;
			return string.Join(";", partes);
		}

		private static void ValidarIdImportador(int idImportador)
		{
			if (idImportador <= 0)
			{
				throw new ArgumentOutOfRangeException("idImportador", "El identificador de importación debe ser mayor que cero.");
			}
		}

		private static string ObtenerTexto(object valor)
		{
			// Maps both null and DBNull to empty so that callers can concatenate and Trim freely.
			if (valor == null || valor == DBNull.Value)
			{
				return string.Empty;
			}

			return Convert.ToString(valor, CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Text that does not parse yields 0, which callers treat as "no amount".
		/// </summary>
		private static decimal ObtenerDecimal(string valor)
		{
			decimal resultado;
			return TryParseDecimal(valor, out resultado) ? resultado : 0m;
		}

		/// <summary>
		/// Tries es-CL rules first and invariant ones only on failure. "1.234,5" reads as 1234.5
		/// and "1.500" as 1500.
		/// </summary>
		private static bool TryParseDecimal(string valor, out decimal resultado)
		{
			var texto = (valor ?? string.Empty).Trim();
			var cultureCl = CultureInfo.GetCultureInfo("es-CL");
			if (decimal.TryParse(texto, NumberStyles.Number, cultureCl, out resultado))
			{
				return true;
			}

			return decimal.TryParse(texto, NumberStyles.Number, CultureInfo.InvariantCulture, out resultado);
		}

		/// <summary>
		/// Wraps the value in single quotes, doubling any quote inside it; null becomes the literal
		/// NULL.
		/// </summary>
		private static string SqlTexto(string valor)
		{
			if (valor == null)
			{
				return "NULL";
			}

			return "'" + valor.Replace("'", "''") + "'";
		}

		private static string SqlNumero(int valor)
		{
			return valor.ToString(CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Throws when the id field does not convert to an int.
		/// </summary>
		private static int ObtenerIdDetalle(DataRow detalle)
		{
			return Convert.ToInt32(detalle["id_importador_detalle"], CultureInfo.InvariantCulture);
		}
	}
}
