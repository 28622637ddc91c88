' Defines an expense item of a sale, whose outstanding amount payments reduce, with a comparer by
' orden, and an NUnit fixture that checks Venta's schedule. Init builds the expected twelve rows,
' two down-payment and ten regular, plus a Venta with the same terms, then calls calcular_tabla;
' NUnit runs it before every test, so each test starts fresh. Tests that need other terms build
' their own Venta.
Option Infer Off

Imports NUnit.Framework

''' <summary>
''' Representa una gasto en la tabla de gastos
''' </summary>
Public Class Gasto

  Public Const IVA As String = "Iva"
  Public Const AGUA As String = "Agua"
  Public Const ESCRITURA As String = "Escritura"
  Public Const OTROS As String = "Otros"

  Property monto() As Decimal
  Property monto_por_pagar() As Decimal
  Property concepto() As String
  ''' <summary>
  ''' Used as a 1-based position: Cuota credits expense payments into gastos_pagados(orden - 1).
  ''' </summary>
  Property orden() As Integer

  ''' <summary>
  ''' Splits the amount evenly over cuotas without rounding, e.g. 1000 over 10 gives 100 and 100
  ''' over 3 gives 33.333...; zero cuotas returns 0 instead of dividing.
  ''' </summary>
  Public Function diluido(ByVal cuotas As Integer) As Decimal
    If cuotas = 0 Then
      Return 0
    End If
    Return monto / cuotas
  End Function

  Public Sub New(ByVal concepto As String, ByVal monto As Decimal, ByVal orden As Integer)
    Me.concepto = concepto
    Me.monto = monto
    ' Nothing is paid at creation, so the outstanding amount starts equal to the full amount.
    monto_por_pagar = monto
    Me.orden = orden
  End Sub

End Class

Public Class GastoComparer
  Implements IComparer(Of Gasto)

  Public Function Compare(ByVal x As Gasto, ByVal y As Gasto) As Integer Implements IComparer(Of Gasto).Compare
    Return (x.orden - y.orden)
  End Function
