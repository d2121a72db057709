''' <summary>
''' Shows how far an export has come.
''' </summary>
Public Class F_Progress

End Class
