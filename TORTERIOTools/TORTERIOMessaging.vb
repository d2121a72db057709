''' <summary>
''' Reports of the TORTERIO libraries: one line each to Trace, and a message box when asked for.
''' </summary>
Public Class TORTERIOMessaging

    Public Enum MsgTypes
        Ok
        Progress
        Exception
    End Enum

    Public Shared Sub MessageAdd(ByVal Message As String, ByVal Source As String, ByVal ex As Exception, ByVal MsgType As MsgTypes, ByVal ShowDialog As Boolean, ByVal Owner As Object)
        Dim line = MsgType.ToString & " " & Source & ": " & Message & If(ex Is Nothing, "", " (" & ex.Message & ")")
        Trace.WriteLine(line)
        If ShowDialog Then System.Windows.Forms.MessageBox.Show(TryCast(Owner, System.Windows.Forms.IWin32Window), line, Source)
    End Sub

End Class
