''' <summary>
''' Form shown by frmDOSOutput on load when the DEBUG setting is 1.
''' </summary>
Public Class FrmDebug

End Class
