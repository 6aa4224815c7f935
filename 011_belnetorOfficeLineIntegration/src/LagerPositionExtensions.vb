' Copies, subtracts and merges stock positions: their quantities, charge entries and serial
' numbers. Every operation first clones its first argument and changes only the clone, so the
' result is always a new object. Each operation has a generic overload for types derived from
' LagerPosition with a parameterless constructor, so the result keeps the caller's type.
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class LagerPositionExtensions

  ''' <summary>
  ''' The copy takes only Bestand, MengeBasis, Menge, PlatzHandle and the two collections. Any other
  ''' property keeps its new-object default. A source with a null collection is itself given an
  ''' empty one, so it is modified.
  ''' </summary>
  Public Shared Function Clone(ByVal lagerPos As LagerPosition) As LagerPosition
    Dim newLagerPos = New LagerPosition() With {
            .Bestand = lagerPos.Bestand,
            .MengeBasis = lagerPos.MengeBasis,
            .Menge = lagerPos.Menge,
            .PlatzHandle = lagerPos.PlatzHandle}
    If lagerPos.ChargenCollection Is Nothing Then
      lagerPos.ChargenCollection = New ChargenEintragCollection()
    End If
    If lagerPos.SeriennummernEintraege Is Nothing Then
      lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection()
    End If
    newLagerPos.ChargenCollection = ChargenEintragCollectionExtensions.Clone(lagerPos.ChargenCollection)
    newLagerPos.SeriennummernEintraege = SerienNummernCollectionExtensions.Clone(lagerPos.SeriennummernEintraege)
    Return newLagerPos
  End Function

  ''' <summary>
  ''' For a derived type, members added by that type are not copied and keep the defaults of New
  ''' T().
  ''' </summary>
  Public Shared Function Clone(Of T As {LagerPosition, New})(ByVal lagerPos As T) As T
    Dim newLagerPos = New T() With {
            .Bestand = lagerPos.Bestand,
            .MengeBasis = lagerPos.MengeBasis,
            .Menge = lagerPos.Menge,
            .PlatzHandle = lagerPos.PlatzHandle}
    If lagerPos.ChargenCollection Is Nothing Then
      lagerPos.ChargenCollection = New ChargenEintragCollection()
    End If
    If lagerPos.SeriennummernEintraege Is Nothing Then
      lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection()
    End If
    newLagerPos.ChargenCollection = ChargenEintragCollectionExtensions.Clone(lagerPos.ChargenCollection)
    newLagerPos.SeriennummernEintraege = SerienNummernCollectionExtensions.Clone(lagerPos.SeriennummernEintraege)
    Return newLagerPos
  End Function

  ''' <summary>
  ''' Subtracts the quantities and then the charges. Serial numbers in subLagerPos that are missing
  ''' from lagerPos throw. The negative check runs last, so a collection error is raised first. For
  ''' example, MengeBasis 10 minus 12 gives -2 and throws unless allowNegativ is True.
  ''' </summary>
  Public Shared Function Substruct(Of T As {LagerPosition, New})(lagerPos As T, subLagerPos As T, Optional ByVal allowNegativ As Boolean = False, Optional ByVal allowNotExisting As Boolean = False) As T
    Dim newLagerPos As T = Clone(Of T)(lagerPos)
    newLagerPos.MengeBasis -= subLagerPos.MengeBasis
    newLagerPos.Menge -= subLagerPos.Menge

    newLagerPos.ChargenCollection = ChargenEintragCollectionExtensions.Substruct(newLagerPos.ChargenCollection, subLagerPos.ChargenCollection, allowNegativ, allowNotExisting)
    newLagerPos.SeriennummernEintraege = SerienNummernCollectionExtensions.Substruct(newLagerPos.SeriennummernEintraege, subLagerPos.SeriennummernEintraege)
    If Not allowNegativ And newLagerPos.MengeBasis < 0 Then
      Throw New OfficeLineException("LagerPos Substruct: SubLagerPos is bigger as Lagerpos")
    End If
    Return newLagerPos
  End Function

  ''' <summary>
  ''' Works like the generic overload, but always returns a plain LagerPosition.
  ''' </summary>
  Public Shared Function Substruct(lagerPos As LagerPosition, subLagerPos As LagerPosition, Optional ByVal allowNegativ As Boolean = False, Optional ByVal allowNotExisting As Boolean = False) As LagerPosition
    Dim newLagerPos = Clone(lagerPos)
    newLagerPos.MengeBasis -= subLagerPos.MengeBasis
    newLagerPos.Menge -= subLagerPos.Menge

    newLagerPos.ChargenCollection = ChargenEintragCollectionExtensions.Substruct(newLagerPos.ChargenCollection, subLagerPos.ChargenCollection, allowNegativ, allowNotExisting)
    newLagerPos.SeriennummernEintraege = SerienNummernCollectionExtensions.Substruct(newLagerPos.SeriennummernEintraege, subLagerPos.SeriennummernEintraege)
    If Not allowNegativ And newLagerPos.MengeBasis < 0 Then
      Throw New OfficeLineException("LagerPos Substruct: SubLagerPos is bigger as Lagerpos")
    End If
    Return newLagerPos
  End Function

  ''' <summary>
  ''' Adds both quantities and merges charges and serial numbers into the clone. A serial number
  ''' present in both positions throws an OfficeLineException.
  ''' </summary>
  Public Shared Function Merge(Of T As {LagerPosition, New})(ByVal lagerPos As T, ByVal subLagerPos As T) As T
    Dim newLagerPos As T = Clone(Of T)(lagerPos)
    Dim newLagerPosLocked = newLagerPos
    newLagerPosLocked.MengeBasis += subLagerPos.MengeBasis
    Dim newLagerPosLocked2 = newLagerPos
    newLagerPosLocked2.Menge += subLagerPos.Menge
    newLagerPos.ChargenCollection = ChargenEintragCollectionExtensions.Merge(newLagerPos.ChargenCollection, subLagerPos.ChargenCollection)
    newLagerPos.SeriennummernEintraege = SerienNummernCollectionExtensions.Merge(newLagerPos.SeriennummernEintraege, subLagerPos.SeriennummernEintraege)
    Return newLagerPos
  End Function

  ''' <summary>
  ''' Works like the generic overload, but always returns a plain LagerPosition.
  ''' </summary>
  Public Shared Function Merge(lagerPos As LagerPosition, subLagerPos As LagerPosition) As LagerPosition
    Dim newLagerPos = Clone(lagerPos)
    Dim newLagerPosLocked = newLagerPos
    newLagerPosLocked.MengeBasis += subLagerPos.MengeBasis
    Dim newLagerPosLocked2 = newLagerPos
    newLagerPosLocked2.Menge += subLagerPos.Menge
    newLagerPos.ChargenCollection = ChargenEintragCollectionExtensions.Merge(newLagerPos.ChargenCollection, subLagerPos.ChargenCollection)
    newLagerPos.SeriennummernEintraege = SerienNummernCollectionExtensions.Merge(newLagerPos.SeriennummernEintraege, subLagerPos.SeriennummernEintraege)
    Return newLagerPos
  End Function

End Class
