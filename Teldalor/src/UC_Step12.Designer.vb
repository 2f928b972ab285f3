<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_Step12
    Inherits System.Windows.Forms.UserControl

    'Component overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend lb_Choice As System.Windows.Forms.Label
    Friend WithEvents btn_Save As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.lb_Choice = New System.Windows.Forms.Label()
        Me.btn_Save = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lb_Choice
        '
        Me.lb_Choice.AutoSize = True
        Me.lb_Choice.Location = New System.Drawing.Point(8, 612)
        Me.lb_Choice.Name = "lb_Choice"
        Me.lb_Choice.Size = New System.Drawing.Size(0, 19)
        Me.lb_Choice.TabIndex = 1
        '
        'btn_Save
        '
        Me.btn_Save.Location = New System.Drawing.Point(292, 642)
        Me.btn_Save.Name = "btn_Save"
        Me.btn_Save.Size = New System.Drawing.Size(100, 30)
        Me.btn_Save.TabIndex = 2
        '
        'UC_Step12
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.lb_Choice)
        Me.Controls.Add(Me.btn_Save)
        Me.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.Name = "UC_Step12"
        Me.Size = New System.Drawing.Size(400, 680)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
