' Checks how a ten-instalment sale applies receipts of type Capital: which instalments end paid,
' what stays owed on each, and where due dates land afterwards. Init builds a fresh Venta before
' every test, so no test sees another's payments. Init also fills tabla, a hand-written reference
' schedule used only for expected indexes, dates and capital. Each test builds a list of Recibo
' objects and passes it, with a calculation date, to calcular_tabla. It then checks the sale's
' instalments, or its lista_pagos, against tabla. Most payment amounts come from the baseline
' schedule that Init's calcular_tabla produced, as capital plus that instalment's fee total.
Imports NUnit.Framework

Namespace Tests
<TestFixture()> _
Public Class Aplicar_Pagos_Capital

    ''' <summary>
    ''' Rebuilt by Init for every test, so each test starts from the unpaid baseline schedule.
    ''' </summary>
    Dim m_venta As Venta
    ''' <summary>
    ''' Reference schedule, zero-based, while instalment indexes start at 1; tests read it as
    ''' tabla.Item(c.index - 1).
    ''' </summary>
    Dim tabla As List(Of Cuota)

    <SetUp()> Public Sub Init()
        tabla = New List(Of Cuota)
        ' Capital values in the fifth position add up to exactly 10000, and the eighth position
        ' falls by each capital amount to 0 at row 10; for example 10000 - 920.24 = 9079.76.
        tabla.Add(New Cuota(1, 1, "15/10/06", "Cuota", 920.24, 66.67, 116.67, 9079.76))
        tabla.Add(New Cuota(2, 2, "15/11/06", "Cuota", 937.12, 60.53, 105.93, 8142.64))
        tabla.Add(New Cuota(3, 3, "15/12/06", "Cuota", 954.3, 54.28, 95, 7188.34))
        tabla.Add(New Cuota(4, 4, "15/01/07", "Cuota", 971.8, 47.92, 83.86, 6216.54))
        tabla.Add(New Cuota(5, 5, "15/02/07", "Cuota", 989.61, 41.44, 72.53, 5226.93))
        tabla.Add(New Cuota(6, 6, "15/03/07", "Cuota", 1007.75, 34.85, 60.98, 4219.18))
        tabla.Add(New Cuota(7, 7, "15/04/07", "Cuota", 1026.23, 28.13, 49.22, 3192.95))
        tabla.Add(New Cuota(8, 8, "15/05/07", "Cuota", 1045.04, 21.29, 37.25, 2147.91))
        tabla.Add(New Cuota(9, 9, "15/06/07", "Cuota", 1064.2, 14.32, 25.06, 1083.71))
        tabla.Add(New Cuota(10, 10, "15/07/07", "Cuota", 1083.71, 7.22, 12.65, 0))

        m_venta = New Venta
        With m_venta
            .precio = 10000
            .interes_anual = 0.08
            .manejo_anual = 0.14
            .mora_mensual = 0.025
            .dias_gracia = 15
            .cantidad_cuotas = 10
            .fecha_primera_cuota = #10/15/2006#
            ' With fees diluted, each fee is spread evenly over the 10 instalments: Iva 1000 gives
            ' 100, Agua 500 gives 50 and Escritura 250 gives 25, so 175 per instalment, as the
            ' 1095.24 assert below confirms.
            .gastos_diluidos = True

            Dim g As Gasto = Nothing
            g = New Gasto("Iva", 1000, 1)
            .gastos.Add(g)
            g = New Gasto("Agua", 500, 2)
            .gastos.Add(g)
            g = New Gasto("Escritura", 250, 3)
            .gastos.Add(g)
            ' The fee tests below expect this order after sorting: Iva at position 0, Agua at 1,
            ' Escritura at 2; the partial-payment tests depend on it, because fees are settled in
            ' that order.
            .gastos.Sort(New GastoComparer)

            ' Baseline schedule with no payments; the tests read capital and fee totals from it
            ' before applying receipts.
            .calcular_tabla()
        End With
    End Sub

    ''' <summary>
    ''' A receipt for exactly instalment 1's capital plus its fees, with no interest or handling,
    ''' must still leave it fully paid. Every later instalment must move one month earlier.
    ''' </summary>
    <Test()> Public Sub Una_Cuota_Completa()
        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/15/2006#
        ' cuotas(1) is the first instalment; its ("") value is the fee total, 175 here, so cif is
        ' 920.24 + 175 = 1095.24.
        Dim cif As Decimal = m_venta.cuotas(1).capital + m_venta.cuotas(1)("")

        pagos.Add(New Recibo("1", cif, fecha_pago, TipoPago.Capital))

        m_venta.calcular_tabla(fecha_pago, pagos, False)
        ' Enumerating the Venta walks its instalments; the branch separates the settled instalment
        ' from those that only shift.
        For Each c As Cuota In m_venta
            If c.index = 1 Then
                Assert.AreEqual(fecha_pago, c.fecha)
                Assert.IsTrue(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
                Assert.AreEqual(0D, c.saldo_por_pagar)
            Else
                ' c.index is 1-based and tabla is 0-based, hence the -1.
                Dim t As Cuota = tabla.Item(c.index - 1)
                Assert.AreEqual(t.index, c.index)
                ' Each unpaid instalment is expected one month before its reference date; for
                ' example, instalment 2 moves from 15/11/06 to 15/10/06.
                Assert.AreEqual(t.fecha.AddMonths(-1), c.fecha)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same scenario as Una_Cuota_Completa, but with the capital-payment cut-off date cleared
    ''' first, so the result must not depend on that cut-off.
    ''' </summary>
    <Test()> Public Sub Una_Cuota_Completa_Post_FechaCorte()
        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/15/2006#

        Dim cif As Decimal = m_venta.cuotas(1).capital + m_venta.cuotas(1)("")
        ' Pins the derived amount: 920.24 capital + 175 fees = 1095.24; if the dilution or the fee
        ' list changes, this assert fails before the schedule checks do.
        Assert.AreEqual(1095.24D, cif)

        pagos.Add(New Recibo("1", cif, fecha_pago, TipoPago.Capital))

        ' Esto es necesario, porque en la app se ingresaron datos de prueba con fechas
        ' incausas, afectando los resultados del calculo luego
        m_venta.fecha_corte_pagos_capital = Nothing

        m_venta.calcular_tabla(fecha_pago, pagos, False)
        For Each c As Cuota In m_venta
            If c.index = 1 Then
                Assert.AreEqual(fecha_pago, c.fecha)
                Assert.IsTrue(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
                Assert.AreEqual(0D, c.saldo_por_pagar)
            Else
                Dim t As Cuota = tabla.Item(c.index - 1)
                Assert.AreEqual(t.index, c.index)
                Assert.AreEqual(t.fecha.AddMonths(-1), c.fecha)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
            End If
        Next
    End Sub
    ''' <summary>
    ''' One receipt covering two whole instalments must settle both, and every remaining instalment
    ''' must move two months earlier.
    ''' </summary>
    <Test()> Public Sub Dos_Cuotas_Completas_Un_Recibo()
        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/15/2006#
        ' Sum of instalments 1 and 2, each capital plus its 175 of fees.
        Dim cif As Decimal = _
            (m_venta.cuotas(1).capital + m_venta.cuotas(1)("")) + _
            (m_venta.cuotas(2).capital + m_venta.cuotas(2)(""))

        pagos.Add(New Recibo("1", cif, fecha_pago, TipoPago.Capital))

        m_venta.calcular_tabla(fecha_pago, pagos, False)
        For Each c As Cuota In m_venta
            ' Both settled instalments are expected to carry the payment date, 15/10/06.
            If c.index < 3 Then
                Assert.AreEqual(fecha_pago, c.fecha)
                Assert.IsTrue(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
                Assert.AreEqual(0D, c.saldo_por_pagar)
            Else
                Dim t As Cuota = tabla.Item(c.index - 1)
                Assert.AreEqual(t.index, c.index)
                ' Instalment 3 moves from 15/12/06 to 15/10/06, and the others move likewise.
                Assert.AreEqual(t.fecha.AddMonths(-2), c.fecha)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Two receipts, each covering one whole instalment and both dated before 15/10/06. Both
    ''' instalments must end paid, and the rest must shift two months earlier.
    ''' </summary>
    <Test()> Public Sub Dos_Cuotas_Completas_Dos_Recibos()
        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/10/2006#
        Dim cif_1 As Decimal = (m_venta.cuotas(1).capital + m_venta.cuotas(1)(""))
        Dim fecha_pago_2 As Date = #10/13/2006#
        Dim cif_2 As Decimal = (m_venta.cuotas(2).capital + m_venta.cuotas(2)(""))

        pagos.Add(New Recibo("1", cif_1, fecha_pago, TipoPago.Capital))
        pagos.Add(New Recibo("2", cif_2, fecha_pago_2, TipoPago.Capital))

        ' The calculation date is the later receipt's date, so both receipts fall on or before it.
        m_venta.calcular_tabla(fecha_pago_2, pagos, False)
        For Each c As Cuota In m_venta
            If c.index < 3 Then
                ' Both paid instalments are expected at 15/10/2006, not at the receipt dates (10
                ' and 13 October): early receipts do not pull a due date before that day.
                Assert.AreEqual(#10/15/2006#, c.fecha)
                Assert.IsTrue(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
                Assert.AreEqual(0D, c.saldo_por_pagar)
            Else
                Dim t As Cuota = tabla.Item(c.index - 1)
                Assert.AreEqual(t.index, c.index)
                Assert.AreEqual(t.fecha.AddMonths(-2), c.fecha)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A receipt smaller than the fees must settle fees in order and leave capital untouched. Dates
    ''' and other instalments must not change.
    ''' </summary>
    <Test()> Public Sub Cuota_Parcial_Un_Recibo_gasto1()
        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/15/2006#

        ' 100 matches Iva's per-instalment share exactly.
        pagos.Add(New Recibo("1", 100D, fecha_pago, TipoPago.Capital))

        m_venta.calcular_tabla(fecha_pago, pagos, False)
        For Each c As Cuota In m_venta
            If c.index = 1 Then
                Assert.AreEqual(fecha_pago, c.fecha)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
                ' Iva, first in sort order, is fully paid.
                Assert.AreEqual(0D, c.gastos.Item(0).monto_por_pagar)
                ' 175 - 100 = 75 still owed, the Agua 50 plus the Escritura 25.
                Assert.AreEqual(75D, c.total_gastos_por_pagar(""))
                ' Capital is still the reference capital, because fees absorb the whole receipt
                ' before any capital is paid.
                Assert.AreEqual(tabla.Item(c.index - 1).capital, c.capital_por_pagar)
            Else
                Dim t As Cuota = tabla.Item(c.index - 1)
                Assert.AreEqual(t.index, c.index)
                ' A partial payment does not shift dates, unlike the full-instalment tests.
                Assert.AreEqual(t.fecha, c.fecha)
                ' Instalments the receipt never reached still owe their full total.
                Assert.AreEqual(c.total, c.saldo_por_pagar)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
            End If
        Next
    End Sub

    ''' <summary>
    ''' 150 covers Iva 100 plus Agua 50, leaving only Escritura.
    ''' </summary>
    <Test()> Public Sub Cuota_Parcial_Un_Recibo_gasto2()
        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/15/2006#

        pagos.Add(New Recibo("1", 150D, fecha_pago, TipoPago.Capital))

        m_venta.calcular_tabla(fecha_pago, pagos, False)
        For Each c As Cuota In m_venta
            If c.index = 1 Then
                Assert.AreEqual(fecha_pago, c.fecha)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
                Assert.AreEqual(0D, c.gastos.Item(0).monto_por_pagar)
                Assert.AreEqual(0D, c.gastos.Item(1).monto_por_pagar)
                ' 175 - 150 = 25, the Escritura share.
                Assert.AreEqual(25D, c.total_gastos_por_pagar(""))
                Assert.AreEqual(tabla.Item(c.index - 1).capital, c.capital_por_pagar)
            Else
                Dim t As Cuota = tabla.Item(c.index - 1)
                Assert.AreEqual(t.index, c.index)
                Assert.AreEqual(t.fecha, c.fecha)
                Assert.AreEqual(c.total, c.saldo_por_pagar)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
            End If
        Next
    End Sub

    ''' <summary>
    ''' 175 is exactly the fee total, so all three fees clear and capital remains whole.
    ''' </summary>
    <Test()> Public Sub Cuota_Parcial_Un_Recibo_gasto3()
        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/15/2006#

        pagos.Add(New Recibo("1", 175D, fecha_pago, TipoPago.Capital))

        m_venta.calcular_tabla(fecha_pago, pagos, False)
        For Each c As Cuota In m_venta
            If c.index = 1 Then
                Assert.AreEqual(fecha_pago, c.fecha)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
                Assert.AreEqual(0D, c.gastos.Item(0).monto_por_pagar)
                Assert.AreEqual(0D, c.gastos.Item(1).monto_por_pagar)
                Assert.AreEqual(0D, c.gastos.Item(2).monto_por_pagar)
                ' Every fee is settled, yet the instalment stays unpaid because its capital is
                ' still owed.
                Assert.AreEqual(0D, c.total_gastos_por_pagar(""))
                Assert.AreEqual(tabla.Item(c.index - 1).capital, c.capital_por_pagar)
            Else
                Dim t As Cuota = tabla.Item(c.index - 1)
                Assert.AreEqual(t.index, c.index)
                Assert.AreEqual(t.fecha, c.fecha)
                Assert.AreEqual(c.total, c.saldo_por_pagar)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
            End If
        Next
    End Sub
    ''' <summary>
    ''' A receipt covering all fees plus part of the capital: 865.18 = 175 fees + 690.18 capital.
    ''' Interest and handling owed must shrink in proportion to the capital paid.
    ''' </summary>
    <Test()> Public Sub Cuota_Parcial_Un_Recibo_gastos_y_capital_parcial()
        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/15/2006#

        pagos.Add(New Recibo("1", 865.18D, fecha_pago, TipoPago.Capital))

        m_venta.calcular_tabla(fecha_pago, pagos, False)

        For Each c As Cuota In m_venta
            If c.index = 1 Then
                Assert.AreEqual(fecha_pago, c.fecha)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
                Assert.AreEqual(0D, c.gastos.Item(0).monto_por_pagar)
                Assert.AreEqual(0D, c.gastos.Item(1).monto_por_pagar)
                Assert.AreEqual(0D, c.gastos.Item(2).monto_por_pagar)
                Assert.AreEqual(0D, c.total_gastos_por_pagar(""))
                ' 920.24 - 690.18 = 230.06 of capital left.
                Assert.AreEqual(tabla.Item(c.index - 1).capital - 690.18D, c.capital_por_pagar)
                ' 690.18 is exactly 75% of 920.24, so a quarter of the instalment's interest is
                ' expected to remain, rounded to 2 places with banker's rounding (ToEven).
                Assert.AreEqual( _
                    Decimal.Round(c.interes * 0.25D, 2, MidpointRounding.ToEven), _
                    c.interes_por_pagar, _
                    "Interes")
                ' Handling follows the same 25% rule as interest.
                Assert.AreEqual( _
                    Decimal.Round(c.manejo * 0.25D, 2, MidpointRounding.ToEven), _
                    c.manejo_por_pagar, _
                    "Manejo")
            Else
                Dim t As Cuota = tabla.Item(c.index - 1)
                Assert.AreEqual(t.index, c.index)
                ' Partial capital payment leaves every date in place.
                Assert.AreEqual(t.fecha, c.fecha)
                ' Instalments after the first still owe their full total.
                Assert.AreEqual( _
                    c.total, c.saldo_por_pagar, _
                    String.Format("Cuota {0}: {1}", c.index, c.saldo_por_pagar))
                Assert.IsFalse(c.pagada, String.Format( _
                            "Cuota {0}: {1}", _
                            c.index, _
                            c.saldo_por_pagar))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same 865.18 as the previous test, split into two receipts three days apart: 690.18 first,
    ''' then the 175 fee total. The expected state is identical, so the order of receipts must not
    ''' change how fees, capital, interest and handling end up.
    ''' </summary>
    <Test()> Public Sub Cuota_Parcial_Dos_Recibos()
        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/15/2006#

        ' Although this receipt matches the capital amount, fees are settled first. After this
        ' receipt alone, fees would take 175 and capital only 515.18; the second receipt brings
        ' the total to the same 865.18.
        pagos.Add(New Recibo("1", 690.18D, fecha_pago, TipoPago.Capital))
        pagos.Add(New Recibo("2", 175D, fecha_pago.AddDays(3), TipoPago.Capital))

        ' The calculation date is the later receipt's date, so both receipts are applied.
        m_venta.calcular_tabla(fecha_pago.AddDays(3), pagos, False)

        For Each c As Cuota In m_venta
            If c.index = 1 Then
                Assert.AreEqual(fecha_pago, c.fecha)
                Assert.IsFalse(c.pagada, String.Format( _
                                "Cuota {0}: {1}", _
                                c.index, _
                                c.saldo_por_pagar))
                Assert.AreEqual(0D, c.gastos.Item(0).monto_por_pagar)
                Assert.AreEqual(0D, c.gastos.Item(1).monto_por_pagar)
                Assert.AreEqual(0D, c.gastos.Item(2).monto_por_pagar)
                Assert.AreEqual(0D, c.total_gastos_por_pagar(""))
                Assert.AreEqual(tabla.Item(c.index - 1).capital - 690.18D, c.capital_por_pagar)
                Assert.AreEqual( _
                    Decimal.Round(c.interes * 0.25D, 2, MidpointRounding.ToEven), _
                    c.interes_por_pagar, _
                    "Interes")
                Assert.AreEqual( _
                    Decimal.Round(c.manejo * 0.25D, 2, MidpointRounding.ToEven), _
                    c.manejo_por_pagar, _
                    "Manejo")
            Else
                Dim t As Cuota = tabla.Item(c.index - 1)
                Assert.AreEqual(t.index, c.index)
                Assert.AreEqual(t.fecha, c.fecha)
                Assert.AreEqual( _
                    c.total, c.saldo_por_pagar, _
                    String.Format("Cuota {0}: {1}", c.index, c.saldo_por_pagar))
                Assert.IsFalse(c.pagada, String.Format( _
                            "Cuota {0}: {1}", _
                            c.index, _
                            c.saldo_por_pagar))
            End If
        Next
    End Sub

    ''' <summary>
    ''' One receipt settles instalments 1 to 3 and part of instalment 4. It checks the capital left
    ''' on instalment 4 and the dates of all four.
    ''' </summary>
    <Test()> Public Sub Varias_Cuotas_Capital_Fechas()
        ' Aplico pagos porteriores a la fecha del contrato, pero anteriores a la fecha
        ' de corte (15/10/2006 + 50d = 04/12/2006)

        Dim pagos As New List(Of IPago)
        Dim fecha_pago As Date = #10/17/2006#
        Dim f As Date = #10/15/2006#
        ' The last term is half of instalment 4's capital alone, with none of its fees.
        Dim cif As Decimal = _
            (m_venta.cuotas(1).capital + m_venta.cuotas(1)("")) + _
            (m_venta.cuotas(2).capital + m_venta.cuotas(2)("")) + _
            (m_venta.cuotas(3).capital + m_venta.cuotas(3)("")) + _
            (m_venta.cuotas(4).capital / 2D)

        pagos.Add(New Recibo("1", cif, fecha_pago, TipoPago.Capital))

        m_venta.calcular_tabla(fecha_pago, pagos, False)
        ' If instalment 4 carries 971.80 of capital as in tabla, half is 485.90; its 175 of fees
        ' take their share first, leaving 310.90 for capital, so 971.80 - 310.90 = 660.90 remains.
        Assert.AreEqual(660.9D, m_venta.cuotas(4).capital_por_pagar)
        Assert.IsTrue(m_venta.cuotas(1).pagada)
        ' Paid instalments stay at 15/10/2006 even though the receipt is dated 17/10.
        Assert.AreEqual(m_venta.cuotas(1).fecha, f, String.Format("Fecha de la cuota 1: {0}", m_venta.cuotas(1).fecha))
        Assert.IsTrue(m_venta.cuotas(2).pagada)
        Assert.AreEqual(m_venta.cuotas(2).fecha, f, String.Format("Fecha de la cuota 2: {0}", m_venta.cuotas(2).fecha))
        Assert.IsTrue(m_venta.cuotas(3).pagada)
        Assert.AreEqual(m_venta.cuotas(3).fecha, f, String.Format("Fecha de la cuota 3: {0}", m_venta.cuotas(3).fecha))
        Assert.IsFalse(m_venta.cuotas(4).pagada)
        ' Instalment 4 moves from 15/01/07 to 15/11/06, two months earlier.
        Assert.AreEqual(#11/15/2006#, m_venta.cuotas(4).fecha)

    End Sub

    ''' <summary>
    ''' Checks the breakdown recorded on each receipt, per component, after two receipts that each
    ''' cover one whole instalment's capital and fees.
    ''' </summary>
    <Test()> Public Sub RecibosPorRubro()
        Dim pagos As New List(Of IPago)

        pagos.Add(New Recibo( _
                        "1", _
                        m_venta.cuotas(1).capital + m_venta.cuotas(1)(""), _
                        #10/16/2006#, _
                        TipoPago.Capital _
                        ))
        pagos.Add(New Recibo( _
                       "2", _
                       m_venta.cuotas(2).capital + m_venta.cuotas(2)(""), _
                       #10/17/2006#, _
                       TipoPago.Capital _
                       ))

        ' The calculation date, 25/11/2006, falls after both receipts; the late-fee asserts below
        ' expect 0 regardless.
        m_venta.calcular_tabla(#11/25/2006#, pagos, False)

        ' pagos now points to the sale's own receipt list, the list that holds the per-component
        ' amounts read below; item 0 is receipt 1 and item 1 is receipt 2.
        pagos = m_venta.lista_pagos
        ' A capital receipt pays no interest and no handling; capital and fees take the whole
        ' amount.
        Assert.AreEqual(0D, pagos.Item(0).interes_pagado)
        Assert.AreEqual(0D, pagos.Item(0).manejo_pagado)
        ' Fees must appear on the receipt in the instalment's sort order.
        Assert.AreEqual("Iva", pagos.Item(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos.Item(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos.Item(0).gastos_pagados(2).concepto)
        ' Each recorded fee amount must equal the matching fee on the instalment, 100 for Iva
        ' here; the message names the concept to show which fee failed.
        Assert.AreEqual( _
            m_venta.cuotas(1).gastos.Item(0).monto, _
            pagos.Item(0).gastos_pagados(0).monto, _
            m_venta.cuotas(1).gastos.Item(0).concepto & ": " & _
            pagos.Item(index:=0).gastos_pagados(0).concepto)
        Assert.AreEqual( _
            m_venta.cuotas(1).gastos.Item(1).monto, _
            pagos.Item(0).gastos_pagados(1).monto, _
            m_venta.cuotas(1).gastos.Item(1).concepto & ": " & _
            pagos.Item(index:=0).gastos_pagados(1).concepto)
        Assert.AreEqual( _
            m_venta.cuotas(1).gastos.Item(2).monto, _
            pagos.Item(0).gastos_pagados(2).monto, _
            m_venta.cuotas(1).gastos.Item(2).concepto & ": " & _
            pagos.Item(index:=0).gastos_pagados(2).concepto)
        ' No late fee is taken from the receipt.
        Assert.AreEqual(0D, pagos.Item(index:=0).mora_pagado)
        ' The rest of the receipt, after 175 of fees, goes entirely to capital; for instalment 1
        ' that is 920.24.
        Assert.AreEqual(m_venta.cuotas(1).capital, pagos.Item(index:=0).capital_pagado)

        ' Receipt 2 is held to the same rules against instalment 2.
        Assert.AreEqual(0D, pagos.Item(1).interes_pagado)
        Assert.AreEqual(0D, pagos.Item(1).manejo_pagado)
        Assert.AreEqual("Iva", pagos.Item(1).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos.Item(1).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos.Item(1).gastos_pagados(2).concepto)
        Assert.AreEqual( _
            m_venta.cuotas(2).gastos.Item(0).monto, _
            pagos.Item(1).gastos_pagados(0).monto, _
            m_venta.cuotas(2).gastos.Item(0).concepto & ": " & _
            pagos.Item(index:=1).gastos_pagados(0).concepto)
        Assert.AreEqual( _
            m_venta.cuotas(2).gastos.Item(1).monto, _
            pagos.Item(1).gastos_pagados(1).monto, _
            m_venta.cuotas(2).gastos.Item(1).concepto & ": " & _
            pagos.Item(index:=1).gastos_pagados(1).concepto)
        Assert.AreEqual( _
            m_venta.cuotas(2).gastos.Item(2).monto, _
            pagos.Item(1).gastos_pagados(2).monto, _
            m_venta.cuotas(2).gastos.Item(2).concepto & ": " & _
            pagos.Item(index:=1).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos.Item(index:=1).mora_pagado)
        Assert.AreEqual(m_venta.cuotas(2).capital, pagos.Item(index:=1).capital_pagado)
    End Sub

End Class

End Namespace
