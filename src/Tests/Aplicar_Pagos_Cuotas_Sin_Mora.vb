' Checks how a Venta applies customer receipts to its instalment schedule when every receipt falls
' on or before the due date it settles. Init builds a fresh ten-instalment sale and a hand-written
' list of expected rows before each test. Each test then creates receipts, calls calcular_tabla
' with a cut-off date and those receipts, and walks every computed instalment. Rows a receipt
' reaches are checked component by component, in the order interest, handling, each cost by list
' position, then capital. Every other row must still match its expected row with nothing paid.
' Receipt amounts are built as sums of expected components, so each test lands a payment exactly
' on one boundary of that order.
Imports NUnit.Framework

Namespace Tests

	''' <summary>
	''' NUnit runs Init before each Test method, so the two fields below are rebuilt every time and
	''' a receipt applied in one test cannot leak into another.
	''' </summary>
	<TestFixture()> _
	Public Class Aplicar_Pagos_Cuotas_Sin_Mora

		''' <summary>
		''' Sale under test, built by Init and then changed by the calcular_tabla call inside each
		''' test.
		''' </summary>
		Dim m_venta As Venta
		''' <summary>
		''' Expected schedule, one Cuota per instalment in due order, so the instalment with index n
		''' sits at position n - 1. Tests use its interest, handling, capital and total both as
		''' expected values and to compose receipt amounts.
		''' </summary>
		Dim tabla As List(Of Cuota)

        ''' <summary>
        ''' Builds the expected rows, then a sale with matching terms, and computes that sale's
        ''' schedule with no receipts applied.
        ''' </summary>
        <SetUp()> Public Sub Init()

			tabla = New List(Of Cuota)
			' The figures fit the 10000 price below: 10000 × 0.08 / 12 = 66.67 interest, 10000 ×
			' 0.14 / 12 = 116.67 handling, and 10000 − 920.24 leaves a 9079.76 balance.
			tabla.Add(New Cuota(1, 1, CDate("15/10/06"), "Cuota", 920.24, 66.67, 116.67, 9079.76))
			' Interest and handling shrink with the balance while capital grows, so each row's
			' three parts keep the same sum: 937.12 + 60.53 + 105.93 = 1103.58, as does 920.24 +
			' 66.67 + 116.67.
			tabla.Add(New Cuota(2, 2, CDate("15/11/06"), "Cuota", 937.12, 60.53, 105.93, 8142.64))
			tabla.Add(New Cuota(3, 3, CDate("15/12/06"), "Cuota", 954.3, 54.28, 95.0, 7188.34))
			tabla.Add(New Cuota(4, 4, CDate("15/01/07"), "Cuota", 971.8, 47.92, 83.86, 6216.54))
			tabla.Add(New Cuota(5, 5, CDate("15/02/07"), "Cuota", 989.61, 41.44, 72.53, 5226.93))
			tabla.Add(New Cuota(6, 6, CDate("15/03/07"), "Cuota", 1007.75, 34.85, 60.98, 4219.18))
			tabla.Add(New Cuota(7, 7, CDate("15/04/07"), "Cuota", 1026.23, 28.13, 49.22, 3192.95))
			tabla.Add(New Cuota(8, 8, CDate("15/05/07"), "Cuota", 1045.04, 21.29, 37.25, 2147.91))
			tabla.Add(New Cuota(9, 9, CDate("15/06/07"), "Cuota", 1064.2, 14.32, 25.06, 1083.71))
			' Capital of the last row equals the previous balance of 1083.71, so the balance
			' closes at zero; 1083.71 + 7.22 + 12.65 again gives 1103.58.
			tabla.Add(New Cuota(10, 10, CDate("15/07/07"), "Cuota", 1083.71, 7.22, 12.65, 0))

			m_venta = New Venta
			With m_venta

				.precio = 10000
				' Rates are annual; each row charges one twelfth of them on the balance left by
				' the row before. For row 2, 9079.76 × 0.08 / 12 = 60.53 and 9079.76 × 0.14 / 12 =
				' 105.93.
				.interes_anual = 0.08
				.manejo_anual = 0.14
				' Every receipt in this fixture is dated on or before the due date of the
				' instalment it settles, so these late-charge settings should add nothing. The
				' mora checks therefore compare against the expected row rather than a literal.
				.mora_mensual = 0.025
				.dias_gracia = 15
                .cantidad_cuotas = 10
                ' Matches the first expected row's due date; most tests also pay on this date.
                .fecha_primera_cuota = New Date(2006, 10, 15)

                ' Costs are spread over the ten instalments, so each instalment carries one tenth
                ' of every cost: 1000 / 10 = 100, 500 / 10 = 50 and 250 / 10 = 25, 175 in all. The
                ' assertions hard-code these figures.
                .gastos_diluidos = True
                .cantidad_cuotas_gastos = 0
                .gastos.Add(New Gasto("Iva", 1000, 1))
				.gastos.Add(New Gasto("Agua", 500, 2))
				.gastos.Add(New Gasto("Escritura", 250, 3))
				' Sorting fixes the order of each instalment's gastos list. Tests address the
				' costs by positions 0, 1 and 2, expecting 100, 50 and 25, and expect them to be
				' paid in that position order.
				.gastos.Sort(New GastoComparer)

				' Builds the unpaid schedule; each test afterwards calls the overload taking a
				' date and receipts to apply payments.
				.calcular_tabla()

			End With

		End Sub

		''' <summary>
		''' One receipt equal to the first instalment's total, dated on its due date, must settle
		''' exactly that instalment and leave all the others untouched.
		''' </summary>
		<Test()> Public Sub Cuota_Completa()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
			' Takes the amount from the sale's own computed instalment rather than from the
			' expected table, and adds nothing for costs, unlike later tests that pay
			' tabla(0).total + 175.
			Dim total1 As Decimal = m_venta.cuotas(1).total
			' The Recibo arguments are an identifier, the amount, the payment date and the kind;
			' every receipt here is an instalment payment.
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))

            ' Applies the receipts as of the payment date. Only this list of receipts is passed,
            ' so each test starts from the unpaid schedule Init built.
            m_venta.calcular_tabla(pagada1, pagos, False)

			' Venta enumerates its computed instalments. Every one is checked, not only the one
			' the receipt targets.
			For Each r As Cuota In m_venta

				If r.index = 1 Then

                    ' The failure message shows what is still owed, which tells how far short of
                    ' the instalment the payment fell.
                    Assert.IsTrue(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    ' A paid instalment must owe exactly zero, so any rounding leftover fails
                    ' here.
                    Assert.AreEqual(0, r.saldo_por_pagar)

                Else

					' index is 1-based, hence the - 1 to reach the matching expected row.
					Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    ' Scheduled amounts must equal the expected row, so applying a receipt must
                    ' not rewrite any row's schedule.
                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    ' Scheduled share of each cost, checked by position after sorting.
                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    ' With an empty argument the call is expected to sum all three shares, 100 +
                    ' 50 + 25 = 175.
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    ' Outstanding amounts must equal the scheduled ones for every component, so no
                    ' part of the receipt spilled into this row.
                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    ' With nothing paid, the outstanding balance must be the row total plus the
                    ' 175 of costs.
                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))

                End If

			Next

		End Sub

		''' <summary>
		''' Pays exactly the first instalment's interest, 66.67. Because interest is applied first,
		''' this must clear interest alone.
		''' </summary>
		<Test()> Public Sub Cuota_Parcial_Interes()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
			Dim total1 As Decimal = tabla(0).interes
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))

            m_venta.calcular_tabla(pagada1, pagos, False)

			For Each r As Cuota In m_venta

				If r.index = 1 Then

                    ' Covering interest only leaves the instalment open.
                    Assert.IsFalse(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    ' Handling (116.67), all costs (175) and capital (920.24) stay at their full
                    ' amounts, showing the 66.67 went only to interest.
                    Assert.AreEqual(tabla(0).manejo, r.manejo_por_pagar)
                    Assert.AreEqual(r.total_gastos(""), r.total_gastos_por_pagar(""))
                    ' The late charge comes from the expected row, so this only checks that the
                    ' receipt left it unchanged.
                    Assert.AreEqual(tabla(0).mora, r.mora_por_pagar)
                    Assert.AreEqual(tabla(0).capital, r.capital_por_pagar)

                Else

					' Rows 2 to 10 must be untouched, because a partial payment cannot reach later
					' instalments.
					Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))

                End If

			Next

		End Sub

		''' <summary>
		''' 66.67 + 116.67 = 183.34 clears interest and then handling, stopping exactly where costs
		''' would begin.
		''' </summary>
		<Test()> Public Sub Cuota_Parcial_Manejo()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
            Dim total1 As Decimal = tabla(0).interes + tabla(0).manejo
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))

            m_venta.calcular_tabla(pagada1, pagos, False)

			For Each r As Cuota In m_venta

				If r.index = 1 Then

                    Assert.IsFalse(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    Assert.AreEqual(0, r.manejo_por_pagar)
                    ' Costs still fully owed show that the handling fee is settled before any
                    ' cost.
                    Assert.AreEqual(r.total_gastos(""), r.total_gastos_por_pagar(""))
                    Assert.AreEqual(tabla(0).mora, r.mora_por_pagar)
                    ' Capital of 920.24 is still owed in full.
                    Assert.AreEqual(tabla(0).capital, r.capital_por_pagar)

                Else

					Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))

                End If

			Next

		End Sub

		''' <summary>
		''' 183.34 + 100 = 283.34 adds exactly the first cost's share, so Iva is cleared and nothing
		''' more.
		''' </summary>
		<Test()> Public Sub Cuota_Parcial_Gasto1()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
            Dim total1 As Decimal = tabla(0).interes + tabla(0).manejo + 100
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))

            m_venta.calcular_tabla(pagada1, pagos, False)

			For Each r As Cuota In m_venta

				If r.index = 1 Then

                    Assert.IsFalse(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    Assert.AreEqual(0, r.manejo_por_pagar)
                    ' Only the cost at position 0 is checked for zero. Capital still owing 920.24
                    ' shows that no remainder skipped ahead past the other costs.
                    Assert.AreEqual(0, r.gastos(0).monto_por_pagar)
                    Assert.AreEqual(tabla(0).mora, r.mora_por_pagar)
                    Assert.AreEqual(tabla(0).capital, r.capital_por_pagar)

                Else

					Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))

                End If

			Next

		End Sub

		''' <summary>
		''' 283.34 + 50 = 333.34 adds the second cost's share, clearing Iva and Agua but not
		''' Escritura.
		''' </summary>
		<Test()> Public Sub Cuota_Parcial_Gasto2()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
            Dim total1 As Decimal = tabla(0).interes + tabla(0).manejo + 100 + 50
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))

            m_venta.calcular_tabla(pagada1, pagos, False)

			For Each r As Cuota In m_venta

				If r.index = 1 Then

                    Assert.IsFalse(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    Assert.AreEqual(0, r.manejo_por_pagar)
                    Assert.AreEqual(0, r.gastos(0).monto_por_pagar)
                    ' Costs are settled in list order, so position 1 is cleared only after
                    ' position 0.
                    Assert.AreEqual(0, r.gastos(1).monto_por_pagar)
                    Assert.AreEqual(tabla(0).mora, r.mora_por_pagar)
                    Assert.AreEqual(tabla(0).capital, r.capital_por_pagar)
                Else

					Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))

                End If

			Next

		End Sub

		''' <summary>
		''' 333.34 + 25 = 358.34 clears all three cost shares, leaving capital as the only component
		''' owed.
		''' </summary>
		<Test()> Public Sub Cuota_Parcial_Gasto3()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
            Dim total1 As Decimal = tabla(0).interes + tabla(0).manejo + 100 + 50 + 25
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))

            m_venta.calcular_tabla(pagada1, pagos, False)

			For Each r As Cuota In m_venta

				If r.index = 1 Then

                    ' Even with every cost paid the instalment stays open, because its 920.24 of
                    ' capital is still owed.
                    Assert.IsFalse(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    Assert.AreEqual(0, r.manejo_por_pagar)
                    Assert.AreEqual(0, r.gastos(0).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(1).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(2).monto_por_pagar)
                    ' All 175 of costs are paid.
                    Assert.AreEqual(0, r.total_gastos_por_pagar(""))
                    Assert.AreEqual(tabla(0).mora, r.mora_por_pagar)
                    Assert.AreEqual(tabla(0).capital, r.capital_por_pagar)
                Else

					Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))

                End If

			Next

		End Sub

		''' <summary>
		''' 358.34 + 920.24 = 1278.58 covers every component, so the instalment must turn paid
		''' exactly when capital is cleared.
		''' </summary>
		<Test()> Public Sub Cuota_Parcial_Capital()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
            Dim total1 As Decimal = tabla(0).interes + tabla(0).manejo + 100 + 50 + 25 + tabla(0).capital
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))

            m_venta.calcular_tabla(pagada1, pagos, False)

			For Each r As Cuota In m_venta

				If r.index = 1 Then

                    Assert.IsTrue(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    Assert.AreEqual(0, r.manejo_por_pagar)
                    Assert.AreEqual(0, r.gastos(0).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(1).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(2).monto_por_pagar)
                    Assert.AreEqual(0, r.total_gastos_por_pagar(""))
                    ' A receipt on the due date leaves no late charge to pay.
                    Assert.AreEqual(0, r.mora_por_pagar)
                    Assert.AreEqual(0, r.capital_por_pagar)
                Else

					Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))

                End If

			Next

		End Sub

		''' <summary>
		''' Two receipts, each worth a full instalment, must settle instalments 1 and 2 in turn; the
		''' second receipt pays ahead of its due date.
		''' </summary>
		<Test()> Public Sub Dos_Recibos_Dos_Cuotas_Completas()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
            ' tabla(0).total + 175 pays the first instalment with its costs. The same amount also
            ' fits the second instalment, because every row's interest, handling and capital sum
            ' to 1103.58 and its costs to 175.
            Dim total1 As Decimal = tabla(0).total + 175
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))
			' Dated fifteen days after the first receipt, which is still before the second
			' instalment falls due a month after the first.
			pagos.Add(New Recibo("2", total1, pagada1.AddDays(15), TipoPago.Cuota))

            ' The cut-off is the later receipt's date, so both receipts fall on or before it and
            ' both are applied.
            m_venta.calcular_tabla(pagos(1).fecha, pagos, False)

			For Each r As Cuota In m_venta
				' Instalments 1 and 2 must be fully settled. From 3 on nothing may be paid, so the
				' second receipt must be used up exactly on instalment 2.
				If r.index < 3 Then

                    Assert.IsTrue(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    Assert.AreEqual(0, r.manejo_por_pagar)
                    Assert.AreEqual(0, r.gastos(0).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(1).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(2).monto_por_pagar)
                    Assert.AreEqual(0, r.total_gastos_por_pagar(""))
                    ' Neither receipt is later than the due date of the instalment it pays, so no
                    ' late charge appears.
                    Assert.AreEqual(0, r.mora_por_pagar)
                    Assert.AreEqual(0, r.capital_por_pagar)

                Else

					' Rows 3 to 10 keep their full schedule, so the two receipts carried nothing
					' past instalment 2.
					Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))

                End If

			Next

		End Sub

		''' <summary>
		''' Runs the same two full receipts and the same checks as the test above: instalments 1 and
		''' 2 must end paid and rows 3 onward untouched.
		''' </summary>
		<Test()> Public Sub Dos_Recibos_Una_Cuota()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
            Dim total1 As Decimal = tabla(0).total + 175
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))
			pagos.Add(New Recibo("2", total1, pagada1.AddDays(15), TipoPago.Cuota))

            ' Cut-off at the later receipt's date so that both receipts count.
            m_venta.calcular_tabla(pagos(1).fecha, pagos, False)

			For Each r As Cuota In m_venta
				If r.index < 3 Then

                    Assert.IsTrue(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    Assert.AreEqual(0, r.manejo_por_pagar)
                    Assert.AreEqual(0, r.gastos(0).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(1).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(2).monto_por_pagar)
                    Assert.AreEqual(0, r.total_gastos_por_pagar(""))
                    Assert.AreEqual(0, r.mora_por_pagar)
                    Assert.AreEqual(0, r.capital_por_pagar)
                Else

					' Rows from index 3 keep every scheduled amount outstanding.
					Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))


                End If

			Next

		End Sub

		''' <summary>
		''' One receipt worth a full instalment plus 350 must settle instalment 1 and carry the
		''' remaining 350 into instalment 2.
		''' </summary>
		<Test()> Public Sub Un_Recibo_Una_Cuota_Mas_Parcial()

			Dim pagos As New List(Of IPago)
			Dim pagada1 As New Date(2006, 10, 15)
            ' 1278.58 + 350 = 1628.58 in all, paid on the first due date.
            Dim total1 As Decimal = tabla(0).total + 175 + 350
			pagos.Add(New Recibo("1", total1, pagada1, TipoPago.Cuota))

            m_venta.calcular_tabla(pagada1, pagos, False)

			For Each r As Cuota In m_venta
                If r.index = 1 Then

                    Assert.IsTrue(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    Assert.AreEqual(0, r.manejo_por_pagar)
                    Assert.AreEqual(0, r.gastos(0).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(1).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(2).monto_por_pagar)
                    Assert.AreEqual(0, r.total_gastos_por_pagar(""))
                    Assert.AreEqual(0, r.mora_por_pagar)
                    Assert.AreEqual(0, r.capital_por_pagar)

                ElseIf r.index = 2 Then
                    ' The 350 is more than instalment 2's interest, handling and costs but less
                    ' than the whole instalment, so it stays open.
                    Assert.IsFalse(r.pagada, String.Format("Cuota {0}: {1}", r.index, r.saldo_por_pagar))
                    Assert.AreEqual(0, r.interes_por_pagar)
                    Assert.AreEqual(0, r.manejo_por_pagar)
                    Assert.AreEqual(0, r.gastos(0).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(1).monto_por_pagar)
                    Assert.AreEqual(0, r.gastos(2).monto_por_pagar)
                    Assert.AreEqual(0, r.total_gastos_por_pagar(""))
                    Assert.AreEqual(0, r.mora_por_pagar)
                    ' 60.53 + 105.93 + 175 = 341.46 of the 350 clears interest, handling and
                    ' costs, leaving 8.54 for capital: 937.12 − 8.54 = 928.58.
                    Assert.AreEqual(928.58D, r.capital_por_pagar)

                Else

                    ' Rows 3 to 10 must show no effect of the overflow.
                    Dim t As Cuota = tabla(r.index - 1)
                    Assert.AreEqual(t.index, r.index, String.Format("Cuota: {0}, index", t.index))
                    Assert.AreEqual(t.numero, r.numero, String.Format("Cuota: {0}, numero", t.index))
                    Assert.AreEqual(t.fecha, r.fecha, String.Format("Cuota: {0}, fecha", t.index))
                    Assert.AreEqual(t.tipo, r.tipo, String.Format("Cuota: {0}, tipo", t.index))

                    Assert.AreEqual(t.interes, r.interes, String.Format("Cuota: {0}, interes", t.index))
                    Assert.AreEqual(t.manejo, r.manejo, String.Format("Cuota: {0}, manejo", t.index))
                    Assert.AreEqual(t.capital, r.capital, String.Format("Cuota: {0}, capital", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto, String.Format("Cuota: {0}, Iva", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto, String.Format("Cuota: {0}, Agua", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto, String.Format("Cuota: {0}, Escritura", t.index))
                    Assert.AreEqual(175, r.total_gastos(""), String.Format("Cuota: {0}, total gastos", t.index))

                    Assert.AreEqual(t.interes, r.interes_por_pagar, String.Format("Cuota: {0}, interes por pagar", t.index))
                    Assert.AreEqual(t.manejo, r.manejo_por_pagar, String.Format("Cuota: {0}, manejo por pagar", t.index))
                    Assert.AreEqual(t.capital, r.capital_por_pagar, String.Format("Cuota: {0}, capital por pagar", t.index))

                    Assert.AreEqual(100, r.gastos(0).monto_por_pagar, String.Format("Cuota: {0}, Iva por pagar", t.index))
                    Assert.AreEqual(50, r.gastos(1).monto_por_pagar, String.Format("Cuota: {0}, Agua por pagar", t.index))
                    Assert.AreEqual(25, r.gastos(2).monto_por_pagar, String.Format("Cuota: {0}, Escritura por pagar", t.index))
                    Assert.AreEqual(175, r.total_gastos_por_pagar(""), String.Format("Cuota: {0}, total gastos por pagar", t.index))

                    ' None of the 350 may reach these rows, so their balance stays at the row
                    ' total plus costs.
                    Assert.AreEqual(t.total + 175, r.saldo_por_pagar, String.Format("Cuota: {0}, saldo por pagar", t.index))


                End If

			Next

		End Sub

	End Class

End Namespace
