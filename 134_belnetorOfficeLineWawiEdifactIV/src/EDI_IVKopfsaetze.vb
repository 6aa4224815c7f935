' Header records (IV050, 100, 105) that 013 holds in its WithEvents fields and receives through SatzIV*;
' no member of them is read or written by the code, so they carry none.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class EDI_IV050
End Class

<ComVisible(False)>
Public Class EDI_IV100
End Class

<ComVisible(False)>
Public Class EDI_IV105
End Class
