' The texts of the batch XML export/import (Resources.resx).
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property errExportPathNotLegal() As String
            Get
                Return ResourceManager.GetString("errExportPathNotLegal", Culture)
            End Get
        End Property

        Friend ReadOnly Property errImportPathNotLegal() As String
            Get
                Return ResourceManager.GetString("errImportPathNotLegal", Culture)
            End Get
        End Property

        Friend ReadOnly Property errNoLotProvided() As String
            Get
                Return ResourceManager.GetString("errNoLotProvided", Culture)
            End Get
        End Property

        Friend ReadOnly Property errUnknownSupplier() As String
            Get
                Return ResourceManager.GetString("errUnknownSupplier", Culture)
            End Get
        End Property

        Friend ReadOnly Property errUnknownBestellnummerFromSupplier() As String
            Get
                Return ResourceManager.GetString("errUnknownBestellnummerFromSupplier", Culture)
            End Get
        End Property

        Friend ReadOnly Property msgImportingXMLs() As String
            Get
                Return ResourceManager.GetString("msgImportingXMLs", Culture)
            End Get
        End Property

        Friend ReadOnly Property errNoSupplierCodeForKonto() As String
            Get
                Return ResourceManager.GetString("errNoSupplierCodeForKonto", Culture)
            End Get
        End Property

        Friend ReadOnly Property errNoSourceLot() As String
            Get
                Return ResourceManager.GetString("errNoSourceLot", Culture)
            End Get
        End Property

        Friend ReadOnly Property statusInitChargeHierarchie() As String
            Get
                Return ResourceManager.GetString("statusInitChargeHierarchie", Culture)
            End Get
        End Property

    End Module
End Namespace
