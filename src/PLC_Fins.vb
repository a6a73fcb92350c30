''' <summary>
''' Reads and writes PLC memory over FINS, carried either by UDP or by TCP inside the FINS/TCP
''' wrapper, starting from textual addresses such as D00100, D00100.05, TN0010 or E3_00200. Each
''' public call parses its addresses with SeparateDevice into an internal type number, an element
''' number and a bit number. It then builds a request in the shared send buffer _ComInfo.Bufs:
''' MakeHeaderAndCommandData writes the headers, SetSendBufForDeviceInfo and SetSendBufForSizeInfo
''' append the parameters, and SetFinsTCPHeaderLength patches the length last. SendData,
''' ReceiveWithTimeoutChecking and CheckHeaderData exchange and validate one reply in _ComInfo.Bufr,
''' and each operation leaves its duration in _ComInfo.Elapsed. Over TCP, Open must complete a node
''' address exchange first, because the node it receives is written as SA1 into every later request.
''' </summary>
<ComClass()>
Public Class PLC_Fins
    Inherits PLCComm

    ''' <summary>EMバンク番号の最大値(E0～E18)</summary>
    Private Const MAX_EM_BANK As Integer = &H18
    ''' <summary>ワードデバイスのタイプ(ビットタイプ + 100)</summary>
    Private Const DEV_WORD_W As Integer = 101
    ''' <summary>
    ''' Type numbers used throughout the class: bit addresses get 0 for plain numbers, 1 for W, 2
    ''' for H, 3 for A, 6 for D, 7 for the current E bank and 8 plus the bank for banked E. Each
    ''' word counterpart below adds 100 to its bit type, and 100 alone is a plain numeric word.
    ''' Types 4 and 5 are timer and counter flags, which never carry a bit number, and 104 and 105
    ''' are their present values.
    ''' </summary>
    Private Const DEV_WORD_H As Integer = 102
    Private Const DEV_WORD_A As Integer = 103
    Private Const DEV_WORD_T As Integer = 104
    Private Const DEV_WORD_C As Integer = 105
    Private Const DEV_WORD_D As Integer = 106
    Private Const DEV_WORD_E As Integer = 107
    ''' <summary>
    ''' Banked words use DEV_WORD_E0 plus the bank, so banks 0 to MAX_EM_BANK map to types 108 to
    ''' 132, the same upper bound that SeparateDevice accepts and that GetDeviceCode covers.
    ''' </summary>
    Private Const DEV_WORD_E0 As Integer = 108

    ''' <summary>
    ''' Defaults are set on the shared parameters before any Open: Port 9600 and fAscii False. Every
    ''' frame builder in this class writes binary bytes only.
    ''' </summary>
    Public Sub New()
        _ComPrm.Port = 9600
        _ComPrm.fAscii = False
    End Sub

