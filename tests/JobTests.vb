' Un test court par tâche du programme, par les contrôles de la fenêtre et par le protocole.
Public Class JobTests

    ''' <summary>
    ''' Every server.cfg written by these tests starts with this section line.
    ''' </summary>
    Private Const Header As String = "[Server config]" & vbCrLf

    <Fact>
    Public Sub WindowOpensAndLogsItsStart()
        Using h As New Harness()
            Assert.True(h.Ui(Function() h.Form.Visible))
            ' Single also asserts that the fresh folder holds exactly one activity log.
            Dim logFile = Directory.GetFiles(h.Dir, "server_activity_*.log").Single()
            Assert.Contains("Logiciel serveur démarré avec succès.", File.ReadAllText(logFile))
        End Using
    End Sub

    <Fact>
    Public Sub StartCreatesDefaultFilesAndGenericMap()
        Using h As New Harness()
            ' Null means no message box appeared during the start.
            Assert.Null(h.Start())
            Assert.Equal("[Whitelist]" & vbCrLf, File.ReadAllText("whitelist.cfg"))
            Assert.Equal("[Banned IP List]" & vbCrLf, File.ReadAllText("bannedip.cfg"))
            Assert.Contains("motd=Bienvenue sur le serveur!" & vbCrLf, File.ReadAllText("server.cfg"))
            Assert.Contains("Une carte générique a été créée.", h.Log())
            Dim alice = h.Join("Alice")
            alice.Expect("motd Bienvenue sur le serveur!")
            h.Stop()
            ' The map file is read only after the server loop has ended.
            Dim map = File.ReadAllBytes("default.amp")
            ' A 14-byte header plus one byte per cell of 128 × 64 × 128: 14 + 1,048,576 =
            ' 1,048,590 bytes.
            Assert.Equal(14 + 128 * 64 * 128, map.Length)
            ' Each tuple is (x, y, z, expected byte), read at 14 + x + z·128 + y·128·128; e.g.
            ' (64, 10, 64, 3) lands at 14 + 64 + 8,192 + 163,840 = 172,110.
            For Each block In {(64, 0, 64, 10), (64, 10, 64, 3), (64, 28, 64, 4), (64, 32, 64, 1), (64, 33, 64, 0), (1, 10, 64, 8), (64, 10, 1, 8)}
                Assert.Equal(block.Item4, map(14 + block.Item1 + block.Item3 * 128 + block.Item2 * 128 * 128))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub StartTakesServerCfgAndLoadsItsMap()
        ' A blank map of 160 × 64 × 144 cells after a 14-byte header; only the header and one cell
        ' are filled in.
        Dim map(14 + 160 * 64 * 144 - 1) As Byte
        Array.Copy(New Byte() {97, 114, 116, 51, 100, 0, 0, 160, 0, 64, 0, 144, 1, 0}, map, 14)
        ' The cell at x 10, y 39, z 12 in the same layout, just below the spawn set in server.cfg.
        map(14 + 10 + 12 * 160 + 39 * 160 * 144) = 3
        Using h As New Harness("server.cfg", Header & "spawn=10,40,12" & vbCrLf & "motd=Salut" & vbCrLf & "max_players=700" & vbCrLf &
                               "map=monde.amp" & vbCrLf & "readonly=true" & vbCrLf & "autosave=false" & vbCrLf)
            File.WriteAllBytes("monde.amp", map)
            h.Start()
            Assert.Contains("La carte 'monde.amp' a été chargée avec succès.", h.Log())
            ' NumericUpDown.Value is a Decimal, hence 700D.
            Assert.Equal(700D, h.Ui(Function() h.Form.numMaxPlayers.Value))
            Assert.False(h.Ui(Function() h.Form.chkModifiable.Checked))
            Assert.False(h.Ui(Function() h.Form.chkAutosave.Checked))
            ' The four handshake lines go out in one burst; the test relies on the server taking
            ' them in order.
            Dim alice = h.Connect("helo 0.1.2", "nick Alice", "mapd size", "spawn")
            ' The reported hash covers only the bytes after the 14-byte header, as Md5Hex(map, 14)
            ' computes.
            Assert.Equal("mapd size 160 64 144 1 " & Harness.Md5Hex(map, 14), alice.Expect("mapd size"))
            Assert.Equal("spawn 10 40 12", alice.Expect("spawn"))
            alice.Expect("motd Salut")
        End Using
    End Sub

    <Fact>
    Public Sub ClientSessionIsSeenByTheOthers()
        Using h As New Harness()
            h.Start()
            Dim alice = h.Connect("helo 0.1.2", "nick Alice")
            alice.Expect("nick ok")
            ' The player is listed as soon as the nick is accepted, before map or spawn.
            Assert.Equal({"Alice [127.0.0.1]"}, h.Players())
            alice.Send("mapd size")
            Assert.Matches("^mapd size 128 64 128 1 [0-9A-F]{32}$", alice.Expect("mapd size"))
            alice.Send("mapd down")
            ' Only block lines count; 128 of them arrive before mapd ok.
            Dim blocks = alice.Upto("mapd ok").Where(Function(l) l.StartsWith("block ")).ToList()
            Assert.Equal(128, blocks.Count)
            ' The third space-separated field of the 65th block line splits into 64 × 128 values
            ' indexed y·128 + z; the reads at y 0, 32 and 33 match the bytes the file check in
            ' StartCreatesDefaultFilesAndGenericMap expects at those heights.
            Dim column = blocks(64).Split(" "c)(2).Split(","c)
            Assert.Equal(64 * 128, column.Length)
            Assert.Equal({"10", "1", "0"}, {column(0 * 128 + 64), column(32 * 128 + 64), column(33 * 128 + 64)})
            alice.Send("spawn")
            ' Without a spawn entry in server.cfg the server sends 8 42 8.
            Assert.Equal("spawn 8 42 8", alice.Expect("spawn"))
            alice.Expect("motd ")

            Dim bob = h.Join("Bob")
            ' Each player is told of the other, with position and a trailing true.
            Assert.Equal("newplayer Alice 8 42 8 true", bob.Expect("newplayer"))
            Assert.Equal("newplayer Bob 8 42 8 true", alice.Expect("newplayer"))
            alice.Send("chat Salut Bob")
            Assert.Equal("chat Alice Salut Bob", bob.Expect("chat"))
            alice.Send("playermove 11 45 11")
            Assert.Equal("playermove Alice 11 45 11", bob.Expect("playermove"))
            alice.Send("setblock 8 40 8 5")
            ' The block change reaches Bob without the sender's name.
            Assert.Equal("setblock 8 40 8 5", bob.Expect("setblock"))
            alice.Send("shut")
            bob.Expect("oldplayer Alice")
            ' After shut the server closes Alice's socket, which the reader marks with Closed.
            alice.Expect(TestClient.Closed)
            ' The player list changes asynchronously, so it is polled.
            Harness.WaitUntil(Function() h.Players().SequenceEqual({"Bob [127.0.0.1]"}), "la liste sans Alice")
        End Using
    End Sub

    <Fact>
    Public Sub StopSavesConfigAndMapThatTheNextStartLoads()
        Using h As New Harness("server.cfg", Header & "spawn=10,40,12" & vbCrLf & "map=monde.amp" & vbCrLf & "motd=Salut" & vbCrLf)
            h.Start()
            Dim alice = h.Join("Alice")
            alice.Send("setblock 10 41 12 5")
            ' The sender also receives its own setblock back.
            alice.Expect("setblock 10 41 12 5")
            h.Stop()
            ' Stopping the server sends shut to connected clients.
            alice.Expect("shut")
            Dim cfg = File.ReadAllLines("server.cfg")
            ' Only these lines are compared; the saved file puts map after motd, the reverse of
            ' the input, and any other keys are ignored.
            Assert.Equal({"[Server config]", "spawn=10,40,12", "motd=Salut", "map=monde.amp"}, cfg.Where(Function(l) l.StartsWith("[") OrElse l.StartsWith("spawn=") OrElse l.StartsWith("motd=") OrElse l.StartsWith("map=")))
            Dim map = File.ReadAllBytes("monde.amp")
            ' Offset 14 + 10 + 12·128 + 41·128·128 = 673,304 holds the placed block 5.
            Assert.Equal(5, map(14 + 10 + 12 * 128 + 41 * 128 * 128))

            ' The log still holds the first start line, so two occurrences are needed.
            h.Start(2)
            Assert.Contains("La carte 'monde.amp' a été chargée avec succès.", h.Log())
            ' Bob's hash matching the saved file shows the second start loaded it.
            Assert.Equal(Harness.Md5Hex(map, 14), h.Join("Bob").MapMD5)

            h.Stop(quit:=True)
            ' A third start shows that /quit leaves the server able to start again.
            h.Start(3)
            Assert.DoesNotContain("Impossible de démarrer le serveur", h.Log())
            h.Join("Carol")
        End Using
    End Sub

    <Fact>
    Public Sub AdminChatReachesPlayers()
        Using h As New Harness()
            h.Start()
            Dim alice = h.Join("Alice"), bob = h.Join("Bob")
            ' Text without a leading slash is broadcast as chat from sys, and the send box is
            ' emptied.
            h.Admin("Bonjour à tous")
            Assert.Equal("chat sys Bonjour à tous", bob.Expect("chat sys"))
            Assert.Equal("", h.Ui(Function() h.Form.txtSend.Text))

            h.Admin("/mute Bob")
            bob.Send("chat muet")
            bob.Expect("chat sys Le message n'a pas été envoyé, car vous avez été mis en mode muet.")
            h.Admin("/unmute Bob")
            bob.Send("chat parle")
            ' Upto returns everything before Bob's later message, so the muted one would show
            ' there had it been relayed.
            Assert.DoesNotContain("chat Bob muet", alice.Upto("chat Bob parle"))

            h.Admin("/tp Bob 20 40 30")
            Assert.Equal("tp 20 40 30", bob.Expect("tp "))
            ' With a player as target, Alice is moved to Bob's position, the 20 40 30 he was just
            ' sent.
            h.Admin("/tp Alice Bob")
            Assert.Equal("tp 20 40 30", alice.Expect("tp "))
            h.Admin("/replace 1 2.5")
            h.Admin("/replace 1 5")
            ' Expect takes the first replace line, so seeing "replace 1 5" shows the non-integer
            ' command sent none.
            Assert.Equal("replace 1 5", alice.Expect("replace"))
            h.Admin("/kick Bob triche")
            Assert.Equal("kick triche", bob.Expect("kick"))
        End Using
    End Sub

    <Fact>
    Public Sub AdminChatTogglesTheRules()
        ' Only Dave is whitelisted, written capitalized.
        Using h As New Harness("whitelist.cfg", "[Whitelist]" & vbCrLf & "Dave" & vbCrLf)
            h.Start()
            Dim alice = h.Join("Alice"), bob = h.Join("Bob")
            h.Admin("/allow_water")
            ' Block 8 draws error 10 in RuleTests; after /allow_water it is relayed.
            alice.Send("setblock 8 41 8 8")
            Assert.Equal("setblock 8 41 8 8", bob.Expect("setblock"))
            h.Admin("/no_water")
            ' The second /no_water finds no water left and says so.
            h.Admin("/no_water")
            Assert.Contains("plus d'eau sur la carte", h.Log())
            Assert.Contains("La carte était déjà sèche.", h.Log())

            h.Admin("/readonly")
            alice.Send("setblock 8 41 8 5")
            ' In read-only mode the sender is told the cell holds 0 instead of the placed block.
            alice.Expect("setblock 8 41 8 0")
            ' A chat marker closes Bob's stream, so Upto shows no setblock reached him before it.
            h.Admin("repère")
            Assert.DoesNotContain(bob.Upto("chat sys repère"), Function(l) l.StartsWith("setblock"))
            h.Admin("/readonly")

            h.Admin("/anticheat")
            ' A far placement, like the error 09 case in RuleTests, is relayed once /anticheat has
            ' toggled the check.
            alice.Send("setblock 100 40 100 5")
            Assert.Equal("setblock 100 40 100 5", bob.Expect("setblock"))
            h.Admin("/readonly")
            ' Read-only still refuses placements while the anticheat check is toggled.
            alice.Send("setblock 8 41 8 5")
            alice.Expect("setblock 8 41 8 0")
            h.Admin("repère 2")
            Assert.DoesNotContain(bob.Upto("chat sys repère 2"), Function(l) l.StartsWith("setblock"))
            h.Admin("/readonly")

            h.Admin("/whitelist")
            ' Carol is refused with error 11 once the whitelist is on, while "dave" gets in, so
            ' the name match ignores case.
            Assert.Equal("error 11", h.Connect("helo 0.1.2", "nick Carol").Expect("error"))
            h.Join("dave")
            h.Admin("/autosave")
            Assert.False(h.Ui(Function() h.Form.chkAutosave.Checked))
            h.Admin("/idledetect")
            Assert.Contains("Les joueurs inactifs ne seront plus kickés.", h.Log())
            h.Admin("/help")
            ' Each help entry begins a new line with ♦.
            Assert.Contains(vbCrLf & "♦ /help: Ce texte-ci.", h.Log())
            h.Admin("/danse")
            Assert.Contains("Commande inconnue.", h.Log())
        End Using
    End Sub

    <Fact>
    Public Sub PlayerListButtonsActOnTheSelectedPlayer()
        Using h As New Harness()
            h.Start()
            Dim alice = h.Join("Alice"), bob = h.Join("Bob")
            ' Index 1 is Bob, the second to join.
            h.Ui(Sub() h.Form.lstPlayers.SelectedIndex = 1)
            ' Button8 kicks, Button10 mutes and Button9 bans the selected player's IP.
            h.Ui(Sub() h.Form.Button8.PerformClick())
            bob.Expect("kick")
            h.Ui(Sub() h.Form.Button10.PerformClick())
            bob.Send("chat coucou")
            bob.Expect("chat sys Le message n'a pas été envoyé")
            h.Ui(Sub() h.Form.Button9.PerformClick())
            Assert.Equal({"[Banned IP List]", "127.0.0.1"}, File.ReadAllLines("bannedip.cfg"))
            bob.Expect("error 03")
            alice.Expect("error 03")
        End Using
    End Sub

    <Fact>
    Public Sub ModifyFileEditsTheConfigFiles()
        Using h As New Harness("whitelist.cfg", "[Whitelist]" & vbCrLf & "alice" & vbCrLf,
                               "server.cfg", Header & "motd=Salut" & vbCrLf,
                               "bannedip.cfg", "[Banned IP List]" & vbCrLf & "10.0.0.9" & vbCrLf)
            ' Each tuple is (button opening the editor, file it edits, its section line).
            For Each edit In {(h.Form.Button1, "whitelist.cfg", "[Whitelist]"), (h.Form.Button2, "server.cfg", "[Server config]"), (h.Form.Button7, "bannedip.cfg", "[Banned IP List]")}
                Dim original = File.ReadAllText(edit.Item2)
                h.Ui(Sub() edit.Item1.PerformClick())
                Dim editor = h.Ui(Function() Application.OpenForms.OfType(Of ModifyFile).Single())
                Dim content = Function() h.Ui(Function() editor.txtFileContent.Text)
                ' The editor fills its box after opening, so the content is polled.
                Harness.WaitUntil(Function() content() = original, edit.Item2)
                Assert.Equal(edit.Item2, h.Ui(Function() editor.Text))

                h.Ui(Sub()
                         ' Button2 writes the box to disk.
                         editor.txtFileContent.Text = original & "ajout" & vbCrLf
                         editor.Button2.PerformClick()
                     End Sub)
                Assert.Equal(original & "ajout" & vbCrLf, File.ReadAllText(edit.Item2))
                ' Button3 leaves only the section line in the box; Button1 then reloads the saved
                ' text.
                h.Ui(Sub() editor.Button3.PerformClick())
                Assert.Equal(edit.Item3 & vbCrLf, content())
                h.Ui(Sub() editor.Button1.PerformClick())
                Assert.Equal(original & "ajout" & vbCrLf, content())
                ' Button4 closes the editor; the next round needs it gone because Single expects
                ' one editor.
                h.Ui(Sub() editor.Button4.PerformClick())
                Harness.WaitUntil(Function() h.Ui(Function() Application.OpenForms.OfType(Of ModifyFile).Count()) = 0, "fermeture")
            Next
        End Using
    End Sub

    <Fact>
    Public Sub OptionsLimitConnectionsAndClearTheText()
        Using h As New Harness()
            h.Start()
            ' With pending connections refused, a new socket gets error 23 before sending
            ' anything.
            h.Ui(Sub() h.Form.chkAcceptPending.Checked = True)
            Assert.Equal("error 23", h.Connect().Expect("error"))
            h.Ui(Sub()
                     h.Form.chkAcceptPending.Checked = False
                     ' With at most one player, the connection after Alice gets error 19.
                     h.Form.numMaxPlayers.Value = 1
                 End Sub)
            h.Join("Alice")
            Assert.Equal("error 19", h.Connect().Expect("error"))
            ' Button5 empties the log box.
            h.Ui(Sub() h.Form.Button5.PerformClick())
            Assert.Equal("", h.Log())
        End Using
    End Sub

End Class
