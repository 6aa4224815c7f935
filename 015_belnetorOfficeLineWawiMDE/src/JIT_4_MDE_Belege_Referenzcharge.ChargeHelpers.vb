' Wraps batch (Charge) operations that are carried out by a separately loaded Chargen component.
' Most methods take a type-name string and pass the call to ObjectFactory, which either creates an
' object or runs the named static method; the untyped result is then converted to Boolean, String
' or ChargenItem. The overloads form two families: one is keyed by article and batch number only,
' the other also carries an Auspraegung ID and optionally a production order ID. The shorter
' overloads forward with 0 for the missing IDs. The create-and-release methods share one order of
' steps: ensure the batch exists, read its release status, and, only when that status is
' KeineFreigabe or Chargenfreigabe, decide on an immediate release and call ChargeFreigeben.
' Failure handling differs per method: some log into the ApplicationStateInfo and return False or
' an empty string, while the others let exceptions propagate.
Imports System

Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Integration.Chargen


''' <summary>
''' Holds only Shared members and no state, so each call stands alone. Every forwarding method
''' depends on ObjectFactory resolving the named Chargen types at run time.
''' </summary>
Public Class ChargenIntegrationFactory
    ''' <summary>
    ''' Erzeugt eine neue Instanz des z.Z. implementierten Charge-DataProviders
    ''' </summary>
    Friend Shared Function CreateChargenDataProvider() As IChargenDataProvider
        Dim result As Object = Nothing
        Const providerType As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenDataProvider"
        ' Any exception is swallowed by the Catch. That includes the one raised below for a
        ' Nothing result and an InvalidCastException from the DirectCast. Callers therefore only
        ' ever get Nothing on failure and must check for it.
        Try
            result = ObjectFactory.Create(providerType)
            If result Is Nothing Then
                Throw New OfficeLineException("DataProvider der Charge initialisieren fehlgeschlagen.")
            End If
            Return DirectCast(result, IChargenDataProvider)
        Catch ex As Exception
            result = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Liefert TRUE, wenn die Chargen nach Aufruf der Funktion "CreateCharge" sofort freigegeben werden sollen.
    ''' </summary>
    Friend Shared Function ArtikelChargeSofortFreigeben(ByVal man As Mandant, ByVal artikel As String) As Boolean
        ' An empty article number is also rejected with ArgumentNullException, before any dynamic
        ' call is made.
        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        Dim result As Object = Nothing
        Const functionShortName As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"
        Try
            ' The result is converted by ConversionHelper. Any failure of the dynamic call is
            ' rethrown, which also aborts the create methods that use this check.
            result = ObjectFactory.ExecuteStaticMethod(functionShortName, "ArtikelChargeSofortFreigeben", man, artikel)
            Return ConversionHelper.ToBoolean(result)
        Catch ex As Exception
            result = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates a batch through the dynamic ChargenFunctions.CreateCharge and returns the new batch
    ''' number. It returns an empty string when the call fails or yields Nothing. verfallsdatum,
    ''' langtext and produktionsdatum act as in/out values.
    ''' </summary>
    Friend Shared Function CreateCharge(man As Mandant, artikel As String, chargeDefault As String, ByRef verfallsdatum As Date, ByRef langtext As String, maschinennummer As String, faid As Integer, schichtid As Integer, ByRef produktionsdatum As Date, ByVal noRecalc As Boolean, ByVal userProperties As UserDefinedFieldCollection, errors As ApplicationStateInfo, Optional etikettSpool As Boolean = True) As String
        Dim result As String
        Dim resultObj As Object
        Const functionShortName As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"
        Try
            ' The arguments are collected in one explicit array so that the ByRef slots can be
            ' read back afterwards. Their order must match the target signature, with
            ' verfallsdatum at index 3, langtext at 4 and produktionsdatum at 8.
            Dim args As Object() = {man, artikel, chargeDefault, verfallsdatum, langtext, maschinennummer, faid, schichtid, produktionsdatum, noRecalc, userProperties, errors, etikettSpool}
            resultObj = ObjectFactory.ExecuteStaticMethod(functionShortName, "CreateCharge", args)
            ' Copying these slots back hands the caller whatever the called method left in the
            ' array; if nothing was written there, the original values come back unchanged. CDate
            ' and CStr throw for an incompatible slot value, and the Catch turns that into an
            ' empty result.
            verfallsdatum = CDate(args(3))
            langtext = CStr(args(4))
            produktionsdatum = CDate(args(8))
        Catch ex As Exception
            ' On failure the exception is only printed to the debug output and logged into errors.
            ' The ByRef parameters keep their incoming values, and the caller gets an empty string
            ' instead of an exception.
            System.Diagnostics.Debug.Print(String.Format("ChargenIntegrationFactory::CreateCharge fehlgeschlagen: {0}", ex.Message))
            BasicFunctions.LogError(ex, errors)
            result = ""
            Return result
        End Try
        If resultObj IsNot Nothing Then
            result = resultObj.ToString
        Else
            result = ""
        End If

        Return result
    End Function

    ''' <summary>
    ''' Legt die übergebene Charge an, sofern sie noch nicht existiert, und gibt sie bei Bedarf sofort frei
    ''' </summary>
    Friend Shared Function CreateCharge(man As Mandant, artikel As String, charge As String, verfallsdatum As Date, errors As ApplicationStateInfo) As Boolean
        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If String.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        Dim chargenFreigabeStatus As abaEnum.abaFREIGABE_STATUS = abaEnum.abaFREIGABE_STATUS.KeineFreigabe
        Dim sofortFreigabe As Boolean = False
        ' A missing errors object is replaced locally so the insert and release helpers always
        ' have one to log into. Because errors is passed ByVal, the caller never sees this new
        ' instance.
        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If
        Try
            ' Auspraegung 0 is used for both the existence check and the status lookup. An
            ' existing batch ends the method with True and is neither changed nor released.
            If Not MdeChargenFunctions.ChargeExists(man, artikel, 0, charge) Then
                ' The insert is called with empty long text and machine number, 0 for the order
                ' and shift IDs, the default Date value as production date and no user-defined
                ' fields. A False from the insert is returned directly and skips the release.
                If Not InsertCharge(man, artikel, charge, verfallsdatum, "", "", 0, 0, Nothing, Nothing, errors) Then
                    Return False
                End If
                chargenFreigabeStatus = MdeChargenFunctions.FreigabeStatusCharge(man, artikel, 0, charge)

                ' Only batches whose status is KeineFreigabe or Chargenfreigabe are candidates for
                ' immediate release. Any other status leaves the new batch unreleased, and the
                ' method still returns True.
                If chargenFreigabeStatus = abaEnum.abaFREIGABE_STATUS.KeineFreigabe OrElse chargenFreigabeStatus = abaEnum.abaFREIGABE_STATUS.Chargenfreigabe Then
                    ' The article-level answer is checked first. The Mandant property 250203910
                    ' (default 0) is read only when the article check returns False, so either one
                    ' being true triggers the release. Example: the article function returns False
                    ' and the property converts to True, so ChargeFreigeben is called.
                    If ArtikelChargeSofortFreigeben(man, artikel) Then
                        sofortFreigabe = True
                    Else
                        If ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203910, 0I)) Then
                            sofortFreigabe = True
                        End If
                    End If

                    If sofortFreigabe Then
                        ChargeFreigeben(man, artikel, charge, errors)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' Exceptions from the existence check, the status lookup, the release decision or the
            ' release call are rethrown unchanged. Only a False from the insert is reported as a
            ' result.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fügt eine neue Charge ein
    ''' </summary>
    ''' <returns>True, wenn das Einfügen funktioniert hat, sonst False</returns>
    Friend Shared Function InsertCharge(man As Mandant, artikel As String, charge As String, verfallsdatum As Date, langtext As String, maschinennummer As String, faid As Integer, schichtId As Integer, ByRef produktionsdatum As Date, ByVal userProperties As UserDefinedFieldCollection, ByRef errors As ApplicationStateInfo) As Boolean
        Dim result As Object
        Const chargenIntegrationFactoryShort1 As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"
        Try
            ' Arguments are passed positionally as a ParamArray, so the caller's variables are
            ' copied into the array. Unlike the array-based CreateCharge, nothing is read back
            ' into the ByRef produktionsdatum.
            result = ObjectFactory.ExecuteStaticMethod(chargenIntegrationFactoryShort1, "InsertCharge", man, artikel, charge, verfallsdatum, langtext, maschinennummer, faid, schichtId, produktionsdatum, userProperties, errors)
        Catch ex As Exception
            ' Failures are logged into errors and reported as False instead of an exception.
            System.Diagnostics.Debug.Print(String.Format("ChargenIntegrationFactory::InsertCharge fehlgeschlagen: {0}", ex.Message))
            BasicFunctions.LogError(ex, errors)
            Return False
        End Try

        If result IsNot Nothing Then
            ' This conversion is outside the Try. CBool throws InvalidCastException for a value
            ' that cannot be read as Boolean, and that exception reaches the caller.
            Return CBool(result)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sofortfreigabe der übergebenen Chargennummer
    ''' </summary>
    Friend Shared Sub ChargeFreigeben(man As Mandant, artikel As String, charge As String, errors As ApplicationStateInfo)
        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If String.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        Dim qryObj As Object = Nothing
        Const functionSignature As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"
        Try
            ' The four False flags and the 0 are fixed for every immediate release, so callers
            ' cannot vary them. Any exception from the call is rethrown.
            ObjectFactory.ExecuteStaticMethod(functionSignature, "ChargeFreigeben", man, artikel, charge, False, False, False, False, 0, errors)
        Catch ex As Exception
            qryObj = Nothing
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Überprüft, ob zu einer referenzierten Menge bereits ein Wareneinsatz erfolgt ist.
    ''' </summary>
    Friend Shared Function ChargenWareneinsatzVorhanden(ByVal man As Mandant, ByVal artikel As String, ByVal charge As String, ByVal weArtikel As String, ByVal weCharge As String) As Boolean
        Dim qryObj As Object = Nothing
        Const functionSignature As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions"
        Try
            ' Delegates to the BasicFunctions type of the Chargen component rather than to
            ' ChargenFunctions. A Nothing result counts as False, and exceptions are rethrown.
            qryObj = ObjectFactory.ExecuteStaticMethod(functionSignature, "ChargenWareneinsatzVorhanden", man, artikel, charge, weArtikel, weCharge)
            If qryObj IsNot Nothing Then
                Return CBool(qryObj)
            End If
            Return False
        Catch ex As Exception
            qryObj = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Forwards all arguments in order to BasicFunctions.InsertWareneinsatzCharge and returns its
    ''' Boolean result. It returns False for Nothing, and exceptions propagate.
    ''' </summary>
    Friend Shared Function InsertWareneinsatzCharge(ByVal man As Mandant, ByVal artikel As String, ByVal charge As String, ByVal weArtikel As String, ByVal weCharge As String, ByVal arbeitsplatz As String, ByVal datum As Date, bemerkungen As String, ByVal machineId As String, ByVal wareneinsatzId As Integer) As Boolean
        Dim qryObj As Object = Nothing
        Const functionSignature As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions"
        Try
            qryObj = ObjectFactory.ExecuteStaticMethod(functionSignature, "InsertWareneinsatzCharge", man, artikel, charge, weArtikel, weCharge, arbeitsplatz, datum, bemerkungen, machineId, wareneinsatzId)
            If qryObj IsNot Nothing Then
                Return CBool(qryObj)
            End If
            Return False
        Catch ex As Exception
            qryObj = Nothing
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Fügt eine neue Charge ein.
    ''' </summary>
    ''' <returns>Die eingefügte Chargennummer</returns>
    Friend Shared Function CreateCharge(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal verfallsdatum As Date, ByVal errors As ApplicationStateInfo) As String
        ' Forwards with faBelId 0.
        Return CreateCharge(man, artikel, auspraegungId, verfallsdatum, 0, errors)

    End Function

    ''' <summary>
    ''' Fügt eine neue Charge ein.
    ''' </summary>
    ''' <param name="man">Mandant-Objekt</param>
    ''' <param name="artikel">Artikelnummer</param>
    ''' <param name="auspraegungId">Auspraegungs-ID</param>
    ''' <param name="verfallsdatum">Verfallsdatum</param>
    ''' <param name="faBelId">ID des zugehörigen Fertigungsauftrages (den bitte bei Chargeninsert bereits mitgeben)</param>
    ''' <returns>Die eingefügte Chargennummer</returns>
    Public Shared Function CreateCharge(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal verfallsdatum As Date, ByVal faBelId As Integer, ByVal errors As ApplicationStateInfo) As String
        ' Only the article is validated. auspraegungId, verfallsdatum and faBelId are taken as
        ' given and copied into the new ChargenItem.
        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        Dim chargenFreigabeStatus As abaEnum.abaFREIGABE_STATUS = abaEnum.abaFREIGABE_STATUS.KeineFreigabe
        Dim sofortFreigabe As Boolean = False
        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If

        Try
            Dim chMitVarianten As Boolean = MdeChargenFunctions.ChargeMitArtikelVarianten(man)

            ' The item starts with an empty batch number. The ChargenItem-based CreateCharge below
            ' assigns the number and returns an item that replaces this one.
            Dim chargenItem As New ChargenItem(man, artikel, auspraegungId, "")
            With chargenItem
                .Verfallsdatum = verfallsdatum
                .FaBelID = faBelId
            End With

            ' An empty default number, noRecalc False and etikettSpool True are fixed here. The
            ' user-defined fields the Mandant returns for the key Charge are passed along.
            chargenItem = CreateCharge(man, chargenItem, "", False, man.UserDefinedFieldManager.GetUserDefinedFields("Charge"), errors, True)
            ' A missing item or a blank number becomes OfficeLineException 25020, so this method
            ' never returns an empty or whitespace-only number.
            If chargenItem Is Nothing OrElse String.IsNullOrWhiteSpace(chargenItem.Charge) Then
                Throw New OfficeLineException(25020, "Charge erzeugen fehlgeschlagen.")
            End If

            ' Status lookup and release use the real auspraegungId here, whereas the overloads
            ' without it use 0 for the status lookup.
            chargenFreigabeStatus = MdeChargenFunctions.FreigabeStatusCharge(man, artikel, auspraegungId, chargenItem.Charge)

            If chargenFreigabeStatus = abaEnum.abaFREIGABE_STATUS.KeineFreigabe OrElse chargenFreigabeStatus = abaEnum.abaFREIGABE_STATUS.Chargenfreigabe Then
                If ArtikelChargeSofortFreigeben(man, artikel) Then
                    sofortFreigabe = True
                Else
                    If ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203910, 0I)) Then
                        sofortFreigabe = True
                    End If
                End If

                If sofortFreigabe Then
                    ChargeFreigeben(man, artikel, auspraegungId, chargenItem.Charge, errors)
                End If
            End If

            ' Returns the number assigned by the Chargen component, whether or not an immediate
            ' release happened.
            Return chargenItem.Charge
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Legt die übergebene Charge an, sofern sie noch nicht existiert, und gibt sie bei Bedarf sofort frei
    ''' </summary>
    Friend Shared Function CreateCharge(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal verfallsdatum As Date, ByVal errors As ApplicationStateInfo) As Boolean
        ' Forwards with fabelId 0.
        Return CreateCharge(man, artikel, auspraegungId, charge, verfallsdatum, 0, errors)
    End Function
    ''' <summary>
    ''' Legt die übergebene Charge an, sofern sie noch nicht existiert, und gibt sie bei Bedarf sofort frei
    ''' </summary>
    Friend Shared Function CreateCharge(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal verfallsdatum As Date, ByVal fabelId As Integer, ByVal errors As ApplicationStateInfo) As Boolean
        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If String.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        Dim chargenFreigabeStatus As abaEnum.abaFREIGABE_STATUS = abaEnum.abaFREIGABE_STATUS.KeineFreigabe
        Dim sofortFreigabe As Boolean = False
        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If
        Try
            Dim chMitVarianten As Boolean = MdeChargenFunctions.ChargeMitArtikelVarianten(man)
            Dim tempChargenItem As ChargenItem = Nothing
            ' A lookup failure is treated like a missing batch. An exception from GetItem
            ' therefore leads to a new batch being saved rather than to an error.
            Try
                tempChargenItem = ChargenItemDataProvider.GetItem(man, artikel, auspraegungId, charge, chMitVarianten)
            Catch ex As Exception
                'Es darf eben noch keine Charge geben
            End Try
            ' An existing batch returns True without updating its expiry date or order ID and
            ' without a release.
            If Not tempChargenItem Is Nothing Then ' Charge existiert bereits....
                Return True
            End If
            ' Unlike the other create paths, the batch is written directly with
            ' ChargenItemDataProvider.Save instead of through the dynamic Chargen component, and
            ' the given number is used as is.
            tempChargenItem = New ChargenItem(man, artikel, auspraegungId, charge) With {.Verfallsdatum = verfallsdatum, .FaBelID = fabelId}
            ChargenItemDataProvider.Save(man, tempChargenItem)

            ' The status is read after saving, so the release decision is based on the stored
            ' batch. The release rule matches the other create paths.
            chargenFreigabeStatus = MdeChargenFunctions.FreigabeStatusCharge(man, artikel, auspraegungId, charge)

            If chargenFreigabeStatus = abaEnum.abaFREIGABE_STATUS.KeineFreigabe OrElse chargenFreigabeStatus = abaEnum.abaFREIGABE_STATUS.Chargenfreigabe Then
                If ChargenIntegrationFactory.ArtikelChargeSofortFreigeben(man, artikel) Then
                    sofortFreigabe = True
                Else
                    If ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203910, 0I)) Then
                        sofortFreigabe = True
                    End If
                End If

                If sofortFreigabe Then
                    ChargeFreigeben(man, artikel, auspraegungId, charge, errors)
                End If
            End If
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Converts the local ChargenItem into the component's ChargenItem type via
    ''' ObjectFactory.Create, calls the dynamic CreateCharge with it and casts the result back.
    ''' DirectCast throws InvalidCastException if the returned object is not a ChargenItem, and that
    ''' exception is rethrown like any other.
    ''' </summary>
    Friend Shared Function CreateCharge(ByVal man As Mandant, ByVal chargenItem As ChargenItem, ByVal chargennummerDefault As String, ByVal noRecalc As Boolean, ByVal userProperties As UserDefinedFieldCollection, ByVal errors As ApplicationStateInfo, Optional etikettSpool As Boolean = True) As ChargenItem
        Dim result As Object = Nothing
        Const functionShortName As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"
        Try
            result = ObjectFactory.ExecuteStaticMethod(functionShortName, "CreateCharge", man, ObjectFactory.Create("belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenItem", chargenItem), chargennummerDefault, noRecalc, userProperties, errors, etikettSpool)
            If result IsNot Nothing Then
                Return DirectCast(result, ChargenItem)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            result = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fügt eine neue Charge ein
    ''' </summary>
    ''' <returns>True, wenn das Einfügen funktioniert hat, sonst False</returns>
    Friend Shared Function InsertCharge(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal verfallsdatum As Date, ByVal errors As ApplicationStateInfo) As Boolean
        ' Forwards with fabelId 0.
        Return InsertCharge(man, artikel, auspraegungId, charge, verfallsdatum, 0, errors)
    End Function
    ''' <summary>
    ''' Fügt eine neue Charge ein
    ''' </summary>
    ''' <returns>True, wenn das Einfügen funktioniert hat, sonst False</returns>
    Friend Shared Function InsertCharge(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal verfallsdatum As Date, ByVal fabelId As Integer, ByVal errors As ApplicationStateInfo) As Boolean
        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If String.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")
        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If

        Dim result As Object = Nothing
        Const functionShortName As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"
        Try
            ' The item is built locally and then converted by ObjectFactory.Create into the
            ' component's ChargenItem type. The user properties passed to InsertCharge come from
            ' the local item, not from the converted one.
            Dim tmpChargenItem As New ChargenItem(man, artikel, auspraegungId, charge) With {.Verfallsdatum = verfallsdatum, .FaBelID = fabelId}
            Dim tmpResultItem As Object = ObjectFactory.Create("belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenItem", tmpChargenItem)
            result = ObjectFactory.ExecuteStaticMethod(functionShortName, "InsertCharge", man, tmpResultItem, tmpChargenItem.UserProperties, errors)
            ' Unlike the InsertCharge without Auspraegung, failures here are neither logged nor
            ' turned into False; they propagate. Only a Nothing result maps to False.
            If result IsNot Nothing Then
                Return CBool(result)
            Else
                Return False
            End If
        Catch ex As Exception
            result = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sofortfreigabe der übergebenen Chargennummer
    ''' </summary>
    Friend Shared Sub ChargeFreigeben(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, errors As ApplicationStateInfo)
        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If String.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        Dim qryObj As Object = Nothing
        Const functionSignature As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"
        Try
            ' Uses the same fixed flags as the overload without Auspraegung, with auspraegungId
            ' inserted after the article. The argument order must match the target signature.
            ObjectFactory.ExecuteStaticMethod(functionSignature, "ChargeFreigeben", man, artikel, auspraegungId, charge, False, False, False, False, 0, errors)
        Catch ex As Exception
            qryObj = Nothing
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Überprüft, ob zu einer referenzierten Menge bereits ein Wareneinsatz erfolgt ist.
    ''' </summary>
    Friend Shared Function ChargenWareneinsatzVorhanden(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal weArtikel As String, ByVal weAuspraegungId As Integer, ByVal weCharge As String) As Boolean
        Dim qryObj As Object = Nothing
        Const functionSignature As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions"
        Try
            ' Passes one Auspraegung ID per article to the BasicFunctions variant. A Nothing
            ' result counts as False.
            qryObj = ObjectFactory.ExecuteStaticMethod(functionSignature, "ChargenWareneinsatzVorhanden", man, artikel, auspraegungId, charge, weArtikel, weAuspraegungId, weCharge)
            If qryObj IsNot Nothing Then
                Return CBool(qryObj)
            End If
            Return False
        Catch ex As Exception
            qryObj = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Auspraegung-aware variant of InsertWareneinsatzCharge. Arguments are forwarded in order,
    ''' Nothing yields False and exceptions propagate.
    ''' </summary>
    Friend Shared Function InsertWareneinsatzCharge(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal weArtikel As String, ByVal weAuspraegungId As Integer, ByVal weCharge As String, ByVal arbeitsplatz As String, ByVal datum As Date, bemerkungen As String, ByVal machineId As String, ByVal wareneinsatzId As Integer) As Boolean
        Dim qryObj As Object = Nothing
        Const functionSignature As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions"
        Try
            qryObj = ObjectFactory.ExecuteStaticMethod(functionSignature, "InsertWareneinsatzCharge", man, artikel, auspraegungId, charge, weArtikel, weAuspraegungId, weCharge, arbeitsplatz, datum, bemerkungen, machineId, wareneinsatzId)
            If qryObj IsNot Nothing Then
                Return CBool(qryObj)
            End If
            Return False
        Catch ex As Exception
            qryObj = Nothing
            Throw
        End Try
    End Function
End Class
