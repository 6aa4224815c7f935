Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Settings.OfficeLine.ConfigurationService

''' <summary>
''' Shared helpers for the pallet jobs. Module members are reachable without qualification
''' anywhere in this namespace.
''' </summary>
Module Tools

#Region "Allgemeine Funktionen"

    'Module für die JOB-Funktionen der Paletten-Anwendung

    Private Const _modulname As String = "basTools"
    Private Const _appPropertyDate As String = "ELBELORDate"


    Private _date As DateTime

    ''' <summary>
    ''' Shows an error as a message box and returns the button the user pressed. The text is the
    ''' error number, a blank line and the description; the source is added only in debug mode.
    ''' </summary>
    Public Function gnCatchError(ByRef errorNumber As Integer, ByRef description As String, ByRef source As String, ByRef title As String, Optional ByRef buttons As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        '//*==================================================================================//
        '//*  [TITEL]                                                                         //
        '//*  Funktion: gnCatchError                                                          //
        '//*                                                                                  //
        '//*  [PARAMETER]                                                                     //
        '//*  Name		    Typ			I/O		Bemerkung                                        //
        '//*  errorNumber		Integer		I  		Fehler-Nummer                                    //
        '//*  description		String		I  		Fehler-Beschreibung                              //
        '//*  source		    String		I  		Fehler-Quelle                                    //
        '//*  title		    String		I  		Fehlermeldungs-Titel                             //
        '//*  buttons		    MsgBoxStyle	I  		Buttons der MsgBox                               //
        '//*                                                                                  //
        '//*  [RÜCKGABEWERT]                                                                  //
        '//*  gnCatchError												                    //
        '//*  R_ERFOLG            MsgBoxResult                                                //
        '//*                                                                                  //
        '//*  [IMPLEMENTIERUNG]                                                               //
        '//*  Programm-Code                                                                   //
        '//*==================================================================================//
        On Error GoTo errorHandler                 'Fehlerbehandlung im Programm am Prozedur-Ende 

        Dim caption As String

        ' For example, errorNumber 5 and description "Kein Lager" give "Fehlernummer: 5", two
        ' line breaks, then "Kein Lager".
        caption = ("Fehlernummer: " _
                    & CStr(errorNumber) & vbNewLine & vbNewLine)

        caption = (caption & description)

        ' Without debug mode the user sees only the number and description, and source is
        ' ignored.
        If (CommonSettings.IsDebugMode) Then
            caption = (caption _
                        & (vbNewLine & vbNewLine & "Fehlerquelle: """ _
                        & (source & """")))
        End If

        Beep()

        ' The icon is combined by addition, not Or. Pass only button styles in buttons,
        ' because an icon flag already in it would be added twice and give a different style.
        gnCatchError = MsgBox(caption, (buttons + MsgBoxStyle.Exclamation), title)

        ' Leaves before the handler label; without it the normal path would fall through and
        ' show a second box.
        Exit Function
' If building or showing the message fails, a fallback box reports that failure with OK only. The
' requested buttons are then ignored, so callers expecting Yes/No get OK.
errorHandler:
        gnCatchError = MsgBox(("Ein unbekannter Fehler ist in der Fehlerbehandlungsroutine """ _
                    & ("gnCatchError"" aufgetreten!" & vbNewLine)) +
                     CStr(Err.Number) + " " + Err.Description,
                              MsgBoxStyle.Exclamation, title)

    End Function

    ''' <summary>
    ''' Returns Default_Renamed when Info.IsNullOrEmpty judges vntValue empty, otherwise
    ''' vntValue unchanged. The default is the Integer 0, so callers expecting text must pass
    ''' their own default.
    ''' </summary>
    Public Function vntNullDefault(ByRef vntValue As Object, Optional ByRef Default_Renamed As Object = 0) As Object
        '//*==================================================================================//
        '//*  [TITEL]                                                                         //
        '//*  Funktion:     vntNullDefault                                                    //
        '//*                                                                                  //
        '//*  [PARAMETER]                                                                     //
        '//*  Name	        Typ		    I/O	 Bemerkung                                      //
        '//*  vntValue       Variant     I	    Wert der Geprüft werden soll                  //
        '//*  Default        Variant     I	    Alternativ-Wert                               //
        '//*                                                                                  //
        '//*  [RÜCKGABEWERT]                                                                  //
        '//*  vntNullDefault                                                                  //
        '//*  R_ERFOLG        Variant                                                         //
        '//*                                                                                  //
        '//*  [IMPLEMENTIERUNG]                                                               //
        '//*  Prüft ob Wert Leer ist wenn ja,                                                 //
        '//*  Ersetze Wert durch Alternativ-Wert                                             //
        '//*==================================================================================//


        If Info.IsNullOrEmpty(vntValue) Then
            vntNullDefault = Default_Renamed
        Else
            vntNullDefault = vntValue
        End If

    End Function

    ''' <summary>
    ''' Resolves the document type through a new Belegarten instance on every call; nothing is
    ''' cached between calls.
    ''' </summary>
    Public Function BelegArt(ByRef man As Mandant, ByRef lErfassungsart As Erfassungsart, ByRef sBelegKennzeichen As String) As Belegart
        '//*==================================================================================//
        '//*  [TITEL]                                                                         //
        '//*  Funktion:     BelegArt()                                                        //
        '//*                                                                                  //
        '//*  [PARAMETER]                                                                     //
        '//*  Name	                Typ		            I/O  Bemerkung                          //
        '//*  lErfassungsart	    Erfassungsart	    I    Erfassungsart / Belegart           //
        '//*  sBelegKennzeichen      String              I    Kennzeichen in Is-Feld 5 Byte      //
        '//*                                                                                  //
        '//*  [RÜCKGABEWERT]                                                                  //
        '//*  Bezeichnung = BelegArt                                                          //
        '//*  R_ERFOLG		        Belegart		    Belegart                                //
        '//*                                                                                  //
        '//*  [IMPLEMENTIERUNG]                                                               //
        '//*  Is-Feld beachten, wenn stehen die Belege in Zukunft nicht mehr auf Belege,      //
        '//*  ist der Zugriff auf Belegart auch zu erweitern.                                //
        '//*==================================================================================//

        Dim oBelegarten As Belegarten
        oBelegarten = New Belegarten
        BelegArt = oBelegarten.Belegart(man, lErfassungsart, sBelegKennzeichen)
        oBelegarten = Nothing

    End Function

    ''' <summary>
    ''' Creates the late-bound object from the ProgID "abaVerleih" + LibraryVersion +
    ''' ".BasicFunctions". The return type is Object, so all member calls on it are late-bound.
    ''' </summary>
    Public Function VerleihBasicFunctions()
        '//*==================================================================================//
        '//*  [TITEL]                                                                         //
        '//*  Funktion:     VerleihBasicFunctions()                                           //
        '//*                                                                                  //
        '//*  [PARAMETER]                                                                     //
        '//*  Name	        Typ		    I/O	 Bemerkung                                      //
        '//*                                                                                  //
        '//*  [RÜCKGABEWERT]                                                                  //
        '//*  Bezeichnung = VerleihBasicFunctions                                             //
        '//*  R_ERFOLG		Object		Objekt                                              //
        '//*                                                                                  //
        '//*  [IMPLEMENTIERUNG]                                                               //
        '//*  Erzeugt ein Objekt zu Verleih                                                   //
        '//*==================================================================================//

        On Error Resume Next

        'Objekt zu Verleih für Bildbezüge erzeugen 
        VerleihBasicFunctions = CreateObject("abaVerleih" + CommonConstants.LibraryVersion _
                                                          + ".BasicFunctions")
        ' When creation fails the function returns Nothing without any message, so callers
        ' must test for Nothing before use.
        If (Err.Number <> 0) Then
            Exit Function
        End If

        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Acquires a multi-user semaphore and returns True only when it is not marked Failed. The
    ''' semaphore is handed back through the ByRef argument either way, and releasing it is left
    ''' to the caller, for example through DisposeSemaphore.
    ''' </summary>
    Public Function LockSemaphore(ByRef man As Mandant, ByRef semaphore As Semaphore, ByRef name As String, ByRef atom As String, Optional ByRef nMode As SemaphoreLockMode = SemaphoreLockMode.longterm, Optional ByRef retry As Boolean = True) As Boolean
        '//*==================================================================================//
        '//*  [TITEL]                                                                         //
        '//*  Funktion:     LockSemaphore()                                                   //
        '//*                                                                                  //
        '//*  [PARAMETER]                                                                     //
        '//*  Name	        Typ		     I/O	Bemerkung                                     //
        '//*  name         String       I      Bezeichner des Semaphors                       //
        '//*  atom         String       I      Schlüssel zur Sammlung von Semaphoren         //
        '//*  nMode        Integer      I      LockMode, 0=longterm, 1=shortterm              //
        '//*  retry        Boolean      I      Option 2 Sekunden auf Semaphor zu warten       //
        '//*                                                                                  //
        '//*  [RÜCKGABEWERT]                                                                  //
        '//*  Bezeichnung = LockSemaphore                                                     //
        '//*  R_ERFOLG     Boolean      Gesperrter Semaphor                                   //
        '//*                                                                                  //
        '//*  [IMPLEMENTIERUNG]                                                               //
        '//*==================================================================================//

        'Semaphor für vollständigen Beleg zur Serialisierung bei der Buchung
        semaphore = man.MultiUserServiceMain.AquireSemaphore(name, atom, nMode)

        LockSemaphore = Not semaphore.Failed

    End Function

    ''' <summary>
    ''' Reads Lagerkennung from ELBELORLagerplaetze for one bin of the given client. For example,
    ''' platzID 12 and man.Id 1 give the filter "PlatzID=12 AND Mandant=1". The result is passed
    ''' through ConversionHelper.ToString, so a String is always returned.
    ''' </summary>
    Public Function Lagerplatz2Lagerkennung(ByRef man As Mandant, ByRef platzID As Integer) As String
        '//*==================================================================================//
        '//*  [TITEL]                                                                         //
        '//*  Funktion:     Lagerplatz2Lagerkennung()                                         //
        '//*                                                                                  //
        '//*  [PARAMETER]                                                                     //
        '//*  Name	        Typ		        I/O	Bemerkung                                     //
        '//*  man          Mandant         I   Mandantenobjekt                                //
        '//*  platzID      Integer         I   Lagerplatz ID                                  //
        '//*                                                                                  //
        '//*  [RÜCKGABEWERT]                                                                  //
        '//*  Bezeichnung = Lagerplatz2Lagerkennung                                           //
        '//*  R_ERFOLG     String          Lagerkennung zu Lagerplatz ID                       //
        '//*                                                                                  //
        '//*  [IMPLEMENTIERUNG]                                                               //
        '//*  Liefert Lagerkennung zu Lagerplatz ID zurück                                    //
        '//*==================================================================================//

        Return ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("Lagerkennung", "ELBELORLagerplaetze",
                                                                        "PlatzID=" & CStr(platzID) _
                                                                        & " AND Mandant=" & CStr(man.Id), ""))

    End Function

    ''' <summary>
    ''' Same lookup as Lagerplatz2Lagerkennung, but returns Kurzbezeichnung. The filter is built
    ''' the same way, from the Integer bin ID and client ID.
    ''' </summary>
    Public Function LagerplatzKurzbezeichnung(ByRef man As Mandant, ByRef platzID As Integer) As String
        '//*==================================================================================//
        '//*  [TITEL]                                                                         //
        '//*  Funktion:     LagerplatzKurzbezeichnung()                                       //
        '//*                                                                                  //
        '//*  [PARAMETER]                                                                     //
        '//*  Name	        Typ	            I/O	Bemerkung                                   //
        '//*  man          Mandant         I   Mandanten-Objekt                               //
        '//*  platzID      Integer         I   Lagerplatz ID                                  //
        '//*                                                                                  //
        '//*  [RÜCKGABEWERT]                                                                  //
        '//*  Bezeichnung = LagerplatzKurzbezeichnung                                         //
        '//*	 R_ERFOLG    String      Kurzbezeichnung des Lagerplatzes                       //
        '//*                                                                                  //
        '//*  [IMPLEMENTIERUNG]                                                               //
        '//*  Liefert Kurzbezeichnung zum Lagerplatz zurück                                   //
        '//*==================================================================================//
        Return ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("Kurzbezeichnung", "ELBELORLagerplaetze",
                                                                        "PlatzID=" & CStr(platzID) _
                                                                        & " AND Mandant=" & CStr(man.Id), ""))

    End Function

    ''' <summary>
    ''' Accepts Nothing and returns at once. An open recordset is closed before Dispose; a
    ''' closed one is only disposed.
    ''' </summary>
    Public Sub DisposeRecordset(ByVal rs As IGenericRecordset)

        If rs Is Nothing Then
            Exit Sub
        End If

        If rs.State = GenericRecordsetState.Open Then
            rs.Close()
        End If

        rs.Dispose()

    End Sub
    ''' <summary>
    ''' Accepts Nothing. Any exception from Close is discarded, and the Finally block makes sure
    ''' Dispose runs even then.
    ''' </summary>
    Public Sub DisposeReader(ByVal reader As IGenericReader)

        If reader Is Nothing Then
            Exit Sub
        End If

        Try
            reader.Close()
        Catch ex As Exception
        Finally
            reader.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Accepts Nothing, so it can be called in cleanup code whether or not LockSemaphore ever
    ''' assigned the semaphore.
    ''' </summary>
    Public Sub DisposeSemaphore(ByVal sema As Semaphore)

        If sema Is Nothing Then
            Exit Sub
        End If

        sema.Dispose()

    End Sub


#End Region

#Region "Aufbau der Sonderbehandlung je nach Programm"


#End Region


#Region "Aufbau der Abfragen je nach Programm"

#End Region

End Module
