' Own missing logic: helpers of the document import (the twin of 125's BasicPalettenFunctions): the logger, copying the
' mapped import columns of a staging row onto a document or position, and the reference of an MDE document to its
' staging row (property UiBelegReferenz "ImportID=..;ID=..") with the import definition of that import.
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports log4net
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Namespace BusinessLogic
Public Class BasicBelegeFunctions

    Public Shared Function GetLogger() As ILog
        Dim name As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Dim logger As ILog = LogManager.GetLogger(name)
        log4net.Config.XmlConfigurator.ConfigureAndWatch(New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location & ".config"))
        Return logger
    End Function

    ''' <summary>
    ''' Sets the columns named in importSpaltennamen (comma list) of the current staging row on zielObjekt (MdeBeleg,
    ''' MdeBelegPosition, Beleg or BelegPosition). The target comes from the importer's mapping for zielKlasse:
    ''' "&lt;Ignore&gt;" skips the column, "&lt;Code&gt;" hands it to the importer, a USER_ column without mapping sets
    ''' the user field of the same name, any other name the public member. Empty values are skipped; each failure is
    ''' error 25020 in myErrors. importerObject is the BelegImporter or the PostImporter.
    ''' </summary>
    Public Shared Sub SetObjectProperties(ByVal man As Mandant, ByVal rsUi As IGenericRecordset, ByVal zielObjekt As Object,
                                          ByVal zielKlasse As String, ByVal importSpaltennamen As String,
                                          ByVal myErrors As ApplicationStateInfo, ByVal importerObject As Object)
        For Each myFn As String In importSpaltennamen.Split(","c).Select(Function(s) s.Trim())
            If myFn.Length = 0 OrElse Not rsUi.Contains(myFn) Then Continue For
            If rsUi.IsDBNull(myFn) OrElse Info.IsNullOrEmpty(rsUi.GetValue(myFn)) Then Continue For
            Try
                Dim mapping As UiBelegeMapping = importerObject.Mapping
                Dim zPropName As String = mapping.GetZielFeldName(zielKlasse, myFn)
                If String.IsNullOrEmpty(zPropName) AndAlso myFn.StartsWith("USER_", StringComparison.InvariantCultureIgnoreCase) Then zPropName = myFn
                If String.IsNullOrEmpty(zPropName) Then Throw New OfficeLineException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, myFn))

                If String.Equals(zPropName, "<Ignore>", StringComparison.InvariantCultureIgnoreCase) Then
                    Continue For
                ElseIf String.Equals(zPropName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim ok As Boolean
                    If TypeOf importerObject Is PostImporter Then
                        If TypeOf zielObjekt Is Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition Then
                            ok = CType(importerObject, PostImporter).SetBelegPositionProperty(zielObjekt, zPropName, myFn, rsUi)
                        Else
                            ok = CType(importerObject, PostImporter).SetBelegProperty(zPropName, myFn, rsUi)
                        End If
                    ElseIf TypeOf zielObjekt Is MdeBeleg Then
                        ok = CType(importerObject, BelegImporter).SetMdeBelegProperty(zielObjekt, zPropName, myFn, rsUi)
                    Else
                        ok = CType(importerObject, BelegImporter).SetMdeBelegPositionProperty(zielObjekt, zPropName, myFn, rsUi)
                    End If
                    If Not ok Then myErrors.AppendError(25020, String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, myFn))
                ElseIf zPropName.StartsWith("USER_", StringComparison.InvariantCultureIgnoreCase) Then
                    zielObjekt.UserProperties(zPropName).Value = rsUi.GetValue(myFn)
                ElseIf Not UiBasicFunctions.SetPublicValue(zielObjekt, zPropName, rsUi.GetValue(myFn)) Then
                    myErrors.AppendError(25020, String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, myFn))
                End If
            Catch ex As Exception
                myErrors.AppendError(25020, String.Format("{0}: {1}", myFn, ex.Message))
            End Try
        Next
    End Sub

    ''' <summary>Notes on the MDE document which staging row (ImportID, ID) it comes from.</summary>
    Public Shared Sub SetUiReference(ByVal importId As Integer, ByVal rsUi As IGenericRecordset, ByVal eigenschaften As MdeObjektEigenschaften)
        If Not eigenschaften.Contains(UiBelegeKonstanten.UiBelegReferenceName) Then eigenschaften.AddItem(UiBelegeKonstanten.UiBelegReferenceName)
        eigenschaften(UiBelegeKonstanten.UiBelegReferenceName).Wert = String.Format("{0}={1};{2}={3}",
            UiBelegeKonstanten.UiBelegReferencePartImportid, importId, UiBelegeKonstanten.UiBelegReferencePartId, ConversionHelper.ToInt32(rsUi.GetValue("ID")))
    End Sub

    ''' <summary>Reads the staging row noted by SetUiReference; False when the document has no such note.</summary>
    Public Shared Function TryGetUiReference(ByVal eigenschaften As MdeObjektEigenschaften, ByRef importId As Integer, ByRef uiId As Integer) As Boolean
        If eigenschaften Is Nothing OrElse Not eigenschaften.Contains(UiBelegeKonstanten.UiBelegReferenceName) Then Return False
        Dim gefunden As Integer = 0
        For Each part As String In ConversionHelper.ToString(eigenschaften(UiBelegeKonstanten.UiBelegReferenceName).Wert).Split(";"c)
            Dim kv() As String = part.Split("="c)
            If kv.Length <> 2 Then Continue For
            If String.Equals(kv(0).Trim, UiBelegeKonstanten.UiBelegReferencePartImportid, StringComparison.InvariantCultureIgnoreCase) Then
                importId = ConversionHelper.ToInt32(kv(1).Trim) : gefunden += 1
            ElseIf String.Equals(kv(0).Trim, UiBelegeKonstanten.UiBelegReferencePartId, StringComparison.InvariantCultureIgnoreCase) Then
                uiId = ConversionHelper.ToInt32(kv(1).Trim) : gefunden += 1
            End If
        Next
        Return gefunden = 2
    End Function

    ''' <summary>The name of the import definition with which the import importId was staged (abaUIBelege).</summary>
    Public Shared Function ReadImportdefinitionName(ByVal man As Mandant, ByVal importId As Integer, ByRef importdefinition As String) As Boolean
        importdefinition = ConversionHelper.ToString(DataAccess.SqlUIBelege.UIBelegImportImportDefinitionSelectCommand(man, importId).ExecuteScalar())
        Return Not String.IsNullOrEmpty(importdefinition)
    End Function

End Class
End Namespace
