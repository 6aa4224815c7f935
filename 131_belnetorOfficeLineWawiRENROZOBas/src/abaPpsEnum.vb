' The production (PPS) enumerations of the traceability suite (belnetor.OfficeLine.Wawi.RENROZO.Basic.abaPpsEnum,
' named by 021 and 151), which no folder defines. Most are read from client properties by number.
Public Class abaPpsEnum

    ' property 250207801; 155 keeps its own BehandlungRueckmeldungen with other names
    Public Enum BehandlungRueckmeldungen As Short
        Automatisch = 0
        ImmerTuerschliessen = 1
        ImmerKeineMengenrueckmelden = 2
    End Enum

    ' property 250207811 (date of the total completion; 2 takes material feedbacks, 3 work-time feedbacks, as 034
    ' GesamtFmConfig reads it) and property 250207808 (date of the stock update, 021 LagerAktualisierenManager)
    Public Enum DatumFuerRueckmeldung As Short
        NichtVorhanden = 0
        AktuellesDatum = 1
        DatumLetzteMaterialrueckmeldung = 2
        DatumLetzteArbeitszeitrueckmeldung = 3
        ' names of 250207808
        DatumHistorieID = 0
        Heute = 1
        LetzteStart = 2
        ErsterStart = 3
    End Enum

    ' property 250207813 (0 turns scheduling off)
    Public Enum FaTerminierungWiederbeschaffungszeitVerwendung As Short
        AusVariante = 1
        Summe = 2
    End Enum

    Public Enum FaBeendenBehandlungUnterauftraege As Short
        NoControl = 0
        AutoClose = 1
        PreventClose = 2
    End Enum

    Public Enum FertigungsauftragSplitModus
        belnetorOrderSplitModusEqualDivides = 0
        belnetorOrderSplitModusNumberDivides = 1
    End Enum

    ' Modus of abaLagerplatzbestaendeHistorieBuchungen: 0 for feedbacks (SqlPps.HistorieBuchungenDelete), 1 for bookings
    Public Enum LagerAktualisierenHistorie As Short
        RueckmeldungsModus = 0
        BuchungsModus = 1
    End Enum

    ' ELBELORPpsRueckmeldungen.Typ: material issue and the receipt of the finished article
    Public Enum RueckMeldungsTyp As Short
        MATERIALENTNAHME = 2
        LAGEREINGANG = 6
    End Enum

    ' property 250207807
    Public Enum Fertigungsablauf As Short
        WegX_KindMD_KindND = 0
    End Enum

End Class
