<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
    Sub InitializeComponent()
        Me.Button15 = New System.Windows.Forms.Button()
        Me.Button18 = New System.Windows.Forms.Button()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Button21 = New System.Windows.Forms.Button()
        Me.Button22 = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtTischNr = New System.Windows.Forms.TextBox()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.cmdArtSearch = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ComboBox2 = New System.Windows.Forms.ComboBox()
        Me.lvSearch = New System.Windows.Forms.ListView()
        Me.cmdSaveBon = New System.Windows.Forms.Button()
        Me.txtKassenID2 = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtKassenID3 = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtTrinkgeld = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtGSNr = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtGSCopy = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.cmdGSprint = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Button15
        '
        Me.Button15.Location = New System.Drawing.Point(149, 40)
        Me.Button15.Name = "Button15"
        Me.Button15.Size = New System.Drawing.Size(133, 29)
        Me.Button15.TabIndex = 15
        Me.Button15.Text = "Bewirtungsbeleg"
        Me.Button15.UseVisualStyleBackColor = True
        '
        'Button18
        '
        Me.Button18.Location = New System.Drawing.Point(12, 40)
        Me.Button18.Name = "Button18"
        Me.Button18.Size = New System.Drawing.Size(131, 29)
        Me.Button18.TabIndex = 18
        Me.Button18.Text = "Bon drucken"
        Me.Button18.UseVisualStyleBackColor = True
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(81, 9)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(79, 20)
        Me.TextBox2.TabIndex = 20
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "Bonnummer:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 104)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 13)
        Me.Label2.TabIndex = 26
        Me.Label2.Text = "Tischnummer:"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(88, 101)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(72, 20)
        Me.TextBox1.TabIndex = 27
        '
        'Button21
        '
        Me.Button21.Location = New System.Drawing.Point(12, 139)
        Me.Button21.Name = "Button21"
        Me.Button21.Size = New System.Drawing.Size(131, 25)
        Me.Button21.TabIndex = 28
        Me.Button21.Text = "Saldo"
        Me.Button21.UseVisualStyleBackColor = True
        '
        'Button22
        '
        Me.Button22.Location = New System.Drawing.Point(149, 139)
        Me.Button22.Name = "Button22"
        Me.Button22.Size = New System.Drawing.Size(132, 25)
        Me.Button22.TabIndex = 29
        Me.Button22.Text = "Zwischenrechnung"
        Me.Button22.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 189)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(73, 13)
        Me.Label3.TabIndex = 30
        Me.Label3.Text = "Tischnummer:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(14, 275)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(49, 13)
        Me.Label6.TabIndex = 33
        Me.Label6.Text = "Zahlung:"
        '
        'txtTischNr
        '
        Me.txtTischNr.Location = New System.Drawing.Point(88, 186)
        Me.txtTischNr.Name = "txtTischNr"
        Me.txtTischNr.Size = New System.Drawing.Size(72, 20)
        Me.txtTischNr.TabIndex = 34
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Location = New System.Drawing.Point(17, 221)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(64, 17)
        Me.RadioButton1.TabIndex = 36
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "Im Haus"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(110, 221)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(81, 17)
        Me.RadioButton2.TabIndex = 37
        Me.RadioButton2.Text = "Außer Haus"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'ComboBox1
        '
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(110, 272)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(165, 21)
        Me.ComboBox1.TabIndex = 38
        '
        'cmdArtSearch
        '
        Me.cmdArtSearch.Location = New System.Drawing.Point(197, 214)
        Me.cmdArtSearch.Name = "cmdArtSearch"
        Me.cmdArtSearch.Size = New System.Drawing.Size(84, 24)
        Me.cmdArtSearch.TabIndex = 39
        Me.cmdArtSearch.Text = "suchen"
        Me.cmdArtSearch.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(14, 250)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(78, 13)
        Me.Label5.TabIndex = 40
        Me.Label5.Text = "Kundenanzahl:"
        '
        'ComboBox2
        '
        Me.ComboBox2.FormattingEnabled = True
        Me.ComboBox2.Location = New System.Drawing.Point(110, 244)
        Me.ComboBox2.Name = "ComboBox2"
        Me.ComboBox2.Size = New System.Drawing.Size(165, 21)
        Me.ComboBox2.TabIndex = 41
        '
        'lvSearch
        '
        Me.lvSearch.BackColor = System.Drawing.Color.White
        Me.lvSearch.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvSearch.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvSearch.FullRowSelect = True
        Me.lvSearch.GridLines = True
        Me.lvSearch.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvSearch.HideSelection = False
        Me.lvSearch.Location = New System.Drawing.Point(12, 338)
        Me.lvSearch.Name = "lvSearch"
        Me.lvSearch.Size = New System.Drawing.Size(272, 93)
        Me.lvSearch.TabIndex = 42
        Me.lvSearch.UseCompatibleStateImageBehavior = False
        Me.lvSearch.View = System.Windows.Forms.View.Details
        '
        'cmdSaveBon
        '
        Me.cmdSaveBon.Location = New System.Drawing.Point(81, 437)
        Me.cmdSaveBon.Name = "cmdSaveBon"
        Me.cmdSaveBon.Size = New System.Drawing.Size(131, 25)
        Me.cmdSaveBon.TabIndex = 43
        Me.cmdSaveBon.Text = "Bon speichern"
        Me.cmdSaveBon.UseVisualStyleBackColor = True
        '
        'txtKassenID2
        '
        Me.txtKassenID2.Location = New System.Drawing.Point(231, 101)
        Me.txtKassenID2.Name = "txtKassenID2"
        Me.txtKassenID2.Size = New System.Drawing.Size(44, 20)
        Me.txtKassenID2.TabIndex = 44
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(169, 104)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 13)
        Me.Label4.TabIndex = 45
        Me.Label4.Text = "KassenID:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(169, 189)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(56, 13)
        Me.Label8.TabIndex = 49
        Me.Label8.Text = "KassenID:"
        '
        'txtKassenID3
        '
        Me.txtKassenID3.Location = New System.Drawing.Point(231, 186)
        Me.txtKassenID3.Name = "txtKassenID3"
        Me.txtKassenID3.Size = New System.Drawing.Size(44, 20)
        Me.txtKassenID3.TabIndex = 48
        Me.txtKassenID3.Text = "0"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(13, 303)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(54, 13)
        Me.Label7.TabIndex = 50
        Me.Label7.Text = "Trinkgeld:"
        '
        'txtTrinkgeld
        '
        Me.txtTrinkgeld.Location = New System.Drawing.Point(110, 300)
        Me.txtTrinkgeld.Name = "txtTrinkgeld"
        Me.txtTrinkgeld.Size = New System.Drawing.Size(99, 20)
        Me.txtTrinkgeld.TabIndex = 51
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(19, 478)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(75, 13)
        Me.Label9.TabIndex = 52
        Me.Label9.Text = "Gutschein-Nr.:"
        '
        'txtGSNr
        '
        Me.txtGSNr.Location = New System.Drawing.Point(96, 475)
        Me.txtGSNr.Name = "txtGSNr"
        Me.txtGSNr.Size = New System.Drawing.Size(73, 20)
        Me.txtGSNr.TabIndex = 53
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(175, 478)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(37, 13)
        Me.Label10.TabIndex = 54
        Me.Label10.Text = "Kopie:"
        '
        'txtGSCopy
        '
        Me.txtGSCopy.Location = New System.Drawing.Point(211, 475)
        Me.txtGSCopy.Name = "txtGSCopy"
        Me.txtGSCopy.Size = New System.Drawing.Size(23, 20)
        Me.txtGSCopy.TabIndex = 55
        Me.txtGSCopy.Text = "0"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(242, 478)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(39, 13)
        Me.Label11.TabIndex = 56
        Me.Label11.Text = "(Ja - 1)"
        '
        'cmdGSprint
        '
        Me.cmdGSprint.Location = New System.Drawing.Point(78, 503)
        Me.cmdGSprint.Name = "cmdGSprint"
        Me.cmdGSprint.Size = New System.Drawing.Size(133, 28)
        Me.cmdGSprint.TabIndex = 57
        Me.cmdGSprint.Text = "Gutschein drucken"
        Me.cmdGSprint.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(18, 506)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(44, 24)
        Me.Button1.TabIndex = 58
        Me.Button1.Text = "User"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(220, 506)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(54, 23)
        Me.Button2.TabIndex = 59
        Me.Button2.Text = "ZNr"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(296, 544)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cmdGSprint)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.txtGSCopy)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtGSNr)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtTrinkgeld)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtKassenID3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtKassenID2)
        Me.Controls.Add(Me.cmdSaveBon)
        Me.Controls.Add(Me.lvSearch)
        Me.Controls.Add(Me.ComboBox2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cmdArtSearch)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.RadioButton2)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.txtTischNr)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Button22)
        Me.Controls.Add(Me.Button21)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Button18)
        Me.Controls.Add(Me.Button15)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents Button18 As System.Windows.Forms.Button
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button21 As System.Windows.Forms.Button
    Friend WithEvents Button22 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtTischNr As System.Windows.Forms.TextBox
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents cmdArtSearch As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Public WithEvents lvSearch As System.Windows.Forms.ListView
    Friend WithEvents cmdSaveBon As System.Windows.Forms.Button
    Friend WithEvents txtKassenID2 As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtKassenID3 As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtTrinkgeld As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtGSNr As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtGSCopy As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents cmdGSprint As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button

End Class
