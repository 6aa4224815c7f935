Imports System.Collections.ObjectModel

Namespace Entity.GrobplanGrundproduktion
    ''' <summary>
    ''' Intervals keyed by the interval text. RecalcBestandIntervallanfang walks them in insertion
    ''' order, so they must be added in ascending date order.
    ''' </summary>
    Public Class GrobplanIntervallGrundproduktionCollection
        Inherits KeyedCollection(Of String, GrobplanIntervallGrundproduktion)

        Public Sub New()
            ' not needed
        End Sub


        Public Overloads Sub Add(ByVal intervall As GrobplanIntervallGrundproduktion)
            MyBase.Add(intervall)
        End Sub


        Public Overloads Sub Clear()
            MyBase.Clear()
        End Sub

        Public Overloads Function Exists(ByVal key As String) As Boolean
            Return Contains(key)
        End Function

        Protected Overrides Function GetKeyForItem(ByVal item As GrobplanIntervallGrundproduktion) As String
            Return item.CollectionKey
        End Function

        ''' <param name="intervall">ab diesem Intervall erfolgt die Neuberechnung.
        ''' Der Bestand zu Beginn dieses Intervalls kann manuell angepasst sein und wird nicht neu berechnet.</param>
        ''' <param name="bestandIntervallanfang">der angepasste Bestand zu Beginn von "intervall"</param>
        Public Sub RecalcBestandIntervallanfang(ByVal intervall As Date, ByVal bestandIntervallanfang As Decimal)
            ' Stock is carried forward: each later interval opens with the previous opening stock
            ' plus the previous fine-plan receipt minus the previous base production. Example: 100
            ' + 50 - 30 = 120. Intervals before the given date are left unchanged.
            Dim bestand As Decimal = bestandIntervallanfang
            Dim letztZugangLtFeinplan As Decimal = 0
            Dim letzteGrundproduktionsmenge As Decimal = 0
            For Each grobplanIntervallGrundproduktion As GrobplanIntervallGrundproduktion In Me
                If grobplanIntervallGrundproduktion.Intervall.Intervall < intervall Then
                    Continue For
                ElseIf grobplanIntervallGrundproduktion.Intervall.Intervall = intervall Then
                    ' The start interval takes the given value as is, without recalculating it.
                    grobplanIntervallGrundproduktion.BestandIntervallanfang = bestandIntervallanfang
                Else
                    grobplanIntervallGrundproduktion.BestandIntervallanfang = bestand + letztZugangLtFeinplan - letzteGrundproduktionsmenge
                End If
                bestand = grobplanIntervallGrundproduktion.BestandIntervallanfang
                letztZugangLtFeinplan = grobplanIntervallGrundproduktion.ZugangFeinplan
                letzteGrundproduktionsmenge = grobplanIntervallGrundproduktion.Grundproduktionsmenge
            Next  ' grobplanIntervallGrundproduktion
        End Sub

        Public ReadOnly Property Dirty() As Boolean
            Get
                For Each grobplanIntervallGrundproduktion As GrobplanIntervallGrundproduktion In Me
                    If grobplanIntervallGrundproduktion.Dirty = True Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gibt eine Liste mit allen Arbeitsplätzen der Grundprodukte zurück.
        ''' </summary>
        ''' <value>
        ''' Gibt eine Liste mit allen Arbeitsplätzen der Grundprodukte zurück.
        ''' </value>
        Public ReadOnly Property Arbeitsplatze As GrobplanIntervallGrundproduktionApCollection
            Get
                Dim apCol As GrobplanIntervallGrundproduktionApCollection = New GrobplanIntervallGrundproduktionApCollection
                For Each grobplanIntervallGrundproduktion As GrobplanIntervallGrundproduktion In Me
                    For Each grundproduktionAp As GrobplanIntervallGrundproduktionAp In grobplanIntervallGrundproduktion.GrobplanIntervallGrundproduktionApIndustrieCollection
                        ' Only the first occurrence of each workplace across all intervals is
                        ' kept. The clone is bound to that interval's parent, so its capacity is
                        ' that interval's capacity. IDs are assigned again, from 1 up.
                        If apCol.Exists(grundproduktionAp.Arbeitsplatz) Then
                            Continue For
                        End If
                        Dim ap As GrobplanIntervallGrundproduktionAp = grundproduktionAp.Clone(grundproduktionAp.Parent)
                        apCol.Add(ap)
                    Next
                Next
                Return apCol
            End Get
        End Property

    End Class
End Namespace
