''' <summary>
''' Event-argument classes for meter and status notifications: the meter start event carries a text
''' and a count, the status start event a text, and the update and remove events carry nothing. This
''' empty class is itself named EventArgs, so an unqualified EventArgs in this project would refer
''' to it, and the other classes inherit System.EventArgs by its full name. UserFields holds column
''' names of user fields that SeriennummernSql writes into its SQL.
''' </summary>
Public Class EventArgs
End Class

Public Class MeterInitEventArgs
    Inherits System.EventArgs
    Public ReadOnly SText As String
    Public ReadOnly LCount As Integer
    ''' <summary>
    ''' Both fields are ReadOnly and are set only here, so a handler receives values it cannot
    ''' change.
    ''' </summary>
    Public Sub New(ByVal currSText As String, ByVal currLCount As Integer)
        MyBase.New()
        SText = currSText
        LCount = currLCount
    End Sub
    ''' <summary>
    ''' Returns only the class name, for example "MeterInitEventArgs", and never the SText or LCount
    ''' values.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return TypeName(Me)
    End Function
End Class

Public Class MeterUpdateEventArgs
    Inherits System.EventArgs
    Public Sub New()
        MyBase.new()
    End Sub
    Public Overrides Function ToString() As String
        Return TypeName(Me)
    End Function
End Class

Public Class MeterRemoveEventArgs
    Inherits System.EventArgs
    Public Sub New()
        MyBase.new()
    End Sub
    Public Overrides Function ToString() As String
        Return TypeName(Me)
    End Function
End Class

Public Class StatusInitEventArgs
    Inherits System.EventArgs
    Public ReadOnly SText As String
    Public Sub New(ByVal currSText As String)
        MyBase.New()
        SText = currSText
    End Sub
    Public Overrides Function ToString() As String
        Return TypeName(Me)
    End Function
End Class

Public Class StatusRemoveEventArgs
    Inherits System.EventArgs
    Public Sub New()
        MyBase.new()
    End Sub
    Public Overrides Function ToString() As String
        Return TypeName(Me)
    End Function
End Class

''' <summary>
''' Column names of user-defined fields on abaSeriennummern; SeriennummernSql uses
''' USERFIELD_SERIENNUMMERN_MASCHINENNR to read and write the machine number of a serial row.
''' </summary>
Public Class UserFields
    Public Const USERFIELD_SERIENNUMMERN_SCHICHTID As String = "USER_SchichtID"
    Public Const USERFIELD_SERIENNUMMERN_SCHICHTNUMMER As String = "USER_Schichtnummer"
    Public Const USERFIELD_SERIENNUMMERN_FAID As String = "USER_FaBelID"
    Public Const USERFIELD_SERIENNUMMERN_MASCHINENNR As String = "USER_MaschinenNr"
    Public Const USERFIELD_SERIENNUMMERN_ERSTELLT_DATUM As String = "USER_ErstelltDatum"
    Public Const USERFIELD_SERIENNUMMERN_FREIGABE As String = "USER_IstFreigegeben"
    Public Const USERFIELD_SERIENNUMMERN_FREIGABE_DATUM As String = "USER_Freigabedatum"
    Public Const USERFIELD_SERIENNUMMERN_FREIGEGEBEN_VON As String = "USER_FreigegebenVon"
    Public Const USERFIELD_SERIENNUMMERN_IST_INAKTIV As String = "USER_IstInaktiv"
    Public Const USERFIELD_SERIENNUMMERN_SPERRGRUND As String = "USER_Sperrgrund"
    Public Const USERFIELD_SERIENNUMMERN_SERIENNUMMER_EXTERN = "USER_SerienNrExtern"
End Class
