' Orders payments by date, then by payment type, then by payment number, and records how one
' payment was split across the parts of one instalment.
Option Strict On
Option Infer Off

Public Class IPagoComparer
  Implements IComparer(Of IPago)

  Public Function Compare(ByVal x As IPago, ByVal y As IPago) As Integer Implements IComparer(Of IPago).Compare
    If x.fecha = y.fecha Then
      If x.tipo = y.tipo Then
        ' Same date and same type: numbers compare as strings with String.Compare, so "10" sorts
        ' before "9".
        Return String.Compare(x.numero, y.numero)
      ElseIf x.tipo <> y.tipo Then
        Return x.tipo - y.tipo
      End If
    End If

    ' Reached only when the dates differ, since for equal dates one of the branches above always
    ' returns.
    Return DateTime.Compare(x.fecha, y.fecha)
  End Function
End Class

Public Class PagoCuota
  Public identificado As Boolean = False
  Public cuotaTipo As String = "< desconocido >"
  Public cuotaIndex As Integer
  Public cuotaNumero As Integer
  Public cuotaCapitalPagado As Decimal
  Public cuotaInteresPagado As Decimal
  Public cuotaManejoPagado As Decimal
  Public cuotaMoraPagada As Decimal
  Public cuotaListaGastosPagados As New Dictionary(Of String, Decimal)
  Public cuotaGastosPagados As Decimal
  Public pagoTipo As String
  Public pagoNumero As String
  Public pagoFecha As DateTime
  Public pagoMonto As Decimal

  Public ReadOnly Property cuotaTotalPagado() As Decimal
    Get
      ' Only the scalar cuotaGastosPagados counts toward this sum; the per-concept dictionary is
      ' not read.
      Return cuotaCapitalPagado + cuotaInteresPagado + cuotaManejoPagado + cuotaMoraPagada + cuotaGastosPagados
    End Get
  End Property
End Class
