' Les règles et les chemins d'erreur sur lesquels reposent les tâches.
Public Class RuleTests

    <Fact>
    Public Sub ProtocolRefusesWrongInput()
        Using h As New Harness()
            h.Start()
            h.Join("Alice")
            ' Each pair is the lines a fresh client sends and the error it must get; Alice is
            ' already connected, which makes "nick alice" a duplicate.
            Dim refusals = {({"helo 9.9"}, "error 01"),
                            ({"nick Bob"}, "error 00"),
                            ({"helo 0.1.2", "nick a"}, "error 07"),
                            ({"helo 0.1.2", "nick Bo_b"}, "error 07"),
                            ({"helo 0.1.2", "nick alice"}, "error 04"),
                            ({"helo 0.1.2", "danse"}, "error 13")}
            For Each refusal In refusals
                Assert.Equal(refusal.Item2, h.Connect(refusal.Item1).Expect("error"))
            Next
            For Each refusal In {("setblock 8 40 60 5", "error 09"), ("setblock 8 41 8 8", "error 10"), ("setblock 8 41 8 31", "error 27"), ("playermove 40 42 8", "error 29")}
                ' These refusals need a joined client, each named from its code, e.g. "error 09"
                ' gives Joueur09.
                Dim client = h.Join("Joueur" & refusal.Item2.Substring(6))
                client.Send(refusal.Item1)
                Assert.Equal(refusal.Item2, client.Expect("error"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ServerCfgLinesInErrorAreReportedAndOthersTaken()
        Using h As New Harness("server.cfg", "[Server config]" & vbCrLf & "spawn=1,2" & vbCrLf & "couleur=bleu" & vbCrLf & "motd" & vbCrLf & "motd=Salut" & vbCrLf)
            Dim message = h.Start()
            Assert.StartsWith("Erreur: ", message)
            Assert.Contains("Erreur à la ligne 2: Les paramètres de la propriété 'spawn' sont invalides.", message)
            Assert.Contains("Erreur à la ligne 3: La propriété 'couleur=bleu' n'est pas une propriété valide.", message)
            Assert.Contains("Erreur à la ligne 4: Aucun paramètre trouvé à la propriété 'motd'.", message)
            h.Join("Alice").Expect("motd Salut")
        End Using
    End Sub

    <Fact>
    Public Sub AdminCommandsNeedARunningServer()
        Using h As New Harness()
            For Each adminCommand In {"/kick Bob", "/tp Bob 1 2 3", "/replace 1 5", "/mute Bob", "/unmute Bob"}
                h.Admin(adminCommand)
            Next
            Dim log = h.Log()
            ' Counted as in Harness.Start: each of the five commands must log "Serveur non
            ' démarré" once.
            Assert.Equal(5, (log.Length - log.Replace("Serveur non démarré", "").Length) / "Serveur non démarré".Length)
        End Using
    End Sub

    <Fact>
    Public Sub BadPortIsRefused()
        Using h As New Harness()
            h.Ui(Sub() h.Form.txtPort.Text = "port")
            ' A non-numeric port and an out-of-range one give different fatal messages.
            Assert.Equal("Erreur fatale: Le numéro de port est invalide. Il doit être un entier numérique compris entre 1 et 65535.", h.Start())
            h.Ui(Sub() h.Form.txtPort.Text = "70000")
            Assert.Equal("Erreur fatale: Le numéro de port doit être compris entre 1 et 65535.", h.Start())
            ' After the refusal the field holds 7776 again.
            Assert.Equal("7776", h.Ui(Function() h.Form.txtPort.Text))
            ' Neither attempt logged a start.
            Assert.DoesNotContain(Harness.Started, h.Log())
        End Using
    End Sub

End Class
