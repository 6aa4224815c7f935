' Extends the engine's serial-number entry with an article number, a long text, a charge and the
' client's user-defined fields, which are fetched lazily from the Mandant on first access. The
' indexer reads and writes those fields by name. Clone produces a separate copy including the
' charge. ToSeriennummernEintrag converts back to a plain entry that carries only the serial
' number.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

''' <summary>
''' Represents methods and properties related to an OfficeLine serial number.
''' </summary>
Public Class Seriennummer
    Inherits SeriennummernEintrag

    Private _man As Mandant
    Private _artikelnummer As String
    Private _langtext As String
    Private _userProperties As UserDefinedFieldCollection
    Private _charge As Charge

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only Seriennummer is taken from the given entry.
    ''' </summary>
    Public Sub New(ByVal man As Mandant, ByVal serienNr As SeriennummernEintrag)
        _man = man
        Seriennummer = serienNr.Seriennummer
    End Sub

    Public Sub New(ByVal man As Mandant, ByVal serienNr As String)
        _man = man
        Seriennummer = serienNr
    End Sub

    Public Property Artikelnummer() As String
        Get
            Return _artikelnummer
        End Get
        Set(ByVal value As String)
            _artikelnummer = value
        End Set
    End Property

    Public Property Langtext() As String
        Get
            Return _langtext
        End Get
        Set(ByVal value As String)
            _langtext = value
        End Set
    End Property

    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            ' Without a Mandant an empty collection is kept; with one, the collection for
            ' "Seriennummer" from its user-defined field manager replaces it.
            If _userProperties Is Nothing Then
                _userProperties = New UserDefinedFieldCollection

                If _man IsNot Nothing Then
                    _userProperties = _man.UserDefinedFieldManager.GetUserDefinedFields("Seriennummer")
                End If

            End If
            Return _userProperties
        End Get
        Friend Set(ByVal value As UserDefinedFieldCollection)
            _userProperties = value
        End Set
    End Property

    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim value As Object = DBNull.Value
            ' Errors from looking up an unknown name are suppressed, so reading an unknown field
            ' yields DBNull.Value and setting one does nothing.
            On Error Resume Next
            Dim prop As UserDefinedField = UserProperties(name)
            On Error GoTo 0

            If prop IsNot Nothing Then
                value = prop.Value
            End If

            Return value
        End Get

        Set(ByVal value As Object)
            On Error Resume Next
            Dim prop As UserDefinedField = UserProperties(name)
            On Error GoTo 0

            If prop IsNot Nothing Then
                prop.Value = value
            End If
        End Set
    End Property

    Public Property Charge() As Charge
        Get
            If _charge Is Nothing Then _charge = New Charge
            Return _charge
        End Get
        Friend Set(ByVal value As Charge)
            _charge = value
        End Set
    End Property

    Public Function Clone() As Seriennummer
        Dim result As New Seriennummer(_man, Seriennummer)
        result.Artikelnummer = Artikelnummer
        result.Langtext = Langtext

        ' Values are copied by name into the clone's own field collection, which it loads from the
        ' same Mandant.
        For Each prop As UserDefinedField In UserProperties
            result.UserProperties(prop.Name).Value = prop.Value
        Next

        ' Charge is read through its getter, so an unset charge is created before being cloned.
        result.Charge = Charge.Clone
        Return result
    End Function

    Public Function ToSeriennummernEintrag() As SeriennummernEintrag
        Dim result As New SeriennummernEintrag
        result.Seriennummer = Seriennummer

        Return result
    End Function

    ''' <summary>
    ''' Shadows hides rather than overrides ToString, so the "article::serial" form appears only
    ''' when called through a Seriennummer reference.
    ''' </summary>
    Public Shadows Function ToString() As String
        Return String.Format("{0}::{1}", _artikelnummer, Seriennummer)
    End Function
End Class
