''' <summary>
''' Unit tests that check how the Xml reader handles DataSet.GetXml output, and how ImportadorSIIWEB
''' validates and formats RUT text, converts dates and reports a failed import. Each test builds its
''' own objects, so the tests share no state and need no order.
''' </summary>
Public Class ImportadorTests

    <Fact>
    Public Sub Xml_LeeFilasDeGetXmlYDaNothingSiFaltaCampoOFila()
        Dim ds As New DataSet("tabla")
        Dim t As DataTable = ds.Tables.Add("fila")
        t.Columns.Add("linea")
        t.Columns.Add("Subida")
        t.Rows.Add("a;b", "S")
        t.Rows.Add("c;d", DBNull.Value)

        ' The DataSet name becomes the root element and each row becomes a "fila" element.
        Dim data As New drasario.Xml(ds.GetXml())

        Assert.Equal(2, data.count())
        Assert.Equal("a;b", data.get("linea"))
        ' Field lookup ignores case, so "subida" matches the column "Subida".
        Assert.Equal("S", data.get("subida", 0))
        Assert.Equal("c;d", data.get("linea", 1))
        Assert.Null(data.get("subida", 1))
        Assert.Null(data.get("linea", 2))
        ' An empty DataSet gives a root with no row elements, so the count is 0.
        Assert.Equal(0, New drasario.Xml(New DataSet("tabla").GetXml()).count())
    End Sub

    <Fact>
    Public Sub Validarut_AceptaDigitoCorrectoYRechazaElIncorrecto()
        Dim importador As New drasario.ImportadorSIIWEB()
        Assert.True(importador.validarut("76.086.428-5", "1"))
        Assert.True(importador.validarut("10000013-k", "2"))
        ' Empty RUT text is accepted.
        Assert.True(importador.validarut("", "3"))
        Assert.False(importador.validarut("12345678-9", "4"))
        Assert.False(importador.validarut("123456789", "5"))
    End Sub

    <Fact>
    Public Sub FormatoRut_PoneSeparadoresODejaElTextoSinGuion()
        Dim importador As New drasario.ImportadorSIIWEB()
        Assert.Equal("11.111.111-1", importador.formato_rut(" 11111111-1 "))
        ' Text without a hyphen comes back unchanged.
        Assert.Equal("123456789", importador.formato_rut("123456789"))
    End Sub

    <Fact>
    Public Sub FunCfecha_PasaMesANumeroYAnioDeDosCifrasACuatro()
        Dim importador As New drasario.ImportadorSIIWEB()
        Assert.Equal("05-01-2018", importador.fun_cfecha("05-ENE-18"))
        Assert.Equal("05-12-2024", importador.fun_cfecha("05-dic-24"))
        ' A date that is already numeric passes through unchanged.
        Assert.Equal("05-03-2024", importador.fun_cfecha("05-03-2024"))
    End Sub

    <Fact>
    Public Sub Importar_SinServidorDevuelveElMensajeDeError()
        Dim importador As New drasario.ImportadorSIIWEB()
        ' The connection string points at port 1 with a two-second timeout, so the connection
        ' fails quickly.
        Dim resp As String = importador.cmdImportar_Click("1", "", "2", "COMPRAS", "1",
            "Data Source=localhost,1;Initial Catalog=x;User ID=u;Password=p;Connect Timeout=2", "20260731", "2026", "07")
        Assert.StartsWith("3.1) linea 0 ", resp)
    End Sub
End Class
