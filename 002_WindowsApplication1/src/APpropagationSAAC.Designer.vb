<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class APpropagationSAAC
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
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.pbVelocity = New System.Windows.Forms.PictureBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtACV = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtSAV = New System.Windows.Forms.TextBox()
        Me.txtNai = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.txtKi = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtsumQ = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtOnset = New System.Windows.Forms.TextBox()
        Me.txtOffset = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtAmp1 = New System.Windows.Forms.TextBox()
        Me.txtAmp2 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pbImNc = New System.Windows.Forms.PictureBox()
        Me.pbIm1 = New System.Windows.Forms.PictureBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.pbArray = New System.Windows.Forms.PictureBox()
        Me.cbErase = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.RBWrite = New System.Windows.Forms.RadioButton()
        Me.BEnd = New System.Windows.Forms.Button()
        Me.cbStart = New System.Windows.Forms.Button()
        Me.PBcurrent = New System.Windows.Forms.PictureBox()
        Me.PBpotential = New System.Windows.Forms.PictureBox()
        CType(Me.pbVelocity, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.pbImNc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbIm1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbArray, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.PBcurrent, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBpotential, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.BackColor = System.Drawing.Color.White
        Me.Label17.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.ForeColor = System.Drawing.Color.Black
        Me.Label17.Location = New System.Drawing.Point(255, 61)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(18, 18)
        Me.Label17.TabIndex = 263
        Me.Label17.Text = "If"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.BackColor = System.Drawing.Color.White
        Me.Label15.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.Location = New System.Drawing.Point(214, 521)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(122, 18)
        Me.Label15.TabIndex = 262
        Me.Label15.Text = "velocity (cm/s)"
        '
        'pbVelocity
        '
        Me.pbVelocity.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.pbVelocity.Location = New System.Drawing.Point(163, 521)
        Me.pbVelocity.Name = "pbVelocity"
        Me.pbVelocity.Size = New System.Drawing.Size(610, 167)
        Me.pbVelocity.TabIndex = 261
        Me.pbVelocity.TabStop = False
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.BackColor = System.Drawing.Color.White
        Me.Label14.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.Color.Black
        Me.Label14.Location = New System.Drawing.Point(790, 369)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(98, 18)
        Me.Label14.TabIndex = 260
        Me.Label14.Text = "Atiral cell Im"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.BackColor = System.Drawing.Color.White
        Me.Label13.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.Color.Black
        Me.Label13.Location = New System.Drawing.Point(780, 18)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(123, 18)
        Me.Label13.TabIndex = 259
        Me.Label13.Text = "SA node cell Im"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.BackColor = System.Drawing.Color.White
        Me.Label12.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.Black
        Me.Label12.Location = New System.Drawing.Point(231, 9)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(135, 18)
        Me.Label12.TabIndex = 258
        Me.Label12.Text = "SA node cell Igap"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.BackColor = System.Drawing.Color.White
        Me.Label11.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Black
        Me.Label11.Location = New System.Drawing.Point(597, 131)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(163, 18)
        Me.Label11.TabIndex = 257
        Me.Label11.Text = "Red; Atrial node cells"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.BackColor = System.Drawing.Color.White
        Me.Label8.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.Location = New System.Drawing.Point(353, 131)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(157, 18)
        Me.Label8.TabIndex = 256
        Me.Label8.Text = "Black; SA node cells"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label16)
        Me.GroupBox3.Controls.Add(Me.txtACV)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.txtSAV)
        Me.GroupBox3.Controls.Add(Me.txtNai)
        Me.GroupBox3.Controls.Add(Me.Label18)
        Me.GroupBox3.Controls.Add(Me.txtKi)
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Controls.Add(Me.Label10)
        Me.GroupBox3.Controls.Add(Me.txtsumQ)
        Me.GroupBox3.Location = New System.Drawing.Point(2, 357)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(137, 178)
        Me.GroupBox3.TabIndex = 255
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Results"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(5, 147)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(83, 16)
        Me.Label16.TabIndex = 231
        Me.Label16.Text = "AC velocity"
        '
        'txtACV
        '
        Me.txtACV.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtACV.Location = New System.Drawing.Point(93, 139)
        Me.txtACV.Name = "txtACV"
        Me.txtACV.Size = New System.Drawing.Size(44, 23)
        Me.txtACV.TabIndex = 230
        Me.txtACV.Text = "0"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(5, 117)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(83, 16)
        Me.Label9.TabIndex = 229
        Me.Label9.Text = "SA velocity"
        '
        'txtSAV
        '
        Me.txtSAV.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSAV.Location = New System.Drawing.Point(93, 109)
        Me.txtSAV.Name = "txtSAV"
        Me.txtSAV.Size = New System.Drawing.Size(44, 23)
        Me.txtSAV.TabIndex = 228
        Me.txtSAV.Text = "0"
        '
        'txtNai
        '
        Me.txtNai.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNai.Location = New System.Drawing.Point(93, 18)
        Me.txtNai.Name = "txtNai"
        Me.txtNai.Size = New System.Drawing.Size(44, 23)
        Me.txtNai.TabIndex = 122
        Me.txtNai.Text = "0"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(6, 21)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(40, 16)
        Me.Label18.TabIndex = 123
        Me.Label18.Text = "[Na]i"
        '
        'txtKi
        '
        Me.txtKi.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtKi.Location = New System.Drawing.Point(93, 43)
        Me.txtKi.Name = "txtKi"
        Me.txtKi.Size = New System.Drawing.Size(44, 23)
        Me.txtKi.TabIndex = 221
        Me.txtKi.Text = "0"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(6, 46)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(36, 16)
        Me.Label7.TabIndex = 222
        Me.Label7.Text = "[K ]i"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(6, 77)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(44, 16)
        Me.Label10.TabIndex = 227
        Me.Label10.Text = "sumQ"
        '
        'txtsumQ
        '
        Me.txtsumQ.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtsumQ.Location = New System.Drawing.Point(93, 69)
        Me.txtsumQ.Name = "txtsumQ"
        Me.txtsumQ.Size = New System.Drawing.Size(44, 23)
        Me.txtsumQ.TabIndex = 226
        Me.txtsumQ.Text = "0"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtOnset)
        Me.GroupBox1.Controls.Add(Me.txtOffset)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.txtAmp1)
        Me.GroupBox1.Controls.Add(Me.txtAmp2)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(2, 163)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(137, 162)
        Me.GroupBox1.TabIndex = 254
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "protocol"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(5, 97)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(78, 16)
        Me.Label6.TabIndex = 121
        Me.Label6.Text = "Amp1 (pA)"
        '
        'txtOnset
        '
        Me.txtOnset.Location = New System.Drawing.Point(95, 21)
        Me.txtOnset.Name = "txtOnset"
        Me.txtOnset.Size = New System.Drawing.Size(42, 19)
        Me.txtOnset.TabIndex = 116
        Me.txtOnset.Text = "50"
        '
        'txtOffset
        '
        Me.txtOffset.Location = New System.Drawing.Point(95, 46)
        Me.txtOffset.Name = "txtOffset"
        Me.txtOffset.Size = New System.Drawing.Size(42, 19)
        Me.txtOffset.TabIndex = 117
        Me.txtOffset.Text = "55"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(4, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(47, 16)
        Me.Label4.TabIndex = 118
        Me.Label4.Text = "Onset"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(3, 50)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(49, 16)
        Me.Label5.TabIndex = 119
        Me.Label5.Text = "Offset"
        '
        'txtAmp1
        '
        Me.txtAmp1.Location = New System.Drawing.Point(95, 95)
        Me.txtAmp1.Name = "txtAmp1"
        Me.txtAmp1.Size = New System.Drawing.Size(39, 19)
        Me.txtAmp1.TabIndex = 120
        Me.txtAmp1.Text = "0"
        '
        'txtAmp2
        '
        Me.txtAmp2.Location = New System.Drawing.Point(95, 128)
        Me.txtAmp2.Name = "txtAmp2"
        Me.txtAmp2.Size = New System.Drawing.Size(39, 19)
        Me.txtAmp2.TabIndex = 126
        Me.txtAmp2.Text = "0"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(6, 128)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(78, 16)
        Me.Label3.TabIndex = 127
        Me.Label3.Text = "Amp2 (pA)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.White
        Me.Label2.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(520, 445)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(81, 18)
        Me.Label2.TabIndex = 253
        Me.Label2.Text = "Atrial cells"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.White
        Me.Label1.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(322, 445)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(106, 18)
        Me.Label1.TabIndex = 252
        Me.Label1.Text = "SA node cells"
        '
        'pbImNc
        '
        Me.pbImNc.BackColor = System.Drawing.SystemColors.Window
        Me.pbImNc.Location = New System.Drawing.Point(779, 360)
        Me.pbImNc.Name = "pbImNc"
        Me.pbImNc.Size = New System.Drawing.Size(217, 326)
        Me.pbImNc.TabIndex = 251
        Me.pbImNc.TabStop = False
        '
        'pbIm1
        '
        Me.pbIm1.BackColor = System.Drawing.SystemColors.Window
        Me.pbIm1.Location = New System.Drawing.Point(779, 8)
        Me.pbIm1.Name = "pbIm1"
        Me.pbIm1.Size = New System.Drawing.Size(217, 346)
        Me.pbIm1.TabIndex = 250
        Me.pbIm1.TabStop = False
        '
        'Button1
        '
        Me.Button1.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(6, 53)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(69, 35)
        Me.Button1.TabIndex = 249
        Me.Button1.Text = "Reset"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'pbArray
        '
        Me.pbArray.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.pbArray.Location = New System.Drawing.Point(164, 439)
        Me.pbArray.Name = "pbArray"
        Me.pbArray.Size = New System.Drawing.Size(610, 76)
        Me.pbArray.TabIndex = 248
        Me.pbArray.TabStop = False
        '
        'cbErase
        '
        Me.cbErase.BackColor = System.Drawing.SystemColors.Control
        Me.cbErase.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbErase.Location = New System.Drawing.Point(78, 52)
        Me.cbErase.Name = "cbErase"
        Me.cbErase.Size = New System.Drawing.Size(63, 36)
        Me.cbErase.TabIndex = 247
        Me.cbErase.Text = "Erase"
        Me.cbErase.UseVisualStyleBackColor = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.RadioButton2)
        Me.GroupBox2.Controls.Add(Me.RBWrite)
        Me.GroupBox2.Location = New System.Drawing.Point(2, 104)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(137, 53)
        Me.GroupBox2.TabIndex = 246
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Save"
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Checked = True
        Me.RadioButton2.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButton2.Location = New System.Drawing.Point(6, 33)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(110, 20)
        Me.RadioButton2.TabIndex = 19
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.Text = "Do not Write"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'RBWrite
        '
        Me.RBWrite.AutoSize = True
        Me.RBWrite.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RBWrite.Location = New System.Drawing.Point(6, 17)
        Me.RBWrite.Name = "RBWrite"
        Me.RBWrite.Size = New System.Drawing.Size(117, 20)
        Me.RBWrite.TabIndex = 18
        Me.RBWrite.Text = "Write CSV file"
        Me.RBWrite.UseVisualStyleBackColor = True
        '
        'BEnd
        '
        Me.BEnd.BackColor = System.Drawing.SystemColors.Control
        Me.BEnd.Font = New System.Drawing.Font("Verdana", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BEnd.Location = New System.Drawing.Point(78, 11)
        Me.BEnd.Name = "BEnd"
        Me.BEnd.Size = New System.Drawing.Size(61, 36)
        Me.BEnd.TabIndex = 243
        Me.BEnd.Text = "End"
        Me.BEnd.UseVisualStyleBackColor = False
        '
        'cbStart
        '
        Me.cbStart.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.cbStart.Font = New System.Drawing.Font("Verdana", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbStart.Location = New System.Drawing.Point(6, 11)
        Me.cbStart.Name = "cbStart"
        Me.cbStart.Size = New System.Drawing.Size(69, 36)
        Me.cbStart.TabIndex = 242
        Me.cbStart.Text = "Start"
        Me.cbStart.UseVisualStyleBackColor = False
        '
        'PBcurrent
        '
        Me.PBcurrent.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.PBcurrent.Location = New System.Drawing.Point(164, 7)
        Me.PBcurrent.Name = "PBcurrent"
        Me.PBcurrent.Size = New System.Drawing.Size(610, 113)
        Me.PBcurrent.TabIndex = 245
        Me.PBcurrent.TabStop = False
        '
        'PBpotential
        '
        Me.PBpotential.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.PBpotential.Location = New System.Drawing.Point(163, 123)
        Me.PBpotential.Name = "PBpotential"
        Me.PBpotential.Size = New System.Drawing.Size(611, 310)
        Me.PBpotential.TabIndex = 244
        Me.PBpotential.TabStop = False
        '
        'APpropagationSAAC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 730)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.pbVelocity)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pbImNc)
        Me.Controls.Add(Me.pbIm1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.pbArray)
        Me.Controls.Add(Me.cbErase)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.BEnd)
        Me.Controls.Add(Me.cbStart)
        Me.Controls.Add(Me.PBcurrent)
        Me.Controls.Add(Me.PBpotential)
        Me.Name = "APpropagationSAAC"
        Me.Text = "Form1"
        CType(Me.pbVelocity, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.pbImNc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbIm1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbArray, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.PBcurrent, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBpotential, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents pbVelocity As System.Windows.Forms.PictureBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtACV As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtSAV As System.Windows.Forms.TextBox
    Friend WithEvents txtNai As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents txtKi As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtsumQ As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtOnset As System.Windows.Forms.TextBox
    Friend WithEvents txtOffset As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtAmp1 As System.Windows.Forms.TextBox
    Friend WithEvents txtAmp2 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents pbImNc As System.Windows.Forms.PictureBox
    Friend WithEvents pbIm1 As System.Windows.Forms.PictureBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents pbArray As System.Windows.Forms.PictureBox
    Friend WithEvents cbErase As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents RBWrite As System.Windows.Forms.RadioButton
    Friend WithEvents BEnd As System.Windows.Forms.Button
    Friend WithEvents cbStart As System.Windows.Forms.Button
    Friend WithEvents PBcurrent As System.Windows.Forms.PictureBox
    Friend WithEvents PBpotential As System.Windows.Forms.PictureBox

End Class
