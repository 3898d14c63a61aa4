<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebug
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtDebugData = New System.Windows.Forms.RichTextBox
        Me.SuspendLayout()
        '
        'txtDebugData
        '
        Me.txtDebugData.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDebugData.Location = New System.Drawing.Point(14, 12)
        Me.txtDebugData.Name = "txtDebugData"
        Me.txtDebugData.ReadOnly = True
        Me.txtDebugData.Size = New System.Drawing.Size(307, 418)
        Me.txtDebugData.TabIndex = 0
        Me.txtDebugData.Text = "Slice Frequency = 0.000000 MHz" & Global.Microsoft.VisualBasic.ChrW(10) & "Last Frequency = 0.000000 MHz" & Global.Microsoft.VisualBasic.ChrW(10) & "Panadapter Center = 0.000000 MHz" & Global.Microsoft.VisualBasic.ChrW(10) & "Panadapter" & _
        " Low Limit = 0.000000 MHz" & Global.Microsoft.VisualBasic.ChrW(10) & "Panadapter High Limit = 0.000000 MHz" & Global.Microsoft.VisualBasic.ChrW(10) & "Mode = XXX"
        '
        'frmDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(335, 442)
        Me.Controls.Add(Me.txtDebugData)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDebug"
        Me.Text = "Debug Data"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtDebugData As System.Windows.Forms.RichTextBox
End Class
