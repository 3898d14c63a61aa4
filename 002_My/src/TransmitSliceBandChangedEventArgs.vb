''' <summary>
''' Event data holding a slice and a band, both as plain strings.
''' </summary>
Public Class TransmitSliceBandChangedEventArgs
    Inherits EventArgs

    Public Property Slice As String
    Public Property Band As String
End Class
