Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Binds a UDP socket on every IPv4 interface at the given port. It keeps one receive running on a
''' single reused SocketAsyncEventArgs and raises OnRecvMsg for each non-empty datagram.
''' </summary>
Public Class RecvUdpSocket
    Implements IDisposable

    ''' <summary>
    ''' Each receive fills at most these 50 bytes of the shared buffer.
    ''' </summary>
    Private Const size As Integer = 50

    ''' <summary>
    ''' This is public so UdpServer can hand the bound socket to SendUdpSocket, which lets both
    ''' directions share one local port.
    ''' </summary>
    Public socket As Socket
    Private socketArgs As SocketAsyncEventArgs
    Private IP As IPEndPoint
    Private buffer As Byte()

    ''' <summary>
    ''' The sender is the socket. e.Buffer holds the data and e.BytesTransferred gives its length.
    ''' The same args and buffer are reused by the next receive, which starts only after handlers
    ''' return, so handlers must read or copy the bytes before returning.
    ''' </summary>
    Public Event OnRecvMsg As EventHandler(Of SocketAsyncEventArgs)

    Public Sub New(port As Integer)
        buffer = New Byte(size - 1) {}

        socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        IP = New IPEndPoint(IPAddress.Any, port)
        socket.Bind(IP)
        ' ReceiveFromAsync needs RemoteEndPoint set. After each completion it holds the address
        ' the datagram came from.
        socketArgs = New SocketAsyncEventArgs() With {
            .RemoteEndPoint = IP
        }
        AddHandler socketArgs.Completed, AddressOf recvSocketArgs_Completed
        ' The buffer is attached once and reused for every receive.
        socketArgs.SetBuffer(buffer, 0, size)
    End Sub

    ''' <summary>
    ''' ReceiveFromAsync returns False when it finishes at once. In that case Completed is not
    ''' raised, so the result is processed here directly.
    ''' </summary>
    Public Sub StartRecv()
        If Not socket.ReceiveFromAsync(socketArgs) Then
            ' 同步接收时处理接收完成事件
            procReceived(socketArgs)
        End If
    End Sub

    ''' <summary>
    ''' This handles receives that finish later, on a thread-pool thread.
    ''' </summary>
    Private Sub recvSocketArgs_Completed(sender As Object, e As SocketAsyncEventArgs)
        Select Case e.LastOperation
            Case SocketAsyncOperation.ReceiveFrom
                ' 异步接收时处理接收完成事件
                procReceived(e)
            Case Else
                ' The exception is thrown on the completion thread, not to the caller of
                ' StartRecv.
                Throw New ArgumentException("The last operation completed on the socket was not a receive")
        End Select
    End Sub

    ''' <summary>
    ''' An empty datagram or a failed receive raises no event, but the loop still re-arms the
    ''' receive below.
    ''' </summary>
    Private Sub procReceived(e As SocketAsyncEventArgs)
        ' 检查错误
        If e.BytesTransferred > 0 AndAlso e.SocketError = SocketError.Success Then
            RaiseEvent OnRecvMsg(socket, e)
        End If

        ' 继续接收，关闭套接字所中止的接收除外
        If e.SocketError <> SocketError.OperationAborted Then StartRecv()
    End Sub

    ''' <summary>
    ''' This closes the socket. When the receiver was built by UdpServer, that socket is shared with
    ''' the sender.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' 释放托管状态
                socketArgs.Dispose()
                socketArgs = Nothing

                If socket IsNot Nothing Then
                    socket.Close()
                    socket.Dispose()
                    socket = Nothing
                End If
            End If
        End If
        disposedValue = True
    End Sub

    Private disposedValue As Boolean ' 检测冗余的调用

    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入以上 Dispose(disposing As Boolean) 中。
        Dispose(True)
    End Sub
End Class

