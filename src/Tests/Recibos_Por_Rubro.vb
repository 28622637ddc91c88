' Sets up an installment sale of 13000 with 3000 down in a single installment, ten monthly
' installments, 8% annual interest, 14% annual handling, a 2.5% monthly late fee, 15 grace days
' and three expenses diluted over the installments, then checks how receipts are split against it.
' Each test builds Recibo objects, passes them with a calculation date to calcular_tabla and reads
' the allocated receipts back through lista_pagos, so the calls must come in that order: build,
' calculate, read. SetUp rebuilds the sale before every test, so no state carries from one test to
' the next. Most tests end by checking that a receipt's amount equals the sum of its capital,
' interest, handling, late fee and three expense shares, so no part of a receipt is left
' unallocated.
Imports System
Imports NUnit.Framework
Imports System.Collections.Generic

Namespace Tests

''' <summary>
''' Every test follows the same pattern: receipts in, calcular_tabla with a cut-off date,
''' lista_pagos out, then assertions per receipt and sometimes per installment through
''' m_venta.cuotas.
''' </summary>
<TestFixture()> Public Class Recibos_Por_Rubro

    ''' <summary>
    ''' The sale under test; Init replaces it before each test, so a test may change it freely.
    ''' </summary>
    Private m_venta As Venta
    ''' <summary>
    ''' Fixed list of installment rows built in Init; its figures follow the level-payment
    ''' arithmetic traced below.
    ''' </summary>
    Private tabla As List(Of Cuota)

    ''' <summary>
    ''' NUnit needs a public parameterless constructor to create the fixture; all setup lives in
    ''' Init instead.
    ''' </summary>
    Public Sub New()
        ' Do nothing
    End Sub

    ''' <summary>
    ''' Runs before every test, so each test starts from the same freshly calculated sale.
    ''' </summary>
    <SetUp()> Public Sub Init()
        tabla = New List(Of Cuota)
        ' CDate parses these strings with the current culture, so they read as day/month/year only
        ' under a culture with that order; the #...# literals used elsewhere are
        ' culture-independent.
        tabla.Add( _
            New Cuota(1, 1, CDate("15/09/06"), "Enganche", 3000, 0, 0, 0))
        ' The figures chain: 920.24 + 9079.76 = 10000 (price minus down payment), 66.67 = 10000 ×
        ' 0.08 / 12 and 116.67 = 10000 × 0.14 / 12, and 920.24 + 66.67 + 116.67 = 1103.58.
        tabla.Add( _
            New Cuota(2, 1, CDate("15/10/06"), "Cuota", 920.24, 66.67, 116.67, 9079.76))
        ' Interest and handling here come from the previous row's balance: 9079.76 × 0.08 / 12 =
        ' 60.53 and 9079.76 × 0.14 / 12 = 105.93; 937.12 + 60.53 + 105.93 is again 1103.58, and
        ' 9079.76 − 937.12 = 8142.64.
        tabla.Add( _
            New Cuota(3, 2, CDate("15/11/06"), "Cuota", 937.12, 60.53, 105.93, 8142.64))
        tabla.Add( _
            New Cuota(4, 3, CDate("15/12/06"), "Cuota", 954.3, 54.28, 95.0, 7188.34))
        tabla.Add( _
            New Cuota(5, 4, CDate("15/01/07"), "Cuota", 971.8, 47.92, 83.86, 6216.54))
        tabla.Add( _
            New Cuota(6, 5, CDate("15/02/07"), "Cuota", 989.61, 41.44, 72.53, 5226.93))
        tabla.Add( _
            New Cuota(7, 6, CDate("15/03/07"), "Cuota", 1007.75, 34.85, 60.98, 4219.18))
        tabla.Add( _
            New Cuota(8, 7, CDate("15/04/07"), "Cuota", 1026.23, 28.13, 49.22, 3192.95))
        tabla.Add( _
            New Cuota(9, 8, CDate("15/05/07"), "Cuota", 1045.04, 21.29, 37.25, 2147.91))
        tabla.Add( _
            New Cuota(10, 9, CDate("15/06/07"), "Cuota", 1064.2, 14.32, 25.06, 1083.71))
        ' The last row's first amount equals the previous balance, 1083.71, so its balance drops
        ' to exactly 0.
        tabla.Add( _
            New Cuota(11, 10, CDate("15/07/07"), "Cuota", 1083.71, 7.22, 12.65, 0))

        m_venta = New Venta
        With m_venta
            .precio = 13000
            ' Annual rates written as fractions: 8% interest and 14% handling.
            .interes_anual = .08
            .manejo_anual = .14
            ' The late fee is a monthly fraction; the expected late fees below match 2.5% of the
            ' amount owed for the days late over 30.
            .mora_mensual = 0.025
            ' Receipts up to 15 days after a due date are expected to carry no late fee, as the
            ' two-receipt test paid on 9/25 shows.
            .dias_gracia = 15
            .cantidad_cuotas = 10
            .enganche = 3000
            .cantidad_cuotas_enganche = 1
            .fecha_primera_cuota_enganche = #9/15/2006#
            .fecha_primera_cuota = #10/15/2006#
            ' With dilution on, the expenses are spread over the monthly installments; the tests
            ' expect the down payment to carry none of them.
            .gastos_diluidos = True
            ' The tests read expense shares by index 0 to 2 and expect Iva, Agua, Escritura in
            ' that order, so the order after the sort below matters.
            .gastos.Add(New Gasto("Iva", 1000, 1))
            .gastos.Add(New Gasto("Agua", 500, 2))
            .gastos.Add(New Gasto("Escritura", 250, 3))
            ' Sorted before calcular_tabla so the per-installment expense lists are built in the
            ' order the tests index.
            .gastos.Sort(New GastoComparer)
            ' Runs last so the schedule is built from every setting above.
            .calcular_tabla()
        End With
    End Sub

    ''' <summary>
    ''' A half down payment on its due date: all of it goes to capital, with no interest, handling,
    ''' expenses or late fee.
    ''' </summary>
    <Test()> Public Sub Enganche_Parcial_Sin_Mora()
        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("Enganche", 1500, #9/15/2006#, TipoPago.Cuota))
        ' Recalculates the schedule applying the receipts up to the given date; each test passes
        ' False as the third argument.
        m_venta.calcular_tabla(#9/15/2006#, pagos, False)
        ' The test then reads the allocated receipts from the sale rather than from the list it
        ' built.
        pagos = m_venta.lista_pagos()

        Assert.AreEqual(1500D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        ' Expense shares are reported even when zero, one per configured expense, in the sorted
        ' order.
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        Assert.AreEqual(0D, pagos(0).mora_pagado)
        With pagos(0)
            ' Sum check: the receipt's amount must equal every allocated part, so nothing is lost
            ' or double counted; it assumes exactly three expenses.
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    ''' <summary>
    ''' The full 3000 on the due date all goes to capital.
    ''' </summary>
    <Test()> Public Sub Enganche_Completo_Sin_Mora()
        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("Enganche", 3000, #9/15/2006#, TipoPago.Cuota))
        m_venta.calcular_tabla(#9/15/2006#, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual(3000D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        Assert.AreEqual(0D, pagos(0).mora_pagado)
        With pagos(0)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    ''' <summary>
    ''' Paid on 10/15/2006, 30 days after the 9/15 due date and past the 15 grace days, so a late
    ''' fee applies.
    ''' </summary>
    <Test()> Public Sub Enganche_Parcial_Con_Mora()
        Dim pagos As New List(Of IPago)
        ' 75 matches 3000 × 0.025, one month at the monthly rate on the whole down payment; the
        ' partial case expects the same 75 as the complete case.
        Dim mora As Decimal = 75
        Dim fecha As Date = #10/15/2006#
        pagos.Add(New Recibo("Enganche", 1500 + mora, fecha, TipoPago.Cuota))
        m_venta.calcular_tabla(fecha, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual(1500D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        ' The late fee is taken out first in effect, leaving exactly 1500 for capital.
        Assert.AreEqual(mora, pagos(0).mora_pagado)
        With pagos(0)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    <Test()> Public Sub Enganche_Completo_Con_Mora()
        Dim pagos As New List(Of IPago)
        Dim mora As Decimal = 75
        Dim fecha As Date = #10/15/2006#
        pagos.Add(New Recibo("Enganche", 3000 + mora, fecha, TipoPago.Cuota))
        m_venta.calcular_tabla(fecha, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual(3000D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        Assert.AreEqual(mora, pagos(0).mora_pagado)
        With pagos(0)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    ''' <summary>
    ''' Two receipts of 750 each, ten days apart, both within the grace period.
    ''' </summary>
    <Test()> Public Sub Enganche_Parcial_Sin_Mora_Dos_Pagos()
        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("Enganche", 750, #9/15/2006#, TipoPago.Cuota))
        ' 9/25 is 10 days after the 9/15 due date, inside the 15 grace days, so the expected late
        ' fee stays 0.
        pagos.Add(New Recibo("Enganche2", 750, #9/25/2006#, TipoPago.Cuota))
        m_venta.calcular_tabla(#9/25/2006#, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual(750D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        Assert.AreEqual(0D, pagos(0).mora_pagado)
        With pagos(0)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With

        Assert.AreEqual(750D, pagos(1).capital_pagado)
        Assert.AreEqual(0D, pagos(1).interes_pagado)
        Assert.AreEqual(0D, pagos(1).manejo_pagado)
        Assert.AreEqual("Iva", pagos(1).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(1).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(1).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(1).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(1).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(1).gastos_pagados(2).monto)
        Assert.AreEqual(0D, pagos(1).mora_pagado)
        With pagos(1)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    ''' <summary>
    ''' The same split with the down payment completed by the second receipt; each receipt's capital
    ''' equals its amount.
    ''' </summary>
    <Test()> Public Sub Enganche_Completo_Sin_Mora_Dos_Pagos()
        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("Enganche", 1500, #9/15/2006#, TipoPago.Cuota))
        pagos.Add(New Recibo("Enganche2", 1500, #9/25/2006#, TipoPago.Cuota))
        m_venta.calcular_tabla(#9/25/2006#, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual(1500D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        Assert.AreEqual(0D, pagos(0).mora_pagado)
        With pagos(0)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With

        Assert.AreEqual(1500D, pagos(1).capital_pagado)
        Assert.AreEqual(0D, pagos(1).interes_pagado)
        Assert.AreEqual(0D, pagos(1).manejo_pagado)
        Assert.AreEqual("Iva", pagos(1).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(1).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(1).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(1).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(1).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(1).gastos_pagados(2).monto)
        Assert.AreEqual(0D, pagos(1).mora_pagado)
        With pagos(1)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    ''' <summary>
    ''' Both receipts are late; each carries 75 on top of its 750 of capital.
    ''' </summary>
    <Test()> Public Sub Enganche_Parcial_Con_Mora_Dos_Pagos()
        Dim pagos As New List(Of IPago)
        Dim mora As Decimal = 75
        Dim fecha As Date = #10/15/2006#
        pagos.Add(New Recibo("Enganche", 750 + mora, fecha, TipoPago.Cuota))
        ' The second receipt is 40 days after the due date, yet the test expects the same 75 late
        ' fee as the first.
        pagos.Add(New Recibo("Enganche2", 750 + mora, fecha.AddDays(10), TipoPago.Cuota))
        m_venta.calcular_tabla(fecha.AddDays(10), pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual(750D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        Assert.AreEqual(mora, pagos(0).mora_pagado)
        With pagos(0)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With

        Assert.AreEqual(750D, pagos(1).capital_pagado)
        Assert.AreEqual(0D, pagos(1).interes_pagado)
        Assert.AreEqual(0D, pagos(1).manejo_pagado)
        Assert.AreEqual("Iva", pagos(1).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(1).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(1).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(1).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(1).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(1).gastos_pagados(2).monto)
        Assert.AreEqual(mora, pagos(1).mora_pagado)
        With pagos(1)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    ''' <summary>
    ''' Posts a single late receipt for the full down payment, 40 days after its due date.
    ''' </summary>
    <Test()> Public Sub Enganche_Completo_Con_Mora_Dos_Pagos()
        Dim pagos As New List(Of IPago)
        ' 100 matches 3000 × 0.025 × 40 / 30, the monthly rate prorated over the 40 days from 9/15
        ' to 10/25.
        Dim mora As Decimal = 100
        Dim fecha As Date = #10/25/2006#
        pagos.Add(New Recibo("Enganche", 3000 + mora, fecha, TipoPago.Cuota))
        m_venta.calcular_tabla(fecha, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual(3000D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        Assert.AreEqual(mora, pagos(0).mora_pagado)
        With pagos(0)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    ''' <summary>
    ''' The first monthly installment, due 10/15/2006, is paid in full on 11/15/2006, past the grace
    ''' period.
    ''' </summary>
    <Test()> Public Sub Cuota_Completa_Con_Mora()
        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("Enganche", 3000, #9/15/2006#, TipoPago.Cuota))
        ' The amount is chosen so that, after the installment's own parts, the rest is the late
        ' fee checked below.
        pagos.Add(New Recibo("1", 1311.61D, #11/15/2006#, TipoPago.Cuota))
        m_venta.calcular_tabla(#11/25/2006#, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual("Enganche", pagos(0).numero)
        Assert.IsTrue(m_venta.cuotas(1).pagada)
        Assert.AreEqual(3000D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        Assert.AreEqual(0D, pagos(0).mora_pagado)
        With pagos(0)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
        ' The monthly receipt is checked against cuotas(2), the first monthly installment;
        ' cuotas(1) is the down payment.
        Assert.AreEqual(m_venta.cuotas(2).interes, pagos(1).interes_pagado)
        Assert.AreEqual(m_venta.cuotas(2).manejo, pagos(1).manejo_pagado)
        Assert.AreEqual("Iva", pagos(1).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(1).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(1).gastos_pagados(2).concepto)
        Assert.AreEqual(m_venta.cuotas(2).gastos(0).monto, pagos(1).gastos_pagados(0).monto, _
            m_venta.cuotas(2).gastos(0).concepto & ": " & pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual(m_venta.cuotas(2).gastos(1).monto, pagos(1).gastos_pagados(1).monto, _
            m_venta.cuotas(2).gastos(1).concepto & ": " & pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual(m_venta.cuotas(2).gastos(2).monto, pagos(1).gastos_pagados(2).monto, _
            m_venta.cuotas(2).gastos(2).concepto & ": " & pagos(0).gastos_pagados(2).concepto)
        ' With the other parts equal to cuotas(2) and the sum check below, 33.03 is whatever
        ' 1311.61 leaves after that installment's capital, interest, handling and expenses.
        Assert.AreEqual(33.03D, pagos(1).mora_pagado)
        Assert.AreEqual(m_venta.cuotas(2).capital, pagos(1).capital_pagado)
        With pagos(1)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    ''' <summary>
    ''' One on-time receipt pays the first monthly installment in full and spills 400 into the next
    ''' one.
    ''' </summary>
    <Test()> Public Sub Cuota_Completa_Y_Siguiente_Parcial_Un_Recibo()
        Dim pagos As New List(Of IPago)
        ' Pays exactly the down-payment installment's total, so the receipt is expected to be all
        ' capital.
        pagos.Add(New Recibo("Enganche", m_venta.cuotas(1).total, #9/15/2006#, TipoPago.Cuota))
        ' Paid on the first monthly due date, so no late fee is expected.
        pagos.Add(New Recibo("1", m_venta.cuotas(2).total + 400, #10/15/2006#, TipoPago.Cuota))
        m_venta.calcular_tabla(#10/15/2006#, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual("Enganche", pagos(0).numero)
        Assert.IsTrue(m_venta.cuotas(1).pagada)
        Assert.AreEqual(3000D, pagos(0).capital_pagado)
        Assert.AreEqual(0D, pagos(0).interes_pagado)
        Assert.AreEqual(0D, pagos(0).manejo_pagado)
        Assert.AreEqual("Iva", pagos(0).gastos_pagados(0).concepto)
        Assert.AreEqual("Agua", pagos(0).gastos_pagados(1).concepto)
        Assert.AreEqual("Escritura", pagos(0).gastos_pagados(2).concepto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(0).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(1).monto)
        Assert.AreEqual(0D, pagos(0).gastos_pagados(2).monto)
        Assert.AreEqual(0D, pagos(0).mora_pagado)
        With pagos(0)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
        ' The 400 surplus must fully cover cuota 3's interest, handling and expenses before
        ' reaching its capital, which holds as long as 400 exceeds those items.
        Assert.AreEqual(m_venta.cuotas(2).interes + m_venta.cuotas(3).interes, pagos(1).interes_pagado)
        Assert.AreEqual(m_venta.cuotas(2).manejo + m_venta.cuotas(3).manejo, pagos(1).manejo_pagado)
        Assert.AreEqual(m_venta.cuotas(2).gastos(0).monto + m_venta.cuotas(3).gastos(0).monto, pagos(1).gastos_pagados(0).monto)
        Assert.AreEqual(m_venta.cuotas(2).gastos(1).monto + m_venta.cuotas(3).gastos(1).monto, pagos(1).gastos_pagados(1).monto)
        Assert.AreEqual(m_venta.cuotas(2).gastos(2).monto + m_venta.cuotas(3).gastos(2).monto, pagos(1).gastos_pagados(2).monto)
        Assert.AreEqual(0D, pagos(1).mora_pagado)
        ' Only the part of cuota 3's capital not left in capital_por_pagar counts as paid; the
        ' rest of the 400 ends up there.
        Assert.AreEqual(m_venta.cuotas(2).capital + m_venta.cuotas(3).capital - m_venta.cuotas(3).capital_por_pagar, pagos(1).capital_pagado)
        With pagos(1)
            Assert.AreEqual(.monto, .capital_pagado + .interes_pagado + .manejo_pagado + .mora_pagado + .gastos_pagados(0).monto + .gastos_pagados(1).monto + .gastos_pagados(2).monto)
        End With
    End Sub

    ''' <summary>
    ''' A single 4000 receipt on 1/1/2007 catches up on installments due 10/15, 11/15 and 12/15.
    ''' </summary>
    <Test()> Public Sub pagoCuotaAtrasada()
        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("Enganche", 3000, #9/15/2006#, TipoPago.Cuota))
        ' Paid after three due dates have passed, so the receipt first clears overdue amounts and
        ' late fees.
        pagos.Add(New Recibo("1", 4000, #1/1/2007#, TipoPago.Cuota))
        ' The cut-off 1/2/2007 is before the 1/15/2007 due date of the next installment.
        m_venta.calcular_tabla(#1/2/2007#, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual("Enganche", pagos(0).numero)
        Assert.IsTrue(m_venta.cuotas(1).pagada)
        Assert.AreEqual(0D, pagos(0).atrasado_pagado)
        Assert.AreEqual("1", pagos(1).numero)
        Assert.IsTrue(m_venta.cuotas(2).pagada)
        Assert.IsTrue(m_venta.cuotas(3).pagada)
        Assert.IsTrue(m_venta.cuotas(4).pagada)
        ' Cuota 5 is due on 1/15/2007, after both the receipt and the cut-off, so it stays unpaid.
        Assert.IsFalse(m_venta.cuotas(5).pagada)
        ' Late fee and overdue amount are checked separately; the down-payment receipt, paid on
        ' time, reports no overdue amount.
        Assert.AreEqual(151.3D, pagos(1).mora_pagado)
        Assert.AreEqual(3987.04D, pagos(1).atrasado_pagado)
    End Sub
    
    ''' <summary>
    ''' A 4000 receipt on 9/30/2006, before the first monthly due date, must report nothing overdue.
    ''' </summary>
    <Test()> Public Sub pagoAtrasadosCero()
        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("Enganche", 3000, #9/15/2006#, TipoPago.Cuota))
        ' The cut-off 10/1/2006 is still two weeks before 10/15/2006, so no installment is overdue
        ' yet.
        pagos.Add(New Recibo("1", 4000, #9/30/2006#, TipoPago.Cuota))
        m_venta.calcular_tabla(#10/1/2006#, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual("Enganche", pagos(0).numero)
        Assert.IsTrue(m_venta.cuotas(1).pagada)
        Assert.AreEqual(0D, pagos(0).atrasado_pagado)
        Assert.AreEqual("1", pagos(1).numero)
        ' With no installment due, both the late fee and the overdue amount are expected to be 0
        ' even though the receipt is larger than the down payment.
        Assert.AreEqual(0D, pagos(1).mora_pagado)
        Assert.AreEqual(0D, pagos(1).atrasado_pagado)
    End Sub

    ''' <summary>
    ''' A 500 receipt on 11/1/2006 only partly covers the overdue 10/15 installment: all 500 counts
    ''' as overdue paid, and running the same receipts again does not add to their totals.
    ''' </summary>
    <Test()> Public Sub pagoParcialAtrasado()
        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("Enganche", 3000, #9/15/2006#, TipoPago.Cuota))
        pagos.Add(New Recibo("1", 500, #11/1/2006#, TipoPago.Cuota))
        m_venta.calcular_tabla(#11/1/2006#, pagos, False)
        m_venta.calcular_tabla(#11/1/2006#, pagos, False)
        pagos = m_venta.lista_pagos()

        Assert.AreEqual(3000D, pagos(0).enganche_pagado)
        Assert.AreEqual(500D, pagos(1).atrasado_pagado)
    End Sub
    
    
End Class
End Namespace
