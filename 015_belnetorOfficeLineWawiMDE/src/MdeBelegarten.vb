' Caches the MDE document types of one mandant in shared state and hands out clones of them by
' code. InitInformations loads all types from MdeBelegartDataProvider when a mandant id differs
' from the cached one. MdeBelegArt then serves every lookup from that dictionary. Each accessor
' function fetches a fresh clone and returns one setting. Most wrap the call in On Error Resume
' Next and so return the type's default value instead of raising, while the last few let
' exceptions through.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Microsoft.VisualBasic

Public Class MdeBelegarten
    Private Const _modulname As String = "MdeBelegarten"
    ''' <summary>
    ''' Id of the mandant whose types sit in _arten. Any other id on the next call triggers a full
    ''' reload, so only one mandant is cached at a time.
    ''' </summary>
    Private Shared _mandantId As Int16
    ''' <summary>
    ''' Keyed by Kennzeichen as read from the data source. It is replaced as a whole and is not
    ''' edited anywhere else.
    ''' </summary>
    Private Shared _arten As Dictionary(Of String, MdeBelegart)

    ''' <summary>
    ''' Central lookup used by every accessor and by MdeBelegArtHelper. It makes the cache match the
    ''' mandant, then returns a clone of the matching entry.
    ''' </summary>
    Public Shared Function MdeBelegArt(ByVal man As Mandant, ByVal belegkennzeichen As String) As MdeBelegart
        If InitInformations(man) = False Then
            Return Nothing
        End If
        ' Upper-cased with the invariant culture, so 'we' finds an entry stored as 'WE'. A Nothing
        ' code raises NullReferenceException here.
        belegkennzeichen = belegkennzeichen.ToUpperInvariant
        If _arten.ContainsKey(belegkennzeichen) Then
            ' Callers get the Clone result rather than the dictionary entry, so their changes go
            ' to that returned object.
            Return CType(_arten(belegkennzeichen).Clone, MdeBelegart)
        Else
            ' Unknown codes raise a plain Exception carrying the code in its message.
            Throw New Exception(String.Format("Unbekannte MDE-Belegart '{0}'.", belegkennzeichen))
        End If
    End Function

