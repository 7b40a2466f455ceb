Namespace Project1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Kalibrierung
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
        Me.T_Hinweis = New System.Windows.Forms.TextBox()
        Me.T_Input = New System.Windows.Forms.TextBox()
        Me.B_OK = New System.Windows.Forms.Button()
        Me.B_Abbruch = New System.Windows.Forms.Button()
        Me.P_Cal = New System.Windows.Forms.PictureBox()
        CType(Me.P_Cal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'T_Hinweis
        '
        Me.T_Hinweis.BackColor = System.Drawing.SystemColors.Control
        Me.T_Hinweis.Location = New System.Drawing.Point(8, 138)
        Me.T_Hinweis.Multiline = True
        Me.T_Hinweis.Name = "T_Hinweis"
        Me.T_Hinweis.ReadOnly = True
        Me.T_Hinweis.Size = New System.Drawing.Size(354, 110)
        Me.T_Hinweis.TabIndex = 0
        '
        'T_Input
        '
        Me.T_Input.Location = New System.Drawing.Point(8, 254)
        Me.T_Input.Name = "T_Input"
        Me.T_Input.Size = New System.Drawing.Size(113, 20)
        Me.T_Input.TabIndex = 1
        Me.T_Input.Text = "0,000"
        Me.T_Input.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'B_OK
        '
        Me.B_OK.Location = New System.Drawing.Point(8, 280)
        Me.B_OK.Name = "B_OK"
        Me.B_OK.Size = New System.Drawing.Size(113, 46)
        Me.B_OK.TabIndex = 2
        Me.B_OK.Text = "OK"
        Me.B_OK.UseVisualStyleBackColor = True
        '
        'B_Abbruch
        '
        Me.B_Abbruch.Location = New System.Drawing.Point(127, 254)
        Me.B_Abbruch.Name = "B_Abbruch"
        Me.B_Abbruch.Size = New System.Drawing.Size(235, 72)
        Me.B_Abbruch.TabIndex = 3
        Me.B_Abbruch.Text = "Abbruch"
        Me.B_Abbruch.UseVisualStyleBackColor = True
        '
        'P_Cal
        '
        Me.P_Cal.BackColor = System.Drawing.SystemColors.Window
        Me.P_Cal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_Cal.Location = New System.Drawing.Point(8, 12)
        Me.P_Cal.Name = "P_Cal"
        Me.P_Cal.Size = New System.Drawing.Size(354, 119)
        Me.P_Cal.TabIndex = 4
        Me.P_Cal.TabStop = False
        '
        'Kalibrierung
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(371, 335)
        Me.Controls.Add(Me.P_Cal)
        Me.Controls.Add(Me.B_Abbruch)
        Me.Controls.Add(Me.B_OK)
        Me.Controls.Add(Me.T_Input)
        Me.Controls.Add(Me.T_Hinweis)
        Me.Name = "Kalibrierung"
        Me.Text = "Kalibrierung"
        CType(Me.P_Cal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents T_Hinweis As System.Windows.Forms.TextBox
    Friend WithEvents T_Input As System.Windows.Forms.TextBox
    Friend WithEvents B_OK As System.Windows.Forms.Button
    Friend WithEvents B_Abbruch As System.Windows.Forms.Button
    Friend WithEvents P_Cal As System.Windows.Forms.PictureBox
End Class
End Namespace
