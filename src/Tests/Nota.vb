' Extends Recibo into a note that also names the installment index and the item it applies to, as
' the tests do with a note for index 1 and "Mora".
Namespace Tests
Public Class Nota
    Inherits Recibo
    Implements INota

    Private _index_cuota As Integer
    Private _rubro As String

    ' Implements INota 
    Public Property index_cuota() As Integer Implements INota.index_cuota
        Get
            Return Me._index_cuota
        End Get
        Set(ByVal Value As Integer)
            Me._index_cuota = Value
        End Set
    End Property

    ' Implements INota
    Public Property rubro() As String Implements INota.rubro
        Get
            Return Me._rubro
        End Get
        Set(ByVal Value As String)
            Me._rubro = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Hands the shared payment data to Recibo first, then sets the two note fields through their
    ''' properties.
    ''' </summary>
    Public Sub New(ByVal numero As String, ByVal monto As Decimal, _
                   ByVal fecha As Date, ByVal tipo As TipoPago, _
                   ByVal index_cuota As Integer, _
                   ByVal rubro As String)
        MyBase.New(numero, monto, fecha, tipo)
        Me.index_cuota = index_cuota
        Me.rubro = rubro
    End Sub
End Class
End Namespace
