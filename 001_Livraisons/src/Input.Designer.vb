<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Input
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Result = New System.Windows.Forms.TextBox()
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.BtnNo = New System.Windows.Forms.Button()
        Me.LbESC = New System.Windows.Forms.Label()
        Me.LbENTER = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(0, 0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(72, 20)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Button1"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(21, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(198, 159)
        '
        'Result
        '
        Me.Result.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Regular)
        Me.Result.Location = New System.Drawing.Point(21, 171)
        Me.Result.Name = "Result"
        Me.Result.Size = New System.Drawing.Size(198, 31)
        Me.Result.TabIndex = 3
        '
        'BtnOK
        '
        Me.BtnOK.BackColor = System.Drawing.Color.DarkRed
        Me.BtnOK.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Bold)
        Me.BtnOK.ForeColor = System.Drawing.Color.White
        Me.BtnOK.Location = New System.Drawing.Point(149, 208)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(70, 35)
        Me.BtnOK.TabIndex = 6
        Me.BtnOK.Text = "OK"
        '
        'BtnNo
        '
        Me.BtnNo.BackColor = System.Drawing.Color.DarkRed
        Me.BtnNo.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Bold)
        Me.BtnNo.ForeColor = System.Drawing.Color.White
        Me.BtnNo.Location = New System.Drawing.Point(21, 208)
        Me.BtnNo.Name = "BtnNo"
        Me.BtnNo.Size = New System.Drawing.Size(95, 35)
        Me.BtnNo.TabIndex = 7
        Me.BtnNo.TabStop = False
        Me.BtnNo.Text = "Annuler"
        '
        'LbESC
        '
        Me.LbESC.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LbESC.Location = New System.Drawing.Point(21, 246)
        Me.LbESC.Name = "LbESC"
        Me.LbESC.Size = New System.Drawing.Size(44, 20)
        Me.LbESC.Text = "(ESC)"
        '
        'LbENTER
        '
        Me.LbENTER.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LbENTER.Location = New System.Drawing.Point(159, 246)
        Me.LbENTER.Name = "LbENTER"
        Me.LbENTER.Size = New System.Drawing.Size(69, 20)
        Me.LbENTER.Text = "(ENTER)"
        '
        'Input
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.ClientSize = New System.Drawing.Size(240, 270)
        Me.ControlBox = False
        Me.Controls.Add(Me.LbENTER)
        Me.Controls.Add(Me.LbESC)
        Me.Controls.Add(Me.BtnNo)
        Me.Controls.Add(Me.BtnOK)
        Me.Controls.Add(Me.Result)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Input"
        Me.Text = "Input"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Result As System.Windows.Forms.TextBox
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents BtnNo As System.Windows.Forms.Button
    Friend WithEvents LbESC As System.Windows.Forms.Label
    Friend WithEvents LbENTER As System.Windows.Forms.Label
End Class
