' Talks SLMP to a PLC on top of PLCComm. Device names such as "M100", "X1F" or "D100.3" are parsed
' into a type constant, a number and a bit position. From these the class builds batch read and
' write requests in ASCII or binary, and it can rebuild or shift device names. Bit operations run
' SeparateDevice, then JudgeDeviceType, then either a single-point write or a read-modify-write of
' the containing word through ReadDeviceBlock and WriteDeviceBlock. Block and bit transfers lay
' each request into the shared send buffer _ComInfo.Bufs, exchange it through ExchangeMC3E and
' record their duration in _ComInfo.Elapsed. Connection and configuration members forward to the
' base class.
Option Strict On
Option Explicit On

<ComClass()>
Partial Public Class PLC_SLMP
    Inherits PLCComm

    ''' <summary>
    ''' デバイスタイプ(GetDeviceCodeAsc/Binの順)
    ''' </summary>
    Private Const DEV_SM As Integer = 0
    Private Const DEV_SD As Integer = 1
    ''' <summary>
    ''' DEV_X through DEV_B are seven consecutive bit devices, and JudgeDeviceType and IsBitDevice
    ''' test them as the single range DEV_X To DEV_B. Inserting a word-device constant between them,
    ''' or renumbering them, would change which devices those ranges treat as bits.
    ''' </summary>
    Private Const DEV_X As Integer = 2
    Private Const DEV_Y As Integer = 3
    Private Const DEV_M As Integer = 4
    Private Const DEV_L As Integer = 5
    Private Const DEV_F As Integer = 6
    Private Const DEV_V As Integer = 7
    Private Const DEV_B As Integer = 8
    Private Const DEV_D As Integer = 9
    Private Const DEV_W As Integer = 10
    Private Const DEV_TS As Integer = 11
    ''' <summary>
    ''' DEV_TS and DEV_TC sit next to each other, so the range DEV_TS To DEV_TC covers contact and
    ''' coil but not the current value DEV_TN. The same pairing is relied on for LTS/LTC, STS/STC,
    ''' LSTS/LSTC, CS/CC and LCS/LCC, so each pair must stay adjacent with its current value after
    ''' it.
    ''' </summary>
    Private Const DEV_TC As Integer = 12
    Private Const DEV_TN As Integer = 13
    Private Const DEV_LTS As Integer = 14
    Private Const DEV_LTC As Integer = 15
    Private Const DEV_LTN As Integer = 16
    Private Const DEV_STS As Integer = 17
    Private Const DEV_STC As Integer = 18
    Private Const DEV_STN As Integer = 19
    Private Const DEV_LSTS As Integer = 20
    Private Const DEV_LSTC As Integer = 21
    Private Const DEV_LSTN As Integer = 22
    Private Const DEV_CS As Integer = 23
    Private Const DEV_CC As Integer = 24
    Private Const DEV_CN As Integer = 25
    Private Const DEV_LCS As Integer = 26
    Private Const DEV_LCC As Integer = 27
    Private Const DEV_LCN As Integer = 28
    Private Const DEV_SB As Integer = 29
    Private Const DEV_SW As Integer = 30
    Private Const DEV_S As Integer = 31
    Private Const DEV_DX As Integer = 32
    Private Const DEV_DY As Integer = 33
    Private Const DEV_Z As Integer = 34
    Private Const DEV_LZ As Integer = 35
    Private Const DEV_R As Integer = 36
    Private Const DEV_ZR As Integer = 37
    ''' <summary>
    ''' DEV_RD must remain the highest value, because SeparateDevice rejects any type number above
    ''' it as out of range.
    ''' </summary>
    Private Const DEV_RD As Integer = 38

#Region "属性"

    ''' <summary>
    ''' PLCプロトコルと機種
    ''' </summary>
    ''' <returns></returns>
    Public Overrides ReadOnly Property VenderName() As VenderNames
        Get
            Return VenderNames.MITSUBISHI
        End Get
    End Property

    ''' <summary>
    ''' PLCプロトコルの種類
    ''' </summary>
    ''' <returns></returns>
    Public Overrides ReadOnly Property ProtocolName() As ProtocolNames
        Get
            Return ProtocolNames.SLMP
        End Get
    End Property

    ''' <summary>
    ''' 通信ログを記録するかを判断する
    ''' </summary>
    ''' <value></value>
    ''' <returns>True:記録中, False:記録していない</returns>
    Public Overrides Property IsLogging() As Boolean
        Get
            ' Like every configuration property in this region, this one forwards to the base
            ' class with no check of its own. The ranges given in the summaries, such as 0-255 or
            ' 1025～65535, are not enforced in this class.
            Return MyBase.IsLogging
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsLogging = Value
        End Set
    End Property

    ''' <summary>
    ''' 通信ログの保存先パス
    ''' </summary>
    ''' <value></value>
    ''' <returns>保存先のパス</returns>
    Public Overrides Property LogPath() As String
        Get
            Return MyBase.LogPath
        End Get
        Set(ByVal Value As String)
            MyBase.LogPath = Value
        End Set
    End Property

    ''' <summary>
    ''' タイムアウト時間
    ''' </summary>
    ''' <value></value>
    ''' <returns>デフォルト値は3000[msec]</returns>
    Public Overrides Property Timeout As Integer
        Get
            Return MyBase.Timeout
        End Get
        Set(ByVal Value As Integer)
            MyBase.Timeout = Value
        End Set
    End Property

    ''' <summary>
    ''' PLCのIPアドレス
    ''' </summary>
    ''' <value></value>
    ''' <returns>(255.255.255.255形式)</returns>
    Public Overrides Property IPAddress() As String
        Get
            Return MyBase.IPAddress
        End Get
        Set(ByVal Value As String)
            MyBase.IPAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' PLCのポート番号
    ''' </summary>
    ''' <value></value>
    ''' <returns>1025～65535</returns>
    Public Overrides Property PortNumber() As Integer
        Get
            Return MyBase.PortNumber
        End Get
        Set(ByVal Value As Integer)
            MyBase.PortNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' TCP受付ポート番号の取得と設定
    ''' </summary>
    ''' <value></value>
    ''' <returns>ローカルが使う、1025～65535</returns>
    Public Overrides Property BindPort() As Integer
        Get
            Return MyBase.BindPort
        End Get
        Set(ByVal Value As Integer)
            MyBase.BindPort = Value
        End Set
    End Property

    ''' <summary>
    ''' UDPの場合はTrue
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides Property IsUdp() As Boolean
        Get
            Return MyBase.IsUdp
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsUdp = Value
        End Set
    End Property

    ''' <summary>
    ''' パケットがASCII形式の場合はTrue
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides Property IsAscii() As Boolean
        Get
            Return MyBase.IsAscii
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsAscii = Value
        End Set
    End Property

    ''' <summary>
    ''' ネットワーク番号(0-255)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides Property NetworkNumber() As Integer
        Get
            Return MyBase.NetworkNumber
        End Get
        Set(ByVal Value As Integer)
            MyBase.NetworkNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' PC番号(0-255)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides Property PCNumber() As Integer
        Get
            Return MyBase.PCNumber
        End Get
        Set(ByVal Value As Integer)
            MyBase.PCNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' 要求先ユニットI/O番号(0-1023)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides Property ReqUnitIONumber() As Integer
        Get
            Return MyBase.ReqUnitIONumber
        End Get
        Set(ByVal Value As Integer)
            MyBase.ReqUnitIONumber = Value
        End Set
    End Property

    ''' <summary>
    ''' 要求先ユニット局番号(0-31)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides Property ReqUnitStnNumber() As Integer
        Get
            Return MyBase.ReqUnitStnNumber
        End Get
        Set(ByVal Value As Integer)
            MyBase.ReqUnitStnNumber = Value
        End Set
    End Property

    Public Overrides Property CPUCheckTime() As Integer
        Get
            ' Forwards to the base class like the other properties; this class reads nothing from
            ' it directly.
            Return MyBase.CPUCheckTime
        End Get
        Set(ByVal Value As Integer)
            MyBase.CPUCheckTime = Value
        End Set
    End Property

#End Region

    Public Sub New()

        ' _ComPrm.Port is set to 5000 here, after the base constructor has already run, and
        ' nothing else is done on construction.
        _ComPrm.Port = 5000

    End Sub