#Region "Infoabfragen je Mandant"
    ''' <summary>
    ''' Under On Error Resume Next, a failing lookup skips the assignment and the function returns
    ''' Nothing. The same pattern below returns False, 0 or the enum's zero value.
    ''' </summary>
    Public Shared Function MdeBelegartBezeichnung(ByVal man As Mandant, ByVal belegkennzeichen As String) As String
        On Error Resume Next
        MdeBelegartBezeichnung = CStr(MdeBelegArt(man, belegkennzeichen).Bezeichnung)
    End Function
    Public Shared Function MdeBelegartStandardtext(ByVal man As Mandant, ByVal belegkennzeichen As String) As String
        On Error Resume Next
        MdeBelegartStandardtext = CStr(MdeBelegArt(man, belegkennzeichen).Standardtext)
    End Function
    Public Shared Function MdeBelegartScanModus(ByVal man As Mandant, ByVal belegkennzeichen As String) As MdeEnum.MDE_BELEG_SCAN_MODE
        On Error Resume Next
        MdeBelegartScanModus = MdeBelegArt(man, belegkennzeichen).ScanModus
    End Function
    Public Shared Function MdeBelegartIstVK(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstVK = MdeBelegArt(man, belegkennzeichen).IstVKBeleg
    End Function
    Public Shared Function MdeBelegartIstEK(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstEK = MdeBelegArt(man, belegkennzeichen).IstEKBeleg
    End Function
    Public Shared Function MdeBelegartIstBestellDispo(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstBestellDispo = MdeBelegArt(man, belegkennzeichen).IstBestellDispo
    End Function
    Public Shared Function MdeBelegartIstInventur(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstInventur = MdeBelegArt(man, belegkennzeichen).IstInventur
    End Function
    Public Shared Function MdeBelegartIstLagerbewegung(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstLagerbewegung = MdeBelegArt(man, belegkennzeichen).IstLagerbewegung
    End Function
    Public Shared Function MdeBelegartIstSonderbeleg(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstSonderbeleg = MdeBelegArt(man, belegkennzeichen).IstSonderBeleg
    End Function
    Public Shared Function MdeBelegartIstSammelbeleg(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstSammelbeleg = MdeBelegArt(man, belegkennzeichen).IstSammelbeleg
    End Function
    Public Shared Function MdeBelegartIstMultibeleg(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstMultibeleg = MdeBelegArt(man, belegkennzeichen).IstMultibeleg
    End Function
    Public Shared Function MdeBelegartIstKommissionierung(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstKommissionierung = MdeBelegArt(man, belegkennzeichen).IstKommissionierung
    End Function
    Public Shared Function MdeBelegartDefaultZiellagerplatz(ByVal man As Mandant, ByVal belegkennzeichen As String) As Integer
        On Error Resume Next
        MdeBelegartDefaultZiellagerplatz = MdeBelegArt(man, belegkennzeichen).DefaultZiellagerplatzID
    End Function
    Public Shared Function MdeBelegartIstPPS(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstPPS = MdeBelegArt(man, belegkennzeichen).IstPPS
    End Function
    Public Shared Function MdeBelegartIstPpsZeiterfassung(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstPpsZeiterfassung = MdeBelegArt(man, belegkennzeichen).IstPpsZeiterfassung
    End Function
    Public Shared Function MdeBelegartIstPpsRueckmeldung(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstPpsRueckmeldung = MdeBelegArt(man, belegkennzeichen).IstPpsRueckmeldung
    End Function

    Public Shared Function MdeBelegartIstPpsVerladungVK(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstPpsVerladungVK = MdeBelegArt(man, belegkennzeichen).IstPpsVerladungVK
    End Function

    Public Shared Function MdeBelegartIstSollBeleg(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstSollBeleg = MdeBelegArt(man, belegkennzeichen).IstSollBeleg
    End Function
    Public Shared Function MdeBelegartIstOhneEmpfaenger(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstOhneEmpfaenger = MdeBelegArt(man, belegkennzeichen).IstOhneEmpfaenger
    End Function
    Public Shared Function MdeBelegartMitNachweisPflicht(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartMitNachweisPflicht = MdeBelegArt(man, belegkennzeichen).MitNachweispflicht
    End Function
    Public Shared Function MdeBelegartMengePalettenAenderbarModus(ByVal man As Mandant, ByVal belegkennzeichen As String) As MdeEnum.MdeMengePalettenAenderbarModus
        On Error Resume Next
        MdeBelegartMengePalettenAenderbarModus = MdeBelegArt(man, belegkennzeichen).MengePalettenAenderbarModus
    End Function
    Public Shared Function MdeBelegartIstDruckQuellPalettenetikett(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstDruckQuellPalettenetikett = MdeBelegArt(man, belegkennzeichen).IstDruckQuellPalettenetikett
    End Function
    Public Shared Function MdeBelegartIstDruckZielPalettenetikett(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstDruckZielPalettenetikett = MdeBelegArt(man, belegkennzeichen).IstDruckZielPalettenetikett
    End Function
    Public Shared Function MdeBelegartIstDruckPalettenProtokoll(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartIstDruckPalettenProtokoll = MdeBelegArt(man, belegkennzeichen).IstDruckPalettenProtokoll
    End Function
    Public Shared Function MdeBelegartMitPositionsReferenzen(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartMitPositionsReferenzen = MdeBelegArt(man, belegkennzeichen).MitPositionsReferenzen
    End Function
    Public Shared Function MdeBelegartMitUserFields(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        On Error Resume Next
        MdeBelegartMitUserFields = MdeBelegArt(man, belegkennzeichen).MitUserFields
    End Function
    ''' <summary>
    ''' Returns the raw follow-up string. No splitting into several codes happens here.
    ''' </summary>
    Public Shared Function MdeFolgeBelegart(ByVal man As Mandant, ByVal belegkennzeichen As String) As String
        On Error Resume Next
        MdeFolgeBelegart = MdeBelegArt(man, belegkennzeichen).MdeFolgeBelegart
    End Function

    ''' <summary>
    ''' Unlike its neighbours, this accessor has no On Error Resume Next, so an unknown code raises
    ''' to the caller.
    ''' </summary>
    Public Shared Function MdePruefModePalInBest(ByVal man As Mandant, ByVal belegkennzeichen As String) As Integer
        Return MdeBelegArt(man, belegkennzeichen).MdePruefModePalInBest
    End Function

    Public Shared Function MdeBelegartSollChargenModus(ByVal man As Mandant, ByVal belegkennzeichen As String) As Int16
        On Error Resume Next
        MdeBelegartSollChargenModus = MdeBelegArt(man, belegkennzeichen).SollChargenModus
    End Function

    Public Shared Function SollSeriennummernModus(ByVal man As Mandant, ByVal belegkennzeichen As String) As Int16
        On Error Resume Next
        SollSeriennummernModus = MdeBelegArt(man, belegkennzeichen).SollSeriennummernModus
    End Function

    Public Shared Function SollVersandeinheitenModus(ByVal man As Mandant, ByVal belegkennzeichen As String) As Int16
        On Error Resume Next
        SollVersandeinheitenModus = MdeBelegArt(man, belegkennzeichen).SollVersandeinheitenModus
    End Function

    ''' <summary>
    ''' If the lookup fails, the Return is skipped, execution reaches End Function, and the enum's
    ''' zero value is returned.
    ''' </summary>
    Public Shared Function MdeBelegartPalInPalWirkung(ByVal man As Mandant, ByVal belegkennzeichen As String) As MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG
        On Error Resume Next
        Return MdeBelegArt(man, belegkennzeichen).PalInPalWirkung
    End Function


    Public Shared Function MdeBelegartMitPreis(ByVal man As Mandant, ByVal belegkennzeichen As String) As Int16
        On Error Resume Next
        Return MdeBelegArt(man, belegkennzeichen).MitPreis
    End Function
    Public Shared Function glMdeBelegartMengeArt(ByVal man As Mandant, ByVal belegkennzeichen As String) As Int16
        On Error Resume Next
        Return MdeBelegArt(man, belegkennzeichen).MengeArt
    End Function

    ''' <summary>
    ''' Raises for unknown codes. The result is true when the type is IstEKBeleg or IstVKBeleg, each
    ''' read from its own fresh clone, and Or evaluates both.
    ''' </summary>
    Public Shared Function IsGARRITIXHandled(ByVal oMan As Renlarex.OfficeLine.Engine.Mandant, ByVal sBelegkennzeichen As String) As Boolean
        Return (MdeBelegArt(oMan, sBelegkennzeichen).IstEKBeleg Or MdeBelegArt(oMan, sBelegkennzeichen).IstVKBeleg)
    End Function

    ''' <summary>
    ''' This accessor and the ones after it also propagate the exception for unknown codes.
    ''' </summary>
    Public Shared Function MdeBelegartReservierung(ByVal man As Mandant, ByVal belegkennzeichen As String) As Int16
        Return MdeBelegArt(man, belegkennzeichen).Reservierung
    End Function

    Public Shared Function MdeBelegartIstVersandVK(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        Return MdeBelegArt(man, belegkennzeichen).IstVersandVK
    End Function

    Public Shared Function MdeBelegartZielbelegFortsetzenModus(ByVal man As Mandant, ByVal belegkennzeichen As String) As MdeEnum.MdeZielbelegFortsetzenModus
        Return MdeBelegArt(man, belegkennzeichen).ZielbelegFortsetzenModus
    End Function

    Public Shared Function MdeBelegartOnlineKommissionierungModus(ByVal man As Mandant, ByVal belegkennzeichen As String) As belnetor.OfficeLine.Integration.OnlineKommissionierungModus
        Return MdeBelegArt(man, belegkennzeichen).OnlineKommissionierungModus
    End Function

#End Region

    ''' <summary>
    ''' Returns True when the cache already belongs to this mandant or has just been loaded. Any
    ''' load error is rethrown, leaving the previous dictionary and mandant id as they were.
    ''' </summary>
    Private Shared Function InitInformations(ByVal man As Mandant) As Boolean
        Try
            InitInformations = False
            ' Only the id is compared, so a different Mandant object with the same id reuses the
            ' cache.
            If man.Id = _mandantId Then
                InitInformations = True
                Exit Function
            End If
            ' Rows are collected in a local dictionary, and _arten only receives it after every
            ' row has loaded.
            Dim arten As New Dictionary(Of String, MdeBelegart)
            Dim rs As IGenericRecordset = MdeBelegartDataProvider.getMdeBelegartRecordset(man)
            Try
            ' An empty recordset yields an empty dictionary, after which every lookup for this
            ' mandant raises the unknown-type exception.
            Do Until rs.EOF
                Dim belegart As New belnetor.OfficeLine.Wawi.MDE.MdeBelegart
                ' Clear runs on the new object before Init reads the current row into it.
                belegart.Clear()
                belegart.Init(rs)
                ' Only IstSollBeleg types get the extra InitSollbelegDetails call with the
                ' mandant.
                If belegart.IstSollBeleg Then
                    belegart.InitSollbelegDetails(man)
                End If
                ' A duplicate Kennzeichen makes Dictionary.Add throw ArgumentException, which
                ' aborts the whole load.
                arten.Add(belegart.Kennzeichen, belegart)
                rs.MoveNext()
            Loop
            Finally
            rs.Close()
            CType(rs, IDisposable).Dispose()
            End Try
            ' The dictionary is stored before the mandant id, so the id changes only once the new
            ' data is in place.
            _arten = arten
            _mandantId = man.Id
            InitInformations = True
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
