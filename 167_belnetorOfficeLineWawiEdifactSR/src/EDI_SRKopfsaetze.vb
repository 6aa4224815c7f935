' Header records (SR050, 100, 105) that 013 holds in its WithEvents fields and receives through SatzSR*;
' no member of them is read or written by the code, so they carry none.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class EDI_SR050
End Class

<ComVisible(False)>
Public Class EDI_SR100
End Class

<ComVisible(False)>
Public Class EDI_SR105
End Class
