' Event data pairing a FlexLib Memory with a Boolean Added flag.
Imports Flex.Smoothlake.FlexLib

Public Class MemoryListChangedEventArgs
    Inherits EventArgs

    Public Property Mem As Memory
    Public Property Added As Boolean
End Class