#Region "IPropertyプロパティー定義部"

    ''' <summary>通信ユニットメーカー名(OMRON)</summary>
    Public Overrides ReadOnly Property VenderName As VenderNames
        Get
            Return VenderNames.OMRON
        End Get
    End Property

    ''' <summary>通信プロトコル名(FINS)</summary>
    Public Overrides ReadOnly Property ProtocolName As ProtocolNames
        Get
            Return ProtocolNames.FINS
        End Get
    End Property

    ''' <summary>ログの記録 True:有り False:無し</summary>
    Public Overrides Property IsLogging As Boolean
        Get
            Return MyBase.IsLogging
        End Get
        Set(value As Boolean)
            MyBase.IsLogging = value
        End Set
    End Property

    ''' <summary>ログファイルルパス</summary>
    Public Overrides Property LogPath As String
        Get
            Return MyBase.LogPath
        End Get
        Set(value As String)
            MyBase.LogPath = value
        End Set
    End Property

    ''' <summary>通信タイムアウト値(mS)</summary>
    Public Overrides Property Timeout As Integer
        Get
            Return MyBase.Timeout
        End Get
        Set(value As Integer)
            MyBase.Timeout = value
        End Set
    End Property

    ''' <summary>IPアドレス</summary>
    Public Overrides Property IPAddress As String
        Get
            Return MyBase.IPAddress
        End Get
        Set(value As String)
            MyBase.IPAddress = value
        End Set
    End Property

    ''' <summary>ポート番号</summary>
    Public Overrides Property PortNumber As Integer
        Get
            Return MyBase.PortNumber
        End Get
        Set(value As Integer)
            MyBase.PortNumber = value
        End Set
    End Property

    ''' <summary>トランスポートプロトコル (True:UDP,False:TCP)</summary>
    Public Overrides Property IsUdp As Boolean
        Get
            Return MyBase.IsUdp
        End Get
        Set(value As Boolean)
            ' Chosen before Open. Open runs the node exchange only when this is False, and
            ' MakeHeaderAndCommandData, SetFinsTCPHeaderLength and CheckHeaderData each test it
            ' per call to add, patch or expect the 16-byte FINS/TCP header.
            MyBase.IsUdp = value
        End Set
    End Property

    ''' <summary>宛先ネットワーイク No(1-127)</summary>
    Public Overrides Property DNA As Integer
        Get
            ' MakeHeaderAndCommandData casts this with CByte into the destination network byte of
            ' every request, so a new value applies from the next call. The same holds for DA1 and
            ' DA2 below.
            Return MyBase.DNA
        End Get
        Set(value As Integer)
            MyBase.DNA = value
        End Set
    End Property

    ''' <summary>宛先ノード No(1-63)</summary>
    Public Overrides Property DA1 As Integer
        Get
            Return MyBase.DA1
        End Get
        Set(value As Integer)
            MyBase.DA1 = value
        End Set
    End Property

    ''' <summary>宛先ユニット番号(0-31)</summary>
    Public Overrides Property DA2 As Integer
        Get
            Return MyBase.DA2
        End Get
        Set(value As Integer)
            MyBase.DA2 = value
        End Set
    End Property

#End Region

#Region "IReadWriteプロパティー定義部"

    ''' <summary>PLC上のワード(*1)または8ビットバイトデバイス(*2)から連続してデータを読み出す。(枠-Bの場合、枠を設定してください)
    ''' </summary>
    ''' <param name="Device">デバイス番号(例外で理由が返ります)</param>
    ''' <param name="size">読み出しサイズ ワードデバイス[word]、バイトデバイス[bytes]</param>
    ''' <param name="data">読み出されるデータ（ワードまたはバイト単位）</param>
    ''' <returns>エラーコード(完了:0 失敗:0以外)</returns>
    ''' <remarks>読み出しサイズ size 及び バッファサイズ data.Length の許容範囲 1...MAX_WORD_BLOCK_SIZE</remarks>
    Public Overrides Function ReadDeviceBlock(Device As String, size As Integer, ByRef data() As Short) As Integer
        Dim DevTyp As Integer, DevNum As Integer, BitNum As Integer
        Dim totalwordno As Integer
        Dim wordno As Integer
        Dim replybytes As Integer
        Dim rcvlen As Integer
        Dim endcode As Short
        Dim rcvidx As Integer, datalen As Integer
        Dim retc As Integer
        Dim idx As Integer
        Dim wktime As Stopwatch
        Dim tmp As Short

        '***未接続
        If Not IsOpened() Then
            Return RET_NOT_OPENED
        End If

        '***文字列解析
        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) OrElse size < 1 OrElse data.Length < size Then
            Return RET_INVALID_ARGUMENT
        End If
        ' Only word types (100 and above) are block-read. A bit address such as D00100.05 parses
        ' as type 6 and ends here, and so do the flag types 4 and 5.
        If DevTyp < 100 Then
            Return RET_DEVICE_CODE_ERROR
        End If

        totalwordno = 0
        ' Each request asks for at most 999 elements. For example, size 2000 starting at D00100
        ' goes out as chunks of 999, 999 and 2, at addresses 100, 1099 and 2098.
        Const MAX_BLOCK_SIZE As Integer = 999
        wktime = Stopwatch.StartNew()
        ' The read command &H101 and all header bytes are written once. idx marks where the
        ' parameters begin (28 over TCP, 12 over UDP), so each chunk rewrites only the bytes from
        ' idx onward.
        idx = MakeHeaderAndCommandData(&H101)
        While size > 0
            If size < MAX_BLOCK_SIZE Then
                wordno = size
            Else
                wordno = MAX_BLOCK_SIZE
            End If
            '-----------------------------
            '送信するデータブロックを作成
            '-----------------------------
            Dim idxsnd As Integer = idx
            If DevTyp = 4 OrElse DevTyp = 5 Then
                replybytes = wordno
            Else
                replybytes = wordno * 2
            End If

            '---デバイス情報をセットする
            idxsnd = SetSendBufForDeviceInfo(idxsnd, DevTyp, DevNum, BitNum)
            '---データ長をセットする
            idxsnd = SetSendBufForSizeInfo(idxsnd, wordno)

            ' This must follow the parameters because the length is taken from the final frame
            ' end. A TCP read ends at 28 + 4 + 2 = 34, so the length field is 26.
            SetFinsTCPHeaderLength(idxsnd)

            '---------------------
            'データの送信を行う
            '---------------------
            retc = SendData(idxsnd)
            ' Once the stopwatch runs, every exit records Elapsed, so the time spent is visible
            ' even on failure. Words from earlier chunks stay in data.
            If retc <> 0 Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return retc
            End If

            '---------------------
            'データの受信を行う
            '---------------------
            retc = ReceiveWithTimeoutChecking(rcvlen)
            If retc <> 0 Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return retc
            End If

            ' CheckHeaderData checks that the reply answers this request. It yields rcvidx, the
            ' first data byte (30 over TCP, 14 over UDP), and datalen, the number of bytes after
            ' that point.
            retc = CheckHeaderData(rcvlen, endcode, rcvidx, datalen)
            If retc <> 0 Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return retc
            ElseIf endcode <> 0 Then
                ' A nonzero end code from the PLC becomes the return value, in the same Integer
                ' that carries the RET_ codes.
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                ' endcode is a Short, and the And with &HFFFF widens it to a non-negative
                ' Integer, so a code such as &H8000 is returned as 32768 rather than -32768.
                Return (endcode And &HFFFF)
            End If

            ' datalen from CheckHeaderData must cover at least the bytes this chunk
            ' expects. For example, 999 words need 1998 bytes. If it is short, the copy below
            ' would read past the real data.
            If replybytes > datalen Then
                ' Nothing from this chunk has been copied yet when this check fails.
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return RET_RECV_LENGTH_ERROR
            End If

            If DevTyp <> 4 AndAlso DevTyp <> 5 Then

                For wkidx As Integer = 0 To wordno - 1
                    ' CopyMemory takes the two bytes at rcvidx into tmp, and NetworkToHostOrder
                    ' turns the big-endian word into a host Short. For example, reply bytes 12 34
                    ' become &H1234.
                    CopyMemory(tmp, _ComInfo.Bufr, rcvidx)
                    data(totalwordno) = System.Net.IPAddress.NetworkToHostOrder(tmp)
                    totalwordno = totalwordno + 1
                    rcvidx = rcvidx + 2
                Next
            Else
                For wkidx As Integer = 0 To wordno - 1
                    data(totalwordno) = _ComInfo.Bufr(rcvidx)
                    totalwordno = totalwordno + 1
                    rcvidx = rcvidx + 1
                Next
            End If

            ' The next chunk starts right after the elements just read. totalwordno is not reset
            ' between chunks, so data fills in one continuous run.
            DevNum = DevNum + wordno
            size = size - wordno
        End While

        '受信に成功
        wktime.Stop()
        ' On success, Elapsed covers every chunk together with its round trip.
        _ComInfo.Elapsed = wktime.ElapsedMilliseconds
        Return 0

    End Function

    ''' <summary>PLC上のワード(1ワード)、バイトデバイス(1バイト)に対してデータの書き込みを行う([枠-B]の場合、枠を設定してください)
    ''' </summary>
    ''' <param name="Device">デバイス番号(例外で理由が返ります)</param>
    ''' <param name="size">書込みデータ数 ワードデバイス[word]、バイトデバイス[bytes]</param>
    ''' <param name="data">書き込にデータ（ワードまたはバイト単位）</param>
    ''' <returns>エラーコード(完了:0 失敗:0以外)</returns>
    ''' <remarks>書込みデータサイズ size 及び バッファサイズ data.Length の許容範囲 1...MAX_WORD_BLOCK_SIZE</remarks>
    Public Overrides Function WriteDeviceBlock(Device As String, size As Integer, ByRef data() As Short) As Integer
        Dim DevTyp As Integer, DevNum As Integer, BitNum As Integer
        Dim totalwordno As Integer
        Dim wordno As Integer
        Dim idx As Integer
        Dim rcvlen As Integer, endcode As Short, rcvidx As Integer, datalen As Integer
        Dim retc As Integer
        Dim wktime As Stopwatch
        '***未接続
        If Not IsOpened() Then
            Return RET_NOT_OPENED
        End If

        '***文字列解析
        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) OrElse size < 1 OrElse data.Length < size Then
            Return RET_INVALID_ARGUMENT
        End If
        ' Bit addresses are written through SetBit and ResetBit instead, so only word types pass
        ' this point.
        If DevTyp < 100 Then
            Return RET_DEVICE_CODE_ERROR
        End If

        totalwordno = 0
        ' Write chunks hold at most 996 words, so size 2000 becomes 996, 996 and 8. A failing
        ' chunk returns at once, and the chunks before it remain written in the PLC.
        Const MAX_BLOCK_SIZE As Integer = 996
        wktime = Stopwatch.StartNew()
        ' &H102 is the write command. WriteBitDevice builds the same command with a bit address
        ' and a single data byte.
        idx = MakeHeaderAndCommandData(&H102)
        While size > 0
            If size < MAX_BLOCK_SIZE Then
                wordno = size
            Else
                wordno = MAX_BLOCK_SIZE
            End If
            '送信データの作成
            Dim idxsnd As Integer = idx
            '---デバイス情報をセットする
            idxsnd = SetSendBufForDeviceInfo(idxsnd, DevTyp, DevNum, BitNum)
            '---データ長をセットする
            idxsnd = SetSendBufForSizeInfo(idxsnd, wordno)

            '---コマンドデータ
            Dim wkdata As Short
            For wkidx As Integer = 0 To wordno - 1
                ' NetworkToHostOrder and HostToNetworkOrder perform the same byte conversion, so
                ' each Short lands in the frame high byte first. For example, &H1234 is sent as 12
                ' 34.
                wkdata = System.Net.IPAddress.NetworkToHostOrder(data(totalwordno))
                CopyMemory(_ComInfo.Bufs, idxsnd, wkdata, 2)
                totalwordno = totalwordno + 1
                idxsnd = idxsnd + 2
            Next

            ' This is set after the data words so that the length covers them. A 996-word chunk
            ' over TCP ends at 28 + 6 + 1992 = 2026, giving a length of 2018.
            SetFinsTCPHeaderLength(idxsnd)

            '送信
            retc = SendData(idxsnd)
            If retc <> 0 Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return retc
            End If
            '受信
            retc = ReceiveWithTimeoutChecking(rcvlen)
            If retc <> 0 Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return retc
            End If

            ' A write reply carries no data, so only the header and end code are examined, and
            ' rcvidx and datalen go unused.
            retc = CheckHeaderData(rcvlen, endcode, rcvidx, datalen)

            If retc <> 0 Then  '異常検知(通信エラー)
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return retc
            ElseIf endcode <> 0 Then '異常完了時のエラーコード
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return (endcode And &HFFFF)
            End If
            ' The next chunk continues at the element after the last one written, and totalwordno
            ' keeps walking data.
            DevNum = DevNum + wordno
            size = size - wordno
        End While
        '書き込みOK
        wktime.Stop()
        _ComInfo.Elapsed = wktime.ElapsedMilliseconds
        Return 0
    End Function

    ''' <summary>PLC上のビット回路に対してビットデータのON動作を行う</summary>
    ''' <param name="Device">デバイス番号(例外で理由が返ります)</param>
    ''' <returns>エラーコード(完了:0 失敗:0以外)</returns>
    ''' <remarks></remarks>
    Public Overrides Function SetBit(Device As String) As Integer
        ' Sends a one-element write with data byte 1. WriteBitDevice accepts only bit addresses
        ' such as D00100.05.
        Return WriteBitDevice(Device, True)
    End Function

    ''' <summary>PLC上のビット回路に対してビットデータのOFF動作を行う</summary>
    ''' <param name="Device">デバイス番号(例外で理由が返ります)</param>
    ''' <returns>エラーコード(完了:0 失敗:0以外)</returns>
    ''' <remarks></remarks>
    Public Overrides Function ResetBit(Device As String) As Integer
        ' The same request as SetBit, with data byte 0.
        Return WriteBitDevice(Device, False)
    End Function

    ''' <summary>PLC上のビット回路の反転動作を行う</summary>
    ''' <param name="Device">デバイス番号(例外で理由が返ります)</param>
    ''' <returns>エラーコード(完了:0 失敗:0以外)</returns>
    ''' <remarks></remarks>
    Public Overrides Function InverseBit(Device As String) As Integer
        Dim DevTyp As Integer, DevNum As Integer, BitNum As Integer, BitMsk As Short
        Dim szDevice As String
        Dim data(0) As Short, elapse As Long, ErrorCode As Integer

        '***文字列解析
        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            Return RET_INVALID_ARGUMENT
        End If
        ' Only bit types reach the PLC: 0 to 32, excluding the flag types 4 and 5, which never
        ' have a bit number.
        If DevTyp < 0 OrElse DevTyp > 32 OrElse DevTyp = 4 OrElse DevTyp = 5 Then
            Return RET_DEVICE_CODE_ERROR
        End If

        '読み込み
        szDevice = Device.Substring(0, Device.IndexOf("."))
        ' Every type accepted above was parsed from a string containing '.', so cutting at the
        ' first '.' leaves the word that holds the bit. D00100.05 therefore reads D00100 as one
        ' word.
        ErrorCode = ReadDeviceBlock(szDevice, 1, data)
        If ErrorCode <> 0 Then
            Return ErrorCode
        End If
        ' Saved because WriteBitDevice overwrites Elapsed. It is added back below so the result
        ' covers both the read and the write.
        elapse = _ComInfo.Elapsed
        'ビットフラグを作る
        BitMsk = 1S << (BitNum And MAX_BIT_NUMBER)
        ' The choice rests on the word read a moment earlier in a separate request. For example,
        ' if bit 5 of data(0) is 1, a 0 is written, and otherwise a 1.
        If (data(0) And BitMsk) = 0 Then
            ErrorCode = WriteBitDevice(Device, True)
        Else
            ErrorCode = WriteBitDevice(Device, False)
        End If
        ' A failed write still reports the combined time of both requests.
        _ComInfo.Elapsed += elapse
        Return ErrorCode
    End Function

    ''' <summary>PLC上のワード(1ワード)、バイトデバイス(1バイト)に対してランダムに読み込みを行う
    ''' </summary>
    ''' <param name="DeviceList">デバイス番号(例外で理由が返ります)</param>
    ''' <param name="size">読み出しサイズ ワードデバイス[word]、バイトデバイス[bytes]</param>
    ''' <param name="data">読み出されるデータ（ワードまたはバイト単位）</param>
    ''' <returns>エラーコード(完了:0 失敗:0以外)</returns>
    ''' <remarks>読み出しサイズ size 及び バッファサイズ data.Length の許容範囲 1...MAX_WORD_RANDOM_SIZE</remarks>
    Public Overrides Function ReadDeviceRandom(DeviceList() As String, size As Integer, ByRef data() As Short) As Integer
        Dim totalwordno As Integer
        Dim wordno As Integer
        Dim replybytes As Integer
        Dim rcvlen As Integer
        Dim endcode As Short, rcvidx As Integer, datalen As Integer
        Dim retc As Integer
        Dim idx As Integer
        Dim tno As Integer
        Dim wktime As Stopwatch
        Dim tmp As Short

        '***未接続
        If Not IsOpened() Then
            ReadDeviceRandom = RET_NOT_OPENED
            Exit Function
        End If

        '***文字解析
        If DeviceList.Length <> size OrElse size < 1 OrElse data.Length < size Then
            ' DeviceList must hold exactly size entries, and data must have room for all of them.
            ReadDeviceRandom = RET_INVALID_ARGUMENT
            Exit Function
        End If
        ' Every address is parsed before anything is sent, so a bad entry in any position fails
        ' with nothing transmitted. Entries may mix areas and are not required to be consecutive.
        Dim DevType(size - 1) As Integer, DevNum(size - 1) As Integer, BitNum(size - 1) As Integer
        For wkidx As Integer = 0 To size - 1
            If Not SeparateDevice(DeviceList(wkidx), DevType(wkidx), DevNum(wkidx), BitNum(wkidx)) Then
                Return RET_INVALID_ARGUMENT
            End If
            If DevType(wkidx) < 100 Then
                Return RET_DEVICE_CODE_ERROR
            End If
        Next

        ' At most 167 addresses go in one request, so 400 addresses are sent as 167, 167 and 66.
        Const MAX_BLOCK_SIZE As Integer = 167
        wktime = System.Diagnostics.Stopwatch.StartNew
        ' &H104 reads several separate addresses in one request. Its parameters are only the
        ' 4-byte address items, with no element count.
        idx = MakeHeaderAndCommandData(&H104)

        ' tno walks the address list while requests are built, and totalwordno walks it while
        ' replies are parsed. Both advance by wordno per chunk, so they stay in step.
        tno = 0
        totalwordno = 0
        While size > 0
            '-----------------------------
            '送信するデータブロックを作成
            '-----------------------------
            If size < MAX_BLOCK_SIZE Then
                wordno = size
            Else
                wordno = MAX_BLOCK_SIZE
            End If

            Dim idxsnd As Integer = idx
            replybytes = 0
            ' Each address adds a 4-byte entry to the request. replybytes counts the reply
            ' bytes expected for it: 3 for a word entry and 2 for a one-byte flag.
            For wkidx As Integer = 0 To wordno - 1
                If DevType(tno) <> 4 AndAlso DevType(tno) <> 5 Then
                    replybytes = replybytes + 3
                Else
                    replybytes = replybytes + 2
                End If
                ' Each address is written with its own type, element number and bit number, so the
                ' items of one chunk may refer to different areas.
                idxsnd = SetSendBufForDeviceInfo(idxsnd, DevType(tno), DevNum(tno), BitNum(tno))
                tno = tno + 1
            Next

            ' Over TCP the frame ends at 28 + 4 per address, so a full chunk of 167 ends at 696
            ' and the length field is 688.
            SetFinsTCPHeaderLength(idxsnd)

            '---------------------
            'データの送信を行う
            '---------------------
            retc = SendData(idxsnd)
            If retc <> 0 Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return retc
            End If

            '---------------------
            'データの受信を行う
            '---------------------
            retc = ReceiveWithTimeoutChecking(rcvlen)
            If retc <> 0 Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return retc
            End If

            retc = CheckHeaderData(rcvlen, endcode, rcvidx, datalen)
            If retc <> 0 Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return retc
            ElseIf endcode <> 0 Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return endcode And &HFFFF
            End If
            ' If the reply holds fewer bytes than the entries asked for, nothing from this chunk
            ' is copied and the call fails.
            If replybytes > datalen Then
                wktime.Stop()
                _ComInfo.Elapsed = wktime.ElapsedMilliseconds
                Return RET_RECV_LENGTH_ERROR
            End If

            ' Each reply entry begins with one byte ahead of its data, so a word is read at rcvidx
            ' + 1 and rcvidx moves three bytes per word entry.
            For wordwk As Integer = 0 To wordno - 1
                If DevType(totalwordno) <> 4 AndAlso DevType(totalwordno) <> 5 Then
                    CopyMemory(tmp, _ComInfo.Bufr, rcvidx + 1)
                    data(totalwordno) = System.Net.IPAddress.NetworkToHostOrder(tmp)
                    rcvidx = rcvidx + 3
                Else
                    data(totalwordno) = _ComInfo.Bufr(rcvidx + 1)
                    rcvidx = rcvidx + 2
                End If
                totalwordno = totalwordno + 1
            Next
            ' DevNum is not advanced here because every entry already carries its own address.
            size = size - wordno
        End While

        wktime.Stop()
        _ComInfo.Elapsed = wktime.ElapsedMilliseconds
        Return 0

    End Function

    ''' <summary>PLC上のワード(1ワード)、バイトデバイス(1バイト)に対してランダムにデータの書き込みを行う</summary>
    ''' <param name="DeviceList">デバイス番号(例外で理由が返ります)</param>
    ''' <param name="size">書込みデータ数 ワードデバイス[word]、バイトデバイス[bytes]</param>
    ''' <param name="data">書き込にデータ（ワードまたはバイト単位）</param>
    ''' <returns>エラーコード(完了:0 失敗:0以外)</returns>
    ''' <remarks>書込みデータサイズ size 及び バッファサイズ data.Length の許容範囲 1...MAX_WORD_RANDOM_SIZE</remarks>
    Public Overrides Function WriteDeviceRandom(DeviceList() As String, size As Integer, ByRef data() As Short) As Integer
        ' totaltime collects the Elapsed value of each single write, since each call to
        ' WriteDeviceBlock resets it.
        Dim totaltime As Long = 0
        Dim buf(0) As Short
        Dim idx As Integer
        Dim errCode As Integer

        ' IsOpened is not tested here. The first WriteDeviceBlock call tests it and returns
        ' RET_NOT_OPENED.
        If DeviceList.Length <> size OrElse size < 1 OrElse data.Length < size Then
            WriteDeviceRandom = RET_INVALID_ARGUMENT
            Exit Function
        End If

        ' One single-word block write goes out per address, so n addresses take n round trips.
        ' Every entry must be a word address, because WriteDeviceBlock refuses bit types.
        For idx = 0 To size - 1
            buf(0) = data(idx)
            errCode = WriteDeviceBlock(DeviceList(idx), 1, buf)
            ' Elapsed is summed across the calls, including the one that failed.
            totaltime += _ComInfo.Elapsed
            ' The first failure stops the loop, and the entries before it are already written.
            If errCode <> 0 Then
                _ComInfo.Elapsed = totaltime
                Return errCode
            End If
        Next

        _ComInfo.Elapsed = totaltime
        Return 0
    End Function

    ''' <summary>通信ユニットに連結されているPLCで使用可能なデバイス一覧を取得する</summary>
    ''' <returns>デバイス情報テーブル配列(通信ユニットに接続されているPLCで使用可能なデバイスをデバイス一覧オブジェクト順に並べた配列)
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function GetAvailableDeviceInfo() As DeviceInformation()
        ' A new list is built on every call: ten fixed areas followed by one entry per EM bank, 35
        ' entries in all.
        Dim Lst As New List(Of DeviceInformation)
        Dim wkDvcInfo As DeviceInformation

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            .Name = "CIO"
            ' The empty ComName matches SeparateDevice, where an address with no letter prefix,
            ' such as 0100.05, falls to its Case Else as type 0 or 100.
            .ComName = ""
            .Description = "入出力リレー"
            .fHex = False
            .fBit = True
            .fWord = False
            .fWordBit = False
        End With
        Lst.Add(wkDvcInfo)

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            .Name = "W"
            .ComName = "W"
            .Description = "内部リレー"
            .fHex = False
            .fBit = True
            .fWord = False
            .fWordBit = False
        End With
        Lst.Add(wkDvcInfo)

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            .Name = "H"
            .ComName = "H"
            .Description = "保持リレー"
            .fHex = False
            .fBit = True
            .fWord = False
            .fWordBit = False
        End With
        Lst.Add(wkDvcInfo)

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            .Name = "A"
            .ComName = "A"
            .Description = "特殊リレー"
            .fHex = False
            .fBit = True
            .fWord = False
            .fWordBit = False
        End With
        Lst.Add(wkDvcInfo)

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            ' SeparateDevice parses T0010 or TS0010 as flag type 4 and TN0010 as word type 104.
            ' The counter entries below follow the same scheme with C, CS and CN.
            .Name = "T"
            .ComName = "T"
            .Description = "タイマ アップフラグ"
            .fHex = False
            .fBit = True
            .fWord = False
            .fWordBit = False
        End With
        Lst.Add(wkDvcInfo)

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            .Name = "TN"
            .ComName = "TN"
            .Description = "タイマ 現在値"
            .fHex = False
            .fBit = False
            .fWord = True
            .fWordBit = False
        End With
        Lst.Add(wkDvcInfo)

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            .Name = "C"
            .ComName = "C"
            .Description = "カウンタ アップフラグ"
            .fHex = False
            .fBit = True
            .fWord = False
            .fWordBit = False
        End With
        Lst.Add(wkDvcInfo)

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            .Name = "CN"
            .ComName = "CN"
            .Description = "カウンタ 現在値"
            .fHex = False
            .fBit = False
            .fWord = True
            .fWordBit = False
        End With
        Lst.Add(wkDvcInfo)

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            .Name = "D"
            .ComName = "D"
            .Description = "データメモリ"
            .fHex = False
            .fBit = False
            .fWord = True
            .fWordBit = True
        End With
        Lst.Add(wkDvcInfo)

        wkDvcInfo = New DeviceInformation
        With wkDvcInfo
            .Name = "E"
            .ComName = "E"
            .Description = "拡張データメモリ(カレント)"
            .fHex = False
            .fBit = False
            .fWord = True
            .fWordBit = True
        End With
        Lst.Add(wkDvcInfo)

        ' idx runs from 0 to MAX_EM_BANK and is named in hex, giving E0 to E9, EA to EF and E10 to
        ' E18. ComName ends in '_' because a banked address is written as E3_00200.
        For idx As Integer = 0 To MAX_EM_BANK
            wkDvcInfo = New DeviceInformation
            Dim dvc_wk_name As String = "E" & idx.ToString("X")
            With wkDvcInfo
                .Name = dvc_wk_name
                .ComName = dvc_wk_name & "_"
                .Description = "拡張データメモリ(" & dvc_wk_name & "バンク)"
                .fHex = False
                .fBit = False
                .fWord = True
                .fWordBit = True
            End With
            Lst.Add(wkDvcInfo)
        Next
        Return Lst.ToArray
    End Function

