Imports System
Namespace Entity

    ''' <summary>
    ''' Immutable tolerance record. All fields are read-only and set once in the constructor.
    ''' </summary>
    Public Class MdeBelegartToleranzItem

        Public ReadOnly Id As Integer
        Public ReadOnly Kennzeichen As String
        Public ReadOnly Mandant As Short
        Public ReadOnly KtoGruppe As String
        Public ReadOnly Kto As String
        Public ReadOnly Artikelgruppe As String
        Public ReadOnly Artikelnummer As String
        Public ReadOnly AuspraegungId As Integer
        Public ReadOnly Mengeneinheit As String

        ''' <summary>
        ''' Percentages are nullable. Nothing carries no value and is not the same as 0.
        ''' </summary>
        Public ReadOnly UnterlieferungProzent As Decimal?
        Public ReadOnly UeberlieferungProzent As Decimal?
        Public ReadOnly Aktiv As Boolean
        Public ReadOnly AbweichenderModus As MdeEnum.MdeToleranzModus
        Public ReadOnly Kommentar As String

        ''' <summary>
        ''' Arguments map one-to-one onto the fields of the same name. No value is checked or
        ''' normalised here.
        ''' </summary>
        Public Sub New(id As Integer, kennzeichen As String, mandant As Short, ktoGruppe As String, kto As String, artikelgruppe As String, artikelnummer As String, auspraegungId As Integer, mengeneinheit As String, unterlieferungProzent As Decimal?, ueberlieferungProzent As Decimal?, aktiv As Boolean, abweichenderModus As MdeEnum.MdeToleranzModus, kommentar As String)
            Me.Id = id
            Me.Kennzeichen = kennzeichen
            Me.Mandant = mandant
            Me.KtoGruppe = ktoGruppe
            Me.Kto = kto
            Me.Artikelgruppe = artikelgruppe
            Me.Artikelnummer = artikelnummer
            Me.AuspraegungId = auspraegungId
            Me.Mengeneinheit = mengeneinheit
            Me.UnterlieferungProzent = unterlieferungProzent
            Me.UeberlieferungProzent = ueberlieferungProzent
            Me.AbweichenderModus = abweichenderModus
            Me.Aktiv = aktiv
            Me.Kommentar = kommentar
        End Sub
    End Class
End Namespace