#Region "読み出し、書き込み用関数"

    ''' <summary>
    ''' 指定されたデバイスのビットをONにする
    ''' </summary>
    ''' <param name="Device">デバイス(M100など)</param>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Public Overrides Function SetBit(ByVal Device As String) As Integer

        ' JudgeDeviceType decides between three cases. A bit device such as M100 gets a
        ' single-point write. A word device with a bit suffix such as D100.3 gets a
        ' read-modify-write of the whole word. A plain word device such as D100 has fBitDev and
        ' fBitOK both False, so it reaches the final RET_INVALID_ARGUMENT.
        Dim typ, num, bitp As Integer
        '
        ' デバイス種類と番地を分離
        '
        If (SeparateDevice(Device, typ, num, bitp) = False) Then
            Return RET_INVALID_ARGUMENT
        End If

        Dim devtype As DeviceCodeType = JudgeDeviceType(typ, num, bitp)
        If (devtype.fBitDev = True) Then
            '
            ' ビットデバイスの場合
            '
            Return WriteBitDevice(Device, True)

        Else
            If (devtype.fBitOK = True) Then
                '
                ' ワードデバイスの場合
                '
                Dim wdev As String
                Dim buf(0) As Short
                ' fBitOK on a word device means SeparateDevice found a bit suffix, so the dot is
                ' present, and wdev is the name up to it, e.g. "D100.3" gives "D100".
                wdev = Device.Substring(0, Device.IndexOf("."))
                '
                '読み込み
                '
                Dim ret As Integer = ReadDeviceBlock(wdev, 1, buf)
                If (ret <> 0) Then
                    Return ret
                End If
                Dim mask As Short
                Dim elapsed As Long
                ' ReadDeviceBlock has just set Elapsed to the read time. It is kept aside because
                ' WriteDeviceBlock overwrites Elapsed, and adding it back afterwards reports both
                ' requests together, e.g. a 12 ms read and a 15 ms write report 27.
                elapsed = _ComInfo.Elapsed
                ' Or-ing sets only the chosen bit and leaves the others exactly as read, e.g. bit
                ' 3 turns &H0001 into &H0009.
                mask = 1S << (bitp And MAX_BIT_NUMBER)
                buf(0) = buf(0) Or mask
                '
                ' 書き込み
                '
                Dim rc = WriteDeviceBlock(wdev, 1, buf)
                _ComInfo.Elapsed += elapsed
                Return rc
            End If
        End If

        Return RET_INVALID_ARGUMENT

    End Function

    ''' <summary>
    ''' 指定されたデバイスのビットをOFFにする
    ''' </summary>
    ''' <param name="Device">デバイス(M100など)</param>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Public Overrides Function ResetBit(ByVal Device As String) As Integer

        ' Follows the same three cases as SetBit; only the word path differs, clearing the bit
        ' instead of setting it.
        Dim typ, num, bitp As Integer
        '
        ' デバイス種類と番地を分離
        '
        If (SeparateDevice(Device, typ, num, bitp) = False) Then
            Return RET_INVALID_ARGUMENT
        End If

        Dim devtype As DeviceCodeType = JudgeDeviceType(typ, num, bitp)
        If (devtype.fBitDev = True) Then
            '
            ' ビットデバイスの場合
            '
            Return WriteBitDevice(Device, False)

        Else
            If (devtype.fBitOK = True) Then
                '
                ' ワードデバイスの場合
                '
                Dim wdev As String
                Dim buf(0) As Short
                wdev = Device.Substring(0, Device.IndexOf("."))
                '
                '読み込み
                '
                Dim ret As Integer = ReadDeviceBlock(wdev, 1, buf)
                If (ret <> 0) Then
                    Return ret
                End If
                Dim mask As Short
                Dim elapsed As Long
                elapsed = _ComInfo.Elapsed
                mask = 1S << (bitp And MAX_BIT_NUMBER)
                ' The inverted mask has every bit set except the target, so the And below clears
                ' only that bit, e.g. bit 3 turns &H000F into &H0007.
                mask = Not mask
                buf(0) = buf(0) And mask
                '
                ' 書き込み
                '
                Dim rc = WriteDeviceBlock(wdev, 1, buf)
                _ComInfo.Elapsed += elapsed
                Return rc
            End If
        End If

        Return RET_INVALID_ARGUMENT

    End Function

    ''' <summary>
    ''' 指定されたデバイスのビットが現在ONならOFFに、OFFならONに変える
    ''' </summary>
    ''' <param name="Device">デバイス(M100など)</param>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Public Overrides Function InverseBit(ByVal Device As String) As Integer

        ' Unlike SetBit and ResetBit, both paths here must first learn the current state. The
        ' bit-device path reads its 16-point word, and the word path reads the word it then writes
        ' back.
        Dim typ, num, bitp As Integer
        Dim wdev As String
        Dim buf(0) As Short

        '
        ' デバイス種類と番地を分離
        '
        If (SeparateDevice(Device, typ, num, bitp) = False) Then
            Return RET_INVALID_ARGUMENT
        End If

        Dim devtype As DeviceCodeType = JudgeDeviceType(typ, num, bitp)
        Dim ret As Integer
        Dim mask As Short
        Dim elapsed As Long
        If (devtype.fBitDev = True) Then
            '
            ' ビットデバイスの場合
            ' ワードデバイスに置き換える
            '
            wdev = RemakeDevice(typ, (num And Not MAX_BIT_NUMBER), bitp, 0)
            bitp = num And MAX_BIT_NUMBER

            ' Reading the aligned bit device as one word fetches the 16 points that include the
            ' target. This works because JudgeDeviceType gives bit devices fWordOK.
            ret = ReadDeviceBlock(wdev, 1, buf)
            If (ret <> 0) Then
                Return ret
            End If
            elapsed = _ComInfo.Elapsed
            mask = 1S << (bitp And MAX_BIT_NUMBER)
            ' The write uses WriteBitDevice on the original name, so only that one point changes
            ' on the PLC. The word just read serves only to learn the point's present state.
            If ((buf(0) And mask) = 0) Then
                ret = WriteBitDevice(Device, True)
            Else
                ret = WriteBitDevice(Device, False)
            End If
            ' Adds the read time back, since WriteBitDevice has replaced Elapsed with its own
            ' timing.
            _ComInfo.Elapsed += elapsed
            Return ret

        Else
            If (devtype.fBitOK = True) Then
                '
                ' ワードデバイスの場合
                '
                wdev = Device.Substring(0, Device.IndexOf("."))

                '
                '読み込み
                '
                ret = ReadDeviceBlock(wdev, 1, buf)
                If (ret <> 0) Then
                    Return ret
                End If
                elapsed = _ComInfo.Elapsed
                mask = 1S << (bitp And MAX_BIT_NUMBER)
                buf(0) = buf(0) Xor mask
                '
                ' 書き込み
                '
                Dim rc = WriteDeviceBlock(wdev, 1, buf)
                _ComInfo.Elapsed += elapsed
                Return rc
            End If
        End If

        Return RET_INVALID_ARGUMENT

    End Function


    ''' <summary>
    ''' 指定されたデバイスから連続してワード単位で読み出す
    ''' </summary>
    ''' <param name="Device">先頭デバイス(D100, M96など)</param>
    ''' <param name="size">ワード数(ビットデバイスは16点で1ワード)</param>
    ''' <param name="data">読み出したデータ</param>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Public Overrides Function ReadDeviceBlock(ByVal Device As String, ByVal size As Integer, ByRef data() As Short) As Integer
        ' With fWrite False, AccessDeviceBlock fills the first size entries of data from the
        ' responses. On failure, entries from chunks already read stay filled.
        Return AccessDeviceBlock(Device, size, data, False)
    End Function

    ''' <summary>
    ''' 指定されたデバイスへ連続してワード単位で書き込む
    ''' </summary>
    ''' <param name="Device">先頭デバイス(D100, M96など)</param>
    ''' <param name="size">ワード数(ビットデバイスは16点で1ワード)</param>
    ''' <param name="data">書き込むデータ</param>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Public Overrides Function WriteDeviceBlock(ByVal Device As String, ByVal size As Integer, ByRef data() As Short) As Integer
        ' With fWrite True, the first size entries of data are sent. data is passed ByRef, but
        ' this path only reads from it.
        Return AccessDeviceBlock(Device, size, data, True)
    End Function

    ''' <summary>
    ''' 複数のデバイスから1ワードずつ読み出す
    ''' </summary>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Public Overrides Function ReadDeviceRandom(ByVal DeviceList() As String, ByVal size As Integer, ByRef data() As Short) As Integer
        ' Passes the list, count and buffer straight to AccessDeviceRandom with the read flag; all
        ' checks happen there.
        Return AccessDeviceRandom(DeviceList, size, data, False)
    End Function

    ''' <summary>
    ''' 複数のデバイスへ1ワードずつ書き込む
    ''' </summary>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Public Overrides Function WriteDeviceRandom(ByVal DeviceList() As String, ByVal size As Integer, ByRef data() As Short) As Integer
        ' Same as ReadDeviceRandom but with the write flag, so data supplies the values to send.
        Return AccessDeviceRandom(DeviceList, size, data, True)
    End Function

    ''' <summary>
    ''' 一括読み出し(0401)/一括書き込み(1401) ワード単位(サブコマンド0002)
    ''' </summary>
    ''' <remarks>
    ''' At most 960 words a request. A bit device packs 16 points a word, so the next request starts
    ''' 16 points on per word. A word with a bit position ("D100.3") gives RET_DEVICE_CODE_ERROR.
    ''' </remarks>
    Private Function AccessDeviceBlock(ByVal Device As String, ByVal size As Integer, ByRef data() As Short, ByVal fWrite As Boolean) As Integer
        ' size is sent in requests of at most 960 words, and poi tracks the matching offset into
        ' data. For example, 2000 words from D0 go as 960 from D0, 960 from D960 and 80 from
        ' D1920. From M0, the second request starts at M15360, because each word covers 16 points.
        Dim typ, num, bitp As Integer
        Dim idx, lng, dataIdx, dataWords, ret As Integer
        Dim poi As Integer = 0

        ' The connection is checked first, so an unopened connection reports RET_NOT_OPENED even
        ' when the name is also malformed.
        If (Not IsOpened()) Then Return RET_NOT_OPENED
        ' size must be at least 1 and data must hold at least size entries. A zero or negative
        ' size, or a short array, returns RET_INVALID_ARGUMENT before anything is built or sent.
        If (SeparateDevice(Device, typ, num, bitp) = False OrElse size < 1 OrElse data.Length < size) Then
            Return RET_INVALID_ARGUMENT
        End If
        Dim devtype As DeviceCodeType = JudgeDeviceType(typ, num, bitp)
        ' Bit devices pass this check even when their number is not word aligned. "M100" is
        ' accepted and the request simply starts at point 100.
        If (devtype.fWordOK = False) Then Return RET_DEVICE_CODE_ERROR

        ' One stopwatch spans every chunk, so Elapsed reports the whole transfer, or the time up
        ' to the failing chunk.
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While (size > 0)
            lng = Math.Min(size, 960)
            ' Each chunk is a separate request in the reused send buffer. The header, device
            ' field, count and, when writing, the data words are laid down in that order, each
            ' helper returning the next free index.
            idx = MakeMC3EHeader(If(fWrite, &H1401, &H401), 2)
            idx = SetSendBufForDeviceInfo(idx, typ, num, devtype.fHex, lng)
            If (fWrite = True) Then
                For i As Integer = 0 To lng - 1
                    idx = SetSendBufForDataInfo(idx, data(poi + i))
                Next
            End If
            ret = ExchangeMC3E(idx, dataIdx, dataWords)
            ' A read whose response holds fewer words than requested counts as a failure, so the
            ' caller never gets stale entries in data. Writes return no data, so they are not
            ' checked for length.
            If (ret = 0 AndAlso fWrite = False AndAlso dataWords < lng) Then ret = RET_RECV_LENGTH_ERROR
            ' An error ends the loop but does not undo earlier chunks. Their words are already in
            ' data on a read, or already on the PLC on a write.
            If (ret <> 0) Then
                sw.Stop()
                _ComInfo.Elapsed = sw.ElapsedMilliseconds
                Return ret
            End If
            If (fWrite = False) Then
                For i As Integer = 0 To lng - 1
                    ' A response word takes four hex characters in ASCII mode and two bytes in
                    ' binary. The i-th word therefore starts at dataIdx plus i times that stride,
                    ' e.g. the third word (i = 2) at dataIdx + 8 in ASCII.
                    data(poi + i) = GetMC3EWord(dataIdx + i * If(IsAscii, 4, 2))
                Next
            End If
            poi += lng
            ' The start address moves by what the chunk covered: lng words for a word device, or
            ' lng times BITS_PER_WORD points for a bit device.
            num += If(devtype.fBitDev, lng * BITS_PER_WORD, lng)
            size -= lng
        Loop
        sw.Stop()
        _ComInfo.Elapsed = sw.ElapsedMilliseconds
        Return 0
    End Function

    ''' <summary>
    ''' ビットデバイス1点に書き込む(一括書き込み 1401 ビット単位 サブコマンド0003)
    ''' </summary>
    ''' <param name="Device">ビットデバイス(M100など)</param>
    ''' <param name="fset">True:ON, False:OFF</param>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Private Function WriteBitDevice(ByVal Device As String, ByVal fset As Boolean) As Integer
        ' Writes exactly one point and accepts only bit devices. A word bit such as D100.3 returns
        ' RET_DEVICE_CODE_ERROR here, which is why SetBit, ResetBit and InverseBit use a word
        ' read-modify-write for those.
        Dim typ, num, bitp As Integer
        Dim idx, dataIdx, dataWords As Integer

        If (Not IsOpened()) Then Return RET_NOT_OPENED
        If (SeparateDevice(Device, typ, num, bitp) = False) Then Return RET_INVALID_ARGUMENT
        Dim devtype As DeviceCodeType = JudgeDeviceType(typ, num, bitp)
        If (devtype.fBitDev = False) Then Return RET_DEVICE_CODE_ERROR

        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Subcommand 3 addresses single points instead of words. The count of 1 set next therefore
        ' means one point, and SetMC3EPoint adds that point's on/off value from fset.
        idx = MakeMC3EHeader(&H1401, 3)
        idx = SetSendBufForDeviceInfo(idx, typ, num, devtype.fHex, 1)
        idx = SetMC3EPoint(idx, fset)
        Dim ret As Integer = ExchangeMC3E(idx, dataIdx, dataWords)
        sw.Stop()
        _ComInfo.Elapsed = sw.ElapsedMilliseconds
        Return ret
    End Function

    ''' <summary>
    ''' デバイス情報(IsAsciiによりASCII/バイナリ)と点数を送信バッファにセットする
    ''' </summary>
    ''' <returns>セットした次の位置</returns>
    Private Function SetSendBufForDeviceInfo(ByVal idx As Integer, ByVal typ As Integer, ByVal num As Integer, ByVal fHex As Boolean, ByVal count As Integer) As Integer
        ' The device field differs by mode: 12 ASCII characters from SetSendBufForDeviceInfoAsc,
        ' or 6 bytes from SetSendBufForDeviceInfoBin. The count after it is one data word in the
        ' same mode. count is narrowed with CShort; the callers here pass at most 960.
        If (IsAscii = True) Then
            idx = SetSendBufForDeviceInfoAsc(idx, typ, num, fHex)
        Else
            idx = SetSendBufForDeviceInfoBin(idx, typ, num)
        End If
        Return SetSendBufForDataInfo(idx, CShort(count))
    End Function

    ''' <summary>
    ''' 1ワードを送信バッファにセットする(ASCII:16進4文字, バイナリ:下位バイトから2バイト)
    ''' </summary>
    ''' <returns>セットした次の位置</returns>
    Private Function SetSendBufForDataInfo(ByVal idx As Integer, ByVal data As Short) As Integer
        ' In ASCII mode the word becomes four hex characters. Otherwise CopyMemory places its two
        ' bytes at idx, and the index advances by 2.
        If (IsAscii = True) Then Return SetSendBufForDataInfoAsc(idx, data)
        CopyMemory(_ComInfo.Bufs, idx, data, 2)
        Return idx + 2
    End Function