#End Region

#Region "デバイス解析"
    ''' <summary>デバイス文字列の解析</summary>
    ''' <param name="Device">デバイス名</param>
    ''' <param name="DevTyp">デバイスタイプ(必ず数値が返ります)</param>
    ''' <param name="DevNum">デバイス番号(必ず数値が返ります)</param>
    ''' <param name="BitNum">ビット番号(ビットデバイス以外は-1が返ります)</param>
    ''' <returns>成功/失敗</returns>
    ''' <remarks></remarks>
    Friend Overrides Function SeparateDevice(Device As String, ByRef DevTyp As Integer, ByRef DevNum As Integer, ByRef BitNum As Integer) As Boolean
        ' Any exception is caught below and turned into False, for example from an empty string, a
        ' missing number after the prefix, or a bit part that is not numeric. Callers therefore
        ' get a Boolean, never an exception.
        Try
            ' One part means a word or flag address and two parts mean a bit address. D00100.05
            ' splits into D00100 and 05, and three or more parts are refused.
            Dim wkDevice() As String = Device.Split(".".ToCharArray)
            Dim devTypStr As String
            Dim fBit As Boolean
            Select Case wkDevice.Length
                Case 1
                    fBit = False
                Case 2
                    fBit = True
                Case Else
                    Return False
            End Select

            ' Prefixes are matched without regard to case after this. Element and bit numbers are
            ' parsed as decimal.
            wkDevice(0) = wkDevice(0).ToUpper()
            devTypStr = wkDevice(0).Substring(0, 1)
            Select Case devTypStr
                Case "W"
                    If fBit Then
                        DevTyp = 1
                        ' For W, H, A and D, a bit address takes types 1, 2, 3 or 6, and the word
                        ' form takes the matching DEV_WORD_ constant with BitNum -1.
                        DevNum = Integer.Parse(wkDevice(0).Substring(1))
                        BitNum = Integer.Parse(wkDevice(1))
                    Else
                        DevTyp = DEV_WORD_W
                        DevNum = Integer.Parse(wkDevice(0).Substring(1))
                        BitNum = -1
                    End If
                Case "H"
                    If fBit Then
                        DevTyp = 2
                        DevNum = Integer.Parse(wkDevice(0).Substring(1))
                        BitNum = Integer.Parse(wkDevice(1))
                    Else
                        DevTyp = DEV_WORD_H
                        DevNum = Integer.Parse(wkDevice(0).Substring(1))
                        BitNum = -1
                    End If
                Case "A"
                    If fBit Then
                        DevTyp = 3
                        DevNum = Integer.Parse(wkDevice(0).Substring(1))
                        BitNum = Integer.Parse(wkDevice(1))
                    Else
                        DevTyp = DEV_WORD_A
                        DevNum = Integer.Parse(wkDevice(0).Substring(1))
                        BitNum = -1
                    End If
                Case "T"
                    Dim wk As String

                    ' A second letter N selects the present value (TN0010, type 104). S or a digit
                    ' selects the flag (TS0010 or T0010, type 4). A T address containing '.' is
                    ' refused.
                    If Not fBit Then
                        wk = wkDevice(0).Substring(1, 1)
                        Select Case wk
                            Case "N"
                                DevTyp = DEV_WORD_T
                                DevNum = Integer.Parse(wkDevice(0).Substring(2))
                                BitNum = -1
                            Case "S"
                                DevTyp = 4
                                DevNum = Integer.Parse(wkDevice(0).Substring(2))
                                BitNum = -1
                            Case Else
                                DevTyp = 4
                                DevNum = Integer.Parse(wkDevice(0).Substring(1))
                                BitNum = -1
                        End Select
                    Else
                        Return False
                    End If
                Case "C"
                    Dim wk As String
                    If Not fBit Then
                        ' Counters mirror timers: CN0010 is type 105, and CS0010 or C0010 is flag
                        ' type 5.
                        wk = wkDevice(0).Substring(1, 1)
                        Select Case wk
                            Case "N"
                                DevTyp = DEV_WORD_C
                                DevNum = Integer.Parse(wkDevice(0).Substring(2))
                                BitNum = -1
                            Case "S"
                                DevTyp = 5
                                DevNum = Integer.Parse(wkDevice(0).Substring(2))
                                BitNum = -1
                            Case Else
                                DevTyp = 5
                                DevNum = Integer.Parse(wkDevice(0).Substring(1))
                                BitNum = -1
                        End Select
                    Else
                        Return False
                    End If
                Case "D"
                    If fBit Then
                        DevTyp = 6
                        DevNum = Integer.Parse(wkDevice(0).Substring(1))
                        BitNum = Integer.Parse(wkDevice(1))
                    Else
                        DevTyp = DEV_WORD_D
                        DevNum = Integer.Parse(wkDevice(0).Substring(1))
                        BitNum = -1
                    End If

                Case "E"
                    Dim wkArry() As String
                    ' Without '_' the address is in the current bank (E00200 is type 107,
                    ' E00200.03 is type 7). With '_', the text between E and '_' is a hex bank, so
                    ' E3_00200 becomes type 111, while E1A_00200 (bank 26) fails the MAX_EM_BANK
                    ' test.
                    wkArry = wkDevice(0).Split("_".ToCharArray)
                    Select Case wkArry.Length
                        Case 1
                            '****カレント
                            If fBit Then
                                DevTyp = 7
                                DevNum = Integer.Parse(wkDevice(0).Substring(1))
                                BitNum = Integer.Parse(wkDevice(1))
                            Else
                                DevTyp = DEV_WORD_E
                                DevNum = Integer.Parse(wkDevice(0).Substring(1))
                                BitNum = -1
                            End If
                        Case 2
                            '****バンク設定
                            Dim BankNo As Integer = Integer.Parse(wkArry(0).Substring(1), System.Globalization.NumberStyles.HexNumber)
                            If BankNo >= 0 AndAlso BankNo <= MAX_EM_BANK Then
                                If fBit Then
                                    DevTyp = 8 + BankNo
                                    DevNum = Integer.Parse(wkArry(1))
                                    BitNum = Integer.Parse(wkDevice(1))
                                Else
                                    DevTyp = DEV_WORD_E0 + BankNo
                                    DevNum = Integer.Parse(wkArry(1))
                                    BitNum = -1
                                End If
                            Else
                                Return False
                            End If
                        Case Else
                            Return False
                    End Select

                Case Else
                    If fBit Then
                        DevTyp = 0
                        ' Anything else must be all digits: 0100.05 gives type 0 and 0100 gives
                        ' type 100. A letter prefix not handled above makes Integer.Parse throw,
                        ' and the exception is caught below.
                        DevNum = Integer.Parse(wkDevice(0))
                        BitNum = Integer.Parse(wkDevice(1))
                    Else
                        DevTyp = 100
                        DevNum = Integer.Parse(wkDevice(0))
                        BitNum = -1
                    End If
            End Select
            '****アドレスがマイナス
            If DevNum < 0 Then
                ' A leading '-' parses as a negative number and is refused here.
                Return False
            End If
            'ビット/ワードタイプ毎にテスト
            If DevTyp = 4 OrElse DevTyp = 5 Then
                ' The checks below tie the bit number to the type. Flags and words need -1, bit
                ' types need a bit number from 0 to MAX_BIT_NUMBER, and any other combination
                ' falls through to False.
                If BitNum = -1 Then
                    Return True
                End If
            ElseIf 0 <= DevTyp AndAlso DevTyp <= 32 Then
                '*ビットNoの範囲をチェック
                If BitNum < 0 OrElse BitNum > MAX_BIT_NUMBER Then
                Else
                    Return True
                End If
            ElseIf DevTyp >= 100 AndAlso DevTyp <= 132 Then
                If BitNum = -1 Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            ' Returning False leaves DevTyp, DevNum and BitNum holding whatever was assigned
            ' before the exception, so callers test only the result.
            Return False
        End Try
    End Function
#End Region

#Region "Device分析関数"
    ''' <summary>ビットデバイスかを返す</summary>
    ''' <param name="Device">デバイス</param>
    ''' <returns>true:ビットデバイス False:ワードデバイス</returns>
    ''' <remarks></remarks>
    Public Overrides Function IsBitDevice(Device As String) As Boolean
        Dim DevTyp, DevNum, BitNum As Integer

        ' This is True for a valid address with a bit number. Timer and counter flags such as
        ' T0010 carry -1, so they count as word devices here and in IsWordDevice.
        If SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            If BitNum <> -1 Then
                Return True
            End If
        End If
        Return False

    End Function

    ''' <summary>ワードデバイスかを返す</summary>
    ''' <param name="Device">デバイス</param>
    ''' <returns>true:ワードデバイス False:ビットデバイス</returns>
    ''' <remarks></remarks>
    Public Overrides Function IsWordDevice(Device As String) As Boolean
        Dim DevTyp, DevNum, BitNum As Integer

        ' This is True for every valid address without a bit number, flags included.
        ' IsWordAvailable narrows it to types 100 and above.
        If SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            If BitNum = -1 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>ワード(*1)で扱う(*2)ことが出来るのデバイスを返す</summary>
    ''' <param name="Device">デバイス</param>
    ''' <returns>true:ワードデバイス False:ビットデバイス</returns>
    ''' <remarks>(*1)１つのバイト(8ビット)で表現されるデバイスは除く</remarks>
    ''' <remarks>(*2)ワードデバイス同様にRead/Writeブロックル出来る</remarks>
    Public Overrides Function IsWordAvailable(Device As String) As Boolean
        Dim DevTyp, DevNum, BitNum As Integer

        If SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            ' Timer and counter flags (types 4 and 5) are byte devices, which block reads refuse.
            If BitNum = -1 AndAlso DevTyp >= 100 Then
                Return True
            End If
        End If
        Return False
    End Function
#End Region

#Region "Device管理関数"
    ''' <summary>
    ''' The address is parsed, then shifted by Offset in its own unit: bits for a bit address,
    ''' elements for a word or flag address. D00100 with Offset 3 becomes D00103, and unparsable
    ''' input or a negative result gives an empty string.
    ''' </summary>
    Public Overrides Function RemakeDevice(Device As String, Optional Offset As Integer = 0) As String
        Dim DevTyp As Integer, DevNo As Integer, BitNo As Integer
        If Not SeparateDevice(Device, DevTyp, DevNo, BitNo) Then
            Return ""
        End If
        Return RemakeDevice(DevTyp, DevNo, BitNo, Offset)

    End Function

    ''Device番号の再作成(オフセットをワード単位で行う)
    Public Overrides Function RemakeDeviceWord(Device As String, Offset As Integer) As String
        Dim DevTyp As Integer, DevNo As Integer, BitNo As Integer
        If Not SeparateDevice(Device, DevTyp, DevNo, BitNo) Then
            Return ""
        End If
        '****ビット型のときは、オフセット数をビット単位へ変換
        If DevTyp < 100 AndAlso DevTyp <> 4 AndAlso DevTyp <> 5 Then
            ' For bit addresses, RemakeDevice shifts by bits. A word offset is therefore
            ' scaled by BITS_PER_WORD so the same bit of a later word is returned. Timer and
            ' counter flags (types 4 and 5) are shifted directly, as RemakeDevice does.
            Offset = Offset * BITS_PER_WORD
        End If
        ' Because the offset is scaled by whole words, D00100.03 with Offset 2 becomes D00102.03,
        ' keeping bit 03.
        Return RemakeDevice(DevTyp, DevNo, BitNo, Offset)
    End Function


    ''' <summary>
    ''' Converts an address to the word that contains it. D00100.05 becomes D00100 (type 6 to 106),
    ''' and E3_00200.01 becomes E3_00200 (type 11 to 111). A word or flag address comes back
    ''' reformatted but otherwise unchanged.
    ''' </summary>
    Public Overrides Function AdjustWordDevice(Device As String) As String
        Dim DevTyp As Integer, DevNo As Integer, BitNo As Integer
        If Not SeparateDevice(Device, DevTyp, DevNo, BitNo) Then
            Return ""
        End If
        ' A bit address gives the word that holds it: the word type is the bit type + 100.
        If BitNo <> -1 Then
            DevTyp = DevTyp + 100
        End If
        ' BitNo must be -1 so that RemakeDevice takes its word branch for the new type.
        BitNo = -1
        Return RemakeDevice(DevTyp, DevNo, BitNo, 0)
    End Function
#End Region

#Region "Fins プライベートメソッド定義部"

    ''' <summary>FINS-TCPコマンドのヘッダーを作成する</summary>
    ''' <param name="cmd">送信する機能コード</param>
    ''' <returns>コマンドデータ開始位置</returns>
    ''' <remarks></remarks>
    Private Function MakeFinsTCPHeader(cmd As Integer) As Integer
        ' Fills the 16-byte FINS/TCP header at the start of Bufs: the 'FINS' marker, a length slot
        ' left for SetFinsTCPHeaderLength, the 4-byte command high byte first, and a zero error
        ' code. It returns 16. cmd is 2 for a wrapped FINS frame and 0 for the node address
        ' request.
        Dim idxsnd As Integer = 0

        With _ComInfo
            .Bufs(idxsnd + 0) = AscW("F"c)
            .Bufs(idxsnd + 1) = AscW("I"c)
            .Bufs(idxsnd + 2) = AscW("N"c)
            .Bufs(idxsnd + 3) = AscW("S"c)
            idxsnd = idxsnd + 4
            '---データ長
            idxsnd = idxsnd + 4
            '---コマンド区分
            CopyMemory(.Bufs, idxsnd, System.Net.IPAddress.HostToNetworkOrder(cmd), 4)
            ' The error code field is the last of the 16 bytes, so the caller's data starts right
            ' after it.
            idxsnd = idxsnd + 4
            'ここのコードでエラーコード設定
            CopyMemory(.Bufs, idxsnd, 0, 4)
            idxsnd = idxsnd + 4

        End With
        Return idxsnd
    End Function


    ''' <summary>送信バッファをクリアし、FINSヘッダーとコマンドを作成する</summary>
    ''' <param name="cmd">コマンドコード(MRC*256+SRC)</param>
    ''' <returns>パラメータ開始位置(TCP:28 UDP:12)</returns>
    ''' <remarks>TCPの場合はFINS/TCPヘッダー(FINS FRAME SEND)を前に付ける</remarks>
    Private Function MakeHeaderAndCommandData(cmd As Integer) As Integer
        Dim idxsnd As Integer = 0

        ' Clearing here makes the bytes that the code below never writes (offsets 1, 6, 8 and 9 of
        ' the FINS header) zero. It also wipes any parameters left over from a longer earlier
        ' request.
        Array.Clear(_ComInfo.Bufs, 0, _ComInfo.Bufs.Length)
        If Not IsUdp Then
            ' Over TCP the FINS header follows the 16-byte wrapper, so idxsnd becomes 16.
            idxsnd = MakeFinsTCPHeader(2)
        End If
        With _ComInfo
            ' ICF 80 (command, response required), RSV 0, GCT 2, then the destination from the
            ' route properties and the source: SNA 0, SA1 (the node from the FINS/TCP exchange,
            ' &HFE until then) and SA2 0. SID stays 0; CheckHeaderData compares the echoed SID
            ' and command with this request.
            .Bufs(idxsnd + 0) = &H80
            .Bufs(idxsnd + 2) = &H2
            ' CByte raises OverflowException for a route value outside 0 to 255, and nothing in
            ' this method catches it.
            .Bufs(idxsnd + 3) = CByte(DNA)
            .Bufs(idxsnd + 4) = CByte(DA1)
            .Bufs(idxsnd + 5) = CByte(DA2)
            .Bufs(idxsnd + 7) = CByte(SA1)
            ' cmd holds one command byte in its high half and one in its low half, so &H101 is
            ' written as 01 01 and &H104 as 01 04.
            .Bufs(idxsnd + 10) = CByte((cmd >> 8) And &HFF)
            .Bufs(idxsnd + 11) = CByte(cmd And &HFF)
        End With
        ' Returns 28 over TCP (16 + 12) and 12 over UDP, the offset where the command parameters
        ' start.
        Return idxsnd + 12
    End Function

    ''' <summary>FINS/TCPヘッダーのデータ長を設定する(UDPでは何もしない)</summary>
    ''' <param name="idx">送信フレームの全長</param>
    Private Sub SetFinsTCPHeaderLength(idx As Integer)
        ' UDP frames carry no FINS/TCP header, so there is no length to patch. Over TCP this must
        ' run after the last byte is in place. For example, a frame ending at 35 gets a length of
        ' 27.
        If IsUdp Then
            Return
        End If
        ' The length counts the bytes after the length field itself, high byte first.
        CopyMemory(_ComInfo.Bufs, 4, System.Net.IPAddress.HostToNetworkOrder(idx - 8), 4)
    End Sub

    ''' <summary>応答フレームのヘッダーを検査する</summary>
    ''' <param name="rcvLen">受信データ長</param>
    ''' <param name="endCode">終了コード(MRES*256+SRES)</param>
    ''' <param name="dataIdx">応答データの開始位置(TCP:30 UDP:14)</param>
    ''' <param name="dataLen">応答データのバイト数</param>
    ''' <returns>0:正常 RET_RECV_LENGTH_ERROR:長さ不足 RET_HEADER_INFO_ERROR:ヘッダー不正</returns>
    Private Function CheckHeaderData(rcvLen As Integer, ByRef endCode As Short, ByRef dataIdx As Integer, ByRef dataLen As Integer) As Integer
        Dim h As Integer = 0
        Dim i As Integer

        With _ComInfo
            If Not IsUdp Then
                ' A TCP reply needs at least the 16-byte wrapper before anything in it is read.
                If rcvLen < 16 Then
                    Return RET_RECV_LENGTH_ERROR
                End If
                ' Reads the 4-byte command field at offset 8. After byte-order conversion it must
                ' be 2, the value MakeHeaderAndCommandData sent, or the reply is refused.
                CopyMemory(i, .Bufr, 8)
                If .Bufr(0) <> AscW("F"c) Or .Bufr(1) <> AscW("I"c) Or .Bufr(2) <> AscW("N"c) Or
                   .Bufr(3) <> AscW("S"c) Or System.Net.IPAddress.NetworkToHostOrder(i) <> 2 Then
                    Return RET_HEADER_INFO_ERROR
                End If
                ' h is also where the FINS header sits in Bufs, because MakeFinsTCPHeader used the
                ' same 16 bytes. The echo checks below therefore compare matching offsets, and
                ' Bufs must still hold the request that was sent.
                h = 16
            End If
            ' The FINS response header is 12 bytes followed by a 2-byte end code, so at least 14
            ' bytes are needed over UDP and 30 over TCP.
            If rcvLen < h + 14 Then
                Return RET_RECV_LENGTH_ERROR
            End If
            ' A response has bit 6 of ICF set and echoes the SID and the command it answers.
            If (.Bufr(h) And &H40) = 0 Or .Bufr(h + 9) <> .Bufs(h + 9) Or
               .Bufr(h + 10) <> .Bufs(h + 10) Or .Bufr(h + 11) <> .Bufs(h + 11) Then
                Return RET_HEADER_INFO_ERROR
            End If
            ' The end code comes straight after the header at h + 12, high byte first. It is
            ' returned to the caller, which decides what a nonzero value means.
            CopyMemory(endCode, .Bufr, h + 12)
            endCode = System.Net.IPAddress.NetworkToHostOrder(endCode)
        End With
        ' dataIdx is 30 over TCP and 14 over UDP. dataLen may be 0, as it is for a write reply.
        dataIdx = h + 14
        dataLen = rcvLen - dataIdx
        Return 0
    End Function

    ''' <summary>機器情報テーブルに依存するデバイス情報の設定</summary>
    ''' <param name="idx">コマンド送信部の設定開始位置</param>
    ''' <param name="typ">デバイスコード</param>
    ''' <param name="num">デバイス番号(絶対)</param>
    ''' <param name="bit">ビットデータのビット位置(ビットデバイスのみ)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SetSendBufForDeviceInfo(idx As Integer, typ As Integer, num As Integer, bit As Integer) As Integer
        Dim wk As Short
        '-----デバイスコード送信
        _ComInfo.Bufs(idx) = GetDeviceCode(typ)
        idx = idx + 1
        If typ = 5 OrElse typ = DEV_WORD_C Then
            ' Counter addresses, flag or present value, have bit 15 set. For example, C0010 is
            ' sent as element &H800A while T0010 is sent as &H000A.
            num = num Or &H8000
        End If
        CopyMemory(wk, num)
        wk = System.Net.IPAddress.HostToNetworkOrder(wk)
        CopyMemory(_ComInfo.Bufs, idx, wk, 2)
        idx = idx + 2
        ' Bit types send their bit number masked with MAX_BIT_NUMBER. Word and flag types send 0.
        If typ < 100 And typ <> 4 And typ <> 5 Then
            _ComInfo.Bufs(idx) = CByte(bit And MAX_BIT_NUMBER)
        Else
            _ComInfo.Bufs(idx) = 0
        End If
        idx = idx + 1
        Return idx
    End Function


    ''' <summary>機器情報テーブルに依存するデータ長の設定</summary>
    ''' <param name="idx">コマンド送信部の設定開始位置</param>
    ''' <param name="size">データ長(word)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SetSendBufForSizeInfo(idx As Integer, size As Integer) As Integer
        Dim wk As Short
        ' Writes the element count as two bytes high first. For example, 999 is sent as 03 E7, and
        ' 1 as 00 01 for a bit write.
        CopyMemory(wk, size)
        wk = System.Net.IPAddress.HostToNetworkOrder(wk)
        CopyMemory(_ComInfo.Bufs, idx, wk, 2)
        idx = idx + 2
        Return idx
    End Function

    ''' <summary>デバイスにビットをセットする</summary>
    ''' <param name="Device">デバイス名</param>
    ''' <param name="fset">セットするデータ</param>
    ''' <returns>成功/失敗</returns>
    ''' <remarks></remarks>
    Private Function WriteBitDevice(Device As String, fset As Boolean) As Integer
        Dim DevTyp As Integer, DevNum As Integer, BitNum As Integer
        Dim idx As Integer
        Dim rcvlen As Integer, endcode As Short, rcvidx As Integer, datalen As Integer
        Dim retc As Integer
        Dim wktime As Stopwatch

        '****未接続
        If Not IsOpened() Then
            WriteBitDevice = RET_NOT_OPENED
            Exit Function
        End If

        '****文字列解析
        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            WriteBitDevice = RET_INVALID_ARGUMENT
            Exit Function
        End If
        ' Only bit addresses are written here. Word types (100 and above) and the flag types 4 and
        ' 5 are refused before any request is built.
        If DevTyp < 0 OrElse DevTyp > 32 OrElse DevTyp = 4 OrElse DevTyp = 5 Then
            WriteBitDevice = RET_DEVICE_CODE_ERROR
            Exit Function
        End If

        wktime = Stopwatch.StartNew()
        '****送信データの作成
        idx = MakeHeaderAndCommandData(&H102)
        '****デバイス情報をセットする
        idx = SetSendBufForDeviceInfo(idx, DevTyp, DevNum, BitNum)
        '****データ長をセットする
        idx = SetSendBufForSizeInfo(idx, 1)

        '****コマンドデータ
        If fset Then
            ' A bit write carries one data byte after a count of 1: 1 to set or 0 to reset. The
            ' bit itself is chosen by the bit byte in the address item.
            _ComInfo.Bufs(idx) = &H1
        Else
            _ComInfo.Bufs(idx) = &H0
        End If
        idx = idx + 1

        ' Over TCP the frame ends at 28 + 4 + 2 + 1 = 35, so the length field gets 27.
        SetFinsTCPHeaderLength(idx)

        '送信
        retc = SendData(idx)
        If retc <> 0 Then
            wktime.Stop()
            _ComInfo.Elapsed = wktime.ElapsedMilliseconds
            Return retc
        End If

        retc = ReceiveWithTimeoutChecking(rcvlen)
        If retc <> 0 Then
            wktime.Stop()
            _ComInfo.Elapsed = wktime.ElapsedMilliseconds
            Return retc
        End If

        ' The reply carries no data, so only the header and end code decide the result.
        retc = CheckHeaderData(rcvlen, endcode, rcvidx, datalen)
        If retc <> 0 Then  '異常検知(通信エラー)
            wktime.Stop()
            _ComInfo.Elapsed = wktime.ElapsedMilliseconds
            Return retc
        ElseIf endcode <> 0 Then '異常完了時のエラーコード
            wktime.Stop()
            _ComInfo.Elapsed = wktime.ElapsedMilliseconds
            Return (endcode And &HFFFF)
        End If

        '****正常に書き込みが行われた
        wktime.Stop()
        _ComInfo.Elapsed = wktime.ElapsedMilliseconds
        Return 0
    End Function

    ''' <summary>自ノードのアドレスを取得します</summary>
    ''' <returns>成功/失敗</returns>
    ''' <remarks></remarks>
    Private Function GetFinsNodeAddressTCP() As Integer
        ' Performs the node address exchange that Open runs after a TCP connect. It sends command
        ' 0 with a client node of 0 and stores the node that the unit returns in SA1.
        Dim idx As Integer
        Dim retc As Integer
        Dim iData As Integer
        Dim SA1wk As Integer
        Dim wktime = Stopwatch.StartNew()
        With _ComInfo
            '///送信バッファクリア
            Array.Clear(_ComInfo.Bufs, 0, _ComInfo.Bufs.Length)

            '****送信データの作成
            idx = MakeFinsTCPHeader(0)
            ' Client node 0 fills the 4-byte field after the 16-byte header, making a 20-byte
            ' request with a length of 12.
            CopyMemory(.Bufs, idx, 0, 4)
            idx = idx + 4

            SetFinsTCPHeaderLength(idx)

            '****データの送信を行う
            retc = SendData(idx)
            If retc <> 0 Then
                wktime.Stop()
                .Elapsed = wktime.ElapsedMilliseconds
                Return retc
            End If

            '****データの受信を行う
            retc = ReceiveWithTimeoutChecking(iData)
            If retc = 0 Then
                ' The reply must be exactly 24 bytes: the 16-byte header followed by the client
                ' node and the server node, 4 bytes each.
                If iData <> 24 Then
                    wktime.Stop()
                    .Elapsed = wktime.ElapsedMilliseconds
                    Return RET_RECV_LENGTH_ERROR
                End If

                Dim iBufIdx As Integer = 0

                If .Bufr(0) <> AscW("F"c) Or .Bufr(1) <> AscW("I"c) Or _
                   .Bufr(2) <> AscW("N"c) Or .Bufr(3) <> AscW("S"c) Then
                    wktime.Stop()
                    .Elapsed = wktime.ElapsedMilliseconds
                    Return RET_HEADER_INFO_ERROR
                End If

                iBufIdx = iBufIdx + 4   'ヘッダー"FINS"
                iBufIdx = iBufIdx + 4   '長さ

                'コマンド応答部 0000 0001
                CopyMemory(iData, .Bufr, iBufIdx)
                iData = System.Net.IPAddress.NetworkToHostOrder(iData)
                ' Command 1 marks the answer to the node request, and anything else is treated as
                ' a foreign frame.
                If iData <> 1 Then
                    wktime.Stop()
                    .Elapsed = wktime.ElapsedMilliseconds
                    Return RET_HEADER_INFO_ERROR
                End If
                '00 00 00 00
                iBufIdx += 4
                CopyMemory(iData, .Bufr, iBufIdx)
                iData = System.Net.IPAddress.NetworkToHostOrder(iData)
                ' A nonzero error code from the unit is returned as it stands and becomes the
                ' result of Open.
                If iData <> 0 Then
                    wktime.Stop()
                    .Elapsed = wktime.ElapsedMilliseconds
                    Return iData
                End If

                '00 00 0n(1-254)  n=ソース・アドレスA 
                iBufIdx += 4
                CopyMemory(SA1wk, .Bufr, iBufIdx)
                SA1wk = System.Net.IPAddress.NetworkToHostOrder(SA1wk)
                ' SA1 is later written as a single byte by MakeHeaderAndCommandData. Values
                ' outside 1 to &HFE are refused here and the link is not used.
                If SA1wk < 1 Or SA1wk > &HFE Then
                    wktime.Stop()
                    .Elapsed = wktime.ElapsedMilliseconds
                    Return RET_HEADER_INFO_ERROR
                End If

                ' From here on, every request built by MakeHeaderAndCommandData carries this node
                ' as its source.
                SA1 = SA1wk

                ' The server node that follows is not read.
                iBufIdx += 4
            Else
                wktime.Stop()
                .Elapsed = wktime.ElapsedMilliseconds
                Return retc
            End If
        End With
        wktime.Stop()
        _ComInfo.Elapsed = wktime.ElapsedMilliseconds
        Return 0
    End Function

#End Region

#Region "Fins プライベート関数定義部"

    ''' <summary>デバイス分析情報から内部形式のデバイス文字へ変換する</summary>
    ''' <param name="DevTyp">デバイスタイプ</param>
    ''' <param name="DevNum">デバイス番号</param>
    ''' <param name="BitNum">ビットNo</param>
    ''' <param name="Offset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Overloads Shared Function RemakeDevice(DevTyp As Integer, DevNum As Integer, BitNum As Integer, Offset As Integer) As String

        Dim dvname As String
        Dim dvnum As Integer
        Dim bitno As Integer

        ' Timer and counter addresses have no bit part. Offset moves the element number directly,
        ' so TS0010 with Offset 5 becomes TS0015. The prefix comes from the type and the number is
        ' padded to four digits.
        If DevTyp = 4 Or DevTyp = 5 Or DevTyp = DEV_WORD_T Or DevTyp = DEV_WORD_C Then
            dvnum = DevNum + Offset
            If dvnum < 0 Then
                Return ""
            End If
            If DevTyp = 4 Then
                dvname = "TS"
            ElseIf DevTyp = 5 Then
                dvname = "CS"
            ElseIf DevTyp = DEV_WORD_T Then
                dvname = "TN"
            Else
                dvname = "CN"
            End If
            Return dvname & dvnum.ToString("D4")
        Else
            If DevTyp < 100 Then
                ' The bit and Offset are added first and then split into word and bit, so moving
                ' past the last bit carries into the next word. VB Mod and \ truncate toward zero,
                ' and the correction below undoes that for negative totals.
                dvnum = BitNum + Offset
                bitno = dvnum Mod BITS_PER_WORD
                dvnum = dvnum \ BITS_PER_WORD
                'Offsetがマイナス方向の処理   Offset=-5の時、dvnum=-1 bitnoが11に変換
                If bitno < 0 Then
                    dvnum = dvnum - 1
                    bitno = bitno + BITS_PER_WORD
                End If
                ' A result before the start of the area gives an empty string instead of a
                ' negative address.
                dvnum = dvnum + DevNum
                If dvnum < 0 Then
                    Return ""
                End If
                Select Case DevTyp
                    Case 0
                        ' Each area keeps its own zero padding (D4 for plain numbers and A, D3 for
                        ' W and H, D5 for D and E), and the bit is printed with two digits.
                        Return dvnum.ToString("D4") & "." & bitno.ToString("D2")
                    Case 1
                        Return "W" & dvnum.ToString("D3") & "." & bitno.ToString("D2")
                    Case 2
                        Return "H" & dvnum.ToString("D3") & "." & bitno.ToString("D2")
                    Case 3
                        Return "A" & dvnum.ToString("D4") & "." & bitno.ToString("D2")
                    Case 6
                        Return "D" & dvnum.ToString("D5") & "." & bitno.ToString("D2")
                    Case 7
                        Return "E" & dvnum.ToString("D5") & "." & bitno.ToString("D2")
                    Case 8 To 32
                        ' The bank is recovered as DevTyp - 8 in hex, so type 11 prints as E3_ and
                        ' type 26 as E12_.
                        Return "E" & (DevTyp - 8).ToString("X") & "_" & dvnum.ToString("D5") & "." & bitno.ToString("D2")
                    Case Else
                        '何だこれは？
                End Select
            Else
                ' Word addresses move by whole elements, so D00100 with Offset -1 becomes D00099
                ' and with Offset -101 gives an empty string.
                dvnum = DevNum + Offset
                If dvnum < 0 Then
                    Return ""
                End If
                Select Case DevTyp
                    Case 100
                        Return dvnum.ToString("D4")
                    Case DEV_WORD_W
                        Return "W" & dvnum.ToString("D3")
                    Case DEV_WORD_H
                        Return "H" & dvnum.ToString("D3")
                    Case DEV_WORD_A
                        Return "A" & dvnum.ToString("D4")
                    Case DEV_WORD_D
                        Return "D" & dvnum.ToString("D5")
                    Case DEV_WORD_E
                        Return "E" & dvnum.ToString("D5")
                    Case DEV_WORD_E0 To 132
                        ' The bank is recovered as DevTyp - DEV_WORD_E0 in hex, matching the bit
                        ' branch above.
                        Return "E" & (DevTyp - DEV_WORD_E0).ToString("X") & "_" & dvnum.ToString("D5")
                    Case Else
                        '何だこれは？
                End Select
            End If
        End If
        ' Unknown types end here with an empty string, the same result as a failed parse.
        Return ""

    End Function

    ''' <summary>Fins デバイス コード取得 FINS_DEVICE_CODE_WRITE</summary>
    ''' <param name="DevTyp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetDeviceCode(DevTyp As Integer) As Byte

        ' Maps each internal type to the one-byte area code that starts every address item. Bit
        ' and word types of the same area get different codes, and unknown types give 0. Timer and
        ' counter share one code for flags and another for present values, and
        ' SetSendBufForDeviceInfo tells them apart by bit 15 of the element number.
        If DevTyp < 100 Then
            Select Case DevTyp
                Case 0
                    Return &H30
                Case 1
                    Return &H31
                Case 2
                    Return &H32
                Case 3
                    Return &H33
                Case 4
                    Return &H9
                Case 5
                    Return &H9
                Case 6
                    Return &H2
                Case 7
                    Return &HA
                Case 8
                    Return &H20
                Case 9
                    Return &H21
                Case 10
                    Return &H22
                Case 11
                    Return &H23
                Case 12
                    Return &H24
                Case 13
                    Return &H25
                Case 14
                    Return &H26
                Case 15
                    Return &H27
                Case 16
                    Return &H28
                Case 17
                    Return &H29
                Case 18
                    Return &H2A
                Case 19
                    Return &H2B
                Case 20
                    Return &H2C
                Case 21
                    Return &H2D
                Case 22
                    Return &H2E
                Case 23
                    Return &H2F
                Case 24
                    Return &HE0
                Case 25
                    Return &HE1
                Case 26
                    Return &HE2
                Case 27
                    Return &HE3
                Case 28
                    Return &HE4
                Case 29
                    Return &HE5
                Case 30
                    Return &HE6
                Case 31
                    Return &HE7
                Case 32
                    Return &HE8
                Case Else
                    Return &H0
                    '何だこれは？
            End Select
        Else
            ' Word types, including the present values 104 and 105 and the banks 108 to 132. The
            ' value list must stay aligned with the type numbers that SeparateDevice produces.
            Select Case DevTyp
                Case 100
                    Return &HB0
                Case DEV_WORD_W
                    Return &HB1
                Case DEV_WORD_H
                    Return &HB2
                Case DEV_WORD_A
                    Return &HB3
                Case DEV_WORD_T
                    Return &H89
                Case DEV_WORD_C
                    Return &H89
                Case DEV_WORD_D
                    Return &H82
                Case DEV_WORD_E
                    Return &H98
                Case DEV_WORD_E0
                    Return &HA0
                Case 109
                    Return &HA1
                Case 110
                    Return &HA2
                Case 111
                    Return &HA3
                Case 112
                    Return &HA4
                Case 113
                    Return &HA5
                Case 114
                    Return &HA6
                Case 115
                    Return &HA7
                Case 116
                    Return &HA8
                Case 117
                    Return &HA9
                Case 118
                    Return &HAA
                Case 119
                    Return &HAB
                Case 120
                    Return &HAC
                Case 121
                    Return &HAD
                Case 122
                    Return &HAE
                Case 123
                    Return &HAF
                Case 124
                    Return &H60
                Case 125
                    Return &H61
                Case 126
                    Return &H62
                Case 127
                    Return &H63
                Case 128
                    Return &H64
                Case 129
                    Return &H65
                Case 130
                    Return &H66
                Case 131
                    Return &H67
                Case 132
                    Return &H68
                Case Else
                    Return &H0
                    '何だこれは？
            End Select
        End If
    End Function

