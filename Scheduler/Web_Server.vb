' Holds per-connection request state: the socket or SSL stream, a receive buffer, headers, posted
' data and its boundary, the signed-in user's name and rights, and bookmarks. StateObject also
' carries a thread-safe frame queue. One thread adds frames with QueueMyHSWebSocketData, and
' another takes them with ReadMyHSWebSocketData, waiting briefly when the queue is empty.
Imports HomeSeerAPI

Public Class Web_Server

    Public Const BufferSize As Integer = 8192
End Class
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class StateObject
    Public returnErrorCode As String = ""
    Public htmlpage As String = ""
    Public Link As String = ""
    Public MYHSClientID As Integer
    Public workSocket As System.Net.Sockets.Socket = Nothing
    Public _tcpclientssl As System.Net.Sockets.TcpClient = Nothing
    Public _SSLStream As System.Net.Security.SslStream
    Public _IsSSL As Boolean
    Public _BytesBuffered As Integer
    ''' <summary>
    ''' In VB the size given here is an upper bound, so buffer holds BufferSize + 1 bytes, which is
    ''' 8193.
    ''' </summary>
    Public buffer(Web_Server.BufferSize) As Byte ' Server buffer.
    Public bytesRead As Integer
    Public index As Integer
    Public disconnect As Integer
    Public remoteip As String = ""
    Public content_type As String = ""
    Public redirect As String = ""          'temp redirection used to redirect a request to a different page
    Public end_processing As Boolean        'a flag used to indicate processing should stop when code returns

    Public hdrs As New Collection
    Public post_data As New Text.StringBuilder
    ''' <summary>
    ''' An upper bound of -1 makes post_array an empty array rather than Nothing.
    ''' </summary>
    Public post_array(-1) As Byte
    Public post_array_length As Integer
    Public post_len As Integer
    Public boundary As String = ""
    Public tPair() As Pair
    Public lPairs As Integer
    Public DevBookmark As Integer
    Public EvBookmark As Integer
    Public UserName As String = ""
    Public UserRights As Integer = -1

    Public IsWebSocketTerminal As Boolean = False
    Private ReadOnly _myhsWebSocketQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Byte())
    Private ReadOnly _myhsWebSocketSignal As New System.Threading.AutoResetEvent(False)

    ''' <summary>
    ''' Push WebSocket data from the request thread into the binary queue.
    ''' </summary>
    Public Sub QueueMyHSWebSocketData(data As Byte())
        ' Null or empty frames are dropped, so Nothing from ReadMyHSWebSocketData always means no
        ' frame was available.
        If data Is Nothing OrElse data.Length = 0 Then Return
        _myhsWebSocketQueue.Enqueue(data)
        ' The signal is set after the enqueue, so a waiting reader finds the frame when it wakes.
        _myhsWebSocketSignal.Set()
    End Sub

    ''' <summary>
    ''' Pop one WebSocket frame from the queue, waiting up to waitMs milliseconds.
    ''' </summary>
    Public Function ReadMyHSWebSocketData(waitMs As Integer) As Byte()
        Dim frame As Byte() = Nothing
        ' A queued frame is returned at once without touching the event. The event resets after a
        ' single wake, so several frames queued under one signal are still read by later calls
        ' through this immediate dequeue.
        If _myhsWebSocketQueue.TryDequeue(frame) Then Return frame
        If waitMs > 0 Then
            ' The wait happens only once: a timeout, or a frame taken by another reader, returns
            ' Nothing. With waitMs zero or less the call never blocks.
            _myhsWebSocketSignal.WaitOne(waitMs)
            If _myhsWebSocketQueue.TryDequeue(frame) Then Return frame
        End If
        Return Nothing
    End Function
    Public PreIndex As Integer = -1
    Public TotalBytes As Integer

    'for debugging only
    Public file_index As Integer
    Public Shared file_index_counter As Integer
    Public Sub New()
        ' Each instance takes the next shared number and deletes any leftover temp file named post
        ' plus that number. File errors are swallowed so that construction still succeeds.
        Try
            file_index_counter = file_index_counter + 1
            file_index = file_index_counter
            If IO.File.Exists(FixPath(gExePath & "\temp\" & "post" & file_index.ToString)) Then
                IO.File.Delete(FixPath(gExePath & "\temp\" & "post" & file_index.ToString))
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
