' Plain record of settings with a default on every property, so a new instance is complete without
' further setup; the string properties start empty rather than Nothing, and the FM offset and tone
' fields use FlexLib enum types.
Imports Flex.Smoothlake.FlexLib

Public Class MemoryData
    Public Property Group As String = ""
    Public Property Owner As String = ""
    ''' <summary>
    ''' The default works out to 14,100,000, written as 14.1 scaled by one million.
    ''' </summary>
    Public Property Frequency As Double = 14.1 * 1000 * 1000
    Public Property Name As String = ""
    Public Property Mode As String = ""
    Public Property TuneStep As Integer = 100
    Public Property OffsetDirection As FMTXOffsetDirection = FMTXOffsetDirection.SIMPLEX
    Public Property RepeaterOffset As Double = 600
    Public Property ToneMode As FMToneMode = FMToneMode.OFF
    Public Property ToneValue As String = ""
    Public Property SquelchOn As Boolean = False
    Public Property SquelchLevel As Integer = 0
    ''' <summary>
    ''' The default low edge sits below the high edge (100 to 2900), but nothing here enforces that
    ''' order.
    ''' </summary>
    Public Property RXFilterHigh As Integer = 2900
    Public Property RXFilterLow As Integer = 100
    Public Property RTTYMark As Integer = 2125
    Public Property RTTYShift As Integer = 170
    Public Property DIGLOffset As Integer = 1500
    Public Property DIGUOffset As Integer = 1500
End Class
