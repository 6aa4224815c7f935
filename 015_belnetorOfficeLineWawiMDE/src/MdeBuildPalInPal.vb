' Builds a pallet-in-pallet MDE document on top of MdeBuildBase. Initialization passes its
' arguments unchanged to the base class, bInitBeleg keeps the add-in object it is given, and the
' class declares progress-meter and status events that listeners can subscribe to.
Imports System.Data.SqlClient
Imports belnetor.Sage100.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Engine


Public Class MdeBuildPalInPal
    Inherits MdeBuildBase

#Region "Fields"
    Private Const _modulname As String = "MdeBuildPalInPal"
    ''' <summary>
    ''' Assigned only by bInitBeleg and stays Nothing until that call.
    ''' </summary>
    Private _addInPalInPal As Object
#End Region

#Region "Construction and Initialization"
    ''' <summary>
    ''' The result is exactly what the base initialization returns, with no extra setup.
    ''' </summary>
    Public Overrides Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        Return MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)
    End Function
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The add-in is passed ByRef but never reassigned, so the caller's variable is unchanged.
    ''' Returns True for any input, including Nothing.
    ''' </summary>
    Public Function bInitBeleg(ByRef addIn As Object) As Boolean

        _addInPalInPal = addIn
        Return True

    End Function

    Public Function SavePaletten(ByVal useOwnTransaction As Boolean, ByVal silentValidation As Boolean) As Boolean

        Return True

    End Function


#End Region

#Region "Private Methods"

#End Region


#Region "Task Progress Routines"
    ''' <summary>
    ''' Each event uses EventHandler(Of T), so handlers receive the sender plus the matching
    ''' arguments type.
    ''' </summary>
    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)
    Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)
    Public Event StatusReset As EventHandler(Of EventArgs)

#End Region

End Class
