' Builds a sale's instalment table and then replays its payments against it to find what is still
' owed. calcular_tabla() clears the list and fills it with down-payment instalments, level
' instalments and, when expenses are not spread over the level instalments, a block of expense
' instalments; it then sorts the list. calcular_tabla with payments rebuilds the table and walks
' the payments in IPagoComparer order. Before each new payment date it adds late fees, then sends
' each payment to aplicar_nota, aplicar_cuota or aplicar_capital, which lower the outstanding
' amounts of each instalment. Each amount applied is also recorded per payment and instalment in
' DetallePagosCuotas through completarDatos and the aplicarDetalle methods. The read-only totals
' only sum over the current instalment list, so they reflect the last calcular_tabla run.
''-------------------------------------------------------------------
''Clase para Generar Tabla de Estimación
''-------------------------------------------------------------------
Public Class TablaCuotas

    ''' <summary>
    ''' The sale that supplies amounts, rates, counts, dates and expense concepts; calcular_enganche
    ''' and calcular_cuotas_gastos write defaults back into it.
    ''' </summary>
    Private _venta As IVenta
    ''' <summary>
    ''' The instalments, rebuilt from scratch by every calcular_tabla call.
    ''' </summary>
    Private _cuotas As List(Of Cuota)
    ''' <summary>
    ''' Stays Nothing until calcular_tabla is called with a payment list, so lista_pagos returns
    ''' Nothing before then.
    ''' </summary>
    Private _pagos As List(Of IPago)
    ''' <summary>
    ''' One row per payment and instalment pair, keyed by payment number, payment type label and
    ''' instalment index; cleared whenever the table is rebuilt.
    ''' </summary>
    Public DetallePagosCuotas As List(Of PagoCuota)

    ''' <summary>
    ''' Decimal places used for instalment amounts. Late fees and the interest and handling
    ''' reductions in aplicar_capital always round to 2 places, whatever this value is.
    ''' </summary>
    Private _precision As Integer = 2

    Public Property precision As Integer
        Get
            Return _precision
        End Get
        Set(ByVal value As Integer)
            _precision = value
        End Set
    End Property

    ''' <summary>
    ''' Applies one twelfth of an annual rate to a balance. For example, 10000 at 0.12 gives 100.00.
    ''' </summary>
    Private Function saldo_mensual(ByVal tasa_anual As Decimal, ByVal saldo_total As Decimal) As Decimal
        Return Math.Round(saldo_total * (tasa_anual / 12), Me.precision, MidpointRounding.ToEven)
    End Function

    ''' <summary>
    ''' Level payment by the annuity formula, with interest and handling added into a single monthly
    ''' rate. For example, 10000 over 12 months at 0.12 plus 0 gives r = 0.01 and 10000 * 0.01 *
    ''' 1.01^12 / (1.01^12 - 1) = 888.49. With both rates at zero the balance is simply split
    ''' evenly.
    ''' </summary>
    Private Function cuota_nivelada(ByVal SaldoAFinanciar As Decimal, ByVal InteresAnual As Decimal, ByVal ManejoAnual As Decimal, ByVal CantidadCuotas As Integer) As Decimal
        If 0 = (InteresAnual + ManejoAnual) Then
            Return Math.Round(SaldoAFinanciar / CantidadCuotas, Me.precision, MidpointRounding.ToEven)
        Else
            Dim tasa_mensual As Decimal = (InteresAnual + ManejoAnual) / 12
            Dim _Cuota As Decimal = 0
            Try
                ' VB's ^ operator works in Double, so a very large result can overflow when it is
                ' converted back to Decimal. That case gives a payment of 0.
                _Cuota = SaldoAFinanciar * (tasa_mensual * (1 + tasa_mensual) ^ CantidadCuotas / ((1 + tasa_mensual) ^ CantidadCuotas - 1))
            Catch ex As System.OverflowException
                _Cuota = 0
            End Try

            Return Math.Round(_Cuota, Me.precision, MidpointRounding.ToEven)
        End If
    End Function

    ''' <summary>
    ''' Moves the rounding remainder left in the last instalment's capital balance into its capital
    ''' and out of its handling, leaving the instalment total unchanged. For example, a remaining
    ''' balance of 0.03 gives faltante = -0.03, so capital rises by 0.03, handling falls by 0.03 and
    ''' the balance becomes 0.
    ''' </summary>
    Private Sub ajustar_ultima_cuota()
        Dim faltante As Decimal
        If _cuotas.Count >= 1 Then
            With _cuotas.Item(_cuotas.Count - 1)
                faltante = 0 - .saldo_capital

                .manejo += faltante
                .capital -= faltante

                ' The outstanding amounts are reset to the adjusted values. Interest is not
                ' touched, so interes_por_pagar keeps its value from agregar_cuotas.
                .manejo_por_pagar = .manejo
                .capital_por_pagar = .capital
                .saldo_capital = 0
            End With
        End If
    End Sub

    ''' <summary>
    ''' Adds the down-payment block and writes defaults back into the sale. The count is at least 1.
    ''' The first date, if unset, is placed so the block ends the month before the first regular
    ''' instalment. For example, with 2 instalments and a first regular instalment in March, the
    ''' block falls in January and February.
    ''' </summary>
    Private Sub calcular_enganche()
        With _venta
            If .cantidad_cuotas_enganche <= 0 Then .cantidad_cuotas_enganche = 1

            If .fecha_primera_cuota_enganche = Nothing Then
                .fecha_primera_cuota_enganche = .fecha_primera_cuota.AddMonths(-1 * .cantidad_cuotas_enganche)
            End If

            agregar_cuotas(Cuota.TIPO_ENGANCHE, .cantidad_cuotas_enganche, .enganche, .fecha_primera_cuota_enganche, 0, 0)
            ajustar_ultima_cuota()
        End With
    End Sub

    ''' <summary>
    ''' Adds the level instalments for the financed balance using the sale's interest and handling
    ''' rates.
    ''' </summary>
    Private Sub calcular_cuotas()
        With _venta
            agregar_cuotas(Cuota.TIPO_CUOTA, .cantidad_cuotas, .saldo_a_financiar, .fecha_primera_cuota, .interes_anual, .manejo_anual)
            ajustar_ultima_cuota()
        End With
    End Sub

    ''' <summary>
    ''' Expense instalments start the month after the last regular one. For example, 12 instalments
    ''' from January put the first expense instalment in the following January. A count of 0 becomes
    ''' 1, but a negative count is left unchanged.
    ''' </summary>
    Private Sub calcular_cuotas_gastos()
        With _venta
            If .cantidad_cuotas_gastos = 0 Then .cantidad_cuotas_gastos = 1

            agregar_cuotas(Cuota.TIPO_GASTOS, .cantidad_cuotas_gastos, .total_gastos, .fecha_primera_cuota.AddMonths(.cantidad_cuotas), 0, 0)
            ajustar_ultima_cuota()
        End With
    End Sub

    ''' <summary>
    ''' Appends cuenta instalments of one type. index continues from the current list size, while
    ''' numero restarts at 1 within the block. The balance shrinks by each instalment's capital, or
    ''' by its expense amount for the expense type, so ajustar_ultima_cuota can clear what rounding
    ''' leaves behind.
    ''' </summary>
    Private Sub agregar_cuotas(ByVal tipo As String, ByVal cuenta As Integer, ByVal saldo As Decimal, ByVal fecha As Date, ByVal interes As Decimal, ByVal manejo As Decimal)
        Dim indice_base As Integer = _cuotas.Count
        Dim cuota As Decimal = cuota_nivelada(saldo, interes, manejo, cuenta)
        Dim saldo_actual As Decimal = saldo
        Dim i As Integer
        Dim q As Cuota

        For i = 1 To cuenta
            q = New Cuota
            With q
                .index = (indice_base + i)
                .numero = i
                ' Each instalment falls one calendar month after the previous one, counted from
                ' fecha.
                .fecha = fecha.AddMonths(i - 1)
                .tipo = tipo

                .interes = saldo_mensual(interes, saldo_actual)
                .manejo = saldo_mensual(manejo, saldo_actual)
                ' Expense instalments are built with zero rates, so their interest and handling
                ' are 0 and their capital stays at its default. Their amount comes entirely from
                ' the per-concept expense lines added next.
                If tipo <> "Gastos" Then
                    .capital = cuota - .interes - .manejo
                    saldo_actual -= .capital
                    .saldo_capital = saldo_actual
                Else
                    For Each gasto As Gasto In _venta.gastos
                        ' Each expense is split over this block's count, not over the whole table,
                        ' and each share is rounded on its own.
                        Dim monto As Decimal = Math.Round(gasto.diluido(cuenta), _precision, MidpointRounding.ToEven)
                        q.gastos.Add(New Gasto(gasto.concepto, monto, gasto.orden))
                    Next
                    saldo_actual -= .Item("")

                    .saldo_capital = saldo_actual
                End If

                .manejo_por_pagar = .manejo
                .interes_por_pagar = .interes
                .capital_por_pagar = .capital

                ' When expenses are spread out, every instalment gets one line per expense concept
                ' in the sale's order. Down-payment instalments get zero-amount lines, so every
                ' instalment has the same expense positions.
                If _venta.gastos_diluidos Then
                    For Each gasto As Gasto In _venta.gastos
                        Dim monto As Decimal = 0
                        If .tipo <> "Enganche" Then monto = Math.Round(gasto.diluido(cuenta), _precision, MidpointRounding.ToEven)
                        q.gastos.Add(New Gasto(gasto.concepto, monto, gasto.orden))
                    Next
                End If
            End With

            _cuotas.Add(q)
        Next
    End Sub

    ''' <summary>
    ''' The amount a regular instalment comes to: the level payment plus, when expenses are spread
    ''' out, each expense's rounded share over the regular count. It matches the per-instalment
    ''' lines built in agregar_cuotas.
    ''' </summary>
    Public Function cuota_nivelada_venta() As Decimal
        Dim cuota As Decimal

        With _venta
            cuota = cuota_nivelada(.saldo_a_financiar, .interes_anual, .manejo_anual, .cantidad_cuotas)
        End With

        If _venta.gastos_diluidos Then
            For Each gasto In _venta.gastos
                cuota += Math.Round(gasto.diluido(_venta.cantidad_cuotas), _precision, MidpointRounding.ToEven)
            Next
        End If

        Return cuota
    End Function

    Public ReadOnly Property total_cuotas As Integer
        Get
            Return _cuotas.Count
        End Get
    End Property

    ''' <summary>
    ''' Counts instalments fully paid on or before their due date. fecha_liquidada is set by
    ''' aplicar_cuota and aplicar_capital when they settle an instalment.
    ''' </summary>
    Public ReadOnly Property cuotas_pagadas_a_tiempo As Integer
        Get
            Dim cuenta As Integer = 0
            For Each cuota As Cuota In _cuotas
                If cuota.saldo_por_pagar = 0 AndAlso cuota.fecha_liquidada <= cuota.fecha Then
                    cuenta += 1
                End If
            Next
            Return cuenta
        End Get
    End Property

    Public ReadOnly Property cuotas_pagadas_con_atraso As Integer
        Get
            Dim cuenta As Integer = 0
            For Each cuota As Cuota In _cuotas
                If cuota.saldo_por_pagar = 0 AndAlso cuota.fecha_liquidada > cuota.fecha Then
                    cuenta += 1
                End If
            Next
            Return cuenta
        End Get
    End Property

    Public ReadOnly Property total_capital As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                total += cuota.capital
            Next
            Return total
        End Get
    End Property
    Public ReadOnly Property total_manejo As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                total += cuota.manejo
            Next
            Return total
        End Get
    End Property
    Public ReadOnly Property total_interes As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                total += cuota.interes
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property total_manejo_por_pagar As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                total += cuota.manejo_por_pagar
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property total_interes_por_pagar As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                total += cuota.interes_por_pagar
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property total_capital_por_pagar As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                total += cuota.capital_por_pagar
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property total_mora_por_pagar As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                total += cuota.mora_por_pagar
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property total_gastos_por_pagar As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                total += cuota.total_gastos_por_pagar
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' Default property that sums the expense line at a given zero-based position across all
    ''' instalments. Instalments with fewer expense lines than index + 1 are skipped.
    ''' </summary>
    Default Public ReadOnly Property total_gasto_por_pagar(ByVal index As Integer) As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                If cuota.gastos.Count > index Then
                    total += cuota.gastos.Item(index).monto_por_pagar
                End If
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property total_por_pagar As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                saldo += cuota.saldo_por_pagar
            Next
            Return saldo
        End Get
    End Property
    Public ReadOnly Property saldo_por_vencer As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                If Not cuota.vencida Then
                    saldo += cuota.saldo_por_pagar
                End If
            Next
            Return saldo
        End Get
    End Property

    Public ReadOnly Property saldo_vencido As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                If cuota.vencida Then
                    saldo += cuota.saldo_por_pagar
                End If
            Next
            Return saldo
        End Get
    End Property


    ''' <summary>
    ''' Outstanding down-payment amount, excluding late fees.
    ''' </summary>
    Public ReadOnly Property total_enganche_por_pagar As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                If cuota.tipo = Cuota.TIPO_ENGANCHE Then
                    saldo += cuota.saldo_por_pagar_sin_mora
                End If
            Next
            Return saldo
        End Get
    End Property

    Public ReadOnly Property lista_pagos() As List(Of IPago)
        Get
            Return _pagos
        End Get
    End Property

    ''' <summary>
    ''' Paid amount, taken as each instalment's total minus what it still owes.
    ''' </summary>
    Public ReadOnly Property total_pagado As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                saldo += (cuota.total - cuota.saldo_por_pagar)
            Next
            Return saldo
        End Get
    End Property

    Public ReadOnly Property capital_pagado As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                saldo += (cuota.capital - cuota.capital_por_pagar)
            Next
            Return saldo
        End Get
    End Property

    Public ReadOnly Property interes_pagado As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                saldo += (cuota.interes - cuota.interes_por_pagar)
            Next
            Return saldo
        End Get
    End Property

    Public ReadOnly Property manejo_pagado As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                saldo += (cuota.manejo - cuota.manejo_por_pagar)
            Next
            Return saldo
        End Get
    End Property

    ''' <summary>
    ''' An empty tipoGasto is passed straight to the instalment's Item and
    ''' total_gastos_por_pagar. Otherwise it selects a single expense concept.
    ''' </summary>
    Public ReadOnly Property gastos_pagado(Optional ByVal tipoGasto As String = "") As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                saldo += (cuota.Item(tipoGasto) - cuota.total_gastos_por_pagar(tipoGasto))
            Next
            Return saldo
        End Get
    End Property

    Public ReadOnly Property mora_pagado As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                saldo += (cuota.mora - cuota.mora_por_pagar)
            Next
            Return saldo
        End Get
    End Property