#End Region

    ''' <summary>
    ''' 使用出来るデバイスとその説明を取得する
    ''' </summary>
    ''' <returns>DeviceInformation構造体の配列(DeviceInformation.vb参照)</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetAvailableDeviceInfo() As DeviceInformation()
        ' A new list is built on every call, with 29 entries in the initializer and 7 appended, 36
        ' in all. The array returned is a fresh copy, so changing it has no effect on later calls.
        ' Each entry marked fWordBit True is a type for which SeparateDevice accepts a bit suffix.
        Dim iList As New List(Of DeviceInformation) From {
            New DeviceInformation With {
                .Name = "SM",
                .ComName = "SM",
                .Description = "特殊リレー",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "SD",
                .ComName = "SD",
                .Description = "特殊レジスタ",
                .fHex = False,
                .fBit = False,
                .fWord = True,
                .fWordBit = True
            },
            New DeviceInformation With {
                .Name = "X",
                .ComName = "X",
                .Description = "入力リレー",
                .fHex = True,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "Y",
                .ComName = "Y",
                .Description = "出力リレー",
                .fHex = True,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "M",
                .ComName = "M",
                .Description = "内部リレー",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "L",
                .ComName = "L",
                .Description = "ラッチリレー",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "F",
                .ComName = "F",
                .Description = "アナンシェータ",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "V",
                .ComName = "V",
                .Description = "エッジリレー",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "B",
                .ComName = "B",
                .Description = "リンクリレー",
                .fHex = True,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "D",
                .ComName = "D",
                .Description = "データレジスタ",
                .fHex = False,
                .fBit = False,
                .fWord = True,
                .fWordBit = True
            },
            New DeviceInformation With {
                .Name = "W",
                .ComName = "W",
                .Description = "リンクレジスタ",
                .fHex = True,
                .fBit = False,
                .fWord = True,
                .fWordBit = True
            },
            New DeviceInformation With {
                .Name = "TS",
                .ComName = "TS",
                .Description = "タイマ 接点",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "TC",
                .ComName = "TC",
                .Description = "タイマ コイル",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "TN",
                .ComName = "TN",
                .Description = "タイマ 現在値",
                .fHex = False,
                .fBit = False,
                .fWord = True,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "LTS",
                .ComName = "LTS",
                .Description = "ロングタイマ 接点",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "LTC",
                .ComName = "LTC",
                .Description = "ロングタイマ コイル",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "LTN",
                .ComName = "LTN",
                .Description = "ロングタイマ 現在値",
                .fHex = False,
                .fBit = False,
                .fWord = True,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "STS",
                .ComName = "STS",
                .Description = "積算タイマ 接点",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "STC",
                .ComName = "STC",
                .Description = "積算タイマ コイル",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "STN",
                .ComName = "STN",
                .Description = "積算タイマ 現在値",
                .fHex = False,
                .fBit = False,
                .fWord = True,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "LSTS",
                .ComName = "LSTS",
                .Description = "ロング積算タイマ 接点",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "LSTC",
                .ComName = "LSTC",
                .Description = "ロング積算タイマ コイル",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "LSTN",
                .ComName = "LSTN",
                .Description = "ロング積算タイマ 現在値",
                .fHex = False,
                .fBit = False,
                .fWord = True,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "CS",
                .ComName = "CS",
                .Description = "カウンタ 接点",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "CC",
                .ComName = "CC",
                .Description = "カウンタ コイル",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "CN",
                .ComName = "CN",
                .Description = "カウンタ 現在値",
                .fHex = False,
                .fBit = False,
                .fWord = True,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "LCS",
                .ComName = "LCS",
                .Description = "ロングカウンタ 接点",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "LCC",
                .ComName = "LCC",
                .Description = "ロングカウンタ コイル",
                .fHex = False,
                .fBit = True,
                .fWord = False,
                .fWordBit = False
            },
            New DeviceInformation With {
                .Name = "LCN",
                .ComName = "LCN",
                .Description = "ロングカウンタ 現在値",
                .fHex = False,
                .fBit = False,
                .fWord = True,
                .fWordBit = False
            }
        }
        iList.Add(New DeviceInformation With {
            .Name = "DX",
            .ComName = "DX",
            .Description = "ダイレクト入力リレー",
            .fHex = True,
            .fBit = True,
            .fWord = False,
            .fWordBit = False
        })
        iList.Add(New DeviceInformation With {
            .Name = "DY",
            .ComName = "DY",
            .Description = "ダイレクト出力リレー",
            .fHex = True,
            .fBit = True,
            .fWord = False,
            .fWordBit = False
        })
        iList.Add(New DeviceInformation With {
            .Name = "Z",
            .ComName = "Z",
            .Description = "インデックスレジスタ",
            .fHex = False,
            .fBit = False,
            .fWord = True,
            .fWordBit = False
        })
        iList.Add(New DeviceInformation With {
            .Name = "LZ",
            .ComName = "LZ",
            .Description = "ロングインデックスレジスタ",
            .fHex = False,
            .fBit = False,
            .fWord = True,
            .fWordBit = False
        })
        iList.Add(New DeviceInformation With {
            .Name = "R",
            .ComName = "R",
            .Description = "ファイルレジスタ(バンク)",
            .fHex = False,
            .fBit = False,
            .fWord = True,
            .fWordBit = True
        })
        iList.Add(New DeviceInformation With {
            .Name = "ZR",
            .ComName = "ZR",
            .Description = "ファイルレジスタ(連番)",
            .fHex = False,
            .fBit = False,
            .fWord = True,
            .fWordBit = True
        })
        iList.Add(New DeviceInformation With {
            .Name = "RD",
            .ComName = "RD",
            .Description = "リフレッシュデータレジスタ",
            .fHex = False,
            .fBit = False,
            .fWord = True,
            .fWordBit = True
        })
        Return iList.ToArray
    End Function

