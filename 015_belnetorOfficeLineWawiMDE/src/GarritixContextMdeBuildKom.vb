Imports System
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' GarritixContext ableiten vom GarritixBaseEngine, um im jeweiligen GarritixContext
''' Daten ablegen zu können.
''' </summary>
''' <remarks>Diese Datei durch das Einfügen einer neuen Klasse hinzufügen in Projektdatei.</remarks>
Public Class GarritixContextMdeBuildKom
	Inherits Renlarex.OfficeLine.Engine.GarritixContextEngine

#Region "Member"

       Private _errors As ApplicationStateInfo
       Private _mdeBuildKom As MdeBuildKomm
       Private _cancel As Boolean

#End Region

       Public Sub New(ByVal mdeBuildKom As MdeBuildKomm, ByVal errors As ApplicationStateInfo)
           _mdeBuildKom = mdeBuildKom
           _errors = errors
       End Sub


#Region "Properties"

	Public Property Cancel As Boolean
		Get
			Return _cancel
		End Get
		Set(ByVal value As Boolean)
			_cancel = value
		End Set
	End Property

       Public ReadOnly Property Errors() As ApplicationStateInfo
           Get
               If _errors Is Nothing Then _errors = New ApplicationStateInfo
               Return _errors
           End Get
       End Property

       Public ReadOnly Property MdeBuildKom As MdeBuildKomm
           Get
               Return _mdeBuildKom
           End Get
       End Property

#End Region

End Class
   
