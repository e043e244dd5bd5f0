Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The program's start: NorvoTro PORT [ENCODING]. It listens on PORT, keeps each accepted client in
''' ClientList, prints what the clients send and sends each console line to all of them.
''' </summary>
Module Program
    Private Listener As TcpListener

    Sub Main(ByVal args() As String)
        If args.Length < 1 Then
            Console.WriteLine(Now & " 用法: NorvoTro PORT [ENCODING]")
            Exit Sub
        End If
        If args.Length > 1 Then gtxtEncodingCode = CInt(args(1))
        Listener = New TcpListener(IPAddress.Any, CInt(args(0)))
        Listener.Start()
        Console.WriteLine(Now & " 開始監聽 " & Listener.LocalEndpoint.ToString)
        Dim AcceptThread As New Thread(AddressOf AcceptClients)
        AcceptThread.IsBackground = True
        AcceptThread.Start()

        Dim Line As String = Console.ReadLine()
        Do While Line IsNot Nothing
            ' A copy, because receive callbacks remove entries from ClientList meanwhile.
            For Each Client As MyTcpClientConnection In New ArrayList(ClientList.Values)
                Client.SendData(Line, gtxtEncodingCode)
            Next
            Line = Console.ReadLine()
        Loop

        Listener.Stop()
        For Each Client As MyTcpClientConnection In New ArrayList(ClientList.Values)
            Client.UnLoadSocket()
        Next
        ' The connections' check threads are foreground threads, so the process ends here.
        End
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim Client As New MyTcpClientConnection(Listener.AcceptSocket(), gtxtEncodingCode)
                AddHandler Client.LineReceived, AddressOf Client_LineReceived
                AddHandler Client.DisConn, AddressOf Client_DisConn
                ClientList(Client.ConnectIP) = Client
                Console.WriteLine(Now & " Client 來自 " & Client.ConnectIP & " 已連線")
            Loop
        Catch ex As Exception
            ' Listener.Stop ends the wait for the next client.
        End Try
    End Sub

    Private Sub Client_LineReceived(ByVal sender As MyTcpClientConnection, ByVal Data As String)
        Console.WriteLine(Now & " 收到 " & sender.ConnectIP & " 的資料: " & Data)
    End Sub

    Private Sub Client_DisConn(ByVal Data As String)
        Console.WriteLine(Data)
    End Sub
End Module