#Region "デバイス処理用関数"

    ''' <summary>
    ''' デバイスを種類、番地、ビットにバラす
    ''' </summary>
    ''' <param name="Device">デバイス</param>
    ''' <param name="DevTyp">種類</param>
    ''' <param name="DevNum">番地</param>
    ''' <param name="BitNum">ビット指定</param>
    ''' <returns>成功:True, 失敗:False</returns>
    Friend Overrides Function SeparateDevice(ByVal Device As String, _
                                             ByRef DevTyp As Integer, _
                                             ByRef DevNum As Integer, _
                                             ByRef BitNum As Integer) As Boolean
        ' Any exception inside is caught and turned into False. This covers a Nothing or empty
        ' name, a name too short for the Substring calls, and digits that fail to parse. When
        ' False comes back, DevTyp or DevNum may already hold values from the part that did
        ' succeed, so callers must not use them.
        Try
            ' Splitting on "." gives one part for a plain name and two for a name with a bit
            ' suffix. "D100.3.1" gives three parts and is rejected.
            Dim dev() As String = Device.Split((".").ToCharArray)
            Dim sBit As Boolean
'
' . が含まれているかをチェック
'
            Select Case dev.Length
                Case 1
                    sBit = False
                Case 2
                    sBit = True
                Case Else
                    Return False
            End Select
