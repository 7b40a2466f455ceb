Namespace Project1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.C_COMPorts = New System.Windows.Forms.ComboBox()
        Me.B_Connect = New System.Windows.Forms.Button()
        Me.B_Start = New System.Windows.Forms.Button()
        Me.B_Load = New System.Windows.Forms.Button()
        Me.B_Save = New System.Windows.Forms.Button()
        Me.B_Calibrate = New System.Windows.Forms.Button()
        Me.N_SampleRate = New System.Windows.Forms.NumericUpDown()
        Me.L_Freq = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.L_U = New System.Windows.Forms.Label()
        Me.L_I = New System.Windows.Forms.Label()
        Me.L_R = New System.Windows.Forms.Label()
        Me.L_P = New System.Windows.Forms.Label()
        Me.P_U = New System.Windows.Forms.PictureBox()
        Me.P_I = New System.Windows.Forms.PictureBox()
        Me.P_R = New System.Windows.Forms.PictureBox()
        Me.P_P = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TimeOut = New System.Windows.Forms.Timer(Me.components)
        Me.TimeDispUpd = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.S_Filter = New System.Windows.Forms.TrackBar()
        Me.L_Filter = New System.Windows.Forms.Label()
        CType(Me.N_SampleRate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.P_U, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.P_I, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.P_R, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.P_P, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.S_Filter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'C_COMPorts
        '
        Me.C_COMPorts.FormattingEnabled = True
        Me.C_COMPorts.Location = New System.Drawing.Point(13, 16)
        Me.C_COMPorts.Name = "C_COMPorts"
        Me.C_COMPorts.Size = New System.Drawing.Size(97, 21)
        Me.C_COMPorts.TabIndex = 0
        '
        'B_Connect
        '
        Me.B_Connect.Location = New System.Drawing.Point(13, 43)
        Me.B_Connect.Name = "B_Connect"
        Me.B_Connect.Size = New System.Drawing.Size(97, 44)
        Me.B_Connect.TabIndex = 1
        Me.B_Connect.Text = "Connect"
        Me.B_Connect.UseVisualStyleBackColor = True
        '
        'B_Start
        '
        Me.B_Start.Enabled = False
        Me.B_Start.Location = New System.Drawing.Point(13, 159)
        Me.B_Start.Name = "B_Start"
        Me.B_Start.Size = New System.Drawing.Size(97, 44)
        Me.B_Start.TabIndex = 3
        Me.B_Start.Text = "Start"
        Me.B_Start.UseVisualStyleBackColor = True
        '
        'B_Load
        '
        Me.B_Load.Enabled = False
        Me.B_Load.Location = New System.Drawing.Point(13, 309)
        Me.B_Load.Name = "B_Load"
        Me.B_Load.Size = New System.Drawing.Size(97, 44)
        Me.B_Load.TabIndex = 19
        Me.B_Load.Text = "Load"
        Me.B_Load.UseVisualStyleBackColor = True
        '
        'B_Save
        '
        Me.B_Save.Enabled = False
        Me.B_Save.Location = New System.Drawing.Point(13, 365)
        Me.B_Save.Name = "B_Save"
        Me.B_Save.Size = New System.Drawing.Size(97, 44)
        Me.B_Save.TabIndex = 20
        Me.B_Save.Text = "Save"
        Me.B_Save.UseVisualStyleBackColor = True
        '
        'B_Calibrate
        '
        Me.B_Calibrate.Enabled = False
        Me.B_Calibrate.Location = New System.Drawing.Point(13, 449)
        Me.B_Calibrate.Name = "B_Calibrate"
        Me.B_Calibrate.Size = New System.Drawing.Size(97, 44)
        Me.B_Calibrate.TabIndex = 6
        Me.B_Calibrate.Text = "Calibrate"
        Me.B_Calibrate.UseVisualStyleBackColor = True
        '
        'N_SampleRate
        '
        Me.N_SampleRate.Increment = New Decimal(New Integer() {20, 0, 0, 0})
        Me.N_SampleRate.Location = New System.Drawing.Point(13, 113)
        Me.N_SampleRate.Maximum = New Decimal(New Integer() {2540, 0, 0, 0})
        Me.N_SampleRate.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.N_SampleRate.Name = "N_SampleRate"
        Me.N_SampleRate.Size = New System.Drawing.Size(56, 20)
        Me.N_SampleRate.TabIndex = 7
        Me.N_SampleRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.N_SampleRate.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'L_Freq
        '
        Me.L_Freq.AutoSize = True
        Me.L_Freq.Location = New System.Drawing.Point(41, 138)
        Me.L_Freq.Name = "L_Freq"
        Me.L_Freq.Size = New System.Drawing.Size(34, 13)
        Me.L_Freq.TabIndex = 10
        Me.L_Freq.Text = "10,00"
        Me.L_Freq.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(75, 138)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(20, 13)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Hz"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(75, 120)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(20, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "ms"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(673, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(77, 31)
        Me.Label4.TabIndex = 15
        Me.Label4.Text = "U (V)"
        '
        'L_U
        '
        Me.L_U.AutoSize = True
        Me.L_U.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_U.Location = New System.Drawing.Point(693, 67)
        Me.L_U.Name = "L_U"
        Me.L_U.Size = New System.Drawing.Size(49, 20)
        Me.L_U.TabIndex = 21
        Me.L_U.Text = "00,00"
        Me.L_U.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'L_I
        '
        Me.L_I.AutoSize = True
        Me.L_I.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_I.Location = New System.Drawing.Point(693, 183)
        Me.L_I.Name = "L_I"
        Me.L_I.Size = New System.Drawing.Size(49, 20)
        Me.L_I.TabIndex = 22
        Me.L_I.Text = "0,000"
        Me.L_I.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'L_R
        '
        Me.L_R.AutoSize = True
        Me.L_R.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_R.Location = New System.Drawing.Point(693, 309)
        Me.L_R.Name = "L_R"
        Me.L_R.Size = New System.Drawing.Size(49, 20)
        Me.L_R.TabIndex = 23
        Me.L_R.Text = "0,000"
        Me.L_R.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'L_P
        '
        Me.L_P.AutoSize = True
        Me.L_P.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_P.Location = New System.Drawing.Point(693, 431)
        Me.L_P.Name = "L_P"
        Me.L_P.Size = New System.Drawing.Size(49, 20)
        Me.L_P.TabIndex = 24
        Me.L_P.Text = "0,000"
        Me.L_P.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'P_U
        '
        Me.P_U.BackColor = System.Drawing.SystemColors.Window
        Me.P_U.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_U.Location = New System.Drawing.Point(167, 16)
        Me.P_U.Name = "P_U"
        Me.P_U.Size = New System.Drawing.Size(500, 115)
        Me.P_U.TabIndex = 19
        Me.P_U.TabStop = False
        '
        'P_I
        '
        Me.P_I.BackColor = System.Drawing.SystemColors.Window
        Me.P_I.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_I.Location = New System.Drawing.Point(167, 138)
        Me.P_I.Name = "P_I"
        Me.P_I.Size = New System.Drawing.Size(500, 115)
        Me.P_I.TabIndex = 20
        Me.P_I.TabStop = False
        '
        'P_R
        '
        Me.P_R.BackColor = System.Drawing.SystemColors.Window
        Me.P_R.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_R.Location = New System.Drawing.Point(167, 258)
        Me.P_R.Name = "P_R"
        Me.P_R.Size = New System.Drawing.Size(500, 115)
        Me.P_R.TabIndex = 21
        Me.P_R.TabStop = False
        '
        'P_P
        '
        Me.P_P.BackColor = System.Drawing.SystemColors.Window
        Me.P_P.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_P.Location = New System.Drawing.Point(167, 378)
        Me.P_P.Name = "P_P"
        Me.P_P.Size = New System.Drawing.Size(500, 115)
        Me.P_P.TabIndex = 22
        Me.P_P.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(673, 138)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 31)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "I (A)"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(673, 258)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(80, 31)
        Me.Label6.TabIndex = 17
        Me.Label6.Text = "R (O)"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(675, 378)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(82, 31)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = "P (W)"
        '
        'TimeOut
        '
        '
        'TimeDispUpd
        '
        Me.TimeDispUpd.Interval = 250
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog1"
        '
        'S_Filter
        '
        Me.S_Filter.LargeChange = 1
        Me.S_Filter.Location = New System.Drawing.Point(13, 231)
        Me.S_Filter.Maximum = 9
        Me.S_Filter.Name = "S_Filter"
        Me.S_Filter.Size = New System.Drawing.Size(97, 42)
        Me.S_Filter.TabIndex = 25
        '
        'L_Filter
        '
        Me.L_Filter.AutoSize = True
        Me.L_Filter.Location = New System.Drawing.Point(30, 215)
        Me.L_Filter.Name = "L_Filter"
        Me.L_Filter.Size = New System.Drawing.Size(38, 13)
        Me.L_Filter.TabIndex = 26
        Me.L_Filter.Text = "Filter 0"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(779, 546)
        Me.Controls.Add(Me.L_Filter)
        Me.Controls.Add(Me.S_Filter)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.P_P)
        Me.Controls.Add(Me.P_R)
        Me.Controls.Add(Me.P_I)
        Me.Controls.Add(Me.P_U)
        Me.Controls.Add(Me.L_P)
        Me.Controls.Add(Me.L_R)
        Me.Controls.Add(Me.L_I)
        Me.Controls.Add(Me.L_U)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.L_Freq)
        Me.Controls.Add(Me.N_SampleRate)
        Me.Controls.Add(Me.B_Calibrate)
        Me.Controls.Add(Me.B_Save)
        Me.Controls.Add(Me.B_Load)
        Me.Controls.Add(Me.B_Start)
        Me.Controls.Add(Me.B_Connect)
        Me.Controls.Add(Me.C_COMPorts)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainForm"
        Me.Text = "KE Multimeter"
        CType(Me.N_SampleRate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.P_U, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.P_I, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.P_R, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.P_P, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.S_Filter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents C_COMPorts As System.Windows.Forms.ComboBox
    Friend WithEvents B_Connect As System.Windows.Forms.Button
    Friend WithEvents B_Start As System.Windows.Forms.Button
    Friend WithEvents B_Load As System.Windows.Forms.Button
    Friend WithEvents B_Save As System.Windows.Forms.Button
    Friend WithEvents B_Calibrate As System.Windows.Forms.Button
    Friend WithEvents N_SampleRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents L_Freq As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents L_U As System.Windows.Forms.Label
    Friend WithEvents L_I As System.Windows.Forms.Label
    Friend WithEvents L_R As System.Windows.Forms.Label
    Friend WithEvents L_P As System.Windows.Forms.Label
    Friend WithEvents P_U As System.Windows.Forms.PictureBox
    Friend WithEvents P_I As System.Windows.Forms.PictureBox
    Friend WithEvents P_R As System.Windows.Forms.PictureBox
    Friend WithEvents P_P As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TimeOut As System.Windows.Forms.Timer
    Friend WithEvents TimeDispUpd As System.Windows.Forms.Timer
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents S_Filter As System.Windows.Forms.TrackBar
    Friend WithEvents L_Filter As System.Windows.Forms.Label

End Class
End Namespace