''' <summary>
''' Sends datagrams on a socket it is given. It draws SocketAsyncEventArgs from a pool, puts each
''' one back after completion, and raises OnSendMsg for successful sends.
''' </summary>
Public Class SendUdpSocket
    Implements IDisposable

    Private socketArgsPool As SocketAsyncEventArgsPool
    Private socket As Socket
    ''' <summary>
    ''' Holds whichever args was created or popped last.
    ''' </summary>
    Private socketArgs As SocketAsyncEventArgs
    Private maxCnt As Integer

    Public Event OnSendMsg As EventHandler(Of SocketAsyncEventArgs)

    ''' <summary>
    ''' Only sizes the pool. Init must run before Send; otherwise Pop meets an empty stack and
    ''' throws InvalidOperationException.
    ''' </summary>
    Public Sub New(socket As Socket, maxCnt As Integer)
        Me.socket = socket
        Me.maxCnt = maxCnt
        socketArgsPool = New SocketAsyncEventArgsPool(maxCnt)
    End Sub

    ''' <summary>
    ''' Creates maxCnt args, each wired to socketArgs_Completed. This caps sends in flight at
    ''' maxCnt, since a further Send pops from an empty pool and throws. Calling Init again adds
    ''' another maxCnt.
    ''' </summary>
    Public Sub Init()
        For i As Integer = 0 To maxCnt - 1
            socketArgs = New SocketAsyncEventArgs()
            AddHandler socketArgs.Completed, AddressOf socketArgs_Completed
            socketArgsPool.Push(socketArgs)
        Next
    End Sub

    ''' <summary>
    ''' Sends whatever buffer the popped args already carries from earlier use.
    ''' </summary>
    Public Sub Send(IP As IPEndPoint)
        socketArgs = socketArgsPool.Pop()
        socketArgs.RemoteEndPoint = IP
        If socketArgs.RemoteEndPoint IsNot Nothing Then
            ' A send that finishes at once raises no Completed, so it is processed here to raise
            ' the event and return the args to the pool.
            If Not socket.SendToAsync(socketArgs) Then
                ProcSent(socketArgs)
            End If
        End If
    End Sub

    Public Sub Send(content As Byte(), IP As IPEndPoint)
        socketArgs = socketArgsPool.Pop()
        socketArgs.RemoteEndPoint = IP
        ' The args keeps a reference to content, so the caller must leave the array unchanged
        ' until the send completes.
        socketArgs.SetBuffer(content, 0, content.Length)
        If socketArgs.RemoteEndPoint IsNot Nothing Then
            If Not socket.SendToAsync(socketArgs) Then
                ProcSent(socketArgs)
            End If
        End If
    End Sub

    Private Sub socketArgs_Completed(sender As Object, e As SocketAsyncEventArgs)
        Select Case e.LastOperation
            Case SocketAsyncOperation.SendTo
                ProcSent(e)
            Case Else
                Throw New ArgumentException("The last operation completed on the socket was not a send")
        End Select
    End Sub

    ''' <summary>
    ''' The event is raised before the args goes back to the pool, so handlers can read e safely.
    ''' Once it is pushed, e may be reused by another Send.
    ''' </summary>
    Private Sub ProcSent(e As SocketAsyncEventArgs)
        If e.BytesTransferred > 0 AndAlso e.SocketError = SocketError.Success Then
            RaiseEvent OnSendMsg(socket, e)
        End If
        socketArgsPool.Push(e)
    End Sub

    ''' <summary>
    ''' Only args currently in the pool are disposed here; ones still sending are not.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' 释放托管状态
                While socketArgsPool.Count > 0
                    socketArgsPool.Pop().Dispose()
                End While
                socketArgsPool = Nothing
                socketArgs.Dispose()
                socketArgs = Nothing
                ' This is the socket the receiver bound when built by UdpServer, so closing it
                ' also ends receiving.
                If socket IsNot Nothing Then
                    socket.Close()
                    socket.Dispose()
                    socket = Nothing
                End If
            End If
        End If
        disposedValue = True
    End Sub

    Private disposedValue As Boolean ' 检测冗余的调用

    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入以上 Dispose(disposing As Boolean) 中。
        Dispose(True)
    End Sub
End Class

''' <summary>
''' A Stack of SocketAsyncEventArgs guarded by a lock, so sends completing on several threads can
''' push and pop safely.
''' </summary>
Friend Class SocketAsyncEventArgsPool
    Private m_pool As Stack(Of SocketAsyncEventArgs)

    Public Sub New(capacity As Integer)
        m_pool = New Stack(Of SocketAsyncEventArgs)(capacity)
    End Sub

    ''' <summary>
    ''' A Nothing item is refused before the lock is taken.
    ''' </summary>
    Public Sub Push(item As SocketAsyncEventArgs)
        If item Is Nothing Then
            Throw New ArgumentNullException("SocketAsyncEventArgsPool不能为空")
        End If
        SyncLock m_pool
            m_pool.Push(item)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Popping an empty pool throws InvalidOperationException from Stack.
    ''' </summary>
    Public Function Pop() As SocketAsyncEventArgs
        Dim item As SocketAsyncEventArgs
        SyncLock m_pool
            item = m_pool.Pop()
        End SyncLock

        Return item
    End Function
    ''' <summary>
    ''' Read without the lock, so the value is only a snapshot.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return m_pool.Count
        End Get
    End Property

End Class

''' <summary>
''' Pairs a receiver and a sender over one bound UDP socket and forwards both events to its own
''' subscribers.
''' </summary>
Public Class UdpServer
    Implements IDisposable

    Private serverPort As Integer
    Private maxCnt As Integer
    ''' <summary>
    ''' WithEvents lets the Handles clauses below subscribe to the inner events.
    ''' </summary>
    Private WithEvents recvUdp As RecvUdpSocket
    Private WithEvents sendUdp As SendUdpSocket

    Private isStartSend As Boolean
    Public Event OnRecvMsg As EventHandler(Of SocketAsyncEventArgs)
    Public Event OnSendMsg As EventHandler(Of SocketAsyncEventArgs)

    ''' <summary>
    ''' The port is bound and the send pool filled here, but nothing is received until Start is
    ''' called.
    ''' </summary>
    Public Sub New(port As Integer, maxValue As Integer)
        serverPort = port
        maxCnt = maxValue
        isStartSend = False

        recvUdp = New RecvUdpSocket(port)
        sendUdp = New SendUdpSocket(recvUdp.socket, maxValue)
        sendUdp.Init()
    End Sub

    Public Sub Start()
        recvUdp.StartRecv()
    End Sub

    Public Sub Send(content As Byte(), IP As IPEndPoint)
        sendUdp.Send(content, IP)
    End Sub

    Private Sub recvUdp_OnRecvMsg(sender As Object, e As SocketAsyncEventArgs) Handles recvUdp.OnRecvMsg
        RaiseEvent OnRecvMsg(sender, e)
    End Sub

    Private Sub sendUdp_OnSendMsg(sender As Object, e As SocketAsyncEventArgs) Handles sendUdp.OnSendMsg
        RaiseEvent OnSendMsg(sender, e)
    End Sub

    ''' <summary>
    ''' Runs a 16-bit reflected CRC over all but the last two bytes and compares it with those two
    ''' bytes, low byte first. wCrc is the low half and wCrc2 the high half; the register starts at
    ''' FFFF and uses polynomial A001, as in Modbus RTU. For {FF, FF} the loop does not run and the
    ''' result is True. Arrays shorter than two bytes fail when indexing.
    ''' </summary>
    Public Function IsCRC16(d As Byte()) As Boolean
        Dim wCrc As Byte = &HFF
        Dim wCrc2 As Byte = &HFF
        Dim wPoly As Byte = &H1
        Dim wPoly2 As Byte = &HA0
        Dim shift_out As Byte
        Dim c As Integer = d.Count
        For i As Integer = 0 To c - 3
            wCrc = wCrc Xor d(i)
            ' Each of the eight steps shifts the 16-bit register right by one. Bit 0 of the high
            ' byte moves into bit 7 of the low byte, and A001 is XORed in when the bit shifted out
            ' was 1.
            For y As Integer = 0 To 8 - 1
                shift_out = wCrc2
                Dim wCrcOld As Byte = wCrc
                wCrc2 = wCrc2 \ 2
                wCrc = wCrc \ 2
                If (shift_out And &H1) = &H1 Then
                    wCrc = wCrc Or &H80
                End If
                If (wCrcOld And &H1) = &H1 Then
                    wCrc2 = wCrc2 Xor wPoly2
                    wCrc = wCrc Xor wPoly
                End If
            Next
        Next

        Return ((wCrc = d(c - 2)) And (wCrc2 = d(c - 1)))
    End Function

    ''' <summary>
    ''' Decodes every byte of the array and then strips NUL characters. For example, a 50-byte
    ''' buffer holding "OK" followed by 48 zero bytes gives "OK". Bytes above 127 decode as "?".
    ''' </summary>
    Public Function getASCIIString(recvBuffer As Byte()) As String
        Return System.Text.Encoding.ASCII.GetString(recvBuffer).Replace(ChrW(0), "")
    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The sender is disposed first and closes the shared socket, which ends the pending
        ' receive with OperationAborted before the receiver cleans up.
        If Not disposedValue Then
            If disposing Then
                ' 释放托管状态
                sendUdp.Dispose()
                recvUdp.Dispose()
                recvUdp = Nothing
                sendUdp = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    Private disposedValue As Boolean ' 检测冗余的调用

    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入以上 Dispose(disposing As Boolean) 中。
        Dispose(True)
    End Sub


End Class