'
' デバイスの種類を文字列で取得
'
            dev(0) = dev(0).ToUpper
            ' Dispatch is on the first character, then on later ones where names share a prefix.
            ' X, Y, B, W, DX, DY, SB and SW numbers parse as hexadecimal and all others as
            ' decimal, so "X1F" is 31 while "M1F" fails. Decimal parsing also takes a sign, so
            ' "D-1" parses and is then refused by the negative-number check.
            Dim dtype As String = dev(0).Substring(0, 1)
            Select Case dtype
                Case "X" 'X
                    DevTyp = DEV_X
                    DevNum = Integer.Parse(dev(0).Substring(1), Globalization.NumberStyles.HexNumber)

                Case "Y" 'Y
                    DevTyp = DEV_Y
                    DevNum = Integer.Parse(dev(0).Substring(1), Globalization.NumberStyles.HexNumber)

                Case "M" 'M
                    DevTyp = DEV_M
                    DevNum = Integer.Parse(dev(0).Substring(1))

                Case "F" 'F
                    DevTyp = DEV_F
                    DevNum = Integer.Parse(dev(0).Substring(1))

                Case "V" 'V
                    DevTyp = DEV_V
                    DevNum = Integer.Parse(dev(0).Substring(1))

                Case "B" 'B
                    DevTyp = DEV_B
                    DevNum = Integer.Parse(dev(0).Substring(1), Globalization.NumberStyles.HexNumber)

                Case "W" 'W
                    DevTyp = DEV_W
                    DevNum = Integer.Parse(dev(0).Substring(1), Globalization.NumberStyles.HexNumber)

                Case "R" 'R, RD
                    ' RD is tested before plain R, so "RD10" is RD number 10, not R with the
                    ' unparsable number "D10".
                    Dim d2 As String = dev(0).Substring(1, 1)
                    If (d2 = "D") Then
                        'RD
                        DevTyp = DEV_RD
                        DevNum = Integer.Parse(dev(0).Substring(2))
                    Else
                        'R
                        DevTyp = DEV_R
                        DevNum = Integer.Parse(dev(0).Substring(1))
                    End If

                Case "D" 'D, DX, DY
                    ' DX and DY claim a second letter X or Y, so any other second character leaves
                    ' a data register. "DX10" is DX at hex 16, while "D10" is D at decimal 10.
                    Dim d2 As String = dev(0).Substring(1, 1)
                    Select Case d2
                        Case "X"    'DX
                            DevTyp = DEV_DX
                            DevNum = Integer.Parse(dev(0).Substring(2), Globalization.NumberStyles.HexNumber)
                        Case "Y"    'DY
                            DevTyp = DEV_DY
                            DevNum = Integer.Parse(dev(0).Substring(2), Globalization.NumberStyles.HexNumber)
                        Case Else   'D
                            DevTyp = DEV_D
                            DevNum = Integer.Parse(dev(0).Substring(1))
                    End Select

                Case "T" 'T
                    ' T must be followed by S, C or N. A bare "T10" returns False instead of being
                    ' read as a timer number.
                    Dim d2 As String = dev(0).Substring(1, 1)
                    Select Case d2
                        Case "S"    'TS
                            DevTyp = DEV_TS
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case "C"    'TC
                            DevTyp = DEV_TC
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case "N"    'TN
                            DevTyp = DEV_TN
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case Else
                            Return False
                    End Select

                Case "L" 'LT, LST, LC, L, LZ
                    ' After L, the second character picks the LT, LST, LC or LZ families. Any
                    ' other character, normally a digit, leaves a plain latch relay, e.g. "L20" is
                    ' L number 20.
                    Dim d2 As String = dev(0).Substring(1, 1)
                    Select Case d2
                        Case "T"    'LT
                            Dim d3 As String = dev(0).Substring(2, 1)
                            Select Case d3
                                Case "S"    'LTS
                                    DevTyp = DEV_LTS
                                    DevNum = Integer.Parse(dev(0).Substring(3))
                                Case "C"    'LTC
                                    DevTyp = DEV_LTC
                                    DevNum = Integer.Parse(dev(0).Substring(3))
                                Case "N"    'LTN
                                    DevTyp = DEV_LTN
                                    DevNum = Integer.Parse(dev(0).Substring(3))
                                Case Else
                                    Return False
                            End Select

                        Case "S"    'LSTS, LSTC, LSTN
                            Dim d3 As String = dev(0).Substring(2, 1)
                            If (d3 = "T") Then
                                Dim d4 As String = dev(0).Substring(3, 1)
                                Select Case d4
                                    Case "S"    'LSTS
                                        DevTyp = DEV_LSTS
                                        DevNum = Integer.Parse(dev(0).Substring(4))
                                    Case "C"    'LSTC
                                        DevTyp = DEV_LSTC
                                        DevNum = Integer.Parse(dev(0).Substring(4))
                                    Case "N"    'LSTN
                                        DevTyp = DEV_LSTN
                                        DevNum = Integer.Parse(dev(0).Substring(4))
                                    Case Else
                                        Return False
                                End Select
                            Else
                                Return False
                            End If

                        Case "C"    'LCS, LCC, LCN
                            Dim d3 As String = dev(0).Substring(2, 1)
                            Select Case d3
                                Case "S"    'LCS
                                    DevTyp = DEV_LCS
                                    DevNum = Integer.Parse(dev(0).Substring(3))
                                Case "C"    'LCC
                                    DevTyp = DEV_LCC
                                    DevNum = Integer.Parse(dev(0).Substring(3))
                                Case "N"    'LCN
                                    DevTyp = DEV_LCN
                                    DevNum = Integer.Parse(dev(0).Substring(3))
                                Case Else
                                    Return False
                            End Select

                        Case "Z"    'LZ
                            DevTyp = DEV_LZ
                            DevNum = Integer.Parse(dev(0).Substring(2))

                        Case Else   'L
                            DevTyp = DEV_L
                            DevNum = Integer.Parse(dev(0).Substring(1))
                    End Select

                Case "S" 'S, STS, STC, STN, SM, SD, SB, SW
                    ' Besides SM, SD, SB, SW and the three-letter STS, STC and STN, the two-letter
                    ' SS, SC and SN map to those same three types. Any other second character
                    ' leaves S, e.g. "S5".
                    Dim d2 As String = dev(0).Substring(1, 1)
                    Select Case d2
                        Case "M"    'SM
                            DevTyp = DEV_SM
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case "D"    'SD
                            DevTyp = DEV_SD
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case "S"    'SS
                            DevTyp = DEV_STS
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case "C"    'SC
                            DevTyp = DEV_STC
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case "N"    'SN
                            DevTyp = DEV_STN
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case "B" 'SB
                            DevTyp = DEV_SB
                            DevNum = Integer.Parse(dev(0).Substring(2), Globalization.NumberStyles.HexNumber)
                        Case "W" 'SW
                            DevTyp = DEV_SW
                            DevNum = Integer.Parse(dev(0).Substring(2), Globalization.NumberStyles.HexNumber)
                        Case "T" 'ST
                            Dim d3 As String = dev(0).Substring(2, 1)
                            Select Case d3
                                Case "S"    'STS
                                    DevTyp = DEV_STS
                                    DevNum = Integer.Parse(dev(0).Substring(3))
                                Case "C"    'STC
                                    DevTyp = DEV_STC
                                    DevNum = Integer.Parse(dev(0).Substring(3))
                                Case "N"    'STN
                                    DevTyp = DEV_STN
                                    DevNum = Integer.Parse(dev(0).Substring(3))
                                Case Else
                                    Return False
                            End Select
                        Case Else   'S
                            DevTyp = DEV_S
                            DevNum = Integer.Parse(dev(0).Substring(1))
                    End Select

                Case "C" 'CS, CC, CN
                    Dim d2 As String = dev(0).Substring(1, 1)
                    Select Case d2
                        Case "S"    'CS
                            DevTyp = DEV_CS
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case "C"    'CC
                            DevTyp = DEV_CC
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case "N"    'CN
                            DevTyp = DEV_CN
                            DevNum = Integer.Parse(dev(0).Substring(2))
                        Case Else
                            Return False
                    End Select

                Case "Z" 'Z, ZR
                    ' "ZZ5" is accepted as another spelling of Z5, next to plain "Z5" and "ZR".
                    Dim d2 As String = dev(0).Substring(1, 1)
                    Select Case d2
                        Case "R"    'ZR
                            DevTyp = DEV_ZR
                            DevNum = Integer.Parse(dev(0).Substring(2))

                        Case "Z"    'ZZ
                            DevTyp = DEV_Z
                            DevNum = Integer.Parse(dev(0).Substring(2))

                        Case Else   'Z
                            DevTyp = DEV_Z
                            DevNum = Integer.Parse(dev(0).Substring(1))
                    End Select

                Case Else
                    Return False
            End Select
'
' デバイスの番地を取り出し
'
            If (DevNum < 0) Then Return False
'
' デバイス範囲を簡単チェック
'
            If (DevTyp < 0 Or DevTyp > DEV_RD) Then Return False