#Region "Vencidas"
    ''' <summary>
    ''' Only instalments marked overdue by aplicar_mora are counted here.
    ''' </summary>
    Public ReadOnly Property capital_vencido As Decimal
        Get
            Dim saldo As Decimal = 0
            For Each cuota As Cuota In _cuotas
                If cuota.vencida Then
                    saldo += cuota.capital_por_pagar
                End If
            Next
            Return saldo
        End Get
    End Property

    ''' <summary>
    ''' Due date of the last instalment in the sorted list. The list must not be empty.
    ''' </summary>
    Public ReadOnly Property fecha_ultima_cuota As Date
        Get
            Return _cuotas.Item(_cuotas.Count - 1).fecha
        End Get
    End Property

    Public ReadOnly Property total_cuotas_atrasadas As Integer
        Get
            Dim indice As Integer = 0
            For Each cuota As Cuota In _cuotas
                If cuota.vencida And (Not cuota.pagada) Then indice += 1
            Next
            Return indice
        End Get
    End Property

    Public ReadOnly Property total_cuotas_pendientes As Integer
        Get
            Dim total As Integer = 0
            For Each cuota As Cuota In _cuotas
                If Not cuota.pagada Then total += 1
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property total_mora As Decimal
        Get
            Dim total As Decimal = 0
            For Each cuota As Cuota In _cuotas
                total += cuota.mora
            Next
            Return total
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Daily fee is the monthly rate divided by 30, times the days late. For example, 1000 at 0.03
    ''' for 10 days gives 1000 * 0.001 * 10 = 10.00.
    ''' </summary>
    Private Function calculo_mora(ByVal saldo As Decimal, ByVal dias_vencidos As Integer, ByVal mora_mensual As Decimal) As Decimal
        Return Math.Round(saldo * (mora_mensual / 30) * dias_vencidos, 2, MidpointRounding.ToEven)
    End Function
    ''' <summary>
    ''' Days from the due date to a_la_fecha. Once the delay is greater than the grace days, the
    ''' whole delay counts, not just the days past grace. For example, with 5 grace days a delay of
    ''' 9 returns 9 and a delay of 5 returns 0.
    ''' </summary>
    Private Function dias_vencidos(ByVal fecha_pago As Date, ByVal a_la_fecha As Date, ByVal dias_gracia As Integer) As Integer
        Dim retraso As Integer
        Dim delay As Long

        delay = DateDiff(DateInterval.Day, fecha_pago, a_la_fecha)
        If (delay - dias_gracia) > 0 Then
            retraso = Convert.ToInt32(delay)
        Else
            retraso = 0
        End If

        Return retraso
    End Function

    ''' <summary>
    ''' Adds late fees to unpaid instalments that are not expense instalments, working in list
    ''' order. It stops at the first such instalment still within grace, so instalments after it get
    ''' nothing on this pass. Each call measures days from the due date, not from the previous call.
    ''' </summary>
    Private Sub aplicar_mora(ByVal a_la_fecha As Date, ByVal dias_gracia As Integer, ByVal mora_mensual As Decimal)
        For Each cuota As Cuota In _cuotas
            If Not cuota.pagada And cuota.tipo <> Cuota.TIPO_GASTOS Then
                Dim dias As Integer
                dias = dias_vencidos(cuota.fecha, a_la_fecha, dias_gracia)
                If dias <= 0 Then Exit For

                ' The fee is charged on what the instalment still owes, leaving out late fees
                ' already charged.
                Dim capital As Decimal = (cuota.saldo_por_pagar - cuota.mora_por_pagar)
                Dim mora As Decimal = calculo_mora(capital, dias, mora_mensual)

                cuota.mora += mora
                cuota.mora_por_pagar += mora
                If Not cuota.pagada Then cuota.vencida = True
            End If
        Next
    End Sub


    ''' <summary>
    ''' Applies a credit note to the single instalment whose index matches index_cuota. The note's
    ''' rubro is first compared with that instalment's expense concepts, then with the RubroPago
    ''' constants. An unknown rubro raises ArgumentException.
    ''' </summary>
    Private Sub aplicar_nota(ByVal Pago As INota)
        Dim enumerador As IEnumerator(Of Cuota) = _venta.get_enumerator()
        While enumerador.MoveNext()
            Dim cuota As Cuota = enumerador.Current
            If cuota.index = Pago.index_cuota Then
                For Each gasto In cuota.gastos
                    If gasto.concepto = Pago.rubro Then
                        ' A note may not exceed the outstanding amount of an expense, interest or
                        ' handling line. Late fees are handled differently and are capped below
                        ' instead.
                        If Pago.monto > gasto.monto_por_pagar Then
                            Throw New ArgumentOutOfRangeException("El monto a descontar sobrepasa el monto por pagar.")
                        End If

                        aplicarDetalleGasto(Pago, cuota, Pago.rubro, Pago.monto)

                        gasto.monto_por_pagar -= Pago.monto
                        ' gastos_pagados is built in calcular_tabla in the sale's expense order,
                        ' so orden must be the 1-based position of the concept in that list.
                        Pago.gastos_pagados.Item(gasto.orden - 1).monto += Pago.monto

                        Exit Sub
                    End If
                Next

                Select Case Pago.rubro
                    Case RubroPago.Interes
                        If Pago.monto > cuota.interes_por_pagar Then
                            Throw New ArgumentOutOfRangeException("El monto a descontar sobrepasa el monto por pagar.")
                        End If
                        aplicarDetalleInteres(Pago, cuota, Pago.monto)

                        cuota.interes_por_pagar -= Pago.monto
                        Pago.interes_pagado += Pago.monto

                    Case RubroPago.Manejo
                        If Pago.monto > cuota.manejo_por_pagar Then
                            Throw New ArgumentOutOfRangeException("El monto a descontar sobrepasa el monto por pagar.")
                        End If
                        aplicarDetalleManejo(Pago, cuota, Pago.monto)

                        cuota.manejo_por_pagar -= Pago.monto
                        Pago.manejo_pagado += Pago.monto

                    Case RubroPago.Mora
                        If Pago.monto > cuota.mora_por_pagar Then
                            ' A late-fee note larger than the outstanding late fee only clears
                            ' what is owed. mora_pagado is set, not added to, in this branch.
                            aplicarDetalleMora(Pago, cuota, cuota.mora_por_pagar)
                            Pago.mora_pagado = cuota.mora_por_pagar
                            cuota.mora_por_pagar = 0
                        Else
                            aplicarDetalleMora(Pago, cuota, Pago.monto)

                            cuota.mora_por_pagar -= Pago.monto
                            Pago.mora_pagado += Pago.monto
                        End If
                    Case Else
                        Throw New ArgumentException("No se encontró rubro.")
                End Select
            End If
        End While
    End Sub

    ''' <summary>
    ''' Applies a capital payment to unpaid instalments in order. The payment counts as early when
    ''' its date is before fechaCorte. An early payment also covers expenses and pulls later due
    ''' dates forward. A regular payment covers capital only and stops after the first instalment it
    ''' touches without settling.
    ''' </summary>
    Private Sub aplicar_capital(ByVal Pago As IPago, ByVal fechaCorte As Date)
        Dim monto_pagado As Decimal = Pago.monto
        Dim esAnticipada As Boolean = (Pago.fecha < fechaCorte)

        Dim enumerador As IEnumerator(Of Cuota) = _venta.get_enumerator()
        Dim IndexPagado As Boolean = False
        While enumerador.MoveNext()
            Dim cuota As Cuota = enumerador.Current
            If Not cuota.pagada Then
                Dim monto_por_pagar As Decimal = cuota.capital_por_pagar

                If esAnticipada Then
                    ' For an early payment, an instalment counts as settled only once its expenses
                    ' are covered as well as its capital.
                    monto_por_pagar += cuota.total_gastos_por_pagar()
                End If

                If monto_por_pagar <= monto_pagado Then
                    aplicarDetalleCapital(Pago, cuota, monto_por_pagar)

                    monto_pagado -= monto_por_pagar
                    ' The detail row is recorded before pagar_completa_capital, so it uses the
                    ' capital outstanding beforehand.
                    cuota.pagar_completa_capital(Pago, fechaCorte)
                    cuota.fecha_liquidada = Pago.fecha

                    IndexPagado = True

                    'Si es anticipada, recorremos el resto de cuotas hacia adelante
                    If esAnticipada Then
                        Dim siguientes As IEnumerator(Of Cuota) = _venta.get_enumerator()
                        While siguientes.MoveNext()
                            Dim c As Cuota = siguientes.Current
                            If c.index > cuota.index Then
                                c.fecha = c.fecha.AddMonths(-1)
                            End If
                        End While
                    End If

                    If monto_pagado = 0 Then
                        If Not esAnticipada Then
                            Exit While
                        Else
                            Exit Sub
                        End If
                    End If
                Else

                    ' A partial early payment goes to expenses first, in GastoComparer order. It
                    ' ends as soon as an expense line is not fully covered or nothing is left.
                    If esAnticipada Then
                        cuota.gastos.Sort(New GastoComparer)
                        For Each gasto In cuota.gastos
                            If monto_pagado >= gasto.monto_por_pagar Then
                                aplicarDetalleGasto(Pago, cuota, gasto.concepto, gasto.monto_por_pagar)
                                Pago.gastos_pagados.Item(gasto.orden - 1).monto += gasto.monto_por_pagar
                                monto_pagado -= gasto.monto_por_pagar
                                gasto.monto_por_pagar = 0
                            Else
                                aplicarDetalleGasto(Pago, cuota, gasto.concepto, monto_pagado)
                                Pago.gastos_pagados.Item(gasto.orden - 1).monto += monto_pagado
                                gasto.monto_por_pagar -= monto_pagado
                                Exit Sub
                            End If

                            If monto_pagado = 0 Then Exit Sub
                        Next
                    End If

                    aplicarDetalleCapital(Pago, cuota, monto_pagado)

                    Pago.capital_pagado += monto_pagado
                    cuota.capital_por_pagar -= monto_pagado

                    If cuota.tipo = Cuota.TIPO_ENGANCHE Then
                        Pago.enganche_pagado += monto_pagado
                    End If

                    If Not esAnticipada Then Exit While

                    ' If an earlier instalment was settled by this payment and the partially paid
                    ' one now falls in the payment's month, this instalment and all later ones
                    ' move forward one month.
                    If IndexPagado Then
                        If cuota.fecha.Month = Pago.fecha.Month And cuota.fecha.Year = Pago.fecha.Year Then
                            Dim siguientes As IEnumerator(Of Cuota) = _venta.get_enumerator()
                            While siguientes.MoveNext()
                                Dim c As Cuota = siguientes.Current
                                If c.index >= cuota.index Then
                                    c.fecha = c.fecha.AddMonths(1)
                                End If
                            End While
                        End If
                    End If

                    'recalcular manejo e interes
                    Dim factor_reduccion As Decimal
                    ' Interest and handling still owed shrink in proportion to the capital still
                    ' owed. For example, 600 left of 800 gives 0.75, so 100.00 of interest becomes
                    ' 75.00.
                    factor_reduccion = Math.Round(cuota.capital_por_pagar / cuota.capital, 5, MidpointRounding.ToEven)

                    cuota.interes_por_pagar = Math.Round(cuota.interes * factor_reduccion, 2, MidpointRounding.ToEven)
                    cuota.manejo_por_pagar = Math.Round(cuota.manejo * factor_reduccion, 2, MidpointRounding.ToEven)

                    Exit Sub
                End If
            End If
        End While
    End Sub


    ''' <summary>
    ''' Applies a regular receipt to unpaid instalments in list order. Each instalment it fully
    ''' covers is settled whole and the rest moves on to the next one. The first instalment it
    ''' cannot cover is paid in this order: interest, handling, expenses in GastoComparer order,
    ''' late fees, then capital. The method ends there.
    ''' </summary>
    Private Sub aplicar_cuota(ByVal Pago As IPago)
        Dim monto_pagado As Decimal = Pago.monto

        Dim enumerador As IEnumerator(Of Cuota) = _venta.get_enumerator()
        While enumerador.MoveNext()
            Dim cuota As Cuota = enumerador.Current
            If Not cuota.pagada Then
                If cuota.saldo_por_pagar <= monto_pagado Then
                    If cuota.vencida Then
                        Pago.atrasado_pagado += cuota.saldo_por_pagar
                    End If

                    ' The detail row is taken from the outstanding amounts before pagar_completa
                    ' runs.
                    aplicarDetalleCompleta(Pago, cuota)

                    monto_pagado -= cuota.saldo_por_pagar
                    cuota.pagar_completa(Pago)
                    cuota.fecha_liquidada = Pago.fecha

                    If monto_pagado = 0 Then Exit Sub
                Else
                    If cuota.vencida Then
                        Pago.atrasado_pagado += monto_pagado
                    End If

                    If monto_pagado >= cuota.interes_por_pagar Then
                        aplicarDetalleInteres(Pago, cuota, cuota.interes_por_pagar)

                        Pago.interes_pagado += cuota.interes_por_pagar
                        monto_pagado -= cuota.interes_por_pagar
                        cuota.interes_por_pagar = 0
                    Else
                        aplicarDetalleInteres(Pago, cuota, monto_pagado)
                        Pago.interes_pagado += monto_pagado
                        cuota.interes_por_pagar -= monto_pagado
                        Exit Sub
                    End If

                    If monto_pagado = 0 Then Exit While

                    If monto_pagado >= cuota.manejo_por_pagar Then
                        aplicarDetalleManejo(Pago, cuota, cuota.manejo_por_pagar)
                        Pago.manejo_pagado += cuota.manejo_por_pagar
                        monto_pagado -= cuota.manejo_por_pagar
                        cuota.manejo_por_pagar = 0
                    Else
                        aplicarDetalleManejo(Pago, cuota, monto_pagado)
                        Pago.manejo_pagado += monto_pagado
                        cuota.manejo_por_pagar -= monto_pagado
                        Exit Sub
                    End If

                    If monto_pagado = 0 Then Exit While

                    cuota.gastos.Sort(New GastoComparer)
                    For Each gasto In cuota.gastos
                        If monto_pagado >= gasto.monto_por_pagar Then
                            aplicarDetalleGasto(Pago, cuota, gasto.concepto, gasto.monto_por_pagar)
                            Pago.gastos_pagados.Item(gasto.orden - 1).monto += gasto.monto_por_pagar
                            monto_pagado -= gasto.monto_por_pagar
                            gasto.monto_por_pagar = 0
                        Else
                            aplicarDetalleGasto(Pago, cuota, gasto.concepto, monto_pagado)
                            Pago.gastos_pagados.Item(gasto.orden - 1).monto += monto_pagado
                            gasto.monto_por_pagar -= monto_pagado
                            Exit Sub
                        End If
                        If monto_pagado = 0 Then Exit Sub
                    Next

                    ' For example, 300 against interest 100, handling 20, expenses 30, late fee 10
                    ' and capital 500 leaves 140 for capital, so 360 of capital is still owed.
                    If monto_pagado >= cuota.mora_por_pagar Then
                        aplicarDetalleMora(Pago, cuota, cuota.mora_por_pagar)
                        Pago.mora_pagado += cuota.mora_por_pagar
                        monto_pagado -= cuota.mora_por_pagar
                        cuota.mora_por_pagar = 0
                    Else
                        aplicarDetalleMora(Pago, cuota, monto_pagado)
                        Pago.mora_pagado += monto_pagado
                        cuota.mora_por_pagar -= monto_pagado
                        Exit Sub
                    End If

                    If monto_pagado = 0 Then Exit While

                    aplicarDetalleCapital(Pago, cuota, monto_pagado)

                    Pago.capital_pagado += monto_pagado
                    cuota.capital_por_pagar -= monto_pagado

                    If cuota.tipo = Cuota.TIPO_ENGANCHE Then
                        Pago.enganche_pagado += monto_pagado
                    End If

                    Exit While
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Cancels what instalments due after the sale's fecha_desistimiento still owe, late fees
    ''' included. Their original amounts drop to what was paid, so the paid totals stay true;
    ''' instalments due on or before that date keep what they owe. Every entry stays in the table.
    ''' </summary>
    Private Sub aplicar_desistimiento()
        For Each cuota As Cuota In _cuotas
            If cuota.fecha > _venta.fecha_desistimiento Then
                With cuota
                    .capital -= .capital_por_pagar
                    .interes -= .interes_por_pagar
                    .manejo -= .manejo_por_pagar
                    .mora -= .mora_por_pagar
                    .capital_por_pagar = 0
                    .interes_por_pagar = 0
                    .manejo_por_pagar = 0
                    .mora_por_pagar = 0
                    For Each gasto As Gasto In .gastos
                        gasto.monto -= gasto.monto_por_pagar
                        gasto.monto_por_pagar = 0
                    Next
                End With
            End If
        Next
    End Sub

