Imports System.Net
Imports System.Net.Sockets
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Lance le programme comme il se lance lui-même, sur son propre fil, dans un dossier de travail vide.
Friend Class Harness
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "welsarel-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Public Const Started As String = "Le serveur a été démarré avec succès."
    Public Form As Form1
    Private ReadOnly uiThread As Thread
    ''' <summary>
    ''' Signaled means no click on the start button is still running; it starts signaled because no
    ''' server runs before the first Start.
    ''' </summary>
    Private ReadOnly serverDone As New ManualResetEvent(True)
    Private ReadOnly clients As New List(Of TestClient)

    Public Sub New(ParamArray files() As String)
        Directory.CreateDirectory(Dir)
        ' The program reads and writes its files by relative name, and the current directory
        ' belongs to the whole process, which is why the assembly turns off test parallelization.
        Directory.SetCurrentDirectory(Dir)
        ' files holds name/content pairs, so an odd count throws when files(f + 1) runs past the
        ' end.
        For f = 0 To files.Length - 1 Step 2
            File.WriteAllText(files(f), files(f + 1))
        Next

        ' Binding to port 0 lets the system pick a free loopback port; the listener is stopped at
        ' once so the server can bind the same number later.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()

        ' The application's Main runs on its own STA background thread, so the test thread stays
        ' free to poll, and the window thread cannot keep the test process alive.
        uiThread = New Thread(Sub() WELSAREL.My.MyApplication.Main(New String() {}))
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        ' Form.Invoke needs a created handle, so every later Ui call depends on this wait
        ' finishing.
        WaitUntil(Function()
                      Form = Application.OpenForms.OfType(Of Form1).FirstOrDefault()
                      Return Form IsNot Nothing AndAlso Form.IsHandleCreated
                  End Function, "la fenêtre")
        WaitLog("Logiciel serveur démarré avec succès.")
        ' The server will listen on the free port found above instead of the one already in the
        ' field.
        Ui(Sub() Form.txtPort.Text = Port.ToString())
    End Sub

    ''' <summary>
    ''' Polls every 20 ms on the calling thread and throws TimeoutException naming what was awaited
    ''' once the deadline, 30 s by default, has passed.
    ''' </summary>
    Public Shared Sub WaitUntil(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 30)
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > deadline Then Throw New TimeoutException("Attendu en vain : " & what)
            Thread.Sleep(20)
        Loop
    End Sub

    Public Sub Ui(action As Action)
        Form.Invoke(action)
    End Sub

    Public Function Ui(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Public Function Log() As String
        Return Ui(Function() Form.txtChat.Text)
    End Function

    Public Sub WaitLog(text As String)
        WaitUntil(Function() Log().Contains(text), text)
    End Sub

    ' Clique sur Démarrer serveur et attend le démarrage, ou la fin du clic; ferme la boîte de message
    ' éventuelle et rend son titre et son texte.
    Public Function Start(Optional times As Integer = 1) As String
        Dim message As String = Nothing
        ' serverDone is reset before the click is posted and set only when PerformClick returns,
        ' so while it stays reset the start click is still running.
        serverDone.Reset()
        ' BeginInvoke rather than Invoke, because the click may not return until the server stops
        ' and Invoke would block this thread for that whole time.
        Form.BeginInvoke(New Action(Sub()
                                        Form.Button3.PerformClick()
                                        serverDone.Set()
                                    End Sub))
        WaitUntil(Function()
                      ' A modal form is taken as the message box; its private msgbox_text field is
                      ' read by reflection, and closing the box lets the click go on.
                      Dim box = Ui(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal))
                      If box IsNot Nothing Then
                          Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                          message = box.Text & ": " & CStr(field.GetValue(box))
                          Ui(Sub() box.Close())
                      End If
                      Dim all = Log()
                      ' Counts Started in the log by the length it loses when removed: two starts
                      ' remove twice the phrase length, so times = 2 is met; the wait also ends if
                      ' the click returns without starting.
                      Return serverDone.WaitOne(0) OrElse (all.Length - all.Replace(Started, "").Length) / Started.Length >= times
                  End Function, Started)
        Return message
    End Function

    ' Arrête le serveur par le bouton Arrêter, ou par la commande /quit.
    Public Sub [Stop](Optional quit As Boolean = False)
        If quit Then Admin("/quit") Else Ui(Sub() Form.Button4.PerformClick())
        ' Both routes end the server loop; the wait then gives the start click up to 30 s to
        ' return.
        Assert.True(serverDone.WaitOne(30000), "La boucle du serveur ne s'est pas arrêtée.")
    End Sub

    Public Sub Admin(command As String)
        Ui(Sub()
               Form.txtSend.Text = command
               Form.Button11.PerformClick()
           End Sub)
    End Sub

    Public Function Players() As String()
        Return Ui(Function() Form.lstPlayers.Items.Cast(Of Object).Select(Function(o) o.ToString()).ToArray())
    End Function

    ''' <summary>
    ''' Lines are sent one after the other without waiting for any reply; each client is kept so
    ''' Dispose can close it.
    ''' </summary>
    Public Function Connect(ParamArray lines() As String) As TestClient
        Dim client As New TestClient(Port)
        clients.Add(client)
        For Each line In lines
            client.Send(line)
        Next
        Return client
    End Function

    Public Function Join(nick As String) As TestClient
        Dim client = Connect()
        client.Join(nick)
        Return client
    End Function

    ''' <summary>
    ''' Hashes from offset to the end of the array, giving uppercase hex without dashes; the tests
    ''' pass 14 to skip the map header.
    ''' </summary>
    Public Shared Function Md5Hex(data() As Byte, offset As Integer) As String
        Using md5 = Global.System.Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(data, offset, data.Length - offset)).Replace("-", "")
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops a running server, closes the clients and window, and gives the UI thread up to 10
        ' s to end.
        If Not serverDone.WaitOne(0) Then [Stop]()
        clients.ForEach(Sub(c) c.Dispose())
        Ui(Sub() Form.Close())
        uiThread.Join(10000)
        ' Windows will not delete the current directory, so the process moves out first; a folder
        ' still in use is left behind without failing the test.
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Try
            Directory.Delete(Dir, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

' Un client du jeu qui parle le protocole ligne par ligne et répond aux ping.
Friend Class TestClient
    Implements IDisposable

    Private ReadOnly tcp As TcpClient
    Private ReadOnly stream As NetworkStream
    ''' <summary>
    ''' Lines received and not yet claimed by Upto; the reader thread and the test thread both use
    ''' it, so every access locks it.
    ''' </summary>
    Private ReadOnly lines As New List(Of String)
    ''' <summary>
    ''' Appended once the stream ends or fails, so a test can Expect the disconnection.
    ''' </summary>
    Public Const Closed As String = "(connexion fermée)"
    Public MapMD5 As String

    Public Sub New(port As Integer)
        tcp = New TcpClient("127.0.0.1", port)
        stream = tcp.GetStream()
        ' The reader drains the socket continuously, so pings are answered even while the test is
        ' waiting on something else.
        Dim reader As New Thread(AddressOf Receive)
        reader.IsBackground = True
        reader.Start()
    End Sub

    Private Sub Receive()
        Dim r As New StreamReader(stream, New UTF8Encoding(False))
        Try
            Dim line = r.ReadLine()
            Do While line IsNot Nothing
                ' The pong carries the ping's text back unchanged; the ping line itself is still
                ' stored.
                If line.StartsWith("ping ") Then Send("pong " & line.Substring(5))
                SyncLock lines
                    lines.Add(line)
                End SyncLock
                line = r.ReadLine()
            Loop
        Catch ex As Exception
        End Try
        SyncLock lines
            lines.Add(Closed)
        End SyncLock
    End Sub

    Public Sub Send(line As String)
        Dim data = Encoding.UTF8.GetBytes(line & vbLf)
        ' The reader thread writes pongs while the test thread writes commands, and the lock keeps
        ' two lines' bytes from interleaving.
        SyncLock stream
            stream.Write(data, 0, data.Length)
        End SyncLock
    End Sub

    ' Rend les lignes reçues jusqu'à la première qui commence par prefix, et les retire.
    Public Function Upto(prefix As String) As List(Of String)
        Dim got As List(Of String) = Nothing
        ' Example: with "chat a", "setblock 1 2 3 4", "chat b" buffered, Upto("setblock") returns
        ' the first two and leaves "chat b"; skipped lines are dropped from the buffer too.
        Harness.WaitUntil(Function()
                              SyncLock lines
                                  Dim i = lines.FindIndex(Function(l) l.StartsWith(prefix))
                                  If i < 0 Then Return False
                                  got = lines.GetRange(0, i + 1)
                                  lines.RemoveRange(0, i + 1)
                                  Return True
                              End SyncLock
                          End Function, "'" & prefix & "'")
        Return got
    End Function

    Public Function Expect(prefix As String) As String
        ' Only the matching line is returned; the lines before it are discarded.
        Return Upto(prefix).Last()
    End Function

    Public Sub Join(nick As String)
        ' The handshake order: helo, nick, mapd size, spawn, each waiting for its answer; MapMD5
        ' keeps the last field of the size reply.
        Send("helo 0.1.2")
        Expect("helo ok")
        Send("nick " & nick)
        Expect("nick ok")
        Send("mapd size")
        MapMD5 = Expect("mapd size").Split(" "c).Last()
        Send("spawn")
        Expect("spawn ")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tcp.Close()
    End Sub

End Class
