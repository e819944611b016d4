Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' Main window of a TCP block-world game server. Button3_Click starts the listener and then runs
''' the whole server loop inside that click handler, calling DoEvents so that the other buttons and
''' admin commands run between iterations and act by changing shared fields. Each client is a
''' ConnectedPlayer held in PlayerList. Its position in that list is its identity for HandleClient,
''' TreatClients and SendToAll. lstPlayers is rebuilt in the same order, so a selected row index is
''' also a PlayerList index.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' A client's "helo" must carry exactly this string as its only argument, or it is disconnected
    ''' with error 01.
    ''' </summary>
    Const gameVersion As String = "0.1.2"

    ''' <summary>
    ''' Map dimensions in blocks. OpenMap replaces them with the values in a map file header, and
    ''' only accepts files whose Y is exactly 64 and whose X and Z are at most 512.
    ''' </summary>
    Private chunkSizeX As Integer = 128
    Private chunkSizeY As Integer = 64
    Private chunkSizeZ As Integer = 128
    ''' <summary>
    ''' Stored as byte 12 of the map file header and reported to clients as the fourth number of
    ''' "mapd size".
    ''' </summary>
    Private mapType As Integer = 1
    Private map_md5 As String = Nothing
    ''' <summary>
    ''' Path relative to the working directory. The "map=" line of server.cfg can change it before
    ''' OpenMap reads it, and SaveMap writes back to the same path.
    ''' </summary>
    Private current_map As String = "default.amp"
    ''' <summary>
    ''' Both values round-trip through server.cfg. Setting spawn_protection=true also resets
    ''' spawn_radius to 25, so a spawn_radius line only takes effect if it comes after that line.
    ''' </summary>
    Private spawn_protect As Boolean = True
    Private spawn_radius As Integer = 25
    ''' <summary>
    ''' When True, "nick" only accepts names found in the lower-cased whitelist, so the comparison
    ''' ignores case.
    ''' </summary>
    Private whitelist_activated As Boolean = False
    ''' <summary>
    ''' Sent as "motd &lt;text&gt;" to each player when it spawns, but only if the text is
    ''' non-empty.
    ''' </summary>
    Private motd As String = String.Empty

    ''' <summary>
    ''' Exclusive upper bound on block values that SaveMap writes and that /replace accepts (0 to
    ''' 34). Client setblock commands use a tighter range of 0 to 30.
    ''' </summary>
    Const max_block As Integer = 35

    ''' <summary>
    ''' Indexed (x, y, z). Both ReDim statements pass the sizes as upper bounds, so each dimension
    ''' runs from 0 to the size inclusive. The loops use 0 to size - 1, and the default map's border
    ''' writes use index size.
    ''' </summary>
    Private chunk(,,) As Integer

    ''' <summary>
    ''' Always the inverse of chkAcceptPending. When False, new sockets are still accepted, but they
    ''' get error 23 and are flagged for removal.
    ''' </summary>
    Private accept_connections As Boolean = True
    Private server As TcpListener = Nothing
    ''' <summary>
    ''' True whenever the loop in Button3_Click is not running. Button4 and /quit set it to end the
    ''' loop, and FormClosing refuses to close while it is False.
    ''' </summary>
    Private must_stop As Boolean = True
    ''' <summary>
    ''' Indices shift when a player is removed. The removal loop at the end of each server iteration
    ''' is the only place entries are removed, so indices stay stable during command handling.
    ''' </summary>
    Private PlayerList As List(Of ConnectedPlayer) = New List(Of ConnectedPlayer)

    ''' <summary>
    ''' Mirrored by chkModifiable, which holds its inverse. While True, a client's setblock changes
    ''' nothing and the client is sent back the block already stored there.
    ''' </summary>
    Private read_only_map As Boolean = False

    ''' <summary>
    ''' Default spawn point, read from and saved to server.cfg as "spawn=x,y,z". It is sent to a
    ''' spawning client in x y z order.
    ''' </summary>
    Private spawn_point_x As Integer = 8
    Private spawn_point_z As Integer = 8
    Private spawn_point_y As Integer = 42

    ''' <summary>
    ''' Counts main-loop iterations, not time. At zero it reloads 3000 and calls SaveMap, so the
    ''' interval in seconds depends on the per-iteration sleep and on the workload.
    ''' </summary>
    Private map_save_clock = 3000

    ''' <summary>
    ''' True only while the loop in Button3_Click runs. Admin commands that touch players check it,
    ''' and Button6 refuses to end the program while it is True.
    ''' </summary>
    Private running As Boolean = False

    ''' <summary>
    ''' Kept in step with numMaxPlayers. A new client is accepted and then refused with error 19
    ''' when the list grows past this count.
    ''' </summary>
    Private max_players As Integer = 100

    ''' <summary>
    ''' Compared by exact string match against each player's IPAddress on every loop pass. Adding an
    ''' address therefore disconnects every matching client, even one already connected.
    ''' </summary>
    Private banned_ip As New List(Of String)
    ''' <summary>
    ''' Entries are trimmed and lower-cased when loaded so they can be compared with nick.ToLower.
    ''' </summary>
    Private whitelist As New List(Of String)

    ''' <summary>
    ''' Governs whether clients may place block 8, the block the /no_water command clears and the
    ''' help text calls water.
    ''' </summary>
    Private allow_water As Boolean = False
    ''' <summary>
    ''' Enables the movement-jump check in playermove, and the distance check and PutBlocks limit in
    ''' setblock.
    ''' </summary>
    Private anti_cheat As Boolean = True
    ''' <summary>
    ''' When True, each loop pass increments every player's NoMove counter, and a player reaching
    ''' 35000 is disconnected with error 32.
    ''' </summary>
    Private idle_detect As Boolean = True

    ''' <summary>
    ''' Built from the current culture's short date with "/" replaced by "_", so each calendar day
    ''' writes to its own log file. A culture whose short date uses another separator keeps that
    ''' separator in the name.
    ''' </summary>
    Private Function getLogName() As String ' Le nom du log est généré dynamiquement selon la date
        Return "server_activity_" & Date.Now.ToShortDateString.Replace("/", "_") & ".log"
    End Function

    ''' <summary>
    ''' Clears only the on-screen log. The log file on disk is not touched.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        txtChat.Clear()
    End Sub

    ' Affiche et enregistre les évènements survenant sur le serveur à l'écran et dans un fichier
    Public Sub AppendEvent(s As String)

        ' Line breaks are removed so each event fills one line of the log. Only text starting with
        ' "Liste des commandes", which is the /help output, keeps its line breaks.
        If Not s.StartsWith("Liste des commandes") Then s = s.Replace(vbCrLf, String.Empty)

        ' TimeOfDay.ToString starts with "hh:mm:ss", so Substring(0, 8) keeps hours, minutes and
        ' seconds and drops the fractional part.
        txtChat.AppendText("[" + Now.Date.ToShortDateString + " " + Now.TimeOfDay.ToString.Substring(0, 8) + "] " + s + vbCrLf)
        ' AppendAllText creates the day's log file on the first event and appends to it
        ' afterwards.
        IO.File.AppendAllText(getLogName(), "[" + Now.Date.ToShortDateString + " " + Now.TimeOfDay.ToString.Substring(0, 8) + "] " + s + vbCrLf)

    End Sub

    ''' <summary>
    ''' Header layout: bytes 0 to 4 are a fixed signature, byte 5 is zero, bytes 6-7, 8-9 and 10-11
    ''' are X, Y and Z as big-endian 16-bit values, byte 12 is mapType and byte 13 is zero. One byte
    ''' per block follows from offset 14. A missing file produces the built-in default map instead.
    ''' </summary>
    Private Sub OpenMap() 'Ouvre la carte depuis le fichier, ou bien crée une carte par défaut.

        If IO.File.Exists(current_map) Then

            Dim mapFile = IO.File.ReadAllBytes(current_map)

            ' If the signature or either zero byte does not match, the method returns without
            ' logging and leaves chunk and the sizes as they were. A file shorter than 14 bytes
            ' throws here.
            If mapFile(0) = 97 AndAlso mapFile(1) = 114 AndAlso mapFile(2) = 116 AndAlso mapFile(3) = 51 AndAlso mapFile(4) = 100 AndAlso mapFile(5) = 0 AndAlso mapFile(13) = 0 Then

                ' Example: bytes 6-7 = 0,128 give 0*256+128 = 128. A file declaring X = 600 (bytes
                ' 2,88) or Y other than 64 is ignored silently.
                If mapFile(6) * 256 + mapFile(7) <= 512 AndAlso mapFile(10) * 256 + mapFile(11) <= 512 AndAlso mapFile(8) * 256 + mapFile(9) = 64 Then

                    chunkSizeX = mapFile(6) * 256 + mapFile(7)
                    chunkSizeY = mapFile(8) * 256 + mapFile(9)
                    chunkSizeZ = mapFile(10) * 256 + mapFile(11)
                    mapType = mapFile(12)

                    ' Allocating before the copy discards any previous map. Upper bounds equal to
                    ' the sizes give each dimension one spare index.
                    ReDim chunk(chunkSizeX, chunkSizeY, chunkSizeZ)

                    Dim i = 0

                    ' Loops run z, then y, then x, but the offset formula below fixes the file
                    ' order as x fastest, then z, then y. The loop nesting only affects the order
                    ' of reads, not where each value lands.
                    For z = 0 To chunkSizeZ - 1
                        For y = 0 To chunkSizeY - 1
                            For x = 0 To chunkSizeX - 1

                                ' Worked example with 128x64x128: block (1,2,3) is at 1 + 3*128 +
                                ' 2*16384 = 33153, read from byte 33167. A file shorter than 14 +
                                ' X*Y*Z bytes throws here.
                                i = x + (z * chunkSizeX) + (y * chunkSizeX * chunkSizeZ)

                                chunk(x, y, z) = mapFile(i + 14)

                            Next
                        Next
                    Next

                    AppendEvent("La carte '" & current_map & "' a été chargée avec succès.")

                End If

            End If
        Else
            ' La carte est introuvable, on charge la carte par défaut

            ReDim chunk(128, 64, 128)

            ' The default map size is fixed at 128x64x128 regardless of anything in server.cfg.
            chunkSizeX = 128
            chunkSizeY = 64
            chunkSizeZ = 128

            ' Fills horizontal layers by height. Type 10 goes at y=0, 3 at y=1 to 27, 4 at y=28, 2
            ' at y=29 to 31, 1 at y=32, and 0 above. The help text calls 0 air.
            For x = 0 To chunkSizeX - 1
                For y = 0 To chunkSizeY - 1
                    For z = 0 To chunkSizeZ - 1
                        Select Case y
                            Case 0
                                chunk(x, y, z) = 10
                            Case 1 To 27
                                chunk(x, y, z) = 3
                            Case 28
                                chunk(x, y, z) = 4
                            Case 29 To 31
                                chunk(x, y, z) = 2
                            Case 32
                                chunk(x, y, z) = 1
                            Case Else
                                chunk(x, y, z) = 0
                        End Select
                    Next
                Next
            Next

            ' Builds walls of type 8, three blocks thick and up to y=32, on the low-x and high-x
            ' sides. With x = 0..2 the mirrored index chunkSizeX - x gives 128, 127 and 126. Index
            ' 128 is the spare slot, so only 126 and 127 fall inside the loops that read the map.
            For x = 0 To 2
                For y = 0 To 32
                    For z = 0 To chunkSizeZ - 1
                        chunk(x, y, z) = 8
                        chunk(chunkSizeX - x, y, z) = 8
                    Next
                Next
            Next

            ' Same three-thick walls on the low-z and high-z faces. They also cover the y=0 layer
            ' wherever they stand.
            For x = 0 To chunkSizeX - 1
                For y = 0 To 32
                    For z = 0 To 2
                        chunk(x, y, z) = 8
                        chunk(x, y, chunkSizeZ - z) = 8
                    Next
                Next
            Next

            AppendEvent("Carte '" & current_map & "' introuvable dans le chemin spécifié. Une carte générique a été créée.")

        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless chkAutosave is ticked. The periodic save, the save at shutdown and the
    ''' "autosave" config setting all go through that checkbox.
    ''' </summary>
    Private Sub SaveMap()

        If chkAutosave.Checked Then

            ' The existing file is deleted before the new bytes are built. An exception after this
            ' line therefore leaves no map file on disk.
            If System.IO.File.Exists(current_map) Then System.IO.File.Delete(current_map)

            ' Length is X*Y*Z + 14. For 128x64x128 that is 1,048,576 block bytes plus the 14-byte
            ' header, 1,048,590 in all.
            Dim mapFile(0 To (chunkSizeX * chunkSizeY * chunkSizeZ) + 13) As Byte '-1 + 14 /// Il y a les bytes d'entête séparés du bloc de chunks

            mapFile(0) = 97 ' Notation de la carte Artisamine3D

            mapFile(1) = 114
            mapFile(2) = 116
            mapFile(3) = 51
            mapFile(4) = 100

            mapFile(5) = 0 '\0, 0x00
            ' Big-endian split of each dimension. 128 becomes 0 and 128, and 512 becomes 2 and 0.
            ' OpenMap rebuilds it as high*256 + low.
            mapFile(6) = chunkSizeX \ 256
            mapFile(7) = chunkSizeX Mod 256
            mapFile(8) = chunkSizeY \ 256
            mapFile(9) = chunkSizeY Mod 256
            mapFile(10) = chunkSizeZ \ 256
            mapFile(11) = chunkSizeZ Mod 256
            mapFile(12) = mapType
            mapFile(13) = 0

            Dim i = 0

            ' Uses the same offset formula as OpenMap, so a saved map reloads with every block in
            ' the same place.
            For y = 0 To chunkSizeY - 1
                For z = 0 To chunkSizeZ - 1
                    For x = 0 To chunkSizeX - 1

                        i = x + (z * chunkSizeX) + (y * chunkSizeX * chunkSizeZ)
                        ' Values outside 0 to max_block - 1 are skipped, and their byte stays 0.
                        If chunk(x, y, z) >= 0 AndAlso chunk(x, y, z) < max_block Then mapFile(i + 14) = chunk(x, y, z)

                    Next
                Next
            Next

            System.IO.File.WriteAllBytes(current_map, mapFile)

            AppendEvent("La carte '" & current_map & "' a été enregistrée avec succès!")

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds lstPlayers in PlayerList order, so the button handlers can use SelectedIndex
    ''' directly as a player index. Unnamed clients are shown by IP address alone.
    ''' </summary>
    Public Sub RefreshPlayerList()

        Dim old_sel = lstPlayers.SelectedIndex

        lstPlayers.Items.Clear()

        For i = 0 To PlayerList.Count - 1

            If String.IsNullOrEmpty(PlayerList(i).Nickname) Then
                lstPlayers.Items.Add(PlayerList(i).IPAddress)
            Else
                lstPlayers.Items.Add(PlayerList(i).Nickname & " [" & PlayerList(i).IPAddress & "]")
            End If

        Next i

        ' Keeps the old selection if it still exists. A selection of -1 (none) passes the first
        ' test and stays -1. A selection past the new end, for example row 3 when only 3 rows
        ' remain, falls back to row 0.
        If lstPlayers.Items.Count > old_sel Then
            lstPlayers.SelectedIndex = old_sel
        ElseIf lstPlayers.Items.Count > 0 Then
            lstPlayers.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Puts the cursor in the admin input box once the window is visible.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        txtSend.Select()
        txtSend.Focus()
        AppendEvent("Logiciel serveur démarré avec succès.")
        ' KeyPreview lets the form receive key events before the focused control.
        Me.KeyPreview = True
    End Sub

    ''' <summary>
    ''' A ticked box means connections are refused. The caption then names what unticking will do.
    ''' </summary>
    Private Sub chkAcceptPending_CheckedChanged(sender As Object, e As EventArgs) Handles chkAcceptPending.CheckedChanged
        If chkAcceptPending.Checked Then
            chkAcceptPending.Text = "Activer connexion&s"
        Else
            chkAcceptPending.Text = "Dé&sactiver connexions"
        End If

        accept_connections = Not chkAcceptPending.Checked

    End Sub

    ''' <summary>
    ''' End terminates the process at once. Doing that only while the loop is stopped means the map
    ''' and ban list have already been saved by the loop's exit path.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        If Not running Then
            End
        End If

    End Sub

    ''' <summary>
    ''' Hashes the UTF-8 bytes of text and returns 32 lower-case hex digits. The ping tokens use it,
    ''' and the pong check compares the token exactly as generated.
    ''' </summary>
    Public Function MD5FromString(ByVal text As String) As String
        Using md5sum As MD5 = MD5.Create()
            Dim chaine() As Byte

            chaine = Encoding.UTF8.GetBytes(text)

            MD5FromString = BitConverter.ToString(md5sum.ComputeHash(chaine)).Replace("-", "").ToLower()

        End Using
    End Function

    ''' <summary>
    ''' Start handler. It validates the port, starts the listener, loads or creates the three .cfg
    ''' files, loads the map, then stays in the server loop until must_stop becomes True. Requiring
    ''' must_stop and not running rejects a second start while a loop is active.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        If must_stop AndAlso Not running Then

            ' IsNumeric also accepts values such as "80.5", which CInt rounds to the nearest even
            ' integer, giving 80.
            If Not IsNumeric(txtPort.Text) Then
                MsgBox("Le numéro de port est invalide. Il doit être un entier numérique compris entre 1 et 65535.", vbCritical + vbOKOnly, "Erreur fatale")
                Exit Sub
            End If

            Dim port As Integer = CInt(txtPort.Text)

            ' The textbox is reset to 7776 on an out-of-range port, but the server does not start
            ' until the button is pressed again.
            If port <= 0 Or port > 65535 Then
                MsgBox("Le numéro de port doit être compris entre 1 et 65535.", vbCritical + vbOKOnly, "Erreur fatale")
                txtPort.Text = "7776"
                Exit Sub
            End If

            Try

                ' Listens on every local interface. If Start fails, for example because the port
                ' is in use, the reason is logged and no server state has changed yet.
                server = New TcpListener(IPAddress.Any, port)
                server.Start()

            Catch ex As Exception

                AppendEvent("Impossible de démarrer le serveur. Raison renvoyée par .NET: " & ex.Message)
                Exit Sub

            End Try

            ' Resets the autosave countdown and clears players and lists, so each start reloads
            ' the ban list and whitelist from disk.
            map_save_clock = 3000

            must_stop = False

            PlayerList.Clear()

            txtChat.Select()
            txtChat.Focus()
            banned_ip.Clear()
            whitelist.Clear()

            ' Missing files are created with only their section header, so the ReadAllLines calls
            ' below always find a file.
            If Not System.IO.File.Exists("whitelist.cfg") Then
                System.IO.File.WriteAllText("whitelist.cfg", "[Whitelist]" & vbCrLf)
            End If

            If Not System.IO.File.Exists("bannedip.cfg") Then
                System.IO.File.WriteAllText("bannedip.cfg", "[Banned IP List]" & vbCrLf)
            End If

            If Not System.IO.File.Exists("server.cfg") Then
                Dim cfg_file As String = "[Server config]" & vbCrLf

                cfg_file += "whitelist=false" & vbCrLf
                cfg_file += "spawn=8,42,8" & vbCrLf
                cfg_file += "spawn_protection=true" & vbCrLf
                cfg_file += "spawn_radius=25 ;5 blocs à la ronde" & vbCrLf
                cfg_file += "motd=Bienvenue sur le serveur!" & vbCrLf
                cfg_file += "autosave=true" & vbCrLf
                cfg_file += "max_players=100" & vbCrLf
                cfg_file += "map=default.amp" & vbCrLf
                cfg_file += "readonly=false" & vbCrLf
                cfg_file += "allow_water=false" & vbCrLf
                cfg_file += "anticheat=true ;Désactivez si les procédures anti-triche sont trop draconiens" & vbCrLf
                cfg_file += "idledetect=true ;Si un joueur est trop inactif, il sera kické" & vbCrLf

                System.IO.File.WriteAllText("server.cfg", cfg_file)
            End If

            ' Lines starting with "[" are section headers and are skipped. Trimmed duplicates are
            ' stored once. Blank lines are not filtered here, unlike the whitelist loop.
            For Each line In System.IO.File.ReadAllLines("bannedip.cfg")

                If Not line.StartsWith("[") Then
                    If Not banned_ip.Contains(line.Trim) Then
                        banned_ip.Add(line.Trim)
                    End If
                End If

            Next

            ' `And` evaluates both sides, which is harmless here because line is never Nothing.
            For Each line In System.IO.File.ReadAllLines("whitelist.cfg")

                If Not line.StartsWith("[") And line.Length > 0 Then
                    If Not whitelist.Contains(line.Trim.ToLower) Then
                        whitelist.Add(line.Trim.ToLower)
                    End If
                End If

            Next

            Dim config_error As String = String.Empty
            Dim line_number As Integer = 0

            ' line_number counts every physical line, comments and headers included, so error
            ' messages point at the real line in server.cfg.
            For Each line In System.IO.File.ReadAllLines("server.cfg")

                line_number += 1

                ' Everything from the first ";" is treated as a comment. "spawn_radius=25 ;5 blocs
                ' à la ronde" becomes "spawn_radius=25" after Trim.
                If line.Contains(";") Then
                    line = line.Substring(0, line.IndexOf(";"))
                End If

                line = line.Trim

                If line.Length > 0 AndAlso Not line.StartsWith("[") Then

                    If line.Contains("=") Then

                        ' Only the first two pieces are used, so a value containing "=" is cut
                        ' there: "motd=a=b" yields "a". The key is lower-cased, but values keep
                        ' their case unless a case below lowers them.
                        Dim parts_line() As String = line.Split("=")
                        Dim param As String = LCase(parts_line(0)).Trim
                        Dim value As String = parts_line(1).Trim

                        Select Case param

                            Case "whitelist"

                                If LCase(value) = "true" Then
                                    whitelist_activated = True
                                Else
                                    whitelist_activated = False
                                End If

                            Case "spawn" ' Il faut les 3 coords X, Y et Z

                                ' Requires exactly three comma-separated parts. "8,42" or
                                ' "8,42,8,1" both add a spawn error.
                                If value.Contains(",") Then

                                    Dim params() As String = Split(value, ",")

                                    If params.Count = 3 Then

                                        If IsNumeric(params(0)) And IsNumeric(params(1)) And IsNumeric(params(2)) Then

                                            Dim req_x As Integer
                                            Dim req_y As Integer
                                            Dim req_z As Integer

                                            ' IsNumeric accepts "3.5" but Convert.ToInt32 on that
                                            ' string throws a FormatException. The Catch records
                                            ' the error and Continue For moves on to the next
                                            ' config line.
                                            Try

                                                req_x = Convert.ToInt32(params(0))
                                                req_y = Convert.ToInt32(params(1))
                                                req_z = Convert.ToInt32(params(2))

                                            Catch exc As Exception

                                                config_error += "Erreur à la ligne " & line_number.ToString & ": Les paramètres de la propriété 'spawn' sont invalides." & vbCrLf

                                                Continue For

                                            End Try

                                            ' Checked against the dimensions held before OpenMap
                                            ' runs further down. On the first start these are the
                                            ' 128x64x128 defaults.
                                            If req_x < 0 Or req_x > chunkSizeX - 1 Or req_y < 0 Or req_y > chunkSizeY - 1 Or req_z < 0 Or req_z > chunkSizeZ - 1 Then
                                                config_error += "Erreur à la ligne " & line_number.ToString & ": Les paramètres de la propriété 'spawn' sont invalides." & vbCrLf
                                            Else
                                                spawn_point_x = req_x
                                                spawn_point_y = req_y
                                                spawn_point_z = req_z
                                            End If

                                        Else
                                            config_error += "Erreur à la ligne " & line_number.ToString & ": Les paramètres de la propriété 'spawn' sont invalides." & vbCrLf
                                        End If
                                    Else
                                        config_error += "Erreur à la ligne " & line_number.ToString & ": Les paramètres de la propriété 'spawn' sont invalides." & vbCrLf
                                    End If
                                Else
                                    config_error += "Erreur à la ligne " & line_number.ToString & ": Les paramètres de la propriété 'spawn' sont invalides." & vbCrLf
                                End If

                            ' Compared case-sensitively, unlike the other true/false keys, so
                            ' "True" turns protection off. The radius is reset to 25 on every
                            ' "true".
                            Case "spawn_protection"
                                If value = "true" Then
                                    spawn_protect = True
                                    spawn_radius = 25
                                Else
                                    spawn_protect = False
                                End If

                            Case "spawn_radius"

                                ' Must be strictly between 0 and 1000. CInt rounds fractional
                                ' values, so 2.5 becomes 2.
                                If IsNumeric(value) AndAlso CDbl(value) > 0 AndAlso CDbl(value) < 1000 Then
                                    spawn_radius = CInt(value)
                                End If

                            Case "motd"

                                ' A value over 50 characters is cut to 50, and only then are
                                ' characters 0 to 32 removed, spaces included. A shorter motd is
                                ' kept exactly as written.
                                If value.Length > 50 Then
                                    value = value.Substring(0, 50)
                                    For char_code = 0 To 32
                                        If value.Contains(Chr(char_code)) Then value = value.Replace(Chr(char_code), String.Empty)
                                    Next
                                End If
                                motd = value

                            Case "autosave"
                                If LCase(value) = "true" Then
                                    chkAutosave.Checked = True
                                Else
                                    chkAutosave.Checked = False
                                End If

                            ' Clamped to 1 through 1000, so "0" gives 1 and "5000" gives 1000.
                            ' Convert.ToInt32 accepts only whole-number text.
                            Case "max_players"
                                If IsNumeric(value) Then
                                    Dim temp As Integer = Convert.ToInt32(value)
                                    If temp < 1 Then temp = 1
                                    If temp > 1000 Then temp = 1000
                                    max_players = temp
                                    ' Setting the control raises numMaxPlayers_ValueChanged, which
                                    ' writes the same value back into max_players.
                                    numMaxPlayers.Value = temp
                                End If

                            ' Takes effect because OpenMap is called only after this loop
                            ' finishes.
                            Case "map"
                                current_map = value

                            Case "readonly"
                                If LCase(value) = "true" Then
                                    read_only_map = True
                                Else
                                    read_only_map = False
                                End If
                                ' Changing the checkbox raises its CheckedChanged handler, which
                                ' recomputes read_only_map to the same value.
                                chkModifiable.Checked = Not read_only_map

                            Case "allow_water"
                                If LCase(value) = "true" Then
                                    allow_water = True
                                Else
                                    allow_water = False
                                End If

                            Case "anticheat"
                                If LCase(value) = "true" Then
                                    anti_cheat = True
                                Else
                                    anti_cheat = False
                                End If

                            Case "idledetect"
                                If LCase(value) = "true" Then
                                    idle_detect = True
                                Else
                                    idle_detect = False
                                End If

                            Case Else
                                config_error += "Erreur à la ligne " & line_number.ToString & ": La propriété '" & line & "' n'est pas une propriété valide." & vbCrLf

                        End Select

                    Else
                        config_error += "Erreur à la ligne " & line_number.ToString & ": Aucun paramètre trouvé à la propriété '" & line & "'." & vbCrLf
                    End If

                End If

            Next

            ' In VB, comparing a string with Nothing treats Nothing as empty, so this test simply
            ' means "some error text was collected". The message box blocks while the listener is
            ' already running, so incoming connections wait in its backlog.
            If config_error <> Nothing AndAlso config_error.Length > 0 Then
                MsgBox("Lors du chargement de server.cfg, une ou plusieurs erreurs ont été trouvées dans ce fichier de configuration :" & vbCrLf & vbCrLf & config_error, vbCritical + vbOKOnly, "Erreur")
            End If

            AppendEvent("Fichiers de configuration chargés.")

            ' The map is loaded after the config so a "map=" line chooses which file to open.
            OpenMap()

            AppendEvent("Le serveur a été démarré avec succès.")

            Dim i As Integer = 0

            running = True

            ' Each iteration accepts at most one client, ticks the autosave countdown, and for
            ' every player reads input, splits lines, runs its timers and executes one command. It
            ' then sends one queued message per queue and removes flagged players. Button handlers
            ' run inside the DoEvents calls and can set must_stop to end the loop.
            While Not must_stop

                Try

                    ' Pending does not block, so the loop keeps serving connected players while no
                    ' one is connecting.
                    If server.Pending Then
                        PlayerList.Add(New ConnectedPlayer(server.AcceptTcpClient))
                        AppendEvent("Nouveau client connecté (Adresse IP: " & PlayerList(PlayerList.Count - 1).IPAddress & ").")

                        ' The newcomer is added before the count is tested, so the list can
                        ' briefly hold max_players + 1 entries.
                        If PlayerList.Count > max_players Then
                            PlayerList(i).Send("error 19") ' Max de joueurs atteint
                            PlayerList(i).MustDestroy = True
                        End If

                        If accept_connections = False Then
                            PlayerList(i).Send("error 23") ' Connexions désactivées par l'administrateur
                            PlayerList(i).MustDestroy = True
                        End If

                        RefreshPlayerList()

                    End If

                    ' After 3000 iterations SaveMap is called, and it writes only if autosave is
                    ' ticked. The countdown restarts either way.
                    If map_save_clock > 0 Then
                        map_save_clock -= 1
                    Else
                        map_save_clock = 3000
                        SaveMap()
                    End If

                    'Joueur inactif pendant trop longtemps => se déconnecte (35000)

                    If PlayerList.Count > 0 Then

                        For i = 0 To PlayerList.Count - 1

                            ' A client that has no nickname, or has not started a map download,
                            ' loses one ConnectTimeout unit per pass and gets error 16 at zero.
                            ' "mapd" sets it to -1, which neither branch touches, ending the
                            ' countdown. Comparing a Nothing nickname with String.Empty is also
                            ' true in VB.
                            If PlayerList(i).Nickname = String.Empty Or PlayerList(i).ClientMapState = ConnectedPlayer.MapState.NotSent Then
                                If PlayerList(i).ConnectTimeout > 0 Then
                                    PlayerList(i).ConnectTimeout -= 1
                                ElseIf PlayerList(i).ConnectTimeout = 0 Then
                                    PlayerList(i).Send("error 16") ' Temps écoulé
                                    PlayerList(i).MustDestroy = True
                                End If

                            End If

                            ' Checked on every pass, so a ban added with Button9 disconnects
                            ' matching clients that are already connected, not only new ones.
                            If banned_ip.Contains(PlayerList(i).IPAddress) Then
                                PlayerList(i).Send("error 03")
                                PlayerList(i).MustDestroy = True
                            Else

                                HandleClient(i)

                                With PlayerList(i)

                                    ' Splits complete lines off the accumulator and queues each
                                    ' one without its LF. A partial line stays for later reads:
                                    ' "helo 0.1.2\nnick Bo" queues "helo 0.1.2" and leaves "nick
                                    ' Bo". A CR sent before the LF stays part of the command.
                                    Do While .StringAccumulator.Contains(vbLf)
                                        .Commands.Enqueue(.StringAccumulator.Substring(0, .StringAccumulator.IndexOf(vbLf)))
                                        .StringAccumulator = .StringAccumulator.Remove(0, .StringAccumulator.IndexOf(vbLf) + 1)
                                    Loop

                                    ' More than 16384 characters with no LF disconnects the client
                                    ' with error 18.
                                    If .StringAccumulator.Length > 16384 Then
                                        .StringAccumulator = String.Empty
                                        .Send("error 18")
                                        .MustDestroy = True
                                    End If

                                End With

                                If i < PlayerList.Count Then
                                    ' Ping cycle. WaitingPing counts down one per pass from 1000.
                                    ' At zero, a new token is sent if none is outstanding. If the
                                    ' previous token is still unanswered, the client gets error
                                    ' 12. A matching pong clears the token and restarts the
                                    ' countdown, so a client has one full countdown period to
                                    ' answer.
                                    If PlayerList(i).WaitingPing > 0 Then
                                        PlayerList(i).WaitingPing -= 1 ' Si une requête ping est en attente, la timeout est surveillée ici.
                                    ElseIf PlayerList(i).WaitingPing = 0 Then

                                        PlayerList(i).WaitingPing = 1000 ' On envoie la requête de ping ici

                                        ' The token hashes the current tick count plus the
                                        ' nickname, so it changes with every ping and cannot be
                                        ' reused from an earlier pong.
                                        If PlayerList(i).WaitingPingHash = Nothing Then
                                            PlayerList(i).WaitingPingHash = MD5FromString(DateTime.Now.Ticks.ToString() & PlayerList(i).Nickname)
                                            PlayerList(i).Send("ping " & PlayerList(i).WaitingPingHash)
                                        Else
                                            PlayerList(i).Send("error 12") ' Pong non reçu, on coupe la connexion
                                            PlayerList(i).MustDestroy = True
                                        End If

                                    End If

                                    ' NoMove grows by one per pass only while idle detection is
                                    ' on, and playermove resets it. Turning detection off zeroes
                                    ' the counter, so turning it back on starts a player's count
                                    ' from scratch.
                                    If PlayerList(i).NoMove >= 35000 Then
                                        PlayerList(i).Send("error 32")
                                        PlayerList(i).MustDestroy = True
                                    ElseIf idle_detect Then

                                        PlayerList(i).NoMove += 1

                                    ElseIf PlayerList(i).NoMove > 0 Then
                                        PlayerList(i).NoMove = 0
                                    End If

                                    ' Same limits as the playermove check: 550 blocks beyond the
                                    ' map horizontally and 1024 above or below. Positions set by
                                    ' spawn or /tp are checked here too.
                                    If PlayerList(i).X < -550 Or PlayerList(i).Y < -1024 Or PlayerList(i).Z < -550 Or PlayerList(i).X > chunkSizeX + 550 Or PlayerList(i).Y > 1024 Or PlayerList(i).Z > chunkSizeZ + 550 Then
                                        PlayerList(i).Send("error 08") 'Emplacement interdit (au-delà des 550 Unités ou plus haut ou plus bas qu'il n'est permis)
                                        PlayerList(i).MustDestroy = True
                                    End If

                                End If

                                ' PutBlocks counts setblocks accepted under the distance check
                                ' since the previous pass and is cleared on every pass. Turning
                                ' anti-cheat off clears it before the test, so the limit never
                                ' triggers.
                                If Not anti_cheat Then PlayerList(i).PutBlocks = 0

                                If PlayerList(i).PutBlocks > 100 Then
                                    PlayerList(i).Send("error 26")
                                    PlayerList(i).MustDestroy = True
                                Else
                                    PlayerList(i).PutBlocks = 0
                                End If

                                ' At most one queued command per player runs per pass. Remaining
                                ' commands wait for later iterations, and TreatClients disconnects
                                ' a client whose queue passes 500.
                                TreatClients(i)

                            End If

                        Next i

                        ' Sends at most one message from each queue per player per pass. This
                        ' paces a map download to one "block" line per iteration. Setblocks held
                        ' during the download drain alongside it, so some can arrive before "mapd
                        ' ok".
                        For i = 0 To PlayerList.Count - 1
                            If PlayerList(i).SendQueue.Count > 0 Then
                                PlayerList(i).Send(PlayerList(i).SendQueue.Dequeue)
                            End If

                            If PlayerList(i).SetBlockQueue.Count > 0 Then
                                PlayerList(i).Send(PlayerList(i).SetBlockQueue.Dequeue)
                            End If

                        Next i

                        ' The short sleep stops the loop from spinning a core. DoEvents lets the
                        ' window and the admin controls respond.
                        Threading.Thread.Sleep(1)
                        My.Application.DoEvents()

                    Else

                        ' With no players, the list box is rebuilt only if it is out of step, for
                        ' example right after the last player was removed.
                        If lstPlayers.Items.Count <> PlayerList.Count Then
                            RefreshPlayerList()
                        End If

                        Threading.Thread.Sleep(10)
                        My.Application.DoEvents()

                    End If

                    ' Removes at most one player per scan, then restarts the scan with Continue
                    ' Do, because RemoveAt shifts every later index. Exit Do runs only after a
                    ' full scan finds nothing to remove.
                    Do While 1 = 1

                        For i = 0 To PlayerList.Count - 1

                            ' A player is removed when flagged or when its socket reference has
                            ' been cleared, as CloseClient does. Named players are announced to
                            ' the others with "oldplayer", and the player's own index is excluded.
                            If PlayerList(i).MustDestroy OrElse PlayerList(i).ClientSocket Is Nothing Then
                                If PlayerList(i).Nickname = String.Empty Then
                                    AppendEvent("Le client " & PlayerList(i).IPAddress & " a été déconnecté.")
                                Else
                                    SendToAll("oldplayer " & PlayerList(i).Nickname, i)
                                    AppendEvent("Le joueur " & PlayerList(i).Nickname & " a été déconnecté.")
                                End If

                                If PlayerList(i).ClientSocket IsNot Nothing Then PlayerList(i).ClientSocket.Close()
                                PlayerList.RemoveAt(i)
                                RefreshPlayerList()
                                Continue Do

                            End If

                        Next i
                        Exit Do
                    Loop
                Catch ex As Exception
                    AppendEvent("Erreur: " & ex.Message)
                End Try
            End While

            ' Shutdown path. It runs after Button4 or /quit sets must_stop: listener off, sockets
            ' closed, ban list written, players cleared, and the map saved if autosave is ticked.
            running = False
            server.Stop()

            For i = 0 To PlayerList.Count - 1
                If PlayerList(i).ClientSocket IsNot Nothing Then
                    PlayerList(i).ClientSocket.Close()
                End If
            Next

            SaveBannedIP()
            PlayerList.Clear()
            RefreshPlayerList()
            SaveMap()

        End If

    End Sub

    ''' <summary>
    ''' Hashes one byte per block in the same x, then z, then y order as the map file, and returns
    ''' upper-case hex without dashes. "mapd size" sends it. A block value outside 0 to 255 makes
    ''' Convert.ToByte throw.
    ''' </summary>
    Private Function GetMapMD5() As String

        Dim md5Hasher As MD5 = MD5.Create
        Dim Hash() As Byte, inputBytes() As Byte

        ReDim inputBytes(chunkSizeX * chunkSizeY * chunkSizeZ - 1)

        For x = 0 To chunkSizeX - 1
            For y = 0 To chunkSizeY - 1
                For z = 0 To chunkSizeZ - 1

                    inputBytes(x + (z * chunkSizeX) + (y * chunkSizeX * chunkSizeZ)) = Convert.ToByte(chunk(x, y, z))

                Next
            Next
        Next

        Hash = md5Hasher.ComputeHash(inputBytes)

        Return BitConverter.ToString(Hash).Replace("-", "")

    End Function

    ''' <summary>
    ''' Reads whatever bytes the socket already holds and appends them, decoded as UTF-8, to the
    ''' player's StringAccumulator. The main loop then splits that text into commands. Flagged
    ''' players are skipped.
    ''' </summary>
    Private Sub HandleClient(i As Integer)

        If Not PlayerList(i).MustDestroy Then

            Dim sck As TcpClient = PlayerList(i).ClientSocket

            ' AndAlso stops before sck.Available is read on a missing socket. Available is an
            ' Integer used as a Boolean, so any nonzero byte count counts as True.
            If Not (PlayerList(i).ClientSocket Is Nothing) AndAlso sck.Available Then

                Dim stream As NetworkStream = sck.GetStream

                ' The buffer is sized to the bytes already waiting, so Read returns without
                ' blocking the server loop.
                Dim data(sck.Available - 1) As Byte

                Try

                    Dim bytesRead As Integer = stream.Read(data, 0, data.Length)

                    ' A read of zero bytes leaves the accumulator unchanged and returns without
                    ' flagging the player.
                    If bytesRead = 0 Then Exit Sub

                    Dim recv As String = Encoding.UTF8.GetString(data, 0, bytesRead)

                    PlayerList(i).StringAccumulator += recv

                Catch ex As Exception
                    AppendEvent("Client déconnecté.")
                    PlayerList(i).MustDestroy = True

                End Try

                sck = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shuts down and closes a player's socket and then clears the reference, which lets the main
    ''' loop's removal pass drop the entry. Out-of-range indices are ignored. Errors while closing
    ''' are swallowed so the cleanup below still runs.
    ''' </summary>
    Private Sub CloseClient(i As Integer)

        If i < 0 Or i > PlayerList.Count - 1 Then Exit Sub

        If PlayerList(i).ClientSocket IsNot Nothing Then

            Try

                If PlayerList(i).ClientSocket.Connected Then
                    PlayerList(i).ClientSocket.Client.Shutdown(SocketShutdown.Both)
                    PlayerList(i).ClientSocket.Close()
                End If

            Catch ex As Exception
                My.Application.DoEvents()
            End Try

            ' Clearing ClientSocket and setting MustDestroy together make the removal loop treat
            ' the entry as gone.
            PlayerList(i).ClientSocket = Nothing
            PlayerList(i).MustDestroy = True
            SendToAll("oldplayer " & PlayerList(i).Nickname, i)
            RefreshPlayerList()

        End If
    End Sub

    ''' <summary>
    ''' Runs one queued command for player i. Clients are expected to send, in order, "helo
    ''' &lt;version&gt;", "nick &lt;name&gt;", "mapd size" and "mapd down", then "spawn". After that
    ''' they may send chat, playermove and setblock. "pong" is accepted any time after helo. A
    ''' failed check almost always sends an error code and flags the player.
    ''' </summary>
    Private Sub TreatClients(i As Integer)

        If PlayerList(i).Commands.Count = 0 OrElse PlayerList(i).MustDestroy Then Exit Sub

        Dim command = PlayerList(i).Commands.Dequeue

        Dim func As String = String.Empty
        Dim args_l() As String, i2 As Integer
        Dim args_str As String = Nothing

        ' The command has already been dequeued, so Count here is the number still waiting. More
        ' than 500 backlogged lines disconnects the client.
        If PlayerList(i).Commands.Count > 500 OrElse command.Length > 16384 Then
            PlayerList(i).Send("error 18")
            PlayerList(i).MustDestroy = True
            Exit Sub
        End If

        ' The function name is the text before the first space, and the arguments are split on
        ' single spaces. "chat hi  there" gives args_l = {"hi", "", "there"}. With no space at
        ' all, args_l stays Nothing.
        If command.Contains(" ") Then
            func = command.Substring(0, command.IndexOf(" "))
            args_str = command.Remove(0, func.Length + 1)
            args_l = args_str.Split(" ")
        Else
            func = command
        End If

        Try

            ' Function names are matched case-sensitively.
            Select Case func

                ' A repeated valid "helo" simply sends "helo ok" again.
                Case "helo"
                    If Not (args_l Is Nothing) AndAlso args_l.Count = 1 Then

                        If args_l(0) = gameVersion Then
                            PlayerList(i).Send("helo ok")
                            PlayerList(i).Handshaken = True
                        Else
                            PlayerList(i).Send("error 01") ' Mauvaise version du jeu
                            PlayerList(i).MustDestroy = True
                            AppendEvent("Erreur! Le numéro de version client est différent. " & PlayerList(i).IPAddress & " se déconnecte.")
                        End If

                    Else
                        PlayerList(i).Send("error 14") 'Paramètres invalides
                        PlayerList(i).MustDestroy = True
                    End If

                ' A nickname can be set only once, and only after "helo". Checks run in order:
                ' whitelist, length (a single character or more than 16 is refused), the reserved
                ' name "sys" used for server chat, a case-insensitive duplicate, then letters and
                ' digits only.
                Case "nick"
                    If Not PlayerList(i).Handshaken Then
                        PlayerList(i).Send("error 00") 'Joueur non reconnu
                        PlayerList(i).MustDestroy = True
                    Else

                        If Not (args_l Is Nothing) AndAlso args_l.Count = 1 AndAlso PlayerList(i).Nickname.Length = 0 Then

                            Dim nick As String = args_l(0)

                            ' The whitelist is compared in lower case, so "Bob" matches a
                            ' whitelist line "bob".
                            If whitelist_activated AndAlso Not whitelist.Contains(nick.ToLower) Then
                                PlayerList(i).Send("error 11") 'Le joueur n'est pas autorisé à accéder à ce serveur
                                PlayerList(i).MustDestroy = True
                            ElseIf nick.Length = 1 Or nick.Length > 16 Then

                                PlayerList(i).Send("error 07") 'Nickname trop court ou long
                                PlayerList(i).MustDestroy = True

                            ElseIf LCase(nick) = "sys" Or FindPlayer(nick) <> -1 Then

                                PlayerList(i).Send("error 04") ' Si le nickname existe déjà
                                PlayerList(i).MustDestroy = True

                            ElseIf Not System.Text.RegularExpressions.Regex.IsMatch(nick, "^[A-Za-z0-9]+$") Then

                                PlayerList(i).Send("error 07") ' Nickname avec caractères autres que A-Z, a-z et 0-9
                                PlayerList(i).MustDestroy = True

                            Else
                                PlayerList(i).Nickname = nick
                                PlayerList(i).Send("nick ok")
                                AppendEvent("Le client '" & PlayerList(i).IPAddress & "' a désormais pour pseudonyme " & nick & ".")
                                RefreshPlayerList()

                            End If
                        Else
                            PlayerList(i).Send("error 14")
                            PlayerList(i).MustDestroy = True
                        End If

                    End If

                ' "mapd" does not need a nickname. Either subcommand stops the join timeout by
                ' setting ConnectTimeout to -1. Any argument other than "size" or "down" is
                ' ignored without reply.
                Case "mapd"

                    If Not PlayerList(i).Handshaken Then
                        PlayerList(i).Send("error 00")
                        PlayerList(i).MustDestroy = True

                    ElseIf PlayerList(i).ClientMapState = ConnectedPlayer.MapState.WasSent Then
                        PlayerList(i).Send("error 05") 'Commande exécutée plus d'une fois, alors que ça ne doit pas.
                        PlayerList(i).MustDestroy = True

                    Else
                        ' The timeout is disabled even when the arguments below turn out to be
                        ' invalid.
                        PlayerList(i).ConnectTimeout = -1

                        If args_l Is Nothing Or PlayerList(i).Visible Then
                            PlayerList(i).Send("error 14") 'Paramètres invalides
                            PlayerList(i).MustDestroy = True

                        ElseIf args_l.Length = 1 Then
                            Select Case args_l(0)

                                ' Reply format is "mapd size X Y Z mapType md5", for example "mapd
                                ' size 128 64 128 1 <32 hex digits>".
                                Case "size"
                                    PlayerList(i).Send("mapd size " & chunkSizeX & " " & chunkSizeY & " " & chunkSizeZ & " " & mapType & " " & GetMapMD5())

                                ' "down" is accepted once, while the state is NotSent. A second
                                ' "down" during Sending gets error 14.
                                Case "down"
                                    AppendEvent("Transfert de la carte initié pour " & PlayerList(i).Nickname & ".")

                                    If PlayerList(i).ClientMapState = ConnectedPlayer.MapState.NotSent Then

                                        PlayerList(i).ClientMapState = ConnectedPlayer.MapState.Sending

                                        Dim line As String = String.Empty

                                        ' Builds one line per x value: "block <x> " followed by
                                        ' every block of that slice, y outer and z inner,
                                        ' separated by commas. With 64x128 that is 8192 values per
                                        ' line, 128 lines in all.
                                        For x = 0 To chunkSizeX - 1

                                            line = "block " & x.ToString() & " "
                                            For y = 0 To chunkSizeY - 1
                                                For z = 0 To chunkSizeZ - 1
                                                    line += chunk(x, y, z).ToString() & ","
                                                Next
                                            Next
                                            ' Trim(",") removes the trailing comma left by the
                                            ' last value.
                                            line = line.Trim(",")
                                            PlayerList(i).SendQueue.Enqueue(line)

                                            ' Each slice sleeps and pumps events, so the window
                                            ' stays responsive during a large build. Admin
                                            ' handlers can run in the middle of this command.
                                            Threading.Thread.Sleep(1)
                                            My.Application.DoEvents()

                                        Next

                                        ' Queued behind all block lines, so it goes out only after
                                        ' the whole map has been sent from SendQueue.
                                        PlayerList(i).SendQueue.Enqueue("mapd ok")
                                        AppendEvent("Transfert réussi pour " & PlayerList(i).Nickname & ".")

                                    Else
                                        PlayerList(i).Send("error 14") 'Paramètres invalides
                                        PlayerList(i).MustDestroy = True

                                    End If

                            End Select
                        Else
                            PlayerList(i).Send("error 14") 'Paramètres invalides
                            PlayerList(i).MustDestroy = True
                        End If

                    End If

                Case "pong"

                    If Not PlayerList(i).Handshaken Then
                        PlayerList(i).Send("error 00")
                        PlayerList(i).MustDestroy = True

                    ElseIf Not (args_l Is Nothing) AndAlso PlayerList(i).WaitingPingHash <> Nothing Then

                        ' The token must match exactly, including the lower-case hex. An
                        ' unsolicited pong with no token outstanding falls into the error 14
                        ' branch below.
                        If args_l(0) = PlayerList(i).WaitingPingHash Then
                            PlayerList(i).WaitingPingHash = Nothing
                            PlayerList(i).WaitingPing = 1000
                        Else

                            PlayerList(i).Send("error 30") ' Mauvaise réponse au ping
                            PlayerList(i).MustDestroy = True

                        End If
                    Else
                        PlayerList(i).Send("error 14") 'Paramètres invalides
                        PlayerList(i).MustDestroy = True
                    End If

                ' Spawn does not check the nickname or map state. It moves the map state to
                ' WasSent, so setblocks are delivered directly from now on instead of being
                ' queued. Visible blocks a second spawn.
                Case "spawn"

                    If Not PlayerList(i).Handshaken Then
                        PlayerList(i).Send("error 00")
                        PlayerList(i).MustDestroy = True

                    ElseIf PlayerList(i).Visible Then
                        PlayerList(i).Send("error 14") 'Paramètres invalides
                        PlayerList(i).MustDestroy = True

                    Else

                        ' From here on SendToAll sends setblock messages to this player directly
                        ' instead of queueing them.
                        PlayerList(i).ClientMapState = ConnectedPlayer.MapState.WasSent
                        PlayerList(i).Visible = True

                        PlayerList(i).Send("spawn " & spawn_point_x.ToString() & " " & spawn_point_y.ToString() & " " & spawn_point_z.ToString())

                        PlayerList(i).X = spawn_point_x
                        PlayerList(i).Y = spawn_point_y
                        PlayerList(i).Z = spawn_point_z

                        SendToAll("newplayer " & PlayerList(i).Nickname & " " & PlayerList(i).X.ToString() & " " & PlayerList(i).Y.ToString() & " " & PlayerList(i).Z.ToString() & " true", i)

                        ' Tells the newcomer about every other named player, including ones that
                        ' have not spawned yet, using their last stored coordinates.
                        For i2 = 0 To PlayerList.Count - 1

                            If i2 <> i AndAlso Not String.IsNullOrEmpty(PlayerList(i2).Nickname) Then
                                PlayerList(i).Send("newplayer " & PlayerList(i2).Nickname & " " & PlayerList(i2).X.ToString() & " " & PlayerList(i2).Y.ToString() & " " & PlayerList(i2).Z.ToString() & " true")
                            End If
                        Next
                        AppendEvent("Bienvenue à " & PlayerList(i).Nickname & " sur le serveur.")

                        ' The motd goes to the joining player only.
                        If Not (motd Is Nothing) AndAlso motd.Length > 0 Then

                            PlayerList(i).Send("motd " & motd)

                        End If

                        RefreshPlayerList()
                    End If

                Case "chat"

                    ' In the next condition, And binds tighter than OrElse. The player is refused
                    ' when it has no map and no nickname together, when its nickname is empty, or
                    ' when it is not yet visible.
                    If Not PlayerList(i).Handshaken Then
                        PlayerList(i).Send("error 00")
                        PlayerList(i).MustDestroy = True

                    ElseIf PlayerList(i).ClientMapState <> ConnectedPlayer.MapState.WasSent And PlayerList(i).Nickname = Nothing OrElse PlayerList(i).Nickname.Length = 0 OrElse PlayerList(i).Visible = False Then

                        PlayerList(i).Send("error 14") 'Paramètres invalides
                        PlayerList(i).MustDestroy = True

                    Else
                        If Not (args_l Is Nothing) AndAlso args_l.Length > 0 Then

                            ' Length is measured before trimming and before control characters are
                            ' removed, so 150 raw characters is the limit. Empty or longer text
                            ' gets error 18 and a disconnect.
                            If args_str.Length > 0 And args_str.Length <= 150 Then
                                args_str = args_str.Trim

                                ' Strips characters 0 to 31, which also removes any CR left over
                                ' from the line split.
                                For i2 = 0 To 31
                                    args_str = args_str.Replace(Chr(i2), String.Empty)
                                Next

                                If Not PlayerList(i).Mute Then

                                    ' Sent with no excluded index, so the sender also receives its
                                    ' own message back.
                                    SendToAll("chat " & PlayerList(i).Nickname & " " & args_str)

                                    AppendEvent("<" & PlayerList(i).Nickname & "> " & args_str)

                                Else
                                    PlayerList(i).Send("chat sys Le message n'a pas été envoyé, car vous avez été mis en mode muet.")
                                End If
                            Else
                                PlayerList(i).Send("error 18")
                                PlayerList(i).MustDestroy = True
                            End If
                        Else
                            PlayerList(i).Send("error 14")
                            PlayerList(i).MustDestroy = True
                        End If

                    End If

                ' Needs a completed join: handshake, WasSent map state, nickname and spawn. An
                ' argument count other than three is ignored but still resets the idle counter.
                Case "playermove"

                    If Not PlayerList(i).Handshaken Then
                        PlayerList(i).Send("error 00")
                        PlayerList(i).MustDestroy = True

                    ElseIf PlayerList(i).ClientMapState <> ConnectedPlayer.MapState.WasSent OrElse PlayerList(i).Nickname = Nothing OrElse PlayerList(i).Nickname.Length = 0 OrElse PlayerList(i).Visible = False Then

                        PlayerList(i).Send("error 14") 'Paramètres invalides
                        PlayerList(i).MustDestroy = True

                    Else

                        If Not (args_l Is Nothing) AndAlso args_l.Length = 3 Then

                            ' Exit Select on a rejected move skips the NoMove reset below.
                            If Not (IsNumeric(args_l(0))) Or Not (IsNumeric(args_l(1))) Or Not (IsNumeric(args_l(2))) Then
                                PlayerList(i).Send("error 14") 'Paramètres invalides
                                PlayerList(i).MustDestroy = True
                                Exit Select
                            End If

                            Dim x As Single = CSng(args_l(0))
                            Dim y As Single = CSng(args_l(1))
                            Dim z As Single = CSng(args_l(2))

                            ' These bounds match the per-pass check in the server loop, so an
                            ' accepted position is never rejected there later.
                            If x < -550 Or x > chunkSizeX + 550 Or y < -1024 Or y > 1024 Or z < -550 Or z > chunkSizeZ + 550 Then

                                PlayerList(i).Send("error 08") '0.0.8 Emplacement interdit (au-delà des 550 Unités ou plus haut ou plus bas qu'il n'est permis)
                                PlayerList(i).MustDestroy = True
                                Exit Select

                            Else

                                Dim distance_x = PlayerList(i).X - x
                                Dim distance_y = PlayerList(i).Y - y
                                Dim distance_z = PlayerList(i).Z - z

                                ' Jump size is the sum of the absolute axis differences from the
                                ' last stored position. Moving from (8,42,8) to (20,42,22) gives
                                ' 12+0+14 = 26, which is over 25 and is rejected with error 29
                                ' while anti-cheat is on.
                                Dim distance = Math.Abs(distance_x) + Math.Abs(distance_y) + Math.Abs(distance_z)

                                If distance > 25 Then

                                    ' After a /tp, the first move that exceeds 25 is allowed
                                    ' through and clears JustTP. Smaller moves leave the flag set.
                                    If PlayerList(i).JustTP = True Then
                                        PlayerList(i).JustTP = False
                                    ElseIf anti_cheat Then
                                        PlayerList(i).Send("error 29") ' La commande de changement des coordonnées indique un déplacement trop brusque
                                        PlayerList(i).MustDestroy = True
                                        Exit Select
                                    End If

                                End If

                                PlayerList(i).X = x
                                PlayerList(i).Y = y
                                PlayerList(i).Z = z

                                ' Broadcast includes the mover itself.
                                SendToAll("playermove " & PlayerList(i).Nickname & " " & x.ToString() & " " & y.ToString() & " " & z.ToString())

                            End If

                        End If

                        PlayerList(i).NoMove = 0

                    End If

                ' A voluntary disconnect. A named player is announced with "oldplayer" here, and
                ' the flag lets the removal loop close the socket.
                Case "shut" ' Fermeture car déconnexion

                    If Not PlayerList(i).Handshaken Then
                        PlayerList(i).Send("error 00")
                        PlayerList(i).MustDestroy = True

                    ElseIf String.IsNullOrEmpty(PlayerList(i).Nickname) Then
                        AppendEvent("Le joueur " & PlayerList(i).IPAddress & " s'est déconnecté.")
                    Else
                        If Not String.IsNullOrEmpty(PlayerList(i).Nickname) Then
                            SendToAll("oldplayer " & PlayerList(i).Nickname, i)
                        End If

                        AppendEvent("Le joueur " & PlayerList(i).Nickname & " s'est déconnecté.")
                    End If
                    PlayerList(i).MustDestroy = True

                ' Places or removes a block. Checks run in order: join state, four numeric
                ' arguments, map bounds, block type from 0 to 30, the water rule, type 10, then
                ' distance.
                Case "setblock"

                    If Not PlayerList(i).Handshaken Then
                        PlayerList(i).Send("error 00")
                        PlayerList(i).MustDestroy = True

                    ElseIf PlayerList(i).Nickname = Nothing Then
                        PlayerList(i).Send("error 14") 'Paramètres invalides
                        PlayerList(i).MustDestroy = True

                    ElseIf PlayerList(i).Nickname.Length = 0 OrElse PlayerList(i).Visible = False Then
                        PlayerList(i).Send("error 14") 'Paramètres invalides
                        PlayerList(i).MustDestroy = True

                    ElseIf args_l Is Nothing OrElse Not (args_l.Length = 4) Then
                        PlayerList(i).Send("error 14") 'Paramètres invalides
                        PlayerList(i).MustDestroy = True

                    ElseIf Not (IsNumeric(args_l(0))) Or Not (IsNumeric(args_l(1))) Or Not (IsNumeric(args_l(2))) Or Not (IsNumeric(args_l(3))) Then
                        PlayerList(i).Send("error 14") 'Paramètres invalides
                        PlayerList(i).MustDestroy = True

                    Else
                        ' SetBlock
                        Dim x As Integer
                        Dim y As Integer
                        Dim z As Integer
                        Dim newblock As Integer

                        ' Assigning strings to Integer converts implicitly: "3.7" becomes 4, and
                        ' text that will not convert throws into the Catch.
                        Try
                            x = args_l(0)
                            y = args_l(1)
                            z = args_l(2)
                            newblock = args_l(3)
                        Catch ex As Exception
                            PlayerList(i).Send("error 14") 'Paramètres invalides
                            PlayerList(i).MustDestroy = True
                            Exit Select
                        End Try

                        ' x, y and z must lie inside the map. The spare index at each size is not
                        ' accepted.
                        If x < 0 Or x > chunkSizeX - 1 Or y < 0 Or y > chunkSizeY - 1 Or z < 0 Or z > chunkSizeZ - 1 Then

                            PlayerList(i).Send("error 28") 'Block en dehors de la map
                            PlayerList(i).MustDestroy = True
                            Exit Select

                        ElseIf newblock < 0 Or newblock > 30 Then
                            PlayerList(i).Send("error 27") 'Type de bloc inconnu
                            PlayerList(i).MustDestroy = True
                            Exit Select

                        ElseIf newblock = 8 And Not allow_water Then
                            PlayerList(i).Send("error 10") 'Vous ne pouvez pas poser d'eau!
                            PlayerList(i).MustDestroy = True
                            Exit Select

                        ElseIf newblock = 10 Then
                            ' Block type 10 disconnects the client without sending any error code.
                            PlayerList(i).MustDestroy = True
                            Exit Select

                        End If

                        Dim distance_x = x - PlayerList(i).X
                        Dim distance_y = y - PlayerList(i).Y
                        Dim distance_z = z - PlayerList(i).Z

                        ' Squared distance from the player's position. From (8,42,8), block
                        ' (12,44,12) gives 16+4+16 = 36 and is accepted, while (13,42,13) gives
                        ' 25+25 = 50 and gets error 09.
                        Dim distance = distance_x * distance_x + distance_y * distance_y + distance_z * distance_z

                        ' With anti-cheat off and the map writable, the distance test and the
                        ' PutBlocks count are skipped.
                        If Not anti_cheat AndAlso Not read_only_map Then
                            chunk(x, y, z) = newblock
                            SendToAll("setblock " & x.ToString() & " " & y.ToString() & " " & z.ToString() & " " & newblock.ToString())
                            Exit Select
                        End If

                        If Not read_only_map Then
                            ' Strictly less than 49 means within 7 blocks.
                            If distance < 49 Then ' On accepte une distance de 7 blocs tout au plus
                                chunk(x, y, z) = newblock
                                PlayerList(i).PutBlocks += 1
                                SendToAll("setblock " & x.ToString() & " " & y.ToString() & " " & z.ToString() & " " & newblock.ToString())
                            Else
                                PlayerList(i).Send("error 09")
                                PlayerList(i).MustDestroy = True
                                Exit Select
                            End If
                        Else
                            ' On a read-only map, the sender alone is told the block that is
                            ' really stored there, so its own copy is put back.
                            PlayerList(i).Send("setblock " & x.ToString() & " " & y.ToString() & " " & z.ToString() & " " & chunk(x, y, z).ToString())
                        End If

                    End If

                ' Any other function name disconnects the client with error 13.
                Case Else
                    PlayerList(i).Send("error 13") ' Invalid function/command
                    PlayerList(i).MustDestroy = True

            End Select

        Catch ex As Exception
            ' An exception while handling a command is logged, and the player stays connected
            ' unless it was already flagged.
            AppendEvent("Une erreur est survenue: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the index of the first case-insensitive nickname match, or -1. Unnamed clients are
    ''' included in the scan, so an empty search string matches the first client without a nickname.
    ''' </summary>
    Private Function FindPlayer(s As String) As Integer

        If PlayerList.Count = 0 Then
            Return -1
        Else

            For x = 0 To PlayerList.Count - 1

                If LCase(PlayerList(x).Nickname) = LCase(s) Then
                    Return x
                End If

            Next
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Sends message to every player except index except. The default of -1 excludes nobody.
    ''' </summary>
    Private Sub SendToAll(message As String, Optional [except] As Integer = -1)
        If PlayerList.Count = 0 Then Exit Sub

        For i2 = 0 To PlayerList.Count - 1
            If i2 <> except Then

                ' Setblock updates depend on each player's map state. NotSent drops them, because
                ' the later download reads the updated map. Sending queues them in SetBlockQueue.
                ' WasSent sends them immediately.
                If message.StartsWith("setblock") Then

                    Select Case PlayerList(i2).ClientMapState
                        Case ConnectedPlayer.MapState.NotSent

                        Case ConnectedPlayer.MapState.Sending

                            PlayerList(i2).SetBlockQueue.Enqueue(message)

                        Case ConnectedPlayer.MapState.WasSent

                            PlayerList(i2).Send(message)

                    End Select

                Else
                    PlayerList(i2).Send(message)
                End If

            End If
            ' Pumps UI events every 20 players (indices 0, 20, 40 and so on) so a long broadcast
            ' does not freeze the window.
            If i2 Mod 20 = 0 Then My.Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Stop handler. It runs inside the loop's DoEvents, so the loop notices must_stop once this
    ''' handler returns and then performs its own shutdown and saves.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        If server IsNot Nothing AndAlso running Then

            SendToAll("shut")

            ' Clients have already been sent "shut", but their sockets are closed later by the
            ' loop's exit path.
            must_stop = True

            Try
                server.Stop()
            Catch ex As Exception
                AppendEvent("Impossible d'arrêter le serveur. Raison renvoyée par .NET: " & ex.Message)
                Exit Sub
            End Try

            ' Rewrites server.cfg from the current fields, so changes made while running with
            ' /whitelist, /anticheat or the checkboxes are kept for the next start. It is written
            ' only when stopping through this button, not through /quit.
            Dim cfg_file As String = "[Server config]" & vbCrLf

            If whitelist_activated Then
                cfg_file += "whitelist=true" & vbCrLf
            Else
                cfg_file += "whitelist=false" & vbCrLf
            End If

            cfg_file += "spawn=" & spawn_point_x.ToString() & "," & spawn_point_y.ToString() & "," & spawn_point_z.ToString() & vbCrLf

            If spawn_protect Then
                cfg_file += "spawn_protection=true" & vbCrLf
            Else
                cfg_file += "spawn_protection=false" & vbCrLf
            End If

            cfg_file += "spawn_radius=" & spawn_radius.ToString() & vbCrLf
            ' The motd is written verbatim. A ";" inside it would be read back as the start of a
            ' comment.
            cfg_file += "motd=" & motd & vbCrLf

            If chkAutosave.Checked = True Then
                cfg_file += "autosave=true" & vbCrLf
            Else
                cfg_file += "autosave=false" & vbCrLf
            End If

            cfg_file += "max_players=" & max_players.ToString() & vbCrLf
            cfg_file += "map=" & current_map & vbCrLf

            If read_only_map Then
                cfg_file += "readonly=true" & vbCrLf
            Else
                cfg_file += "readonly=false" & vbCrLf
            End If

            If allow_water Then
                cfg_file += "allow_water=true" & vbCrLf
            Else
                cfg_file += "allow_water=false" & vbCrLf
            End If

            If anti_cheat Then
                cfg_file += "anticheat=true ;Désactivez si les procédures anti-triche sont trop draconiens." & vbCrLf
            Else
                cfg_file += "anticheat=false ;Réactivez si vous voulez protéger le serveur de potentielles attaques." & vbCrLf
            End If

            If idle_detect Then
                cfg_file += "idledetect=true ;Si un joueur est trop inactif, il sera kické" & vbCrLf
            Else
                cfg_file += "idledetect=false ;Si un joueur est trop inactif, il sera kické" & vbCrLf
            End If

            ' If server.Stop failed above, the handler has already returned and this file is not
            ' written.
            IO.File.WriteAllText("server.cfg", cfg_file, Encoding.UTF8)

            AppendEvent("Fichier configuration serveur sauvegardé.")

            AppendEvent("Serveur arrêté avec succès.")

        End If

    End Sub

    ''' <summary>
    ''' Keeps read_only_map the inverse of the checkbox. The "readonly" config key sets this box
    ''' when loading.
    ''' </summary>
    Private Sub chkModifiable_CheckedChanged(sender As Object, e As EventArgs) Handles chkModifiable.CheckedChanged
        read_only_map = Not chkModifiable.Checked
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing is refused while the server loop runs, because closing would otherwise leave
        ' that loop inside a dead form.
        e.Cancel = Not must_stop
        If Not running Then
            AppendEvent("Fenêtre fermée, le logiciel s'arrête.")
        End If
    End Sub

    ''' <summary>
    ''' Kicks the player selected in the list. The row index is the PlayerList index because
    ''' RefreshPlayerList keeps both in the same order.
    ''' </summary>
    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        If PlayerList.Count = 0 OrElse lstPlayers.SelectedIndex < 0 Then Exit Sub
        ' Only the "kick" message is sent. The player is not flagged, so it stays in the list
        ' until its connection ends or another check removes it.
        PlayerList(lstPlayers.SelectedIndex).Send("kick")
        AppendEvent("Le joueur " & PlayerList(lstPlayers.SelectedIndex).Nickname & " a été kické.")
        RefreshPlayerList()
    End Sub

    ''' <summary>
    ''' Flips the mute flag of the selected player. A muted player's chat is refused with a "sys"
    ''' reply.
    ''' </summary>
    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click

        If PlayerList.Count = 0 OrElse lstPlayers.SelectedIndex < 0 Then Exit Sub

        PlayerList(lstPlayers.SelectedIndex).Mute = Not PlayerList(lstPlayers.SelectedIndex).Mute

        If PlayerList(lstPlayers.SelectedIndex).Mute Then
            AppendEvent("Le joueur " & PlayerList(lstPlayers.SelectedIndex).Nickname & " est désormais muet.")
        Else
            AppendEvent("Le joueur " & PlayerList(lstPlayers.SelectedIndex).Nickname & " n'est désormais plus muet.")
        End If

    End Sub

    ''' <summary>
    ''' Bans the selected player's IP. The main loop disconnects every client with that address on
    ''' its next pass with error 03.
    ''' </summary>
    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click

        If PlayerList.Count = 0 OrElse lstPlayers.SelectedIndex < 0 Then Exit Sub

        ' Duplicates are not added, so the file is rewritten only when the list actually changes.
        If Not banned_ip.Contains(PlayerList(lstPlayers.SelectedIndex).IPAddress) Then

            banned_ip.Add(PlayerList(lstPlayers.SelectedIndex).IPAddress)
            SaveBannedIP()

        End If

    End Sub

    ''' <summary>
    ''' Writes the whole list after a "[Banned IP List]" header. The loader skips lines starting
    ''' with "[", so the header is not read back as an address.
    ''' </summary>
    Private Sub SaveBannedIP()

        Dim myfile As String = "[Banned IP List]" & vbCrLf

        If banned_ip.Count > 0 Then
            For i = 0 To banned_ip.Count - 1
                myfile += banned_ip(i) & vbCrLf
            Next
        End If

        IO.File.WriteAllText("bannedip.cfg", myfile)

    End Sub

    ''' <summary>
    ''' Handles a line from the admin box. A leading "/" makes it a command whose name is
    ''' lower-cased while its arguments keep their case. Anything else is broadcast to every client
    ''' as "chat sys &lt;text&gt;".
    ''' </summary>
    Private Sub ChatAdmin(cmd As String)

        If cmd = Nothing OrElse cmd.Length = 0 Then Exit Sub

        If cmd.StartsWith("/") Then

            cmd = cmd.Remove(0, 1)

            Dim func As String = String.Empty
            Dim args_str As String = String.Empty
            Dim args_l() As String = New String() {}

            ' func is taken from the lower-cased copy, which has the same length, so args_str is
            ' cut at the right place. "/Kick Bob" gives func "kick" and args_str "Bob".
            If cmd.Contains(" ") Then
                func = LCase(cmd).Substring(0, cmd.IndexOf(" "))
                args_str = cmd.Remove(0, func.Length + 1)
                args_l = args_str.Split(" ")
            Else
                func = LCase(cmd)
            End If

            Select Case func

                Case "kick"
                    If Not running Then
                        AppendEvent("Serveur non démarré, veuillez le démarrer avant d'exécuter cette commande.")
                        Exit Select
                    End If

                    If PlayerList.Count = 0 Then
                        AppendEvent("Aucun joueur n'est connecté.")
                        Exit Select
                    End If


                    ' args_l is initialised to an empty array, so Count is 0 here when no argument
                    ' was typed.
                    If args_l.Count < 1 Then
                        Exit Select
                    Else
                        ' "*" kicks everyone. A reason is forwarded only when it is one word,
                        ' because "/kick * bye now" has three arguments and sends a plain "kick".
                        If args_l(0) = "*" Then
                            If args_l.Count = 2 Then
                                SendToAll("kick " & args_str.Remove(0, 2))
                                AppendEvent("Tout le monde a été botté en dehors du serveur pour les raisons suivantes: " & args_str.Remove(0, 2))
                            Else
                                SendToAll("kick")
                                AppendEvent("Tout le monde a été botté en dehors du serveur.")
                            End If

                            For i = 0 To PlayerList.Count - 1
                                ' Flagging everyone lets the main loop's removal pass close and
                                ' remove every player.
                                PlayerList(i).MustDestroy = True
                            Next i
                            Exit Select
                        End If

                        ' A single kicked player is only sent "kick" and is not flagged here. A
                        ' reason is forwarded only when it is a single word, as with "*".
                        Dim kick_id As Integer = FindPlayer(args_l(0))

                        If kick_id = -1 Then
                            AppendEvent("Le joueur '" & args_l(0) & "' est introuvable.")
                        ElseIf args_l.Count = 2 Then
                            ' The reason is args_str after the name and its space: "/kick Bob lag"
                            ' sends "kick lag".
                            PlayerList(kick_id).Send("kick " & args_str.Remove(0, args_l(0).Length + 1))
                            AppendEvent("Le joueur " & args_l(0) & " a été botté en dehors du serveur pour les raisons suivantes: " & args_str.Remove(0, args_l(0).Length + 1))
                        Else
                            PlayerList(kick_id).Send("kick")
                            AppendEvent("Le joueur " & args_l(0) & " a été botté en dehors du serveur.")
                        End If
                    End If

                ' Ends the loop the same way the stop button does, but server.cfg is not
                ' rewritten.
                Case "quit"
                    must_stop = True

                ' Ends the process immediately. The loop's shutdown path does not run, so neither
                ' the map nor the ban list is saved and sockets are not closed in order.
                Case "exit"
                    End

                ' Turns every type 8 block above y = 32 into 0. Lower water, including the default
                ' map's walls, stays. Clients are not told of the change.
                Case "no_water"

                    Dim dry As Boolean = True

                    For x = 0 To chunkSizeX - 1
                        ' Starting at y = 33 keeps everything at the default map's top solid layer
                        ' and below.
                        For y = 33 To chunkSizeY - 1
                            For z = 0 To chunkSizeZ - 1
                                If chunk(x, y, z) = 8 Then
                                    chunk(x, y, z) = 0
                                    dry = False
                                End If
                            Next
                        Next
                    Next

                    If dry Then
                        AppendEvent("Commande accomplie. La carte était déjà sèche.")
                    Else
                        AppendEvent("Commande accomplie. Il n'y a désormais plus d'eau sur la carte au-dessus du seuil de la mer.")
                    End If

                ' Toggles whether clients may place type 8 blocks through setblock.
                Case "allow_water"
                    allow_water = Not allow_water

                    If allow_water Then
                        AppendEvent("Poser des blocs d'eau est maintenant autorisé.")
                    Else
                        AppendEvent("Poser des blocs d'eau est maintenant interdit.")
                    End If

                ' Toggles without a log line, and chkModifiable is not updated. The next change to
                ' that checkbox sets the flag from the box again.
                Case "readonly"
                    read_only_map = Not read_only_map

                ' Two forms: "/tp a b" moves player a to b's stored position, and "/tp a x y z"
                ' moves a to a point inside the map. Either way JustTP is set so the client's next
                ' long playermove is accepted.
                Case "tp"
                    If Not running Then
                        AppendEvent("Serveur non démarré, veuillez le démarrer avant d'exécuter cette commande.")
                        Exit Select
                    End If

                    If (args_l Is Nothing) OrElse args_l.Count = 0 Then
                        AppendEvent("Téléportation: Aucun paramètre spécifié. Usage: tp player1 x y z pour téléporter le joueur vers un point précis, ou tp player1 player2 pour téléporter le joueur 1 vers l'endroit où se situe le joueur 2.")
                        Exit Select
                    ElseIf args_l.Count = 2 Then
                        ' Both names are looked up case-insensitively. A player cannot be
                        ' teleported onto itself.
                        Dim player1 = FindPlayer(args_l(0))
                        Dim player2 = FindPlayer(args_l(1))

                        If player1 = -1 Or player2 = -1 Then
                            AppendEvent("Téléportation: Paramètre incorrect. Un des joueurs spécifié n'existe pas ou n'est pas connecté.")
                            Exit Select
                        ElseIf player1 = player2 Then
                            AppendEvent("Téléportation: Paramètre incorrect. On ne peut pas téléporter un joueur sur lui-même.")
                            Exit Select
                        Else

                            PlayerList(player1).X = PlayerList(player2).X
                            PlayerList(player1).Y = PlayerList(player2).Y
                            PlayerList(player1).Z = PlayerList(player2).Z
                            ' Without this flag, the client's next report from the new spot would
                            ' normally exceed the 25-block jump limit and be rejected with error
                            ' 29.
                            PlayerList(player1).JustTP = True
                            PlayerList(player1).Send("tp " & PlayerList(player1).X.ToString() & " " & PlayerList(player1).Y.ToString() & " " & PlayerList(player1).Z.ToString())
                            AppendEvent("Le joueur " & PlayerList(player1).Nickname & " a été téléporté avec succès aux coordonnées du joueur " & PlayerList(player2).Nickname & "!")
                            Exit Select
                        End If

                    ElseIf args_l.Count = 4 Then

                        ' Coordinates must be numeric and inside the map. They are converted to
                        ' Integer, so "/tp bob 10.6 40 10" lands on x = 11.
                        Dim player1 = FindPlayer(args_l(0))

                        If player1 = -1 Then
                            AppendEvent("Téléportation: Paramètre incorrect. Un des joueurs spécifié n'existe pas ou n'est pas connecté.")
                            Exit Select
                        Else

                            Dim X As Integer
                            Dim Y As Integer
                            Dim Z As Integer

                            Try
                                If Not IsNumeric(args_l(1)) Or Not IsNumeric(args_l(2)) Or Not IsNumeric(args_l(3)) Then
                                    AppendEvent("Téléportation: Les coordonnées spécifiées ne sont pas numériques!")
                                    Exit Select
                                End If

                                ' String to Integer conversion rounds fractional text. A value too
                                ' large for Integer throws into the Catch.
                                X = args_l(1)
                                Y = args_l(2)
                                Z = args_l(3)

                            Catch ex As Exception
                                AppendEvent("Téléportation: " & ex.Message)
                                Exit Select
                            End Try

                            ' The destination uses the map bounds, which are stricter than the
                            ' 550-block margin allowed for movement.
                            If X < 0 Or X > chunkSizeX - 1 Or Y < 0 Or Y > chunkSizeY - 1 Or Z < 0 Or Z > chunkSizeZ - 1 Then
                                AppendEvent("Téléportation: Paramètre incorrect. Le point de destination dépasse les limites de la carte. Il doit être compris dans la carte.")
                                Exit Select
                            Else

                                PlayerList(player1).X = X
                                PlayerList(player1).Y = Y
                                PlayerList(player1).Z = Z
                                PlayerList(player1).JustTP = True
                                PlayerList(player1).Send("tp " & PlayerList(player1).X.ToString() & " " & PlayerList(player1).Y.ToString() & " " & PlayerList(player1).Z.ToString())
                                AppendEvent("Le joueur " & PlayerList(player1).Nickname & " a été téléporté avec succès aux coordonnées voulues.")
                                Exit Select
                            End If

                        End If


                    Else
                        AppendEvent("Téléportation: Nombre de paramètres incorrect. Tapez /help pour obtenir de l'aide sur comment utiliser la commande.")
                        Exit Select
                    End If

                ' "/replace a b" changes every block of type a to type b across the whole map.
                ' Both must be between 0 and max_block - 1 and must differ.
                Case "replace"

                    If Not running Then
                        AppendEvent("Serveur non démarré, veuillez le démarrer avant d'exécuter cette commande.")
                        Exit Select
                    End If

                    ' Exactly two arguments are required.
                    If args_l.Count = 2 Then
                        If IsNumeric(args_l(0)) And IsNumeric(args_l(1)) Then

                            Dim old_block As Integer
                            Dim new_block As Integer

                            Try
                                old_block = Convert.ToInt32(args_l(0))
                                new_block = Convert.ToInt32(args_l(1))
                            Catch ex As Exception
                                AppendEvent("La commande replace nécessite des paramètres numériques compris entre 0 et " & Convert.ToString(max_block - 1) & ".")
                                Exit Select
                            End Try

                            If old_block < 0 Or new_block < 0 Or old_block >= max_block Or new_block >= max_block Then
                                AppendEvent("La commande replace nécessite des paramètres numériques compris entre 0 et " & Convert.ToString(max_block - 1) & ".")
                            ElseIf old_block = new_block Then
                                AppendEvent("La commande replace nécessite deux paramètres numériques de valeurs différentes.")
                            Else

                                For x = 0 To chunkSizeX - 1
                                    For y = 0 To chunkSizeY - 1
                                        For z = 0 To chunkSizeZ - 1
                                            If chunk(x, y, z) = old_block Then chunk(x, y, z) = new_block
                                        Next
                                    Next
                                Next

                                ' Clients receive the command text itself, for example "replace 7
                                ' 25", whatever their map state.
                                If PlayerList.Count > 0 Then
                                    SendToAll(cmd)
                                    AppendEvent("Commande replace effectuée avec succès, et communiquée à tous les joueurs connectés.")
                                Else
                                    AppendEvent("Commande replace effectuée avec succès.")
                                End If
                            End If
                        Else
                            AppendEvent("La commande replace nécessite des paramètres numériques. Exemple: /replace 7 25 remplacera les blocs de feuilles par de l'or.")
                        End If
                    Else
                        AppendEvent("La commande replace nécessite deux paramètres. Exemple: /replace 7 25 remplacera les blocs de feuilles par de l'or.")
                    End If

                ' Sets the mute flag by name. Unknown names are logged, and a missing name does
                ' nothing.
                Case "mute"

                    If Not running Then
                        AppendEvent("Serveur non démarré, veuillez le démarrer avant d'exécuter cette commande.")
                        Exit Select
                    End If

                    If args_l.Count = 0 Then Exit Select

                    Dim id_user = FindPlayer(args_l(0))

                    If id_user = -1 Then
                        AppendEvent("Joueur '" & args_l(0) & "' introuvable!")
                        Exit Select
                    End If

                    PlayerList(id_user).Mute = True
                    AppendEvent("Le joueur " & args_l(0) & " est maintenant muet.")

                Case "unmute"
                    If Not running Then
                        AppendEvent("Serveur non démarré, veuillez le démarrer avant d'exécuter cette commande.")
                        Exit Select
                    End If

                    If args_l.Count = 0 Then Exit Select

                    Dim id_user = FindPlayer(args_l(0))

                    If id_user = -1 Then
                        AppendEvent("Joueur '" & args_l(0) & "' introuvable!")
                        Exit Select
                    End If

                    PlayerList(id_user).Mute = False
                    AppendEvent("Le joueur " & args_l(0) & " n'est maintenant plus muet.")

                ' Toggles the movement, distance and block-rate checks for the whole server.
                Case "anticheat"
                    anti_cheat = Not anti_cheat
                    If anti_cheat Then
                        AppendEvent("Les mécanismes anti-triche sont désormais activés.")
                    Else
                        AppendEvent("Les mécanismes anti-triche sont désactivés.")
                    End If

                ' Only switches the check on or off. The whitelist entries themselves are reloaded
                ' from whitelist.cfg only when the server starts.
                Case "whitelist"

                    whitelist_activated = Not whitelist_activated
                    If whitelist_activated Then
                        AppendEvent("La liste blanche est activée. Veuillez vérifier le contenu de whitelist.cfg.")
                    Else
                        AppendEvent("La liste blanche est désactivée. Quiconque peut désormais se connecter au serveur.")
                    End If

                ' Flips the checkbox that SaveMap reads. Turning it on also restarts the
                ' countdown, so the next save is a full 3000 iterations away.
                Case "autosave"
                    chkAutosave.Checked = Not chkAutosave.Checked
                    If chkAutosave.Checked Then
                        AppendEvent("La sauvegarde automatique de la carte est activée.")
                        map_save_clock = 3000
                    Else
                        AppendEvent("La sauvegarde automatique de la carte est désactivée.")
                    End If

                Case "idledetect"
                    idle_detect = Not idle_detect
                    If idle_detect Then
                        AppendEvent("Les joueurs inactifs seront désormais kickés.")
                    Else
                        AppendEvent("Les joueurs inactifs ne seront plus kickés.")
                    End If

                ' The text starts with "Liste des commandes", so AppendEvent keeps its line
                ' breaks.
                Case "help"

                    AppendEvent("Liste des commandes: " & _
                                vbCrLf & "♦ /kick: Botter un utilisateur (Ex: /kick jean1) en dehors du serveur. * = Tous les utilisateurs." & _
                                vbCrLf & "♦ /quit: Coupe les connexions client proprement et ferme le serveur, sans préavis." & _
                                vbCrLf & "♦ /mute: Rend muet un joueur. Paramètre: nom_du_joueur" & _
                                vbCrLf & "♦ /unmute: Retire le statut de muet à un joueur. Paramètre: nom_du_joueur" & _
                                vbCrLf & "♦ /readonly: Permute l'attribut de lecture seule à la carte. S'il est activé, les joueurs ne peuvent plus casser ni poser de blocs." & _
                                vbCrLf & "♦ /tp: Téléporte un joueur vers des coordonnées précises, ou vers un autre joueur. Ex: /tp jean x y z OU /tp jean charles" & _
                                vbCrLf & "♦ /exit: Ferme le serveur de force sans préavis, sans couper proprement les connexions. À n'utiliser qu'en cas d'extrême urgence." & _
                                vbCrLf & "♦ /no_water: Retirer tous les blocs d'eau d'un coup, et sans préavis." & _
                                vbCrLf & "♦ /allow_water: Autoriser/Refuser la pose des blocs d'eau." & _
                                vbCrLf & "♦ /idledetect: Détecter les joueurs inactifs pour les kicker au-delà d'une certaine durée." & _
                                vbCrLf & "♦ /replace: Remplacer un type de bloc par un autre. Commande irréversible. Usage: /replace 0 8 pour remplacer l'air par de l'eau." & _
                                vbCrLf & "♦ /anticheat: Activer ou désactiver la détection des potentielles tricheries. Désactivez si vous rencontrez des expulsions abusives." & _
                                vbCrLf & "♦ /whitelist: Activer ou désactiver la liste blanche. Seuls les joueurs présents dans le fichier whitelist.cfg seront autorisés à se connecter à ce serveur." & _
                                vbCrLf & "♦ /autosave: Sauvegarder périodiquement la carte, y compris à la fermeture du serveur." & _
                                vbCrLf & "♦ /help: Ce texte-ci.")

                Case Else
                    AppendEvent("Commande inconnue. Veuillez taper /help pour obtenir une liste de commandes.")

            End Select

        Else

            ' Non-command text reaches every client as a chat line from "sys", the nickname "nick"
            ' refuses to hand out.
            SendToAll("chat sys " & cmd)

        End If

        ' The input box is cleared after every line, including unknown commands.
        txtSend.Text = String.Empty

    End Sub

    Private Sub txtSend_TextChanged(sender As Object, e As EventArgs) Handles txtSend.TextChanged
    End Sub

    ''' <summary>
    ''' Enter submits the admin line the same way as the send button.
    ''' </summary>
    Private Sub txtSend_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSend.KeyDown

        If e.KeyCode = Keys.Enter Then
            ChatAdmin(txtSend.Text)
        End If

    End Sub

    Private Sub Button11_Click(sender As Object, e As EventArgs) Handles Button11.Click
        ChatAdmin(txtSend.Text)
    End Sub

    ''' <summary>
    ''' The control's Decimal value is converted to Integer. The accept check reads max_players on
    ''' each new connection, so a change applies to the next client.
    ''' </summary>
    Private Sub numMaxPlayers_ValueChanged(sender As Object, e As EventArgs) Handles numMaxPlayers.ValueChanged
        max_players = numMaxPlayers.Value
    End Sub

    ''' <summary>
    ''' Moves the caret to the end of the text after each append while autoscroll is ticked.
    ''' </summary>
    Private Sub txtChat_TextChanged(sender As Object, e As EventArgs) Handles txtChat.TextChanged
        If chkAutoscroll.Checked Then
            txtChat.SelectionStart = txtChat.TextLength
        End If
    End Sub

    ''' <summary>
    ''' Opens a ModifyFile window titled with the file name. The server reads these files only when
    ''' Button3 starts it.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim TheForm As New ModifyFile
        TheForm.Text = "whitelist.cfg"
        TheForm.Show()

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim TheForm As New ModifyFile
        TheForm.Text = "server.cfg"
        TheForm.Show()

    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Dim TheForm As New ModifyFile
        TheForm.Text = "bannedip.cfg"
        TheForm.Show()

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

End Class
