' Header records (ZA050, 100, 120) that 013 holds in its WithEvents fields and receives through SatzZA*;
' no member of them is read or written by the code, so they carry none.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class EDI_ZA050
End Class

<ComVisible(False)>
Public Class EDI_ZA100
End Class

<ComVisible(False)>
Public Class EDI_ZA120
End Class
