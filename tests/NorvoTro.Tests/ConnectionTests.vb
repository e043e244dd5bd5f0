Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

Public Class ConnectionTests
    <Fact>
    Public Sub SendDataEncodesByTheConnectionsRecMode()
        AssertSent("é中", 2, New Byte() {&H3F, &H3F})
        AssertSent("é中", 0, Encoding.UTF8.GetBytes("é中"))
    End Sub

    <Fact>
    Public Sub ReceiveDecodesByRecModeAndReportsThePeersClose()
        Assert.Equal("??", Received(Encoding.UTF8.GetBytes("é"), 2))
        Assert.Equal("é", Received(Encoding.UTF8.GetBytes("é"), 0))
    End Sub

    <Fact>
    Public Sub UnLoadSocketAndDisposeEndAPendingUtf8Receive()
        Dim Peer As TcpClient = Nothing
        Dim Connection As New MyTcpClientConnection(Accept(Peer), 0)
        ' As in the program: RaiseEvent builds its message only when a handler is attached.
        AddHandler Connection.DisConn, Sub(Data) Console.WriteLine(Data)
        Connection.UnLoadSocket()
        Assert.True(SeesEnd(Peer))
        Dim Disposed As New MyTcpClientConnection(Accept(Peer), 0)
        Disposed.Dispose()
        Assert.True(SeesEnd(Peer))
        ' The aborted receive completes on the thread pool; give it time to run in this process.
        Thread.Sleep(2000)
    End Sub

    Private Shared Sub AssertSent(ByVal Data As String, ByVal RecMode As Integer, ByVal Expected() As Byte)
        Dim Peer As TcpClient = Nothing
        Dim Connection As New MyTcpClientConnection(Accept(Peer), RecMode)
        Try
            Connection.SendData(Data, RecMode)
            Assert.Equal(Expected, ReadBytes(Peer, Expected.Length))
        Finally
            Connection.UnLoadSocket()
            Peer.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sends Bytes to a connection of RecMode, then closes the peer's sending side; returns the
    ''' text that LineReceived raised, after checking that DisConn reports the close and that the
    ''' connection then leaves ClientList and closes its socket.
    ''' </summary>
    Private Shared Function Received(ByVal Bytes() As Byte, ByVal RecMode As Integer) As String
        Dim Peer As TcpClient = Nothing
        Dim Connection As New MyTcpClientConnection(Accept(Peer), RecMode)
        Dim Events As New BlockingCollection(Of String)
        AddHandler Connection.LineReceived, Sub(sender, Data) Events.Add(Data)
        AddHandler Connection.DisConn, Sub(Data) Events.Add(Data)
        Dim Key As String = Connection.ConnectIP
        ClientList(Key) = Connection
        Try
            Peer.GetStream.Write(Bytes)
            Dim Text As String = Nothing
            Assert.True(Events.TryTake(Text, 5000))
            Peer.Client.Shutdown(SocketShutdown.Send)
            Dim Message As String = Nothing
            Assert.True(Events.TryTake(Message, 5000))
            Assert.EndsWith("的連線已中斷", Message)
            Assert.True(SeesEnd(Peer))
            Assert.False(ClientList.ContainsKey(Key))
            Return Text
        Finally
            Connection.UnLoadSocket()
            Peer.Close()
        End Try
    End Function

    Private Shared Function Accept(ByRef Peer As TcpClient) As Socket
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Try
            Peer = New TcpClient("127.0.0.1", CType(Listener.LocalEndpoint, IPEndPoint).Port)
            Return Listener.AcceptSocket()
        Finally
            Listener.Stop()
        End Try
    End Function

    Friend Shared Function ReadBytes(ByVal Peer As TcpClient, ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        Peer.ReceiveTimeout = 5000
        Do While Done < Count
            Dim Read As Integer = Peer.GetStream.Read(Buffer, Done, Count - Done)
            If Read = 0 Then Exit Do
            Done += Read
        Loop
        Return Buffer.Take(Done).ToArray
    End Function

    ''' <summary>True once the peer's connection ends, by an orderly close or a reset.</summary>
    Friend Shared Function SeesEnd(ByVal Peer As TcpClient) As Boolean
        Peer.ReceiveTimeout = 5000
        Try
            Return Peer.Client.Receive(New Byte(15) {}) = 0
        Catch ex As SocketException
            Return ex.SocketErrorCode <> SocketError.TimedOut
        End Try
    End Function
End Class
