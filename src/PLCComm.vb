' Base class for PLC drivers. Derived classes supply device-name parsing and the read, write and
' bit operations, while this class owns the socket, the two fixed buffers, the connection and
' route settings, the communication log and the 3E frame helpers. A 3E request is built in
' _ComInfo.Bufs: MakeMC3EHeader writes the header, the caller appends the request data, and
' ExchangeMC3E fills in the length field, sends through SendData and waits through
' ReceiveWithTimeoutChecking. The reply is then read from _ComInfo.Bufr with GetMC3EWord. Open
' must succeed before any exchange, connection settings only change while closed, and route
' settings reach the next header built. The RET_ codes use only the top byte, so none can equal
' the 16-bit PLC end codes that ExchangeMC3E passes through.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text


''' <summary>
''' One instance holds one connection and one pair of buffers, and every request and reply goes
''' through them. Calls on the same instance must therefore run one at a time, or one frame
''' overwrites another.
''' </summary>
Public MustInherit Class PLCComm

    ''' <summary>デバイス名称内で、各単位を表す区切り文字</summary>
    Friend Const BIT_SEPARATOR As String = "."

    ''' <summary>送受信用バッファサイズ(byte)</summary>
    Friend Const DEF_BUFF_SIZE As Integer = &H2000

    ''' <summary>1ワードのビット数</summary>
    Friend Const BITS_PER_WORD As Integer = 16

    ''' <summary>ワード内のビット番号の最大値(ビットマスク)</summary>
    Friend Const MAX_BIT_NUMBER As Integer = 15

    ''' <summary>処理が正常完了した場合のリターン値</summary>
    Public Const RET_COMPLETED As Integer = &H00

    ''' <summary>メソッドの引数に不正な値がある場合のリターン値</summary>
    Public Const RET_PARAMETER_ERROR As Integer = &H1_00_00_00

    ''' <summary>ソケットの作成かControl.IPAddress.PortNumberへの接続が失敗した場合のリターン値</summary>
    Public Const RET_CONNECTION_TIMEOUT As Integer = &H2_00_00_00

    ''' <summary>データ送信に失敗した場合のリターン値</summary>
    Public Const RET_SEND_FAILURED As Integer = &H3_00_00_00

    ''' <summary>データを送信したが応答がない場合のリターン値</summary>
    Public Const RET_COMMUNICATION_TIMEOUT As Integer = &H4_00_00_00

    ''' <summary>通信路がOpen状態に無い場合のリターン値</summary>
    Public Const RET_NOT_OPENED As Integer = &H5_00_00_00

    ''' <summary>通信プロトコルで認められていない組み合わせが指定された場合のリターン値</summary>
    Public Const RET_INVALID_ARGUMENT As Integer = &H6_00_00_00

    ''' <summary>返ってきたHead内容が不正(プロトコル内容に不一致)である場合のリターン値</summary>
    Public Const RET_HEADER_INFO_ERROR As Integer = &H7_00_00_00

    ''' <summary>返ってきたRcdLenが本来のLenと一致しない場合のリターン値</summary>
    Public Const RET_RECV_LENGTH_ERROR As Integer = &H8_00_00_00

    ''' <summary>返ってきたDevCodeが送信時と一致しない場合のリターン値</summary>
    Public Const RET_DEVICE_CODE_ERROR As Integer = &H9_00_00_00

    ''' <summary>指定されたTypeに見合うFINSフレームが構成できなかった場合のリターン値</summary>
    Public Const RET_FINS_FLAME_ERROR As Integer = &HA_00_00_00

    ''' <summary>通信データロギング時の制御文字変換用名称文字列一覧(0x00～0x1F)</summary>
    Friend CtrlCodeNames As String() = {
        "[NUL]", "[SOH]", "[STX]", "[ETX]", "[EOT]", "[ENQ]", "[ACK]", "[BEL]",
        "[BS]", "[HT]", "[LF]", "[VT]", "[FF]", "[CR]", "[SO]", "[SI]",
        "[DLE]", "[DC1]", "[DC2]", "[DC3]", "[DC4]", "[NAK]", "[SYN]", "[ETB]",
        "[CAN]", "[EM]", "[SUB]", "[ESC]", "[FS]", "[GS]", "[RS]", "[US]"
    }


    ''' <summary>PLCメーカーの一覧</summary>
    Public Enum VenderNames As Integer
        ''' <summary>三菱電機(MELSEC)</summary>
        MITSUBISHI = 0
        ''' <summary>オムロン(OMRON)</summary>
        OMRON
        ''' <summary>キーエンス(Keyence)</summary>
        KEYENCE
    End Enum

    ''' <summary>対応している通信プロトコルの一覧</summary>
    Public Enum ProtocolNames As Integer
        ''' <summary>MELSEC-QシリーズのMC3Eフレームアクセスプロトコル(3Eプロトコル)</summary>
        MC3E = 0
        ''' <summary>OMROM-CSシリーズのFINSプロトコル(Fine Inteligent Network System)</summary>
        FINS
        ''' <summary>Keyence-KVシリーズのHiLINKプロトコル</summary>
        HiLink
        ''' <summary>MELSEC-iQ-FのSLMPプロトコル(QCPU)</summary>
        SLMP = 4
    End Enum

    ''' <summary>指定された通信路を介してアクセスできる全てのデバイスの定義</summary>
    ''' <remarks>
    ''' ・拡張デバイスについてはここでは定めない
    ''' ・ここでいうデバイスは制御デバイスも含む
    ''' </remarks>
    Public Structure DeviceInformation
        Public Name As String
        Public ComName As String
        Public Description As String
        ''' <summary>アドレッシングが10進数なのか(fHex=False)、16進数なのかを表す(fHex=True)</summary>
        Public fHex As Boolean
        Public fBit As Boolean
        Public fWord As Boolean
        Public fWordBit As Boolean
    End Structure

    ''' <summary>デバイスタイプ毎のアクセス属性(JudgeDeviceTypeの戻り値)</summary>
    Friend Structure DeviceCodeType
        ''' <summary>ビットデバイスである</summary>
        Public fBitDev As Boolean
        ''' <summary>ワードデバイスである</summary>
        Public fWordDev As Boolean
        ''' <summary>ビット単位のアクセスができる</summary>
        Public fBitOK As Boolean
        ''' <summary>ワード単位のアクセスができる</summary>
        Public fWordOK As Boolean
        ''' <summary>デバイス番号が16進数である</summary>
        Public fHex As Boolean
    End Structure

    ''' <summary>通信状態に関する情報</summary>
    ''' <remarks>通信ソケット、接続状態</remarks>
    Friend Structure CommunicationInformation
        ''' <summary>
        ''' Nothing whenever the channel is closed. This includes after a failed Open, which
        ''' releases the socket before returning.
        ''' </summary>
        Public Sock As Socket                    '通信用ソケット
        ''' <summary>
        ''' Created only on the TCP path of Open. It is passed as the async state, so
        ''' ConnectionCallback signals it. Open disposes it on failure and Close disposes it
        ''' otherwise.
        ''' </summary>
        Public ManEvt As ManualResetEvent
        Public fOpened As Boolean                '通信路のオープン状態
        ''' <summary>
        ''' MakeMC3EHeader clears it for each request. Any position it does not write stays zero, so
        ''' fields the code skips go out as zero bytes.
        ''' </summary>
        Public Bufs As Byte()                    '送信ﾃﾞﾀを作成(コマンド毎に可変)するワークエリア
        Public Bufr As Byte()                    '受信専用バッファ
        Public Elapsed As Long                   '送信要求直前～受信レスポンス直後の時間差(ms)
        Public fLog As Boolean                   '通信ログ採取の有無 (True:採取, False:採取せず)
        Public LogPath As String                 '通信ログ出力先
    End Structure

    ''' <summary>PLC装置との通信をおこなうために必要なパラメータの設定値を示す構造体型</summary>
    Friend Structure CommunicationParameter

        ''' <summary>通信用ソケットのblocking時間(msec)</summary>
        Public Timeout As Integer
        ''' <summary>対象PLCのIPｱﾄﾞﾚｽ</summary>
        Public IPAddress As String
        ''' <summary>対象PLCのTCPﾎﾟｰﾄﾅﾝﾊﾞｰ</summary>
        Public Port As Integer
        ''' <summary>自BINDするTCPﾎﾟｰﾄﾅﾝﾊﾞｰ(UDPのみ有効)</summary>
        Public Bind As Integer
        ''' <summary>UDP通信時にはTrue, TCP通信時にはFalse</summary>
        Public fUdp As Boolean
        ''' <summary>ASCII通信時にはTrue, Binary通信時にはFalse</summary>
        Public fAscii As Boolean
    End Structure

    ''' <summary>FINSフレーム組み立てに使用するルート情報を示す構造体型</summary>
    Friend Structure RouteParameter
        ''' <summary>
        ''' MakeMC3EHeader copies Network, PC and RequestSTN into single bytes. The property setters
        ''' mask them so the values fit.
        ''' </summary>
        Public Network As Integer
        Public PC As Integer
        Public RequestIO As Integer      '通信相手となる装置のUnitアドレス
        Public RequestSTN As Integer     'RequestIOにセットしたノードの指定
        Public CPUCheck As Integer
        Public DNA As Integer            '基本常に0
        Public DA1 As Integer            '通信相手の機番
        Public DA2 As Integer            '基本常に0
        Public SourceAddress1 As Integer
        Public CPU As Integer
    End Structure


    ''' <summary>PLC通信をおこなう際に必要な情報とパラメータを保持する</summary>
    ''' <remarks>クラス内&コンポーネント内のみで使用</remarks>
    Friend _ComInfo As CommunicationInformation
    ''' <summary>
    ''' fAscii chooses the branch in the header builder, the length fields, reply parsing and the
    ''' log dump. fUdp, IPAddress, Port and Bind are read only by Open.
    ''' </summary>
    Friend _ComPrm As CommunicationParameter
    ''' <summary>
    ''' MakeMC3EHeader reads this again for each request, so route changes made while the channel is
    ''' open apply from the next request.
    ''' </summary>
    Friend _RoutePrm As RouteParameter


    ''' <summary>PLC機器メーカー名</summary>
    Public MustOverride ReadOnly Property VenderName As VenderNames

    ''' <summary>通信プロトコル名</summary>
    Public MustOverride ReadOnly Property ProtocolName As ProtocolNames


    ''' <summary>ブロックREAD</summary>
    Public MustOverride Function ReadDeviceBlock(ByVal Device As String,
                                                 ByVal size As Integer,
                                                 ByRef data As Short()) As Integer

    ''' <summary>ブロックWRITE</summary>
    Public MustOverride Function WriteDeviceBlock(ByVal Device As String,
                                                 ByVal size As Integer,
                                                 ByRef data As Short()) As Integer

    ''' <summary>デバイスON</summary>
    Public MustOverride Function SetBit(ByVal Device As String) As Integer

    ''' <summary>デバイスOFF</summary>
    Public MustOverride Function ResetBit(ByVal Device As String) As Integer

    ''' <summary>デバイスの値を反転</summary>
    Public MustOverride Function InverseBit(ByVal Device As String) As Integer

    ''' <summary>ランダムREAD</summary>
    Public MustOverride Function ReadDeviceRandom(ByVal DeviceList As String(),
                                                  ByVal size As Integer,
                                                  ByRef data As Short()) As Integer

    ''' <summary>ランダムWRITE</summary>
    Public MustOverride Function WriteDeviceRandom(ByVal DeviceList As String(),
                                                   ByVal size As Integer,
                                                   ByRef data As Short()) As Integer

    ''' <summary>デバイス情報の取得</summary>
    Public MustOverride Function GetAvailableDeviceInfo() As DeviceInformation()

    ''' <summary>デバイス名とビット数の分離およびデバイス検証</summary>
    Friend MustOverride Function SeparateDevice(ByVal Device As String, ByRef DevTyp As Integer,
                                                ByRef DevNum As Integer, ByRef BitNum As Integer) As Boolean

    ''' <summary>ビットデバイスの検証</summary>
    Public MustOverride Function IsBitDevice(ByVal Device As String) As Boolean

    ''' <summary>ワードデバイスの検証</summary>
    Public MustOverride Function IsWordDevice(ByVal Device As String) As Boolean

    ''' <summary>ワードデバイスにビットアドレスが使用できるかの検証</summary>
    Public MustOverride Function IsWordAvailable(ByVal Device As String) As Boolean

    ''' <summary>デバイス名の再構成</summary>
    Public MustOverride Function RemakeDevice(ByVal Device As String, Optional ByVal Offset As Integer = 0) As String

    ''' <summary>デバイス名の再構成(ワード形式強制)</summary>
    Public MustOverride Function RemakeDeviceWord(ByVal Device As String, ByVal Offset As Integer) As String

    ''' <summary>ワードデバイスの再構成(ビット指定の場合のみ)</summary>
    Public MustOverride Function AdjustWordDevice(ByVal Device As String) As String


    ''' <summary>通信パラメータ初期値設定(コンストラクタ)</summary>
    Public Sub New()
        _ComInfo.Sock = Nothing
        _ComInfo.ManEvt = Nothing
        _ComInfo.fOpened = False
        ' Both buffers are fixed at 8192 bytes, and every request and response has to fit in them.
        _ComInfo.Bufs = New Byte(DEF_BUFF_SIZE - 1) {}
        _ComInfo.Bufr = New Byte(DEF_BUFF_SIZE - 1) {}
        _ComInfo.Elapsed = 0
        _ComInfo.fLog = False
        ' The log folder defaults to the current user's desktop. SaveLoggingData also falls back
        ' to the desktop when LogPath cannot be combined into a path.
        _ComInfo.LogPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        ' In milliseconds. Open uses this value for the connect wait and also sets it as the
        ' socket send and receive timeout.
        _ComPrm.Timeout = 3000
        _ComPrm.IPAddress = "192.168.1.1"
        _ComPrm.Port = 5000
        _ComPrm.Bind = 0
        _ComPrm.fUdp = False
        _ComPrm.fAscii = False
        ' These route defaults go into every 3E header unchanged until the matching properties are
        ' set.
        _RoutePrm.Network = &H0
        _RoutePrm.PC = &HFF
        _RoutePrm.RequestIO = &H3FF
        _RoutePrm.RequestSTN = &H0
        _RoutePrm.CPUCheck = &H8
        _RoutePrm.DNA = &H0
        _RoutePrm.DA1 = &H0
        _RoutePrm.DA2 = &H0
        _RoutePrm.SourceAddress1 = &HFE
        _RoutePrm.CPU = &H1
    End Sub

    ''' <summary>通信ログの作成</summary>
    Public Overridable Property IsLogging As Boolean
        Get
            Return _ComInfo.fLog
        End Get
        Set(ByVal value As Boolean)
            ' Each open, send, receive and close event checks this flag when it happens. If it is
            ' switched on while already open, the current connection gets no "Connection Opened"
            ' line.
            _ComInfo.fLog = value
        End Set
    End Property

    ''' <summary>通信ログの保存先</summary>
    Public Overridable Property LogPath As String
        Get
            Return _ComInfo.LogPath
        End Get
        Set(ByVal value As String)
            ' Not validated here. If Path.Combine rejects the value, SaveLoggingData writes to the
            ' desktop instead.
            _ComInfo.LogPath = value
        End Set
    End Property

    ''' <summary>ソケットblocking状態の最大持続時間(msec)</summary>
    Public Overridable Property Timeout As Integer
        Get
            Return _ComPrm.Timeout
        End Get
        Set(ByVal Value As Integer)
            ' Can be changed while open, but the socket timeouts are set only in Open. The socket
            ' therefore sees a new value only after the next Open.
            _ComPrm.Timeout = Value
        End Set
    End Property

    ''' <summary>Target機器のIPアドレス</summary>
    Public Overridable Property IPAddress As String
        Get
            Return _ComPrm.IPAddress
        End Get
        Set(ByVal Value As String)
            ' Ignored silently while open. A string that IPAddress.TryParse rejects also leaves
            ' the previous address in place. Read the getter back to confirm the change.
            If Not IsOpened() Then
                Dim dummy As System.Net.IPAddress = Nothing
                If System.Net.IPAddress.TryParse(Value, dummy) Then
                    _ComPrm.IPAddress = Value
                End If
            End If
        End Set
    End Property

    ''' <summary>Target機器との接続ポート番号</summary>
    Public Overridable Property PortNumber As Integer
        Get
            Return _ComPrm.Port
        End Get
        Set(ByVal Value As Integer)
            If Not IsOpened() Then
                ' The mask keeps the low 16 bits. For example, 70000 (0x11170) becomes 4464
                ' (0x1170), and -1 becomes 65535.
                _ComPrm.Port = Value And &HFFFF
            End If
        End Set
    End Property

    ''' <summary>自Terminalバインドポート番号(UDPの場合のみ有効)</summary>
    Public Overridable Property BindPort As Integer
        Get
            Return _ComPrm.Bind
        End Get
        Set(ByVal Value As Integer)
            If Not IsOpened() Then
                ' Uses the same 16-bit mask as PortNumber. Only the UDP branch of Open binds to
                ' this port.
                _ComPrm.Bind = Value And &HFFFF
            End If
        End Set
    End Property

    ''' <summary>UDP通信かを示す値</summary>
    Public Overridable Property IsUdp As Boolean
        Get
            Return _ComPrm.fUdp
        End Get
        Set(ByVal Value As Boolean)
            If Not IsOpened() Then
                ' Fixed for the life of a connection. Open reads it to choose between a TCP stream
                ' with a timed connect and a UDP socket that is bound, then connected.
                _ComPrm.fUdp = Value
            End If
        End Set
    End Property

    ''' <summary>Asciiモードかを示す値</summary>
    Public Overridable Property IsAscii As Boolean
        Get
            Return _ComPrm.fAscii
        End Get
        Set(ByVal value As Boolean)
            If Not IsOpened() Then
                ' Locked while open. Every frame builder, the reply parser and the log formatter
                ' branch on fAscii, so one value has to hold for the whole connection.
                _ComPrm.fAscii = value
            End If
        End Set
    End Property

    ''' <summary>ネットワーク番号(0x00～0xFF)</summary>
    Public Overridable Property NetworkNumber As Integer
        Get
            Return _RoutePrm.Network
        End Get
        Set(ByVal Value As Integer)
            ' Route setters also work while open. The mask keeps the value within the single
            ' header byte that MakeMC3EHeader stores it in.
            _RoutePrm.Network = Value And &HFF
        End Set
    End Property


    ''' <summary>PC番号(0x00～0xFF)</summary>
    Public Overridable Property PCNumber As Integer
        Get
            Return _RoutePrm.PC
        End Get
        Set(ByVal Value As Integer)
            _RoutePrm.PC = Value And &HFF
        End Set
    End Property


    ''' <summary>要求先ユニットI/O番号(0x00～0x3FF)</summary>
    Public Overridable Property ReqUnitIONumber As Integer
        Get
            Return _RoutePrm.RequestIO
        End Get
        Set(ByVal Value As Integer)
            ' For example, 0x1234 is stored as 0x234. In binary it is sent as two little-endian
            ' bytes; in ASCII as four hex characters.
            _RoutePrm.RequestIO = Value And &H3FF
        End Set
    End Property

    ''' <summary>要求先ユニット局番(0x00～0x1F)</summary>
    Public Overridable Property ReqUnitStnNumber As Integer
        Get
            Return _RoutePrm.RequestSTN
        End Get
        Set(ByVal Value As Integer)
            ' For example, 0x25 is stored as 0x05. It is sent as one byte or two hex characters.
            _RoutePrm.RequestSTN = Value And &H1F
        End Set
    End Property


    ''' <summary>CPU監視時間(0x0000～0xFFFF 単位:250ms)</summary>
    Public Overridable Property CPUCheckTime As Integer
        Get
            Return _RoutePrm.CPUCheck
        End Get
        Set(ByVal Value As Integer)
            ' The default of 8 in 250 ms units gives 2 s. This value is written into each 3E
            ' request just after the length field.
            _RoutePrm.CPUCheck = Value And &HFFFF
        End Set
    End Property

    ''' <summary>要求先ユニットのDNA番号(0x00～0x7F)</summary>
    Public Overridable Property DNA As Integer
        Get
            Return _RoutePrm.DNA
        End Get
        Set(ByVal Value As Integer)
            ' The 7-bit mask maps 0x80 to 0 and 0xFF to 0x7F.
            _RoutePrm.DNA = Value And &H7F
        End Set
    End Property

    ''' <summary>要求先ユニット機番(0x00～0xFF)</summary>
    Public Overridable Property DA1 As Integer
        Get
            Return _RoutePrm.DA1
        End Get
        Set(ByVal Value As Integer)
            _RoutePrm.DA1 = Value And &HFF
        End Set
    End Property

    ''' <summary>要求先マルチCPUユニット番号(0x00～0xFF)</summary>
    Public Overridable Property DA2 As Integer
        Get
            Return _RoutePrm.DA2
        End Get
        Set(ByVal Value As Integer)
            _RoutePrm.DA2 = Value And &HFF
        End Set
    End Property

    ''' <summary>要求元ユニット機番(0x00～0xFF)</summary>
    ''' <remarks>TCP/IPにおいては通信システム内と同一数値となるよう機毎に設定が必要 </remarks>
    Friend Overridable Property SA1 As Integer
        Get
            Return _RoutePrm.SourceAddress1
        End Get
        Set(ByVal Value As Integer)
            ' Masked to one byte like the other route numbers. It is Friend, so only code in this
            ' assembly sets it.
            _RoutePrm.SourceAddress1 = Value And &HFF
        End Set
    End Property


    ''' <summary>通信路のOpen状態を返す</summary>
    ''' <returns>通信路がOpen状態にあればTrue, Closeしていれば False</returns>
    Public Overridable Function IsOpened() As Boolean
        ' fOpened is set only at the end of a successful Open and cleared only by Close. It does
        ' not change if the peer drops the connection.
        Return _ComInfo.fOpened
    End Function

    ''' <summary>コンポーネントで保持している通信パラメータを基に通信路をopenする</summary>
    ''' <returns><list type="bullet">
    ''' <item>RET_COMPLETED(0)     = 処理完了</item>
    ''' <item>RET_CONNECTION_TIMEOUT = 接続に失敗した</item>
    ''' </list>
    ''' </returns>
    Public Overridable Function Open() As Integer
        ' When already open, this returns success without reconnecting. Settings changed since
        ' then need a Close followed by an Open.
        If IsOpened() Then Return RET_COMPLETED
        If Not IsUdp Then
            Dim tout As Boolean = False
            ' A new socket and event are created for each attempt, so a late callback from an
            ' abandoned attempt cannot signal the next one.
            _ComInfo.Sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            _ComInfo.ManEvt = New ManualResetEvent(False)
            Try
                _ComInfo.ManEvt.Reset()
                _ComInfo.Sock.BeginConnect(IPAddress, PortNumber, New AsyncCallback(AddressOf ConnectionCallback), _ComInfo.ManEvt)
                ' WaitOne returns when the callback signals or after Timeout ms. The callback also
                ' fires when a connect is refused, which is why Connected is checked as well.
                If Not _ComInfo.ManEvt.WaitOne(Timeout, False) Then
                    tout = True
                ElseIf Not _ComInfo.Sock.Connected Then
                    tout = True
                End If
            Catch ex As Exception
                ' An exception thrown by BeginConnect is treated like a timed-out connect and
                ' returns the same code.
                tout = True
            End Try
            If tout Then
                ' Closing the socket abandons any pending connect. The event is disposed too, so
                ' the failed attempt leaves nothing open.
                _ComInfo.Sock.Close()
                _ComInfo.Sock = Nothing
                _ComInfo.ManEvt.Close()
                _ComInfo.ManEvt = Nothing
                Return RET_CONNECTION_TIMEOUT
            End If
        Else
            _ComInfo.Sock = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' Bind port 0 lets the system choose the local port. Connecting the UDP socket fixes
            ' the default peer, so Send and Receive need no endpoint. A bind port in use fails the
            ' same way as a TCP connect, and the socket is released.
            Try
                _ComInfo.Sock.Bind(New IPEndPoint(System.Net.IPAddress.Any, BindPort))
                _ComInfo.Sock.Connect(IPAddress, PortNumber)
            Catch ex As Exception
                _ComInfo.Sock.Close()
                _ComInfo.Sock = Nothing
                Return RET_CONNECTION_TIMEOUT
            End Try
        End If

        ' These timeouts limit each Send and Receive in SendData and ReceiveWithTimeoutChecking. A
        ' receive that times out throws there and is reported as RET_COMMUNICATION_TIMEOUT.
        _ComInfo.Sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, Timeout)
        _ComInfo.Sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, Timeout)
        ' Set only after the socket is connected and configured, so IsOpened never reports a
        ' half-built channel.
        _ComInfo.fOpened = True

        '通信ログを採取している場合は、Open connectionログを出力する
        If _ComInfo.fLog Then SaveLoggingData(0, 0)

        Return RET_COMPLETED
    End Function

    ''' <summary>非同期接続の完了を表すコールバック</summary>
    Private Sub ConnectionCallback(ByVal result As IAsyncResult)
        ' The callback can still run after Open has given up and closed the event, so it signals
        ' the event of its own attempt and ignores one that is already closed.
        Try
            CType(result.AsyncState, ManualResetEvent).Set()
        Catch ex As ObjectDisposedException
        End Try
    End Sub


    ''' <summary>通信路を閉じる</summary>
    ''' <returns>RET_COMPLETED:常に成功のため</returns>
    Public Overridable Function Close() As Integer

        'ソケットの終了
        If Not _ComInfo.Sock Is Nothing Then
            ' A "Connection Closed" log line is written only if a socket existed, so calling Close
            ' on a closed channel logs nothing.
            _ComInfo.Sock.Close()
            _ComInfo.Sock = Nothing
            '通信ログを採取している場合は、Close connectionログを出力する
            If _ComInfo.fLog Then SaveLoggingData(1, 0)
        End If

        ' Runs even when there was no socket, and fOpened is cleared in every case. Close can
        ' therefore be called any number of times and always returns success.
        If Not _ComInfo.ManEvt Is Nothing Then _ComInfo.ManEvt.Close()
        _ComInfo.ManEvt = Nothing
        _ComInfo.fOpened = False

        Return RET_COMPLETED
    End Function

    ''' <summary>前回処理の処理時間を返す(単位:ms)</summary>
    Public Function GetLastProcessingTime() As Long
        ' Returns the last value stored in _ComInfo.Elapsed. Among the methods shown here, only
        ' AccessDeviceRandom assigns it.
        Return _ComInfo.Elapsed
    End Function


    ''' <summary>デバイスの検定</summary>
    Public Overridable Function IsDevice(ByVal Device As String) As Boolean
        ' The zeros are passed to ByRef parameters, so VB gives SeparateDevice temporary
        ' variables. The parsed type, number and bit are discarded and only the Boolean result is
        ' kept.
        Return SeparateDevice(Device, 0, 0, 0)
    End Function

    ''' <summary>ランダムREAD/WRITEを1デバイス毎のブロックREAD/WRITE(1ワード)で行う</summary>
    ''' <remarks>Elapsed is the sum of the requests. The first failure ends the call with its code;
    ''' the entries before it are already read or written.</remarks>
    Friend Function AccessDeviceRandom(ByVal DeviceList As String(), ByVal size As Integer, ByRef data As Short(), ByVal fWrite As Boolean) As Integer
        ' A one-element array that is reused for each device, because the block calls take an
        ' array of words.
        Dim buf(0) As Short
        Dim retc As Integer
        Dim elapsed As Long = 0

        If Not IsOpened() Then Return RET_NOT_OPENED
        ' Checks that DeviceList holds exactly size names, that size is at least one and that data
        ' has room. Because size is at least one, the loop runs and retc is always assigned.
        If DeviceList.Length <> size OrElse size < 1 OrElse data.Length < size Then Return RET_INVALID_ARGUMENT

        For i As Integer = 0 To size - 1
            buf(0) = data(i)
            ' Each device is a separate one-word request, so n devices cost n round trips. On a
            ' read, each value lands at the same index as its device name.
            retc = If(fWrite, WriteDeviceBlock(DeviceList(i), 1, buf), ReadDeviceBlock(DeviceList(i), 1, buf))
            data(i) = buf(0)
            ' Adds whatever value the block call left in _ComInfo.Elapsed after it returned.
            elapsed += _ComInfo.Elapsed
            If retc <> 0 Then Exit For
        Next
        ' Replaces the time of the last single request with the total. For three requests of 5, 7
        ' and 6 ms, GetLastProcessingTime reports 18.
        _ComInfo.Elapsed = elapsed
        Return retc
    End Function

    ''' <summary>Bufs内容のデータを指定された長さだけ送信する</summary>
    ''' <returns>
    ''' RET_COMPLETED     = 送信データ長のデータ送信に成功した。
    ''' RET_SEND_FAILURED = 異常終了 送信データ長のデータ送信に失敗した。
    ''' </returns>
    Friend Overridable Function SendData(ByVal length As Integer) As Integer
        Try
            ' With no open socket, Sock is Nothing and this call throws; the exception is caught
            ' and returned as RET_SEND_FAILURED. length must not exceed the 8192-byte Bufs.
            If _ComInfo.Sock.Send(_ComInfo.Bufs, length, SocketFlags.None) > 0 Then
                '通信ログを採取している場合は、データを送信した時刻とその内容を記録する
                If _ComInfo.fLog Then SaveLoggingData(2, length)
                Return RET_COMPLETED
            Else                                        'timeout発生
                If _ComInfo.fLog Then SaveLoggingData(3, length)
            End If
        Catch ex As Exception
            If _ComInfo.fLog Then SaveLoggingData(3, length)
        End Try

        ' Reached both when the send count is zero and when an exception is thrown. Both cases log
        ' type 3 with the bytes that were attempted.
        Return RET_SEND_FAILURED
    End Function

    ''' <summary>受信バッファーに応答データを受信する</summary>
    ''' <returns>
    '''    RET_COMPLETED             = 処理完了
    '''    RET_COMMUNICATION_TIMEOUT = 異常終了 受信にタイムアウトした(receive timeout)
    ''' </returns>
    Friend Overridable Function ReceiveWithTimeoutChecking(ByRef RecvLen As Integer) As Integer
        ' Clears the buffer so that bytes beyond RecvLen read as zero rather than leftovers from
        ' an earlier, longer reply.
        Array.Clear(_ComInfo.Bufr, 0, _ComInfo.Bufr.Length)
        Try
            ' A single Receive returns whatever has arrived, up to 8192 bytes, and RecvLen is that
            ' count. RecvLen is left unchanged on failure. A zero return, which on TCP means the
            ' peer closed, is reported the same way as a timeout.
            Dim rlen As Integer = _ComInfo.Sock.Receive(_ComInfo.Bufr, _ComInfo.Bufr.Length, SocketFlags.None)
            If rlen > 0 Then
                RecvLen = rlen
                '通信ログを採取している場合は、データを受信した時刻とその内容を記録する
                If _ComInfo.fLog Then SaveLoggingData(4, rlen)
                Return RET_COMPLETED
            Else                                        'timeout発生
                If _ComInfo.fLog Then SaveLoggingData(5, 0)
            End If

        Catch ex As Exception
            If _ComInfo.fLog Then SaveLoggingData(5, 0)
        End Try
        ' Reached on a zero-byte receive and on any exception, including the socket's receive
        ' timeout. RecvLen keeps its previous value.
        Return RET_COMMUNICATION_TIMEOUT
    End Function


    '******************************************************************
    '*  通信ログ関係の処理
    '*-----------------------------------------------------------------
    ' 引数 : type = ログ種別, size = 記録するデータ長
    ' 機能説明
    '  DLL利用者が指定した場所にComLog_yyyyMMdd.logを生成
    '  通信実行時の時刻と送受信データをログファイルに出力する。
    '******************************************************************
    Friend Overridable Sub SaveLoggingData(ByVal type As Integer, ByVal size As Integer)

        ' The same local timestamp supplies both the line prefix and the date in the file name.
        ' Entries made after midnight therefore start a new file.
        Dim dt As DateTime = DateTime.Now       'ログ出力時刻
        Dim LogFileName As String               '書き込み対象のログファイル名
        Dim logfn As String                     '書き込み対象のログファイル名(フルパス)
        Dim k As Integer                        '作業用ローカル変数
        Dim blogline As New StringBuilder(DEF_BUFF_SIZE)

        '日付が変わった場合に生成する新しいファイルの名称
        LogFileName = "ComLog_" & dt.ToString("yyyyMMdd") & ".log"
        ' Path.Combine throws on a Nothing or invalid folder. In that case the log goes to the
        ' desktop rather than being lost.
        Try
            logfn = IO.Path.Combine(_ComInfo.LogPath, LogFileName)
        Catch ex As Exception
            logfn = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), LogFileName)
        End Try

        ' The colons are escaped so they appear literally, whatever the culture's time separator
        ' is.
        blogline.Append(dt.ToString("HH\:mm\:ss.fff "))

        ' Type codes are 0 open, 1 close, 2 send ok, 3 send failed, 4 receive ok and 5 receive
        ' failed.
        Select Case type
            Case 0
                blogline.AppendLine("Conn: Connection Opened.")
            Case 1
                blogline.AppendLine("Conn: Connection Closed.")
            Case 2, 3
                blogline.Append("Send: ")
                ' In ASCII mode the frame is shown as text, with control bytes written as
                ' bracketed names.
                If _ComPrm.fAscii Then      'ASCII通信時
                    For k = 0 To size - 1
                        ' Bytes below 32 index the 32 names in CtrlCodeNames, so 13 prints as [CR]
                        ' and 127 prints as [DEL].
                        If _ComInfo.Bufs(k) < 32 Then
                            blogline.Append(CtrlCodeNames(_ComInfo.Bufs(k)))
                        ElseIf _ComInfo.Bufs(k) = 127 Then
                            blogline.Append("[DEL]")
                        Else
                            blogline.Append(Chr(_ComInfo.Bufs(k)))
                        End If
                    Next
                    blogline.Append(" ")
                Else                        'バイナリ通信時
                    ' In binary mode each byte is written as two hex digits followed by a space.
                    ' For example, bytes 50 00 FF log as "50 00 FF (3byte)".
                    For k = 0 To size - 1
                        blogline.Append(_ComInfo.Bufs(k).ToString("X2") & " ")
                    Next
                End If
                blogline.Append("(" & size.ToString & "byte)")
                If type = 2 Then
                    blogline.AppendLine()
                Else
                    ' A failed send still dumps the frame and marks the line with a suffix, so the
                    ' rejected request stays visible.
                    blogline.AppendLine(" *Failured")
                End If
            Case 4
                blogline.Append("Recv: ")
                If _ComPrm.fAscii Then      'ASCII通信時
                    For k = 0 To size - 1
                        ' Uses the same conversion as the send dump, applied to Bufr and the
                        ' received byte count.
                        If _ComInfo.Bufr(k) < 32 Then
                            blogline.Append(CtrlCodeNames(_ComInfo.Bufr(k)))
                        ElseIf _ComInfo.Bufr(k) = 127 Then
                            blogline.Append("[DEL]")
                        Else
                            blogline.Append(Chr(_ComInfo.Bufr(k)))
                        End If
                    Next
                    blogline.Append(" ")
                Else                        'バイナリ通信時
                    For k = 0 To size - 1
                        blogline.Append(_ComInfo.Bufr(k).ToString("X2") & " ")
                    Next
                End If
                blogline.AppendLine("(" & size.ToString & "byte)")
            Case 5
                blogline.AppendLine("Recv: Failured.")
            ' An unknown type returns before the file is touched, so nothing is written.
            Case Else
                Return
        End Select

        Try
            ' AppendAllText creates the file if it is missing. Write errors are swallowed, so
            ' logging never changes a communication result.
            IO.File.AppendAllText(logfn, blogline.ToString)
        Catch ex As Exception
        End Try

    End Sub


    '----------------------------------------------------------------------------
    ' MC protocol 3E frame (PLC_MCKV, PLC_SLMP)
    '----------------------------------------------------------------------------
    ''' <summary>送信バッファをクリアし、3Eフレームのヘッダー(サブヘッダー～サブコマンド)を作成する</summary>
    ''' <returns>要求データの開始位置(Binary:15, ASCII:30)</returns>
    Friend Function MakeMC3EHeader(ByVal cmd As Integer, ByVal subcmd As Integer) As Integer
        ' The whole buffer is cleared first, so bytes the header skips (byte 1 and the length
        ' bytes 7 and 8 in binary) start as zero until ExchangeMC3E fills the length.
        Array.Clear(_ComInfo.Bufs, 0, _ComInfo.Bufs.Length)
        ' The route and CPUCheckTime go into every request; the data length is left for
        ' ExchangeMC3E, which knows the final length.
        If _ComPrm.fAscii Then
            ' Character positions are "5000" at 0, network at 4, PC at 6, I/O at 8, station at 12,
            ' the "0000" length placeholder at 14, timer at 18, command at 22 and subcommand at
            ' 26. That makes 30 characters.
            Dim head As String = "5000" & _RoutePrm.Network.ToString("X2") & _RoutePrm.PC.ToString("X2") &
                _RoutePrm.RequestIO.ToString("X4") & _RoutePrm.RequestSTN.ToString("X2") & "0000" &
                _RoutePrm.CPUCheck.ToString("X4") & cmd.ToString("X4") & subcmd.ToString("X4")
            ' GetBytes returns the number of bytes written, which is 30. The caller appends
            ' request data from that index.
            Return Encoding.ASCII.GetBytes(head, 0, head.Length, _ComInfo.Bufs, 0)
        End If
        ' Binary layout: byte 0 is 0x50, byte 1 is left zero, bytes 2 and 3 hold network and PC,
        ' bytes 4 and 5 the I/O number, byte 6 the station, bytes 7 and 8 the length, bytes 9 and
        ' 10 the timer, then the command and subcommand.
        _ComInfo.Bufs(0) = &H50
        _ComInfo.Bufs(2) = _RoutePrm.Network
        _ComInfo.Bufs(3) = _RoutePrm.PC
        ' Uses the Integer overload of CopyMemory with length 2, which writes the low two bytes
        ' low byte first. For example, 0x3FF becomes FF 03.
        CopyMemory(_ComInfo.Bufs, 4, _RoutePrm.RequestIO, 2)
        _ComInfo.Bufs(6) = _RoutePrm.RequestSTN
        ' Bytes 7 and 8 are skipped here because ExchangeMC3E writes the length there once the
        ' frame is complete.
        CopyMemory(_ComInfo.Bufs, 9, _RoutePrm.CPUCheck, 2)
        CopyMemory(_ComInfo.Bufs, 11, cmd, 2)
        CopyMemory(_ComInfo.Bufs, 13, subcmd, 2)
        Return 15
    End Function

    ''' <summary>3Eフレームの要求を送信し、応答のサブヘッダー・データ長・終了コードを検査する</summary>
    ''' <param name="length">要求フレームの全長</param>
    ''' <param name="dataIdx">応答データの開始位置</param>
    ''' <param name="dataWords">応答データのワード数</param>
    ''' <returns>0:正常, RET_*:通信異常, それ以外:PLCの終了コード</returns>
    Friend Function ExchangeMC3E(ByVal length As Integer, ByRef dataIdx As Integer, ByRef dataWords As Integer) As Integer
        ' Expects Bufs to hold a complete request of length bytes, built by MakeMC3EHeader plus
        ' request data. On success the reply data starts at Bufr(dataIdx).
        Dim retc As Integer, rlen As Integer
        ' One word is 2 bytes in binary and 4 hex characters in ASCII. The length field stands
        ' one word before the monitoring timer (request) or the end code (response), and counts
        ' from there to the end.
        Dim w As Integer = If(_ComPrm.fAscii, 4, 2)
        Dim lenPos As Integer = If(_ComPrm.fAscii, 14, 7)

        If _ComPrm.fAscii Then
            ' For example, a 42-character ASCII frame counts from index 18, giving 42 − 14 − 4 =
            ' 24, which is written as "0018" at index 14.
            Encoding.ASCII.GetBytes((length - lenPos - w).ToString("X4"), 0, 4, _ComInfo.Bufs, lenPos)
        Else
            ' For example, a 21-byte binary frame gives 21 − 7 − 2 = 12, which is written as 0C 00
            ' at byte 7.
            CopyMemory(_ComInfo.Bufs, lenPos, length - lenPos - w, 2)
        End If
        retc = SendData(length)
        If retc <> 0 Then Return retc
        ' Both the send and the receive failures are returned unchanged, and dataIdx and dataWords
        ' are left unset.
        retc = ReceiveWithTimeoutChecking(rlen)
        If retc <> 0 Then Return retc

        ' The reply must reach past the end code, which needs 11 bytes in binary or 22 characters
        ' in ASCII, before any field is read.
        If rlen < lenPos + 2 * w Then Return RET_RECV_LENGTH_ERROR
        Try
            ' Subheader D0 00 (binary) or "D000" (ASCII).
            If GetMC3EWord(0) <> If(_ComPrm.fAscii, &HD000S, &HD0S) Then Return RET_HEADER_INFO_ERROR
            ' The masks turn the signed word from GetMC3EWord into 0–65535. For a 15-byte binary
            ' reply the length field must equal 15 − 9 = 6.
            If (GetMC3EWord(lenPos) And &HFFFF) <> rlen - lenPos - w Then Return RET_RECV_LENGTH_ERROR
            retc = GetMC3EWord(lenPos + w) And &HFFFF
        Catch ex As Exception
            ' In ASCII mode, characters that are not hex digits make Convert throw, and that is
            ' reported as a header error.
            Return RET_HEADER_INFO_ERROR
        End Try
        dataIdx = lenPos + 2 * w
        ' A 15-byte binary reply gives dataIdx 11 and (15 − 11) \ 2 = 2 words. A 30-character
        ' ASCII reply gives dataIdx 22 and (30 − 22) \ 4 = 2 words.
        dataWords = (rlen - dataIdx) \ w
        ' A non-zero end code is returned as it is; the error information after it is not used.
        Return retc
    End Function

    ''' <summary>ビット単位の書き込みデータ1点を送信バッファにセットする</summary>
    ''' <returns>セットした次の位置</returns>
    Friend Function SetMC3EPoint(ByVal idx As Integer, ByVal fset As Boolean) As Integer
        ' ASCII "1"/"0"; binary packs two points a byte, the first in the high nibble.
        If _ComPrm.fAscii Then
            ' In either mode the point takes one buffer position, so the caller continues at the
            ' returned idx + 1.
            _ComInfo.Bufs(idx) = If(fset, AscW("1"c), AscW("0"c))
        Else
            _ComInfo.Bufs(idx) = If(fset, &H10, 0)
        End If
        Return idx + 1
    End Function

    ''' <summary>受信バッファのidx位置から1ワード(Binary:2byte, ASCII:16進4文字)を取り出す</summary>
    Friend Function GetMC3EWord(ByVal idx As Integer) As Short
        If _ComPrm.fAscii Then
            ' Four hex characters are parsed with the first character as the most significant.
            ' "FFFF" returns −1, so callers mask with &HFFFF to get 65535.
            Return Convert.ToInt16(Encoding.ASCII.GetString(_ComInfo.Bufr, idx, 4), 16)
        End If
        ' Reads two bytes in the platform's byte order. On little-endian hardware, bytes D0 00
        ' give 0x00D0.
        Return BitConverter.ToInt16(_ComInfo.Bufr, idx)
    End Function

    '----------------------------------------------------------------------------
    ' Copy Memory Method
    '----------------------------------------------------------------------------
    ''' <summary>short型をLenバイト分バイト配列へコピーする</summary>
    Protected Overridable Sub CopyMemory(ByRef Destination As Byte(), ByVal DestIdx As Integer, ByVal Source As Short, Optional ByVal Length As Integer = 2)
        ' Writes the low byte first on little-endian hardware. With Length 1 only the low byte is
        ' stored and the next position is left unchanged.
        Dim temp As Byte() = BitConverter.GetBytes(Source)
        Destination(DestIdx) = temp(0)
        If Length >= 2 Then Destination(DestIdx + 1) = temp(1)
    End Sub

    ''' <summary>バイト配列からshort型変数へコピーする</summary>
    Protected Overridable Sub CopyMemory(ByRef Destination As Short, ByVal Source As Byte(), ByVal SrcIndex As Integer)
        ' Reads two bytes starting at SrcIndex. SrcIndex must leave at least two bytes in Source.
        Destination = BitConverter.ToInt16(Source, SrcIndex)
    End Sub

    ''' <summary>int型(4byte)をLenバイト分バイト配列へコピーする</summary>
    Protected Overridable Sub CopyMemory(ByRef Destination As Byte(), ByVal DestIdx As Integer, ByVal Source As Integer, Optional ByVal Length As Integer = 4)
        ' Writes 1 to 4 low-order bytes. Values passed with length 2 must fit in 16 bits: 0x12345
        ' would be stored as 45 23, and the top byte would be lost.
        Dim temp As Byte() = BitConverter.GetBytes(Source)
        Destination(DestIdx) = temp(0)
        If Length >= 2 Then
            Destination(DestIdx + 1) = temp(1)
            If Length >= 3 Then
                Destination(DestIdx + 2) = temp(2)
                If Length >= 4 Then
                    Destination(DestIdx + 3) = temp(3)
                End If
            End If
        End If
    End Sub

    ''' <summary>バイト配列からint型変数へコピーする</summary>
    Protected Overridable Sub CopyMemory(ByRef Destination As Integer, ByVal Source As Byte(), ByVal SrcIndex As Integer)
        ' Reads four bytes starting at SrcIndex. SrcIndex must leave at least four bytes in
        ' Source.
        Destination = BitConverter.ToInt32(Source, SrcIndex)
    End Sub

    ''' <summary>int(4byte)型をshort型へコピー</summary>
    Protected Overridable Sub CopyMemory(ByRef Destination As Short, ByVal Source As Integer)
        ' Keeps only the low 16 bits without an overflow check. For example, 0x12345 becomes
        ' 0x2345, and 0xFFFF becomes −1.
        Dim temp As Byte() = BitConverter.GetBytes(Source)
        Destination = BitConverter.ToInt16(temp, 0)
    End Sub

End Class
