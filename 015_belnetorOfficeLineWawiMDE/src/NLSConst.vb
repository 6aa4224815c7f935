''' <summary>
''' Message numbers are grouped by area only loosely. For example, 199 and 200 sit under Mde
''' Paletten, apart from the 204 to 206 mixed pallet numbers declared below them.
''' </summary>
Friend Module NLSConst

    ''' <summary>
    ''' Public members of a Friend module are reachable only within the same assembly. Each value is
    ''' a Short, so a new number must stay within -32768 to 32767, and no two constants here share a
    ''' value.
    ''' </summary>
    Public Const ERR_ObjectNotInited As Short = 99

    Public Const NLS_AppTitle As Short = 100

    ' Lesen von XML Configurationen 
    Public Const NLS_ErrReadFile As Short = 1001
    ''' <summary>
    ''' 1001 and 1002 are the only four-digit values. They are declared between 100 and 199, so
    ''' declaration order does not follow numeric order.
    ''' </summary>
    Public Const NLS_ErrNoSessioId As Short = 1002

    ' Mde Paletten
    Public Const NLS_ErrFunctionCall As Short = 199
    Public Const NLS_ErrCallMethod As Short = 200

    ''' <summary>
    ''' 310 to 313 have no heading of their own and sit under Mde Paletten with 199 and 200.
    ''' </summary>
    Public Const NLS_PositionenSchreiben As Short = 310
    Public Const NLS_PositionenLesen As Short = 311
    Public Const NLS_PositionenLoeschen As Short = 312
    Public Const NLS_ErrPositionLesen As Short = 313

    Public Const NLS_MischPalettenNichtZulaessig As Short = 204
    Public Const NLS_MischPalettenNichtInitialisiert As Short = 205
    Public Const NLS_MengeMischPalettenNichtZulaessig As Short = 206

    'Paletten Kommissionierung
    Public Const NLS_ErrKomBelegInit As Short = 510
    Public Const NLS_ErrLagerjobInit As Short = 511
    Public Const NLS_LagerjobUngueltig As Short = 512
    Public Const NLS_LagerplatzUngueltig As Short = 513
    Public Const NLS_ErrAddPalette As Short = 514
    Public Const NLS_ErrKommissPalette As Short = 515
    Public Const NLS_ErrSavePalette As Short = 516
    ''' <summary>
    ''' 517 closes the 510 to 517 block, and the next declared value jumps to 603.
    ''' </summary>
    Public Const NLS_ErrMaxMdePosRefPaletten As Short = 517

    'Paletten Lagerbuchung 600-699
    Public Const NLS_LagerbuchungFLIFOArtikelNichtZulaessig As Short = 603
    Public Const NLS_LagerbuchungFLIFOArtikelOhneZugangskennung As Short = 604

    Public Const NLS_ZiellagerplatzNotValid As Short = 605
    Public Const NLS_HerkunftslagerplatzNotValid As Short = 606

    Public Const NLS_ErrPaletteInit As Short = 607
    Public Const NLS_ErrSerienNrExist As Short = 608
    Public Const NLS_ErrAbwUmrechnungsFaktor As Short = 609

    ''' <summary>
    ''' 622 is declared here, between 609 and 610, while 620, 621 and 623 appear further down, so
    ''' check the whole 600 block before choosing a free number.
    ''' </summary>
    Public Const NLS_ErrPaletteInBestand As Short = 622
    Public Const NLS_ErrParameterObjectErforderlich As Short = 610
    Public Const NLS_ErrCreateObject As Short = 611

    Public Const NLS_TransporteinheitIsClosed As Short = 612
    Public Const NLS_TransporteinheitUngueltig As Short = 613
    Public Const NLS_TransporteinheitExists As Short = 614
    Public Const NLS_TransporteinheitCreateFailed As Short = 615

    Public Const NLS_NurEinLagerplatzZulaessig As Short = 616
    Public Const NLS_LagerplatzUpdate As Short = 617
    Public Const NLS_PalettenTeilmengenKommiss As Short = 618
    Public Const NLS_PalettenSerienNrInsert As Short = 619

    Public Const NLS_LagerfunctionsNothing As Short = 620
    Public Const NLS_LagerjobNothing As Short = 621

    Public Const NLS_PalettenVorbereiten As Short = 623

    ' Generelle Fehlermeldungen
    Public Const NLS_EingabeMaximalZeichen As Short = 701
    Public Const NLS_EingabeMaximalZeichenName As Short = 702

    ''' <summary>
    ''' 706 and 707 fall under the general heading, and 703 to 705 are not used in this module.
    ''' </summary>
    Public Const NLS_PPS_RUECK_ERRORS As Short = 706
    Public Const NLS_PPS_RUECKGES_ERRORS As Short = 707

    ''' <summary>
    ''' 708 is the highest value in the 700 group.
    ''' </summary>
    Public Const NLS_PaletteBeritsInBestandAufAndereLagerPlatz As Short = 708

End Module
