' Own missing logic: helpers of the pallet import (the twin of 171's BasicAbsatzFunctions): the logger, copying the
' mapped import columns of a staging row onto a pallet or pallet position, and the quantity kind of an article's unit.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports log4net
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Namespace BusinessLogic
Public Class BasicPalettenFunctions

    Public Shared Function GetLogger() As ILog
        Dim name As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Dim logger As ILog = LogManager.GetLogger(name)
        log4net.Config.XmlConfigurator.ConfigureAndWatch(New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location & ".config"))
        Return logger
    End Function

    ''' <summary>
    ''' Sets the columns named in importSpaltennamen (comma list) of the current staging row on zielObjekt (IPalette or
    ''' IPalettePosition). The target comes from the importer's mapping for zielKlasse: "&lt;Ignore&gt;" skips the
    ''' column, "&lt;Code&gt;" hands it to the importer, a USER_ column without mapping sets the user field of the same
    ''' name, any other name the public member. Empty values are skipped; each failure is error 25020 in myErrors.
    ''' </summary>
    Public Shared Sub SetObjectProperties(ByVal man As Mandant, ByVal rsUi As IGenericRecordset, ByVal zielObjekt As Object,
                                          ByVal zielKlasse As String, ByVal importSpaltennamen As String,
                                          ByVal myErrors As ApplicationStateInfo, ByVal importerObject As PalettenImporter)
        For Each myFn As String In importSpaltennamen.Split(","c).Select(Function(s) s.Trim())
            If myFn.Length = 0 OrElse Not rsUi.Contains(myFn) Then Continue For
            If rsUi.IsDBNull(myFn) OrElse Info.IsNullOrEmpty(rsUi.GetValue(myFn)) Then Continue For
            Try
                Dim zPropName As String = importerObject.Mapping.GetZielFeldName(zielKlasse, myFn)
                Dim istUserFeld As Boolean = myFn.StartsWith("USER_", StringComparison.InvariantCultureIgnoreCase)
                If String.IsNullOrEmpty(zPropName) AndAlso istUserFeld Then zPropName = myFn
                If String.IsNullOrEmpty(zPropName) Then Throw New OfficeLineException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, myFn))

                If String.Equals(zPropName, "<Ignore>", StringComparison.InvariantCultureIgnoreCase) Then
                    Continue For
                ElseIf String.Equals(zPropName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim ok As Boolean
                    If TypeOf zielObjekt Is IPalettePosition Then
                        ok = importerObject.SetPalettePositionProperty(CType(zielObjekt, IPalettePosition), zPropName, myFn, rsUi)
                    Else
                        ok = importerObject.SetPaletteProperty(CType(zielObjekt, IPalette), zPropName, myFn, rsUi)
                    End If
                    If Not ok Then myErrors.AppendError(25020, String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, myFn))
                ElseIf zPropName.StartsWith("USER_", StringComparison.InvariantCultureIgnoreCase) Then
                    zielObjekt.UserDefinedProperty(zPropName) = rsUi.GetValue(myFn)
                ElseIf Not UiBasicFunctions.SetPublicValue(zielObjekt, zPropName, rsUi.GetValue(myFn)) Then
                    myErrors.AppendError(25020, String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, myFn))
                End If
            Catch ex As Exception
                myErrors.AppendError(25020, String.Format("{0}: {1}", myFn, ex.Message))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The quantity kind whose unit of the article is mengeneinheit (base, stock, sales, sales packaging unit, compared
    ''' ignoring case); Nothing when the article has no such unit.
    ''' </summary>
    Public Shared Function GetMengenartFromMengeneinheit(ByVal man As Mandant, ByVal artikelnummer As String, ByVal mengeneinheit As String) As Nullable(Of ArtikelMengenart)
        Dim artikel As New ArtikelHelperOL(man, artikelnummer, 0, Nothing)
        Dim einheiten As New List(Of KeyValuePair(Of String, ArtikelMengenart)) From {
            New KeyValuePair(Of String, ArtikelMengenart)(artikel.Basismengeneinheit, ArtikelMengenart.Basismengeneinheit),
            New KeyValuePair(Of String, ArtikelMengenart)(artikel.Lagermengeneinheit, ArtikelMengenart.LagerMengeneinheit),
            New KeyValuePair(Of String, ArtikelMengenart)(artikel.Verkaufsmengeneinheit, ArtikelMengenart.VerpackungsMengeneinheit),
            New KeyValuePair(Of String, ArtikelMengenart)(artikel.VerpackungseinheitVK, ArtikelMengenart.VerpackungsMengeneinheitVK)}
        For Each e In einheiten
            If String.Equals(e.Key, mengeneinheit, StringComparison.InvariantCultureIgnoreCase) Then Return e.Value
        Next
        Return Nothing
    End Function

End Class
End Namespace
