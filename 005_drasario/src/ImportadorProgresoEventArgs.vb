''' <summary>
''' Reporta el avance del importador.
''' </summary>
Public Class ImportadorProgresoEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Takes the three counters once at construction; the properties are read-only, so every
    ''' handler of one event sees the same snapshot.
    ''' </summary>
    Public Sub New(ByVal completados As Integer, ByVal total As Integer, ByVal errores As Integer)
        Me.Completados = completados
        Me.Total = total
        Me.Errores = errores
    End Sub

    Public ReadOnly Property Completados As Integer
    Public ReadOnly Property Total As Integer
    Public ReadOnly Property Errores As Integer
End Class
