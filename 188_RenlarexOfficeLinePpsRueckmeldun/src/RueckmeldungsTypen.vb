' The feedback types that GesamtRueckmeldung names on Rueckmeldung (values of ELBELORPpsRueckmeldungen.Typ).
Partial Public Class Rueckmeldung

    Public Enum RueckmeldungsTypen As Short
        Arbeitsgang = 1
        Entnahme = 2
        Fremdarbeit = 5
        Fertigung = 6
        Verschnitt = 7
    End Enum

End Class
