' NUnit fixtures that check Venta's schedule and payment allocation against figures worked out by
' hand. Each SetUp builds a fresh Venta through its properties, adds and sorts its gastos, then
' calls calcular_tabla() so that each test reads a schedule that is already built. The mora
' fixture then calls the dated calcular_tabla overload again after each payment is appended to the
' same list, so every step also sees all the earlier payments. The expected numbers follow from
' the rates: in the first rows, 8% and 14% a year on the capital balance give interes and manejo,
' and 2.5% a month on the unpaid balance gives mora.
Imports System
Imports System.Collections.Generic
Imports NUnit.Framework
Namespace Tests

    <TestFixture()> _
    Public Class Venta_Con_Gastos_Diluidos

        ''' <summary>
        ''' NUnit runs Init before every test, so each test starts from a newly calculated sale and
        ''' cannot see changes made by another test.
        ''' </summary>
        Private m_venta As Venta
        ''' <summary>
        ''' Expected rows in schedule order; each row's index is used to fetch the matching computed
        ''' Cuota.
        ''' </summary>
        Private tabla As List(Of Cuota)

        <SetUp()> _
        Public Sub Init()
            tabla = New List(Of Cuota)

            ' Row 1 worked through: 10000 × 0.08 / 12 = 66.67 interes and 10000 × 0.14 / 12 =
            ' 116.67 manejo. The capital of 920.24 leaves 9079.76, and row 2's 60.53 and 105.93
            ' are computed on that balance.
            tabla.Add(New Cuota(1, 1, "15/10/06", "Cuota", 920.24, 66.67, 116.67, 9079.76))
            tabla.Add(New Cuota(2, 2, "15/11/06", "Cuota", 937.12, 60.53, 105.93, 8142.64))
            tabla.Add(New Cuota(3, 3, "15/12/06", "Cuota", 954.3, 54.28, 95, 7188.34))
            tabla.Add(New Cuota(4, 4, "15/01/07", "Cuota", 971.8, 47.92, 83.86, 6216.54))
            tabla.Add(New Cuota(5, 5, "15/02/07", "Cuota", 989.61, 41.44, 72.53, 5226.93))
            tabla.Add(New Cuota(6, 6, "15/03/07", "Cuota", 1007.75, 34.85, 60.98, 4219.18))
            tabla.Add(New Cuota(7, 7, "15/04/07", "Cuota", 1026.23, 28.13, 49.22, 3192.95))
            tabla.Add(New Cuota(8, 8, "15/05/07", "Cuota", 1045.04, 21.29, 37.25, 2147.91))
            tabla.Add(New Cuota(9, 9, "15/06/07", "Cuota", 1064.2, 14.32, 25.06, 1083.71))
            ' The last row passes no capital balance argument; its capital of 1083.71 equals the
            ' previous row's remaining balance, which closes the loan.
            tabla.Add(New Cuota(10, 10, "15/07/07", "Cuota", 1083.71, 7.22, 12.65))

            m_venta = New Venta
            With m_venta
                .precio = 10000
                .interes_anual = 0.08
                .manejo_anual = 0.14
                .mora_mensual = 0.025
                .dias_gracia = 15
                .cantidad_cuotas = 10
                .fecha_primera_cuota = New Date(2006, 10, 15)
                ' With diluted gastos each gasto is spread evenly over the cuotas: across 10
                ' cuotas, Iva 1000, Agua 500 and Escritura 250 become 100, 50 and 25 per cuota,
                ' 175 in all.
                .gastos_diluidos = True
                .gastos.Add(New Gasto("Iva", 1000, 1))
                .gastos.Add(New Gasto("Agua", 500, 2))
                .gastos.Add(New Gasto("Escritura", 250, 3))
                ' Sorting before calcular_tabla fixes the positional order the tests rely on:
                ' gastos Item(0) is expected to be Iva, Item(1) Agua and Item(2) Escritura.
                .gastos.Sort(New GastoComparer())
                .calcular_tabla()


            End With

        End Sub

        ''' <summary>
        ''' 1278.58 = capital 920.24 + interes 66.67 + manejo 116.67 + 175 of diluted gastos, which
        ''' is the first row's full amount.
        ''' </summary>
        <Test()> Public Sub cuota_nivelada()
            Assert.AreEqual(1278.58D, m_venta.cuota_nivelada)
        End Sub

        ''' <summary>
        ''' With no interest or manejo, the levelled cuota is 10000 / 10 = 1000 plus 175 of diluted
        ''' gastos. calcular_tabla is never called here, so the test expects cuota_nivelada to
        ''' follow from the sale's settings alone.
        ''' </summary>
        <Test()> Public Sub cuota_nivelada_sin_intereses()
            Dim v As New Venta
            With v
                .precio = Convert.ToDecimal(10000)
                .interes_anual = Convert.ToDecimal(0)
                .manejo_anual = Convert.ToDecimal(0)
                .cantidad_cuotas = 10
                .gastos_diluidos = True
                .gastos.Add(New Gasto("Iva", 1000, 1))
                .gastos.Add(New Gasto("Agua", 500, 2))
                .gastos.Add(New Gasto("Escritura", 250, 3))
            End With

            Assert.AreEqual(1175D, v.cuota_nivelada)
        End Sub

        <Test()> Public Sub cantidad_cuotas_ordinarias()
            Assert.AreEqual(10, m_venta.cantidad_cuotas)
        End Sub

        ''' <summary>
        ''' With no payments applied, the whole cuota is still owed, so saldo_por_pagar equals
        ''' total. The default indexer with an empty name returns the sum of all the cuota's gastos
        ''' (175), and the unpaid-gastos total with an empty name must match it.
        ''' </summary>
        <Test()> Public Sub readonly_properties_cuota()
            Dim x As Cuota = m_venta.cuotas(1)
            With x
                Assert.AreEqual(1278.58D, .total)
                Assert.AreEqual(.total, .saldo_por_pagar)
                Assert.AreEqual(175D, x(""))
                Assert.AreEqual(x(""), .total_gastos_por_pagar(""))

            End With
        End Sub

        <Test()> Public Sub ListaCuotasConGastosDiluidos()
            For Each aCuota As Cuota In tabla
                Dim x As Cuota

                ' cuotas is 1-based, so the expected row's index is passed straight through.
                x = m_venta.cuotas(aCuota.index)
                With x

                    'Propiedades numericas, cantidades
                    Assert.AreEqual( _
                        aCuota.index, .index, _
                        String.Format("Cuota: {0}, index", aCuota.index))
                    Assert.AreEqual( _
                        aCuota.numero, .numero, _
                        String.Format("Cuota: {0}, numero", aCuota.index))
                    Assert.AreEqual( _
                        aCuota.fecha, .fecha, _
                        String.Format("Cuota: {0}, fecha", aCuota.index))
                    Assert.AreEqual( _
                        aCuota.tipo, .tipo, _
                        String.Format("Cuota: {0}, tipo", aCuota.index))
                    Assert.AreEqual( _
                        aCuota.interes, .interes, _
                        String.Format("Cuota: {0}, interes", aCuota.index))
                    Assert.AreEqual( _
                        aCuota.manejo, .manejo, _
                        String.Format("Cuota: {0}, manejo", aCuota.index))
                    Assert.AreEqual( _
                        aCuota.capital, .capital, _
                        String.Format("Cuota: {0}, capital", aCuota.index))
                    ' Gastos are checked by position, which depends on the sort done in Init.
                    Assert.AreEqual( _
                        100D, _
                        .gastos.Item(0).monto, _
                        String.Format("Cuota: {0}, Iva", aCuota.index))
                    Assert.AreEqual( _
                        50D, _
                        .gastos.Item(1).monto, _
                        String.Format("Cuota: {0}, Agua", aCuota.index))
                    Assert.AreEqual( _
                        25D, _
                        .gastos.Item(2).monto, _
                        String.Format("Cuota: {0}, Escritura", aCuota.index))
                    Assert.AreEqual( _
                        175D, _
                        x(""), _
                        String.Format("Cuota: {0}, total gastos", aCuota.index))

                    Assert.AreEqual( _
                        aCuota.saldo_capital, .saldo_capital, _
                        String.Format("Cuota: {0}, saldo capital", aCuota.index))
                    ' Before any payment, each por_pagar amount equals the full amount scheduled
                    ' for the row.
                    Assert.AreEqual( _
                        aCuota.interes, .interes_por_pagar, _
                        String.Format("Cuota: {0}, interes por pagar", aCuota.index))
                    Assert.AreEqual( _
                        aCuota.manejo, .manejo_por_pagar, _
                        String.Format("Cuota: {0}, manejo por pagar", aCuota.index))
                    Assert.AreEqual( _
                        aCuota.capital, .capital_por_pagar, _
                        String.Format("Cuota: {0}, capital por pagar", aCuota.index))
                    Assert.AreEqual( _
                        100D, _
                        .gastos.Item(0).monto_por_pagar, _
                        String.Format("Cuota: {0}, Iva por pagar", aCuota.index))
                    Assert.AreEqual( _
                        50D, _
                        .gastos.Item(1).monto_por_pagar, _
                        String.Format("Cuota: {0}, Agua por pagar", aCuota.index))
                    Assert.AreEqual( _
                        25D, _
                        .gastos.Item(2).monto_por_pagar, _
                        String.Format("Cuota: {0}, Escritura por pagar", aCuota.index))
                    Assert.AreEqual( _
                        175D, _
                        .total_gastos_por_pagar(""), _
                        String.Format("Cuota: {0}, total gastos por pagar", aCuota.index))

                    ' The expected saldo_por_pagar is the expected row's total plus the 175 of
                    ' diluted gastos.
                    Assert.AreEqual( _
                        aCuota.total + 175D, .saldo_por_pagar, _
                        String.Format("Cuota: {0}, saldo por pagar", aCuota.index))

                    ' A lookup by name, through the indexer or total_gastos_por_pagar, returns
                    ' that single gasto's share, unlike the empty-name totals above.
                    Assert.AreEqual( _
                        100D, _
                        x("Iva"), _
                        String.Format("Cuota: {0}, Iva", aCuota.index))
                    Assert.AreEqual( _
                        50D, _
                        x("Agua"), _
                        String.Format("Cuota: {0}, Agua", aCuota.index))
                    Assert.AreEqual( _
                        25D, _
                        x("Escritura"), _
                        String.Format("Cuota: {0}, Escritura", aCuota.index))

                    Assert.AreEqual( _
                        100D, _
                        .total_gastos_por_pagar("Iva"), _
                        String.Format("Cuota: {0}, Iva por pagar", aCuota.index))
                    Assert.AreEqual( _
                        50D, _
                        .total_gastos_por_pagar("Agua"), _
                        String.Format("Cuota: {0}, Agua por pagar", aCuota.index))
                    Assert.AreEqual( _
                        25D, _
                        .total_gastos_por_pagar("Escritura"), _
                        String.Format("Cuota: {0}, Escritura por pagar", aCuota.index))

                End With
            Next
        End Sub

        ''' <summary>
        ''' These are sums of the expected columns: interes 66.67 + 60.53 + … + 7.22 = 376.65 and
        ''' manejo 116.67 + 105.93 + … + 12.65 = 659.15. total_gastos is the undiluted 1000 + 500 +
        ''' 250.
        ''' </summary>
        <Test()> Public Sub totales()
            Assert.AreEqual(376.65D, m_venta.total_interes, "interes")
            Assert.AreEqual(659.15D, m_venta.total_manejo, "manejo")
            Assert.AreEqual(1750D, m_venta.total_gastos, "gastos")
        End Sub

    End Class

    <TestFixture()> _
    Public Class Una_Cuota_Con_Mora

        Private m_venta As Venta
        Private tabla As List(Of Cuota)

        <SetUp()> _
        Public Sub Init()
            tabla = New List(Of Cuota)

            tabla.Add(New Cuota(1, 1, "15/10/06", "Cuota", 920.24, 66.67, 116.67, 9079.76))

            m_venta = New Venta
            With m_venta
                ' One cuota with no interest or manejo, so the amount owed is precio 132800 plus
                ' gastos 15936 + 5000 + 9400 = 30336, 163136 in all.
                .precio = 132800
                .interes_anual = 0
                .manejo_anual = 0
                .mora_mensual = 0.025
                .dias_gracia = 15
                .cantidad_cuotas = 1
                ' A VB date literal is month/day/year, so the only cuota falls due on 30 January
                ' 2025.
                .fecha_primera_cuota = #1/30/2025#
                .gastos_diluidos = True
                .gastos.Add(New Gasto("Iva", 15936, 1))
                .gastos.Add(New Gasto("Agua", 5000, 2))
                .gastos.Add(New Gasto("Escritura", 9400, 3))
                .gastos.Sort(New GastoComparer())
                .calcular_tabla()

            End With

        End Sub

        <Test()> Public Sub CuotaParcial()
            Dim mora As Decimal = 134.28
            Dim lista_pagos As New List(Of IPago)
            ' Both receipts come before the due date; their combined 2000 is expected to go
            ' entirely to Iva, the first gasto after sorting.
            lista_pagos.Add(New Recibo("1", 1000, #12/7/2024#, TipoPago.Cuota))
            lista_pagos.Add(New Recibo("2", 1000, #12/23/2024#, TipoPago.Cuota))
            '1. Calcular al 1/3/2025
            m_venta.calcular_tabla(#3/1/2025#, lista_pagos, False)

            Dim cta_ctrl As Cuota = m_venta.cuotas(1)
            ' 163136 − 2000 paid = 161136; the mora of 4028.4 is 161136 × 0.025, one monthly rate
            ' applied to that balance.
            Assert.AreEqual(161136D, cta_ctrl.saldo_por_pagar_sin_mora)
            Assert.AreEqual(4028.4D, cta_ctrl.mora_por_pagar)
            'debo pagar todos los gastos
            Assert.AreEqual(2000D, cta_ctrl.total_gastos_pagados("Iva"))
            'no pago capital por que no he cubierto el total de lo diluido
            Assert.AreEqual(0D, cta_ctrl.capital_pagado)

            '2. Pago al 1/3/2025 la mora y pago el total, incluidos los gastos pendientes
            lista_pagos.Add(New Nota("N1", mora, #3/1/2025#, TipoPago.NotaAbono, 1, "Mora"))
            ' The nota (134.28) plus this receipt total 85164.40; with the earlier 2000 that makes
            ' 87164.40, which covers mora 4028.4, all gastos 30336 and 52800 of capital, leaving
            ' 80000 of capital unpaid.
            lista_pagos.Add(New Recibo("3", 85030.12D, #3/1/2025#, TipoPago.Cuota))
            m_venta.calcular_tabla(#3/1/2025#, lista_pagos, False)

            cta_ctrl = m_venta.cuotas(1)
            Assert.AreEqual(4028.4D, cta_ctrl.mora_pagada)
            Assert.AreEqual(15936D, cta_ctrl.total_gastos_pagados("Iva"))
            Assert.AreEqual(5000D, cta_ctrl.total_gastos_pagados("Agua"))
            Assert.AreEqual(9400D, cta_ctrl.total_gastos_pagados("Escritura"))
            Assert.AreEqual(528D * 100, cta_ctrl.capital_pagado)
            ' Item(2) is nota N1; its whole 134.28 is expected to have gone to mora.
            Assert.AreEqual(mora, lista_pagos.Item(2).mora_pagado)

            Assert.AreEqual(0D, m_venta.mora_por_pagar)

            '3. Al dia siguiente vuelvo a calcular la mora
            m_venta.calcular_tabla(#3/2/2025#, lista_pagos, False)
            ' Recalculating one day later with the same payments gives new mora of 2066.67 on the
            ' 80000 of capital still owed.
            Assert.AreEqual(2066.67D, m_venta.mora_por_pagar)

            '4. Pago 80,000 a cuenta del capital que vence 2/3/2025
            lista_pagos.Add(New Nota("N2", mora, #3/2/2025#, TipoPago.NotaAbono, 1, "Mora"))
            ' Mora is covered before capital: the nota pays 134.28, and the receipt first pays the
            ' rest of the mora, 2066.67 − 134.28 = 1932.39. That leaves 78067.61 for capital and
            ' 1932.39 of capital unpaid.
            lista_pagos.Add(New Recibo("4", 80000, #3/2/2025#, TipoPago.Cuota))
            m_venta.calcular_tabla(#3/2/2025#, lista_pagos, False)

            Assert.AreEqual(1932.39D, m_venta.total_capital - m_venta.capital_pagado)
            Assert.AreEqual(0D, m_venta.mora_por_pagar)
        End Sub

    End Class

End Namespace
