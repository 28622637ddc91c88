' Classifies a payment, and IPago.tipo holds one of these three values.
Public Enum TipoPago
    NotaAbono
    Cuota
    Capital
End Enum
