' Declares a COM-imported, enumerable collection of abaChargeDruck items. Items are added either
' plainly or under a string key. They are read by index or by key, and removed by index.
Imports System.Runtime.InteropServices

Namespace obdeDor
''' <summary>
'''  _abaChargeDruckCol InterfaceDok 
''' </summary>
''' <remarks>
''' GUID des InterfaceDok : E4ECEEDE-4B55-4EFF-9A25-BEA7A576030D
''' </remarks>

<ComImport>
<Guid("E4ECEEDE-4B55-4EFF-9A25-BEA7A576030D")>
<TypeIdentifier>
Public Interface _abaChargeDruckCol
    Inherits System.Collections.IEnumerable

    <DispId(&H60030001)>
    Sub Add(<[In]> <MarshalAs(UnmanagedType.Interface)> oItem As abaChargeDruck)

    <DispId(&H60030002)>
    Sub AddWithKey(<[In]> <MarshalAs(UnmanagedType.Interface)> oItem As abaChargeDruck, <[In]> <MarshalAs(UnmanagedType.BStr)> sKey As String)

    ''' <summary>
    ''' DispId 0 makes Item the default member, so coll(i) works.
    ''' </summary>
    <DispId(0)>
    Default ReadOnly Property Item(<[In]> index As Integer) As <MarshalAs(UnmanagedType.Interface)> abaChargeDruck

    ''' <summary>
    ''' The result comes back as a VARIANT (Object), not a Boolean, so callers must convert it.
    ''' </summary>
    <DispId(&H60030003)>
    Function bExists(<[In]> <MarshalAs(UnmanagedType.BStr)> sKey As String) As <MarshalAs(UnmanagedType.Struct)> Object

    <DispId(&H60030004)>
    Function oItemByKey(<[In]> <MarshalAs(UnmanagedType.BStr)> sKey As String) As <MarshalAs(UnmanagedType.Interface)> abaChargeDruck

    <DispId(&H60030005)>
    Sub Remove(<[In]> lIndex As Integer)

    <DispId(&H68030000)>
    ReadOnly Property Count As Integer

    ''' <summary>
    ''' DispId -4 is the standard COM enumerator ID. The custom marshaler wraps the COM enumerator
    ''' as an IEnumerator, so For Each works.
    ''' </summary>
    <DispId(-4)>
    Function GetEnumerator() As <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> System.Collections.IEnumerator

    <DispId(&H60030006)>
    Function ContinuousPrintingPossible() As Boolean

End Interface

End Namespace
