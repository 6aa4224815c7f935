' Header records (IL050, 100, 110, 120) that 013 holds in its WithEvents fields and receives through SatzIL*;
' no member of them is read or written by the code, so they carry none.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class EDI_IL050
End Class

<ComVisible(False)>
Public Class EDI_IL100
End Class

<ComVisible(False)>
Public Class EDI_IL110
End Class

<ComVisible(False)>
Public Class EDI_IL120
End Class
