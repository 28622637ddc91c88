' Checks the order IPagoComparer gives to payments dated the same day. Each test first asserts the
' insertion order, so the later asserts show the sort actually moved items.
Imports NUnit.Framework

Namespace Tests
<TestFixture()> Public Class PagoComparer

    <Test()> Public Sub mismo_tipo_misma_fecha()
        Dim lista As New List(Of IPago)
        lista.Add(New Recibo("000707", 700, #6/25/2007#, TipoPago.Cuota))
        lista.Add(New Recibo("000706", 600, #6/25/2007#, TipoPago.Cuota))
        lista.Add(New Recibo("000705", 500, #6/25/2007#, TipoPago.Cuota))
        Assert.AreEqual("000705", lista(2).numero)
        lista.Sort(New IPagoComparer)
        ' Same type and date: the expected order is ascending by numero, the reverse of insertion.
        Assert.AreEqual("000705", lista(0).numero)
        Assert.AreEqual("000706", lista(1).numero)
        Assert.AreEqual("000707", lista(2).numero)
    End Sub

    <Test()> Public Sub diferente_tipo_misma_fecha()
        Dim lista As New List(Of IPago)
        Dim fecha As Date = #6/25/2007#
        lista.Add(New Recibo("000707", 700, fecha, TipoPago.Cuota))
        lista.Add(New Recibo("000706", 700, fecha, TipoPago.Cuota))
        lista.Add(New Nota("000001", 600, fecha, TipoPago.NotaAbono, 1, "Mora"))
        Assert.AreEqual("000001", lista(2).numero)
        lista.Sort(New IPagoComparer)
        ' The NotaAbono note is expected ahead of both Cuota receipts, which then follow in numero
        ' order.
        Assert.AreEqual("000001", lista(0).numero)
        Assert.AreEqual("000706", lista(1).numero)
        Assert.AreEqual("000707", lista(2).numero)
    End Sub
End Class
End Namespace
