Imports System.IO
Imports System.Xml
Imports System.Web.HttpUtility

''' <summary>
''' Hosts two servers at once: an HTTP server, and a command listener on loopback port 8777 that can
''' query, reconfigure, start or stop it. Worker threads and socket callbacks share the fields
''' below. Any UI update goes through Me.Invoke with DispReceiveData, after the text to show has
''' been put in DispDataBuf.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Signature used with Me.Invoke so that DispReceiveData runs on the UI thread, whichever
    ''' worker or callback thread asks for it.
    ''' </summary>
    Private Delegate Sub AsyncServerDelegate()

#Region " Windows フォーム デザイナで生成されたコード "

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化処理を追加します。

    End Sub

#End Region

    '全域宣告
    Private MREventAccept As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Runs Accept. Created by OnSStart and aborted by OnSStop.
    ''' </summary>
    Private AcceptThread As Threading.Thread
    ''' <summary>
    ''' Resized in OnSStart to ThreadNumber + 1 slots, and slot i holds receive thread i. Receive
    ''' finds its own event by looking up its thread's index in this array, so the indexes must stay
    ''' aligned with MREventReceiveList.
    ''' </summary>
    Private ReceiveThread(0) As Threading.Thread
    ''' <summary>
    ''' Open client sockets, in accept order. Created afresh on each Accept call. The entry at index
    ''' i belongs with slot i + 1 of Thread_ClientAccesses and Time_ClientAccesses.
    ''' </summary>
    Private ClientAccesses As ArrayList
    ''' <summary>
    ''' The most recently accepted socket. CallbackAccept publishes it here and the chosen receive
    ''' thread copies it. WaitFlg and MREventUser keep the next accept from overwriting it before
    ''' that copy is made.
    ''' </summary>
    Private FSocketHandler As Net.Sockets.Socket
    ''' <summary>
    ''' One ManualResetEvent per receive thread, in the same order as ReceiveThread. CallbackAccept
    ''' sets the target thread's event.
    ''' </summary>
    Private MREventReceiveList As ArrayList
    ''' <summary>
    ''' Set by Receive once it has copied FSocketHandler. This releases a CallbackAccept that found
    ''' WaitFlg.Flg still 1.
    ''' </summary>
    Private MREventUser As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Flg is 1 from the moment CallbackAccept claims FSocketHandler until a receive thread has
    ''' picked the socket up, and 0 otherwise.
    ''' </summary>
    Private WaitFlg As New WaitFlgObject
    ''' <summary>
    ''' Incremented on every accepted connection. Its modulo result is later replaced by the
    ''' least-loaded thread choice.
    ''' </summary>
    Private AcceptCount As Integer = 0
    Private ThreadNumber As Integer
    ''' <summary>
    ''' Number of open connections currently assigned to each receive thread. It drives the
    ''' least-loaded choice in CallbackAccept and is decremented when a connection closes.
    ''' </summary>
    Private ThreadUserCount(0) As Integer
    ''' <summary>
    ''' One-based: slot n holds the receive-thread index for ClientAccesses(n - 1), and slot 0 is
    ''' never used.
    ''' </summary>
    Private Thread_ClientAccesses(0) As Integer
    ''' <summary>
    ''' One-based like Thread_ClientAccesses: the last activity time of ClientAccesses(n - 1).
    ''' Timer1_Tick compares it with ParamTimeOut.
    ''' </summary>
    Private Time_ClientAccesses(0) As DateTime
    Private XMLFileName As String = "config.xml"
    ''' <summary>
    ''' Text for the next DispReceiveData call. Every writer sets it immediately before Me.Invoke.
    ''' </summary>
    Private DispDataBuf As String
    Private PortNumber As Integer
    Private ServiceDir As String
    Private CRLF As String = vbCrLf
    ''' <summary>
    ''' Set only by the menu exit items. While it is False, closing the form hides it to the tray
    ''' instead of shutting down.
    ''' </summary>
    Private CloseFlg As Boolean = False
    ''' <summary>
    ''' Per-request flag saying the connection should close after the response. GetSendData resets
    ''' it, GetSendData or WebAppExec sets it, and Send copies it into the BeginSend state.
    ''' </summary>
    Private ConCloseFlg As Boolean = False
    ''' <summary>
    ''' Named mutex used to detect a second running instance.
    ''' </summary>
    Private Mut As Threading.Mutex
    'マネージャー---
    Private ListenThread As Threading.Thread
    ''' <summary>
    ''' The most recent manager connection. OnManagerStop closes it.
    ''' </summary>
    Private TcpCli As Net.Sockets.TcpClient
    Private Tlistener As Net.Sockets.TcpListener
    ''' <summary>
    ''' When False, ListenerStart leaves its loop after its next accept.
    ''' </summary>
    Private [Continue] As Boolean
    ''' <summary>
    ''' Port for the manager listener, which binds to the loopback address only.
    ''' </summary>
    Private ConPortNumber As Integer = 8777
    ''' <summary>
    ''' 0 means stopped and 1 means started. Accept sets it to 1 even when binding fails, so the
    ''' stop and close paths still call OnSStop.
    ''' </summary>
    Private ServerStatus As Integer
    Private SocketListener As Net.Sockets.Socket
    '---Keep-Alive用
    Private AcceptStartCount As Integer = 0
    ''' <summary>
    ''' Idle seconds allowed before Timer1_Tick closes a keep-alive connection.
    ''' </summary>
    Private ParamTimeOut As Integer
    ''' <summary>
    ''' Set-Cookie value built up during one request. It is cleared at the start of each request.
    ''' </summary>
    Private GCookie_Header As String
    ''' <summary>
    ''' Query string after "?" in the request path, searched by UrlRequest.
    ''' </summary>
    Private GURLString As String
    ''' <summary>
    ''' Whole raw request plus a trailing CRLF, searched by FormRequest. It is cleared once the
    ''' response bytes are built.
    ''' </summary>
    Private GRecBuff As String

    ''' <summary>
    ''' Try the named mutex without waiting. If another process holds it, show a message and exit;
    ''' otherwise start the manager listener. The tray menu is attached in both cases.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '二重起動チェック
        Mut = New System.Threading.Mutex(False, "web_server")

        ' A timeout of 0 makes WaitOne return at once: False means another instance owns
        ' "web_server".
        If Mut.WaitOne(0, False) = False Then
            'すでに起動している
            MessageBox.Show("Webサーバーはすでに起動しています", "Webサーバー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Application.Exit()
        Else
            'マネージャー起動
            OnManagerStart()
        End If

        ' Only MenuItem3 goes on the tray icon's context menu.
        ContextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {MenuItem3})
        '通知アイコンにメニュー設定
        NotifyIcon1.ContextMenu = ContextMenu1
    End Sub

    ''' <summary>
    ''' A plain close cancels itself and hides the form. Only a close started from the menu
    ''' (CloseFlg True) stops the HTTP server, the manager and the mutex.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If CloseFlg = False Then
            MessageBox.Show("タスクトレイに格納されます。" & vbCrLf & "Webサーバーを終了するには「ファイル」メニューの「Webサーバーの終了」を選択してください。", "Webサーバー", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Cancelling keeps the process and its listeners running in the tray.
            e.Cancel = True
            Hide()
        Else
            'サーバー停止
            If ServerStatus = 1 Then
                ' OnSStop aborts AcceptThread, which exists only after a start, hence the status
                ' check.
                OnSStop()
            End If
            '
            'マネージャー終了
            OnManagerStop()
            'Mutexの解放
            Mut.Close()
        End If
    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        OnSStart()
        btnStart.Enabled = False
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        OnSStop()
        btnStop.Enabled = False
    End Sub

    ''' <summary>
    ''' Takes the thread count, idle timeout and timer interval from the text boxes (Val gives 0 for
    ''' non-numeric text). It then creates one event and one receive thread per worker, reads the
    ''' port and folder from config.xml, and finally starts the accept thread.
    ''' </summary>
    Private Sub OnSStart()
        Dim i As Integer

        'スレッド数を取得
        ThreadNumber = Val(txtThread.Text)
        'コンセント有りのConnection: Keep-Aliveに対応する為 ※keep-aliveに対応するには中断しない
        ParamTimeOut = Val(txtTime.Text)
        '
        Timer1.Interval = Val(txtInterval.Text) * 1000
        'スレッド数だけスレッドのループに入る(スレッドごとにイベントを持つ)
        MREventReceiveList = New ArrayList
        ' Each event is added before its thread starts, so Receive can look it up by its own index
        ' straight away.
        For i = 0 To ThreadNumber - 1
            MREventReceiveList.Add(New Threading.ManualResetEvent(False))
            ' Leaves one spare slot at the end. Receive relies only on Array.IndexOf finding its
            ' own thread.
            ReDim Preserve ReceiveThread(i + 1)
            '
            ReDim Preserve ThreadUserCount(i + 1)
            ThreadUserCount(i) = 0
            ' The slot is filled before Start, so the new thread finds itself in ReceiveThread.
            ReceiveThread(i) = New Threading.Thread(New Threading.ThreadStart(AddressOf Receive))
            ReceiveThread(i).Start()
        Next i
        'XMLからポート番号を取得
        PortNumber = GetXmlValue("portnumber")
        'XMLからサービスディレクトリ(www)を取得
        ServiceDir = GetXmlValue("dir")
        '
        txtThread.Enabled = False
        txtTime.Enabled = False
        txtInterval.Enabled = False
        btnStart.Enabled = False
        'Keep-Alive Start
        Timer1.Enabled = True
        '停止有効化
        btnStop.Enabled = True
        'Acceptスレッドスタート
        AcceptThread = New Threading.Thread(New Threading.ThreadStart(AddressOf Accept))
        ' Started last because Accept reads PortNumber and ServiceDir.
        AcceptThread.Start()

    End Sub

    ''' <summary>
    ''' Aborts the accept thread and every receive thread, clears the sample links and marks the
    ''' server stopped. SocketListener stays bound, so the next OnSStart reuses it.
    ''' </summary>
    Private Sub OnSStop()
        Dim i As Integer
        '処理中断   
        AcceptThread.Abort()
        '
        For i = 0 To ThreadNumber - 1
            ReceiveThread(i).Abort()
        Next i

        ' With the links cleared, the sample link handlers no longer open stale URLs.
        LinkLabel1.Links.Clear()
        LinkLabel2.Links.Clear()
        ServerStatus = 0

        txtThread.Enabled = True
        txtTime.Enabled = True
        txtInterval.Enabled = True
        btnStart.Enabled = True
        'Keep-Alive Stop
        Timer1.Enabled = False

    End Sub
    'AcceptMain--------------------------------------------
    Private Sub Accept()
        ' Resolves the local host name and binds the listener on the first start only. It then
        ' reports the port and folder, and loops forever with exactly one BeginAccept outstanding,
        ' blocking on MREventAccept until CallbackAccept signals it.
        Dim ipAddress As System.Net.IPAddress
        Dim ipHostInfo As System.Net.IPHostEntry
        Dim ipEndLocal As System.Net.IPEndPoint
        Dim strLocal As String = System.Net.Dns.GetHostName
        ipHostInfo = System.Net.Dns.Resolve(strLocal)
        ' The listener binds only to the first address the host name resolves to.
        ipAddress = ipHostInfo.AddressList(0)
        '
        ipEndLocal = New System.Net.IPEndPoint(ipAddress, PortNumber)
        'Keep-Alive用
        ClientAccesses = New ArrayList
        ' Counts every start, so the bind below happens just once per process.
        AcceptStartCount += 1
        If (AcceptStartCount = 1) Then
            'SocketListenerインスタンスの生成と、バインド
            SocketListener = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
            Try
                SocketListener.Bind(ipEndLocal)
                'クライアントの接続を待機
                SocketListener.Listen(100)
            Catch ex As Exception
                ' A bind or listen failure is shown in the log and in a message box, and Accept
                ' returns without accepting anything.
                DispDataBuf = ex.ToString & CRLF
                '画面表示
                Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))

                ServerStatus = 1
                LinkLabel1.Links.Clear()
                LinkLabel2.Links.Clear()
                MessageBox.Show("指定されたポート[ " & PortNumber & " ]を使用できませんでした。" & vbCrLf & "「ファイル」メニューの「Webサーバーの終了」を選択してWebサーバーをシャットダウンし、再起動してください。", "Webサーバー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End Try
        End If
        'バインド終了
        '画面表示
        DispDataBuf = "ポート番号:" & PortNumber & CRLF & "Webフォルダ:" & ServiceDir & CRLF & "で起動しました。" & CRLF
        Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))

        ' The first 18 and 26 characters of the label texts become links. Their LinkData holds the
        ' URL that the LinkClicked handlers open.
        LinkLabel1.Links.Add(0, 18, "http://" & strLocal & ":" & PortNumber & "/webapp.shtml")
        LinkLabel2.Links.Add(0, 26, "http://" & strLocal & ":" & PortNumber & "/webapp3.shtml")
        ServerStatus = 1
        'クライアントの接続を待機するループ
        Do While True
            ' Reset before posting the accept, so a Set left over from the previous callback
            ' cannot let the loop run ahead.
            MREventAccept.Reset()
            'クライアントの接続を開始
            SocketListener.BeginAccept(New AsyncCallback(AddressOf CallbackAccept), SocketListener)
            ' Blocks until CallbackAccept has ended the accept, then posts the next one.
            MREventAccept.WaitOne()
        Loop
    End Sub
    ''--------------------------------------------------------------
    ''\Accept End
    'コールバックメソッド
    Private Sub CallbackAccept(ByVal ar As IAsyncResult)
        ' Runs on a callback thread for each accepted connection. It first waits for the previous
        ' socket to be handed off through WaitFlg/MREventUser. It then ends the accept, publishes
        ' the socket in FSocketHandler, lets the accept loop continue and assigns the socket to
        ' the receive thread with the fewest connections. Finally it wakes that thread.
        Dim SocketHandler As Net.Sockets.Socket
        '
        AcceptCount += 1
        ' For example, AcceptCount 5 with 3 threads gives 2, but TargetThread is overwritten with
        ' the least-loaded thread below.
        Dim TargetThread As Integer = AcceptCount Mod ThreadNumber
        'ブロックしていたメインスレッドのすべての処理を終了
        MREventUser.Reset()
        SyncLock WaitFlg
            ' Flg still 1 means the previous socket has not yet been copied by a receive thread,
            ' so wait for Receive to set MREventUser.
            If WaitFlg.Flg = 1 Then
                MREventUser.WaitOne()
            End If
            WaitFlg.Flg = 1
        End SyncLock
        '
        'AcceptResultを取得
        SocketHandler = ar.AsyncState.EndAccept(ar)
        'AcceptをStop
        MREventAccept.Set()
        'Keep-Alive用
        ClientAccesses.Add(SocketHandler)
        ' Published for the receive thread woken below; WaitFlg.Flg stays 1 until that thread
        ' copies it.
        FSocketHandler = SocketHandler
        'スレッド均等化
        '最少スレッド数を探す
        Dim MinUser As Integer = ThreadUserCount(0)
        Dim MinUserThread As Integer = 0
        Dim i As Integer
        For i = 1 To ThreadNumber - 1
            If MinUser > ThreadUserCount(i) Then
                MinUser = ThreadUserCount(i)
                MinUserThread = i
            End If
        Next
        TargetThread = MinUserThread
        '
        ReDim Preserve Thread_ClientAccesses(ClientAccesses.Count)
        Thread_ClientAccesses(ClientAccesses.Count) = TargetThread
        ThreadUserCount(TargetThread) += 1
        '
        ReDim Preserve Time_ClientAccesses(ClientAccesses.Count)
        ' The accept time counts as the first activity for the idle timeout.
        Time_ClientAccesses(ClientAccesses.Count) = DateTime.Now
        '
        MREventReceiveList(TargetThread).Set()
    End Sub
    ''Receive Start----------------------------------------
    Private Sub Receive()
        'このスレッドのイベント
        Dim MREventReceive As Threading.ManualResetEvent = MREventReceiveList(Array.IndexOf(ReceiveThread, Threading.Thread.CurrentThread))
        '受信対象を取得するループ
        Do While True
            '受信対象が取得されるまでブロック
            MREventReceive.WaitOne()
            '
            Dim StateObj As New StateObject
            ' Each wake-up takes the current FSocketHandler into a fresh StateObject and starts
            ' the first asynchronous read. Later reads are chained by CallbackReceive. The thread
            ' then re-arms its event and releases the next pending CallbackAccept.
            StateObj.workSocket = FSocketHandler
            '受信を開始
            FSocketHandler.BeginReceive(StateObj.buffer, 0, 1024, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf CallbackReceive), StateObj)
            '
            MREventReceive.Reset()
            ' Cleared only after the socket has been copied and the read posted, so the next
            ' accept cannot replace FSocketHandler too early.
            WaitFlg.Flg = 0
            MREventUser.Set()
        Loop
    End Sub
    'コールバックメソッド
    Private Sub CallbackReceive(ByVal ar As IAsyncResult)
        ' Collects received bytes in StateObj.sb until a blank line (CRLF CRLF) appears. It then
        ' clears the buffer, posts the next read for a later keep-alive request and sends the
        ' response for the whole accumulated text. If EndReceive throws or reads 0 bytes, no
        ' further read is posted on that socket.
        Dim cnt As Integer

        Dim StateObj As StateObject = ar.AsyncState
        Dim SocketHandler As Net.Sockets.Socket = StateObj.workSocket

        'データ読み取り
        Try
            ' An exception here ends reading on this socket without closing it.
            cnt = SocketHandler.EndReceive(ar)
        Catch ex As Exception
            Exit Sub
        End Try


        'データが取得された場合
        If cnt > 0 Then

            ' Bytes are decoded with Encoding.Default, the same encoding used to encode responses.
            StateObj.sb.Append(System.Text.Encoding.Default.GetString(StateObj.buffer, 0, cnt))

            Dim ReceiveBuf As String
            Dim HeaderEnd As Integer
            ReceiveBuf = StateObj.sb.ToString
            'データ受信完了
            HeaderEnd = InStr(ReceiveBuf, vbCrLf & vbCrLf)
            If HeaderEnd > 0 Then
                ' Emptied before the next read, so the following request starts from nothing. Any
                ' body bytes already in ReceiveBuf stay with this request.
                StateObj.sb.Remove(0, StateObj.sb.Length)
                'Keep-Alive用 次の要求を受信
                SocketHandler.BeginReceive(StateObj.buffer, 0, 1024, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf CallbackReceive), StateObj)
                'Sendメソッド
                Send(SocketHandler, ReceiveBuf, ClientAccesses)
            Else
                ' No blank line yet: keep appending to sb on the next read.
                SocketHandler.BeginReceive(StateObj.buffer, 0, 1024, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf CallbackReceive), StateObj)
            End If
        End If
    End Sub
    ''\Receive End
    'Send
    Private Sub Send(ByVal SocketHandler As Net.Sockets.Socket, ByVal data As String, ByVal ClientAcc As ArrayList)
        'クライアントにデータを送信
        Dim byteData As Byte()

        '要求ごとの変数(パラメータ・クッキー・Connection: close)は共有なので一度に一つの要求だけ処理
        SyncLock Me
            ' GetSendData uses shared per-request fields (ConCloseFlg, GRecBuff, GURLString,
            ' GCookie_Header), so the lock on Me lets only one request build its response at a
            ' time.
            byteData = GetSendData(data)
            ' ConCloseFlg is copied into the state array now, so CallbackSend sees this request's
            ' value even if another request resets the field.
            SocketHandler.BeginSend(byteData, 0, byteData.Length, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf CallbackSend), New Object() {SocketHandler, ConCloseFlg})
        End SyncLock
    End Sub

    ''' <summary>
    ''' Completes the send, then finds the socket's index in ClientAccesses. If the request asked to
    ''' close, it frees the thread slot, shifts the one-based arrays down, removes the socket and
    ''' shuts it down. Otherwise it refreshes the socket's last-activity time.
    ''' </summary>
    Private Sub CallbackSend(ByVal ar As IAsyncResult)
        Dim ClSocket As Net.Sockets.Socket = ar.AsyncState(0)
        Dim i As Integer
        'Keep-Alive用
        Dim j As Integer
        ClSocket.EndSend(ar)


        ' Stays -1 if the socket is no longer in ClientAccesses.
        Dim ObjIndex As Integer = -1
        For i = 0 To ClientAccesses.Count - 1
            If ClientAccesses(i) Is ClSocket Then
                ObjIndex = i
                Exit For
            End If
        Next
        'Keep-Alive用
        If ar.AsyncState(1) = True Then
            ' The one-based mapping puts the thread index at ObjIndex + 1.
            ThreadUserCount(Thread_ClientAccesses(ObjIndex + 1)) -= 1
            ' Shifted before RemoveAt while Count is still the old value. For example, with 3
            ' sockets and ObjIndex 0, slot 1 takes slot 2 and slot 2 takes slot 3. The arrays keep
            ' their size, so the last slot keeps a stale value.
            For j = ObjIndex + 1 To ClientAccesses.Count - 1
                Thread_ClientAccesses(j) = Thread_ClientAccesses(j + 1)
                Time_ClientAccesses(j) = Time_ClientAccesses(j + 1)
            Next
            ClientAccesses.RemoveAt(ObjIndex)
            ClSocket.Shutdown(Net.Sockets.SocketShutdown.Both)
            ClSocket.Close()
        Else
            ' Keep-alive: the completed response counts as activity, which restarts the idle
            ' timeout.
            Time_ClientAccesses(ObjIndex + 1) = Now()
        End If

    End Sub
    'プログラム本体
    Private Function GetSendData(ByVal strBuf As String) As Byte()
        ' Resets the per-request fields, logs the request and reads the method from the text
        ' before the first space. For GET/POST it splits path and query, serves the file as text
        ' or as binary, and returns the full HTTP response bytes. For example, "GET
        ' /webapp.shtml?a=1 HTTP/1.1" gives ReadFileName "webapp.shtml", GURLString "a=1" and
        ' extension "shtml".
        Dim bData() As Byte
        'Connection: close の送受信の有無初期化
        ConCloseFlg = False
        'GET,POSTパラメータ分析用
        GRecBuff = strBuf & CRLF
        'クッキーを初期化
        GCookie_Header = ""
        '受信結果を表示
        DispDataBuf = "---Webブラウザから受信した要求---" & CRLF & strBuf
        ' Logs the raw request through the UI thread.
        Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
        'Webブラウザとの通信
        Dim MethodName As String = UCase(Mid(strBuf, 1, InStr(strBuf, " ") - 1))
        '
        'Connection: close が送られてきた場合はセッションの中断を行う
        '
        If (MethodName = "GET") Or (MethodName = "POST") Then
            ' Case-insensitive search anywhere in the request text, headers and body included.
            If (InStr(LCase(strBuf), ("connection: close")) > 0) Then
                ConCloseFlg = True
            End If
            '
            Dim sHttpResp As String
            Dim ReadFileName As String
            Dim posh As Integer
            '
            posh = InStr(strBuf, "/")
            ' Takes the text from just after the first "/" up to the next space. For "GET /a/b.htm
            ' HTTP/1.1", posh is 5, the space is at 13 and the length is 7, giving "a/b.htm".
            ReadFileName = Mid(strBuf, posh + 1, InStr(posh, strBuf, " ") - posh - 1)
            '変数初期化
            GURLString = ""
            '
            Dim posp As Integer
            ' Everything after "?" becomes GURLString for UrlRequest; the file name keeps only the
            ' part before it.
            posp = InStr(ReadFileName, "?")
            If posp > 0 Then
                GURLString = Mid(ReadFileName, posp + 1)
                ReadFileName = Mid(ReadFileName, 1, posp - 1)
            End If
            '
            Dim FExt As String = LCase(Mid(ReadFileName, InStr(1, ReadFileName, ".") + 1))
            ' Ensures ServiceDir ends with "\"; GetServicePath concatenates it directly with the
            ' file name. The change persists in the field.
            If Not Trim(ServiceDir).EndsWith("\") Then
                ServiceDir = Trim(ServiceDir) & "\"
            End If
            Dim FilePath As String = ""
            ' These extensions are read as text with Encoding.Default and get the text header from
            ' Add_Header; all others go to the binary branch.
            If ((FExt = "htm") Or (FExt = "html") Or (FExt = "shtml") Or FExt = "asp" Or (FExt = "aspx")) Or (FExt = "txt") Or (FExt = "ini") Then
                Dim sr As StreamReader
                Try
                    ' Throws for a path that resolves outside the service folder. The Catch below
                    ' turns any exception into a 404.
                    FilePath = GetServicePath(ReadFileName)
                    sr = New StreamReader(FilePath, System.Text.Encoding.Default)
                    sHttpResp = sr.ReadToEnd()
                    sr.Close()
                Catch ex As Exception
                    'ファイル読み込みに失敗した場合
                    DispDataBuf = ex.ToString & CRLF
                    Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
                    ' The 404 body is the exception text. Content-Length is its byte count in
                    ' Encoding.Default, matching the GetBytes call that follows.
                    sHttpResp = "HTTP/1.1 404 Not Found" & CRLF & "Content-Length: " & System.Text.Encoding.Default.GetByteCount(ex.ToString()) & CRLF & CRLF & ex.ToString()
                    bData = System.Text.Encoding.Default.GetBytes(sHttpResp)
                    Return bData
                End Try

                ' Only these extensions are scanned for "<% name %>" markers.
                If (FExt = "shtml") Or (FExt = "asp") Or (FExt = "aspx") Then
                    sHttpResp = WebAppExec(sHttpResp)
                End If
                ' FilePath supplies the Last-Modified date.
                sHttpResp = Add_Header(sHttpResp, FilePath)
                bData = System.Text.Encoding.Default.GetBytes(sHttpResp)
                '
                DispDataBuf = "---Webブラウザへの応答---" & CRLF & sHttpResp
                Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
            Else
                '画像等の応答対応
                Dim br As BinaryReader
                Try
                    FilePath = GetServicePath(ReadFileName)
                    ' Reads the whole file. A plain 200 header with only Content-Length is
                    ' prepended using Enumerable.Concat, so binary responses carry no
                    ' Content-Type.
                    br = New BinaryReader(File.OpenRead(FilePath))
                    bData = br.ReadBytes(CInt(FileLen(FilePath)))
                    br.Close()
                    'HTTPレスポンスヘッダを付ける
                    bData = System.Text.Encoding.Default.GetBytes("HTTP/1.1 200 OK" & CRLF & "Content-Length: " & bData.Length & CRLF & CRLF).Concat(bData).ToArray()
                Catch ex As Exception
                    DispDataBuf = ex.ToString & CRLF
                    Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
                    ' This error response also puts "Connection: close" in its header text.
                    sHttpResp = "HTTP/1.1 404 Not Found" & CRLF & "Connection: close" & CRLF & "Content-Length: " & System.Text.Encoding.Default.GetByteCount(ex.ToString) & CRLF & CRLF & ex.ToString
                    bData = System.Text.Encoding.Default.GetBytes(sHttpResp)
                    Return bData
                End Try
            End If
        Else
            'GET,POST以外のメソッドには未実装と応答
            bData = System.Text.Encoding.Default.GetBytes("HTTP/1.1 501 Not Implemented" & CRLF & "Content-Length: 0" & CRLF & CRLF)
        End If

        ' Cleared after the WebApp calls in WebAppExec have already read the request through
        ' FormRequest.
        GRecBuff = ""
        Return bData
    End Function

    'サービスディレクトリ内のファイルパスを取得
    Private Function GetServicePath(ByVal sFileName As String) As String
        ' Both paths are made absolute with Path.GetFullPath. The base gets a trailing separator
        ' so that a sibling folder whose name merely starts with the same text does not match. If
        ' the resolved file path does not begin with the base (ignoring case),
        ' UnauthorizedAccessException is thrown; for example, "..\x.txt" resolves above the folder
        ' and throws.
        Dim sBase As String = Path.GetFullPath(Trim(ServiceDir))
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sBase = sBase & Path.DirectorySeparatorChar
        End If
        ' Relies on ServiceDir already ending with "\", which GetSendData ensures before calling.
        Dim sFull As String = Path.GetFullPath(Trim(ServiceDir) & sFileName)
        If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException(sFileName)
        End If
        Return sFull
    End Function

    'ヘッダー追加
    Private Function Add_Header(ByVal strData As String, ByVal strFilePath As String) As String
        ' Builds a 200 header: a Date and Last-Modified in RFC 1123 form (format "R"), a
        ' byte-count Content-Length and a fixed Shift_JIS HTML Content-Type. "Connection: close"
        ' is added only when ConCloseFlg is set, and Set-Cookie only when a WebApp added cookies.
        ' A blank line and the body follow.
        Dim strRet As String
        'HTTPレスポンスヘッダ
        strRet = "HTTP/1.1 200 OK" & CRLF _
        & "Server: .NET Web Server" & CRLF
        strRet = strRet & "Date: " & Format(Now.ToUniversalTime, "R") & CRLF
        strRet = strRet & "Last-Modified: " & Format(File.GetLastWriteTimeUtc(strFilePath), "R") & CRLF
        ' Counted with Encoding.Default, the same encoding GetSendData uses for the body bytes.
        strRet = strRet & "Content-Length: " & System.Text.Encoding.Default.GetByteCount(strData) & CRLF
        'Connection: close が送られてきた場合は通信を中断
        'Keep-Aliveは常に有効
        If ConCloseFlg = True Then
            strRet = strRet & "Connection: close " & CRLF
        End If

        strRet = strRet & "Content-Type: text/html; charset=shift_jis" & CRLF

        'Cookie作成
        If GCookie_Header <> "" Then
            ' All cookie pairs from CookieResponse go out in this single header, joined by "&".
            strRet = strRet & "Set-Cookie: " & GCookie_Header & CRLF
        End If

        strRet = strRet & CRLF
        strRet = strRet & strData

        Return strRet
    End Function
    '画面表示
    Private Sub DispReceiveData()
        ' The newest entry is placed at the top of the log. This must run on the UI thread, which
        ' is why callers use Me.Invoke.
        txtInfo.Text = CRLF & DispDataBuf & CRLF & txtInfo.Text
    End Sub
    Public Function GetPathName() As String
        Dim sPathName As String

        sPathName = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' Drops the last 15 characters of the executing assembly's location. The result is used as
        ' a folder prefix by GetConnStr and as the default "dir".
        sPathName = Microsoft.VisualBasic.Left(sPathName, Len(sPathName) - 15)

        Return sPathName
    End Function

    ''' <summary>
    ''' Jet OLE DB connection to Northwind.mdb in the GetPathName folder. Used by WebApp2.
    ''' </summary>
    Public Function GetConnStr() As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0;" & _
               "Data Source=" & GetPathName() & "Northwind.mdb"
    End Function

    ''' <summary>
    ''' Loads config.xml relative to the current directory and returns the text of the first element
    ''' with the tag. If the text is empty or the tag is missing, it falls back to 11000 for
    ''' "portnumber" and GetPathName() for "dir". A missing or malformed file makes Load throw.
    ''' </summary>
    Private Function GetXmlValue(ByVal sTagName As String) As String
        Dim sTagValue As String
        Dim doc As New XmlDocument
        Dim nodes As XmlNodeList

        doc.Load(XMLFileName)

        nodes = doc.GetElementsByTagName(sTagName)

        sTagValue = ""
        If (nodes.Count > 0) Then
            ' An element with no child node yields "", which triggers the default below.
            If (Not nodes(0).FirstChild Is Nothing) Then
                sTagValue = nodes(0).FirstChild.Value
            End If
        End If
        '
        If sTagValue = "" Then
            Select Case sTagName
                Case "portnumber"
                    sTagValue = "11000"
                Case "dir"
                    sTagValue = GetPathName()
            End Select
        End If

        Return sTagValue
    End Function

    ''' <summary>
    ''' Same lookup as GetXmlValue, but on an XML string from the manager connection and without
    ''' defaults: a missing tag gives "".
    ''' </summary>
    Private Function GetXml(ByVal sXMLString As String, ByVal sTagName As String) As String
        Dim sTagValue As String
        Dim doc As New XmlDocument
        Dim nodes As XmlNodeList

        ' With no resolver, loading does not fetch external resources referenced by the text.
        doc.XmlResolver = Nothing
        doc.LoadXml(sXMLString)

        nodes = doc.GetElementsByTagName(sTagName)

        sTagValue = ""
        If (nodes.Count > 0) Then
            If Not nodes(0).FirstChild Is Nothing Then
                sTagValue = nodes(0).FirstChild.Value
            End If
        End If

        Return sTagValue
    End Function

    'XMLファイル書き込み
    Private Sub WriteXML(ByVal sTagName As String, ByVal sTagValue As String)
        ' Updates the first element with the tag in config.xml, or appends a new one under the
        ' root, then saves the file. The new value takes effect at the next OnSStart, which
        ' rereads the file.
        Dim doc As XmlDocument
        Dim node As XmlElement
        Dim text As XmlText
        Dim nodes As XmlNodeList
        ' An empty name or value writes nothing, so an empty "dir" in a send command leaves the
        ' stored folder unchanged.
        If sTagName = "" Or sTagValue = "" Then
            Exit Sub
        End If

        doc = New XmlDocument
        doc.Load(XMLFileName)

        nodes = doc.GetElementsByTagName(sTagName)

        If (nodes.Count > 0) Then
            'ある場合更新
            node = CType(nodes.Item(0), XmlElement)
            text = doc.CreateTextNode(sTagValue)

            ' RemoveAll drops the element's children and attributes before the new text is added.
            node.RemoveAll()
            node.AppendChild(text)
        Else
            'ない場合は新規に作成
            node = doc.CreateElement(sTagName)
            text = doc.CreateTextNode(sTagValue)

            node.AppendChild(text)

            Dim rootnode As XmlElement
            rootnode = doc.DocumentElement
            ' New tags go directly under the document element.
            rootnode.AppendChild(node)
        End If

        doc.Save(XMLFileName)
    End Sub
    'マネージャー------------------------------------------
    Private Sub OnManagerStart()
        ' Must be True before the thread starts, or ListenerStart would exit after its first
        ' accept.
        [Continue] = True
        ' Bound to loopback only, so only local processes can reach the manager.
        Tlistener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, ConPortNumber)
        'マネージャースレッド生成
        ListenThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ListenerStart))
        'マネージャー接続待ち開始
        ListenThread.Start()
    End Sub

    Private Sub OnManagerStop()
        ' Clears [Continue], then connects to its own listener so that the blocked AcceptTcpClient
        ' returns and the loop sees the flag. Only then are the listener, the last client and the
        ' thread shut down.
        Dim MCli As New Net.Sockets.TcpClient
        [Continue] = False
        ' This dummy connection only wakes ListenerStart; it sends no data.
        MCli.Connect("localhost", ConPortNumber)
        MCli.Close()
        Tlistener.Stop()
        If IsReference(TcpCli) = True Then
            Try
                TcpCli.Close()
            Catch
            End Try
        End If
        ' Abort covers the case where the thread is still inside DataReadWrite.
        ListenThread.Abort()
    End Sub

    Private Sub ListenerStart()
        'リスナー開始
        'クライアントの到着を通知
        Tlistener.Start()
        ' Handles manager connections one at a time on this thread. The flag is checked after each
        ' accept, so the wake-up connection from OnManagerStop ends the loop.
        Do
            'クライアントの接続要求があるまで待機する
            TcpCli = Tlistener.AcceptTcpClient()
            If ([Continue] = False) Then
                Exit Do
            End If
            'クライアントとの通信
            DataReadWrite(TcpCli)
        Loop
    End Sub

    Private Sub DataReadWrite(ByVal CliSock As Net.Sockets.TcpClient)
        ' Reads one message with a single Read call and requires the first word to be
        ' "SYSTEM_MESSAGE". The command sits between the first and second "/", and any payload
        ' follows the second "/". It writes one reply and closes the connection, so each command
        ' needs a new connection. Exceptions are only logged.
        Dim MessageType As String
        Dim strDataBuf As String
        'データ受信用
        Dim data(CliSock.ReceiveBufferSize) As Byte
        'ネットワークストリームの開始
        Dim networkStream As Net.Sockets.NetworkStream = CliSock.GetStream()
        Try

            'データの受信
            Dim ReadCount As Integer = networkStream.Read(data, 0, CliSock.ReceiveBufferSize)

            Dim SReadStr As String
            'バイナリデータを文字列へ変換する
            SReadStr = System.Text.Encoding.Default.GetString(data, 0, ReadCount)
            '画面表示
            MessageType = UCase(Mid(SReadStr, 1, InStr(SReadStr, " ") - 1))
            '
            If MessageType = "SYSTEM_MESSAGE" Then
                '通信要求文字列の表示
                DispDataBuf = CRLF & "---受信した要求---" & CRLF & SReadStr
                ' Logs the raw manager message.
                Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
                Dim posh As Integer
                posh = InStr(SReadStr, "/")
                Dim CommandName As String
                ' For "SYSTEM_MESSAGE /getinfo/", posh is 16 and the second "/" is at 24, so the
                ' length is 7 and CommandName is "getinfo".
                CommandName = Mid(SReadStr, posh + 1, InStr(posh + 1, SReadStr, "/") - posh - 1)
                'sendコマンドあり
                '受信文字列解析                
                Select Case LCase(CommandName)
                    Case "send"
                        '送信要求
                        Dim posi As Integer
                        ' Same second "/" as above; the XML payload starts right after it.
                        posi = InStr(posh + 1, SReadStr, "/")
                        strDataBuf = Mid(SReadStr, posi + 1)
                        '
                        WriteXML("portnumber", CStr(CInt(GetXml(strDataBuf, "portnumber"))))
                        WriteXML("dir", GetXml(strDataBuf, "dir"))
                        '
                        data = System.Text.Encoding.Default.GetBytes("XMLファイルを更新しました。")
                        networkStream.Write(data, 0, data.Length)
                        'System.Byte型応答用配列 dataを送信する
                        '応答文字列の表示
                        '表示
                        DispDataBuf = CRLF & "---応答---" & CRLF & "XMLファイルを更新しました。"
                        Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
                    ' Replies with the current port, folder and status (0 or 1) as a small XML
                    ' document. The values are inserted as they are.
                    Case "getinfo"
                        '情報要求
                        strDataBuf = "<?xml version=""1.0""?><webserver>"
                        strDataBuf = strDataBuf & "<portnumber>" & PortNumber & "</portnumber>"
                        strDataBuf = strDataBuf & "<dir>" & ServiceDir & "</dir>"
                        strDataBuf = strDataBuf & "<status>" & ServerStatus & "</status>"
                        strDataBuf = strDataBuf & "</webserver>"
                        '
                        data = System.Text.Encoding.Default.GetBytes(strDataBuf)
                        networkStream.Write(data, 0, data.Length)
                        '応答文字列の表示
                        '表示
                        DispDataBuf = CRLF & "---応答---" & CRLF & strDataBuf
                        Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
                    Case "start"
                        'サーバー開始
                        If ServerStatus = 0 Then
                            ' Starts the server only from the stopped state and replies with a
                            ' status text either way.
                            OnSStart()
                            strDataBuf = "開始しました"
                        Else
                            strDataBuf = "開始しています"
                        End If
                        '
                        data = System.Text.Encoding.Default.GetBytes(strDataBuf)
                        networkStream.Write(data, 0, data.Length)
                        '文字列の表示
                        '表示
                        DispDataBuf = CRLF & "---応答---" & CRLF & strDataBuf
                        Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
                    Case "stop"
                        'サーバー停止
                        If ServerStatus = 1 Then
                            ' Stops the server only when it is running and replies with a status
                            ' text either way.
                            OnSStop()
                            strDataBuf = "停止しました"
                        Else
                            strDataBuf = "停止しています"
                        End If
                        '
                        data = System.Text.Encoding.Default.GetBytes(strDataBuf)
                        networkStream.Write(data, 0, data.Length)
                        '文字列の表示
                        '表示
                        DispDataBuf = CRLF & "---応答---" & CRLF & strDataBuf
                        Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
                End Select
            End If
        Catch exx As Exception
            ' Any failure, parsing included, is logged; the connection is still closed below.
            DispDataBuf = CRLF & exx.ToString
            Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
        End Try

        '閉じる
        networkStream.Close()
        ' One command per connection.
        CliSock.Close()
    End Sub
    'ボタン・メニュークリック処理
    'クリア
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        txtInfo.Text = ""
    End Sub
    'サンプルWebアプリケーションの実行
    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' Marks the link as visited. A link with no LinkData shows a prompt to start the server
        ' instead of opening a browser.
        LinkLabel1.Links(LinkLabel1.Links.IndexOf(e.Link)).Visited = True
        Dim target As String = CStr(e.Link.LinkData)
        ' In VB, a String compared with Nothing is compared with "", so an empty URL also shows
        ' the prompt.
        If target <> Nothing Then
            ' Opens the URL with the system's default handler.
            System.Diagnostics.Process.Start(target)
        Else
            MsgBox("Web Serverの開始ボタンをクリックしてください。")
        End If
    End Sub
    ''' <summary>
    ''' Same behaviour as LinkLabel1, for the second sample URL.
    ''' </summary>
    Private Sub LinkLabel2_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        LinkLabel2.Links(LinkLabel2.Links.IndexOf(e.Link)).Visited = True
        Dim target As String = CStr(e.Link.LinkData)
        If target <> Nothing Then
            System.Diagnostics.Process.Start(target)
        Else
            MsgBox("Web Serverの開始ボタンをクリックしてください。")
        End If
    End Sub
    ''' <summary>
    ''' Restores a minimized window and brings the form back from the tray.
    ''' </summary>
    Private Sub NotifyIcon1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.DoubleClick
        '通知領域のアイコンをダブルクリックした時の処理
        If (Me.WindowState = FormWindowState.Minimized) Then
            Me.WindowState = FormWindowState.Normal
        End If
        Me.Show()
        Me.Activate()
    End Sub
    'メニューから終了
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        ' Setting the flag first makes Form1_Closing run the full shutdown instead of hiding.
        CloseFlg = True
        Me.Close()
    End Sub
    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        ' Tray-menu version of the exit item, with the same shutdown path.
        CloseFlg = True
        Me.Close()
    End Sub
    ''Timer処理--------------------------------------------
    'Elapsed
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Runs on the UI thread every Interval. It closes every socket whose last activity is more
        ' than ParamTimeOut seconds old; for example, with ParamTimeOut 10, a socket idle for 11
        ' seconds is closed.
        Dim i As Integer
        Dim j As Integer
        ' Walks backwards so that RemoveAt does not shift entries not yet checked.
        For i = ClientAccesses.Count - 1 To 0 Step -1
            '後ろからチェック
            If (DateTime.Now > Time_ClientAccesses(i + 1).AddSeconds(ParamTimeOut)) Then
                Dim CloseSocket As Net.Sockets.Socket
                Try
                    CloseSocket = ClientAccesses(i)
                    ClientAccesses.RemoveAt(i)
                    ' The thread slot is read before the arrays shift, so it still belongs to this
                    ' socket.
                    ThreadUserCount(Thread_ClientAccesses(i + 1)) -= 1
                    ' RemoveAt has already lowered Count, so this loop runs up to the new Count.
                    ' It shifts the same slots as CallbackSend: with 3 sockets and i = 0, slot 1
                    ' takes slot 2 and slot 2 takes slot 3.
                    For j = i + 1 To ClientAccesses.Count
                        Thread_ClientAccesses(j) = Thread_ClientAccesses(j + 1)
                        Time_ClientAccesses(j) = Time_ClientAccesses(j + 1)
                    Next
                    CloseSocket.Shutdown(Net.Sockets.SocketShutdown.Both)
                    CloseSocket.Close()
                Catch exx As Exception
                    DispDataBuf = CRLF & exx.ToString
                    Me.Invoke(New AsyncServerDelegate(AddressOf DispReceiveData))
                End Try
            End If
        Next
    End Sub
    'WebApp実行処理を追加
    Private Function WebAppExec(ByVal strSendBuf As String) As String

        ' Copies the page text, replacing each "<% name %>" marker with the output of
        ' SelectWebApp(name). For "a<% webapp1 %>b", pos is 2 and pose is 13, so CodeValue is
        ' "webapp1" and the result is "a" & WebApp1() & "b".
        Dim pos As Integer
        Dim pose As Integer
        '

        Dim CodeAfter As String = ""
        Dim CodeValue As String = ""
        Dim strSend As String = ""
        Dim posAfter As Integer = 1
        pos = InStr(strSendBuf, "<%")
        ' Any page with at least one marker is answered with Connection: close.
        If pos > 0 Then
            '
            ConCloseFlg = True
        End If
        Do While (pos > 0)
            strSend = strSend & Mid(strSendBuf, posAfter, pos - posAfter)
            ' Searches for the marker's end from its start; the trimmed text between becomes the
            ' app name.
            pose = InStr(pos, strSendBuf, "%>")
            CodeValue = Trim(Mid(strSendBuf, pos + 2, pose - pos - 2))
            CodeAfter = SelectWebApp(CodeValue)
            '
            strSend = strSend & CodeAfter
            posAfter = pose + 2
            pos = InStr(posAfter, strSendBuf, "<%")
        Loop

        ' Appends whatever follows the last marker, or the whole page when there is none.
        strSend = strSend & Mid(strSendBuf, posAfter)

        Return strSend
    End Function
    'WebApp実行処理 s
    '引数からリクエストパラメータを取得する
    Private Function UrlRequest(ByVal strSParam As String) As String
        ' Finds the first "name=" anywhere in GURLString by plain substring search. The value runs
        ' to the next "&" or to the end and is URL-decoded as Shift_JIS. For
        ' "table_name=Orders&x=1", the value starts at 12 and "&" is at 18, giving "Orders". A
        ' missing name gives "".
        Dim posp As Integer
        Dim posp2 As Integer
        Dim sURLParam As String

        UrlRequest = ""
        posp = InStr(GURLString, strSParam + "=")
        If posp > 0 Then
            '
            posp2 = InStr(posp + strSParam.Length + 1, GURLString, "&")
            If posp2 > 0 Then
                sURLParam = Mid(GURLString, posp + strSParam.Length + 1, posp2 - (posp + strSParam.Length + 1))
            Else
                sURLParam = Mid(GURLString, posp + strSParam.Length + 1)
            End If
            '
            UrlRequest = System.Web.HttpUtility.UrlDecode(sURLParam, System.Text.Encoding.GetEncoding("SHIFT_JIS"))
        End If
    End Function
    'POSTパラメータを探す
    Private Function FormRequest(ByVal strSParam As String) As String
        ' Same approach, but over the whole raw request in GRecBuff, headers and body alike. The
        ' value ends at the next "&" or, if there is none, at the next CRLF. The CRLF appended to
        ' GRecBuff ends a trailing body field; for example, "param1=a&param2=b" gives "b" for
        ' param2.
        Dim posp As Integer
        Dim posp2 As Integer
        Dim sFormParam As String
        '
        posp = InStr(GRecBuff, strSParam + "=")
        FormRequest = ""
        If posp > 0 Then
            '
            posp2 = InStr(posp + strSParam.Length + 1, GRecBuff, "&")
            If posp2 <= 0 Then
                posp2 = InStr(posp + strSParam.Length + 1, GRecBuff, CRLF)
            End If
            ' Length is the end marker's position minus the value's start position.
            sFormParam = Mid(GRecBuff, posp + strSParam.Length + 1, posp2 - (posp + strSParam.Length + 1))
            '
            FormRequest = System.Web.HttpUtility.UrlDecode(sFormParam, System.Text.Encoding.GetEncoding("SHIFT_JIS"))
        End If
    End Function
    '
    'Cookieへ書き込む
    Private Sub CookieResponse(ByVal cname As String, ByVal param As String)
        ' Appends "name=value" to GCookie_Header, separated by "&" after the first pair, so
        ' several calls build one Set-Cookie value. Values go out unencoded.
        Dim sCookie As String
        '
        sCookie = cname + "=" + param
        If GCookie_Header <> "" Then
            GCookie_Header = GCookie_Header + "&"
        End If
        GCookie_Header = GCookie_Header + sCookie
    End Sub
    ''' <summary>
    ''' The browser sends the cookie back in a Cookie header line inside GRecBuff, so the form
    ''' lookup finds the pairs that CookieResponse joined with "&amp;".
    ''' </summary>
    Private Function CookieRequest(ByVal cname As String) As String
        Return FormRequest(cname)
    End Function
    '###############################################################
    '#                                                             #
    '#  WebAppを追加する場合はここに追加します。現在は4個構成     #
    '#  Case "webapp1"からWebApp1()をコールしています             #
    '#  WebApp1Return=WebApp1()                                    #
    '#                                                             #
    '#  NextのWebModule1の追加名を WebApp5とした場合はこの部分を  #
    '#  Case webapp5 としてWebApp5()をコールします                 #
    '#  複数のWebApp処理内容を入れたModuleの追加も可能です。      #
    '#                                                             #
    '#                                                             #
    '###############################################################
    'WebApp実行
    Private Function SelectWebApp(ByVal sWebAppName As String) As String

        ' Case-insensitive. An unknown name yields "", so the marker simply disappears from the
        ' page.
        Select Case LCase(sWebAppName)

            Case "webapp1"
                Return WebApp1()

            Case "webapp2"
                Return WebApp2()

            Case "webapp3"
                Return WebApp3()

            Case "webapp4"
                Return WebApp4()

            Case Else
                Return ""

        End Select

    End Function
    'webapp1-----------------------------------------
    Private Function WebApp1() As String
        'Webアプリサンプルとしてフォームからの応答を表示する
        Dim strSend As String

        ' Both form values are HTML-encoded before being placed in the page.
        strSend = "<b>" & HtmlEncode(FormRequest("param1")) & "<br>" & HtmlEncode(FormRequest("param2")) & "</b>"

        Return strSend
    End Function
    'webapp2-----------------------------------------
    Private Function WebApp2() As String
        ' With no table_name in the query, it returns "". Otherwise it opens the Jet database,
        ' reads the whole named table into a DataSet and writes each row as comma-terminated cells
        ' followed by "<br>"; for example, a row with 1 and "A" gives "1,A,<br>". A query error
        ' returns its encoded message.
        Dim strResult As String = ""
        Dim ObjCmd As System.Data.OleDb.OleDbCommand
        Dim ObjCn As System.Data.OleDb.OleDbConnection
        Dim daOLEDB As System.Data.OleDb.OleDbDataAdapter
        Dim strSQL As String = ""
        Dim X As Int32, Y As Int32
        '
        ObjCn = New System.Data.OleDb.OleDbConnection
        Dim strSend As String = ""
        If UrlRequest("table_name") = "" Then
            '応答
            strSend = ""
        Else
            'OLE DBのコネクションを生成してオープン
            ObjCn.ConnectionString = GetConnStr()
            ' Opened only when a table name was given.
            ObjCn.Open()
            'SQL文を生成して、OleDbCommandに設定
            strSQL = "SELECT * FROM [" & Replace(UrlRequest("table_name"), "]", "") & "]"
            ' The table name from the query has every "]" removed and is wrapped in brackets
            ' before being placed in the SQL text.
            ObjCmd = New System.Data.OleDb.OleDbCommand(strSQL, ObjCn)
            'コマンドをセットアップ
            daOLEDB = New OleDb.OleDbDataAdapter
            'OLEDBコマンドをadapter にセット
            daOLEDB.SelectCommand = ObjCmd
            'アダプターからDataTableへ読み込んで、出力
            Dim ds As DataSet = New DataSet()
            Try
                daOLEDB.Fill(ds, "WebAppDataTable")
            Catch ex As Exception
                ' The Finally block still closes the connection before this value is returned.
                Return HtmlEncode(ex.Message)
            Finally
                ObjCn.Close()
            End Try
            Dim dt As DataTable = ds.Tables("WebAppDataTable")
            For X = 0 To dt.Rows.Count - 1
                For Y = 0 To dt.Columns.Count - 1
                    strResult &= "" & dt.Rows(X).Item(Y) & ","
                Next Y
                strResult &= "<br>"
            Next
            strSend = strResult
        End If

        Return strSend
    End Function
    'webapp3-------------------------------------------
    Private Function WebApp3() As String
        'クッキーの書き込み
        Dim strSend As String
        ' Produces no page text; it only adds two cookie pairs to the response's Set-Cookie
        ' header.
        CookieResponse("ck_name1", "こんにちは")
        CookieResponse("ck_name2", "世界のみなさん")
        strSend = ""
        Return strSend
    End Function
    Private Function WebApp4() As String
        'クッキーの読み込み
        Dim strSend As String
        ' Reads back the pairs set by WebApp3 from the request's Cookie header and HTML-encodes
        ' them.
        strSend = HtmlEncode(CookieRequest("ck_name1")) & "<br>" & HtmlEncode(CookieRequest("ck_name2"))

        Return strSend
    End Function

End Class
