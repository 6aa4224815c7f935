' The global state of the EDIFACT tools (the VB6 start module "Engine"/mod_startup, which no folder holds): the company
' of the last licence check (Security.bLicValid sets it; the gsOpenParameters call of the COM client comes first), its
' number and the licensee's name that OpenParameters hands back as FirmaName.
Imports Renlarex.OfficeLine.Engine

Module Engine
    Public Mandant As Mandant
    Public ReadOnly Property ManID As Short
        Get
            Return Mandant.Id
        End Get
    End Property
    Public _FirmaName As String = String.Empty
End Module
