' A batch entry extends the engine's batch record with a display index, two running numbers and
' user-defined fields. These fields are loaded lazily for the "Charge" table through the Mandant.
' A name-keyed default property reads and writes them without failing on unknown names. Clone
' copies the whole entry, while ToChargenEintrag reduces it back to the base record with only
' batch, quantity and stock handle.
Imports obvetorEnum
Imports Renlarex.OfficeLine.Core.Engine.Interface
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class Charge
    Inherits ChargenEintrag

    Private _man As Mandant
    Private _anzeigeIndex As Integer
    Private _lfdNummerInCharge As Integer
    Private _lfdNummerInArtikelCharge As Integer
    Private _userProperties As UserDefinedFieldCollection

    Sub New()
    End Sub

    ''' <summary>
    ''' Only instances built with a Mandant can load user-defined fields, since UserProperties reads
    ''' the field manager through it.
    ''' </summary>
    Sub New(ByVal man As Mandant)
        Me._man = man
    End Sub

    ''' <summary>
    ''' Copies batch, quantity and stock handle from the base entry but leaves the Mandant unset.
    ''' </summary>
    Sub New(chargenEintrag As ChargenEintrag)
        MyBase.Charge = chargenEintrag.Charge
        MyBase.Menge = chargenEintrag.Menge
        MyBase.BestandsHandle = chargenEintrag.BestandsHandle
    End Sub


    Property AnzeigeIndex As Integer
        Get
            AnzeigeIndex = _anzeigeIndex
        End Get
        Set(value As Integer)
            _anzeigeIndex = value
        End Set
    End Property

    Property LfdNummerInCharge As Integer
        Get
            Return _lfdNummerInCharge
        End Get
        Set(value As Integer)
            _lfdNummerInCharge = value
        End Set
    End Property

    Property LfdNummerInArtikelCharge As Integer
        Get
            Return _lfdNummerInArtikelCharge
        End Get
        Set(value As Integer)
            _lfdNummerInArtikelCharge = value
        End Set
    End Property

    Public Property UserProperties As UserDefinedFieldCollection
        Get
            ' The field collection is fetched on first access and reused afterwards.
            If _userProperties Is Nothing Then
                _userProperties = Me._man.UserDefinedFieldManager.GetUserDefinedFields("Charge")
            End If
            Return _userProperties
        End Get
        Friend Set(value As UserDefinedFieldCollection)
            _userProperties = value
        End Set
    End Property

    Default Property UserDefinedProperty(ByVal name As String) As Object
        Get
            'Gibt es im Verzeichnis der Pflichtfelder ein Eintrag "name"?
            'a)es gibt einen Eintrag
            Dim value As Object = DBNull.Value
            ' A lookup error for an unknown name is suppressed, so the getter returns DBNull
            ' instead of throwing.
            On Error Resume Next
            Dim f As UserDefinedField = Me.UserProperties.Item(name)
            On Error GoTo 0
            If f IsNot Nothing Then
                value = f.Value
            End If
            UserDefinedProperty = value
        End Get
        Set(ByVal value As Object)
            ' The setter also ignores names that have no field.
            On Error Resume Next
            Dim f As UserDefinedField = Me.UserProperties.Item(name)
            On Error GoTo 0
            If f IsNot Nothing Then
                f.Value = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' The clone keeps the Mandant and the values of the user-defined fields loaded so far.
    ''' </summary>
    Public Function Clone() As Charge
        ' Writing through the default property makes the clone load its own field collection from
        ' the Mandant and then copy only the values loaded on this entry.
        Dim c As New Charge(_man)
        c.Charge = Charge
        c.BestandsHandle = BestandsHandle

        c.AnzeigeIndex = AnzeigeIndex
        c.LfdNummerInCharge = LfdNummerInCharge
        c.LfdNummerInArtikelCharge = LfdNummerInArtikelCharge
        c.Menge = Menge
        If _userProperties IsNot Nothing Then
            For Each f As UserDefinedField In _userProperties
                c(f.Name) = f.Value
            Next
        End If
        Return c
    End Function

    Function ToChargenEintrag() As ChargenEintrag
        ' Display index, running numbers and user-defined fields are not carried into the base
        ' entry.
        Dim eintrag As New ChargenEintrag
        eintrag.Charge = MyBase.Charge
        eintrag.Menge = MyBase.Menge
        eintrag.BestandsHandle = MyBase.BestandsHandle
        Return eintrag
    End Function

End Class
