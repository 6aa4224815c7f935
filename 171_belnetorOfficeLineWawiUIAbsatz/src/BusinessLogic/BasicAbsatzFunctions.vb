' Copies values from one import recordset row onto a Plan or PlanPosition, using the mandant's
' column-to-property mapping, and supplies a log4net logger for the assembly. SetObjectProperties
' walks the comma-separated list of import columns and looks each one up in the mapping through
' UIAbsatzDataProvider. Depending on the mapped name, it skips the column, hands it to the
' AbsatzImporter, or sets a public property by name. A failure on a single column is collected in
' the ApplicationStateInfo as error 25020 and does not stop the loop.
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports log4net
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Absatzplanung
Imports Renlarex.Core.Tools
Namespace BusinessLogic
Public Class BasicAbsatzFunctions
    ''' <summary>
    ''' Spaltenwerte des angegebenen Datensatzes in die Properties des Zielobjektes setzen
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="rsUi"></param>
    ''' <param name="zielObjekt"></param>
    ''' <param name="zielKlasse"></param>
    ''' <param name="importSpaltennamen">Auswahl der zu ladenden Importeigenschaften</param>
    ''' <param name="myErrors"></param>
    Public Shared Sub SetObjectProperties(ByVal man As Mandant, ByVal rsUi As IGenericRecordset, _
                                          ByVal zielObjekt As Object, _
                                          ByVal zielKlasse As String, ByVal importSpaltennamen As String, _
                                          ByVal myErrors As ApplicationStateInfo, ByVal importerObject As Object)

        ' Only these four arguments are checked; myErrors must be non-null whenever a column can
        ' fail, since every failure is appended to it.
        If man Is Nothing Then Throw New ArgumentNullException("man")
        If importerObject Is Nothing Then Throw New ArgumentNullException("importerObject")

        If zielObjekt Is Nothing Then Throw New ArgumentNullException("zielObjekt")
        If rsUi Is Nothing Then Throw New ArgumentNullException("rsUi")

        Dim myFn As String
        Dim zPropName As String
        Dim myPlan As Plan = Nothing
        Dim myPlanPos As PlanPosition = Nothing

        ' From here on exactly one of myPlan and myPlanPos is set, and the <Code> branch uses it
        ' to pick the importer method; any other target type is rejected before a column is read.
        If TypeOf zielObjekt Is Plan Then
            myPlan = CType(zielObjekt, Plan)
        ElseIf TypeOf zielObjekt Is PlanPosition Then
            myPlanPos = CType(zielObjekt, PlanPosition)
        Else
            Throw New NotSupportedException(String.Format("Zielobjekt-Typ '{0}' wird nicht unterstützt.", zielObjekt.GetType.ToString))
        End If


        Dim myAnzFelder As Short
        ' The loop bound comes from Expression.Count on the comma list, and each item is fetched
        ' by its 1-based index with Expression.Parse; the Trim handles lists joined with ", " as
        ' the data provider builds them.
        myAnzFelder = CShort(Expression.Count(importSpaltennamen, ","))

        Dim myIdx As Short
        For myIdx = 1 To myAnzFelder
            myFn = Expression.Parse(importSpaltennamen, myIdx, ",")
            myFn = Trim(myFn)
            If Not Info.IsNullOrEmpty(myFn) Then
                If rsUi.Contains(myFn) Then

                    ' Spaltenwert setzen
                    ' ist der Inhalt des Feldes in Import leer wird nichts aktualisiert

                    If (Not rsUi.IsDBNull(myFn)) AndAlso (Not Info.IsNullOrEmpty(rsUi.GetValue(myFn))) Then
                        Try
                            zPropName = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetPropertyName(man, zielKlasse, myFn)

                            ' A missing mapping is thrown here but caught by the Catch below, so
                            ' it becomes one 25020 entry for this column and the loop moves on.
                            If String.IsNullOrEmpty(zPropName) Then Throw New OfficeLineException(String.Format(My.Resources.errNoMappingDefinedImportspalteX0TypeX1, myFn, zielKlasse))

                            ''' 1. Feld soll ignoriert werden -> Feld importieren einfach ignorieren
                            If String.Equals(zPropName, "<Ignore>", StringComparison.InvariantCultureIgnoreCase) Then
                                Continue For
                                ''' 2. Übertragung an Code - Code-Anpassungen erfolgen durch Importer selbst
                            ElseIf String.Equals(zPropName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
                                ' The importer receives the literal "<Code>" as property name,
                                ' plus the column name and the recordset, and reads the value
                                ' itself; if importerObject is not an AbsatzImporter, the cast
                                ' fails and is recorded as a 25020 error.
                                If myPlanPos IsNot Nothing Then
                                    If Not CType(importerObject, AbsatzImporter).SetPlanPositionProperty(myPlanPos, zPropName, myFn, rsUi) Then
                                        Dim msg As String = String.Format(My.Resources.EigenschaftX0SetzenFehlgeschlagenX1, zPropName, "")
                                        myErrors.AppendError(25020, msg)
                                    End If
                                ElseIf myPlan IsNot Nothing Then
                                    If Not CType(importerObject, AbsatzImporter).SetPlanProperty(myPlan, zPropName, myFn, rsUi) Then
                                        Dim msg As String = String.Format(My.Resources.EigenschaftX0SetzenFehlgeschlagenX1, zPropName, "")
                                        myErrors.AppendError(25020, msg)
                                    End If
                                End If
                            ElseIf (Len(zPropName) > Len("USER_")) AndAlso String.Equals(Left(zPropName, Len("USER_")), "USER_", StringComparison.InvariantCultureIgnoreCase) Then
                                'User-Felder besitzen keinen internen Typ
                            Else
                                ' SetPublicValue sets the property named by the mapping to the raw
                                ' recordset value; a False result is reported with the import
                                ' column name, not the property name.
                                If Not UiBasicFunctions.SetPublicValue(zielObjekt, zPropName, rsUi.GetValue(myFn)) Then
                                    Dim msg As String = String.Format(My.Resources.EigenschaftX0SetzenFehlgeschlagenX1, myFn, "")
                                    myErrors.AppendError(25020, msg)
                                End If
                            End If

                        Catch ex As Exception
                            Dim msg As String = String.Format(My.Resources.EigenschaftX0SetzenFehlgeschlagenX1, myFn, ex.Message)
                            myErrors.AppendError(25020, msg)
                        End Try
                    Else
                        Continue For
                    End If
                End If
            End If
        Next myIdx
    End Sub

    ''' <summary>
    ''' Each call reconfigures log4net from the file next to the executing assembly (its location
    ''' plus ".config") and watches that file for changes, then returns the logger named after the
    ''' assembly.
    ''' </summary>
    Public Shared Function GetLogger() As ILog
        Dim name As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Dim logger As log4net.ILog = LogManager.GetLogger(name)
        Dim configFileName As String = System.Reflection.Assembly.GetExecutingAssembly.Location & ".config"
        log4net.Config.XmlConfigurator.ConfigureAndWatch(New System.IO.FileInfo(configFileName))
        Dim initOK As Boolean = True
        If logger.IsInfoEnabled Then
            logger.InfoFormat("Logger '{0}' initialisiert.", name)
        End If
        Return logger
    End Function
End Class
End Namespace
