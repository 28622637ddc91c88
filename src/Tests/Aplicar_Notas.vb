' Tests how Venta.calcular_tabla applies credit notes (Nota) and receipts (Recibo) to one
' installment of a ten-installment sale. Init rebuilds the sale and its schedule before every
' test, so no test sees another's payments. Each test builds its own payment list, recalculates
' the table at a given date with that list, then reads the installment at cuotas(1) and checks its
' paid flag and the outstanding amount of one component. A note that covers one component must
' clear that component and still leave the installment unpaid.
Imports NUnit.Framework

Namespace Tests
<TestFixture()> _
Public Class Aplicar_Notas

    Dim m_venta As Venta
    Dim tabla As List(Of Cuota)

    <SetUp()> _
    Sub Init()

        ' Each row's last figure is the previous balance minus the row's first amount (10000 −
        ' 920.24 = 9079.76), and the next two are one month of the 8% and 14% annual rates on the
        ' opening balance: 10000 × 0.08 / 12 ≈ 66.67 and 10000 × 0.14 / 12 ≈ 116.67.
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
        tabla.Add(New Cuota(10, 10, "15/07/07", "Cuota", 1083.71, 7.22, 12.65, 0))

        ' DEFINICIONES DEL PLAN
        m_venta = New Venta
        With m_venta
            .precio = 10000

            .interes_anual = 0.08
            .manejo_anual = 0.14
            .mora_mensual = 0.025

            ' Late charges are computed with the 2.5% monthly rate above, subject to these grace
            ' days.
            .dias_gracia = 15

            .cantidad_cuotas = 10
            .fecha_primera_cuota = #10/15/2006#

            ' Expenses are diluted over the installments: the tests treat 100, 50 and 25, one
            ' tenth of each expense, as the full expense share of one installment.
            .cantidad_cuotas_gastos = 0
            .gastos_diluidos = True

            ' The tests read an installment's gastos(0), (1) and (2) as Iva, Agua and Escritura,
            ' so the sort below must leave them in that order.
            .gastos.Add(New Gasto("Iva", 1000, 1))
            .gastos.Add(New Gasto("Agua", 500, 2))
            .gastos.Add(New Gasto("Escritura", 250, 3))
            .gastos.Sort(New GastoComparer)

            ' Builds the base schedule with no payments; each test then recalculates with its own
            ' payment list.
            .calcular_tabla()
        End With
        
    End Sub

    <Test()> _
    Sub Interes()
        'la distribucion del recibo debe ser en este orden:
        'interes_mora, interes, manejo, gastos, capital, cuota en adelante
        Dim lista_pagos As New List(Of IPago)
        Dim fecha As New DateTime(2006, 10, 15)
        ' The note equals the installment's whole interest, so interest must reach exactly zero
        ' while the handling fee and other components keep it unpaid.
        Dim importe As Decimal = m_venta.cuotas(1).interes
        lista_pagos.Add(New Nota("1", importe, fecha, TipoPago.NotaAbono, 1, "Interés"))
        m_venta.calcular_tabla(fecha, lista_pagos)
        Dim cuota As Cuota = m_venta.cuotas(1)
        Assert.IsFalse(cuota.pagada, String.Format("Cuota {0}: {1}", cuota.index, cuota.saldo_por_pagar))
        Assert.AreEqual(0D, cuota.interes_por_pagar)
    End Sub

    <Test()> _
    Sub Manejo()
        'la distribucion del recibo debe ser en este orden:
        'interes_mora, interes, manejo, gastos, capital, cuota en adelante
        Dim lista_pagos As New List(Of IPago)
        Dim fecha As New DateTime(2006, 10, 15)

        Dim importe As Decimal = m_venta.cuotas(1).manejo
        lista_pagos.Add(New Nota("1", importe, fecha, TipoPago.NotaAbono, 1, "Manejo"))

        m_venta.calcular_tabla(fecha, lista_pagos)
        Dim cuota As Cuota = m_venta.cuotas(1)
        Assert.IsFalse(cuota.pagada, String.Format("Cuota {0}: {1}", cuota.index, cuota.saldo_por_pagar))
        Assert.AreEqual(0D, cuota.manejo_por_pagar)
    End Sub

    <Test()> _
    Sub Mora()
        'la distribucion del recibo debe ser en este orden:
        'interes_mora, interes, manejo, gastos, capital, cuota en adelante
        Dim lista_pagos As New List(Of IPago)
        ' One month after the first due date, so a late charge has accrued; the test assumes 33.03
        ' is all of it.
        Dim fecha As New DateTime(2006, 11, 15)

        Dim importe As Decimal = 33.03
        lista_pagos.Add(New Nota("1", importe, fecha, TipoPago.NotaAbono, 1, "Mora"))

        m_venta.calcular_tabla(fecha, lista_pagos)
        Dim cuota As Cuota = m_venta.cuotas(1)
        Assert.IsFalse(cuota.pagada, String.Format("Cuota {0}: {1}", cuota.index, cuota.saldo_por_pagar))
        Assert.AreEqual(0D, cuota.mora_por_pagar)
    End Sub

    <Test()> _
    Sub Iva()
        'la distribucion del recibo debe ser en este orden:
        'interes_mora, interes, manejo, gastos, capital, cuota en adelante
        Dim lista_pagos As New List(Of IPago)
        Dim fecha As New DateTime(2006, 11, 15)

        ' 100 is the installment's full Iva share (1000 / 10), so this note clears that expense
        ' alone.
        Dim importe As Decimal = 100
        lista_pagos.Add(New Nota("1", importe, fecha, TipoPago.NotaAbono, 1, "Iva"))

        m_venta.calcular_tabla(fecha, lista_pagos)
        Dim cuota As Cuota = m_venta.cuotas(1)
        Assert.IsFalse(cuota.pagada, String.Format("Cuota {0}: {1}", cuota.index, cuota.saldo_por_pagar))
        Assert.AreEqual(0D, cuota.gastos(0).monto_por_pagar)
    End Sub

    <Test()> _
    Sub Agua()
        'la distribucion del recibo debe ser en este orden:
        'interes_mora, interes, manejo, gastos, capital, cuota en adelante
        Dim lista_pagos As New List(Of IPago)
        Dim fecha As New DateTime(2006, 11, 15)
        Dim importe As Decimal = 50
        lista_pagos.Add(New Nota("1", importe, fecha, TipoPago.NotaAbono, 1, "Agua"))

        m_venta.calcular_tabla(fecha, lista_pagos)
        Dim cuota As Cuota = m_venta.cuotas(1)
        Assert.IsFalse(cuota.pagada, String.Format("Cuota {0}: {1}", cuota.index, cuota.saldo_por_pagar))
        Assert.AreEqual(0D, cuota.gastos(1).monto_por_pagar)
    End Sub

    <Test()> _
    Sub Escritura()
        'la distribucion del recibo debe ser en este orden:
        'interes_mora, interes, manejo, gastos, capital, cuota en adelante
        Dim lista_pagos As New List(Of IPago)
        Dim fecha As New DateTime(2006, 11, 15)
        Dim importe As Decimal = 25
        lista_pagos.Add(New Nota("1", importe, fecha, TipoPago.NotaAbono, 1, "Escritura"))

        m_venta.calcular_tabla(fecha, lista_pagos)
        Dim cuota As Cuota = m_venta.cuotas(1)
        Assert.IsFalse(cuota.pagada, String.Format("Cuota {0}: {1}", cuota.index, cuota.saldo_por_pagar))
        Assert.AreEqual(0D, cuota.gastos(2).monto_por_pagar)
    End Sub

    <Test()> _
    Sub Cuota_y_Nota_Mismo_Dia()
        'la distribucion del recibo debe ser en este orden:
        'interes_mora, interes, manejo, gastos, capital, cuota en adelante
        Dim lista_pagos As New List(Of IPago)
        Dim fecha As New DateTime(2006, 11, 15)
        ' 1278.58 = 920.24 + 66.67 + 116.67 + 100 + 50 + 25, the installment with no late charge;
        ' the same-day note for the late charge must cover the rest so the balance reaches zero.
        lista_pagos.Add(New Recibo("00321", 1278.58, fecha, TipoPago.Cuota))
        lista_pagos.Add(New Nota("00001", 33.03, fecha, TipoPago.NotaAbono, 1, "Mora"))

        m_venta.calcular_tabla(fecha, lista_pagos)
        Dim cuota As Cuota = m_venta.cuotas(1)
        Assert.IsTrue(cuota.pagada, String.Format("Cuota {0}: {1}", cuota.index, cuota.saldo_por_pagar))
        Assert.AreEqual(0D, cuota.saldo_por_pagar, cuota.mora.ToString)
    End Sub

    <Test()> _
    Sub Solo_Notas()
        'la distribucion del recibo debe ser en este orden:
        'interes_mora, interes, manejo, gastos, capital, cuota en adelante
        'La nota debe asignarse a mora materializada
        Dim lista_pagos As New List(Of IPago)
        Dim fecha As New DateTime(2006, 11, 15)

        lista_pagos.Add(New Nota("0001", 33.03, fecha, TipoPago.NotaAbono, 1, "Mora"))
        lista_pagos.Add(New Recibo("000458", 1278.58, fecha, TipoPago.Cuota))

        ' With the extra True argument the assertions expect the note to be applied but not the
        ' receipt: the late charge is cleared, and the balance stays at the total minus the late
        ' charge, so the installment remains unpaid.
        m_venta.calcular_tabla(fecha, lista_pagos, True)
        Dim cuota As Cuota = m_venta.cuotas(1)
        Assert.IsFalse(cuota.pagada, String.Format("Cuota {0}: {1}", cuota.index, cuota.saldo_por_pagar))
        Assert.AreEqual(cuota.saldo_por_pagar, cuota.total - cuota.mora)
        Assert.AreEqual(0D, cuota.mora_por_pagar, cuota.mora.ToString)
    End Sub


End Class
End Namespace
