Imports System.Net.Sockets
Imports System.Text

' Un client du jeu connecté au serveur, avec son état dans le protocole.
Public Class ConnectedPlayer

    Public Enum MapState
        NotSent
        Sending
        WasSent
    End Enum

    Public ClientSocket As TcpClient
    Public IPAddress As String
    Public Nickname As String = String.Empty

    Public MustDestroy As Boolean = False
    Public Handshaken As Boolean = False
    Public Visible As Boolean = False
    Public Mute As Boolean = False
    Public JustTP As Boolean = False

    Public ClientMapState As MapState = MapState.NotSent

    ' Compteurs en tours de boucle du serveur
    Public ConnectTimeout As Integer = 10000 ' Pour finir nick et mapd, -1 = désactivé
    Public WaitingPing As Integer = 1000
    Public WaitingPingHash As String = Nothing
    Public NoMove As Integer = 0
    Public PutBlocks As Integer = 0

    Public X As Single
    Public Y As Single
    Public Z As Single

    Public StringAccumulator As String = String.Empty
    Public Commands As New Queue(Of String)
    Public SendQueue As New Queue(Of String)
    Public SetBlockQueue As New Queue(Of String)

    Public Sub New(client As TcpClient)
        ClientSocket = client
        IPAddress = CType(client.Client.RemoteEndPoint, Net.IPEndPoint).Address.ToString()
    End Sub

    ' Envoie une commande terminée par un saut de ligne; un client injoignable sera détruit.
    Public Sub Send(message As String)
        Try
            Dim data() As Byte = Encoding.UTF8.GetBytes(message & vbLf)
            ClientSocket.GetStream().Write(data, 0, data.Length)
        Catch ex As Exception
            MustDestroy = True
        End Try
    End Sub

End Class
