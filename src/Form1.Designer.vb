<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.txtChat = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkAcceptPending = New System.Windows.Forms.CheckBox()
        Me.lstPlayers = New System.Windows.Forms.ListBox()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Button11 = New System.Windows.Forms.Button()
        Me.txtSend = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkModifiable = New System.Windows.Forms.CheckBox()
        Me.chkAutosave = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.numMaxPlayers = New System.Windows.Forms.NumericUpDown()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.chkAutoscroll = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.numMaxPlayers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Impact", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.Label1.Location = New System.Drawing.Point(38, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(799, 61)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "A r t i s a m i n e 3 D   B ê t a   1 . 2   S e r v e r   ( R e v . 2 )"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(50, 39)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 14)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Port :"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(94, 36)
        Me.txtPort.MaxLength = 5
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(50, 22)
        Me.txtPort.TabIndex = 2
        Me.txtPort.Text = "7776"
        Me.txtPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(166, 39)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(66, 14)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "White list :"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(237, 34)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(81, 24)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "&Modifier..."
        Me.Button1.UseVisualStyleBackColor = True
        '
        'txtChat
        '
        Me.txtChat.BackColor = System.Drawing.SystemColors.Window
        Me.txtChat.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtChat.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtChat.Location = New System.Drawing.Point(14, 24)
        Me.txtChat.Multiline = True
        Me.txtChat.Name = "txtChat"
        Me.txtChat.ReadOnly = True
        Me.txtChat.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtChat.Size = New System.Drawing.Size(486, 293)
        Me.txtChat.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(337, 39)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(87, 14)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Configuration :"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(429, 34)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(81, 24)
        Me.Button2.TabIndex = 7
        Me.Button2.Text = "&Consulter..."
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(72, 620)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(128, 23)
        Me.Button3.TabIndex = 8
        Me.Button3.Text = "&Démarrer serveur"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(206, 620)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(109, 23)
        Me.Button4.TabIndex = 9
        Me.Button4.Text = "&Arrêter"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(321, 620)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(128, 23)
        Me.Button5.TabIndex = 10
        Me.Button5.Text = "&Effacer le texte"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(677, 620)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(128, 23)
        Me.Button6.TabIndex = 11
        Me.Button6.Text = "&Quitter"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(528, 39)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(118, 14)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Adresse IP bannies :"
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(652, 34)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(81, 24)
        Me.Button7.TabIndex = 13
        Me.Button7.Text = "M&odifier..."
        Me.Button7.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(12, 669)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(855, 22)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Copyright © 2026 Quavirel, tous droits réservés."
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chkAcceptPending
        '
        Me.chkAcceptPending.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkAcceptPending.Location = New System.Drawing.Point(455, 620)
        Me.chkAcceptPending.Name = "chkAcceptPending"
        Me.chkAcceptPending.Size = New System.Drawing.Size(216, 23)
        Me.chkAcceptPending.TabIndex = 15
        Me.chkAcceptPending.Text = "Dé&sactiver connexions ultérieures"
        Me.chkAcceptPending.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkAcceptPending.UseVisualStyleBackColor = True
        '
        'lstPlayers
        '
        Me.lstPlayers.FormattingEnabled = True
        Me.lstPlayers.ItemHeight = 14
        Me.lstPlayers.Location = New System.Drawing.Point(16, 24)
        Me.lstPlayers.Name = "lstPlayers"
        Me.lstPlayers.Size = New System.Drawing.Size(237, 298)
        Me.lstPlayers.TabIndex = 16
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(16, 328)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(75, 23)
        Me.Button8.TabIndex = 17
        Me.Button8.Text = "&Kick"
        Me.Button8.UseVisualStyleBackColor = True
        '
        'Button9
        '
        Me.Button9.Location = New System.Drawing.Point(178, 328)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(75, 23)
        Me.Button9.TabIndex = 18
        Me.Button9.Text = "&Bannir IP"
        Me.Button9.UseVisualStyleBackColor = True
        '
        'Button10
        '
        Me.Button10.Location = New System.Drawing.Point(97, 328)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(75, 23)
        Me.Button10.TabIndex = 19
        Me.Button10.Text = "M&uet"
        Me.Button10.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lstPlayers)
        Me.GroupBox1.Controls.Add(Me.Button10)
        Me.GroupBox1.Controls.Add(Me.Button8)
        Me.GroupBox1.Controls.Add(Me.Button9)
        Me.GroupBox1.Location = New System.Drawing.Point(567, 208)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(270, 365)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Utilisateurs connectés"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.Button11)
        Me.GroupBox2.Controls.Add(Me.txtSend)
        Me.GroupBox2.Controls.Add(Me.txtChat)
        Me.GroupBox2.Location = New System.Drawing.Point(38, 208)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(514, 365)
        Me.GroupBox2.TabIndex = 21
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Messages entrants"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(14, 331)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(76, 14)
        Me.Label7.TabIndex = 21
        Me.Label7.Text = "Chat admin :"
        '
        'Button11
        '
        Me.Button11.Location = New System.Drawing.Point(433, 327)
        Me.Button11.Name = "Button11"
        Me.Button11.Size = New System.Drawing.Size(67, 23)
        Me.Button11.TabIndex = 20
        Me.Button11.Text = "&Envoyer"
        Me.Button11.UseVisualStyleBackColor = True
        '
        'txtSend
        '
        Me.txtSend.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSend.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtSend.Location = New System.Drawing.Point(96, 328)
        Me.txtSend.MaxLength = 1024
        Me.txtSend.Name = "txtSend"
        Me.txtSend.Size = New System.Drawing.Size(326, 21)
        Me.txtSend.TabIndex = 6
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.txtPort)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.Button1)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.Button7)
        Me.GroupBox3.Controls.Add(Me.Button2)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Location = New System.Drawing.Point(38, 97)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(799, 83)
        Me.GroupBox3.TabIndex = 22
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Paramètres du serveur"
        '
        'chkModifiable
        '
        Me.chkModifiable.AutoSize = True
        Me.chkModifiable.Checked = True
        Me.chkModifiable.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkModifiable.Location = New System.Drawing.Point(54, 584)
        Me.chkModifiable.Name = "chkModifiable"
        Me.chkModifiable.Size = New System.Drawing.Size(119, 18)
        Me.chkModifiable.TabIndex = 23
        Me.chkModifiable.Text = "Ma&p modifiable  |"
        Me.chkModifiable.UseVisualStyleBackColor = True
        '
        'chkAutosave
        '
        Me.chkAutosave.AutoSize = True
        Me.chkAutosave.Checked = True
        Me.chkAutosave.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutosave.Location = New System.Drawing.Point(173, 584)
        Me.chkAutosave.Name = "chkAutosave"
        Me.chkAutosave.Size = New System.Drawing.Size(248, 18)
        Me.chkAutosave.TabIndex = 24
        Me.chkAutosave.Text = "Sau&vegarder la map automatiquement  |"
        Me.chkAutosave.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(423, 585)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(126, 14)
        Me.Label8.TabIndex = 25
        Me.Label8.Text = "Maximum connectés :"
        '
        'numMaxPlayers
        '
        Me.numMaxPlayers.Location = New System.Drawing.Point(555, 583)
        Me.numMaxPlayers.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numMaxPlayers.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numMaxPlayers.Name = "numMaxPlayers"
        Me.numMaxPlayers.Size = New System.Drawing.Size(63, 22)
        Me.numMaxPlayers.TabIndex = 26
        Me.numMaxPlayers.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.numMaxPlayers.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(625, 585)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(60, 14)
        Me.Label9.TabIndex = 27
        Me.Label9.Text = "joueurs  |"
        '
        'chkAutoscroll
        '
        Me.chkAutoscroll.AutoSize = True
        Me.chkAutoscroll.Checked = True
        Me.chkAutoscroll.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoscroll.Location = New System.Drawing.Point(691, 585)
        Me.chkAutoscroll.Name = "chkAutoscroll"
        Me.chkAutoscroll.Size = New System.Drawing.Size(114, 18)
        Me.chkAutoscroll.TabIndex = 28
        Me.chkAutoscroll.Text = "Dé&filement auto"
        Me.chkAutoscroll.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(879, 714)
        Me.Controls.Add(Me.chkAutoscroll)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.numMaxPlayers)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.chkAutosave)
        Me.Controls.Add(Me.chkModifiable)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.chkAcceptPending)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Label1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Artisamine3D Bêta 1.2 - Version serveur"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.numMaxPlayers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents txtPort As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Button1 As Button
    Friend WithEvents txtChat As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents Button6 As Button
    Friend WithEvents Label5 As Label
    Friend WithEvents Button7 As Button
    Friend WithEvents Label6 As Label
    Friend WithEvents chkAcceptPending As CheckBox
    Friend WithEvents lstPlayers As ListBox
    Friend WithEvents Button8 As Button
    Friend WithEvents Button9 As Button
    Friend WithEvents Button10 As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents Button11 As Button
    Friend WithEvents txtSend As TextBox
    Friend WithEvents chkModifiable As CheckBox
    Friend WithEvents Label7 As Label
    Friend WithEvents chkAutosave As CheckBox
    Friend WithEvents Label8 As Label
    Friend WithEvents numMaxPlayers As NumericUpDown
    Friend WithEvents Label9 As Label
    Friend WithEvents chkAutoscroll As CheckBox
End Class
