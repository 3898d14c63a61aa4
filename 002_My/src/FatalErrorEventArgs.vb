''' <summary>
''' Event data carrying only a message string, settable after construction.
''' </summary>
Public Class FatalErrorEventArgs
    Inherits EventArgs

    Public Property Message As String
End Class