'
' ビットアドレスを取り出し
'
            Select Case DevTyp
                ' Only these word devices accept a ".n" bit suffix. The suffix is hex, so "D100.A"
                ' is bit 10, and it must lie from 0 to MAX_BIT_NUMBER.
                Case DEV_SD, DEV_D, DEV_W, DEV_SW, DEV_R, DEV_ZR, DEV_RD
                    ' The suffix is parsed only for the seven word types listed above. Any number
                    ' of hex digits is accepted as long as the value falls within 0 to
                    ' MAX_BIT_NUMBER.
                    If (sBit = True) Then
                        ' An empty suffix such as "D100." makes this parse throw, and the Catch
                        ' turns that into False. Hex parsing also refuses a sign, so "D100.-1"
                        ' fails the same way.
                        BitNum = Integer.Parse(dev(1), System.Globalization.NumberStyles.HexNumber)
                        If (BitNum < 0 Or BitNum > MAX_BIT_NUMBER) Then Return False
                    Else
                        ' -1 means no bit position throughout this class. JudgeDeviceType,
                        ' IsBitDevice, IsWordDevice, IsWordAvailable and the RemakeDevice overload
                        ' all test for it.
                        BitNum = -1
                    End If
                Case Else
                    ' A suffix on any other type, e.g. "M100.1" or "TN5.0", makes the whole name
                    ' invalid.
                    If (sBit = True) Then Return False
                    BitNum = -1
            End Select

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' デバイスがビットデバイスかを判断
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns>True:ビットデバイス, False:ワードデバイス</returns>
    Public Overrides Function IsBitDevice(ByVal Device As String) As Boolean
        ' Returns True for the bit-device types and for any word device carrying a bit suffix, so
        ' "D100.3" counts as a bit. A name that fails to parse also gives False, the same answer
        ' as a plain word device.
        Dim typ, num, bitp As Integer
        '
        ' デバイス種類と番地を分離
        '
        If (SeparateDevice(Device, typ, num, bitp) = False) Then
            Return False
        End If

        Select Case typ
            Case DEV_SM, _
                 DEV_X To DEV_B, _
                 DEV_TS, DEV_TC, DEV_LTS, DEV_LTC, DEV_STS, DEV_STC, DEV_LSTS, DEV_LSTC, _
                 DEV_CS, DEV_CC, DEV_LCS, DEV_LCC, _
                 DEV_SB, DEV_S, DEV_DX, DEV_DY
                Return True
            Case Else
                If (bitp <> -1) Then Return True
        End Select

        Return False

    End Function

    ''' <summary>
    ''' デバイスがワードデバイスかを判断
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns>True:ワードデバイス, False:ビットデバイス</returns>
    Public Overrides Function IsWordDevice(ByVal Device As String) As Boolean
        ' The fifteen types listed are exactly those JudgeDeviceType does not treat as bit
        ' devices, and only their plain form qualifies. Bit devices, suffixed names and unparsable
        ' names all give False, so False alone does not identify a bit device.
        Dim typ, num, bitp As Integer
        '
        ' デバイス種類と番地を分離
        '
        If (SeparateDevice(Device, typ, num, bitp) = False) Then
            Return False
        End If

        Select Case typ
            Case DEV_SD, DEV_D, DEV_W, _
                 DEV_TN, DEV_LTN, DEV_STN, DEV_LSTN, _
                 DEV_CN, DEV_LCN, _
                 DEV_SW, _
                 DEV_Z, DEV_LZ, DEV_R, DEV_ZR, DEV_RD
                If (bitp = -1) Then Return True
        End Select

        Return False

    End Function

    ''' <summary>
    ''' ワードデバイスとして使用できるデバイスかを判断
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <returns>True:使用可能, False:使用出来ない</returns>
    Public Overrides Function IsWordAvailable(ByVal Device As String) As Boolean
        ' A plain word device qualifies. So does a bit device whose number starts a word, e.g.
        ' "M96" or "X10" (hex 16), but not "M100". A word bit such as "D100.3" never qualifies.
        Dim typ, num, bitp As Integer
        '
        ' デバイス種類と番地を分離
        '
        If (SeparateDevice(Device, typ, num, bitp) = False) Then
            Return False
        End If

        Select Case typ
            Case DEV_SD, DEV_D, DEV_W, _
                 DEV_TN, DEV_LTN, DEV_STN, DEV_LSTN, _
                 DEV_CN, DEV_LCN, _
                 DEV_SW, _
                 DEV_Z, DEV_LZ, DEV_R, DEV_ZR, DEV_RD
                If (bitp = -1) Then Return True
            Case Else
                If ((num And MAX_BIT_NUMBER) = 0) Then Return True
        End Select

        Return False

    End Function

    ''' <summary>
    ''' 指定された量でデバイスをずらす(ワード、ビットデバイスが混在している場合用)
    ''' </summary>
    ''' <param name="Device">デバイス(M100など)</param>
    ''' <param name="Offset">ずらす単位で指定(-1, 2, 3など)</param>
    ''' <returns>ずらしたデバイス。失敗の場合空文字を返す</returns>
    Public Overrides Function RemakeDevice(ByVal Device As String, _
                                           Optional ByVal Offset As Integer = 0) As String
        ' The unit of Offset follows the parsed name: points for a bit device, words for a plain
        ' word device, and bits for a word with a suffix. For example, "M100" with 2 gives
        ' "M00102", and "D100.F" with 1 gives "D00101.0". A name that fails to parse gives "".
        Dim typ, num, bitp As Integer
        '
        ' デバイス種類と番地を分離
        '
        If (SeparateDevice(Device, typ, num, bitp) = False) Then
            Return ""
        End If

        Return RemakeDevice(typ, num, bitp, Offset)

    End Function

    ''' <summary>
    ''' ワード単位でデバイスをずらす
    ''' </summary>
    ''' <param name="Device">デバイス(M100など)</param>
    ''' <param name="Offset">ずらす単位で指定(-1, 2, 3など)</param>
    ''' <returns>ずらしたデバイス。失敗の場合空文字を返す</returns>
    Public Overrides Function RemakeDeviceWord(ByVal Device As String, _
                                               ByVal Offset As Integer) As String
        Dim typ, num, bitp As Integer
        '
        ' デバイス種類と番地を分離
        '
        If (SeparateDevice(Device, typ, num, bitp) = False) Then
            Return ""
        End If

        ' Scaling by BITS_PER_WORD makes a bit device move by whole words, e.g. "M0" with 2 gives
        ' "M00032". Devices that are not bit devices keep Offset unchanged.
        Dim dd As DeviceCodeType = JudgeDeviceType(typ, num, bitp)
        If (dd.fBitDev = True) Then
            Offset = Offset * BITS_PER_WORD
        End If
        Return RemakeDevice(typ, num, bitp, Offset)

    End Function

    ''' <summary>
    ''' デバイスをワードに合わせる(0, 16, 32などにずらす)
    ''' </summary>
    ''' <param name="Device">デバイス(M100など)</param>
    ''' <returns>ずらしたデバイス。失敗の場合空文字を返す</returns>
    Public Overrides Function AdjustWordDevice(ByVal Device As String) As String
        Dim typ, num, bitp As Integer
        Dim ty As DeviceCodeType
        '
        ' デバイス種類と番地を分離
        '
        If (SeparateDevice(Device, typ, num, bitp) = False) Then
            Return ""
        End If

        ' Bit devices are aligned down to a word start, so "M100" gives "M00096". Word devices
        ' lose any bit suffix, so "D100.3" gives "D00100". The result uses RemakeDevice's
        ' zero-padded form.
        ty = JudgeDeviceType(typ, num, bitp)
        If (ty.fBitDev = True) Then
            num = num And Not MAX_BIT_NUMBER
        Else
            bitp = -1
        End If

        Return RemakeDevice(typ, num, bitp, 0)

    End Function

#End Region

#Region "必要な関数"

    ''' <summary>
    ''' デバイスタイプを判断
    ''' </summary>
    ''' <param name="typ">typ</param>
    ''' <param name="num">num</param>
    ''' <param name="bit">bit</param>
    ''' <returns>DeviceCodeType変数(詳細は定義を参照)</returns>
    Private Shared Function JudgeDeviceType(ByVal typ As Integer, _
                                            ByVal num As Integer, _
                                            ByVal bit As Integer) As DeviceCodeType
        ' num is not used; the result depends only on the type and on whether bit is -1. Bit
        ' devices get fBitDev, fBitOK and fWordOK together, since they are written one point at a
        ' time or read 16 points a word. For word devices fBitOK and fWordOK are exclusive: a
        ' suffix allows bit access only, and no suffix allows word access only.
        Dim dtyp As New DeviceCodeType

        Select Case typ
            Case DEV_SM, _
                 DEV_X To DEV_B, _
                 DEV_TS To DEV_TC, DEV_LTS To DEV_LTC, _
                 DEV_STS To DEV_STC, DEV_LSTS To DEV_LSTC, _
                 DEV_CS To DEV_CC, DEV_LCS To DEV_LCC, _
                 DEV_SB, DEV_S, DEV_DX, DEV_DY
                dtyp.fBitDev = True
                dtyp.fBitOK = True
                dtyp.fWordOK = True
            Case Else
                dtyp.fWordDev = True
                If (bit <> -1) Then
                    dtyp.fBitOK = True
                Else
                    dtyp.fWordOK = True
                End If
        End Select

        ' fHex decides whether SetSendBufForDeviceInfoAsc writes the number as hex digits or
        ' decimal digits. The binary format ignores it.
        Select Case typ
            Case DEV_X, DEV_Y, DEV_B, DEV_W, _
                 DEV_SB, DEV_SW, DEV_DX, DEV_DY
                dtyp.fHex = True
            Case DEV_ZR
                dtyp.fHex = True
        End Select

        Return dtyp

    End Function

    ''' <summary>
    ''' デバイス情報を送信バッファにセットする(16進、10進指定)
    ''' </summary>
    ''' <param name="idx">セットする位置</param>
    ''' <param name="typ">デバイス種類</param>
    ''' <param name="num">デバイス番号</param>
    ''' <param name="fHex">True:16進デバイス</param>
    ''' <returns>セットした次の位置</returns>
    Private Function SetSendBufForDeviceInfoAsc(ByVal idx As Integer, _
                                                ByVal typ As Integer, _
                                                ByVal num As Integer, _
                                                ByVal fHex As Boolean) As Integer
        ' The field is the four-character code from GetDeviceCodeAsc followed by eight digits, 12
        ' characters in all. For example, D100 gives "D***00000100" and X1F gives "X***0000001F".
        ' Masking with Integer.MaxValue clears the sign bit, so no minus sign can enter the
        ' digits.
        Dim si As String
        If (fHex = True) Then
            si = GetDeviceCodeAsc(typ) & (num And Integer.MaxValue).ToString("X8")
        Else
            si = GetDeviceCodeAsc(typ) & (num And Integer.MaxValue).ToString("D8")
        End If
        For i As Integer = 0 To si.Length - 1
            ' Asc returns each character's code, which for these digits, letters and '*' is its
            ' ASCII byte. The bytes are written one per position from idx.
            _ComInfo.Bufs(idx + i) = CByte(Asc(si.Substring(i, 1)))
        Next
        Return idx + si.Length

    End Function

    ''' <summary>
    ''' データ情報を送信バッファにセットする(16進)
    ''' </summary>
    ''' <param name="idx">セットする位置</param>
    ''' <param name="data">データ情報</param>
    ''' <param name="fbyte">True:1バイト限定, False:2バイト</param>
    ''' <returns>セットした次の位置</returns>
    Private Function SetSendBufForDataInfoAsc(ByVal idx As Integer, _
                                              ByVal data As Short, _
                                              Optional ByVal fbyte As Boolean = False) As Integer
        Dim si As String
        If (fbyte = False) Then
            ' X4 prints the two's-complement value as four hex digits, so -1 becomes "FFFF" and 10
            ' becomes "000A". With fbyte, only the last two digits, the low byte, are kept.
            si = data.ToString("X4")
        Else
            si = Right(data.ToString("X4"), 2)
        End If
        For i As Integer = 0 To si.Length - 1
            _ComInfo.Bufs(idx + i) = CByte(Asc(si.Substring(i, 1)))
        Next
        Return idx + si.Length

    End Function

    ''' <summary>
    ''' デバイス情報を送信バッファにセットする(バイナリ指定)
    ''' </summary>
    ''' <param name="idx">セットする位置</param>
    ''' <param name="typ">デバイス種類</param>
    ''' <param name="num">デバイス番号</param>
    ''' <returns>セットした次の位置</returns>
    Private Function SetSendBufForDeviceInfoBin(ByVal idx As Integer, _
                                                ByVal typ As Integer, _
                                                ByVal num As Integer) As Integer
        ' The binary field is the number in four bytes copied from num by CopyMemory, then the
        ' two-byte code from GetDeviceCodeBin: six bytes in all. There is no hex or decimal choice
        ' here because the number is sent as a value, not as digits.
        CopyMemory(_ComInfo.Bufs, idx, num, 4)
        idx += 4
        CopyMemory(_ComInfo.Bufs, idx, GetDeviceCodeBin(typ), 2)
        Return idx + 2

    End Function

    ''' <summary>
    ''' デバイスを種類、番地から再生成
    ''' </summary>
    ''' <param name="DevTyp">デバイス種類</param>
    ''' <param name="DevNum">デバイス番号</param>
    ''' <param name="BitNum">ビット指定</param>
    ''' <param name="Offset"></param>
    ''' <returns></returns>
    Private Overloads Shared Function RemakeDevice(ByVal DevTyp As Integer, _
                                                   ByVal DevNum As Integer, _
                                                   ByVal BitNum As Integer, _
                                                   ByVal Offset As Integer) As String
        ' A BitNum below 0 selects the plain form, where Offset is added to the number directly.
        ' Otherwise the word-bit form is used, where Offset counts bits. A negative resulting
        ' number, or a type with no format in the chosen branch, gives "".
        Dim no, bit As Integer
        Dim dn As String

        If (BitNum < 0) Then
            no = DevNum + Offset
            If (no < 0) Then
                Return ""
            End If
            Select Case DevTyp
                Case DEV_SM
                    ' Widths are minimums: ToString pads with zeros but prints longer numbers in
                    ' full, so 123456 as M gives "M123456". Hex types print upper-case digits,
                    ' which SeparateDevice parses back the same way.
                    dn = "SM" & no.ToString("D4")
                Case DEV_SD
                    dn = "SD" & no.ToString("D4")
                Case DEV_X
                    dn = "X" & no.ToString("X4")
                Case DEV_Y
                    dn = "Y" & no.ToString("X4")
                Case DEV_M
                    dn = "M" & no.ToString("D5")
                Case DEV_L
                    dn = "L" & no.ToString("D4")
                Case DEV_F
                    dn = "F" & no.ToString("D4")
                Case DEV_V
                    dn = "V" & no.ToString("D4")
                Case DEV_B
                    dn = "B" & no.ToString("X4")
                Case DEV_D
                    dn = "D" & no.ToString("D5")
                Case DEV_W
                    dn = "W" & no.ToString("X4")
                Case DEV_TS
                    dn = "TS" & no.ToString("D4")
                Case DEV_TC
                    dn = "TC" & no.ToString("D4")
                Case DEV_TN
                    dn = "TN" & no.ToString("D4")
                Case DEV_LTS
                    dn = "LTS" & no.ToString("D4")
                Case DEV_LTC
                    dn = "LTC" & no.ToString("D4")
                Case DEV_LTN
                    dn = "LTN" & no.ToString("D4")
                Case DEV_STS
                    dn = "STS" & no.ToString("D4")
                Case DEV_STC
                    dn = "STC" & no.ToString("D4")
                Case DEV_STN
                    dn = "STN" & no.ToString("D4")
                Case DEV_LSTS
                    dn = "LSTS" & no.ToString("D4")
                Case DEV_LSTC
                    dn = "LSTC" & no.ToString("D4")
                Case DEV_LSTN
                    dn = "LSTN" & no.ToString("D4")
                Case DEV_CS
                    dn = "CS" & no.ToString("D4")
                Case DEV_CC
                    dn = "CC" & no.ToString("D4")
                Case DEV_CN
                    dn = "CN" & no.ToString("D4")
                Case DEV_LCS
                    dn = "LCS" & no.ToString("D4")
                Case DEV_LCC
                    dn = "LCC" & no.ToString("D4")
                Case DEV_LCN
                    dn = "LCN" & no.ToString("D4")
                Case DEV_SB
                    dn = "SB" & no.ToString("X4")
                Case DEV_SW
                    dn = "SW" & no.ToString("X4")
                Case DEV_S
                    dn = "S" & no.ToString("D4")
                Case DEV_DX
                    dn = "DX" & no.ToString("X4")
                Case DEV_DY
                    dn = "DY" & no.ToString("X4")
                Case DEV_Z
                    dn = "Z" & no.ToString("D2")
                Case DEV_LZ
                    ' LZ is the only type printed with no padding at all.
                    dn = "LZ" & no.ToString
                Case DEV_R
                    dn = "R" & no.ToString("D5")
                Case DEV_ZR
                    dn = "ZR" & no.ToString("D6")
                Case DEV_RD
                    dn = "RD" & no.ToString("D6")
                Case Else
                    dn = ""
            End Select
        Else
            ' Offset counts bits here and may carry into neighbouring words. \ and Mod truncate
            ' toward zero, so a negative sum leaves a negative remainder; the next step borrows
            ' one word to bring it into range. Example: bit 3 with Offset -5 gives 0 words and
            ' remainder -2, which becomes one word back and bit BITS_PER_WORD - 2.
            no = ((BitNum + Offset) \ BITS_PER_WORD)
            bit = (BitNum + Offset) Mod BITS_PER_WORD
            If (bit < 0) Then
                no -= 1
                bit += BITS_PER_WORD
            End If
            ' The word carry is added to DevNum only after normalising. For example, "D100.0" with
            ' Offset -1 gives 0 words and remainder -1, which becomes one word back and bit 15, so
            ' the result is "D00099.F".
            no += DevNum
            If (no < 0) Then
                Return ""
            End If
            Select Case DevTyp
                Case DEV_SD
                    ' Only the seven types that SeparateDevice lets take a suffix have a bit form
                    ' here. The bit is printed in hex without padding, the same form
                    ' SeparateDevice reads back.
                    dn = "SD" & no.ToString("D4") & "." & bit.ToString("X")
                Case DEV_D
                    dn = "D" & no.ToString("D5") & "." & bit.ToString("X")
                Case DEV_W
                    dn = "W" & no.ToString("X4") & "." & bit.ToString("X")
                Case DEV_SW
                    dn = "SW" & no.ToString("X4") & "." & bit.ToString("X")
                Case DEV_R
                    dn = "R" & no.ToString("D5") & "." & bit.ToString("X")
                Case DEV_ZR
                    dn = "ZR" & no.ToString("D6") & "." & bit.ToString("X")
                Case DEV_RD
                    dn = "RD" & no.ToString("D6") & "." & bit.ToString("X")
                Case Else
                    dn = ""
            End Select
        End If

        Return dn

    End Function

    ''' <summary>
    ''' デバイスコードASCII文字列を取得
    ''' </summary>
    ''' <param name="DevTyp">デバイスタイプ</param>
    ''' <returns>デバイスコード文字列</returns>
    Private Shared Function GetDeviceCodeAsc(ByVal DevTyp As Integer) As String
        ' Every code is padded with '*' to four characters, so the ASCII device field keeps its
        ' fixed 12-character width. An unknown type gives "", which would shorten that field.
        Select Case DevTyp
            Case DEV_SM
                Return "SM**"
            Case DEV_SD
                Return "SD**"
            Case DEV_X
                Return "X***"
            Case DEV_Y
                Return "Y***"
            Case DEV_M
                Return "M***"
            Case DEV_L
                Return "L***"
            Case DEV_F
                Return "F***"
            Case DEV_V
                Return "V***"
            Case DEV_B
                Return "B***"
            Case DEV_D
                Return "D***"
            Case DEV_W
                Return "W***"
            Case DEV_TS
                Return "TS**"
            Case DEV_TC
                Return "TC**"
            Case DEV_TN
                Return "TN**"
            Case DEV_LTS
                Return "LTS*"
            Case DEV_LTC
                Return "LTC*"
            Case DEV_LTN
                Return "LTN*"
            Case DEV_STS
                Return "STS*"
            Case DEV_STC
                Return "STC*"
            Case DEV_STN
                Return "STN*"
            Case DEV_LSTS
                Return "LSTS"
            Case DEV_LSTC
                Return "LSTC"
            Case DEV_LSTN
                Return "LSTN"
            Case DEV_CS
                Return "CS**"
            Case DEV_CC
                Return "CC**"
            Case DEV_CN
                Return "CN**"
            Case DEV_LCS
                Return "LCS*"
            Case DEV_LCC
                Return "LCC*"
            Case DEV_LCN
                Return "LCN*"
            Case DEV_SB
                Return "SB**"
            Case DEV_SW
                Return "SW**"
            Case DEV_S
                Return "S***"
            Case DEV_DX
                Return "DX**"
            Case DEV_DY
                Return "DY**"
            Case DEV_Z
                Return "Z***"
            Case DEV_LZ
                Return "LZ**"
            Case DEV_R
                Return "R***"
            Case DEV_ZR
                Return "ZR**"
            Case DEV_RD
                Return "RD**"
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' デバイスコードバイナリを取得
    ''' </summary>
    ''' <param name="DevTyp">デバイスタイプ</param>
    ''' <returns>デバイスコード</returns>
    Private Shared Function GetDeviceCodeBin(ByVal DevTyp As Integer) As Short
        ' Supplies the two-byte code that SetSendBufForDeviceInfoBin writes after the number. The
        ' values are fixed per type and unrelated to the DEV_ numbering. An unknown type gives 0.
        Select Case DevTyp
            Case DEV_SM
                Return &H91
            Case DEV_SD
                Return &HA9
            Case DEV_X
                Return &H9C
            Case DEV_Y
                Return &H9D
            Case DEV_M
                Return &H90
            Case DEV_L
                Return &H92
            Case DEV_F
                Return &H93
            Case DEV_V
                Return &H94
            Case DEV_B
                Return &HA0
            Case DEV_D
                Return &HA8
            Case DEV_W
                Return &HB4
            Case DEV_TS
                Return &HC1
            Case DEV_TC
                Return &HC0
            Case DEV_TN
                Return &HC2
            Case DEV_LTS
                Return &H51
            Case DEV_LTC
                Return &H50
            Case DEV_LTN
                Return &H52
            Case DEV_STS
                Return &HC7
            Case DEV_STC
                Return &HC6
            Case DEV_STN
                Return &HC8
            Case DEV_LSTS
                Return &H59
            Case DEV_LSTC
                Return &H58
            Case DEV_LSTN
                Return &H5A
            Case DEV_CS
                Return &HC4
            Case DEV_CC
                Return &HC3
            Case DEV_CN
                Return &HC5
            Case DEV_LCS
                Return &H55
            Case DEV_LCC
                Return &H54
            Case DEV_LCN
                Return &H56
            Case DEV_SB
                Return &HA1
            Case DEV_SW
                Return &HB5
            Case DEV_S
                Return &H98
            Case DEV_DX
                Return &HA2
            Case DEV_DY
                Return &HA3
            Case DEV_Z
                Return &HCC
            Case DEV_LZ
                Return &H62
            Case DEV_R
                Return &HAF
            Case DEV_ZR
                Return &HB0
            Case DEV_RD
                Return &H2C
            Case Else
                Return 0
        End Select

    End Function

#End Region

    ''' <summary>
    ''' 接続中の場合Trueを返す
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function IsOpened() As Boolean
        ' AccessDeviceBlock and WriteBitDevice check this before building any request; the answer
        ' comes entirely from the base class.
        Return MyBase.IsOpened()
    End Function

    ''' <summary>
    ''' PLCに接続する
    ''' </summary>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Public Overrides Function Open() As Integer
        ' Delegates entirely to the base class; nothing protocol-specific happens here on
        ' connecting.
        Return MyBase.Open()
    End Function

    ''' <summary>
    ''' Open()で開いた接続を終了する
    ''' </summary>
    ''' <returns>0:成功, 0以外:エラーコード</returns>
    Public Overrides Function Close() As Integer
        ' Delegates entirely to the base class, like Open.
        Return MyBase.Close()
    End Function

End Class