#End Region

#Region "IProtocolインターフェース関数定義部"

    ''' <summary>ユニットとの回線オープン 状態の検査</summary>
    ''' <returns>True/False</returns>
    Public Overrides Function IsOpened() As Boolean
        Return MyBase.IsOpened
    End Function

    ''' <summary>ユニットとの回線オープン(TCPの場合はFINSノードアドレスの交換も行う)</summary>
    ''' <returns>エラーコード(完了:0 失敗:0以外)</returns>
    Public Overrides Function Open() As Integer
        Dim retc As Integer

        ' A second Open while open keeps the link and its node address.
        If IsOpened() Then
            Return RET_COMPLETED
        End If
        ' For UDP the base open is the whole job. Over TCP the node exchange must also succeed
        ' before requests can be built with a valid SA1.
        retc = MyBase.Open()
        If retc <> 0 OrElse IsUdp Then
            Return retc
        End If
        retc = GetFinsNodeAddressTCP()
        If retc <> 0 Then
            ' A failed exchange closes the connection again, so IsOpened reports False and the
            ' next Open starts over. The exchange's error is returned.
            Close()
        End If
        Return retc
    End Function

    ''' <summary>ユニットとの回線クローズ</summary>
    ''' <returns>エラーコード(完了:0 失敗:0以外)</returns>
    Public Overrides Function Close() As Integer
        ' Nothing here resets SA1, so its value from the last exchange remains until the next TCP
        ' Open replaces it.
        Return MyBase.Close()
    End Function
#End Region

End Class
