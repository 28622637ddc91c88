' Holds a sale's terms and exposes its payment schedule, handing every schedule figure to a
' TablaCuotas that the constructor builds with a reference back to this Venta. Callers set the
' writable properties (rates, price, counts, dates, gastos) and then call calcular_tabla() to
' build the schedule, or the dated overload to apply a list of payments as of a date. The
' read-only totals and cuotas are then read back from that table. Only total_gastos and
' saldo_a_financiar are computed here from the sale's own fields.
Namespace Tests
Public Class Venta
    Implements IVenta, IEnumerable(Of Cuota)

    ''' <summary>
    ''' Does all the schedule computation; it is created once in New and never replaced here, so
    ''' every delegated figure reads from the same table.
    ''' </summary>
    Private _tc As TablaCuotas
    Private _manejo As Decimal
    Private _interes As Decimal
    Private _mora As Decimal
    Private _precio As Decimal
    Private _enganche As Decimal
    Private _primera_cuota As Date
    Private _primer_enganche As Date
    Private _dias_gracia As Integer
    Private _cantidad_cuotas As Integer
    Private _cantidad_cuotas_enganche As Integer
    Private _gastos_diluidos As Boolean
    Private _cantidad_cuotas_gastos As Integer
    ''' <summary>
    ''' Handed out by reference through the gastos property; callers add items to it and sort it
    ''' before calling calcular_tabla.
    ''' </summary>
    Private _gastos As List(Of Gasto)
    Private _fecha_desistimiento As Date
    ''' <summary>
    ''' Defaults to Date.MaxValue, so unless it is set, the cutoff passed to the table on each dated
    ''' calculation is the latest representable date.
    ''' </summary>
    Private _fecha_corte_pagos_capital As Date = Date.MaxValue

    #Region "Lectura / Escritura"

    ''' <summary>Tasa de manejo anual para la Venta</summary>
    Public Property manejo_anual() As Decimal Implements IVenta.manejo_anual
        Get
            Return _manejo
        End Get
        Set(Value As Decimal)
            _manejo = Value
        End Set
    End Property

    Public Property interes_anual() As Decimal Implements IVenta.interes_anual
        Get
            Return _interes
        End Get
        Set(Value As Decimal)
            _interes = Value
        End Set
    End Property

    Public Property mora_mensual() As Decimal Implements IVenta.mora_mensual
        Get
            Return _mora
        End Get
        Set(Value As Decimal)
            _mora = Value
        End Set
    End Property

    Public Property precio() As Decimal Implements IVenta.precio
        Get
            Return _precio
        End Get
        Set(Value As Decimal)
            _precio = Value
        End Set
    End Property

    Public Property enganche() As Decimal Implements IVenta.enganche
        Get
            Return _enganche
        End Get
        Set(Value As Decimal)
            _enganche = Value
        End Set
    End Property

    Public Property fecha_primera_cuota() As Date Implements IVenta.fecha_primera_cuota
        Get
            Return _primera_cuota
        End Get
        Set(Value As Date)
            _primera_cuota = Value
        End Set
    End Property

    Public Property fecha_primera_cuota_enganche() As Date Implements IVenta.fecha_primera_cuota_enganche
        Get
            Return _primer_enganche
        End Get
        Set(Value As Date)
            _primer_enganche = Value
        End Set
    End Property

    Public Property dias_gracia() As Integer Implements IVenta.dias_gracia
        Get
            Return _dias_gracia
        End Get
        Set(Value As Integer)
            _dias_gracia = Value
        End Set
    End Property

    Public Property cantidad_cuotas() As Integer Implements IVenta.cantidad_cuotas
        Get
            Return _cantidad_cuotas
        End Get
        Set(Value As Integer)
            _cantidad_cuotas = Value
        End Set
    End Property

    Public Property cantidad_cuotas_enganche() As Integer Implements IVenta.cantidad_cuotas_enganche
        Get
            Return _cantidad_cuotas_enganche
        End Get
        Set(Value As Integer)
            _cantidad_cuotas_enganche = Value
        End Set
    End Property

    Public Property gastos_diluidos() As Boolean Implements IVenta.gastos_diluidos
        Get
            Return _gastos_diluidos
        End Get
        Set(Value As Boolean)
            _gastos_diluidos = Value
        End Set
    End Property

    Public Property cantidad_cuotas_gastos() As Integer Implements IVenta.cantidad_cuotas_gastos
        Get
            Return _cantidad_cuotas_gastos
        End Get
        Set(Value As Integer)
            _cantidad_cuotas_gastos = Value
        End Set
    End Property

    Public Property gastos() As List(Of Gasto) Implements IVenta.gastos
        Get
            Return _gastos
        End Get
        Set(Value As List(Of Gasto))
            _gastos = Value
        End Set
    End Property

    Public Property fecha_desistimiento() As Date Implements IVenta.fecha_desistimiento
        Get
            Return _fecha_desistimiento
        End Get
        Set(Value As Date)
            _fecha_desistimiento = Value
        End Set
    End Property

    Public Property fecha_corte_pagos_capital() As Date Implements IVenta.fecha_corte_pagos_capital
        Get
            Return _fecha_corte_pagos_capital
        End Get
        Set(Value As Date)
            _fecha_corte_pagos_capital = Value
        End Set
    End Property

    #End Region

    #Region "No se puede escribir"

    Public ReadOnly Property cuota_nivelada() As Decimal Implements IVenta.cuota_nivelada
        Get
            Return _tc.cuota_nivelada_venta()
        End Get
    End Property

    Public ReadOnly Property saldo_a_financiar() As Decimal Implements IVenta.saldo_a_financiar
        Get
            ' The amount financed; when enganche is never set, it is the full precio.
            Return _precio - _enganche
        End Get
    End Property

    Public ReadOnly Property total_cantidad_cuotas() As Integer Implements IVenta.total_cantidad_cuotas
        Get
            Return _tc.total_cuotas
        End Get
    End Property

    Public ReadOnly Property total_capital() As Decimal Implements IVenta.total_capital
        Get
            Return _tc.total_capital
        End Get
    End Property

    ''' <summary>
    ''' Suma de los manejos acumulados de la tabla
    ''' </summary>
    Public ReadOnly Property total_manejo() As Decimal Implements IVenta.total_manejo
        Get
            Return _tc.total_manejo
        End Get
    End Property

    ''' <summary>
    ''' Suma de los intereses acumulados de la tabla
    ''' </summary>
    Public ReadOnly Property total_interes() As Decimal Implements IVenta.total_interes
        Get
            Return _tc.total_interes
        End Get
    End Property

    Public ReadOnly Property total_gastos() As Decimal Implements IVenta.total_gastos
        Get
            ' Sums the sale-level gasto amounts, not the diluted per-cuota shares: 1000 + 500 +
            ' 250 gives 1750.
            Dim total As Decimal = 0
            For Each gasto As Gasto In gastos
                total += gasto.monto
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property lista_pagos() As List(Of IPago) Implements IVenta.lista_pagos
        Get
            ' Sorts the table's own list in place on every read, so callers see it in
            ' IPagoComparer order and the table keeps that order afterwards.
            _tc.lista_pagos.Sort(New IPagoComparer)
            Return _tc.lista_pagos
        End Get
    End Property

    Public ReadOnly Property total_pagado() As Decimal Implements IVenta.total_pagado
        Get
            Return _tc.total_pagado
        End Get
    End Property

    Public ReadOnly Property capital_pagado() As Decimal Implements IVenta.capital_pagado
        Get
            Return _tc.capital_pagado
        End Get
    End Property

    Public ReadOnly Property interes_pagado() As Decimal Implements IVenta.interes_pagado
        Get
            Return _tc.interes_pagado
        End Get
    End Property

    Public ReadOnly Property manejo_pagado() As Decimal Implements IVenta.manejo_pagado
        Get
            Return _tc.manejo_pagado
        End Get
    End Property

    ''' <summary>
    ''' Not part of IVenta; tipoGasto, empty by default, is passed to the table unchanged.
    ''' </summary>
    Public ReadOnly Property gastos_pagado(Optional ByVal tipoGasto As String = "") As Decimal
        Get
            Return _tc.gastos_pagado(tipoGasto)
        End Get
    End Property

    Public ReadOnly Property mora_pagado() As Decimal Implements IVenta.mora_pagado
        Get
            Return _tc.mora_pagado
        End Get
    End Property

    ''' <summary>
    ''' Not part of IVenta; reads the mora still owed as of the last dated calculation held by the
    ''' table.
    ''' </summary>
    Public ReadOnly Property mora_por_pagar() As Decimal
        Get
            Return _tc.total_mora_por_pagar
        End Get
    End Property


    ''' <summary>
    ''' Public numbering is 1-based and the table's is 0-based, so cuotas(1) returns the table's
    ''' first entry.
    ''' </summary>
    Public Function cuotas(ByVal index As Integer) As Cuota Implements IVenta.cuotas
        Return _tc.cuotas(index - 1)
    End Function

    Public Function get_enumerator() As System.Collections.Generic.IEnumerator(Of Cuota) Implements IVenta.get_enumerator, IEnumerable(Of Cuota).GetEnumerator
        Return _tc.get_enumerator()
    End Function

    Private Function get_enumerator_general() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _tc.get_enumerator()
    End Function

    Public Function enumerator() As IEnumerator(Of Cuota)
        Return _tc.get_enumerator()
    End Function

    ''' <summary>
    ''' Builds the schedule from the current settings without applying any payments.
    ''' </summary>
    Public Sub calcular_tabla() Implements IVenta.calcular_tabla
        _tc.calcular_tabla()
    End Sub

    ''' <summary>
    ''' Recomputes as of aLaFecha with Pagos and adds this sale's fecha_corte_pagos_capital. The
    ''' tests call it repeatedly with one growing list and expect each result to reflect that list
    ''' as a whole.
    ''' </summary>
    Public Sub calcular_tabla(aLaFecha As Date, Pagos As List(Of IPago), Optional solo_notas As Boolean = False) Implements IVenta.calcular_tabla
        _tc.calcular_tabla(aLaFecha, Pagos, fecha_corte_pagos_capital, solo_notas)
    End Sub

    Public Function copia_lista() As Cuota()
        Return _tc.copia_lista()
    End Function

    ''' <summary>
    ''' Creates the table with a reference back to this sale and starts an empty gastos list, which
    ''' callers fill before calculating.
    ''' </summary>
    Sub New()
        _tc = New TablaCuotas(Me)
        gastos = New List(Of Gasto)
    End Sub

    #End Region

End Class
End Namespace
