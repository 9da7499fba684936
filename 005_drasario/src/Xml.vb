''' <summary>
''' Reads the rows of a DataSet.GetXml() text (&lt;tabla&gt;&lt;fila&gt;&lt;campo&gt;valor&lt;/campo&gt;&lt;/fila&gt;&lt;/tabla&gt;).
''' GetXml leaves out the fields that are DBNull, so an absent field or row gives Nothing.
''' </summary>
Public Class Xml
    Private ReadOnly filas As New List(Of System.Xml.XmlElement)

    Public Sub New(ByVal xmlText As String)
        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml(xmlText)
        For Each nodo As System.Xml.XmlNode In doc.DocumentElement.ChildNodes
            If TypeOf nodo Is System.Xml.XmlElement Then filas.Add(DirectCast(nodo, System.Xml.XmlElement))
        Next
    End Sub

    Public Function count() As Integer
        Return filas.Count
    End Function

    Public Function [get](ByVal campo As String, Optional ByVal fila As Integer = 0) As String
        If fila < 0 OrElse fila >= filas.Count Then Return Nothing
        For Each nodo As System.Xml.XmlNode In filas(fila).ChildNodes
            If String.Equals(System.Xml.XmlConvert.DecodeName(nodo.LocalName), campo, StringComparison.OrdinalIgnoreCase) Then Return nodo.InnerText
        Next
        Return Nothing
    End Function
End Class
