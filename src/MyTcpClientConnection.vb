' Wraps one connected socket and turns its traffic into events. The constructor picks a receive
' callback by RecMode (0 decodes UTF-8, 1 uses Encoding.Default, 2 uses ASCII), arms an
' asynchronous receive and starts a check thread. Each callback decodes one read, raises
' LineReceived and re-arms itself. A zero-byte read or an exception instead raises DisConn,
' removes the remote endpoint key from the shared ClientList and calls UnLoadSocket, which is the
' one teardown point used by the callbacks, SendData, the check thread and Dispose, and may run
' more than once per connection. SendData encodes with the same encoding as the mode's receiver,
' and most properties are plain storage that other code sets and reads.
Option Strict On
Option Explicit On


Imports System.Threading
Imports System.Text
Imports System.Data.SqlClient
Imports System.Threading.Thread
Public Class MyTcpClientConnection
    Implements IDisposable

    Protected disposed As Boolean = False
    ''' <summary>
    ''' Receives ask for at most this many bytes, although readBuffer, declared with this upper
    ''' bound, holds 1024. One read therefore delivers at most 1023 bytes, and a longer message
    ''' reaches LineReceived over several events that the handler must join.
    ''' </summary>
    Private Const READ_BUFFER_SIZE As Integer = 1023
    Private Const SEND_BUFFER_SIZE As Integer = 1023
    Private readBuffer(READ_BUFFER_SIZE) As Byte
    ''' <summary>
    ''' SendData replaces this array with freshly encoded bytes on each call, so its initial size
    ''' does not limit how much one call sends.
    ''' </summary>
    Private sendBuffer(SEND_BUFFER_SIZE) As Byte
    Private strName As String

    Private strReqState As String = ""

    Private intCode As Byte
    Private bLogState As Boolean
    Private MustClose As Boolean
    Private TimeDisConn As Integer

    ''' <summary>
    ''' The only socket this instance uses; it stays Nothing when the constructor gets a RecMode
    ''' other than 0, 1 or 2.
    ''' </summary>
    Dim mobjSocket As System.Net.Sockets.Socket
    Dim A3ColorP, NonA3ColorP, A3P, NonA3P As String
    Dim sPassWord, sCardSN, sPTbl, sPTbyte As String
    Dim ConnTime, sPrintParam1, sPrintParam2 As String
    Dim sMatterID As String
    Dim iMatterPointTemp As Integer
    Dim bPrint As Boolean
    Dim iUserPoint As Single
    Dim bLimit As Boolean
    Dim iMatterFailMode As Integer
    ''' <summary>
    ''' Keeps the CheckState loop running; UnLoadSocket clears it to end that thread.
    ''' </summary>
    Dim CheckStateService As Boolean
    ''' <summary>
    ''' Counts 10-second ticks of CheckState, and every send and every completed receive resets it
    ''' to 0.
    ''' </summary>
    Dim iCheckFlag As Integer
    Dim sJobIDSN As String
    Dim iJobIDSN2 As Integer
    Dim iUserUsePoint As Single
    ''' <summary>
    ''' Set once in the constructor; it fixes both the receive callback and the text encoding that
    ''' SendData uses for this connection.
    ''' </summary>
    Dim iRecMode As Integer

    ''' <summary>
    ''' Runs the same teardown as Dispose(True) and tells the garbage collector that this instance
    ''' needs no finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The socket must already be connected. BeginReceive is armed before the fields below are
    ''' reset, and the receive callbacks read none of those fields.
    ''' </summary>
    Public Sub New(ByVal client As System.Net.Sockets.Socket, ByVal RecMode As Integer)
        iRecMode = RecMode
        ' Mode 1 pairs with StreamReceiver3 (Encoding.Default) and mode 2 with StreamReceiver2
        ' (ASCII). Any other value arms no receive and leaves mobjSocket Nothing, yet the fields
        ' below are still reset and the check thread still starts.
        Select Case RecMode
            Case 0
                Try
                    MustClose = False
                    intCode = 0
                    mobjSocket = client
                    mobjSocket.BeginReceive(readBuffer, 0, READ_BUFFER_SIZE, System.Net.Sockets.SocketFlags.None, AddressOf StreamReceiver, Nothing)
                Catch ex As Exception
                    RaiseEvent DisConn("MyTcpClientConnection 產生錯誤")
                End Try
            Case 1
                Try
                    MustClose = False
                    intCode = 0
                    mobjSocket = client
                    mobjSocket.BeginReceive(readBuffer, 0, READ_BUFFER_SIZE, System.Net.Sockets.SocketFlags.None, AddressOf StreamReceiver3, Nothing)
                Catch ex As Exception
                    RaiseEvent DisConn("MyTcpClientConnection 產生錯誤")
                End Try
            Case 2
                Try
                    MustClose = False
                    intCode = 0
                    mobjSocket = client
                    mobjSocket.BeginReceive(readBuffer, 0, READ_BUFFER_SIZE, System.Net.Sockets.SocketFlags.None, AddressOf StreamReceiver2, Nothing)
                Catch ex As Exception
                    RaiseEvent DisConn("MyTcpClientConnection 產生錯誤")
                End Try
        End Select

        A3ColorP = ""
        NonA3ColorP = ""
        A3P = ""
        NonA3P = ""
        sPassWord = ""
        sPTbl = ""
        bPrint = False
        sPrintParam1 = ""
        sPrintParam2 = ""
        sMatterID = ""
        sCardSN = ""
        iUserPoint = 0.0
        iUserUsePoint = 0.0
        bLimit = True
        ConnTime = ""
        iMatterFailMode = 0
        iCheckFlag = 0
        ' A new Thread is a foreground thread by default, so until UnLoadSocket ends its loop it
        ' keeps the process alive.
        CheckThread = New Thread(AddressOf CheckState)
        CheckThread.Start()

    End Sub

    Private CheckThread As Thread

    ''' <summary>
    ''' Wakes every 10 seconds and moves iCheckFlag through 1, 2, 3, 4 and back to 0, because the
    ''' step from 4 gives 5, which resets to 0. With no traffic the value wraps after 50 seconds
    ''' instead of growing. The loop tests CheckStateService only after each sleep, so the thread
    ''' ends up to 10 seconds after UnLoadSocket clears it.
    ''' </summary>
    Private Sub CheckState()

        Try
            Try
                CheckStateService = True
                Do
                    iCheckFlag += 1
                    If iCheckFlag > 4 Then
                        iCheckFlag = 0
                    End If
                    System.Threading.Thread.Sleep(10000)
                Loop While CheckStateService
            Catch ex As Exception


            End Try
        Finally
            ' Runs however the loop ends, including after an exception that the inner Catch
            ' swallows. After a normal UnLoadSocket this is a repeat Close, and UnLoadSocket
            ' swallows any exception that the Close raises.
            UnLoadSocket()
        End Try
    End Sub

    Public Property Limit() As Boolean
        Get
            Return bLimit
        End Get
        Set(ByVal Value As Boolean)
            bLimit = Value
        End Set
    End Property

    Public Property MatterFailMode() As Integer
        Get
            Return iMatterFailMode
        End Get
        Set(ByVal Value As Integer)
            iMatterFailMode = Value
        End Set
    End Property

    Public Property MatterPointTemp() As Integer
        Get
            Return iMatterPointTemp
        End Get
        Set(ByVal Value As Integer)
            iMatterPointTemp = Value
        End Set
    End Property

    Public Property UserPoint() As Single
        Get
            Return iUserPoint
        End Get
        Set(ByVal Value As Single)
            iUserPoint = Value
        End Set
    End Property

    Public Property UserUsePoint() As Single
        Get
            Return iUserUsePoint
        End Get
        Set(ByVal Value As Single)
            iUserUsePoint = Value
        End Set
    End Property

    Public Property CardSN() As String
        Get
            Return sCardSN
        End Get
        Set(ByVal Value As String)
            sCardSN = Value
        End Set
    End Property

    Public Property NeedPrint() As Boolean
        Get
            Return bPrint
        End Get
        Set(ByVal Value As Boolean)
            bPrint = Value
        End Set
    End Property

    Public Property MatterID() As String
        Get
            Return sMatterID
        End Get
        Set(ByVal Value As String)
            sMatterID = Value
        End Set
    End Property

    Public Property PrintParam1() As String
        Get
            Return sPrintParam1
        End Get
        Set(ByVal Value As String)
            sPrintParam1 = Value
        End Set
    End Property

    Public Property JobIDSN() As String
        Get
            Return sJobIDSN
        End Get
        Set(ByVal Value As String)
            sJobIDSN = Value
        End Set
    End Property

    Public Property JobIDSN2() As Integer
        Get
            Return iJobIDSN2
        End Get
        Set(ByVal Value As Integer)
            iJobIDSN2 = Value
        End Set
    End Property

    Public Property PrintParam2() As String
        Get
            Return sPrintParam2
        End Get
        Set(ByVal Value As String)
            sPrintParam2 = Value
        End Set
    End Property

    Public Property PassWord() As String
        Get
            Return sPassWord
        End Get
        Set(ByVal Value As String)
            sPassWord = Value
        End Set
    End Property

    Public Property PTbl() As String
        Get
            Return sPTbl
        End Get
        Set(ByVal Value As String)
            sPTbl = Value
        End Set
    End Property

    Public Property PTbyte() As String
        Get
            Return sPTbyte
        End Get
        Set(ByVal Value As String)
            sPTbyte = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property

    Public Property ReqState() As String
        Get
            Return strReqState
        End Get
        Set(ByVal Value As String)
            strReqState = Value
        End Set
    End Property

    Public Property LogState() As Boolean
        Get
            Return bLogState
        End Get
        Set(ByVal Value As Boolean)
            bLogState = Value
        End Set
    End Property
    ''' <summary>
    ''' State and ConnectIP both return the remote endpoint in ip:port form, the same string used as
    ''' the ClientList key. Reading either one throws once the socket is closed or while mobjSocket
    ''' is Nothing.
    ''' </summary>
    Public ReadOnly Property State() As String
        Get
            Return mobjSocket.RemoteEndPoint.ToString()
        End Get
    End Property

    Public ReadOnly Property ConnectIP() As String
        Get
            Return mobjSocket.RemoteEndPoint.ToString()
        End Get
    End Property

    Public WriteOnly Property DisConnCode() As Byte
        Set(ByVal Value As Byte)
            intCode = Value
        End Set
    End Property

    Public Property A3ColorPrice() As String
        Get
            Return A3ColorP
        End Get
        Set(ByVal Value As String)
            A3ColorP = Value
        End Set
    End Property
    Public Property NonA3ColorPrice() As String
        Get
            Return NonA3ColorP
        End Get
        Set(ByVal Value As String)
            NonA3ColorP = Value
        End Set
    End Property

    Public Property A3Price() As String
        Get
            Return A3P
        End Get
        Set(ByVal Value As String)
            A3P = Value
        End Set
    End Property
    Public Property NonA3Price() As String
        Get
            Return NonA3P
        End Get
        Set(ByVal Value As String)
            NonA3P = Value
        End Set
    End Property
    Public Property ConnectTime() As String
        Get
            Return ConnTime
        End Get
        Set(ByVal Value As String)
            ConnTime = Value
        End Set
    End Property
    ''' <summary>
    ''' LineReceived is raised from the receive callback on an I/O thread, not on the thread that
    ''' created this object, so handlers that touch UI or shared state have to marshal or lock
    ''' accordingly.
    ''' </summary>
    Public Event LineReceived(ByVal sender As MyTcpClientConnection, ByVal Data As String)
    Public Event LineSend(ByVal sender As MyTcpClientConnection, ByVal Data As String)
    ''' <summary>
    ''' DisConn carries only a readable message, which starts with the current time in the send and
    ''' receive paths; handlers get no reference to the connection itself.
    ''' </summary>
    Public Event DisConn(ByVal Data As String)

    ''' <summary>
    ''' Starts an asynchronous send with no completion callback, so only errors raised while
    ''' starting the send are caught here. Any exception that escapes the inner handlers is
    ''' swallowed by the outer Try, and the caller never sees a failure.
    ''' </summary>
    Public Sub SendData(ByVal Data As String, ByVal SendMode As Integer)
        Try

            ' Resetting the counter here makes outgoing traffic count as activity for CheckState.
            iCheckFlag = 0
            Select Case iRecMode
                Case 0
                    Try
                        sendBuffer = Encoding.UTF8.GetBytes(Data)
                        mobjSocket.BeginSend(sendBuffer, 0, sendBuffer.Length, System.Net.Sockets.SocketFlags.None, Nothing, Nothing)

                    Catch ex As Exception
                        ' Unlike modes 1 and 2, this path calls UnLoadSocket without removing the
                        ' ClientList entry. If reading RemoteEndPoint throws while the message is
                        ' built, the outer Catch skips UnLoadSocket as well.
                        RaiseEvent DisConn(Now & " SendData  來自 " + mobjSocket.RemoteEndPoint.ToString + " 的連線已中斷 " & ex.Message)
                        UnLoadSocket()
                    End Try
                Case 1
                    Try
                        ' Uses Encoding.Default, the same encoding StreamReceiver3 decodes with,
                        ' so both directions of a mode-1 connection match.
                        sendBuffer = Encoding.Default.GetBytes(Data)
                        mobjSocket.BeginSend(sendBuffer, 0, sendBuffer.Length, System.Net.Sockets.SocketFlags.None, Nothing, Nothing)

                    Catch ex As Exception
                        RaiseEvent DisConn(Now & " SendData  來自 " + mobjSocket.RemoteEndPoint.ToString + " 的連線已中斷 " & ex.Message)
                        Try
                            ClientList.Remove(mobjSocket.RemoteEndPoint.ToString)
                            UnLoadSocket()
                        Catch ex2 As Exception
                        End Try
                    End Try
                Case 2
                    Try
                        ' ASCII encoding turns every character above 127 into '?'.
                        sendBuffer = Encoding.ASCII.GetBytes(Data)
                        mobjSocket.BeginSend(sendBuffer, 0, sendBuffer.Length, System.Net.Sockets.SocketFlags.None, Nothing, Nothing)
                    Catch ex As Exception
                        RaiseEvent DisConn(Now & " SendData  來自 " + mobjSocket.RemoteEndPoint.ToString + " 的連線已中斷 " & ex.Message)
                        Try
                            ClientList.Remove(mobjSocket.RemoteEndPoint.ToString)
                            UnLoadSocket()
                        Catch ex2 As Exception
                        End Try
                    End Try
            End Select

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Receive callback for mode 0. Because it re-arms itself only after decoding and raising the
    ''' event, at most one receive is outstanding at a time, and readBuffer is not refilled while it
    ''' is being decoded.
    ''' </summary>
    Private Sub StreamReceiver(ByVal ar As System.IAsyncResult)
        iCheckFlag = 0
        Try

            ' Zero bytes means the remote side closed the connection in an orderly way. The loop
            ' then stops without arming another receive, and the connection leaves ClientList and
            ' closes its socket.
            Dim intCount As Int32 = mobjSocket.EndReceive(ar)
            If intCount < 1 Then
                RaiseEvent DisConn(Now & " Client 來自 " + mobjSocket.RemoteEndPoint.ToString + " 的連線已中斷")
                ClientList.Remove(mobjSocket.RemoteEndPoint.ToString)
                UnLoadSocket()
                Exit Sub
            End If
            ' Decoding covers only the first intCount bytes, because the rest of readBuffer still
            ' holds bytes from earlier reads. A UTF-8 character split across two reads decodes as
            ' replacement characters in each piece.
            Dim Data As String = Encoding.UTF8.GetString(readBuffer, 0, intCount)
            ' Handlers run synchronously on this callback thread, and the next BeginReceive waits
            ' until they return, so a slow handler stalls reading.
            RaiseEvent LineReceived(Me, Data)
            TimeDisConn = 0
            mobjSocket.BeginReceive(readBuffer, 0, READ_BUFFER_SIZE, System.Net.Sockets.SocketFlags.None, New System.AsyncCallback(AddressOf StreamReceiver), Nothing)
        Catch ex As Exception
            Try
                ' The socket may already be closed here, and then reading RemoteEndPoint throws.
                ' The separate Try lets the removal and close below still run.
                RaiseEvent DisConn(Now & " StreamReceiver  來自 " + mobjSocket.RemoteEndPoint.ToString + " 的連線已中斷 " & ex.Message)
            Catch ex1 As Exception

            End Try
            Try
                ' If reading RemoteEndPoint throws here, UnLoadSocket is skipped as well, because
                ' both calls share this Try.
                ClientList.Remove(mobjSocket.RemoteEndPoint.ToString)
                UnLoadSocket()
            Catch ex2 As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Same receive cycle as StreamReceiver, used for mode 2, decoding with ASCII so that bytes
    ''' above 127 become '?'.
    ''' </summary>
    Private Sub StreamReceiver2(ByVal ar As System.IAsyncResult)
        iCheckFlag = 0

        Try

            Dim intCount As Int32 = mobjSocket.EndReceive(ar)
            If intCount < 1 Then
                RaiseEvent DisConn(Now & " Client 來自 " + mobjSocket.RemoteEndPoint.ToString + " 的連線已中斷")
                ' The removal has its own Try here, so UnLoadSocket still runs when the endpoint
                ' can no longer be read.
                Try
                    ClientList.Remove(mobjSocket.RemoteEndPoint.ToString)
                Catch ex As Exception

                End Try
                UnLoadSocket()
                Exit Sub
            End If
            Dim Data As String = Encoding.ASCII.GetString(readBuffer, 0, intCount)
            RaiseEvent LineReceived(Me, Data)
            TimeDisConn = 0
            mobjSocket.BeginReceive(readBuffer, 0, READ_BUFFER_SIZE, System.Net.Sockets.SocketFlags.None, New System.AsyncCallback(AddressOf StreamReceiver2), Nothing)
        Catch ex As Exception
            Try
                RaiseEvent DisConn(Now & " StreamReceiver2  來自 " + mobjSocket.RemoteEndPoint.ToString + " 的連線已中斷 " & ex.Message)
            Catch ex1 As Exception

            End Try
            Try
                ClientList.Remove(mobjSocket.RemoteEndPoint.ToString)
                UnLoadSocket()
            Catch ex2 As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Same receive cycle, used for mode 1, decoding with Encoding.Default to match what SendData
    ''' writes in that mode.
    ''' </summary>
    Private Sub StreamReceiver3(ByVal ar As System.IAsyncResult)
        iCheckFlag = 0

        Try


            Dim intCount As Int32 = mobjSocket.EndReceive(ar)
            If intCount < 1 Then
                RaiseEvent DisConn(Now & " Client 來自 " + mobjSocket.RemoteEndPoint.ToString + " 的連線已中斷")
                Try
                    ClientList.Remove(mobjSocket.RemoteEndPoint.ToString)
                Catch ex As Exception

                End Try
                UnLoadSocket()
                Exit Sub
            End If
            Dim Data As String = Encoding.Default.GetString(readBuffer, 0, intCount)
            RaiseEvent LineReceived(Me, Data)
            TimeDisConn = 0
            mobjSocket.BeginReceive(readBuffer, 0, READ_BUFFER_SIZE, System.Net.Sockets.SocketFlags.None, New System.AsyncCallback(AddressOf StreamReceiver3), Nothing)
        Catch ex As Exception
            ' The event, the removal and the close share one Try here. If building the message
            ' throws because the endpoint cannot be read, this path leaves the connection in
            ' ClientList and does not close the socket.
            Try
                RaiseEvent DisConn(Now & " StreamReceiver3  來自 " + mobjSocket.RemoteEndPoint.ToString + " 的連線已中斷 " & ex.Message)
                ClientList.Remove(mobjSocket.RemoteEndPoint.ToString)
                UnLoadSocket()
            Catch ex2 As Exception
            End Try
        End Try


    End Sub

    ''' <summary>
    ''' Can run several times for one connection. Clearing the flag ends CheckState after its
    ''' current sleep. Closing the socket completes any pending receive, so that callback's
    ''' EndReceive throws and its catch path raises DisConn and removes the ClientList entry. This
    ''' method never touches ClientList itself.
    ''' </summary>
    Public Sub UnLoadSocket()

        CheckStateService = False
        If mobjSocket IsNot Nothing Then
            Try
                ' Close errors are ignored, so repeated calls from the different teardown paths do
                ' not throw.
                mobjSocket.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Marks the instance as disposed and, the first time, calls UnLoadSocket to close the socket and
    ''' end the check thread.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' When disposing is False, nothing is released, yet the instance is still marked disposed
        ' below.
        If Me.disposed = False Then
            If disposing Then
                UnLoadSocket()
            End If
        End If
        Me.disposed = True
    End Sub
End Class
