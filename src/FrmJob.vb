''' <summary>
''' Declares the FrmJob class; its body here adds no members.
''' </summary>
Public Class FrmJob

End Class
