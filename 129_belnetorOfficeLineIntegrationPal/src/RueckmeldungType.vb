' The kind of a production feedback as the pallet handling of production (181) compares it with
' Rueckmeldung.RueckmeldungTyp (values of ELBELORPpsRueckmeldungen.Typ).
Public Enum RueckmeldungType As Short
    ' the material withdrawal of the own production (Typ 2): 181 takes its material from the pallets in stock
    Eigenfertigung = 2
End Enum
