' Implements the PLCComm driver for KEYENCE PLCs over the MC protocol 3E frame, with the request
' body encoded as ASCII or binary according to IsAscii. Each public call first parses a KEYENCE
' device name such as "MR1203", "DM100.3" or "W1F" into an internal type code, number and optional
' bit through SeparateDevice. JudgeDeviceType then classifies the result, and AccessDeviceBlock or
' WriteBitDevice builds the request from that. Requests are assembled index by index in the shared
' _ComInfo.Bufs buffer and sent through ExchangeMC3E, and every access records its duration in
' _ComInfo.Elapsed. Setting, clearing or toggling one bit of a word device reads the word, changes
' it and writes it back. Access methods return RET_NOT_OPENED until the connection is opened.
Option Explicit On
Option Strict On

Imports System.Globalization

''' <summary>
''' ComClass exposes the public members of this class to COM clients, including the overrides that
''' only forward to PLCComm.
''' </summary>
<ComClass()>
Public Class PLC_MCKV
	Inherits PLCComm

    '////////////////////////////////////////////////////
    'デバイスタイプ(キーエンスのD/Pコード)
    '
    Private Const DEV_W As Integer = 10
    ''' <summary>
    ''' Internal type codes. DEV_W is the top of the word range "6 To DEV_W" used in several Select
    ''' Case checks. T and C contacts are bit types, while TC and CC current values are word-only
    ''' types that refuse a ".n" suffix. The other types appear as literals: 0 to 4 for R, B, MR, LR
    ''' and CR, 6 to 9 for DM, EM, FM and ZF, and 26 for CM.
    ''' </summary>
    Private Const DEV_T As Integer = 13
    Private Const DEV_TC As Integer = 14
    Private Const DEV_C As Integer = 16
    Private Const DEV_CC As Integer = 17

    Public Sub New()
        ' Sets the default port in the base communication parameters when the object is created.
        Me._ComPrm.Port = 5000
    End Sub

    '////////////////////////////////////////////////////
    'メーカー機種名称を設定する
    '
    Public Overrides ReadOnly Property VenderName() As VenderNames
        Get
            Return VenderNames.KEYENCE
        End Get
    End Property

    '/////////////////////////////////////////////////////////////////////////
    'プロトコルの名称を設定する
    '
    Public Overrides ReadOnly Property ProtocolName() As ProtocolNames
        Get
            ' Requests are framed by MakeMC3EHeader and sent by ExchangeMC3E, both inherited from
            ' PLCComm.
            Return ProtocolNames.MC3E
        End Get
    End Property

    '/////////////////////////////////////////////////////////////////////////
    '継承したプロパティ
    '
    Public Overrides Property IsLogging() As Boolean
        Get
            ' This property and every property down to CPUCheckTime forwards unchanged to the same
            ' member of PLCComm, so all connection state lives in the base class.
            Return MyBase.IsLogging
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsLogging = Value
        End Set
    End Property

    Public Overrides Property LogPath() As String
        Get
            Return MyBase.LogPath
        End Get
        Set(ByVal Value As String)
            MyBase.LogPath = Value
        End Set
    End Property

    Public Overrides Property Timeout() As Integer
        Get
            Return MyBase.Timeout
        End Get
        Set(ByVal Value As Integer)
            MyBase.Timeout = Value
        End Set
    End Property

    Public Overrides Property IPAddress() As String
        Get
            Return MyBase.IPAddress
        End Get
        Set(ByVal Value As String)
            MyBase.IPAddress = Value
        End Set
    End Property

    Public Overrides Property PortNumber() As Integer
        Get
            Return MyBase.PortNumber
        End Get
        Set(ByVal Value As Integer)
            MyBase.PortNumber = Value
        End Set
    End Property

    Public Overrides Property BindPort() As Integer
        Get
            Return MyBase.BindPort
        End Get
        Set(ByVal value As Integer)
            MyBase.BindPort = value
        End Set
    End Property

    Public Overrides Property IsUdp() As Boolean
        Get
            Return MyBase.IsUdp
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsUdp = Value
        End Set
    End Property

    ''' <summary>
    ''' IsAscii chooses between ASCII and binary in SetSendBufForDeviceInfo and
    ''' SetSendBufForDataInfo. It also sets the stride used when AccessDeviceBlock reads response
    ''' words.
    ''' </summary>
    Public Overrides Property IsAscii() As Boolean
        Get
            Return MyBase.IsAscii
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsAscii = Value
        End Set
    End Property

    Public Overrides Property NetworkNumber() As Integer
        Get
            Return MyBase.NetworkNumber
        End Get
        Set(ByVal Value As Integer)
            MyBase.NetworkNumber = Value
        End Set
    End Property

    Public Overrides Property PCNumber() As Integer
        Get
            Return MyBase.PCNumber
        End Get
        Set(ByVal Value As Integer)
            MyBase.PCNumber = Value
        End Set
    End Property

    Public Overrides Property ReqUnitIONumber() As Integer
        Get
            Return MyBase.ReqUnitIONumber
        End Get
        Set(ByVal Value As Integer)
            MyBase.ReqUnitIONumber = Value
        End Set
    End Property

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
            Return MyBase.CPUCheckTime
        End Get
        Set(ByVal Value As Integer)
            MyBase.CPUCheckTime = Value
        End Set
    End Property

    '/////////////////////////////////////////////////////////////////////////
    'デバイスに１をセットする
    '
    '●引数
    'Device   In   デバイス名称("M100" "D200.0" など)
    '
    '戻り値  0:正常
    '       以下 エラーコード
    '
    Public Overrides Function SetBit(ByVal Device As String) As Integer

        Dim dtyp As Integer, dnum As Integer, bitn As Integer
        Dim btyp As DeviceCodeType


        ' The public overload parses without packing, so dnum keeps the n00 form as written, for
        ' example 1203 for "MR1203".
        If SeparateDevice(Device, dtyp, dnum, bitn) = False Then Return RET_INVALID_ARGUMENT

        btyp = JudgeDeviceType(dtyp, dnum, bitn)

        ' Bit devices also have fBitOK set, so this test must come before the fBitOK branch, or a
        ' bit device would be handled as a word.
        If btyp.fBitDev = True Then
            Return WriteBitDevice(Device, True)

        ElseIf btyp.fBitOK = True Then

            ' ワード-ビットアクセス
            Dim BitMask As Short
            Dim RetVal As Integer
            Dim ReadTime As Long
            Dim Dev As String
            Dim WordData(0) As Short

            ' For a word type, fBitOK is set only when a bit suffix was parsed, so the dot is
            ' present here. "DM100.3" gives "DM100".
            Dev = Device.Substring(0, Device.IndexOf("."))

            ' If the read fails, nothing is written and the read's error code is returned.
            RetVal = ReadDeviceBlock(Dev, 1, WordData)
            If RetVal <> 0 Then Return RetVal

            ' WriteDeviceBlock overwrites Elapsed with its own time, so the read time is kept here
            ' and added back afterwards.
            ReadTime = _ComInfo.Elapsed

            ' For bitn 3 the mask is 8. For bitn 15 it is &H8000, which is -32768 as a Short; the
            ' Or still sets only that bit.
            BitMask = 1S << bitn

            WordData(0) = WordData(0) Or BitMask

            RetVal = WriteDeviceBlock(Dev, 1, WordData)

            ' After this line, Elapsed covers both the read and the write.
            _ComInfo.Elapsed += ReadTime

            Return RetVal

        Else
            Return RET_INVALID_ARGUMENT
        End If

    End Function

    '/////////////////////////////////////////////////////////////////////////
    'デバイスにＯをセットする
    '
    '●引数
    'Device   In   デバイス名称("M100" "D200.0" など)
    '
    '戻り値  0:正常
    '       以下 エラーコード
    '
    Public Overrides Function ResetBit(ByVal Device As String) As Integer

        Dim dtyp As Integer, dnum As Integer, bitn As Integer
        Dim btyp As DeviceCodeType

        ' Parse failures, such as an unknown prefix or a suffix on a bit device, return
        ' RET_INVALID_ARGUMENT before any communication.
        If SeparateDevice(Device, dtyp, dnum, bitn) = False Then Return RET_INVALID_ARGUMENT

        btyp = JudgeDeviceType(dtyp, dnum, bitn)

        If btyp.fBitDev = True Then
            ' Bit devices are cleared with a single-point bit write; no read is needed.
            Return WriteBitDevice(Device, False)

        ElseIf btyp.fBitOK = True Then

            ' ワード-ビットアクセス
            Dim BitMask As Short
            Dim RetVal As Integer
            Dim ReadTime As Long
            Dim Dev As String
            Dim WordData(0) As Short

            ' The word part is taken from the text before the dot, so the number is read back in
            ' the form the caller wrote it.
            Dev = Device.Substring(0, Device.IndexOf("."))

            RetVal = ReadDeviceBlock(Dev, 1, WordData)
            If RetVal <> 0 Then Return RetVal

            ReadTime = _ComInfo.Elapsed

            ' For bitn 3 the mask is 8. Not turns it into &HFFF7, so the And clears bit 3 and
            ' keeps the other 15 bits.
            BitMask = 1S << bitn
            BitMask = Not BitMask

            WordData(0) = WordData(0) And BitMask

            RetVal = WriteDeviceBlock(Dev, 1, WordData)

            ' The read time saved above is added to the write time that WriteDeviceBlock stored.
            _ComInfo.Elapsed += ReadTime

            Return RetVal

        Else
            Return RET_INVALID_ARGUMENT
        End If
    End Function

    '/////////////////////////////////////////////////////////////////////////
    'デバイスを反転する
    '
    '●引数
    'Device   In   デバイス名称("M100" "D200.0" など)
    '
    '戻り値  0:正常
    '       以下 エラーコード
    '
    Public Overrides Function InverseBit(ByVal Device As String) As Integer

        Dim dtyp As Integer, dnum As Integer, bitn As Integer
        Dim btyp As DeviceCodeType


        If Me.SeparateDevice(Device, dtyp, dnum, bitn) = False Then Return RET_INVALID_ARGUMENT

        btyp = JudgeDeviceType(dtyp, dnum, bitn)

        ' A single bit point has no readable state on its own here, so the word holding it is
        ' read, the current bit is tested, and only the point itself is written back.
        If btyp.fBitDev = True Then

            Dim BitMask As Short
            Dim RetVal As Integer
            Dim ReadTime As Long
            Dim Dev As String
            Dim WordData(0) As Short

            Select Case dtyp
                ' The n00 types keep the bit in the last two decimal digits. "MR1203" gives Dev
                ' "MR01200" and bitn 3. bitn was -1 from the parse, so RemakeDevice takes its
                ' no-bit path and only reformats the number.
                Case 0, 2, 3, 4
                    Dev = RemakeDevice(dtyp, (dnum \ 100) * 100, bitn, 0)
                    bitn = dnum Mod 100
                Case Else
                    ' B, T and C number their points continuously, so the low bits are cleared to
                    ' find the first point of the word. With bits 0 to 15, "B1A" (26) gives Dev
                    ' "B0010" and bitn 10.
                    Dev = RemakeDevice(dtyp, dnum And (Not MAX_BIT_NUMBER), bitn, 0)
                    bitn = dnum And MAX_BIT_NUMBER
            End Select

            ' ReadDeviceBlock parses Dev again with packing, so it reads the word whose first
            ' point is Dev.
            RetVal = ReadDeviceBlock(Dev, 1, WordData)
            If RetVal <> 0 Then Return RetVal

            ReadTime = _ComInfo.Elapsed

            BitMask = 1S << bitn

            ' A clear bit is written as 1 and a set bit as 0. The write goes to the original
            ' Device through WriteBitDevice, so other points in the word are not rewritten.
            If (WordData(0) And BitMask) = 0 Then
                RetVal = WriteBitDevice(Device, True)
            Else
                RetVal = WriteBitDevice(Device, False)
            End If

            ' Elapsed then holds the bit-write time plus the read time.
            _ComInfo.Elapsed += ReadTime

            Return RetVal

        ElseIf btyp.fBitOK = True Then

            Dim BitMask As Short
            Dim RetVal As Integer
            Dim ReadTime As Long
            Dim Dev As String
            Dim WordData(0) As Short

            ' This is the word-with-suffix case. The toggle is done on the whole word and written
            ' back as one word.
            Dev = Device.Substring(0, Device.IndexOf("."))

            RetVal = ReadDeviceBlock(Dev, 1, WordData)
            If RetVal <> 0 Then Return RetVal

            ReadTime = _ComInfo.Elapsed

            BitMask = 1S << bitn
            ' Xor flips only the masked bit. For bitn 0, a value of 5 becomes 4 and a value of 4
            ' becomes 5.
            WordData(0) = WordData(0) Xor BitMask

            RetVal = WriteDeviceBlock(Dev, 1, WordData)

            _ComInfo.Elapsed += ReadTime

            Return RetVal

        Else
            Return RET_INVALID_ARGUMENT
        End If
    End Function


    '/////////////////////////////////////////////////////////////////////////
    '対応するデバイス名称を取得する
    '
    '戻り値  デバイス情報配列
    '
    Public Overrides Function GetAvailableDeviceInfo() As DeviceInformation()

        ' Lists every prefix family that SeparateDevice accepts. fHex marks the names whose
        ' numbers are parsed and formatted in hex (B and W), and fWordBit marks the word types
        ' that accept a ".n" suffix. TC and CC have fWordBit False because the parser rejects a
        ' suffix on them.
        Dim ary As New List(Of DeviceInformation) From
        {
            New DeviceInformation With {.Name = "R", .ComName = "R", .Description = "リレー", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False},
            New DeviceInformation With {.Name = "B", .ComName = "B", .Description = "リンクリレー", .fHex = True, .fBit = True, .fWord = False, .fWordBit = False},
            New DeviceInformation With {.Name = "MR", .ComName = "MR", .Description = "内部補助リレー", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False},
            New DeviceInformation With {.Name = "LR", .ComName = "LR", .Description = "ラッチリレー", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False},
            New DeviceInformation With {.Name = "CR", .ComName = "CR", .Description = "コントロールリレー", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False},
            New DeviceInformation With {.Name = "DM", .ComName = "DM", .Description = "データメモリ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True},
            New DeviceInformation With {.Name = "EM", .ComName = "EM", .Description = "拡張データメモリ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True},
            New DeviceInformation With {.Name = "FM", .ComName = "FM", .Description = "ファイルレジスタ(カレント)", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True},
            New DeviceInformation With {.Name = "ZF", .ComName = "ZF", .Description = "ファイルレジスタ(連番)", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True}
        }
        ' W is built with a With block but has the same fields as the entries above.
        Dim dev As DeviceInformation
        dev = New DeviceInformation
        With dev
            .Name = "W"
            .ComName = "W"
            .Description = "リンクレジスタ"
            .fHex = True
            .fBit = False
            .fWord = True
            .fWordBit = True
        End With
        ary.Add(dev)

        ary.Add(New DeviceInformation With {.Name = "T", .ComName = "T", .Description = "タイマ 接点", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        ary.Add(New DeviceInformation With {.Name = "TC", .ComName = "TC", .Description = "タイマ 現在値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        ary.Add(New DeviceInformation With {.Name = "C", .ComName = "C", .Description = "カウンタ 接点", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        ary.Add(New DeviceInformation With {.Name = "CC", .ComName = "CC", .Description = "カウンタ 現在値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        ary.Add(New DeviceInformation With {.Name = "CM", .ComName = "CM", .Description = "コントロールメモリ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True})

        ' The returned array keeps insertion order, with the initializer entries first, then W, T,
        ' TC, C, CC and CM.
        Return ary.ToArray
    End Function

    '/////////////////////////////////////////////////////////////////////////
    'デバイス名称の書式をチェックして、デバイスタイプ及びデバイス番号に分割する
    '（デバイス名称は規定されたアドレスMNEMONICである事）
    '
    '●引数
    'Device   In   : デバイス名称
    'DevTyp   Out  : デバイスタイプ
    'DevNum   Out  : デバイス番号
    'BitNum   Out  : ビット指定がある場合の０から始まるbit番号（0～15）、指定がない場合は-1
    '
    '戻り値  TRUE:正常に分解 FALSE:デバイス名やその形式が正しくない
    '
    Friend Overloads Overrides Function SeparateDevice(ByVal Device As String, _
                                                ByRef DevTyp As Integer, _
                                                ByRef DevNum As Integer, _
                                                ByRef BitNum As Integer) As Boolean

        ' fCom False leaves the n00 number as written. Only AccessDeviceBlock and WriteBitDevice
        ' pass True, because the request needs a point number.
        Return SeparateDevice(Device, DevTyp, DevNum, BitNum, False)
    End Function

    ''' <summary>
    ''' Any exception returns False through the Catch. Examples are an empty name or a one-letter
    ''' name like "M" (Substring fails), non-numeric digits (Parse fails), or a hex number too large
    ''' for Integer.
    ''' </summary>
    Private Overloads Shared Function SeparateDevice(ByVal Device As String, _
                                            ByRef DevTyp As Integer, _
                                            ByRef DevNum As Integer, _
                                            ByRef BitNum As Integer, _
                                            ByVal fCom As Boolean) As Boolean
        Try
            Dim sary() As String
            Dim fBitOK As Boolean
            Dim dc As String

            ' "DM100.3" splits into two parts. "DM100" stays one part. "DM100.3.1" has three parts
            ' and is rejected.
            sary = Device.Split(".".ToCharArray)

            Select Case sary.Length
                Case 1
                    fBitOK = False
                Case 2
                    fBitOK = True
                Case Else
                    Return False
            End Select

            ' Upper-casing makes prefixes case-insensitive. Hex digits for B and W are parsed in
            ' any case.
            sary(0) = sary(0).ToUpper

            dc = sary(0).Substring(0, 1)

            ' The first letter picks the family and the second letter may refine it. Each branch
            ' skips exactly the prefix letters before parsing the number.
            Select Case dc
                Case "R"
                    DevTyp = 0
                    DevNum = Integer.Parse(sary(0).Substring(1))

                Case "B"
                    DevTyp = 1
                    ' B is numbered in hex: "B1F" gives 31.
                    DevNum = Integer.Parse(sary(0).Substring(1), NumberStyles.HexNumber)

                ' "MR100" and the short form "M100" both give type 2 with number 100.
                Case "M"
                    dc = sary(0).Substring(1, 1)
                    Select Case dc
                        Case "R"
                            DevTyp = 2
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case Else
                            DevTyp = 2
                            DevNum = Integer.Parse(sary(0).Substring(1))
                    End Select

                Case "L"
                    dc = sary(0).Substring(1, 1)
                    Select Case dc
                        Case "R"
                            DevTyp = 3
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case Else
                            DevTyp = 3
                            DevNum = Integer.Parse(sary(0).Substring(1))
                    End Select

                ' In the C family, "CR" is type 4, "CM" is type 26, "CC" or "CN" is the counter
                ' current value, and any other second character means a counter contact such as
                ' "C10".
                Case "C"
                    dc = sary(0).Substring(1, 1)
                    Select Case dc
                        Case "R"
                            DevTyp = 4
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case "M"
                            DevTyp = 26
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case "C", "N" '"CC"
                            DevTyp = DEV_CC
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case Else
                            DevTyp = DEV_C
                            DevNum = Integer.Parse(sary(0).Substring(1))
                    End Select

                ' "DM100" and "D100" are both type 6.
                Case "D"
                    dc = sary(0).Substring(1, 1)
                    Select Case dc
                        Case "M"
                            DevTyp = 6
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case Else
                            DevTyp = 6
                            DevNum = Integer.Parse(sary(0).Substring(1))
                    End Select

                ' EM, FM and ZF need their full two-letter prefix. "E100", "F100" and "Z100"
                ' return False.
                Case "E"
                    dc = sary(0).Substring(1, 1)
                    Select Case dc
                        Case "M"
                            DevTyp = 7
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case Else
                            Return False
                    End Select

                Case "F"
                    dc = sary(0).Substring(1, 1)
                    Select Case dc
                        Case "M"
                            DevTyp = 8
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case Else
                            Return False
                    End Select

                Case "Z"
                    dc = sary(0).Substring(1, 1)
                    Select Case dc
                        Case "F"
                            DevTyp = 9
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case Else
                            Return False
                    End Select


                Case "W"
                    DevTyp = DEV_W
                    ' W is numbered in hex like B: "W1F" gives 31.
                    DevNum = Integer.Parse(sary(0).Substring(1), NumberStyles.HexNumber)

                Case "T"
                    dc = sary(0).Substring(1, 1)
                    Select Case dc
                        ' "TC" or "TN" is the timer current value; "T10" is a timer contact.
                        Case "C", "N"
                            DevTyp = DEV_TC
                            DevNum = Integer.Parse(sary(0).Substring(2))
                        Case Else
                            DevTyp = DEV_T
                            DevNum = Integer.Parse(sary(0).Substring(1))
                    End Select

                Case Else
                    ' A name that starts with a digit is treated as R. "1203" parses as type 0,
                    ' number 1203. An unknown letter such as "X100" makes Integer.Parse throw and
                    ' the method returns False.
                    DevTyp = 0
                    DevNum = Integer.Parse(sary(0))

            End Select

            ' This rejects negative numbers, for example "R-5", or a hex value such as "BFFFFFFFF"
            ' that parses to -1.
            If DevNum < 0 Then Return False

            If DevTyp < 0 OrElse DevTyp > 26 Then Return False

            ' Word types accept an optional bit suffix within 0 to MAX_BIT_NUMBER. "DM100.x" fails
            ' in Parse and "DM100" returns BitNum -1.
            Select Case DevTyp
                Case 6 To DEV_W, 26
                    If fBitOK = True Then
                        BitNum = Integer.Parse(sary(1))
                        If BitNum < 0 Or BitNum > MAX_BIT_NUMBER Then Return False
                    Else
                        BitNum = -1
                    End If
                    Return True

                ' Timer and counter current values are word-only, so any suffix is refused.
                Case DEV_TC, DEV_CC
                    If fBitOK = True Then Return False
                    BitNum = -1
                    Return True

                Case Else
                    ' Bit devices take their bit from the number itself, so a dot suffix is
                    ' refused.
                    If fBitOK = True Then Return False

                    If DevTyp = 0 Or DevTyp = 2 Or DevTyp = 3 Or DevTyp = 4 Then

                        Dim bn As Integer
                        ' bn is the bit part of the n00 form. "MR1203" gives bn 3, while "MR1299"
                        ' fails because 99 is past MAX_BIT_NUMBER. With fCom, "MR1203" packs to 12
                        ' * BITS_PER_WORD Or 3, which is 195 at 16 points per word.
                        bn = DevNum Mod 100
                        If bn < 0 OrElse bn > MAX_BIT_NUMBER Then Return False

                        ' With fCom the word part is scaled by BITS_PER_WORD and the bit is ORed into
                        ' the low bits, so word and bit are packed into one number. The public
                        ' overload always passes False.
                        If fCom = True Then DevNum = ((DevNum \ 100) * BITS_PER_WORD) Or bn
                    End If

                    ' Bit devices always report BitNum -1, even though their number holds the bit.
                    BitNum = -1
                    Return True
            End Select

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Overrides Function IsBitDevice(Device As String) As Boolean
        Dim dtyp As Integer, dnum As Integer, bitn As Integer

        If Not SeparateDevice(Device, dtyp, dnum, bitn) Then Return False

        ' Bit types count as bit devices, and so does a word type addressed with a suffix such as
        ' "DM100.3".
        Select Case dtyp
            Case 0 To 4, DEV_T, DEV_C
                Return True
            Case Else
                If bitn <> -1 Then Return True
        End Select

        Return False

    End Function

    Public Overrides Function IsWordDevice(Device As String) As Boolean

        Dim dtyp As Integer, dnum As Integer, bitn As Integer

        If Not SeparateDevice(Device, dtyp, dnum, bitn) Then Return False

        ' Only word types without a suffix qualify, including TC and CC. A name like "DM100.3" is
        ' not a word device.
        Select Case dtyp
            Case 6 To DEV_W, DEV_TC, DEV_CC, 26
                If bitn = -1 Then Return True
        End Select

        Return False

    End Function

    Public Overrides Function IsWordAvailable(Device As String) As Boolean

        Dim dtyp As Integer, dnum As Integer, bitn As Integer

        If Not SeparateDevice(Device, dtyp, dnum, bitn) Then Return False

        ' Tells whether the address can start a word access. Word types must have no suffix.
        Select Case dtyp
            Case 6 To DEV_W, DEV_TC, DEV_CC, 26
                If bitn <> -1 Then Return False
                Return True
            Case 0, 2, 3, 4
                ' n00 types must sit on a word boundary: "MR1200" passes and "MR1203" fails.
                If dnum Mod 100 <> 0 Then Return False
                Return True
            Case Else
                ' For B, T and C the low bits must be zero. With bits 0 to 15, "B10" (16) passes
                ' and "B13" fails.
                If (dnum And MAX_BIT_NUMBER) <> 0 Then Return False
                Return True
        End Select

    End Function

    Public Overloads Overrides Function RemakeDevice(Device As String, Optional Offset As Integer = 0) As String

        Dim dtyp As Integer, dnum As Integer, bitn As Integer

        If Not SeparateDevice(Device, dtyp, dnum, bitn) Then Return ""

        ' Re-formats the name in canonical form and shifts it by Offset. "dm100" with Offset 2
        ' gives "DM00102"; an unparsable name gives "".
        Return RemakeDevice(dtyp, dnum, bitn, Offset)

    End Function

    Public Overrides Function RemakeDeviceWord(Device As String, Offset As Integer) As String
        Dim dtyp As Integer, dnum As Integer, bitn As Integer

        If Not SeparateDevice(Device, dtyp, dnum, bitn) Then Return ""

        ' Offset counts words. For bit devices it is scaled by BITS_PER_WORD so RemakeDevice moves
        ' by whole words of bits, not single bits.
        If JudgeDeviceType(dtyp, dnum, bitn).fBitDev = True Then Offset *= BITS_PER_WORD

        ' "MR1200" with Offset 2 becomes a 32-bit offset at 16 points per word. RemakeDevice
        ' carries it twice and returns "MR01400". For "DM100" with Offset 2 the result is
        ' "DM00102".
        Return RemakeDevice(dtyp, dnum, bitn, Offset)
    End Function

    Public Overrides Function AdjustWordDevice(Device As String) As String

        Dim dtyp As Integer, dnum As Integer, bitn As Integer

        If Not SeparateDevice(Device, dtyp, dnum, bitn) Then Return ""

        ' Bit devices are rounded down to the first point of their word: "MR1205" gives "MR01200".
        ' Word devices lose any suffix: "DM100.3" gives "DM00100".
        If JudgeDeviceType(dtyp, dnum, bitn).fBitDev = True Then
            Select Case dtyp
                Case 0, 2, 3, 4
                    dnum = (dnum \ 100) * 100
                Case Else
                    dnum = dnum And (Not MAX_BIT_NUMBER)
            End Select
        Else
            bitn = -1
        End If

        Return RemakeDevice(dtyp, dnum, bitn, 0)

    End Function

    '//////////////////////////////////////////////////////////////////////////
    'デバイスの属性を判定します
    'typ:デバイスタイプ
    'num:デバイスの数値
    'bit:デバイスのビット番号
    '
    Private Shared Function JudgeDeviceType(ByVal typ As Integer, ByVal num As Integer, ByVal bit As Integer) As DeviceCodeType
        ' All flags start False, and each branch sets only the ones it allows.
        Dim bt As DeviceCodeType = New DeviceCodeType

        Select Case typ
            ' Bit devices allow both single-point access and 16-point word access, so fWordOK lets
            ' AccessDeviceBlock read them as packed words.
            Case 0 To 4, DEV_T, DEV_C
                bt.fBitDev = True
                bt.fBitOK = True
                bt.fWordOK = True

            Case Else
                bt.fWordDev = True
                ' A word type with a suffix allows only bit access. Without a suffix it allows
                ' only word access, so AccessDeviceBlock returns RET_DEVICE_CODE_ERROR for
                ' "DM100.3".
                If bit <> -1 Then
                    bt.fBitOK = True
                Else
                    bt.fWordOK = True
                End If
        End Select

        ' R goes out as X, which the MC protocol numbers in hex like B, ZR (ZF) and W.
        Select Case typ
            Case 0, 1, 9, DEV_W
                bt.fHex = True
        End Select

        Return bt
    End Function

    Private Function SetSendBufForDeviceInfoAsc(ByVal idx As Integer, ByVal typ As Integer, ByVal num As Integer, ByVal fHex As Boolean) As Integer
        ' EM shares the D device code with DM and is told apart by raising its number by 100000,
        ' so EM0 goes out as D100000. The binary encoder does the same.
        If (typ = 7) Then
            num += 100000
        End If
        Dim code As String
        ' The field is a 2-character code plus 6 digits. DM100 gives "D*000100". A packed R01203
        ' at 16 points per word is 195, which gives "X*0000C3".
        If (fHex = True) Then
            code = GetDeviceCodeAsc(typ) & (num And &HFFFFFF).ToString("X6")
        Else
            code = GetDeviceCodeAsc(typ) & (num And &HFFFFFF).ToString("D6")
        End If

        Dim i As Integer
        ' One byte is written per character. After the loop i equals the code length, so the
        ' return value is the next free index, idx + 8.
        For i = 0 To code.Length - 1
            _ComInfo.Bufs(idx + i) = CByte(Asc(code.Substring(i, 1)))
        Next
        Return idx + i
    End Function

    Private Function SetSendBufForDataInfoAsc(ByVal idx As Integer, ByVal data As Short, Optional ByVal fbyte As Boolean = False) As Integer
        Dim scode As String
        ' Short hex formatting uses the 16-bit two's-complement pattern, so -1 gives "FFFF". With
        ' fbyte only the last two characters, "FF", are kept.
        If (fbyte = False) Then
            scode = data.ToString("X4")
        Else
            scode = Microsoft.VisualBasic.Right(data.ToString("X4"), 2)
        End If

        Dim i As Integer
        For i = 0 To scode.Length - 1
            _ComInfo.Bufs(idx + i) = CByte(Asc(scode.Substring(i, 1)))
        Next
        Return idx + i
    End Function

    Private Function SetSendBufForDeviceInfoBin(ByVal idx As Integer, ByVal typ As Integer, ByVal num As Integer) As Integer
        If (typ = 7) Then
            num += 100000
        End If

        ' The number's bytes are copied into four positions, then the fourth position is
        ' overwritten by the device code. This leaves three number bytes followed by one code
        ' byte.
        CopyMemory(_ComInfo.Bufs, idx, num, 4)
        _ComInfo.Bufs(idx + 3) = GetDeviceCodeBin(typ)
        Return idx + 4
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////
    '与えられたデバイス分類に相当するデバイス文字列を生成する
    'bitNum < 0 で入力されて num.bit に相当するデバイス文字列を作る場合、
    'ビットディバイスの時は自動で offset だけ bit が進んだ位置のデバイス文字列を作る
    'ワードデバイスの時は num に offset を加えた位置のデバイス文字列を作る
    'bitNum >= 0 で入力された場合、bit + offset を考慮した位置のデバイス文字列を作る
    '（ビットデバイスの場合）
    'offset は負の数を入れてもいいが、結果が負の数になるデバイス文字列はつくれない
    'DEV_TC, DEV_CC が offset を使用する場合、bitNum < 0 である必要あり
    'ビットディバイスとワードデバイスが混在するデバイスの場合、bit 値は
    '常に 0 〜 15 に保つ
    '
    Private Overloads Shared Function RemakeDevice(ByVal DevTyp As Integer, ByVal DevNum As Integer, ByVal BitNum As Integer, ByVal Offset As Integer) As String
        Dim rnum As Integer
        Dim rbt As Integer

        ' bit 指定がない場合（ビットデバイスならビット 0 を指定）
        If BitNum < 0 Then
            Select Case DevTyp
                Case 0, 2, 3, 4   ' 10進n00の形式
                    rnum = DevNum \ 100
                    rbt = DevNum Mod 100
                    If rbt < 0 OrElse rbt > MAX_BIT_NUMBER Then
                        Return ""
                    End If

                    rbt = rbt + Offset
                    Do While rbt > MAX_BIT_NUMBER
                        rnum = rnum + 1
                        rbt = rbt - BITS_PER_WORD
                    Loop

                    Do While rbt < 0
                        rnum = rnum - 1
                        rbt = rbt + BITS_PER_WORD
                    Loop

                    rnum = rnum * 100 + rbt
                Case Else   ' 10進
                    rnum = DevNum + Offset
            End Select

            If rnum < 0 Then
                Return ""
            End If

            Select Case DevTyp
                Case 0
                    Return "R" & rnum.ToString("D5")
                Case 1
                    Return "B" & rnum.ToString("X4")
                Case 2
                    Return "MR" & rnum.ToString("D5")
                Case 3
                    Return "LR" & rnum.ToString("D5")
                Case 4
                    Return "CR" & rnum.ToString("D4")
                Case 6
                    Return "DM" & rnum.ToString("D5")
                Case 7
                    Return "EM" & rnum.ToString("D5")
                Case 8
                    Return "FM" & rnum.ToString("D5")
                Case 9
                    Return "ZF" & rnum.ToString("D5")
                Case DEV_W
                    Return "W" & rnum.ToString("X4")
                Case DEV_T
                    Return "T" & rnum.ToString("D4")
                Case DEV_TC
                    Return "TC" & rnum.ToString("D4")
                Case DEV_C
                    Return "C" & rnum.ToString("D4")
                Case DEV_CC
                    Return "CC" & rnum.ToString("D4")
                Case 26
                    Return "CM" & rnum.ToString("D4")
            End Select

        Else    ' bit 指定がある場合

            rnum = (BitNum + Offset) \ BITS_PER_WORD
            rbt = (BitNum + Offset) Mod BITS_PER_WORD
            If rbt < 0 Then
                rnum = rnum - 1
                rbt = rbt + BITS_PER_WORD
            End If

            rnum = rnum + DevNum
            If rnum < 0 Then
                Return ""
            End If

            Select Case DevTyp
                Case 6
                    Return "DM" & rnum.ToString("D5") & "." & rbt.ToString
                Case 7
                    Return "EM" & rnum.ToString("D5") & "." & rbt.ToString
                Case 8
                    Return "FM" & rnum.ToString("D5") & "." & rbt.ToString
                Case 9
                    Return "ZF" & rnum.ToString("D5") & "." & rbt.ToString
                Case DEV_W
                    Return "W" & rnum.ToString("X4") & "." & rbt.ToString
                Case 26
                    Return "CM" & rnum.ToString("D4") & "." & rbt.ToString
            End Select
        End If

        Return ""
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////
    '与えられたデバイス分類に相当するデバイスコード文字列を生成する
    '
    '●引数
    'DevTyp       In デバイス分類 
    '
    Private Shared Function GetDeviceCodeAsc(ByVal DevTyp As Integer) As String

        ' Maps each internal type to its 2-character MC code, padding one-letter codes with "*". R
        ' goes out as X, MR as M, LR as L, CR as SM, CM as SD, FM as R, ZF as ZR, timers as TS/TN
        ' and counters as CS/CN. Unknown types give "".
        Select Case DevTyp
            Case 0
                Return "X*"
            Case 1
                Return "B*"
            Case 2
                Return "M*"
            Case 3
                Return "L*"
            Case 4
                Return "SM"
            Case 26
                Return "SD"
            Case 6
                Return "D*"
            Case 7
                Return "D*"
            Case 8
                Return "R*"
            Case 9
                Return "ZR"
            Case DEV_W
                Return "W*"
            Case DEV_T
                Return "TS"
            Case DEV_TC
                Return "TN"
            Case DEV_C
                Return "CS"
            Case DEV_CC
                Return "CN"
            Case Else
                Return ""
        End Select

    End Function

    Private Shared Function GetDeviceCodeBin(ByVal DevTyp As Integer) As Byte

        ' This is the binary counterpart of GetDeviceCodeAsc, returning one code byte for the same
        ' set of types. The two tables must stay in step. Unknown types give 0.
        Select Case DevTyp
            Case 0
                Return &H9C
            Case 1
                Return &HA0
            Case 2
                Return &H90
            Case 3
                Return &H92
            Case 4
                Return &H91
            Case 26
                Return &HA9
            Case 6
                Return &HA8
            Case 7
                Return &HA8
            Case 8
                Return &HAF
            Case 9
                Return &HB0
            Case DEV_W
                Return &HB4
            Case DEV_T
                Return &HC1
            Case DEV_TC
                Return &HC2
            Case DEV_C
                Return &HC4
            Case DEV_CC
                Return &HC5
            Case Else
                Return 0
        End Select

    End Function

    '/////////////////////////////////////////////////////////////////////////
    'デバイスから連続してワード単位で読み出す
    '
    '●引数
    'Device   In   先頭デバイス名称("DM100" "MR01000" など)
    'size     In   読み出しワード数(ビットデバイスは16点で1ワード)
    'data     Out  読み出したデータ
    '
    '戻り値  0:正常
    '       以下 エラーコード
    '
    Public Overrides Function ReadDeviceBlock(ByVal Device As String, ByVal size As Integer, ByRef data() As Short) As Integer
        ' data must hold at least size words, and they are filled from index 0.
        Return AccessDeviceBlock(Device, size, data, False)
    End Function

    '/////////////////////////////////////////////////////////////////////////
    'デバイスへ連続してワード単位で書き込む
    '
    '●引数
    'Device   In   先頭デバイス名称("DM100" "MR01000" など)
    'size     In   書き込みワード数(ビットデバイスは16点で1ワード)
    'data     In   書き込むデータ
    '
    '戻り値  0:正常
    '       以下 エラーコード
    '
    Public Overrides Function WriteDeviceBlock(ByVal Device As String, ByVal size As Integer, ByRef data() As Short) As Integer
        ' Only the first size elements of data are sent.
        Return AccessDeviceBlock(Device, size, data, True)
    End Function

    '/////////////////////////////////////////////////////////////////////////
    '複数のデバイスから１ワードずつ読み出す(１デバイス毎にブロック読み出し)
    '
    Public Overrides Function ReadDeviceRandom(ByVal DeviceList() As String, ByVal size As Integer, ByRef data() As Short) As Integer
        ' The list is passed with the write flag False; the write counterpart passes True.
        Return AccessDeviceRandom(DeviceList, size, data, False)
    End Function

    '/////////////////////////////////////////////////////////////////////////
    '複数のデバイスへ１ワードずつ書き込む(１デバイス毎にブロック書き込み)
    '
    Public Overrides Function WriteDeviceRandom(ByVal DeviceList() As String, ByVal size As Integer, ByRef data() As Short) As Integer
        Return AccessDeviceRandom(DeviceList, size, data, True)
    End Function

    ''' <summary>
    ''' Batch read (0401) or write (1401) in word units (subcommand 0000), at most 960 words a
    ''' request. A bit device packs 16 points a word, so the next request starts 16 points on
    ''' per word. A word with a bit suffix ("DM100.3") gives RET_DEVICE_CODE_ERROR.
    ''' </summary>
    Private Function AccessDeviceBlock(ByVal Device As String, ByVal size As Integer, ByRef data() As Short, ByVal fWrite As Boolean) As Integer
        Dim dtyp As Integer, dnum As Integer, bitn As Integer
        Dim idx As Integer, lng As Integer, poi As Integer = 0
        Dim dataIdx As Integer, dataWords As Integer
        Dim RetVal As Integer

        If Not IsOpened() Then Return RET_NOT_OPENED
        ' Parsing with fCom True turns n00 bit numbers into point numbers. If size is below 1 or
        ' data is shorter than size, the method returns before anything is sent.
        If SeparateDevice(Device, dtyp, dnum, bitn, True) = False OrElse size < 1 OrElse data.Length < size Then Return RET_INVALID_ARGUMENT
        Dim btyp As DeviceCodeType = JudgeDeviceType(dtyp, dnum, bitn)
        ' fWordOK is False only for a word type with a suffix.
        If btyp.fWordOK = False Then Return RET_DEVICE_CODE_ERROR

        ' A single stopwatch spans every chunk, so Elapsed is the total time for the whole call.
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While size > 0
            ' At most 960 words go in one request. Reading 2000 words from DM100 sends chunks of
            ' 960, 960 and 80 words, starting at DM100, DM1060 and DM2020.
            lng = Math.Min(size, 960)
            ' 0401 is batch read and 1401 is batch write, both with subcommand 0 (word units).
            idx = MakeMC3EHeader(If(fWrite, &H1401, &H401), 0)
            idx = SetSendBufForDeviceInfo(idx, dtyp, dnum, btyp.fHex, lng)
            If fWrite Then
                For i As Integer = 0 To lng - 1
                    ' poi is the offset of the current chunk in data, so each chunk writes the
                    ' next lng values.
                    idx = SetSendBufForDataInfo(idx, data(poi + i))
                Next
            End If
            ' dataIdx and dataWords come back by reference. They give the start of the response
            ' data and its length in words, which the code below uses.
            RetVal = ExchangeMC3E(idx, dataIdx, dataWords)
            ' A successful read that returns fewer words than were requested is reported as
            ' RET_RECV_LENGTH_ERROR.
            If RetVal = 0 AndAlso Not fWrite AndAlso dataWords < lng Then RetVal = RET_RECV_LENGTH_ERROR
            If RetVal <> 0 Then
                sw.Stop()
                ' On failure, Elapsed still covers all chunks sent so far, and any chunks already
                ' written stay written.
                _ComInfo.Elapsed = sw.ElapsedMilliseconds
                Return RetVal
            End If
            If Not fWrite Then
                For i As Integer = 0 To lng - 1
                    ' Each response word takes 4 hex characters in ASCII or 2 bytes in binary, so
                    ' word i starts at dataIdx + i * 4 or + i * 2.
                    data(poi + i) = GetMC3EWord(dataIdx + i * If(IsAscii, 4, 2))
                Next
            End If
            poi += lng
            ' Bit devices are addressed by point, so each word moves the start by BITS_PER_WORD
            ' points. Word devices move by one per word.
            dnum += If(btyp.fBitDev, lng * BITS_PER_WORD, lng)
            size -= lng
        Loop
        sw.Stop()
        _ComInfo.Elapsed = sw.ElapsedMilliseconds
        Return 0
    End Function

    '/////////////////////////////////////////////////////////////////////////
    'ビットデバイス１点に書き込む(ビット単位の一括書き込み 1401/0001)
    '
    Private Function WriteBitDevice(ByVal Device As String, ByVal fset As Boolean) As Integer
        Dim dtyp As Integer, dnum As Integer, bitn As Integer
        Dim idx As Integer, dataIdx As Integer, dataWords As Integer

        If Not IsOpened() Then Return RET_NOT_OPENED
        ' The number is packed like a block access, so "MR1203" is sent as its point number.
        If SeparateDevice(Device, dtyp, dnum, bitn, True) = False Then Return RET_INVALID_ARGUMENT
        Dim btyp As DeviceCodeType = JudgeDeviceType(dtyp, dnum, bitn)
        ' Word types, even with a bit suffix, are refused here. SetBit and ResetBit handle those
        ' with a read-modify-write instead.
        If btyp.fBitDev = False Then Return RET_DEVICE_CODE_ERROR

        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' 1401 with subcommand 1 is a write in bit units, which changes only the addressed point.
        idx = MakeMC3EHeader(&H1401, 1)
        ' The point count is 1, and SetMC3EPoint then appends the on or off value.
        idx = SetSendBufForDeviceInfo(idx, dtyp, dnum, btyp.fHex, 1)
        idx = SetMC3EPoint(idx, fset)
        Dim RetVal As Integer = ExchangeMC3E(idx, dataIdx, dataWords)
        sw.Stop()
        _ComInfo.Elapsed = sw.ElapsedMilliseconds
        Return RetVal
    End Function

    ''' <summary>
    ''' Writes the device field (binary or ASCII by IsAscii) followed by the number of points.
    ''' </summary>
    Private Function SetSendBufForDeviceInfo(ByVal idx As Integer, ByVal typ As Integer, ByVal num As Integer, ByVal fHex As Boolean, ByVal count As Integer) As Integer
        If IsAscii Then
            idx = SetSendBufForDeviceInfoAsc(idx, typ, num, fHex)
        Else
            idx = SetSendBufForDeviceInfoBin(idx, typ, num)
        End If
        ' The point or word count is written as a data word. A chunk is at most 960, so it always
        ' fits in a Short.
        Return SetSendBufForDataInfo(idx, CShort(count))
    End Function

    ''' <summary>
    ''' Writes one word: 4 hex characters in ASCII, 2 bytes low byte first in binary.
    ''' </summary>
    Private Function SetSendBufForDataInfo(ByVal idx As Integer, ByVal data As Short) As Integer
        If IsAscii Then Return SetSendBufForDataInfoAsc(idx, data)
        CopyMemory(_ComInfo.Bufs, idx, data, 2)
        Return idx + 2
    End Function

    '================================== オーバーライドメソッドリスト ========================================
    Public Overrides Function IsOpened() As Boolean
        ' AccessDeviceBlock and WriteBitDevice call this before building any request.
        Return MyBase.IsOpened()
    End Function

    Public Overrides Function Open() As Integer
        Return MyBase.Open()
    End Function

    Public Overrides Function Close() As Integer
        Return MyBase.Close()
    End Function


End Class
