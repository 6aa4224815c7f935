Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Shared


''' <summary>
''' Definiert Container für Ladungstraeger sowie deren Laden/Speichern
''' </summary>
''' <remarks>
''' Die Formulare sollen einen Beleg als Quelle für Paletten übergeben bekommen
''' Dieser Beleg muss Container bereitstellen der auch abgelegt werden kann
''' 
''' 07.12.2010 created
''' </remarks>
Public Interface ILadungstraegerContainer

#Region "Init..."
    ''' <summary>
    ''' Initialisiert die Collection des Containers auf Basis des OF-Ladungstraeger-Formulars
    ''' </summary>
    ''' <param name="beleg"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 07.12.2010 created
    ''' </history>
    Sub Init(beleg As Beleg)
''' <summary>
''' Initialisiert die Collection des Containers auf Basis einer BelegID
''' </summary>
''' <param name="belid"></param>
''' <remarks></remarks>
''' <history>
''' 07.12.2010 created
''' </history>
    Sub Init(belid As Long, sessionId As Int32, machinenNr as String)

#End Region

#Region "Load"
''' <summary>
''' Laedt die Ladungstraeger/Lagentrenner zu einem Beleg
''' </summary>
''' <param name="belId"></param>
''' <remarks></remarks>
''' <history>
''' 07.12.2010 created
''' </history>
    Function Load(man As Mandant, belId As Long, sessionID as Int32, maschinenNr as string) As Boolean

#End Region

#Region "Save"
''' <summary>
''' Speichert alle Ladungstraeger zu einer Palette, die einem Beleg zugeordnet sind
''' </summary>
''' <param name="man">Mandant</param>
''' <param name="errors">Fehler</param>
''' <returns></returns>
''' <history>07.12.2010 Created</history>
''' 
    Function Save(man As Mandant,errors as ApplicationStateInfo) As Boolean
#End Region

#Region "Copy"
''' <summary>
''' Kopiert die Ladungsträger zu einem Beleg
''' </summary>
''' <param name="man"></param>
''' <param name="sourceContainer"></param>
''' <remarks></remarks>
''' <history>07.12.2010 created</history>
''' 
    Sub CopyValues(man As Mandant,ByVal sourceContainer as ILadungstraegerContainer)
#End Region

#Region "Get LadungstraegerCol mtVerursacher"
''' <summary>
''' Gibt die Ladungstraegercol eines Beleges zurück selektiert nach dem Verursacher des Ladungstraegers
''' </summary>
''' <param name="verursacher"></param>
''' <returns></returns>
''' <remarks></remarks>
''' <history>
''' 07.12.2010 created
''' </history>
    Function GetLadungstraegerCol(man as Mandant, verursacher As PalettenEnum.AbfLadungstraegerVerursacher) As LadungstraegerCollectionBase

#End Region

End Interface
