''' <summary>
''' Debug window: assigning DebugData replaces its text box, and SetPosition hands placement to
''' SetWindowPosition.
''' </summary>
Public Class frmDebug

    Public WriteOnly Property DebugData As String
        Set(value As String)
            Me.txtDebugData.Text = value
        End Set
    End Property
    Public Sub SetPosition(NewLocation As Point)
        SetWindowPosition(NewLocation, Me)
    End Sub
End Class
