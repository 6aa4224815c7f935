' Holds a place address as plain strings for the form and converts it to and from the schema's
' address classes for rearing and pre-processing places. In those classes the country is an enum.
' The From methods turn the enum into its member name, and the To methods parse that name back.
' Country must therefore hold an exact member name before a To method runs.
Imports System.Xml.Serialization

Public Class addressElementType

    #Region "Formularfelder"
    Public Sub New() 
        MyBase.New  
    End Sub

    ''' <summary>
    ''' Alpha-3-Country-Code
    ''' </summary>
    Public Property Country As String

    ''' <summary>
    ''' Ort
    ''' </summary>
    Public Property City As String

    ''' <summary>
    ''' Postleitzahl
    ''' </summary>
    Public Property Zip As String

    ''' <summary>
    ''' Region / Bundesland
    ''' </summary>
    Public Property State As String

    Private _postype As Integer

    ''' <summary>
    ''' Excluded from XML serialization. The getter turns a stored 0 into 1, so reading never yields
    ''' 0, whether on a new instance or after setting 0.
    ''' </summary>
    <XmlIgnore()> Public Property PosType As Integer
        Get
            If _postype = 0 Then
                _postype = 1
            End If
            Return _postype
        End Get
        Set
            _postype = Value
        End Set
    End Property

#End Region

    Public Shared Function FromOrtederAufzucht(item As addressElementType_Schema_Fleisch_2017_OrtederAufzucht) As addressElementType
        Dim result As New addressElementType
        result.City = item.City
        result.Country = item.Country.ToString
        result.State = item.State
        result.Zip = item.Zip
        Return result
    End Function

    Public Function ToOrtederAufzucht() As addressElementType_Schema_Fleisch_2017_OrtederAufzucht
        Dim result As New addressElementType_Schema_Fleisch_2017_OrtederAufzucht
        result.City = City
        ' Enum.Parse is case-sensitive here. It throws ArgumentNullException when Country is
        ' Nothing and ArgumentException when the name matches no member. A value produced by
        ' FromOrtederAufzucht parses back to the same member.
        result.Country = DirectCast([Enum].Parse(GetType(addressElementType_Schema_Fleisch_2017_OrtederAufzuchtCountry), Country), addressElementType_Schema_Fleisch_2017_OrtederAufzuchtCountry)
        result.State = State
        result.Zip = Zip

        Return result
    End Function

    Public Shared Function FromOrtederVorverarbeitung(item As addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung) As addressElementType
        Dim result As New addressElementType
        result.City = item.City
        result.Country = item.Country.ToString
        result.State = item.State
        result.Zip = item.Zip
        Return result
    End Function

    Public Function ToOrtederVorverarbeitung() As addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung
        Dim result As New addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung
        result.City = City
        ' Same parsing rules as ToOrtederAufzucht, applied to the pre-processing country enum.
        result.Country = DirectCast([Enum].Parse(GetType(addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitungCountry), Country), addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitungCountry)
        result.State = State
        result.Zip = Zip

        Return result
    End Function


End Class
