Imports TORTERIO.TORTERIOAcadConn
Namespace Global.TORTERIO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_CycleQuickInfo
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.L_InfoText = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'L_InfoText
        '
        Me.L_InfoText.AutoSize = True
        Me.L_InfoText.Dock = System.Windows.Forms.DockStyle.Top
        Me.L_InfoText.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_InfoText.ForeColor = System.Drawing.Color.MidnightBlue
        Me.L_InfoText.Location = New System.Drawing.Point(0, 0)
        Me.L_InfoText.Name = "L_InfoText"
        Me.L_InfoText.Size = New System.Drawing.Size(105, 60)
        Me.L_InfoText.TabIndex = 0
        Me.L_InfoText.Text = "sadaf ad adfasjd " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "asdlkjf aslfj asdl" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "asdlkj fldksjf" & _
    "sadlk " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "asdjfdölasfj"
        '
        'F_CycleQuickInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(218, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(163, 93)
        Me.ControlBox = False
        Me.Controls.Add(Me.L_InfoText)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "F_CycleQuickInfo"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents L_InfoText As System.Windows.Forms.Label
End Class
End Namespace
