' Describes one applied payment: its amount, date, kind, number, and how much of it went to each
' charge category.
Public Interface IPago

    Property monto As Decimal
    Property fecha As Date
    Property tipo As TipoPago
    Property numero As String
    Property capital_pagado As Decimal
    Property interes_pagado As Decimal
    Property manejo_pagado As Decimal
    Property mora_pagado As Decimal
    Property iva_mora_pagado As Decimal
    Property enganche_pagado As Decimal
    Property atrasado_pagado As Decimal
    ''' <summary>
    ''' Fees paid are itemized as Gasto entries rather than held as one total.
    ''' </summary>
    Property gastos_pagados As Generic.List(Of Gasto)

End Interface
