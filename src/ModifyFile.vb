' Edits a text file whose path is the window title. It loads the file as UTF-8 when shown, or
' falls back to a header text if the file is absent. Buttons reload, save back to the same path,
' reset to the header, or close the window.
Imports System.Text

Public Class ModifyFile

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        Me.Close()

    End Sub

    Private Sub ModifyFile_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Borrows the icon from Form1's default instance so both windows look alike.
        Me.Icon = Form1.Icon

    End Sub

    Private Sub ModifyFile_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged

        txtFileContent.Width = Me.ClientSize.Width
        ' The text box takes all the client height above the button panel. The panel then sits 2
        ' pixels below it.
        txtFileContent.Height = Me.ClientSize.Height - pnlButtons.Height
        pnlButtons.Top = txtFileContent.Bottom + 2
        ' Centres the panel: a client width of 400 and a panel width of 200 give Left = 100. The
        ' fractional result is rounded to Integer on assignment.
        pnlButtons.Left = Me.ClientSize.Width / 2 - pnlButtons.Width / 2

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Try
            ' If the file is missing, the current text stays as it is. This differs from Shown,
            ' which falls back to the header.
            If IO.File.Exists(Me.Text) = True Then txtFileContent.Text = IO.File.ReadAllText(Me.Text, Encoding.UTF8)
        Catch ex As Exception
            MsgBox("Impossible de charger le fichier " & Me.Text & ": " & ex.Message, MsgBoxStyle.Critical, "Erreur fatale")
        End Try

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        Try
            ' Creates or overwrites the file. A failure is only reported in a message box, and the
            ' typed text stays in the box.
            IO.File.WriteAllText(Me.Text, txtFileContent.Text, Encoding.UTF8)
        Catch ex As Exception
            MsgBox("Impossible de sauvegarder le fichier " & Me.Text & ": " & ex.Message, MsgBoxStyle.Critical, "Erreur fatale")
        End Try

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        ' Only these three exact titles get a header. Any other title, including a name with a
        ' directory part, leaves the text untouched.
        Select Case Me.Text

            Case "server.cfg"

                txtFileContent.Text = "[Server config]" & vbCrLf

            Case "bannedip.cfg"

                txtFileContent.Text = "[Banned IP List]" & vbCrLf

            Case "whitelist.cfg"

                txtFileContent.Text = "[Whitelist]" & vbCrLf

        End Select

    End Sub

    ''' <summary>
    ''' The window title is the file path, relative to the working directory, so Text must be set
    ''' before showing; a missing file starts from its empty header.
    ''' </summary>
    Private Sub ModifyFile_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Try
            ' Calls the reset handler directly so the header logic lives in one place.
            If IO.File.Exists(Me.Text) = True Then txtFileContent.Text = IO.File.ReadAllText(Me.Text, Encoding.UTF8) Else Button3_Click(Button3, EventArgs.Empty)
        Catch ex As Exception
            MsgBox("Impossible de charger le fichier " & Me.Text & ": " & ex.Message, MsgBoxStyle.Critical, "Erreur fatale")
        End Try

    End Sub

End Class
