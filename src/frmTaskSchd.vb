''' <summary>
''' Public class declared with no fields, methods or other members.
''' </summary>
Public Class frmTaskSchd
End Class
