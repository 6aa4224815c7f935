Imports System
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class MdeSollBelegeColorDefinitionHelper
    Inherits ColorDefinitionHelper

    Public Sub New(man As Mandant)
        MyBase.New(man)
    End Sub

    ''' <summary>
    ''' Colours only positions that have neither a numeric nor a hex colour yet. A position that
    ''' already has either one keeps both unchanged.
    ''' </summary>
    Public Sub UpdateMdeBelegePositionenColors(mdeBeleg As MdeBeleg)

        For Each mdePos As MdeBelegPosition In mdeBeleg.MdePositionen
            If mdePos.FarbeID <> 0 Then
                Continue For
            End If
            If Not String.IsNullOrWhiteSpace(mdePos.FarbeIDHex) Then
                Continue For
            End If
            UpdateMdeBelegePositionenColors(mdePos)

        Next
    End Sub

    ''' <summary>
    ''' Always overwrites both colours of the position. The position row is evaluated first,
    ''' then each reference row in order. A reference with a positive colour or a non-blank hex
    ''' replaces that value, so the last such reference wins, and numeric and hex are decided
    ''' independently.
    ''' </summary>
    Public Sub UpdateMdeBelegePositionenColors(mdePos As MdeBelegPosition)
        mdePos.FarbeID = GetColor("abaMdeBelegePositionen", SqlMdeBelegPosition.getClauseMdePos(_man, mdePos, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD).ToString())
        mdePos.FarbeIDHex = GetColorHex("abaMdeBelegePositionen", SqlMdeBelegPosition.getClauseMdePos(_man, mdePos, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD).ToString())
        Dim colorpos As Integer
        Dim colorposHex As String
        For Each posref As MdePositionReferenz In mdePos.MdePosReferenzen
            colorpos = GetColor("abaMdeBelegePositionenReferenz", SqlMdeBelegPositionReferenz.getClause(_man, posref, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD).ToString())
            colorposHex = GetColorHex("abaMdeBelegePositionenReferenz", SqlMdeBelegPositionReferenz.getClause(_man, posref, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD).ToString())
            If colorpos > 0 Then
                mdePos.FarbeID = colorpos
            End If
            If Not String.IsNullOrWhiteSpace(colorposHex) Then
                mdePos.FarbeIDHex = colorposHex
            End If
        Next
    End Sub

End Class