#Region "Engine"
    ''' <summary>
    ''' Rebuilds the table and replays the payments up to aLaFecha. When solo_notas is set, only
    ''' credit notes are applied. fechaCorte decides whether a capital payment counts as early. Late
    ''' fees are charged before the first payment of each new date and once more at aLaFecha, unless
    ''' the last payment fell on that date.
    ''' </summary>
    Public Overloads Sub calcular_tabla(ByVal aLaFecha As Date, ByVal pagos As List(Of IPago), ByVal fechaCorte As Date, Optional solo_notas As Boolean = False)
        ' Starting from Nothing means the first payment always triggers a late-fee pass.
        Dim fecha_ultimo_pago As Date = Nothing
        ' An unset cut-off is no cut-off: every capital payment counts as early.
        If fechaCorte = Nothing Then fechaCorte = Date.MaxValue

        _pagos = New List(Of IPago)
        _pagos.AddRange(pagos)

        calcular_tabla()

        If _pagos.Count = 0 Then
            aplicar_mora(aLaFecha, _venta.dias_gracia, _venta.mora_mensual)
            If _venta.fecha_desistimiento <> Nothing AndAlso _venta.fecha_desistimiento <= aLaFecha Then
                aplicar_desistimiento()
            End If
            Exit Sub
        End If

        ' The first payment dated after aLaFecha jumps to vencidas, so no payment after it in the
        ' sorted list is applied.
        _pagos.Sort(New IPagoComparer)
        For Each Pago As IPago In _pagos
            If Pago.fecha > aLaFecha Then
                GoTo vencidas
            Else
                With Pago
                    ' The per-payment totals are reset so that replaying the same payment objects
                    ' on a later call does not add to the amounts from the earlier run.
                    .capital_pagado = 0
                    .manejo_pagado = 0
                    .interes_pagado = 0
                    .mora_pagado = 0
                    .iva_mora_pagado = 0
                    .enganche_pagado = 0
                    .atrasado_pagado = 0
                    .gastos_pagados = New List(Of Gasto)

                    For Each gasto As Gasto In _venta.gastos
                        .gastos_pagados.Add(New Gasto(gasto.concepto, 0, gasto.orden))
                    Next
                End With

                If fecha_ultimo_pago <> Pago.fecha Then aplicar_mora(Pago.fecha, _venta.dias_gracia, _venta.mora_mensual)

                fecha_ultimo_pago = Pago.fecha
            End If

            Select Case Pago.tipo
                Case TipoPago.NotaAbono
                    aplicar_nota(Pago)
                Case TipoPago.Cuota
                    If Not solo_notas Then aplicar_cuota(Pago)
                Case TipoPago.Capital
                    If Not solo_notas Then aplicar_capital(Pago, fechaCorte)
            End Select
        Next

