<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Mess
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
        Me.BtnNo = New System.Windows.Forms.Button
        Me.BtnYes = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.BtnOK = New System.Windows.Forms.Button
        Me.LbESC = New System.Windows.Forms.Label
        Me.LbENTER = New System.Windows.Forms.Label
        Me.LbENT = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'BtnNo
        '
        Me.BtnNo.BackColor = System.Drawing.Color.DarkRed
        Me.BtnNo.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Bold)
        Me.BtnNo.ForeColor = System.Drawing.Color.White
        Me.BtnNo.Location = New System.Drawing.Point(13, 210)
        Me.BtnNo.Name = "BtnNo"
        Me.BtnNo.Size = New System.Drawing.Size(70, 35)
        Me.BtnNo.TabIndex = 0
        Me.BtnNo.TabStop = False
        Me.BtnNo.Text = "Non"
        '
        'BtnYes
        '
        Me.BtnYes.BackColor = System.Drawing.Color.DarkRed
        Me.BtnYes.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Bold)
        Me.BtnYes.ForeColor = System.Drawing.Color.White
        Me.BtnYes.Location = New System.Drawing.Point(147, 210)
        Me.BtnYes.Name = "BtnYes"
        Me.BtnYes.Size = New System.Drawing.Size(70, 35)
        Me.BtnYes.TabIndex = 1
        Me.BtnYes.TabStop = False
        Me.BtnYes.Text = "Oui"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(225, 207)
        '
        'BtnOK
        '
        Me.BtnOK.BackColor = System.Drawing.Color.DarkRed
        Me.BtnOK.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Bold)
        Me.BtnOK.ForeColor = System.Drawing.Color.White
        Me.BtnOK.Location = New System.Drawing.Point(80, 210)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(70, 35)
        Me.BtnOK.TabIndex = 5
        Me.BtnOK.Text = "OK"
        '
        'LbESC
        '
        Me.LbESC.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LbESC.Location = New System.Drawing.Point(28, 248)
        Me.LbESC.Name = "LbESC"
        Me.LbESC.Size = New System.Drawing.Size(44, 20)
        Me.LbESC.Text = "(ESC)"
        '
        'LbENTER
        '
        Me.LbENTER.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LbENTER.Location = New System.Drawing.Point(157, 248)
        Me.LbENTER.Name = "LbENTER"
        Me.LbENTER.Size = New System.Drawing.Size(69, 20)
        Me.LbENTER.Text = "(ENTER)"
        '
        'LbENT
        '
        Me.LbENT.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LbENT.Location = New System.Drawing.Point(81, 248)
        Me.LbENT.Name = "LbENT"
        Me.LbENT.Size = New System.Drawing.Size(70, 20)
        Me.LbENT.Text = "(ENTER)"
        '
        'Mess
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.ClientSize = New System.Drawing.Size(240, 270)
        Me.ControlBox = False
        Me.Controls.Add(Me.LbENT)
        Me.Controls.Add(Me.LbENTER)
        Me.Controls.Add(Me.LbESC)
        Me.Controls.Add(Me.BtnOK)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnYes)
        Me.Controls.Add(Me.BtnNo)
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Mess"
        Me.Text = "Message"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnNo As System.Windows.Forms.Button
    Friend WithEvents BtnYes As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents LbESC As System.Windows.Forms.Label
    Friend WithEvents LbENTER As System.Windows.Forms.Label
    Friend WithEvents LbENT As System.Windows.Forms.Label
End Class
