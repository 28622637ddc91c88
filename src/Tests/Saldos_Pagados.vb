' Checks how payments made against a ten-installment sale with diluted expenses are split into
' paid capital, interest, handling fee, late charge and expenses. Init rebuilds the expected rows
' in tabla and a fresh Venta before every test. Each test then builds a payment list and passes it
' to calcular_tabla with a cutoff date before reading the paid totals. The sale is read by
' installment index, so cuotas(1) pairs with tabla(0).
Imports NUnit.Framework

Namespace Tests
<TestFixture()> Public Class Saldos_Pagados
    Private m_venta As Venta
    Private tabla As List(Of Cuota)

    <SetUp()> Public Sub Init()
        tabla = New List(Of Cuota)
        ' Interest 66.67 = 10000 × 0.08 / 12 and handling 116.67 = 10000 × 0.14 / 12 are taken on
        ' the full price, and the remaining capital is 9079.76 = 10000 − 920.24. Each row's
        ' capital, interest and handling add to 1103.58.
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

        m_venta = New Venta

        With m_venta
            .precio = 10000
            .interes_anual = 0.08
            .manejo_anual = 0.14
            .mora_mensual = 0.025
            .dias_gracia = 15
            .cantidad_cuotas = 10
            .fecha_primera_cuota = #10/15/2006#
            ' With expenses diluted, the asserts expect each installment to carry a tenth of every
            ' expense: Iva 100, Agua 50 and Escritura 25, 175 in all.
            .gastos_diluidos = True

            .gastos.Add(New Gasto("Iva", 1000, 1))
            .gastos.Add(New Gasto("Agua", 500, 2))
            .gastos.Add(New Gasto("Escritura", 250, 3))
            .gastos.Sort(New GastoComparer())

            ' Builds the schedule with no payments; each test later calls the overload that takes
            ' a cutoff date and a payment list.
            .calcular_tabla()

        End With
    End Sub

    <Test()> Public Sub CuotaCompletaRecibos()
        Dim lista As New List(Of IPago)
        Dim fecha As Date = #11/15/2006#
        ' The first installment's exact amount plus the 33.03 late charge the test expects on this
        ' date, so every component is paid in full with nothing left over.
        Dim monto As Decimal = m_venta.cuotas(1).total + 33.03D
        lista.Add(New Recibo("1", monto, fecha, TipoPago.Cuota))
        m_venta.calcular_tabla(fecha, lista, False)

        Assert.AreEqual(tabla(0).capital, m_venta.capital_pagado)
        Assert.AreEqual(tabla(0).interes, m_venta.interes_pagado)
        Assert.AreEqual(tabla(0).manejo, m_venta.manejo_pagado)
        Assert.AreEqual(33.03D, m_venta.mora_pagado)
        ' An empty name asks for the sum over all expenses, and a name asks for that expense
        ' alone.
        Assert.AreEqual(175D, m_venta.gastos_pagado(""))
        Assert.AreEqual(100D, m_venta.gastos_pagado("Iva"))
        Assert.AreEqual(50D, m_venta.gastos_pagado("Agua"))
        Assert.AreEqual(25D, m_venta.gastos_pagado("Escritura"))
    End Sub

    <Test()> Public Sub DosCuotasCompletasRecibos()
        Dim lista As New List(Of IPago)
        lista.Add(New Recibo("1", m_venta.cuotas(1).total + 33.03D, #11/15/2006#, TipoPago.Cuota))
        ' Paid ten days after its due date, inside the 15 grace days; the test expects no further
        ' late charge, so mora stays at 33.03.
        lista.Add(New Recibo("2", m_venta.cuotas(2).total, #11/25/2006#, TipoPago.Cuota))
        m_venta.calcular_tabla(#11/25/2006#, lista, False)

        Assert.AreEqual(tabla(0).capital + tabla(1).capital, m_venta.capital_pagado)
        Assert.AreEqual(tabla(0).interes + tabla(1).interes, m_venta.interes_pagado)
        Assert.AreEqual(tabla(0).manejo + tabla(1).manejo, m_venta.manejo_pagado)
        Assert.AreEqual(33.03D, m_venta.mora_pagado)
        Assert.AreEqual(350D, m_venta.gastos_pagado(""))
        Assert.AreEqual(200D, m_venta.gastos_pagado("Iva"))
        Assert.AreEqual(100D, m_venta.gastos_pagado("Agua"))
        Assert.AreEqual(50D, m_venta.gastos_pagado("Escritura"))
    End Sub

    ''' <summary>
    ''' On 11/25/2006 only the 10/15 installment is overdue; the nine others, all still owed, are
    ''' the balance yet to fall due.
    ''' </summary>
    <Test()> Public Sub SaldoPorVencer()
        Dim tc As New TablaCuotas(m_venta)
        tc.calcular_tabla(#11/25/2006#, New List(Of IPago), Nothing)

        Assert.AreEqual(tc.total_por_pagar - tc.cuotas(0).saldo_por_pagar, tc.saldo_por_vencer)
        Assert.AreEqual(tc.cuotas(0).saldo_por_pagar, tc.saldo_vencido)
    End Sub

    <Test()> Public Sub CuotaParcialRecibos()
        Dim lista As New List(Of IPago)
        lista.Add(New Recibo("1", 1000, #11/15/2006#, TipoPago.Cuota))
        m_venta.calcular_tabla(#11/25/2006#, lista, False)

        ' Worked split of the 1000: 1000 − 33.03 mora − 175 expenses − 66.67 interest − 116.67
        ' handling = 608.63. That equals 920.24 − 278.58 − 33.03, where 278.58 is the shortfall
        ' against 920.24 + 66.67 + 116.67 + 175 = 1278.58. Capital is expected to absorb it while
        ' every other item is paid in full.
        Assert.AreEqual(tabla(0).capital - 278.58D - 33.03D, m_venta.capital_pagado)
        Assert.AreEqual(tabla(0).interes, m_venta.interes_pagado)
        Assert.AreEqual(tabla(0).manejo, m_venta.manejo_pagado)
        Assert.AreEqual(33.03D, m_venta.mora_pagado)
        Assert.AreEqual(175D, m_venta.gastos_pagado(""))
        Assert.AreEqual(100D, m_venta.gastos_pagado("Iva"))
        Assert.AreEqual(50D, m_venta.gastos_pagado("Agua"))
        Assert.AreEqual(25D, m_venta.gastos_pagado("Escritura"))
    End Sub

    <Test()> Public Sub MoraNotas()
        Dim lista As New List(Of IPago)
        Dim fecha As Date = #11/15/2006#
        Dim monto As Decimal = 33.03
        ' A credit note aimed at installment index 1 and the item "Mora" is expected to land on
        ' the late charge only.
        lista.Add(New Nota("1", monto, fecha, TipoPago.NotaAbono, 1, "Mora"))
        m_venta.calcular_tabla(fecha, lista, False)

        Assert.AreEqual(33.03D, m_venta.lista_pagos(0).mora_pagado)
        Assert.AreEqual(0D, m_venta.lista_pagos(0).capital_pagado)
        Assert.AreEqual(0D, m_venta.lista_pagos(0).interes_pagado)
        Assert.AreEqual(0D, m_venta.lista_pagos(0).manejo_pagado)
        ' The processed payment is expected to hold one expense entry per sale expense, each left
        ' at zero here.
        Assert.AreEqual(0D, m_venta.lista_pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, m_venta.lista_pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, m_venta.lista_pagos(0).gastos_pagados(2).monto)

        Assert.AreEqual(0D, m_venta.gastos_pagado("Iva"))
        Assert.AreEqual(0D, m_venta.gastos_pagado("Agua"))
        Assert.AreEqual(0D, m_venta.gastos_pagado("Escritura"))
    End Sub
End Class
End Namespace
