' Settable properties carry the financing terms, read-only ones expose derived totals, paid
' amounts and the instalment table, and two calcular_tabla overloads build that table.
Public Interface IVenta


    Property cantidad_cuotas As Integer
    Property cantidad_cuotas_enganche As Integer
    Property cantidad_cuotas_gastos As Integer
    Property dias_gracia As Integer
    Property fecha_primera_cuota As Date
    Property fecha_primera_cuota_enganche As Date
    Property precio As Decimal
    Property interes_anual As Decimal
    Property manejo_anual As Decimal
    Property mora_mensual As Decimal
    Property enganche As Decimal
    Property gastos_diluidos As Boolean
    Property gastos As Generic.List(Of Gasto)
    Property fecha_desistimiento As DateTime
    Property fecha_corte_pagos_capital As DateTime


    ReadOnly Property total_cantidad_cuotas As Integer
    ReadOnly Property saldo_a_financiar As Decimal
    ReadOnly Property cuota_nivelada As Decimal
    ReadOnly Property total_capital As Decimal
    ReadOnly Property total_interes As Decimal
    ReadOnly Property total_manejo As Decimal
    ReadOnly Property total_gastos As Decimal

    ''' <summary>
    ''' Payments are exposed as IPago, so notes (INota) can sit in the same list as ordinary
    ''' payments.
    ''' </summary>
    ReadOnly Property lista_pagos As System.Collections.Generic.List(Of IPago)
    ReadOnly Property capital_pagado As Decimal
    ReadOnly Property interes_pagado As Decimal
    ReadOnly Property manejo_pagado As Decimal
    ReadOnly Property mora_pagado As Decimal
    ReadOnly Property total_pagado As Decimal

    Function get_enumerator() As IEnumerator(Of Cuota)

    ''' <summary>
    ''' Looks up one Cuota by integer index; this contract does not fix whether the index starts at
    ''' zero or one.
    ''' </summary>
    Function cuotas(index As Integer) As Cuota

    Sub calcular_tabla()
    ''' <summary>
    ''' Unlike the parameterless overload, this one takes a cut-off date and an explicit payment
    ''' list; solo_notas is optional and defaults to False.
    ''' </summary>
    Sub calcular_tabla(aLaFecha As Date, Pagos As System.Collections.Generic.List(Of IPago), Optional solo_notas As Boolean = False)

End Interface
