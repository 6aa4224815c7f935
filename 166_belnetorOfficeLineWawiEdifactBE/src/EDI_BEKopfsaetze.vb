' Header records (BE050, 100, 105) that 013 holds in its WithEvents fields and receives through SatzBE*;
' no member of them is read or written by the code, so they carry none.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class EDI_BE050
End Class

<ComVisible(False)>
Public Class EDI_BE100
End Class

<ComVisible(False)>
Public Class EDI_BE105
End Class
