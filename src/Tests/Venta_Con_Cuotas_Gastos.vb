' Checks the schedule built for the same sale when expenses are not diluted but billed as three
' separate expense installments after the ten regular ones. Init writes the expected rows into
' tabla and builds a fresh Venta. Tests then compare installment counts, totals and every row
' field by field. The fields include the amounts still owed, which must equal the full amounts
' because no payment is ever applied.
Imports NUnit.Framework

Namespace Tests
<TestFixture()> Public Class Venta_Con_Cuotas_Gastos
    Private m_venta As Venta
    Private tabla As List(Of Cuota)

    <SetUp()> Public Sub Init()
        tabla = New List(Of Cuota)
        tabla.Add(New Cuota(1, 1, "15/10/06", "Cuota", 920.24, 66.67, 116.67, 9079.76))
        tabla.Add(New Cuota(2, 2, "15/11/06", "Cuota", 937.12, 60.53, 105.93, 8142.64))
        tabla.Add(New Cuota(3, 3, "15/12/06", "Cuota", 954.3, 54.28, 95, 7188.34))
        tabla.Add(New Cuota(4, 4, "15/01/07", "Cuota", 971.8, 47.92, 83.86, 6216.54))
        tabla.Add(New Cuota(5, 5, "15/02/07", "Cuota", 989.61, 41.44, 72.53, 5226.93))
        tabla.Add(New Cuota(6, 6, "15/03/07", "Cuota", 1007.75, 34.85, 60.98, 4219.18))
        tabla.Add(New Cuota(7, 7, "15/04/07", "Cuota", 1026.23, 28.13, 49.22, 3192.95))
        tabla.Add(New Cuota(8, 8, "15/05/07", "Cuota", 1045.04, 21.29, 37.25, 2147.91))
        tabla.Add(New Cuota(9, 9, "15/06/07", "Cuota", 1064.2, 14.32, 25.06, 1083.71))
        tabla.Add(New Cuota(10, 10, "15/07/07", "Cuota", 1083.71, 7.22, 12.65, 0.0))

        ' Expense rows continue the index after 10 but restart numero at 1, with zero capital,
        ' interest and handling. Their remaining balance is expected to count the 1800 of expenses
        ' down by 600 per row: 1200, 600, 0.
        Dim fila As New Cuota(11, 1, "15/08/07", "Gastos", 0.0, 0.0, 0.0, 1200)
        ' Each share is a third of the sale's expense: 1000 / 3 rounded to 333.33, 500 / 3 rounded
        ' to 166.67, and 300 / 3 = 100, giving 600 per row. The same rounded shares repeat
        ' unchanged on all three rows.
        fila.gastos.Add(New Gasto("Iva", 333.33, 1))
        fila.gastos.Add(New Gasto("Agua", 166.67, 2))
        fila.gastos.Add(New Gasto("Escritura", 100, 3))
        tabla.Add(fila)

        fila = New Cuota(12, 2, "15/09/07", "Gastos", 0.0, 0.0, 0.0, 600)
        fila.gastos.Add(New Gasto("Iva", 333.33, 1))
        fila.gastos.Add(New Gasto("Agua", 166.67, 2))
        fila.gastos.Add(New Gasto("Escritura", 100, 3))
        tabla.Add(fila)

        fila = New Cuota(13, 3, "15/10/07", "Gastos", 0.0, 0.0, 0.0, 0.0)
        fila.gastos.Add(New Gasto("Iva", 333.33, 1))
        fila.gastos.Add(New Gasto("Agua", 166.67, 2))
        fila.gastos.Add(New Gasto("Escritura", 100, 3))
        tabla.Add(fila)

        m_venta = New Venta

        With m_venta
            .precio = 10000
            .interes_anual = 0.08
            .manejo_anual = 0.14
            .mora_mensual = 0.025
            .dias_gracia = 15
            .cantidad_cuotas = 10
            .fecha_primera_cuota = #10/15/2006#
            ' Keeps expenses off the regular installments and spreads them over
            ' cantidad_cuotas_gastos rows instead.
            .gastos_diluidos = False
            .cantidad_cuotas_gastos = 3

            .gastos.Add(New Gasto("Iva", 1000, 1))
            .gastos.Add(New Gasto("Agua", 500, 2))
            .gastos.Add(New Gasto("Escritura", 300, 3))
            .gastos.Sort(New GastoComparer())

            ' Only the plain schedule is built here; no fixture test passes payments.
            .calcular_tabla()

        End With
    End Sub

    <Test()> Public Sub cuota_nivelada()
        ' Capital, interest and handling of any regular row add to this, for example 920.24 +
        ' 66.67 + 116.67, so the regular installment carries no expense share.
        Assert.AreEqual(1103.58D, m_venta.cuota_nivelada)
    End Sub

    <Test()> Public Sub cantidad_cuotas()
        Assert.AreEqual(10, m_venta.cantidad_cuotas)
        Assert.AreEqual(3, m_venta.cantidad_cuotas_gastos)
        ' The total counts regular and expense installments together, 10 + 3.
        Assert.AreEqual(13, m_venta.total_cantidad_cuotas)
    End Sub

    <Test()> Public Sub totales_gastos()
        ' Sum of the three sale expenses, 1000 + 500 + 300.
        Assert.AreEqual(1800D, m_venta.total_gastos)
    End Sub

    <Test()> Public Sub ListaCuotasConCuotasGastos()
        For Each fila As Cuota In tabla
            ' cuotas is read by each row's index, 1 to 13, so regular and expense installments
            ' share one numbering.
            Dim m_cuota As Cuota = m_venta.cuotas(fila.index)
            Assert.AreEqual(fila.index, m_cuota.index, String.Format("Cuota: {0}, index", fila.index))
            Assert.AreEqual(fila.numero, m_cuota.numero, String.Format("Cuota: {0}, numero", fila.index))
            Assert.AreEqual(fila.fecha, m_cuota.fecha, String.Format("Cuota: {0}, fecha", fila.index))
            Assert.AreEqual(fila.tipo, m_cuota.tipo, String.Format("Cuota: {0}, tipo", fila.index))
            Assert.AreEqual(fila.interes, m_cuota.interes, String.Format("Cuota: {0}, interes", fila.index))
            Assert.AreEqual(fila.manejo, m_cuota.manejo, String.Format("Cuota: {0}, manejo", fila.index))
            Assert.AreEqual(fila.capital, m_cuota.capital, String.Format("Cuota: {0}, capital", fila.index))
            Assert.AreEqual(fila.saldo_capital, m_cuota.saldo_capital, String.Format("Cuota: {0}, saldo capital", fila.index))

            ' With nothing paid, each amount still owed must equal the row's full amount.
            Assert.AreEqual(fila.interes, m_cuota.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", fila.index))
            Assert.AreEqual(fila.manejo, m_cuota.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", fila.index))
            Assert.AreEqual(fila.capital, m_cuota.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", fila.index))
            Assert.AreEqual(fila.total, m_cuota.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", fila.index))

            If fila.tipo = "Gastos" Then
                Assert.AreEqual(333.33D, m_cuota.gastos(0).monto, String.Format("Cuota: {0}, Iva", fila.index))
                Assert.AreEqual(166.67D, m_cuota.gastos(1).monto, String.Format("Cuota: {0}, Agua", fila.index))
                Assert.AreEqual(100D, m_cuota.gastos(2).monto, String.Format("Cuota: {0}, Escritura", fila.index))
                ' The default indexer takes an expense name, and an empty name gives the row's
                ' total.
                Assert.AreEqual(600D, m_cuota(""), String.Format("Cuota: {0}, total gastos", fila.index))
                Assert.AreEqual(333.33D, m_cuota("Iva"), String.Format("Cuota: {0}, Iva por pagar", fila.index))
                Assert.AreEqual(166.67D, m_cuota("Agua"), String.Format("Cuota: {0}, Agua por pagar", fila.index))
                Assert.AreEqual(100D, m_cuota("Escritura"), String.Format("Cuota: {0}, Escritura por pagar", fila.index))

                ' monto_por_pagar per expense, and total_gastos_por_pagar with the same name
                ' rule, must match the billed shares because nothing is paid.
                Assert.AreEqual(333.33D, m_cuota.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", fila.index))
                Assert.AreEqual(166.67D, m_cuota.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", fila.index))
                Assert.AreEqual(100D, m_cuota.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", fila.index))

                Assert.AreEqual(600D, m_cuota.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", fila.index))
                Assert.AreEqual(333.33D, m_cuota.total_gastos_por_pagar("Iva"), String.Format("Cuota: {0}, Iva por pagar", fila.index))
                Assert.AreEqual(166.67D, m_cuota.total_gastos_por_pagar("Agua"), String.Format("Cuota: {0}, Agua por pagar", fila.index))
                Assert.AreEqual(100D, m_cuota.total_gastos_por_pagar("Escritura"), String.Format("Cuota: {0}, Escritura por pagar", fila.index))

                Assert.AreEqual(fila.total, m_cuota.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", fila.index))
            End If
        Next
    End Sub

    <Test()> Public Sub totales()
        ' Sums of the interest and handling columns over the ten regular rows; for example, the
        ' interest is 66.67 + 60.53 + … + 7.22 = 376.65. The expense rows add nothing.
        Assert.AreEqual(376.65D, m_venta.total_interes, "interes")
        Assert.AreEqual(659.15D, m_venta.total_manejo, "manejo")
        Assert.AreEqual(1800D, m_venta.total_gastos, "gastos")
    End Sub

End Class
End Namespace
