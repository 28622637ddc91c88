' Checks how a sale's instalment schedule takes in customer payments and late-payment mora. Init
' builds a 10000 sale over ten monthly instalments, with three extra charges spread across them,
' and computes the base schedule. It also keeps a hand-built table of the ten expected rows. Each
' test passes one or two receipts to calcular_tabla, then walks the instalments through the sale's
' enumerator. The instalments that were paid must show the expected mora and balance, and every
' other instalment must still match its expected row plus 175 of spread charges.
Imports NUnit.Framework

Namespace Tests
    ''' <summary>
    ''' NUnit fixture whose tests share the two fields below. Init rebuilds both fields before each
    ''' test, so no test depends on another's payments.
    ''' </summary>
    <TestFixture()> _
    Public Class Aplicar_Pagos_Cuotas_Con_Mora

        ''' <summary>
        ''' Sale under test. It holds the base schedule after Init, and each test then recalculates
        ''' it with that test's receipts.
        ''' </summary>
        Dim m_venta As Venta
        ''' <summary>
        ''' Expected schedule with no payments applied, read by position: instalment n sits at
        ''' tabla(n − 1). Its rows carry no extra charges, which is why the tests add 175 to its
        ''' totals.
        ''' </summary>
        Dim tabla As List(Of Cuota)

        ''' <summary>
        ''' Runs before every test. Each test therefore starts from a fresh sale whose schedule has
        ''' not yet seen any receipt.
        ''' </summary>
        <SetUp()> _
        Public Sub Init()

            ' A new list each time, so the rows are never added twice across tests.
            tabla = New List(Of Cuota)

            ' Expected first row, derived from the sale set up below. 10000 × 8% / 12 = 66.67,
            ' 10000 × 14% / 12 = 116.67, and 10000 − 920.24 leaves 9079.76. Its three amounts add
            ' to 1103.58.
            tabla.Add(New Cuota( _
                          1, _
                          1, _
                          "15/10/06", _
                          "Cuota", _
                          920.24, _
                          66.67, _
                          116.67, _
                          9079.76))

            ' Same derivation on the previous remaining figure: 9079.76 × 8% / 12 = 60.53 and
            ' 9079.76 × 14% / 12 = 105.93. The three amounts again add to 1103.58, as they do in
            ' every row.
            tabla.Add(New Cuota( _
                          2, _
                          2, _
                          "15/11/06", _
                          "Cuota", _
                          937.12, _
                          60.53, _
                          105.93, _
                          8142.64))

            tabla.Add(New Cuota( _
                          3, _
                          3, _
                          "15/12/06", _
                          "Cuota", _
                          954.3, _
                          54.28, _
                          95, _
                          7188.34))

            tabla.Add(New Cuota( _
                          4, _
                          4, _
                          "15/01/07", _
                          "Cuota", _
                          971.8, _
                          47.92, _
                          83.86, _
                          6216.54))

            tabla.Add(New Cuota( _
                          5, _
                          5, _
                          "15/02/07", _
                          "Cuota", _
                          989.61, _
                          41.44, _
                          72.53, _
                          5226.93))

            tabla.Add(New Cuota( _
                          6, _
                          6, _
                          "15/03/07", _
                          "Cuota", _
                          1007.75, _
                          34.85, _
                          60.98, _
                          4219.18))

            tabla.Add(New Cuota( _
                          7, _
                          7, _
                          "15/04/07", _
                          "Cuota", _
                          1026.23, _
                          28.13, _
                          49.22, _
                          3192.95))

            tabla.Add(New Cuota( _
                          8, _
                          8, _
                          "15/05/07", _
                          "Cuota", _
                          1045.04, _
                          21.29, _
                          37.25, _
                          2147.91))

            tabla.Add(New Cuota( _
                          9, _
                          9, _
                          "15/06/07", _
                          "Cuota", _
                          1064.2, _
                          14.32, _
                          25.06, _
                          1083.71))

            ' Last row. Its 1083.71 equals the previous remaining figure, so the remaining reaches
            ' 0. The ten values in this position sum to exactly the 10000 price.
            tabla.Add(New Cuota( _
                          10, _
                          10, _
                          "15/07/07", _
                          "Cuota", _
                          1083.71, _
                          7.22, _
                          12.65, _
                          0))

            ' Built after the expected table. Only this object is recalculated by the tests; tabla
            ' stays untouched.
            m_venta = New Venta

            With m_venta
                .precio = 10000
                .interes_anual = 8 / 100
                .manejo_anual = 14 / 100
                ' The expected mora values in the tests match 2.5% per 30 days, counted per day
                ' late.
                .mora_mensual = 2.5 / 100
                ' The tests expect no mora for payments within these days of a due date.
                ' CuotaCompletaEnGracia pays 14 days late and DosCuotasCompletas pays instalment 2
                ' ten days late, and both expect 0.
                .dias_gracia = 15
                .cantidad_cuotas = 10
                .fecha_primera_cuota = #10/15/2006#
                ' With this set, the tests expect each charge divided evenly over the ten
                ' instalments: 1000 / 10 = 100, 500 / 10 = 50 and 250 / 10 = 25, giving 175 per
                ' instalment.
                .gastos_diluidos = True

                ' Keys 1, 2 and 3 follow the order of addition, and the tests read gastos(0), (1)
                ' and (2) as Iva, Agua and Escritura.
                .gastos.Add(New Gasto("Iva", 1000, 1))
                .gastos.Add(New Gasto("Agua", 500, 2))
                .gastos.Add(New Gasto("Escritura", 250, 3))
                ' The assertions below index charges by position. If the sort produced a different
                ' order, the 100, 50 and 25 checks would fail.
                .gastos.Sort(New GastoComparer)

                ' Builds the base schedule only after every field and charge is set. The payment
                ' overload each test calls works on this result.
                .calcular_tabla()
            End With

        End Sub

        ''' <summary>
        ''' One on-time-plus-mora receipt covering the first instalment exactly.
        ''' </summary>
        <Test()> _
        Public Sub CuotaCompleta()

            Dim pagos As New List(Of IPago)

            Dim fecha As Date = #11/15/2006#
            ' cuotas(1) is the first instalment, counted from 1. The expected mora is 1278.58 ×
            ' 2.5% × 31 / 30 = 33.03, where 1278.58 is 1103.58 plus 175 of charges and Oct 15 to
            ' Nov 15 is 31 days late. Adding the mora makes the receipt cover the debt exactly.
            Dim monto As Decimal = m_venta.cuotas(1).total + 33.03D

            pagos.Add(New Recibo("1", monto, fecha, TipoPago.Cuota))

            ' Recalculates the schedule as of fecha with the receipts. Evaluation and payment
            ' share the same date, so no extra days of mora accrue after the payment.
            m_venta.calcular_tabla(fecha, pagos, False)

            ' Walks every instalment. Only the first may change; all the rest must equal the
            ' schedule built without payments.
            Dim enumerador As IEnumerator(Of Cuota) = m_venta.enumerator

            While enumerador.MoveNext()

                Dim actual As Cuota = enumerador.Current

                If actual.index = 1 Then

                    Assert.IsTrue(actual.pagada, String.Format("Cuota {0}: {1}", actual.index, actual.saldo_por_pagar))
                    Assert.AreEqual(0D, actual.saldo_por_pagar)
                    ' Mora stays recorded on the instalment after it is paid off.
                    Assert.AreEqual(actual.mora, 33.03D)

                Else

                    ' Expected row for the same instalment: index is 1-based, the list 0-based.
                    Dim c As Cuota = Me.tabla(actual.index - 1)

                    Assert.AreEqual(c.index, actual.index, String.Format("Cuota: {0}, index", c.index))
                    Assert.AreEqual(c.numero, actual.numero, String.Format("Cuota: {0}, numero", c.index))
                    Assert.AreEqual(c.fecha, actual.fecha, String.Format("Cuota: {0}, fecha", c.index))
                    Assert.AreEqual(c.tipo, actual.tipo, String.Format("Cuota: {0}, tipo", c.index))
                    Assert.AreEqual(c.interes, actual.interes, String.Format("Cuota: {0}, interes", c.index))
                    Assert.AreEqual(c.manejo, actual.manejo, String.Format("Cuota: {0}, manejo", c.index))
                    Assert.AreEqual(c.capital, actual.capital, String.Format("Cuota: {0}, capital", c.index))
                    ' Later instalments keep their full share of each charge, so the payment
                    ' neither spilled over nor touched them.
                    Assert.AreEqual(100D, actual.gastos(0).monto, String.Format("Cuota: {0}, Iva", c.index))
                    Assert.AreEqual(50D, actual.gastos(1).monto, String.Format("Cuota: {0}, Agua", c.index))
                    Assert.AreEqual(25D, actual.gastos(2).monto, String.Format("Cuota: {0}, Escritura", c.index))
                    ' 100 + 50 + 25.
                    Assert.AreEqual(175D, actual.total_gastos(), String.Format("Cuota: {0}, total gastos", c.index))
                    Assert.AreEqual(
                        c.interes,
                        actual.interes_por_pagar,
                        String.Format("Cuota: {0}, interes por pagar", c.index))
                    Assert.AreEqual(
                        c.manejo,
                        actual.manejo_por_pagar,
                        String.Format("Cuota: {0}, manejo por pagar", c.index))
                    Assert.AreEqual(
                        c.capital,
                        actual.capital_por_pagar,
                        String.Format("Cuota: {0}, capital por pagar", c.index))
                    ' Nothing of the charges is paid yet, so the amount still owed equals each
                    ' full share.
                    Assert.AreEqual(
                        100D,
                        actual.gastos(0).monto_por_pagar,
                        String.Format("Cuota: {0}, Iva por pagar", c.index))
                    Assert.AreEqual(
                        50D,
                        actual.gastos(1).monto_por_pagar,
                        String.Format("Cuota: {0}, Agua por pagar", c.index))
                    Assert.AreEqual(
                        25D,
                        actual.gastos(2).monto_por_pagar,
                        String.Format("Cuota: {0}, Escritura por pagar", c.index))
                    Assert.AreEqual(
                        175D,
                        actual.total_gastos_por_pagar(),
                        String.Format("Cuota: {0}, total gastos por pagar", c.index))
                    ' No money reached this instalment, so it must still owe its scheduled total
                    ' plus the 175 of charges the expected row lacks.
                    Assert.AreEqual(c.total + 175, actual.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", c.index))

                End If

            End While

        End Sub

        ''' <summary>
        ''' Same exact payment, but inside the grace period.
        ''' </summary>
        <Test()> _
        Public Sub CuotaCompletaEnGracia()

            Dim pagos As New List(Of IPago)

            ' 14 days after the Oct 15 due date, inside the 15-day grace, so no mora is due.
            Dim fecha As Date = #10/29/2006#
            ' The receipt pays only the instalment total; with no mora due it must still clear the
            ' balance to zero.
            Dim monto As Decimal = m_venta.cuotas(1).total

            pagos.Add(New Recibo("1", monto, fecha, TipoPago.Cuota))

            m_venta.calcular_tabla(fecha, pagos, False)

            Dim enumerador As IEnumerator(Of Cuota) = m_venta.enumerator

            While enumerador.MoveNext()

                Dim actual As Cuota = enumerador.Current

                If actual.index = 1 Then

                    Assert.IsTrue(actual.pagada, String.Format("Cuota {0}: {1}", actual.index, actual.saldo_por_pagar))
                    Assert.AreEqual(0D, actual.saldo_por_pagar)
                    ' Paying within grace must leave mora at zero, not merely unpaid.
                    Assert.AreEqual(0D, actual.mora)

                Else

                    ' The remaining instalments must be identical to the no-payment schedule, as
                    ' in CuotaCompleta.
                    Dim c As Cuota = Me.tabla(actual.index - 1)

                    Assert.AreEqual(c.index, actual.index, String.Format("Cuota: {0}, index", c.index))
                    Assert.AreEqual(c.numero, actual.numero, String.Format("Cuota: {0}, numero", c.index))
                    Assert.AreEqual(c.fecha, actual.fecha, String.Format("Cuota: {0}, fecha", c.index))
                    Assert.AreEqual(c.tipo, actual.tipo, String.Format("Cuota: {0}, tipo", c.index))
                    Assert.AreEqual(c.interes, actual.interes, String.Format("Cuota: {0}, interes", c.index))
                    Assert.AreEqual(c.manejo, actual.manejo, String.Format("Cuota: {0}, manejo", c.index))
                    Assert.AreEqual(c.capital, actual.capital, String.Format("Cuota: {0}, capital", c.index))
                    Assert.AreEqual(100D, actual.gastos(0).monto, String.Format("Cuota: {0}, Iva", c.index))
                    Assert.AreEqual(50D, actual.gastos(1).monto, String.Format("Cuota: {0}, Agua", c.index))
                    Assert.AreEqual(25D, actual.gastos(2).monto, String.Format("Cuota: {0}, Escritura", c.index))
                    Assert.AreEqual(175D, actual.total_gastos(), String.Format("Cuota: {0}, total gastos", c.index))
                    Assert.AreEqual(
                        c.interes,
                        actual.interes_por_pagar,
                        String.Format("Cuota: {0}, interes por pagar", c.index))
                    Assert.AreEqual(
                        c.manejo,
                        actual.manejo_por_pagar,
                        String.Format("Cuota: {0}, manejo por pagar", c.index))
                    Assert.AreEqual(
                        c.capital,
                        actual.capital_por_pagar,
                        String.Format("Cuota: {0}, capital por pagar", c.index))
                    Assert.AreEqual(
                        100D,
                        actual.gastos(0).monto_por_pagar,
                        String.Format("Cuota: {0}, Iva por pagar", c.index))
                    Assert.AreEqual(
                        50D,
                        actual.gastos(1).monto_por_pagar,
                        String.Format("Cuota: {0}, Agua por pagar", c.index))
                    Assert.AreEqual(
                        25D,
                        actual.gastos(2).monto_por_pagar,
                        String.Format("Cuota: {0}, Escritura por pagar", c.index))
                    Assert.AreEqual(
                        175D,
                        actual.total_gastos_por_pagar(),
                        String.Format("Cuota: {0}, total gastos por pagar", c.index))
                    ' Untouched instalments still owe their full total plus charges.
                    Assert.AreEqual(c.total + 175, actual.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", c.index))

                End If

            End While

        End Sub

        ''' <summary>
        ''' A receipt too small to close the first instalment, paid 31 days late.
        ''' </summary>
        <Test()> _
        Public Sub CuotaParcial()

            Dim pagos As New List(Of IPago)

            Dim fecha As Date = #11/15/2006#
            ' Falls short of both the 1278.58 instalment and its 33.03 mora.
            Dim monto As Decimal = 1000

            pagos.Add(New Recibo("1", monto, fecha, TipoPago.Cuota))

            m_venta.calcular_tabla(fecha, pagos, False)

            Dim enumerador As IEnumerator(Of Cuota) = m_venta.enumerator

            While enumerador.MoveNext()

                Dim actual As Cuota = enumerador.Current

                If actual.index = 1 Then

                    ' The full 31-day mora is still charged although the payment is partial.
                    Assert.AreEqual(actual.mora, 33.03D)
                    ' An instalment with any balance left must not count as paid.
                    Assert.IsFalse(actual.pagada, String.Format("Cuota {0}: {1}", actual.index, actual.saldo_por_pagar))
                    ' The expected balance is the total minus the 1000 received, e.g. 1278.58 −
                    ' 1000 = 278.58. The 33.03 mora is not part of this figure.
                    Assert.AreEqual(actual.total - 1000, actual.saldo_por_pagar)

                Else

                    ' A partial payment on instalment 1 must not reach any later instalment.
                    Dim c As Cuota = Me.tabla(actual.index - 1)

                    Assert.AreEqual(c.index, actual.index, String.Format("Cuota: {0}, index", c.index))
                    Assert.AreEqual(c.numero, actual.numero, String.Format("Cuota: {0}, numero", c.index))
                    Assert.AreEqual(c.fecha, actual.fecha, String.Format("Cuota: {0}, fecha", c.index))
                    Assert.AreEqual(c.tipo, actual.tipo, String.Format("Cuota: {0}, tipo", c.index))
                    Assert.AreEqual(c.interes, actual.interes, String.Format("Cuota: {0}, interes", c.index))
                    Assert.AreEqual(c.manejo, actual.manejo, String.Format("Cuota: {0}, manejo", c.index))
                    Assert.AreEqual(c.capital, actual.capital, String.Format("Cuota: {0}, capital", c.index))
                    Assert.AreEqual(100D, actual.gastos(0).monto, String.Format("Cuota: {0}, Iva", c.index))
                    Assert.AreEqual(50D, actual.gastos(1).monto, String.Format("Cuota: {0}, Agua", c.index))
                    Assert.AreEqual(25D, actual.gastos(2).monto, String.Format("Cuota: {0}, Escritura", c.index))
                    Assert.AreEqual(175D, actual.total_gastos(), String.Format("Cuota: {0}, total gastos", c.index))
                    Assert.AreEqual(
                        c.interes,
                        actual.interes_por_pagar,
                        String.Format("Cuota: {0}, interes por pagar", c.index))
                    Assert.AreEqual(
                        c.manejo,
                        actual.manejo_por_pagar,
                        String.Format("Cuota: {0}, manejo por pagar", c.index))
                    Assert.AreEqual(
                        c.capital,
                        actual.capital_por_pagar,
                        String.Format("Cuota: {0}, capital por pagar", c.index))
                    Assert.AreEqual(
                        100D,
                        actual.gastos(0).monto_por_pagar,
                        String.Format("Cuota: {0}, Iva por pagar", c.index))
                    Assert.AreEqual(
                        50D,
                        actual.gastos(1).monto_por_pagar,
                        String.Format("Cuota: {0}, Agua por pagar", c.index))
                    Assert.AreEqual(
                        25D,
                        actual.gastos(2).monto_por_pagar,
                        String.Format("Cuota: {0}, Escritura por pagar", c.index))
                    Assert.AreEqual(
                        175D,
                        actual.total_gastos_por_pagar(),
                        String.Format("Cuota: {0}, total gastos por pagar", c.index))
                    ' Instalment 2 onward still owe their whole total plus charges.
                    Assert.AreEqual(c.total + 175, actual.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", c.index))

                End If

            End While

        End Sub

        ''' <summary>
        ''' Two instalments, each cleared by its own receipt on a different date.
        ''' </summary>
        <Test()> _
        Public Sub DosCuotasCompletas()

            Dim pagos As New List(Of IPago)

            ' The schedule is evaluated ten days after the second due date.
            Dim fecha As Date = #11/25/2006#

            ' Clears instalment 1 on Nov 15 with its 31-day mora of 33.03, as in CuotaCompleta.
            pagos.Add(New Recibo("1", m_venta.cuotas(1).total + 33.03D, #11/15/2006#, TipoPago.Cuota))
            ' Instalment 2 falls due Nov 15, and this receipt is 10 days late, inside the grace
            ' period. Its exact total therefore suffices.
            pagos.Add(New Recibo("2", m_venta.cuotas(2).total, #11/25/2006#, TipoPago.Cuota))


            ' Both receipts are applied in one recalculation, each as of its own date.
            m_venta.calcular_tabla(fecha, pagos, False)

            Dim enumerador As IEnumerator(Of Cuota) = m_venta.enumerator

            While enumerador.MoveNext()

                Dim actual As Cuota = enumerador.Current

                If actual.index = 1 Then

                    Assert.IsTrue(actual.pagada, String.Format("Cuota {0}: {1}", actual.index, actual.saldo_por_pagar))
                    Assert.AreEqual(0D, actual.saldo_por_pagar, String.Format("Cuota {0}: {1}", actual.index, actual.saldo_por_pagar))
                    ' The first receipt keeps its mora even though a later receipt also exists.
                    Assert.AreEqual(33.03D, actual.mora, String.Format("Cuota {0}: mora", actual.index))

                ElseIf actual.index = 2 Then

                    Assert.IsTrue(actual.pagada, String.Format("Cuota {0}: {1}", actual.index, actual.saldo_por_pagar))
                    Assert.AreEqual(0D, actual.saldo_por_pagar, String.Format("Cuota {0}: {1}", actual.index, actual.saldo_por_pagar))
                    ' Ten days late is within grace, so instalment 2 carries no mora.
                    Assert.AreEqual(0D, actual.mora, String.Format("Cuota {0}: mora", actual.index))

                Else

                    ' Instalments 3 to 10 must be untouched by either receipt.
                    Dim c As Cuota = Me.tabla(actual.index - 1)

                    Assert.AreEqual(c.index, actual.index, String.Format("Cuota: {0}, index", c.index))
                    Assert.AreEqual(c.numero, actual.numero, String.Format("Cuota: {0}, numero", c.index))
                    Assert.AreEqual(c.fecha, actual.fecha, String.Format("Cuota: {0}, fecha", c.index))
                    Assert.AreEqual(c.tipo, actual.tipo, String.Format("Cuota: {0}, tipo", c.index))
                    Assert.AreEqual(c.interes, actual.interes, String.Format("Cuota: {0}, interes", c.index))
                    Assert.AreEqual(c.manejo, actual.manejo, String.Format("Cuota: {0}, manejo", c.index))
                    Assert.AreEqual(c.capital, actual.capital, String.Format("Cuota: {0}, capital", c.index))
                    Assert.AreEqual(100D, actual.gastos(0).monto, String.Format("Cuota: {0}, Iva", c.index))
                    Assert.AreEqual(50D, actual.gastos(1).monto, String.Format("Cuota: {0}, Agua", c.index))
                    Assert.AreEqual(25D, actual.gastos(2).monto, String.Format("Cuota: {0}, Escritura", c.index))
                    Assert.AreEqual(175D, actual.total_gastos(), String.Format("Cuota: {0}, total gastos", c.index))
                    Assert.AreEqual(c.interes, actual.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", c.index))
                    Assert.AreEqual(c.manejo, actual.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", c.index))
                    Assert.AreEqual(c.capital, actual.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", c.index))
                    Assert.AreEqual(100D, actual.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", c.index))
                    Assert.AreEqual(50D, actual.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", c.index))
                    Assert.AreEqual(
                        25D,
                        actual.gastos(2).monto_por_pagar,
                        String.Format("Cuota: {0}, Escritura por pagar", c.index))
                    Assert.AreEqual(
                        175D,
                        actual.total_gastos_por_pagar(),
                        String.Format("Cuota: {0}, total gastos por pagar", c.index))
                    ' Full total plus the 175 of charges, as no payment reached these instalments.
                    Assert.AreEqual(
                        c.total + 175,
                        actual.saldo_por_pagar,
                        String.Format("Cuota: {0}, saldo por pagar", c.index))

                End If

            End While

        End Sub

        ''' <summary>
        ''' Two partial receipts on consecutive days that together close the first instalment.
        ''' </summary>
        <Test()> _
        Public Sub Dos_Pagos_Parciales_Cubriendo_Primera_Cuota()

            Dim pagos As New List(Of IPago)

            ' Alone this leaves part of instalment 1 and its mora open, as CuotaParcial shows.
            pagos.Add(New Recibo("1", 1000, #11/15/2006#, TipoPago.Cuota))
            ' One day later, so mora keeps running on what the first receipt left open.
            pagos.Add(New Recibo("2", 319.92, #11/16/2006#, TipoPago.Cuota))

            ' Evaluated on the second receipt's date, so no days accrue after the last payment.
            m_venta.calcular_tabla(#11/16/2006#, pagos, False)

            Dim enumerador As IEnumerator(Of Cuota) = m_venta.enumerator

            While enumerador.MoveNext()

                Dim actual As Cuota = enumerador.Current

                If actual.index = 1 Then

                    ' The two receipts together must close the instalment.
                    Assert.IsTrue(actual.pagada, String.Format("Cuota {0}: {1}", actual.index, actual.saldo_por_pagar))
                    Assert.AreEqual(0D, actual.saldo_por_pagar, String.Format("Cuota {0}: {1}", actual.index, actual.saldo_por_pagar))
                    ' 1000 + 319.92 − 1278.58 = 41.34, so the receipts cover the instalment plus
                    ' exactly this mora. It exceeds 33.03 because the open part accrues until Nov
                    ' 16.
                    Assert.AreEqual(41.34D, actual.mora, String.Format("Cuota {0}: mora", actual.index))


                Else

                    ' Only instalment 1 may change; the rest must match the expected schedule.
                    Dim c As Cuota = Me.tabla(actual.index - 1)

                    Assert.AreEqual(c.index, actual.index, String.Format("Cuota: {0}, index", c.index))
                    Assert.AreEqual(c.numero, actual.numero, String.Format("Cuota: {0}, numero", c.index))
                    Assert.AreEqual(c.fecha, actual.fecha, String.Format("Cuota: {0}, fecha", c.index))
                    Assert.AreEqual(c.tipo, actual.tipo, String.Format("Cuota: {0}, tipo", c.index))
                    Assert.AreEqual(c.interes, actual.interes, String.Format("Cuota: {0}, interes", c.index))
                    Assert.AreEqual(c.manejo, actual.manejo, String.Format("Cuota: {0}, manejo", c.index))
                    Assert.AreEqual(c.capital, actual.capital, String.Format("Cuota: {0}, capital", c.index))
                    Assert.AreEqual(100D, actual.gastos(0).monto, String.Format("Cuota: {0}, Iva", c.index))
                    Assert.AreEqual(50D, actual.gastos(1).monto, String.Format("Cuota: {0}, Agua", c.index))
                    Assert.AreEqual(25D, actual.gastos(2).monto, String.Format("Cuota: {0}, Escritura", c.index))
                    Assert.AreEqual(175D, actual.total_gastos(), String.Format("Cuota: {0}, total gastos", c.index))
                    Assert.AreEqual(c.interes, actual.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", c.index))
                    Assert.AreEqual(c.manejo, actual.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", c.index))
                    Assert.AreEqual(c.capital, actual.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", c.index))
                    Assert.AreEqual(100D, actual.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", c.index))
                    Assert.AreEqual(50D, actual.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", c.index))
                    Assert.AreEqual(
                        25D,
                        actual.gastos(2).monto_por_pagar,
                        String.Format("Cuota: {0}, Escritura por pagar", c.index))
                    Assert.AreEqual(
                        175D,
                        actual.total_gastos_por_pagar(),
                        String.Format("Cuota: {0}, total gastos por pagar", c.index))
                    ' The surplus over instalment 1 is zero, so nothing carries over to this
                    ' instalment's balance.
                    Assert.AreEqual(
                        c.total + 175,
                        actual.saldo_por_pagar,
                        String.Format("Cuota: {0}, saldo por pagar", c.index))

                End If

            End While

        End Sub

    End Class
End Namespace
