' Declares a COM-imported interface through which .NET code reads one abaChargeDruck item from a
' COM object. String properties travel as BSTR, and the numbers travel as Integer or Short. Each
' call is matched to the COM member by its DispId, so every ID must agree with the COM type
' library.
Imports System.Runtime.InteropServices

Namespace obdeDor
''' <summary>
'''  _abaChargeDruck InterfaceDok 
''' </summary>
''' <remarks>
''' GUID des InterfaceDok : 56F066E0-6B28-4CDE-86A5-143A9F0E1065
''' </remarks>

<ComImport> 
<Guid("56F066E0-6B28-4CDE-86A5-143A9F0E1065")> 
<TypeIdentifier> 
Public Interface _abaChargeDruck

    <DispId(&H68030008)> _
	ReadOnly Property sArtikelnummer() As <MarshalAs(UnmanagedType.BStr)> String

    <DispId(&H68030007)> _
	ReadOnly Property lAuspraegungId() As Integer


    <DispId(&H68030006)> _
	ReadOnly Property sCharge() As <MarshalAs(UnmanagedType.BStr)> String

    <DispId(&H68030005)> _
	ReadOnly Property lDruckJobID() As Integer


    <DispId(&H68030004)> _
	ReadOnly Property sDrucker() As <MarshalAs(UnmanagedType.BStr)> String

    <DispId(&H68030003)> _
	ReadOnly Property sBericht() As <MarshalAs(UnmanagedType.BStr)> String


    <DispId(&H68030002)> _
	ReadOnly Property nAnzahlEtiketten() As Short


    <DispId(&H68030001)> _
	ReadOnly Property bDruckMitVorschau() As Boolean


    ''' <summary>
    ''' This is the only property with a setter, so it is the one value .NET code can write back to
    ''' the COM object.
    ''' </summary>
    <DispId(&H68030000)> _
	Property bIstGedruckt() As Boolean


    ''' <summary>
    ''' Calls made through this interface type reach the COM object's own ToString and get back a
    ''' BSTR.
    ''' </summary>
    <DispId(&H60030009)>
    Function ToString() As <MarshalAs(UnmanagedType.BStr)> String
End Interface

End Namespace