vencidas:
        If fecha_ultimo_pago <> aLaFecha Then
            aplicar_mora(aLaFecha, _venta.dias_gracia, _venta.mora_mensual)
        End If

        If _venta.fecha_desistimiento <> Nothing AndAlso _venta.fecha_desistimiento <= aLaFecha Then
            aplicar_desistimiento()
        End If
    End Sub

#Region "detalle de pagos"

    ''' <summary>
    ''' These labels become part of the key that completarDatos uses to find detail rows, so
    ''' changing one splits rows for the same payment.
    ''' </summary>
    Private Function nombreTipoPago(ByVal tipo As TipoPago) As String
        Select Case tipo
            Case TipoPago.Capital
                Return "Recibo Capital"

            Case TipoPago.Cuota
                Return "Recibo"

            Case TipoPago.NotaAbono
                Return "Nota Abono"

            Case Else
                Return "< desconocido >"

        End Select
    End Function

    ''' <summary>
    ''' Finds the detail row for this payment and instalment, or creates one, fills its identifying
    ''' fields, adds it to DetallePagosCuotas and returns it. The aplicarDetalle methods add amounts
    ''' to the row returned here.
    ''' </summary>
    Public Function completarDatos(ByVal pago As IPago, ByVal cuota As Cuota) As PagoCuota
        Dim iPagoCuota As New PagoCuota With {.identificado = False}

        For Each pagoCuota In DetallePagosCuotas
            If pagoCuota.pagoNumero = pago.numero AndAlso pagoCuota.pagoTipo = nombreTipoPago(pago.tipo) AndAlso pagoCuota.cuotaIndex = cuota.index Then
                iPagoCuota = pagoCuota
                iPagoCuota.identificado = True
                Return iPagoCuota
            End If
        Next

        iPagoCuota.cuotaIndex = cuota.index
        iPagoCuota.cuotaTipo = cuota.tipo
        iPagoCuota.cuotaNumero = cuota.numero
        iPagoCuota.pagoTipo = nombreTipoPago(pago.tipo)
        iPagoCuota.pagoNumero = pago.numero
        iPagoCuota.pagoFecha = pago.fecha
        iPagoCuota.pagoMonto = pago.monto
        iPagoCuota.identificado = True
        DetallePagosCuotas.Add(iPagoCuota)
        Return iPagoCuota

    End Function

    ''' <summary>
    ''' Records every outstanding amount of the instalment at once. Callers must run it before those
    ''' amounts are cleared.
    ''' </summary>
    Public Sub aplicarDetalleCompleta(ByVal pago As IPago, ByVal cuota As Cuota)
        With completarDatos(pago, cuota)
            .cuotaCapitalPagado += cuota.capital_por_pagar
            .cuotaInteresPagado += cuota.interes_por_pagar
            .cuotaManejoPagado += cuota.manejo_por_pagar
            .cuotaGastosPagados += cuota.total_gastos_por_pagar()
            .cuotaMoraPagada += cuota.mora_por_pagar
        End With
    End Sub

    ''' <summary>
    ''' Records the amount only while the row's capital is still zero, so a later call for the same
    ''' payment and instalment adds nothing. The interest, handling and late-fee versions below
    ''' follow the same rule.
    ''' </summary>
    Public Sub aplicarDetalleCapital(ByVal pago As IPago, ByVal cuota As Cuota, ByVal monto As Decimal)
        With completarDatos(pago, cuota)
            If .cuotaCapitalPagado = 0 Then
                .cuotaCapitalPagado += monto
            End If
        End With
    End Sub

    Public Sub aplicarDetalleInteres(ByVal pago As IPago, ByVal cuota As Cuota, ByVal monto As Decimal)
        With completarDatos(pago, cuota)
            If .cuotaInteresPagado = 0 Then
                .cuotaInteresPagado += monto
            End If
        End With
    End Sub

    Public Sub aplicarDetalleManejo(ByVal pago As IPago, ByVal cuota As Cuota, ByVal monto As Decimal)
        With completarDatos(pago, cuota)
            If .cuotaManejoPagado = 0 Then
                .cuotaManejoPagado += monto
            End If
        End With
    End Sub

    Public Sub aplicarDetalleMora(ByVal pago As IPago, ByVal cuota As Cuota, ByVal monto As Decimal)
        With completarDatos(pago, cuota)
            If .cuotaMoraPagada = 0 Then
                .cuotaMoraPagada += monto
            End If
        End With
    End Sub

    ''' <summary>
    ''' Expense amounts add up both per concept and in the row's overall expense total, even when
    ''' one payment touches the same concept more than once.
    ''' </summary>
    Public Sub aplicarDetalleGasto(ByVal pago As IPago, ByVal cuota As Cuota, ByVal gasto As String, ByVal monto As Decimal)
        With completarDatos(pago, cuota)
            If Not .cuotaListaGastosPagados.ContainsKey(gasto) Then
                .cuotaListaGastosPagados(gasto) = monto
            Else
                .cuotaListaGastosPagados(gasto) += monto
            End If
            .cuotaGastosPagados += monto
        End With
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Returns a new array in the current table order. Adding to or removing from the array leaves
    ''' the table unchanged.
    ''' </summary>
    Public Function copia_lista() As Cuota()
        Return _cuotas.ToArray()
    End Function

    ''' <summary>
    ''' Builds an empty table. calcular_tabla must run before the totals report anything.
    ''' </summary>
    Public Sub New(ByVal venta As IVenta)
        MyBase.New()
        _venta = venta
        _cuotas = New List(Of Cuota)
        DetallePagosCuotas = New List(Of PagoCuota)
    End Sub
#Region "IEnumerable"
    ''' <summary>
    ''' Enumerates the instalment list directly. Adding to or removing from the list while
    ''' enumerating raises an exception.
    ''' </summary>
    Public Function get_enumerator() As System.Collections.Generic.IEnumerator(Of Cuota)

        Return _cuotas.GetEnumerator
    End Function

    ''' <summary>
    ''' Zero-based position in the sorted list, which may differ from the instalment's index field.
    ''' </summary>
    Public Function cuotas(ByVal index As Integer) As Cuota
        Return _cuotas.Item(index)
    End Function
#End Region


    ''' <summary>
    ''' Credit-note rubro names checked by aplicar_nota after the instalment's expense concepts.
    ''' </summary>
    Public Structure RubroPago
        Public Const Mora As String = "Mora"
        Public Const Interes As String = "Interés"
        Public Const Manejo As String = "Manejo"
    End Structure

    ''' <summary>
    ''' Clears the instalments and payment details, then rebuilds them. The down-payment block is
    ''' added only when there is a down payment, and the expense block only when expenses are
    ''' positive and not spread out. The final sort by CuotaComparer comes after each index was
    ''' assigned, so index follows creation order rather than list position.
    ''' </summary>
    Public Overloads Sub calcular_tabla()
        _cuotas.Clear()
        DetallePagosCuotas.Clear()

        If _venta.enganche <> 0 Then calcular_enganche()
        calcular_cuotas()

        If _venta.total_gastos > 0 AndAlso Not _venta.gastos_diluidos Then calcular_cuotas_gastos()

        _cuotas.Sort(New CuotaComparer)
    End Sub
End Class
