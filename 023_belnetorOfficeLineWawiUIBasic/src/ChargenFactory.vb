Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports System.Windows.Forms
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration

''' <summary>
''' Calls the batch module by late binding. The type name, method name and argument list are
''' resolved only at run time, so a mismatch shows up as an exception here rather than at compile
''' time.
''' </summary>
Public Class ChargenFactory

#Region "ChargenFunctions"

    ''' <summary>
    ''' Erzeugt eine Charge. Führt dabei eine Lizenzprüfung durch.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="artikel"></param>
    ''' <param name="charge"></param>
    ''' <param name="verfallsdatum"></param>
    ''' <param name="errors"></param>
    ''' <returns></returns>
    Friend Shared Function ChargenFunctionsInsertCharge(ByVal man As Mandant, ByVal artikel As String, ByVal charge As String, ByVal verfallsdatum As DateTime,
                                               ByVal langtext As String, ByVal maschinennummer As String, ByVal faid As Integer, ByVal schichtID As Integer, ByVal produktionsdatum As DateTime, ByVal userProperties As UserDefinedFieldCollection, ByVal errors As ApplicationStateInfo) As Boolean
        ' An empty string is rejected the same way as Nothing, and both raise
        ' ArgumentNullException.
        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If String.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        Dim bRes As Object = Nothing

        ' Holds the module name and type name of the target class. The same string is repeated in
        ' every method of this class.
        Dim methode As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"

        Try

            ' The array is matched to the target's parameters by position, so its order and types
            ' must follow the InsertCharge signature. The result is converted to Boolean.
            bRes = ObjectFactory.ExecuteStaticMethod(methode, "InsertCharge",
                                              New Object() {man, artikel, charge, verfallsdatum, langtext, maschinennummer, faid, schichtID, produktionsdatum, userProperties, errors})

            Return Renlarex.Core.Tools.ConversionHelper.ToBoolean(bRes)

        Catch ex As Exception
            bRes = Nothing
            ' Throw without an argument keeps the original stack trace of the late-bound call.
            Throw

        End Try


    End Function

    ''' <summary>
    ''' Schaltet alle bestehenden Chargen eines Artikel auf Freigabe. Es wird eine Lizenz geprüft.
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="artikel">Artikelnummer</param>
    ''' <returns>True wenn funktioniert. Es wird eine Exception geworfen, wenn keine Charge angelegt werden kann.</returns>
    ''' <exception cref="ArgumentNullException">
    ''' Artikel oder Charge nicht angegeben.
    ''' </exception> 
    ''' <exception cref="InvalidOperationException">
    ''' Lizenz abgelaufen.
    ''' </exception> 

    Friend Shared Function ChargenFunctionsArtikelChargeSofortFreigeben(ByVal man As Mandant, ByVal artikel As String) As Boolean

        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")

        Dim bRes As Object = Nothing

        Dim methode As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"

        Try

            bRes = ObjectFactory.ExecuteStaticMethod(methode, "ArtikelChargeSofortFreigeben",
                                               New Object() {man, artikel})

            Return Renlarex.Core.Tools.ConversionHelper.ToBoolean(bRes)

        Catch ex As Exception
            bRes = Nothing
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Schaltet Charge frei. Es wird eine Lizenz geprüft.
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="artikel">Artikelnummer</param>
    ''' <param name="charge">Chargen-Nummer</param>
    ''' <param name="errors">Errors Object default Nothing</param>    
    ''' <exception cref="ArgumentNullException">
    ''' Artikel oder Charge nicht angegeben.
    ''' </exception> 
    ''' <exception cref="InvalidOperationException">
    ''' Lizenz abgelaufen.
    ''' </exception> 
    Friend Shared Sub ChargenFunctionsChargeFreigeben(ByVal man As Mandant, ByVal artikel As String, ByVal charge As String, ByVal errors As ApplicationStateInfo)
        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If String.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        Dim bRes As Object = Nothing

        Dim methode As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"

        Try

            ' The return value is discarded, so results reach the caller only through errors or an
            ' exception. The fixed False and 0 values are passed on every call.
            ObjectFactory.ExecuteStaticMethod(methode, "ChargeFreigeben",
                                                New Object() {man, artikel, charge, False, False, False, False, 0, errors})

        Catch ex As Exception
            bRes = Nothing
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Same as the overload above, but it also passes auspraegungId, placed third in the argument
    ''' array between artikel and charge. The positions of the fixed values shift by one
    ''' accordingly.
    ''' </summary>
    Friend Shared Sub ChargenFunctionsChargeFreigeben(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal errors As ApplicationStateInfo)

        If String.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If String.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        Dim bRes As Object = Nothing

        Dim methode As String = "belnetor.OfficeLine.Wawi.RENROZO.Chargen, belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions"

        Try

            ObjectFactory.ExecuteStaticMethod(methode, "ChargeFreigeben",
                                                New Object() {man, artikel, auspraegungId, charge, False, False, False, False, 0, errors})

        Catch ex As Exception
            bRes = Nothing
            Throw

        End Try

    End Sub

#End Region


End Class
