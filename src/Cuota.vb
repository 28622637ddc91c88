' Models one instalment of the account table: original capital, interest, handling and late
' charge, each with an outstanding balance that payments reduce, plus expense items that carry
' their own outstanding amount. Paid figures are derived as original minus outstanding, and pagada
' is true when every outstanding part is zero. The two full-payment methods move the outstanding
' amounts into an IPago's running totals and then zero them; which one must be called depends on
' whether the payment type is capital. CuotaComparer sorts instalments by index.
Option Strict On
Option Infer On

''' <summary>
''' Se da cuando se intenta pagar a capital una cuota vencida
''' </summary>
Public Class CuotaVencidaException
  Inherits System.Exception

  Public Sub New()
    MyBase.New("Cuota vencida, no se puede pagar a capital")
  End Sub
  Public Sub New(ByVal message As String)
    MyBase.New(message)
  End Sub

End Class
''' <summary>
''' Representa una cuota en la tabla de cuentas
''' </summary>
Public Class Cuota

  ''' <summary>
  ''' Values for tipo; both full-payment methods compare against TIPO_ENGANCHE to also credit the
  ''' payment's down-payment total.
  ''' </summary>
  Public Const TIPO_CUOTA As String = "Cuota"
  Public Const TIPO_ENGANCHE As String = "Enganche"
  Public Const TIPO_GASTOS As String = "Gastos"

  ''' <summary>
  ''' Número correlativo, simplemente para ordenar
  ''' </summary>
  Property index() As Integer

  ''' <summary>
  ''' Número de cuota
  ''' </summary>
  Property numero() As Integer

  ''' <summary>
  ''' Parte de la cuota, destinada a cancelar el capital financiado (siempre se aplica a capital este monto)
  ''' </summary>
  Property capital() As Decimal

  ''' <summary>
  ''' Monto de interés cobrado al cliente
  ''' </summary>
  Property interes() As Decimal

  ''' <summary>
  ''' Manejo
  ''' </summary>
  Property manejo() As Decimal

  ''' <summary>
  ''' Saldo del total financiado, una vez pagada esta cuota, se deduce el saldo que queda por pagar del capital financiado
  ''' </summary>
  Property saldo_capital() As Decimal

  ''' <summary>
  ''' Fecha de vencimiento de la cuota
  ''' </summary>
  Property fecha() As DateTime

  ''' <summary>
  ''' Fecha en que la cuota es pagada completamente
  ''' </summary>
  Property fecha_liquidada() As DateTime

  ''' <summary>
  ''' Tipo de cuota, se usa para cuotas que financian gastos de la venta
  ''' </summary>
  Property tipo() As String

  ''' <summary>
  ''' Es el monto de la mora acumulada hasta ahora para esta cuota
  ''' </summary>
  Property mora() As Decimal

  ''' <summary>
  ''' Es la parte del capital que no se ha pagado
  ''' </summary>
  Property capital_por_pagar() As Decimal

  ''' <summary>
  ''' Es la parte del interés que no se ha pagado
  ''' </summary>
  Property interes_por_pagar() As Decimal

  ''' <summary>
  ''' Es la parte del manejo que no se ha pagado
  ''' </summary>
  Property manejo_por_pagar() As Decimal

  ''' <summary>
  ''' Es la parte de la mora que no se ha pagado
  ''' </summary>
  Property mora_por_pagar() As Decimal

  ''' <summary>
  ''' Devuelve True si la cuota está vencida, false si no lo está
  ''' </summary>
  Property vencida() As Boolean

  ''' <summary>
  ''' Es el total por pagar, excluyendo la mora
  ''' </summary>
  ReadOnly Property saldo_por_pagar_sin_mora() As Decimal
    Get
      Return manejo_por_pagar + interes_por_pagar + capital_por_pagar + total_gastos_por_pagar
    End Get
  End Property

  ''' <summary>
  ''' Es el total por pagar de toda la cuota
  ''' </summary>
  ReadOnly Property saldo_por_pagar() As Decimal
    Get
      ' Example: the index 3 row of the test table, with no expenses and no mora, gives 116.67 +
      ' 66.67 + 920.24 = 1103.58 while nothing is paid; adding mora_por_pagar is the only
      ' difference from saldo_por_pagar_sin_mora.
      Return manejo_por_pagar + interes_por_pagar + capital_por_pagar + total_gastos_por_pagar + mora_por_pagar
    End Get
  End Property

  ''' <summary>
  ''' Indica cuándo la cuota queda completamente pagada
  ''' </summary>
  ReadOnly Property pagada() As Boolean
    Get
      ' Exact Decimal comparison with zero, so a residue of 0.01 in any outstanding part,
      ' expenses and mora included, keeps this False.
      Return saldo_por_pagar = 0
    End Get
  End Property

  ''' <summary>
  ''' Gastos asociados a la cuota
  ''' </summary>
  Public gastos As List(Of Gasto)

  Public ReadOnly Property total() As Decimal
    Get
      ' Uses the original amounts plus the current mora, so total_pagado below stays meaningful
      ' while the outstanding parts shrink.
      Return capital + interes + manejo + total_gastos() + mora
    End Get
  End Property

  ''' <summary>
  ''' Permite obtener el total de gastos por cada título
  ''' </summary>
  ''' <param name="tipoGasto">Permite específicar qué tipo de gasto se quiere obtener. Si se omite o la cadena es vacía entrega el total de todos los gastos</param>
  ReadOnly Property total_gastos(Optional ByVal tipoGasto As String = "") As Decimal
    Get
      ' An empty or Nothing tipoGasto sums every item; otherwise only items whose concepto
      ' equals it, such as Gasto.IVA, are added.
      Dim total As Decimal = 0
      For Each Gasto In gastos
        If String.IsNullOrEmpty(tipoGasto) Then
          total += Gasto.monto
        ElseIf Gasto.concepto = tipoGasto Then
          total += Gasto.monto
        End If
      Next
      Return total
    End Get
  End Property

  ''' <summary>
  ''' Total de gastos de la cuota para el concepto dado; la cadena vacía da el total de todos
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal tipoGasto As String) As Decimal
    Get
      Return total_gastos(tipoGasto)
    End Get
  End Property

  ''' <summary>
  ''' Permite obtener el total de gastos por pagar por cada título
  ''' </summary>
  ''' <param name="tipoGasto">Permite específicar qué tipo de gasto se quiere obtener. Si se omite o la cadena es vacía entrega el total de todos los gastos</param>
  Public ReadOnly Property total_gastos_por_pagar(Optional ByVal tipoGasto As String = "") As Decimal
    Get
      Dim total As Decimal = 0

      For Each Gasto In gastos
        If String.IsNullOrEmpty(tipoGasto) Then
          total += Gasto.monto_por_pagar
        ElseIf Gasto.concepto = tipoGasto Then
          total += Gasto.monto_por_pagar
        End If
      Next

      Return total
    End Get
  End Property

  ''' <summary>
  ''' Crea una cadena numérica con todos los números de cuota
  ''' </summary>
  ReadOnly Property concepto(ByVal total As Integer) As String
    Get
      ' Example: numero 3 with total 10 gives "03 / 10"; values of 100 or more print all their
      ' digits.
      Return numero.ToString("00") + " / " + total.ToString("00")
    End Get
  End Property

  ReadOnly Property capital_pagado() As Decimal
    Get
      ' Each paid amount is original minus outstanding, so it is only right once the outstanding
      ' fields have been set to the originals.
      Return capital - capital_por_pagar
    End Get
  End Property

  ReadOnly Property interes_pagado() As Decimal
    Get
      Return interes - interes_por_pagar
    End Get
  End Property

  ReadOnly Property manejo_pagado() As Decimal
    Get
      Return manejo - manejo_por_pagar
    End Get
  End Property

  ReadOnly Property total_gastos_pagados(Optional ByVal tipoGasto As String = "") As Decimal
    Get
      Return total_gastos(tipoGasto) - total_gastos_por_pagar(tipoGasto)
    End Get
  End Property

  ReadOnly Property mora_pagada() As Decimal
    Get
      Return mora - mora_por_pagar
    End Get
  End Property
  ReadOnly Property total_pagado() As Decimal
    Get
      ' Example: a total of 1103.58 with 100 still outstanding gives 1003.58.
      Return total - saldo_por_pagar
    End Get
  End Property

  ''' <summary>
  ''' Permite registrar el pago a capital de la cuota completa
  ''' </summary>
  ''' <param name="pago">Pago que se usa para cancelar la cuota</param>
  Public Sub pagar_completa_capital(ByVal pago As IPago, ByVal fechaCorte As DateTime)
    ' Only capital-type payments may use this path and pagar_completa rejects them, so exactly
    ' one of the two methods applies to any payment.
    If pago.tipo <> TipoPago.Capital Then
      Throw New System.InvalidOperationException("Si el pago no es tipo capital debe usar Cuota.pagar_completa.")
    End If


    ' Capital is read before the outstanding amounts are zeroed at the end; moving the zeroing
    ' up would credit nothing.
    pago.capital_pagado = pago.capital_pagado + capital_por_pagar

    If Me.tipo = Cuota.TIPO_ENGANCHE Then
      pago.enganche_pagado = pago.enganche_pagado + Me.capital_por_pagar
    End If
    ' Expenses are credited and cleared only when the payment date is strictly before
    ' fechaCorte; on or after it they stay outstanding.
    If pago.fecha < fechaCorte Then
      For Each Gasto In gastos
        ' gastos_pagados is indexed by orden - 1, so each expense's orden must be 1-based and
        ' within that list.
        pago.gastos_pagados(Gasto.orden - 1).monto += Gasto.monto_por_pagar
        Gasto.monto_por_pagar = 0
      Next
    End If

    ' Interest, handling and late charge are cleared here without being added to the payment's
    ' totals, unlike in pagar_completa.
    interes_por_pagar = 0
    manejo_por_pagar = 0
    capital_por_pagar = 0
    mora_por_pagar = 0

  End Sub

  ''' <summary>
  ''' Permite registrar el pago de la cuota completa
  ''' </summary>
  ''' <param name="Pago">Pago que se usa para cancelar la cuota</param>
  Public Sub pagar_completa(ByVal Pago As IPago)
    If Pago.tipo = TipoPago.Capital Then
      Throw New System.InvalidOperationException("Si el pago es tipo capital debe usar Cuota.pagar_completa_capital.")
    End If

    ' Every outstanding part, expenses included, is added to the payment's running totals before
    ' being cleared, so one payment accumulates across several instalments.
    Pago.interes_pagado = Pago.interes_pagado + Me.interes_por_pagar
    Pago.manejo_pagado = Pago.manejo_pagado + Me.manejo_por_pagar
    Pago.mora_pagado = Pago.mora_pagado + Me.mora_por_pagar
    For Each Gasto In gastos
      Pago.gastos_pagados(Gasto.orden - 1).monto += Gasto.monto_por_pagar
      Gasto.monto_por_pagar = 0
    Next
    Pago.capital_pagado = Pago.capital_pagado + Me.capital_por_pagar
    ' capital_por_pagar is not yet zeroed here, so the down-payment total receives the same
    ' amount as capital.
    If Me.tipo = Cuota.TIPO_ENGANCHE Then
      Pago.enganche_pagado = Pago.enganche_pagado + Me.capital_por_pagar
    End If

    interes_por_pagar = 0
    manejo_por_pagar = 0
    capital_por_pagar = 0
    mora_por_pagar = 0

  End Sub

  Public Sub New()
    ' Both constructors create the expense list so total_gastos and the payment methods can
    ' iterate it without a null check.
    gastos = New List(Of Gasto)
  End Sub
  Public Sub New(ByVal index As Integer, _
                  ByVal numero As Integer, _
                  ByVal fecha As DateTime, _
                  ByVal tipo As String, _
                  ByVal capital As Decimal, _
                  ByVal interes As Decimal, _
                  ByVal manejo As Decimal, _
                  Optional ByVal saldo_capital As Decimal = 0 _
                 )
    ' Only original amounts are set; mora and every outstanding amount stay zero until assigned,
    ' so a new instalment without expenses reports pagada as True.
    gastos = New List(Of Gasto)

    Me.index = index
    Me.numero = numero
    Me.fecha = fecha
    Me.tipo = tipo
    Me.capital = capital
    Me.manejo = manejo
    Me.interes = interes
    Me.saldo_capital = saldo_capital
  End Sub

End Class


Public Class CuotaComparer
  Implements IComparer(Of Cuota)

  Public Function Compare(ByVal x As Cuota, ByVal y As Cuota) As Integer Implements IComparer(Of Cuota).Compare
    ' Ascending by index, the sequential ordering number, independent of numero, which restarts
    ' for the down-payment and the regular rows.
    Return (x.index - y.index)
  End Function
End Class
