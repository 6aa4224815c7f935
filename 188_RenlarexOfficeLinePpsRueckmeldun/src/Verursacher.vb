' Represents one demand originator loaded from a reader row. VerursacherRead fills the handle,
' type, reference, base quantity and feedback and batch handles. When the row has no feedback
' handle, it sets Termin from a lookup chosen by originator type. MemberwiseCopyFrom duplicates
' those fields plus the stock quantity and sub-reference from another instance.
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data

Public Class Verursacher
    Inherits BedarfVerursacherBasis

    ''' <summary>
    ''' Not filled by VerursacherRead; it changes only through the MengeLager setter or
    ''' MemberwiseCopyFrom.
    ''' </summary>
    Private _mengeLager As Decimal
    Private _mengeBasisZugeordnet As Decimal
    Private _mengeBasisSollFromFA As Decimal
    Private _termin As DateTime
    Private _rueckmeldungsHandle As Integer
    Private _batchHandle As Integer

    Public Property MengeLager() As Decimal
        Get
            Return _mengeLager
        End Get
        Set(ByVal value As Decimal)
            _mengeLager = value
        End Set
    End Property

    Public Property RueckmeldungsHandle() As Integer
        Get
            Return _rueckmeldungsHandle
        End Get
        Set(ByVal Value As Integer)
            _rueckmeldungsHandle = Value
        End Set
    End Property

    Public Property BatchHandle() As Integer
        Get
            Return _batchHandle
        End Get
        Set(ByVal Value As Integer)
            _batchHandle = Value
        End Set
    End Property

    Public Property Termin() As DateTime
        Get
            Return _termin
        End Get
        Set(ByVal Value As DateTime)
            _termin = Value
        End Set
    End Property

    Friend Function VerursacherRead(ByVal mandant As Mandant, ByVal readerVerursacher As IGenericReader) As Boolean

        Me.VerursacherHandle = readerVerursacher.GetInt32("VerursacherId")
        ' The column is read as Int16 and widened to Integer before converting to the enum,
        ' matching how the enum's values are compared.
        Me.VerursacherTyp = CType(CInt(readerVerursacher.GetInt16("Verursachertyp")), DispositionBedarfsverursacher)

        Me.ReferenzHandle = readerVerursacher.GetInt32("ReferenzID")

        Me.MengeBasis = readerVerursacher.GetDecimal("MengeBasis")

        Me.RueckmeldungsHandle = readerVerursacher.GetInt32("RueckmeldungID")

        Me.BatchHandle = readerVerursacher.GetInt32("BatchID")

        ' Termin is assigned only when RueckmeldungID is 0. Otherwise it keeps whatever value it
        ' already had, which is DateTime's default on a fresh instance.
        If Me.RueckmeldungsHandle = 0 Then
            Select Case Me.VerursacherTyp
                Case DispositionBedarfsverursacher.FertigungsauftragPosition
                    ' Builds the filter text by concatenation. For example, mandant Id 1 and
                    ' handle 4711 give "Mandant = 1 AND BelId = 4711". Today is passed as the last
                    ' argument.
                    Me.Termin = mandant.MainDevice.Lookup.GetDateTime("Sollendtermin", "ELBELORPpsFaBelege", "Mandant = " & CInt(mandant.Id) & " AND BelId = " & Me.VerursacherHandle, Today)
                Case DispositionBedarfsverursacher.Kundenauftragposition
                    ' For customer order positions the handle is matched against BelPosId, and
                    ' Liefertermin supplies the date.
                    Me.Termin = mandant.MainDevice.Lookup.GetDateTime("Liefertermin", "ELBELORVkBelegePositionen", "Mandant = " & CInt(mandant.Id) & " AND BelPosId = " & Me.VerursacherHandle, Today)
                Case Else
                    Me.Termin = Today
            End Select
        End If

        ' The result is always True, so callers cannot use it to detect a failed read.
        Return True
    End Function

    Public Overloads Sub MemberwiseCopyFrom(ByVal verursacherSource As Verursacher)
        Me.VerursacherHandle = verursacherSource.VerursacherHandle
        Me.VerursacherTyp = verursacherSource.VerursacherTyp
        Me.ReferenzHandle = verursacherSource.ReferenzHandle
        ' ReferenzSubHandle is copied here although VerursacherRead never sets it.
        Me.ReferenzSubHandle = verursacherSource.ReferenzSubHandle

        Me.MengeBasis = verursacherSource.MengeBasis
        Me.MengeLager = verursacherSource.MengeLager

        Me.RueckmeldungsHandle = verursacherSource.RueckmeldungsHandle
        Me.BatchHandle = verursacherSource.BatchHandle
        Me.Termin = verursacherSource.Termin
    End Sub

End Class
