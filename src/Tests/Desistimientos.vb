' Drives the instalment sale object through withdrawal scenarios and checks the recalculated
' schedule. Before every test, the setup builds a new sale with a fixed price, annual rates, a
' late rate, grace days, ten instalments and three sorted expenses. It then calls calcular_tabla
' once to produce the base schedule. Each test reads amounts from that base schedule where needed,
' sets fecha_desistimiento, calls calcular_tabla again with the date, a list of IPago payments and
' False, and inspects the array returned by copia_lista. Recibo carries only a number, amount,
' date and type into that call, and its breakdown properties keep their defaults.
Imports NUnit.Framework

Namespace Tests

<TestFixture()> Public Class Desistimientos

    Private m_venta As Venta
    Private tabla As List(Of Cuota)

    ''' <summary>
    ''' NUnit runs this before each test, so every test starts from a newly built Venta and list,
    ''' not from state left behind by another test.
    ''' </summary>
    <SetUp()> Public Sub Init()

        tabla = New List(Of Cuota)

        ' Each row's last value is the previous balance minus that row's capital: 10000 − 920.24 =
        ' 9079.76, then 9079.76 − 937.12 = 8142.64, and so on down to row 10, whose capital of
        ' 1083.71 brings the balance to 0. Interest and manejo follow the balance at a twelfth of
        ' the annual rates set below, for example 10000 × 0.08 / 12 = 66.67 and 9079.76 × 0.14 /
        ' 12 = 105.93.
        tabla.Add(New Cuota(1, 1, CDate("15/10/06"), "Cuota", 920.24, 66.67, 116.67, 9079.76)) 'index, fecha, tipo, capital, interes, manejo, saldo
        tabla.Add(New Cuota(2, 2, CDate("15/11/06"), "Cuota", 937.12, 60.53, 105.93, 8142.64)) 'index, fecha, tipo, capital, interes, manejo, saldo
        tabla.Add(New Cuota(3, 3, CDate("15/12/06"), "Cuota", 954.3, 54.28, 95, 7188.34)) 'index, fecha, tipo, capital, interes, manejo, saldo
        tabla.Add(New Cuota(4, 4, CDate("15/01/07"), "Cuota", 971.8, 47.92, 83.86, 6216.54)) 'index, fecha, tipo, capital, interes, manejo, saldo
        tabla.Add(New Cuota(5, 5, CDate("15/02/07"), "Cuota", 989.61, 41.44, 72.53, 5226.93)) 'index, fecha, tipo, capital, interes, manejo, saldo
        tabla.Add(New Cuota(6, 6, CDate("15/03/07"), "Cuota", 1007.75, 34.85, 60.98, 4219.18)) 'index, fecha, tipo, capital, interes, manejo, saldo
        tabla.Add(New Cuota(7, 7, CDate("15/04/07"), "Cuota", 1026.23, 28.13, 49.22, 3192.95)) 'index, fecha, tipo, capital, interes, manejo, saldo
        tabla.Add(New Cuota(8, 8, CDate("15/05/07"), "Cuota", 1045.04, 21.29, 37.25, 2147.91)) 'index, fecha, tipo, capital, interes, manejo, saldo
        tabla.Add(New Cuota(9, 9, CDate("15/06/07"), "Cuota", 1064.2, 14.32, 25.06, 1083.71)) 'index, fecha, tipo, capital, interes, manejo, saldo
        tabla.Add(New Cuota(10, 10, CDate("15/07/07"), "Cuota", 1083.71, 7.22, 12.65, 0)) 'index, fecha, tipo, capital, interes, manejo, saldo

        m_venta = New Venta
        With m_venta
            .precio = 10000
            .interes_anual = 0.08
            .manejo_anual = 0.14
            .mora_mensual = 0.025
            .dias_gracia = 15
            .cantidad_cuotas = 10
            ' The date literal is always read as month/day/year, whatever the culture, whereas the
            ' CDate strings above are parsed with the current culture.
            .fecha_primera_cuota = #10/15/2006#
            'Agrega los gastos
            .gastos_diluidos = True
            .gastos.Add(New Gasto("Iva", 1000, 1))
            .gastos.Add(New Gasto("Agua", 500, 2))
            .gastos.Add(New Gasto("Escritura", 250, 3))
            ' Sorting comes before calcular_tabla, so the schedule is built from the expense list
            ' in the order GastoComparer defines.
            .gastos.Sort(New GastoComparer())

            ' Builds the base schedule with no arguments; later tests read amounts from cuotas(1)
            ' of this result before they recalculate.
            .calcular_tabla()

        End With

    End Sub

    <Test()> Public Sub Sin_Cuotas_Pagadas_Sin_Mora()

        ' Ten days after the first due date, which is inside the 15 days set in dias_gracia, and
        ' recalculated with an empty payment list.
        Dim fecha As Date = #10/25/2006#
        With m_venta
            .fecha_desistimiento = fecha
            .calcular_tabla(fecha, New List(Of IPago), False)
        End With
        Dim cuotas() As Cuota = m_venta.copia_lista
        ' Only the count is checked: a withdrawal with nothing paid still yields ten entries.
        Assert.AreEqual(10, cuotas.Length)
    End Sub

    <Test()> Public Sub Cuota_Pagada_Completamente_Sin_Mora()

        ' 1. Crea los recibos(cuotas) pagados
        Dim pagos As New List(Of IPago)
        Dim fecha As Date = #10/15/2006#
        ' Taken from the base schedule before recalculating, so the receipt amount equals the
        ' total of cuotas(1) as built in Init.
        Dim monto As Decimal = m_venta.cuotas(1).total
        pagos.Add(New Recibo("1", monto, fecha, TipoPago.Cuota))

        With m_venta
            ' Withdrawal and payment fall on the first due date itself, so no days have passed
            ' since it.
            .fecha_desistimiento = fecha
            .calcular_tabla(fecha, pagos, False)
        End With

        Dim cuotas() As Cuota = m_venta.copia_lista
        Assert.AreEqual(10, cuotas.Length)

        Dim cuota As Cuota = cuotas(0)
        Assert.AreEqual(1, cuota.index)
        Assert.AreEqual("Cuota", cuota.tipo)
        ' The D suffix makes the expected value a Decimal, the same type as saldo_por_pagar.
        Assert.AreEqual(0D, cuota.saldo_por_pagar) ' Saldo por pagar

    End Sub

    <Test()> Public Sub Cuota_Pagada_Parcialmente_Sin_Mora()

        ' 1. Crea los recibos(cuotas) pagados
        Dim pagos As New List(Of IPago)
        Dim fecha As Date = #10/15/2006#
        ' Only the interest part of that entry is paid, which leaves the rest of its total
        ' outstanding.
        Dim monto As Decimal = m_venta.cuotas(1).interes

        pagos.Add(New Recibo("1", monto, fecha, TipoPago.Cuota))

        With m_venta
            .fecha_desistimiento = fecha
            .calcular_tabla(fecha, pagos, False)
        End With

        Dim cuotas() As Cuota = m_venta.copia_lista
        Assert.AreEqual(10, cuotas.Length)

        Dim cuota As Cuota = cuotas(0)
        Assert.AreEqual(1, cuota.index)
        Assert.AreEqual("Cuota", cuota.tipo)
        ' The expected balance is the entry's total less the interest paid; for example, a total
        ' of 1000 with 66.67 paid would leave 933.33.
        Assert.AreEqual(cuota.total - monto, cuota.saldo_por_pagar) ' Saldo por pagar

    End Sub

    <Test()> Public Sub Cuotas_Posteriores_Canceladas()

        ' Instalment 1 is paid in full; the withdrawal falls after instalment 2 is due, and the
        ' account is read months later, when late fees run on every instalment due by then.
        Dim pagos As New List(Of IPago)
        pagos.Add(New Recibo("1", m_venta.cuotas(1).total, #10/15/2006#, TipoPago.Cuota))
        m_venta.fecha_desistimiento = #11/20/2006#
        m_venta.calcular_tabla(#3/1/2007#, pagos, False)

        Dim cuotas() As Cuota = m_venta.copia_lista
        Assert.AreEqual(10, cuotas.Length)
        ' Instalment 2 still owes its 1278.58 and 106 days of late fee: 1278.58 × 0.025 / 30 × 106.
        Assert.AreEqual(1278.58D + 112.94D, cuotas(1).saldo_por_pagar)
        Assert.AreEqual(0D, cuotas(2).saldo_por_pagar)
        Assert.AreEqual(0D, cuotas(2).mora)
        Assert.AreEqual(cuotas(1).mora_por_pagar, m_venta.mora_por_pagar)
        ' Only instalment 1 counts as paid, and the sale still owes instalment 2's capital alone.
        Assert.AreEqual(cuotas(0).total, m_venta.total_pagado)
        Assert.AreEqual(175D, m_venta.gastos_pagado())
        Assert.AreEqual(cuotas(1).capital, m_venta.total_capital - m_venta.capital_pagado)

    End Sub

End Class

''' <summary>
''' Every property simply stores and returns its backing field, with no validation or derived
''' values.
''' </summary>
Public Class Recibo
    Implements IPago

    Private _monto As Decimal
    Private _fecha As Date
    Private _tipo As TipoPago
    Private _numero As String

    Private _capital_pagado As Decimal
    Private _interes_pagado As Decimal
    Private _manejo_pagado As Decimal
    Private _mora_pagado As Decimal
    Private _iva_mora_pagado As Decimal
    ''' <summary>
    ''' Remains Nothing unless it is assigned, because neither constructor creates the list.
    ''' </summary>
    Private _gastos_pagados As List(Of Gasto)
    Private _enganche_pagado As Decimal
    Private _atrasado_pagado As Decimal

    Public Property monto() As Decimal Implements IPago.monto
        Get
            Return _monto
        End Get
        Set(ByVal Value As Decimal)
            _monto = Value
        End Set
    End Property

    Public Property fecha() As Date Implements IPago.fecha
        Get
            ' Assigning to the property name sets the getter's return value, which has the same
            ' effect as Return.
            fecha = _fecha
        End Get
        Set(ByVal Value As Date)
            _fecha = Value
        End Set
    End Property

    Public Property tipo() As TipoPago Implements IPago.tipo
        Get
            tipo = _tipo
        End Get
        Set(ByVal Value As TipoPago)
            _tipo = Value
        End Set
    End Property

    Public Property numero() As String Implements IPago.numero
        Get
            numero = _numero
        End Get
        Set(ByVal Value As String)
            _numero = Value
        End Set
    End Property

    Public Property capital_pagado() As Decimal Implements IPago.capital_pagado
        Get
            Return _capital_pagado
        End Get
        Set(ByVal Value As Decimal)
            _capital_pagado = Value
        End Set
    End Property

    Public Property interes_pagado() As Decimal Implements IPago.interes_pagado
        Get
            Return _interes_pagado
        End Get
        Set(ByVal Value As Decimal)
            _interes_pagado = Value
        End Set
    End Property

    Public Property manejo_pagado() As Decimal Implements IPago.manejo_pagado
        Get
            Return _manejo_pagado
        End Get
        Set(ByVal Value As Decimal)
            _manejo_pagado = Value
        End Set
    End Property

    Public Property mora_pagado() As Decimal Implements IPago.mora_pagado
        Get
            Return _mora_pagado
        End Get
        Set(ByVal Value As Decimal)
            _mora_pagado = Value
        End Set
    End Property

    Public Property iva_mora_pagado() As Decimal Implements IPago.iva_mora_pagado
        Get
            Return _iva_mora_pagado
        End Get
        Set(ByVal Value As Decimal)
            _iva_mora_pagado = Value
        End Set
    End Property

    Public Property gastos_pagados() As List(Of Gasto) Implements IPago.gastos_pagados
        Get
            Return _gastos_pagados
        End Get
        Set(ByVal Value As List(Of Gasto))
            _gastos_pagados = Value
        End Set
    End Property

    Public Property enganche_pagado() As Decimal Implements IPago.enganche_pagado
        Get
            Return _enganche_pagado
        End Get
        Set(ByVal Value As Decimal)
            _enganche_pagado = Value
        End Set
    End Property

    Public Property atrasado_pagado() As Decimal Implements IPago.atrasado_pagado
        Get
            Return _atrasado_pagado
        End Get
        Set(ByVal Value As Decimal)
            _atrasado_pagado = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets the four identifying values through the properties; every *_pagado breakdown value
    ''' keeps its default of zero, and the expense list stays Nothing.
    ''' </summary>
    Public Sub New(ByVal numero As String, _
                   ByVal monto As Decimal, _
                   ByVal fecha As Date, _
                   ByVal tipo As TipoPago)

        Me.numero = numero
        Me.monto = monto
        Me.fecha = fecha
        Me.tipo = tipo

    End Sub

End Class

End Namespace
