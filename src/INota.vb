' Extends the payment contract, so a note is usable wherever an IPago is.
Public Interface INota
    Inherits IPago

    Property index_cuota As Integer 'el index de la cuota que origino la nota
    Property rubro As String

End Interface