End Class
Namespace Tests
  <TestFixture()> _
  Public Class Venta_Sin_Gastos

    Private m_venta As Venta
    ''' <summary>
    ''' Expected rows, rebuilt before every test by Init together with m_venta.
    ''' </summary>
    Dim tabla As List(Of Cuota)

    <SetUp()> _
    Public Sub Init()
      tabla = New List(Of Cuota)

      ' Day-first date strings and Double amounts convert implicitly to DateTime and Decimal; the
      ' dates parse with the current culture, so a day/month/year culture is expected. The 1000
      ' down payment is split into 500 and 500.
      tabla.Add(New Cuota(1, 1, "15/08/06", "Enganche", 500, 0, 0, 500))
      tabla.Add(New Cuota(2, 2, "15/09/06", "Enganche", 500, 0, 0, 0))

      ' The rows fit a level payment at the combined annual rate 0.08 + 0.14 over 12 months:
      ' interest 10000 × 0.08 / 12 = 66.67, handling 10000 × 0.14 / 12 = 116.67, capital 1103.58 −
      ' 66.67 − 116.67 = 920.24, leaving 9079.76; later rows apply the rates to the previous
      ' saldo_capital.
      tabla.Add(New Cuota(3, 1, "15/10/06", "Cuota", 920.24, 66.67, 116.67, 9079.76))
      tabla.Add(New Cuota(4, 2, "15/11/06", "Cuota", 937.12, 60.53, 105.93, 8142.64))
      tabla.Add(New Cuota(5, 3, "15/12/06", "Cuota", 954.3, 54.28, 95, 7188.34))
      tabla.Add(New Cuota(6, 4, "15/01/07", "Cuota", 971.8, 47.92, 83.86, 6216.54))
      tabla.Add(New Cuota(7, 5, "15/02/07", "Cuota", 989.61, 41.44, 72.53, 5226.93))
      tabla.Add(New Cuota(8, 6, "15/03/07", "Cuota", 1007.75, 34.85, 60.98, 4219.18))
      tabla.Add(New Cuota(9, 7, "15/04/07", "Cuota", 1026.23, 28.13, 49.22, 3192.95))
      tabla.Add(New Cuota(10, 8, "15/05/07", "Cuota", 1045.04, 21.29, 37.25, 2147.91))
      tabla.Add(New Cuota(11, 9, "15/06/07", "Cuota", 1064.2, 14.32, 25.06, 1083.71))
      tabla.Add(New Cuota(12, 10, "15/07/07", "Cuota", 1083.71, 7.22, 12.65, 0))

      m_venta = New Venta()
      With m_venta
        .precio = 11000
        .enganche = 1000
        .interes_anual = 0.08
        .manejo_anual = 0.14
        .mora_mensual = 0.025

        .dias_gracia = 15
        .cantidad_cuotas = 10
        .cantidad_cuotas_enganche = 2

        .fecha_primera_cuota_enganche = #08/15/2006#
        .fecha_primera_cuota = #10/15/2006#

        .calcular_tabla()
      End With

    End Sub

    <Test()> _
    Public Sub saldo_a_financiar()
      ' The 11000 price minus the 1000 down payment.
      Assert.AreEqual(10000D, m_venta.saldo_a_financiar)
    End Sub

    <Test()> _
    Public Sub cuota_nivelada()
      ' Sum of capital, interest and handling of any regular row, e.g. 920.24 + 66.67 + 116.67.
      Assert.AreEqual(1103.58D, m_venta.cuota_nivelada)
    End Sub

    <Test()> _
    Public Sub cuota_nivelada_sin_intereses()
      Dim _venta As New Venta()

      _venta.precio = Convert.ToDecimal(10000)
      _venta.interes_anual = Convert.ToDecimal(0)
      _venta.manejo_anual = Convert.ToDecimal(0)
      _venta.cantidad_cuotas = 10

      ' With both rates zero the expected level payment is plain division: 10000 / 10 = 1000.
      Assert.AreEqual(1000D, _venta.cuota_nivelada)
    End Sub

    <Test()> _
    Public Sub sin_especificar_detalles_enganche()

      Dim _venta As New Venta()

      _venta.precio = 10000
      _venta.interes_anual = 0
      _venta.manejo_anual = 0
      _venta.cantidad_cuotas = 10
      _venta.fecha_primera_cuota = #10/15/2006#
      _venta.enganche = 1000

      ' The down-payment count and date are left unset; the assertions expect one down-payment row
      ' dated one month before the first regular instalment and a level payment of (10000 − 1000)
      ' / 10 = 900.
      _venta.calcular_tabla()

      Assert.AreEqual(900D, _venta.cuota_nivelada)
      Assert.AreEqual(1, _venta.cantidad_cuotas_enganche)
      Assert.AreEqual(#09/15/2006#, _venta.fecha_primera_cuota_enganche)
    End Sub

    <Test()> _
    Public Sub cantidad_cuotas_ordinarias()
      Assert.AreEqual(10, m_venta.cantidad_cuotas)
    End Sub

    <Test()> _
    Public Sub cantidad_cuotas_enganche()
      Assert.AreEqual(2, m_venta.cantidad_cuotas_enganche)
    End Sub

    <Test()> _
    Public Sub index_cuota()
      ' Indexes are expected to run 1, 2, 3 and so on in enumeration order, with no gaps.
      Dim a As Integer = 1
      Dim enumerador As IEnumerator(Of Cuota) = m_venta.get_enumerator()
      While enumerador.MoveNext()
        Dim c As Cuota = enumerador.Current

        Assert.AreEqual(a, c.index)
        a += 1
      End While
    End Sub

    <Test()> _
    Public Sub lista_cuotas()
      For Each Cuota As Cuota In tabla
        Dim _cuota As Cuota

        ' cuotas is looked up by index, which pairs each expected row with the generated row of
        ' the same index.
        _cuota = m_venta.cuotas(Cuota.index)

        Assert.AreEqual(Cuota.index, _cuota.index, _
         String.Format("Cuota: {0}, index", Cuota.index))
        Assert.AreEqual(Cuota.numero, _cuota.numero, _
          String.Format("Cuota: {0}, numero", Cuota.index))
        Assert.AreEqual(Cuota.fecha, _cuota.fecha, _
          String.Format("Cuota: {0}, fecha", Cuota.index))
        Assert.AreEqual(Cuota.tipo, _cuota.tipo, _
          String.Format("Cuota: {0}, tipo", Cuota.index))

        Assert.AreEqual(Cuota.interes, _cuota.interes, _
          String.Format("Cuota: {0}, interes", Cuota.index))
        Assert.AreEqual(Cuota.manejo, _cuota.manejo, _
          String.Format("Cuota: {0}, manejo", Cuota.index))
        Assert.AreEqual(Cuota.capital, _cuota.capital, _
          String.Format("Cuota: {0}, capital", Cuota.index))

        Assert.AreEqual(Cuota.saldo_capital, _cuota.saldo_capital, _
          String.Format("Cuota: {0}, saldo capital", Cuota.index))

        ' With no payments the outstanding amounts must equal the originals, and with no expenses
        ' or mora saldo_por_pagar equals total.
        Assert.AreEqual(Cuota.interes, _cuota.interes_por_pagar, _
          String.Format("Cuota: {0}, interes por pagar", Cuota.index))
        Assert.AreEqual(Cuota.manejo, _cuota.manejo_por_pagar, _
          String.Format("Cuota: {0}, manejo por pagar", Cuota.index))
        Assert.AreEqual(Cuota.capital, _cuota.capital_por_pagar, _
          String.Format("Cuota: {0}, capital por pagar", Cuota.index))

        Assert.AreEqual(Cuota.total, _cuota.saldo_por_pagar, _
          String.Format("Cuota: {0}, saldo por pagar", Cuota.index))

      Next

    End Sub

    <Test()> _
    Public Sub lista_cuotas_con_mora_sin_pagos()
      ' Recalculates the same sale with a cutoff of 15/11/2006 and no payments, so only the late
      ' charges change.
      m_venta.calcular_tabla(#11/15/2006#, New List(Of IPago), False)

      For Each Cuota As Cuota In tabla
        Dim _cuota As Cuota

        Dim _mora As Decimal
        _mora = 0
        _cuota = m_venta.cuotas(Cuota.index)
        ' Expected late charges are proportional to amount times days overdue at the cutoff: 500
        ' for 92 days gives 38.33, 500 for 61 days 25.42, and 1103.58 for 31 days 28.51.
        If Cuota.index = 1 Then
          _mora = 38.33D
          Assert.AreEqual(_mora, _cuota.mora)
          Assert.AreEqual(_cuota.mora, _cuota.mora_por_pagar)
        ElseIf Cuota.index = 2 Then
          _mora = 25.42D
          Assert.AreEqual(_mora, _cuota.mora)
          Assert.AreEqual(_cuota.mora, _cuota.mora_por_pagar)
        ElseIf Cuota.index = 3 Then
          _mora = 28.51D
          Assert.AreEqual(_mora, _cuota.mora)
          Assert.AreEqual(_cuota.mora, _cuota.mora_por_pagar)
        End If
        Assert.AreEqual(Cuota.index, _cuota.index, _
          String.Format("Cuota: {0}, index", Cuota.index))
        Assert.AreEqual(Cuota.numero, _cuota.numero, _
          String.Format("Cuota: {0}, numero", Cuota.index))
        Assert.AreEqual(Cuota.fecha, _cuota.fecha, _
          String.Format("Cuota: {0}, fecha", Cuota.index))
        Assert.AreEqual(Cuota.tipo, _cuota.tipo, _
          String.Format("Cuota: {0}, tipo", Cuota.index))

        Assert.AreEqual(Cuota.interes, _cuota.interes, _
          String.Format("Cuota: {0}, interes", Cuota.index))
        Assert.AreEqual(Cuota.manejo, _cuota.manejo, _
          String.Format("Cuota: {0}, manejo", Cuota.index))
        Assert.AreEqual(Cuota.capital, _cuota.capital, _
          String.Format("Cuota: {0}, capital", Cuota.index))

        Assert.AreEqual(Cuota.saldo_capital, _cuota.saldo_capital, _
          String.Format("Cuota: {0}, saldo capital", Cuota.index))

        Assert.AreEqual(Cuota.interes, _cuota.interes_por_pagar, _
          String.Format("Cuota: {0}, interes por pagar", Cuota.index))
        Assert.AreEqual(Cuota.manejo, _cuota.manejo_por_pagar, _
          String.Format("Cuota: {0}, manejo por pagar", Cuota.index))
        Assert.AreEqual(Cuota.capital, _cuota.capital_por_pagar, _
          String.Format("Cuota: {0}, capital por pagar", Cuota.index))


        ' Cuota.total comes from the expected row, which has no mora, so the generated mora is
        ' added back; for rows not matched above _mora is 0, which forces their mora_por_pagar to
        ' zero.
        Assert.AreEqual(Cuota.total + _mora, _cuota.saldo_por_pagar, _
          String.Format("Cuota: {0}, saldo por pagar, mora {1}", Cuota.index, _mora))


      Next
    End Sub

    <Test()> _
    Public Sub totales()
      ' Sums of the expected interest and handling columns over the ten regular rows.
      Assert.AreEqual(376.65D, m_venta.total_interes, "interes")
      Assert.AreEqual(659.15D, m_venta.total_manejo, "manejo")
    End Sub

  End Class
End Namespace
