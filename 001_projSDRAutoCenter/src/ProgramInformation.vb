''' <summary>
''' What LogException writes about the program. DataPath ends with a path separator.
''' </summary>
Public Class ProgramInformation
    Public Property Name As String
    Public Property Version As String
    Public Property ReleaseDate As Date
    Public Property DataPath As String
End Class
