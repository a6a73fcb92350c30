<ComClass()> Partial Public Class PLC_HiLink
    Inherits PLCComm

    '-----------------------------------------------------------------------------
    ' Device types (D/P Code of the table below)
    '-----------------------------------------------------------------------------
    Private Const DEV_W As Integer = 10
    Private Const DEV_TM As Integer = 11
    Private Const DEV_Z As Integer = 12
    Private Const DEV_T As Integer = 13
    Private Const DEV_TC As Integer = 14
    Private Const DEV_TS As Integer = 15
    Private Const DEV_C As Integer = 16
    Private Const DEV_CC As Integer = 17
    Private Const DEV_CS As Integer = 18
    Private Const DEV_CTH As Integer = 19
    Private Const DEV_CTHC As Integer = 20
    Private Const DEV_CTHS As Integer = 21
    Private Const DEV_CTC As Integer = 22
    Private Const DEV_CTCC As Integer = 23
    Private Const DEV_CTCS As Integer = 24
    Private Const DEV_AT As Integer = 25
    Private Const DEV_CM As Integer = 26

    ''' <summary>Terminator of every command (CR)</summary>
    Private Const CR As Byte = &HD
    ''' <summary>Length of one "c,hhhh,hhhh " record that RDS gives for T, C, CTH and CTC</summary>
    Private Const RECORD_LENGTH As Integer = 12

    '-----------------------------------------------------------------------------
    ' Compatible Series : Keyence KV-7000, KV-8000, KV-NC#H ...
    '-----------------------------------------------------------------------------
    '  Device name : (D/P Code : Type : Size : Access) : Description
    '-----------------------------------------------------------------------------
    '  R           : (00 : - : Bit(1bit)     : BRWM)    : Relay
    '  B           : (01 : H : Bit(1bit)     : BRWM)    : Link Relay
    '  MR          : (02 : - : Bit(1bit)     : BRWM)    : Internal auxiliary relay
    '  LR          : (03 : - : Bit(1bit)     : BRWM)    : Latch relay
    '  CR          : (04 : - : Bit(1bit)     : BRWM)    : Control relay
    '  VB          : (05 : H : Bit(1bit)     : BRWM)    : Work relay
    '  DM          : (06 : - : Word(2byte)   : BRWM)    : Data memory
    '  EM          : (07 : - : Word(2byte)   : BRWM)    : Expansion data memory
    '  FM          : (08 : - : Word(2byte)   : BRWM)    : File register (current)
    '  ZF          : (09 : - : Word(2byte)   : BRWM)    : File register (sequential)
    '  W           : (0A : H : Word(2byte)   : BRWM)    : Link register
    '  TM          : (0B : - : Word(2byte)   : BRWM)    : Temporary data  memory
    '  Z           : (0C : - : Word(2byte)   : BRWM)    : Index register
    '  T           : (0D : - : Bit(1bit)     : BRWM)    : Timer (contact)
    '  TC          : (0E : - : Bit(1bit)     : BRWM)    : Timer (current value)
    '  TS          : (0F : - : Word(2byte)   : BRWM)    : Timer (setting value)
    '  C           : (10 : - : Bit(1bit)     : BRWM)    : Counter (contact)
    '  CC          : (11 : - : Word(1byte)   : BRWM)    : Counter (current value)
    '  CS          : (12 : - : Word(1byte)   : BRWM)    : Counter (setting value)
    '  CTH         : (13 : - : Bit(1bit)     : BRWM)    : High-speed counter (contact)
    '  CTHC        : (14 : - : Word(4byte)   : BRWM)    : High-speed counter (current value)
    '  CTHS        : (15 : - : Word(4byte)   : BRWM)    : High-speed counter (setting value)
    '  CTC         : (16 : - : Bit(1bit)     : BRWM)    : High-speed counter-comparator (contact)
    '  CTCC        : (17 : - : Word(4byte)   : BRWM)    : High-speed counter-comparator (current value)
    '  CTCS        : (18 : - : Word(4byte)   : BRWM)    : High-speed counter-comparator (setting value)
    '  AT          : (19 : - : Word(2byte)   : BRWM)    : Digital trimmer
    '  CM          : (1A : - : Word(2byte)   : BRWM)    : Control memory
    '  VM          : (1B : - : Word(2byte)   : BRWM)    : Work memory
    '-----------------------------------------------------------------------------
    '   D/P Code   : Two-digit hexadecimal(00 - FF) to identify device type
    '      Type    : Numerical format of address - : decimal number
    '                                              H : hexadecimal number
    '  Size(Bytes) : Byte size when accessing one device
    '      Access  : Monitoring : Abbreviation of this letter. The letter can be used in Device-monitor command.
    '                           B : Registration in monitor batch operation command
    '                           R : Registration in monitor reset operation command
    '                           W : Registration in monitor and write operation command
    '                           M : Target of monitoring
    '-----------------------------------------------------------------------------

    '-----------------------------------------------------------------------------
    ' Constructor
    '-----------------------------------------------------------------------------

    Public Sub New()
        MyBase.New
        ' 8501 is only the default port; PortNumber can change it before Open. fAscii is set
        ' because this class speaks only the ASCII command form.
        _ComPrm.Port = 8501
        _ComPrm.fAscii = True
    End Sub

    '-----------------------------------------------------------------------------
    ' Define PLCComm Properties (already defined as abstract in base class)
    '-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property VenderName() As VenderNames
        Get
            '-----------------------------------------------------------------------------
            ' Get VenderName
            '-----------------------------------------------------------------------------
            VenderName = VenderNames.KEYENCE
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolName() As ProtocolNames
        Get
            '-----------------------------------------------------------------------------
            ' Get ClassName
            '-----------------------------------------------------------------------------
            ProtocolName = ProtocolNames.HiLink
        End Get
    End Property

    ''' <summary>
    ''' IsLogging, LogPath, Timeout, IPAddress, PortNumber and IsUdp pass straight through to the
    ''' base class and add no rules of their own.
    ''' </summary>
    Public Overrides Property IsLogging() As Boolean
        '-----------------------------------------------------------------------------
        ' Get or Set the flag to write communicating log file
        '-----------------------------------------------------------------------------
        Get
            IsLogging = MyBase.IsLogging
        End Get
        Set(value As Boolean)
            MyBase.IsLogging = value
        End Set
    End Property

    Public Overrides Property LogPath() As String
        '-----------------------------------------------------------------------------
        ' Get or Set the full path of log file
        '-----------------------------------------------------------------------------
        Get
            LogPath = MyBase.LogPath
        End Get
        Set(value As String)
            MyBase.LogPath = value
        End Set
    End Property

    Public Overrides Property Timeout() As Integer
        '-----------------------------------------------------------------------------
        ' Get or Set Timeout value of monitoring (in milliseconds)
        '-----------------------------------------------------------------------------
        Get
            Timeout = MyBase.Timeout
        End Get
        Set(value As Integer)
            MyBase.Timeout = value
        End Set
    End Property

    Public Overrides Property IPAddress() As String
        '-----------------------------------------------------------------------------
        ' Get or Set IP address of the PLC
        '-----------------------------------------------------------------------------
        Get
            IPAddress = MyBase.IPAddress
        End Get
        Set(value As String)
            MyBase.IPAddress = value
        End Set
    End Property

    Public Overrides Property PortNumber() As Integer
        '-----------------------------------------------------------------------------
        ' Get or Set Port number
        '-----------------------------------------------------------------------------
        Get
            PortNumber = MyBase.PortNumber
        End Get
        Set(value As Integer)
            MyBase.PortNumber = value
        End Set
    End Property

    Public Overrides Property IsUdp() As Boolean
        '-----------------------------------------------------------------------------
        ' Get or Set the flag to identify TCP or UDP
        '-----------------------------------------------------------------------------
        Get
            IsUdp = MyBase.IsUdp
        End Get
        Set(value As Boolean)
            MyBase.IsUdp = value
        End Set
    End Property

    ''' <summary>
    ''' Open refuses to connect when the ASCII flag has been cleared. It returns RET_PARAMETER_ERROR
    ''' before any port is opened, because every command built below is ASCII text.
    ''' </summary>
    Public Overrides Function Open() As Integer
        '-----------------------------------------------------------------------------
        ' Open communicating port
        '-----------------------------------------------------------------------------
        If Not IsAscii Then
            Open = RET_PARAMETER_ERROR
            Exit Function
        End If
        Open = MyBase.Open()
    End Function

    ''' <summary>
    ''' Reads size consecutive devices starting at Device into data(0..size-1). Returns 0 on
    ''' success, a RET_ code, or an error code parsed from the reply. On an error return, data may
    ''' already hold the results of earlier chunks. _ComInfo.Elapsed is set on every path that
    ''' reaches the exchange.
    ''' </summary>
    Public Overrides Function ReadDeviceBlock(ByVal Device As String, ByVal size As Integer, ByRef data() As Short) As Integer
        '-----------------------------------------------------------------------------
        ' Read the data from the sequencial devices
        '   Device : Head device name
        '   size   : Number of data to read
        '   data() : Variable to store the response data
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer       ' Device type
        Dim DevNum As Integer       ' Device number (address)
        Dim BitNum As Integer       ' Bit number of the word devices
        Dim wLen As Integer         ' Word length of the device
        Dim poi As Integer          ' Appointed index for the data buffer
        Dim lng As Integer          ' Processing data size
        Dim res As Integer          ' Length of the response data
        Dim len As Integer          ' Command data length

        Dim dtp As DeviceCodeType

        ' The port must be open before anything is parsed or sent.
        If Not IsOpened() Then
            ReadDeviceBlock = RET_NOT_OPENED
            Exit Function
        End If
        ' Device must parse, size must be at least 1, and data must have room for size values.
        ' Extra elements in data are left untouched.
        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) _
                OrElse size < 1 OrElse data.Length < size Then
            ReadDeviceBlock = RET_INVALID_ARGUMENT
            Exit Function
        End If
        'Get the Device-code and Device-Type (data structure)
        dtp = JudgeDeviceType(DevTyp, DevNum, BitNum)
        ' A word device with a bit suffix such as "DM100.3" has fWordOK False, so it is refused
        ' here with RET_DEVICE_CODE_ERROR. Bit devices and plain word devices pass.
        If dtp.fWordOK = False OrElse DevTyp < 0 OrElse DevTyp > 27 Then
            ReadDeviceBlock = RET_DEVICE_CODE_ERROR
            Exit Function
        End If
        'Get the max.number of data which can be accessed at once by this DevTyp
        wLen = GetAccessLength(DevTyp)

        ' The command head "RDS " is written once and kept. Each chunk below starts writing at
        ' len, so it overwrites only the device, count and terminator part of the buffer.
        Dim idx As Integer
        Dim lp As Integer           ' Loop counter
        Dim i As Integer
        Dim sw As Stopwatch
        sw = Stopwatch.StartNew()       ' Start time monitoring
        'Create the command data
        len = MakeCommandData("RDS ")
        ' poi is the next free slot in data. It carries across chunks so each chunk's values
        ' follow the previous ones.
        poi = 0
        ' Requests are split into chunks of at most wLen values, one send/receive per chunk. For
        ' example, size 2500 with wLen 1000 gives chunks of 1000, 1000 and 500, starting at DM100,
        ' DM1100 and DM2100.
        Do While (size > 0)
            'Check the max. number of data which can be accessed at once
            If size < wLen Then
                lng = size
            Else
                lng = wLen
            End If
            ' Example buffer for ReadDeviceBlock("DM100", 3): "RDS " + "DM100" + ".H " + "3",
            ' followed by the terminator that SendData appends.
            idx = len
            idx = SetSendBufForDeviceInfo(idx, DevTyp, DevNum, dtp.fHex)
            idx = SetSendBufForStringInfo(idx, ".H ")
            idx = SetSendBufForDataInfo(idx, lng)
            '----------------------------------------------------------------------------
            ' Send the command data
            '----------------------------------------------------------------------------
            i = SendData(idx)
            If i Then
                sw.Stop()               ' Stop time monitoring
                _ComInfo.Elapsed = sw.ElapsedMilliseconds
                ReadDeviceBlock = i
                Exit Function
            End If
            '----------------------------------------------------------------------------
            ' Receive the response data
            '----------------------------------------------------------------------------
            i = ReceiveWithTimeoutChecking(res)
            If i Then
                sw.Stop()               ' Stop time monitoring
                _ComInfo.Elapsed = sw.ElapsedMilliseconds
                ReadDeviceBlock = i
                Exit Function
            End If
            ' A reply exactly four bytes long is treated as an error. Its first two characters are
            ' parsed as hexadecimal and returned as the function result.
            If res = 4 Then
                sw.Stop()               ' Stop time monitoring
                _ComInfo.Elapsed = sw.ElapsedMilliseconds
                ReadDeviceBlock = Integer.Parse(Chr(_ComInfo.Bufr(0)) + Chr(_ComInfo.Bufr(1)), Globalization.NumberStyles.HexNumber)
                Exit Function
            End If
            '----------------------------------------------------------------------------
            ' Extract the read data
            '----------------------------------------------------------------------------
            res -= 1
            ' The reply layout depends on the device type, so each group has its own minimum
            ' length, start offset and stride. The length checks keep the parse loops inside the
            ' received bytes.
            Select Case DevTyp
                Case DEV_T, DEV_C, DEV_CTH, DEV_CTC
                    ' One value per RECORD_LENGTH bytes. The check compares against the length with
                    ' the last byte already removed.
                    If res < (lng * RECORD_LENGTH) Then
                        sw.Stop()               ' Stop time monitoring
                        _ComInfo.Elapsed = sw.ElapsedMilliseconds
                        ReadDeviceBlock = RET_RECV_LENGTH_ERROR
                        Exit Function
                    End If
                    ' For these contact types only the first character of each field is read, as a
                    ' digit.
                    i = 0
                    For lp = 0 To lng - 1
                        ' The digit character is converted through String to Short, so "1" gives 1
                        ' and "0" gives 0.
                        data(poi) = CShort(CStr(Chr(_ComInfo.Bufr(i))))
                        poi += 1
                        i += RECORD_LENGTH
                    Next
                ' For these types, four hex characters are taken from each field starting at
                ' offset 2, and the stride is RECORD_LENGTH.
                Case DEV_CTHC, DEV_CTCC
                    If res < (lng * RECORD_LENGTH) Then
                        sw.Stop()               ' Stop time monitoring
                        _ComInfo.Elapsed = sw.ElapsedMilliseconds
                        ReadDeviceBlock = RET_RECV_LENGTH_ERROR
                        Exit Function
                    End If
                    ' The first two characters of each field are skipped. Characters 2 to 5 of the
                    ' field become the value.
                    i = 2
                    For lp = 0 To lng - 1
                        ' Short.Parse with HexNumber accepts the full 16-bit range, so "FFFF"
                        ' reads as -1 rather than overflowing.
                        data(poi) = Short.Parse(Chr(_ComInfo.Bufr(i + 0)) + Chr(_ComInfo.Bufr(i + 1)) + Chr(_ComInfo.Bufr(i + 2)) + Chr(_ComInfo.Bufr(i + 3)), Globalization.NumberStyles.HexNumber)
                        poi += 1
                        i += RECORD_LENGTH
                    Next
                ' Same as above but starting at offset 7 in each field. Only four hex characters
                ' are taken even though the field is wider.
                Case DEV_CTHS, DEV_CTCS
                    If res < (lng * RECORD_LENGTH) Then
                        sw.Stop()               ' Stop time monitoring
                        _ComInfo.Elapsed = sw.ElapsedMilliseconds
                        ReadDeviceBlock = RET_RECV_LENGTH_ERROR
                        Exit Function
                    End If
                    ' Characters 7 to 10 of each field become the value.
                    i = 7
                    For lp = 0 To lng - 1
                        data(poi) = Short.Parse(Chr(_ComInfo.Bufr(i + 0)) + Chr(_ComInfo.Bufr(i + 1)) + Chr(_ComInfo.Bufr(i + 2)) + Chr(_ComInfo.Bufr(i + 3)), Globalization.NumberStyles.HexNumber)
                        poi += 1
                        i += RECORD_LENGTH
                    Next
                ' Every other type returns four hex characters plus one separator per value. For
                ' example, lng = 3 needs at least 15 bytes, with values at offsets 0, 5 and 10.
                Case Else
                    ' The stride of 5 in the loop below must match this minimum, or the last value
                    ' would be read past the data.
                    If res < (lng * 5) Then
                        sw.Stop()               ' Stop time monitoring
                        _ComInfo.Elapsed = sw.ElapsedMilliseconds
                        ReadDeviceBlock = RET_RECV_LENGTH_ERROR
                        Exit Function
                    End If
                    i = 0
                    For lp = 0 To lng - 1
                        ' Example: "0064" becomes 100, and "8000" becomes -32768.
                        data(poi) = Short.Parse(Chr(_ComInfo.Bufr(i + 0)) + Chr(_ComInfo.Bufr(i + 1)) + Chr(_ComInfo.Bufr(i + 2)) + Chr(_ComInfo.Bufr(i + 3)), Globalization.NumberStyles.HexNumber)
                        poi += 1
                        i += 5
                    Next
            End Select
            '----------------------------------------------------------------------------
            ' Prepare the next access data
            '----------------------------------------------------------------------------
            If dtp.fWordDev OrElse DevTyp = DEV_T OrElse DevTyp = DEV_C OrElse DevTyp = DEV_CTH OrElse DevTyp = DEV_CTC Then
                '----------------------------------------------------------------------------
                ' Accessing one word-device, or one of T, C, CTH and CTC is a one-word device
                '----------------------------------------------------------------------------
                DevNum += lng
            ElseIf DevTyp = 1 OrElse DevTyp = 5 Then
                '----------------------------------------------------------------------------
                ' Accessing one bit-device (B, VB: hexadecimal, 16 points a word)
                '----------------------------------------------------------------------------
                DevNum += lng * BITS_PER_WORD
            Else
                '----------------------------------------------------------------------------
                ' Accessing one channel (R, MR, LR, CR: channel*100+bit, one word a channel)
                '----------------------------------------------------------------------------
                DevNum += lng * 100
            End If
            ' The next chunk's start address has already been advanced above. Word devices and
            ' T/C/CTH/CTC step by the count read, B and VB by lng * BITS_PER_WORD, and the relays
            ' by lng channels.
            size -= lng
        Loop
        ' Elapsed covers all chunks of this call, measured from before the first send.
        sw.Stop()               ' Stop time monitoring
        _ComInfo.Elapsed = sw.ElapsedMilliseconds
        ReadDeviceBlock = 0
    End Function

    ''' <summary>
    ''' Writes size consecutive values from data starting at Device. For bit devices each Short is
    ''' sent as one word value, so each element carries several bits at once. Return codes follow
    ''' ReadDeviceBlock. Chunks already written stay written if a later chunk fails.
    ''' </summary>
    Public Overrides Function WriteDeviceBlock(ByVal Device As String, ByVal size As Integer, ByRef data() As Short) As Integer
        '-----------------------------------------------------------------------------
        ' Write the data to the sequencial devices
        '   Device : Head device name
        '   size   : Number of data to write
        '   data() : Data to write to the device
        '            Device is word device : Contains the values of each size
        '            Device is bit device  : Contains non-zero integer data which are stored to one of 16 bit of one word
        '                                    Use Bit0 - Bit15 as flag and stores the data to the device
        '                                    One step shifts the device address (Device) to 16 bits
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer       ' Device type
        Dim DevNum As Integer       ' Device number (address)
        Dim BitNum As Integer       ' Bit number of the word devices
        Dim wLen As Integer         ' Word length of the device
        Dim poi As Integer          ' Appointed index for the data buffer
        Dim lng As Integer          ' Processing data size
        Dim res As Integer          ' Length of the response data
        Dim len As Integer          ' Command data length

        Dim dtp As DeviceCodeType

        If Not IsOpened() Then
            WriteDeviceBlock = RET_NOT_OPENED
            Exit Function
        End If
        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) _
                OrElse size < 1 OrElse data.Length < size Then
            WriteDeviceBlock = RET_INVALID_ARGUMENT
            Exit Function
        End If
        'Get the Device-code and Device-Type (data structure)
        dtp = JudgeDeviceType(DevTyp, DevNum, BitNum)
        ' T, C, CTH and CTC are refused for block writes even though ReadDeviceBlock accepts them.
        ' Word devices with a bit suffix are refused through fWordOK, as in ReadDeviceBlock.
        If dtp.fWordOK = False OrElse DevTyp < 0 OrElse DevTyp > 27 OrElse _
                DevTyp = DEV_T OrElse DevTyp = DEV_C OrElse DevTyp = DEV_CTH OrElse DevTyp = DEV_CTC Then
            WriteDeviceBlock = RET_DEVICE_CODE_ERROR
            Exit Function
        End If
        'Get the max.number of data which can be accessed at once by this DevTyp
        wLen = GetAccessLength(DevTyp)

        Dim idx As Integer
        Dim lp As Integer           ' Loop counter
        Dim i As Integer
        Dim sw As Stopwatch

        sw = Stopwatch.StartNew()       ' Start time monitoring
        'Create the command data
        len = MakeCommandData("WRS ")
        ' The command head "WRS " is written once. Each chunk is rebuilt from len onward.
        poi = 0
        Do While (size > 0)
            'Check the max. number of data which can be accessed at once
            If size < wLen Then
                lng = size
            Else
                lng = wLen
            End If
            ' Example buffer for WriteDeviceBlock("DM100", 2, {1, -1}): "WRS DM100.H 2 0001 FFFF"
            ' plus the terminator.
            idx = len
            idx = SetSendBufForDeviceInfo(idx, DevTyp, DevNum, dtp.fHex)
            idx = SetSendBufForStringInfo(idx, ".H ")
            idx = SetSendBufForDataInfo(idx, lng)
            ' Exactly lng values are appended, each as a space and four uppercase hex digits. poi
            ' advances with them, so the next chunk continues where this one stopped.
            For lp = 0 To lng - 1
                ' ToString("X4") on a Short writes its two's-complement bits, so -1 becomes
                ' "FFFF". This is the inverse of the hex parse used when reading.
                idx = SetSendBufForStringInfo(idx, " " & (data(poi).ToString("X4")))
                poi += 1
            Next
            '----------------------------------------------------------------------------
            ' Send the command data
            '----------------------------------------------------------------------------
            i = SendData(idx)
            If i Then
                sw.Stop()               ' Stop time monitoring
                _ComInfo.Elapsed = sw.ElapsedMilliseconds
                WriteDeviceBlock = i
                Exit Function
            End If
            '----------------------------------------------------------------------------
            ' Receive the response data
            '----------------------------------------------------------------------------
            i = ReceiveWithTimeoutChecking(res)
            If i Then
                sw.Stop()               ' Stop time monitoring
                _ComInfo.Elapsed = sw.ElapsedMilliseconds
                WriteDeviceBlock = i
                Exit Function
            End If
            ' Only a four-byte reply is accepted. Any other length ends the call with
            ' RET_RECV_LENGTH_ERROR, even if data was written.
            If res = 4 Then
                ' The reply is taken as success when either byte 0 is "O" or byte 1 is "K".
                ' Otherwise its first two characters are parsed as a hex error code.
                If _ComInfo.Bufr(0) = Asc("O"c) OrElse _
                            _ComInfo.Bufr(1) = Asc("K"c) Then
                    '----------------------------------------------------------------------------
                    ' Prepare the next access data
                    '----------------------------------------------------------------------------
                Else
                    sw.Stop()               ' Stop time monitoring
                    _ComInfo.Elapsed = sw.ElapsedMilliseconds
                    WriteDeviceBlock = Integer.Parse(Chr(_ComInfo.Bufr(0)) + Chr(_ComInfo.Bufr(1)), Globalization.NumberStyles.HexNumber)
                    Exit Function
                End If
            Else
                sw.Stop()               ' Stop time monitoring
                _ComInfo.Elapsed = sw.ElapsedMilliseconds
                WriteDeviceBlock = RET_RECV_LENGTH_ERROR
                Exit Function
            End If
            ' The address step mirrors ReadDeviceBlock, so a block read and a block write on the
            ' same device and size cover the same addresses.
            If dtp.fWordDev Then
                '----------------------------------------------------------------------------
                ' Accessing one word-device
                '----------------------------------------------------------------------------
                DevNum += lng
            ElseIf DevTyp = 1 OrElse DevTyp = 5 Then
                '----------------------------------------------------------------------------
                ' Accessing one bit-device (B, VB: hexadecimal, 16 points a word)
                '----------------------------------------------------------------------------
                DevNum += lng * BITS_PER_WORD
            Else
                '----------------------------------------------------------------------------
                ' Accessing one channel (R, MR, LR, CR: channel*100+bit, one word a channel)
                '----------------------------------------------------------------------------
                DevNum += lng * 100
            End If
            ' The loop ends when every requested value has been sent. The chunk size for the last
            ' chunk is the remainder.
            size -= lng
        Loop
        sw.Stop()               ' Stop time monitoring
        _ComInfo.Elapsed = sw.ElapsedMilliseconds
        WriteDeviceBlock = 0
    End Function

    ''' <summary>
    ''' Sets one bit. A bit device is written directly with WR. A word device with a bit suffix such
    ''' as "DM100.3" is read, ORed and written back. Any other form returns RET_INVALID_ARGUMENT.
    ''' </summary>
    Public Overrides Function SetBit(ByVal Device As String) As Integer
        '-----------------------------------------------------------------------------
        ' Set the Bit-device to 1
        '   Device : Bit-device name
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer       ' Device type
        Dim DevNum As Integer       ' Device number (address)
        Dim BitNum As Integer       ' Bit number of the word devices

        ' SetBit does not check IsOpened itself. WriteBitDevice and ReadDeviceBlock do, and their
        ' result is returned.
        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            SetBit = RET_INVALID_ARGUMENT
            Exit Function
        End If
        Dim dtp As DeviceCodeType
        'Get the Device-code and Device-Type (data structure)
        dtp = JudgeDeviceType(DevTyp, DevNum, BitNum)

        ' fBitDev is tested first because bit devices also have fBitOK set. The order of these two
        ' tests decides which path a bit device takes.
        If dtp.fBitDev Then
            '----------------------------------------------------------------------------
            ' The device is a Bit-device            R,B,MR - T,C,CTH,CTC
            '----------------------------------------------------------------------------
            SetBit = WriteBitDevice(Device, True)
            Exit Function
        ElseIf dtp.fBitOK Then
            '----------------------------------------------------------------------------
            ' The device is a Word-device contains bit element         D,W,TC,CC,Z, and so on
            '----------------------------------------------------------------------------
            Dim dev As String = Nothing
            ' A one-element array, because ReadDeviceBlock and WriteDeviceBlock require
            ' data.Length >= size.
            Dim data(0) As Short
            Dim mask As Short
            Dim ret As Integer
            Dim elapsed As Long

            ' A word device only reaches this branch when it has a bit number, which
            ' SeparateDevice only gives when the name contains ".". So IndexOf always finds it.
            ' For "DM100.3" dev becomes "DM100".
            dev = Device.Substring(0, Device.IndexOf("."))
            ' The read and the write are two separate exchanges. The word written back is the
            ' value read with this one bit changed, so any other bits change between them are
            ' replaced by the values read.
            ret = ReadDeviceBlock(dev, 1, data)
            If ret Then
                SetBit = ret
                Exit Function
            End If

            ' The read's time is saved here because WriteDeviceBlock overwrites _ComInfo.Elapsed.
            elapsed = _ComInfo.Elapsed
            ' BitNum is masked with MAX_BIT_NUMBER, the same limit SeparateDevice checks bit numbers
            ' against. For "DM100.3" mask is 1 << 3 = 8.
            mask = 1S << (BitNum And MAX_BIT_NUMBER)
            ' The OR leaves all other bits of the word as read. For the top bit, mask is negative
            ' as a Short, and the OR still sets only that bit.
            data(0) = data(0) Or mask
            ' On a write error the function returns the write's code. The word on the controller
            ' is then unchanged.
            SetBit = WriteDeviceBlock(dev, 1, data)

            ' Elapsed now covers both the read and the write. If the write fails before it is
            ' timed, only the read's time is added to whatever value was left.
            _ComInfo.Elapsed += elapsed
        Else
            SetBit = RET_INVALID_ARGUMENT
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Clears one bit, using the same two paths and return codes as SetBit.
    ''' </summary>
    Public Overrides Function ResetBit(ByVal Device As String) As Integer
        '-----------------------------------------------------------------------------
        ' Set the Bit-device to 0
        '   Device : Bit-device name
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer       ' Device type
        Dim DevNum As Integer       ' Device number (address)
        Dim BitNum As Integer       ' Bit number of the word devices

        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            ResetBit = RET_INVALID_ARGUMENT
            Exit Function
        End If
        Dim dtp As DeviceCodeType
        'Get the Device-code and Device-Type (data structure)
        dtp = JudgeDeviceType(DevTyp, DevNum, BitNum)

        '----------------------------------------------------------------------------
        ' Use DevNum as the device address (When DevTyp is a Bit-device, DevNum is the address of the device, not a word device above the bit device)
        '----------------------------------------------------------------------------
        If dtp.fBitDev Then
            '----------------------------------------------------------------------------
            ' The device is a Bit-device            R,B,MR - T,C,CTH,CTC
            '----------------------------------------------------------------------------
            ResetBit = WriteBitDevice(Device, False)
            Exit Function
        ElseIf dtp.fBitOK Then
            '----------------------------------------------------------------------------
            ' The device is a Word-device contains bit element         D,W,TC,CC,Z, and so on
            '----------------------------------------------------------------------------
            Dim dev As String
            Dim data(0) As Short
            Dim mask As Short
            Dim ret As Integer
            Dim elapsed As Long

            ' As in SetBit, the "." is always present in this branch, and the word name is
            ' everything before it.
            dev = Device.Substring(0, Device.IndexOf("."))
            ret = ReadDeviceBlock(dev, 1, data)
            If ret Then
                ResetBit = ret
                Exit Function
            End If

            ' The read time is kept so that the total reported after the write includes it.
            elapsed = _ComInfo.Elapsed
            ' Example: for bit 3, mask = 8, and after Not it has every bit set except bit 3.
            mask = 1S << (BitNum And MAX_BIT_NUMBER)
            mask = Not mask
            ' The AND clears only the chosen bit and keeps the others as read.
            data(0) = data(0) And mask
            ResetBit = WriteDeviceBlock(dev, 1, data)

            _ComInfo.Elapsed += elapsed

        Else
            ResetBit = RET_INVALID_ARGUMENT
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Toggles one bit. A bit device is written with WR 1 or WR 0 after reading the word that holds
    ''' it. A word device with a bit suffix is read, XORed and written back. Both paths take two
    ''' exchanges.
    ''' </summary>
    Public Overrides Function InverseBit(ByVal Device As String) As Integer
        '-----------------------------------------------------------------------------
        ' Inverse the Bit-device
        '   Device : Bit-device name
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer       ' Device type
        Dim DevNum As Integer       ' Device number (address)
        Dim BitNum As Integer       ' Bit number of the word devices

        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            InverseBit = RET_INVALID_ARGUMENT
            Exit Function
        End If
        Dim dtp As DeviceCodeType
        'Get the Device-code and Device-Type (data structure)
        dtp = JudgeDeviceType(DevTyp, DevNum, BitNum)

        '----------------------------------------------------------------------------
        ' Use DevNum as the device address (When DevTyp is a Bit-device, DevNum is the address of the device, not a word device above the bit device)
        '----------------------------------------------------------------------------
        If dtp.fBitDev Then
            '----------------------------------------------------------------------------
            ' The device is a Bit-device
            '----------------------------------------------------------------------------
            '   R,MR,LR and CR   : the last 2 digits of the number are the bit number (00 - 15)
            '   Other bit-devices : the last 4 bits of the number are the bit number (0 - F)
            Dim dev As String
            ' The value read here is used only to decide between set and reset. The write itself
            ' goes to Device as a single bit.
            Dim data(0) As Short
            Dim mask As Short
            Dim ret As Integer
            Dim elapsed As Long

            ' The containing word and the bit index are derived differently per type: R, MR, LR
            ' and CR use the last two decimal digits, and the other bit devices use the low bits
            ' of the number.
            Select Case DevTyp
                ' Example: R01203 reads the word at R01200, and bit 3 is tested.
                Case 0, 2, 3, 4
                    '----------------------------------------------------------------------------
                    ' Get the device name for reading the data to calculate
                    '----------------------------------------------------------------------------
                    dev = RemakeDevice(DevTyp, ((DevNum \ 100) * 100), BitNum, 0)
                    '----------------------------------------------------------------------------
                    ' Get bit number to calculate
                    '----------------------------------------------------------------------------
                    BitNum = DevNum Mod 100
                    '----------------------------------------------------------------------------
                Case Else
                    ' For bit devices BitNum is -1 here, so RemakeDevice takes the formatting path
                    ' with no bit suffix.
                    dev = RemakeDevice(DevTyp, (DevNum And Not MAX_BIT_NUMBER), BitNum, 0)         ' Make the device name which has been cut off last 4bit
                    ' Example: B12A reads the word at B120, and bit 10 (hex A) is tested. BitNum
                    ' is reused from here on as the bit index.
                    BitNum = DevNum And MAX_BIT_NUMBER
                    '----------------------------------------------------------------------------
            End Select

            ' If the read fails, nothing is written and the read's code is returned.
            ret = ReadDeviceBlock(dev, 1, data)
            If ret Then
                InverseBit = ret
                Exit Function
            End If

            elapsed = _ComInfo.Elapsed
            ' The mask uses the same limit as SetBit and ResetBit, so all three agree on which bit
            ' a number means.
            mask = 1S << (BitNum And MAX_BIT_NUMBER)
            ' A clear bit is set and a set bit is cleared. The decision uses the value as it was
            ' when read.
            If (data(0) And mask) = 0 Then
                InverseBit = WriteBitDevice(Device, True)
            Else
                InverseBit = WriteBitDevice(Device, False)
            End If
            ' Elapsed covers the read plus the WR exchange.
            _ComInfo.Elapsed += elapsed

        ElseIf dtp.fBitOK Then
            '----------------------------------------------------------------------------
            ' The device is a Word-device contains bit element         D,W,TC,CC,Z, and so on
            '----------------------------------------------------------------------------
            Dim dev As String
            Dim data(0) As Short
            Dim mask As Short
            Dim ret As Integer
            Dim elapsed As Long

            ' For word devices with a bit suffix, the toggle is done on the whole word as in
            ' SetBit.
            dev = Device.Substring(0, Device.IndexOf("."))
            ret = ReadDeviceBlock(dev, 1, data)
            If ret Then
                InverseBit = ret
                Exit Function
            End If

            elapsed = _ComInfo.Elapsed
            mask = 1S << (BitNum And MAX_BIT_NUMBER)
            ' XOR flips only the chosen bit. For example, 0x0009 XOR 8 gives 0x0001.
            data(0) = data(0) Xor mask
            InverseBit = WriteDeviceBlock(dev, 1, data)

            _ComInfo.Elapsed += elapsed
        Else
            InverseBit = RET_INVALID_ARGUMENT
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Reads one word from each device in DeviceList, one ReadDeviceBlock call per entry. Each
    ''' entry may name any device type that ReadDeviceBlock accepts. Calling this is no faster than
    ''' separate single reads.
    ''' </summary>
    Public Overrides Function ReadDeviceRandom(ByVal DeviceList() As String, ByVal size As Integer, ByRef data() As Short) As Integer
        '-----------------------------------------------------------------------------
        ' Read a 1-word data from the random devices
        '   DeviceList : Array of the devices
        '   size       : Number of data to read
        '   data()     : Variable to store the read data
        '-----------------------------------------------------------------------------
        Dim ret As Integer
        Dim buf(0) As Short
        ' DeviceList must hold exactly size names, and data must have room for size values.
        If DeviceList.Length <> size OrElse size < 1 OrElse data.Length < size Then
            ReadDeviceRandom = RET_INVALID_ARGUMENT
            Exit Function
        End If
        Dim idx As Integer
        ' The elapsed times of each single read are summed here, because every ReadDeviceBlock
        ' call replaces _ComInfo.Elapsed with its own time.
        Dim elapsed As Long = 0
        For idx = 0 To size - 1
            ret = ReadDeviceBlock(DeviceList(idx), 1, buf)
            ' data(idx) is assigned before ret is checked. On an error return, the entries before
            ' idx hold read values and data(idx) holds whatever buf last contained.
            data(idx) = buf(0)
            ' The failing call's time is included in the sum before returning.
            elapsed += _ComInfo.Elapsed
            If ret Then
                '----------------------------------------------------------------------------
                ' Error return
                '----------------------------------------------------------------------------
                _ComInfo.Elapsed = elapsed
                ReadDeviceRandom = ret
                Exit Function
            End If
        Next
        '----------------------------------------------------------------------------
        ' Normal return
        '----------------------------------------------------------------------------
        _ComInfo.Elapsed = elapsed
        ReadDeviceRandom = 0
    End Function

    ''' <summary>
    ''' Writes one word to each device in DeviceList, one WriteDeviceBlock call per entry. Entries
    ''' before a failing one have already been written when its error code is returned.
    ''' </summary>
    Public Overrides Function WriteDeviceRandom(ByVal DeviceList() As String, ByVal size As Integer, ByRef data() As Short) As Integer
        '-----------------------------------------------------------------------------
        ' Write a 1-word data to the random devices
        '   DeviceList : Array of the devices
        '   size       : Number of data to write
        '   data()     : Data to write to the devices
        '-----------------------------------------------------------------------------
        Dim ret As Integer
        Dim buf(0) As Short
        If DeviceList.Length <> size OrElse size < 1 OrElse data.Length < size Then
            WriteDeviceRandom = RET_INVALID_ARGUMENT
            Exit Function
        End If
        Dim idx As Integer
        Dim elapsed As Long = 0
        For idx = 0 To size - 1
            ' Each value is copied into a one-element buffer, because WriteDeviceBlock writes from
            ' index 0.
            buf(0) = data(idx)
            ret = WriteDeviceBlock(DeviceList(idx), 1, buf)
            ' Elapsed is summed across the single writes, as in ReadDeviceRandom.
            elapsed += _ComInfo.Elapsed
            If ret Then
                '----------------------------------------------------------------------------
                ' Error return
                '----------------------------------------------------------------------------
                _ComInfo.Elapsed = elapsed
                WriteDeviceRandom = ret
                Exit Function
            End If
        Next
        '----------------------------------------------------------------------------
        ' Normal return
        '----------------------------------------------------------------------------
        _ComInfo.Elapsed = elapsed
        WriteDeviceRandom = 0
    End Function

    ''' <summary>
    ''' Builds a fixed table of the device types this class names. SeparateDevice and
    ''' JudgeDeviceType do not read this table, so its flags must be kept in step with them by hand.
    ''' fWordBit marks types that accept a ".bit" suffix.
    ''' </summary>
    Public Overrides Function GetAvailableDeviceInfo() As DeviceInformation()
        '-----------------------------------------------------------------------------
        ' Returns the list of available devices
        '-----------------------------------------------------------------------------
        Dim res As New List(Of DeviceInformation)
        '-----------------------------------------------------------------------------
        ' Relay                                  R : +(00) : [d]               - : Decimal
        ' Link Relay                             B : +(01) : [h]               H : Hexadecimal
        ' Internal Auxiliary Relay              MR : +(02) : [d]               - : Decimal
        ' Latch Relay                           LR : +(03) : [d]               - : Decimal
        ' Control Relay                         CR : +(04) : [d]               - : Decimal
        ' Work Relay                            VB : +(05) : [h]               H : Hexadecimal
        ' Data Memory                           DM : +(06) : [d]               - : Decimal
        ' Expand Data Memory                    EM : +(07) : [d]               - : Decimal
        ' File Register                         FM : +(08) : [d]               - : Decimal
        ' File Seaquencial Register             ZF : +(09) : [d]               - : Decimal
        ' Link Register                          W : +(0A) : [h]               H : Hexadecimal
        ' Temporary Data Memory                 TM : +(0B) : [d]               - : Decimal
        ' Index Register                         Z : +(0C) : [d]               - : Decimal
        ' Timer(contact)                         T : +(0D) : [d]               - : Decimal
        ' Timer(current)                        TC : +(0E) : [d]               - : Decimal
        ' Timer(setting value)                  TS : +(0F) : [d]               - : Decimal
        ' Counter(contact)                       C : +(10) : [d]               - : Decimal
        ' Counter(current)                      CC : +(11) : [d]               - : Decimal
        ' Counter(setting value)                CS : +(12) : [d]               - : Decimal
        ' High-Spped Counter(contact)         CTH : +(13) : [d]               - : Decimal
        ' High-Spped Counter(current)         CTHC : +(14) : [d]               - : Decimal
        ' High-Spped Counter(setting value)   CTHS : +(15) : [d]               - : Decimal
        ' High-Spped Counter Comp.(contact)    CTC : +(16) : [d]               - : Decimal
        ' High-Spped Counter Comp.(current)    CTCC : +(17) : [d]               - : Decimal
        ' High-Spped Counter Comp.(setting value) CTCS : +(18) : [d]               - : Decimal
        ' Digital Trimmer                       AT : +(19) : [d]               - : Decimal
        ' Control Memory                        CM : +(1A) : [d]               - : Decimal
        ' Work Memory                           VM : +(1B) : [d]               - : Decimal
        '-----------------------------------------------------------------------------
        res.Add(New DeviceInformation With {.Name = "R", .ComName = "R", .Description = "リレー", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "B", .ComName = "B", .Description = "リンクリレー", .fHex = True, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "MR", .ComName = "MR", .Description = "内部補助リレー", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "LR", .ComName = "LR", .Description = "ラッチリレー", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CR", .ComName = "CR", .Description = "コントロールリレー", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "VB", .ComName = "VB", .Description = "ワークリレー", .fHex = True, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "DM", .ComName = "DM", .Description = "データメモリ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True})
        res.Add(New DeviceInformation With {.Name = "EM", .ComName = "EM", .Description = "拡張データメモリ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True})
        res.Add(New DeviceInformation With {.Name = "FM", .ComName = "FM", .Description = "ファイルレジスタ(カレント)", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True})
        res.Add(New DeviceInformation With {.Name = "ZF", .ComName = "ZF", .Description = "ファイルレジスタ(連番)", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True})
        res.Add(New DeviceInformation With {.Name = "W", .ComName = "W", .Description = "リンクレジスタ", .fHex = True, .fBit = False, .fWord = True, .fWordBit = True})
        res.Add(New DeviceInformation With {.Name = "TM", .ComName = "TM", .Description = "テンポラリデータメモリ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True})
        res.Add(New DeviceInformation With {.Name = "Z", .ComName = "Z", .Description = "インデックスレジスタ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "T", .ComName = "T", .Description = "タイマ 接点", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "TC", .ComName = "TC", .Description = "タイマ 現在値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "TS", .ComName = "TS", .Description = "タイマ 設定値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "C", .ComName = "C", .Description = "カウンタ 接点", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CC", .ComName = "CC", .Description = "カウンタ 現在値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CS", .ComName = "CS", .Description = "カウンタ 設定値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CTH", .ComName = "CTH", .Description = "高速カウンタ 接点", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CTHC", .ComName = "CTHC", .Description = "高速カウンタ 現在値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CTHS", .ComName = "CTHS", .Description = "高速カウンタ 設定値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CTC", .ComName = "CTC", .Description = "高速カウンタ・コンパレータ 接点", .fHex = False, .fBit = True, .fWord = False, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CTCC", .ComName = "CTCC", .Description = "高速カウンタ・コンパレータ 現在値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CTCS", .ComName = "CTCS", .Description = "高速カウンタ・コンパレータ 設定値", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "AT", .ComName = "AT", .Description = "デジタルトリマ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = False})
        res.Add(New DeviceInformation With {.Name = "CM", .ComName = "CM", .Description = "コントロールメモリ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True})
        res.Add(New DeviceInformation With {.Name = "VM", .ComName = "VM", .Description = "ワークメモリ", .fHex = False, .fBit = False, .fWord = True, .fWordBit = True})
        Return res.ToArray()
    End Function

    ''' <summary>
    ''' Parses names such as "DM100", "dm100.3", "W1F" or "R01203" into a type code, a number and a
    ''' bit number. BitNum is -1 when no bit suffix is given. Returns False for any name it cannot
    ''' parse, including any exception, and then the ByRef values may be partly set.
    ''' </summary>
    Friend Overrides Function SeparateDevice(ByVal Device As String, ByRef DevTyp As Integer, ByRef DevNum As Integer, ByRef BitNum As Integer) As Boolean
        '-----------------------------------------------------------------------------
        ' Separate the string of device name to device number and bit number
        '-----------------------------------------------------------------------------
        Dim name() As String
        Dim typ As String
        Dim bitnm As Boolean

        Try
            '-----------------------------------------------------------------------------
            ' split by '.' and check bit number
            '-----------------------------------------------------------------------------
            name = Device.Split(".".ToCharArray())
            ' More than one "." in the name is rejected. An empty part after the dot fails later
            ' in Integer.Parse.
            Select Case name.Length
                Case 1
                    '-----------------------------------------------------------------------------
                    ' without bit number
                    '-----------------------------------------------------------------------------
                    bitnm = False
                Case 2
                    '-----------------------------------------------------------------------------
                    ' with bit number
                    '-----------------------------------------------------------------------------
                    bitnm = True
                ' The name is upper-cased first, so lower-case names parse the same way.
                Case Else
                    Return False
            End Select
            '-----------------------------------------------------------------------------
            ' Get device type
            '-----------------------------------------------------------------------------
            name(0) = name(0).ToUpper()
            ' Type prefixes are matched letter by letter. A name too short for a Substring call
            ' throws and returns False through the Catch below.
            typ = name(0).Substring(0, 1)
            Select Case typ
                Case "R"
                    DevTyp = 0
                    ' Decimal number. "R01203" gives 1203. The last two digits are checked against
                    ' the bit range further down.
                    DevNum = Integer.Parse(name(0).Substring(1))
                    '-----------------------------------------------------------------------------
                Case "B"
                    DevTyp = 1
                    ' B, VB and W numbers are hexadecimal. "B1A" gives 26.
                    DevNum = Integer.Parse(name(0).Substring(1), Globalization.NumberStyles.HexNumber)
                    '-----------------------------------------------------------------------------
                Case "M"
                    ' "MR" and a bare "M" followed by a number both map to MR.
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "R"
                            DevTyp = 2
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case Else
                            ' For example, "M100" is accepted and gives the same type as "MR100".
                            DevTyp = 2
                            DevNum = Integer.Parse(name(0).Substring(1))
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case "L"
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "R"
                            DevTyp = 3
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case Else
                            DevTyp = 3
                            DevNum = Integer.Parse(name(0).Substring(1))
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case "C"
                    ' After "C", the second letter selects CR, CM, CC, CS or the CTH/CTC families.
                    ' A digit there means a counter contact.
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "R"
                            DevTyp = 4
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case "M"
                            DevTyp = DEV_CM
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case "C"
                            DevTyp = DEV_CC
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case "S"
                            DevTyp = DEV_CS
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case "T"
                            ' After "CTH" or "CTC", a fourth letter C or S selects the current or
                            ' setting value. Anything else means the contact, and its number
                            ' starts at index 3.
                            If name(0).StartsWith("CTH") Then
                                typ = name(0).Substring(3, 1)
                                Select Case typ
                                    Case "C"
                                        DevTyp = DEV_CTHC
                                        DevNum = Integer.Parse(name(0).Substring(4))
                                        '-----------------------------------------------------------------------------
                                    Case "S"
                                        DevTyp = DEV_CTHS
                                        DevNum = Integer.Parse(name(0).Substring(4))
                                        '-----------------------------------------------------------------------------
                                    Case Else
                                        DevTyp = DEV_CTH
                                        DevNum = Integer.Parse(name(0).Substring(3))
                                        '-----------------------------------------------------------------------------
                                End Select
                            ElseIf name(0).StartsWith("CTC") Then
                                typ = name(0).Substring(3, 1)
                                Select Case typ
                                    Case "C"
                                        DevTyp = DEV_CTCC
                                        DevNum = Integer.Parse(name(0).Substring(4))
                                        '-----------------------------------------------------------------------------
                                    Case "S"
                                        DevTyp = DEV_CTCS
                                        DevNum = Integer.Parse(name(0).Substring(4))
                                        '-----------------------------------------------------------------------------
                                    Case Else
                                        DevTyp = DEV_CTC
                                        DevNum = Integer.Parse(name(0).Substring(3))
                                        '-----------------------------------------------------------------------------
                                End Select
                            Else
                                ' "CT" followed by anything other than H or C is not a known
                                ' device.
                                Return False
                            End If
                        ' A digit after "C", as in "C5", falls here and gives a counter contact.
                        Case Else
                            DevTyp = DEV_C
                            DevNum = Integer.Parse(name(0).Substring(1))
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case "V"
                    ' "V" must be followed by B (hex number) or M (decimal number). A bare "V"
                    ' number is rejected.
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "B"
                            DevTyp = 5
                            DevNum = Integer.Parse(name(0).Substring(2), Globalization.NumberStyles.HexNumber)
                            '-----------------------------------------------------------------------------
                        Case "M"
                            DevTyp = 27
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case Else
                            Return False
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case "D"
                    ' "DM100" and "D100" both give data memory.
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "M"
                            DevTyp = 6
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case Else
                            ' For example, "D100" parses to the same device as "DM100".
                            DevTyp = 6
                            DevNum = Integer.Parse(name(0).Substring(1))
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case "E"
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "M"
                            DevTyp = 7
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case Else
                            Return False
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case "F"
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "M"
                            DevTyp = 8
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case Else
                            Return False
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case "Z"
                    ' "ZF" is the sequential file register. A "Z" followed by a digit is the index
                    ' register.
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "F"
                            DevTyp = 9
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case Else
                            DevTyp = DEV_Z
                            DevNum = Integer.Parse(name(0).Substring(1))
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case "W"
                    ' W numbers are hexadecimal, so "W1F" gives 31.
                    DevTyp = DEV_W
                    DevNum = Integer.Parse(name(0).Substring(1), Globalization.NumberStyles.HexNumber)
                    '-----------------------------------------------------------------------------
                Case "T"
                    ' "TM", "TC" and "TS" are matched before the plain "T" contact. "T5" falls
                    ' through to Case Else.
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "M"
                            DevTyp = DEV_TM
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case "C"
                            DevTyp = DEV_TC
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case "S"
                            DevTyp = DEV_TS
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case Else
                            DevTyp = DEV_T
                            DevNum = Integer.Parse(name(0).Substring(1))
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case "A"
                    typ = name(0).Substring(1, 1)
                    Select Case typ
                        Case "T"
                            DevTyp = DEV_AT
                            DevNum = Integer.Parse(name(0).Substring(2))
                            '-----------------------------------------------------------------------------
                        Case Else
                            Return False
                            '-----------------------------------------------------------------------------
                    End Select
                    '-----------------------------------------------------------------------------
                Case Else
                    ' A name that starts with none of the letters above is parsed whole as a
                    ' decimal relay number. "1203" becomes R01203, and a name like "X10" fails the
                    ' parse and returns False.
                    DevTyp = 0
                    DevNum = Integer.Parse(name(0))
                    '-----------------------------------------------------------------------------
            End Select
            '-----------------------------------------------------------------------------
            ' Check device number
            '-----------------------------------------------------------------------------
            If DevNum < 0 Then Return False
            '-----------------------------------------------------------------------------
            ' Check bit number
            '-----------------------------------------------------------------------------
            If 0 <= DevTyp AndAlso DevTyp <= 27 Then
                ' The bit-number rules depend on the type group. The type lists here must match
                ' JudgeDeviceType and GetAvailableDeviceInfo.
                Select Case DevTyp
                    ' These word types accept an optional ".bit" suffix from 0 to MAX_BIT_NUMBER.
                    ' For example, "DM100.3" gives BitNum 3.
                    Case 6 To DEV_TM, DEV_CM, 27
                        If bitnm Then
                            BitNum = Integer.Parse(name(1))
                            If BitNum < 0 OrElse BitNum > MAX_BIT_NUMBER Then Return False
                        Else
                            BitNum = -1
                        End If
                        Return True
                    ' These word types never take a bit suffix.
                    Case DEV_Z, DEV_TC, DEV_TS, DEV_CC, DEV_CS, DEV_CTHC, DEV_CTHS, DEV_CTCC, DEV_CTCS, DEV_AT
                        ' The index register is numbered from 1, so Z0 is rejected. RemakeDevice
                        ' applies the same limit.
                        If DevTyp = DEV_Z And DevNum < 1 Then Return False
                        If bitnm Then
                            Return False
                        Else
                            BitNum = -1
                            Return True
                        End If
                    ' Bit devices take no suffix. For R, MR, LR and CR the last two decimal digits
                    ' are the bit within the word, so a value above MAX_BIT_NUMBER is rejected. For
                    ' example, R01299 fails.
                    Case Else
                        If bitnm Then
                            Return False
                        Else
                            If DevTyp = 0 OrElse _
                                    DevTyp = 2 OrElse _
                                    DevTyp = 3 OrElse _
                                    DevTyp = 4 Then
                                Dim BitNumTmp As Integer = DevNum Mod 100
                                If BitNumTmp < 0 OrElse _
                                        BitNumTmp > MAX_BIT_NUMBER Then
                                    Return False
                                End If
                            End If
                            BitNum = -1
                            Return True
                        End If
                End Select
            Else
                Return False
            End If
        Catch ex As Exception
            ' Parse failures (FormatException, OverflowException) and short names
            ' (ArgumentOutOfRangeException) all end up here as False.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True for the bit-device types, or for any name that carries a ".bit" suffix. False for plain
    ''' word devices and for names that do not parse.
    ''' </summary>
    Public Overrides Function IsBitDevice(ByVal Device As String) As Boolean
        '-----------------------------------------------------------------------------
        ' Check the device is a bit-device or not
        '   Device : Device name
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer
        Dim DevNum As Integer
        Dim BitNum As Integer
        If SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            Select Case DevTyp
                '-----------------------------------------------------------------------------
                '   Bit device is R/B/MR/T/C/CTH/CTC,  and Word device is D, W, TC/TS/CC//CS/CTHC/CTHS/CTCC/CTCS, and so on.
                ' If a device consists of [Device][Number], No.0 - 5, 13, 16, 19 and 22 are Bit-device.
                '--------------------------------------------------------------------------------
                Case 0 To 5, DEV_T, DEV_C, DEV_CTH, DEV_CTC
                    '--------------------------------------------------------------------------------
                    Return True
                ' Only word types that SeparateDevice lets take a suffix can reach True here.
                Case Else
                    '--------------------------------------------------------------------------------
                    ' or, the device is consists of the Word-device name and Bit-number like DM123.3
                    '--------------------------------------------------------------------------------
                    If BitNum <> -1 Then Return True
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' True only for a word type without a bit suffix. "DM100.3" is not a word device here, and
    ''' neither is a bit device.
    ''' </summary>
    Public Overrides Function IsWordDevice(ByVal Device As String) As Boolean
        '-----------------------------------------------------------------------------
        ' Check the device is word device or not
        '   Device : Device name
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer
        Dim DevNum As Integer
        Dim BitNum As Integer
        If SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            Select Case DevTyp
                '--------------------------------------------------------------------------------
                '   Bit device is R/B/MR/T/C/CTH/CTC,  and Word device is D, W, TC/TS/CC//CS/CTHC/CTHS/CTCC/CTCS, and so on.
                ' If a device consists of 'Device'+'Number', No.6 to 12, 14, 15, 17, 18, 20, 21 and 23 to 27 are Word-device.
                '--------------------------------------------------------------------------------
                Case 6 To DEV_Z, DEV_TC, DEV_TS, DEV_CC, DEV_CS, DEV_CTHC, DEV_CTHS, DEV_CTCC, DEV_CTCS, DEV_AT To 27
                    '--------------------------------------------------------------------------------
                    If BitNum = -1 Then Return True
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the name can be read as one whole word. This holds for word types without a suffix
    ''' and for bit devices at the start of a word.
    ''' </summary>
    Public Overrides Function IsWordAvailable(ByVal Device As String) As Boolean
        '-----------------------------------------------------------------------------
        ' Check the device word value can be separated from bit device or not
        '   Device : Device name
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer
        Dim DevNum As Integer
        Dim BitNum As Integer
        If SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            Select Case DevTyp
                '--------------------------------------------------------------------------------
                '   Bit device is R/B/MR/T/C/CTH/CTC,  and Word device is D, W, TC/TS/CC//CS/CTHC/CTHS/CTCC/CTCS, and so on.
                ' If a device consists of 'Device'+'Number', No.6 to 12, 14, 15, 17, 18, 20, 21 and 23 to 27 are Word-device.
                '--------------------------------------------------------------------------------
                Case 6 To DEV_Z, DEV_TC, DEV_TS, DEV_CC, DEV_CS, DEV_CTHC, DEV_CTHS, DEV_CTCC, DEV_CTCS, DEV_AT To 27
                    '--------------------------------------------------------------------------------
                    If BitNum <> -1 Then Return False
                    Return True
                ' Example: R01200 is word-aligned, and R01203 is not.
                Case 0, 2, 3, 4
                    '--------------------------------------------------------------------------------
                    ' R, MR, LR and CR : the last 2 digits must be 00
                    '--------------------------------------------------------------------------------
                    If DevNum Mod 100 = 0 Then Return True
                ' Other bit devices must have the low bits of the number clear. For example, B120
                ' is word-aligned and B12A is not.
                Case Else
                    '-----------------------------------------------------------------------------
                    ' Other bit-devices : the last 4 bits must be 0
                    '-----------------------------------------------------------------------------
                    If (DevNum And MAX_BIT_NUMBER) = 0 Then Return True
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns Device moved by Offset in its own unit, either bits or words, in the zero-padded
    ''' form RemakeDevice produces. Returns "" when the name does not parse or the result would be
    ''' negative.
    ''' </summary>
    Public Overrides Function RemakeDevice(ByVal Device As String, Optional ByVal Offset As Integer = 0) As String
        '-----------------------------------------------------------------------------
        ' Change the device number using the offset value
        '   Device : Device name
        '   Offset : Offset value
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer
        Dim DevNum As Integer
        Dim BitNum As Integer
        ' "" is the only failure signal. Callers must test for it before using the result as a
        ' device name.
        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            RemakeDevice = ""
            Exit Function
        End If
        RemakeDevice = RemakeDevice(DevTyp, DevNum, BitNum, Offset)
    End Function

    ''' <summary>
    ''' Like RemakeDevice, but Offset always counts words. For bit devices it is scaled by
    ''' BITS_PER_WORD before the move.
    ''' </summary>
    Public Overrides Function RemakeDeviceWord(ByVal Device As String, ByVal Offset As Integer) As String
        '-----------------------------------------------------------------------------
        ' Change the device name to the word device and change the device number using the offset value
        '   Device : Device name
        '   Offset : Offset value
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer
        Dim DevNum As Integer
        Dim BitNum As Integer
        Dim dtp As DeviceCodeType

        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            RemakeDeviceWord = ""
            Exit Function
        End If
        dtp = JudgeDeviceType(DevTyp, DevNum, BitNum)
        If dtp.fBitDev Then
            ' Without this scaling, a bit device would move by Offset single bits instead of
            ' Offset words.
            Offset *= BITS_PER_WORD
        End If
        RemakeDeviceWord = RemakeDevice(DevTyp, DevNum, BitNum, Offset)
    End Function

    ''' <summary>
    ''' Returns the word that contains Device. For a bit device this is its word-aligned address.
    ''' For a word device the bit suffix is dropped. Returns "" if the name does not parse.
    ''' </summary>
    Public Overrides Function AdjustWordDevice(ByVal Device As String) As String
        '-----------------------------------------------------------------------------
        ' Change the bit-device to word-device
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer
        Dim DevNum As Integer
        Dim BitNum As Integer
        Dim dtp As DeviceCodeType

        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            AdjustWordDevice = ""
            Exit Function
        End If
        dtp = JudgeDeviceType(DevTyp, DevNum, BitNum)
        If dtp.fBitDev Then
            Select Case DevTyp
                '--------------------------------------------------------------------------------
                '   Cut off the bit number of the device. No.0, 2, 3, 4 have it in the last 2 digits.
                '--------------------------------------------------------------------------------
                Case 0, 2, 3, 4
                    ' Example: R01203 becomes R01200.
                    DevNum = (DevNum \ 100) * 100
                Case Else
                    ' The mask clears only the low four bits. B12A becomes B120.
                    DevNum = DevNum And Not MAX_BIT_NUMBER          ' Cut off the last digit
            End Select
        Else
            ' Dropping BitNum makes RemakeDevice format a plain word name. For example, "DM100.3"
            ' becomes "DM00100".
            BitNum = -1
        End If
        AdjustWordDevice = RemakeDevice(DevTyp, DevNum, BitNum, 0)
    End Function

    ''' <summary>
    ''' Maps a type code to access flags. fBitDev/fWordDev give the kind. fBitOK means single-bit
    ''' access is allowed. fWordOK means whole-word block access is allowed. fHex means the number
    ''' is written in hexadecimal. num is not used.
    ''' </summary>
    Private Shared Function JudgeDeviceType(ByVal typ As Integer, ByVal num As Integer, ByVal bit As Integer) As DeviceCodeType
        '-----------------------------------------------------------------------------
        ' Get the Device-Code and the Device-Type of the structured devices
        ' Create the data which shows several features of the devices
        '-----------------------------------------------------------------------------
        Dim res As DeviceCodeType
        Select Case typ
            '-----------------------------------------------------------------------------
            ' Judging from the DevTyp boundary.
            ' T, C and CTH style devices can be accessed both bit and word operation
            ' If a device consists of 'Device'+'Number', other devices are only bit-device and have no direct link to a word data like 'W'
            ' Even if the device is a bit-device, it is available both bit access and word access basically
            ' If (and only if) the device consists of 'Device'+'Number'.'BitNumber' style, you can access the case by ignoring 'BitNumber'
            '-----------------------------------------------------------------------------
            Case 0 To 5, DEV_T, DEV_C, DEV_CTH, DEV_CTC
                res.fBitDev = True
                res.fBitOK = True
                res.fWordOK = True
                '-----------------------------------------------------------------------------
                '  bit-device and can access by 'Device'+'Number'            R,B,MR -
                '-----------------------------------------------------------------------------
            Case Else
                ' A word device allows either bit access or word access, never both. Which one
                ' depends only on whether a bit suffix was given.
                res.fWordDev = True
                ' So "DM100.3" gets fBitOK only, and ReadDeviceBlock and WriteDeviceBlock refuse
                ' it through fWordOK.
                If bit <> -1 Then
                    res.fBitOK = True
                Else
                    res.fWordOK = True
                End If
        End Select
        Select Case typ
            ' fHex decides both how SetSendBufForDeviceInfo writes the number and, indirectly,
            ' which names round-trip through SeparateDevice's hex parse.
            Case 1, 5, DEV_W
                '-----------------------------------------------------------------------------
                ' One of 'B', 'VB' and 'W' is written in hexadecimal
                '-----------------------------------------------------------------------------
                res.fHex = True
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Largest number of values one RDS/WRS command may carry for each type. ReadDeviceBlock and
    ''' WriteDeviceBlock split larger requests into chunks of this size.
    ''' </summary>
    Private Shared Function GetAccessLength(ByVal typ As Integer) As Integer
        '-----------------------------------------------------------------------------
        ' Get the max number of data which can be accessed by each devices as the structure
        '-----------------------------------------------------------------------------
        Dim wLen As Integer         ' max number of data
        Select Case typ
            Case DEV_TM
                wLen = 512
            Case DEV_Z
                wLen = 12
            Case DEV_T, DEV_TC, DEV_TS, DEV_C, DEV_CC, DEV_CS
                wLen = 120
            Case DEV_CTH, DEV_CTHC, DEV_CTHS
                wLen = 2
            Case DEV_CTC, DEV_CTCC, DEV_CTCS
                wLen = 4
            Case DEV_AT
                wLen = 8
            ' Types not listed, such as DM, R and W, allow up to 1000 values per command.
            Case Else
                wLen = 1000
        End Select
        Return wLen
    End Function

    ''' <summary>
    ''' Clears the whole send buffer and writes the command head. Returns the index after the head,
    ''' which is the head's length. For "RDS " it returns 4. The clear means no bytes from a longer
    ''' earlier command remain after the new terminator.
    ''' </summary>
    Private Function MakeCommandData(ByVal cmd As String) As Integer
        '-----------------------------------------------------------------------------
        ' Create the command data
        '-----------------------------------------------------------------------------
        Dim i As Integer

        Array.Clear(_ComInfo.Bufs, 0, _ComInfo.Bufs.Length)
        '-----------------------------------------------------------------------------
        '  insert head strings
        '-----------------------------------------------------------------------------
        For i = 0 To cmd.Length - 1
            _ComInfo.Bufs(i) = Asc(cmd.Substring(i, 1))
        Next
        ' When the loop ends, i equals cmd.Length, so the next field starts right after the head.
        Return i
    End Function

    ''' <summary>
    ''' Appends the device prefix and number as ASCII at idx and returns the new end index. Callers
    ''' chain the returned index into the next append.
    ''' </summary>
    Private Function SetSendBufForDeviceInfo(ByVal idx As Integer, ByVal typ As Integer, ByVal num As Integer, ByVal fHex As Boolean) As Integer
        '-----------------------------------------------------------------------------
        ' Copy the convert the device code to ASCII and store to the send buffer
        ' Return : Length of the command (appointed position of the buffer)
        '-----------------------------------------------------------------------------
        Dim work As String          ' Work string
        Dim i As Integer

        ' Hex numbers are written in uppercase with no padding. Type W with number 31 gives "W1F".
        ' Decimal numbers give, for example, "DM100".
        If fHex Then
            work = GetDeviceCode(typ) & num.ToString("X")
        Else
            work = GetDeviceCode(typ) & num.ToString
        End If
        For i = 0 To work.Length - 1
            _ComInfo.Bufs(idx + i) = Asc(work.Substring(i, 1))
        Next
        Return idx + i
    End Function

    ''' <summary>
    ''' Appends each character's Asc code at idx and returns the new end. An empty string leaves idx
    ''' unchanged.
    ''' </summary>
    Private Function SetSendBufForStringInfo(ByVal idx As Integer, ByVal data As String) As Integer
        '-----------------------------------------------------------------------------
        ' Copy the string to the send buffer
        ' Return : Length of the command (appointed position of the buffer)
        '-----------------------------------------------------------------------------
        Dim i As Integer
        For i = 0 To data.Length - 1
            _ComInfo.Bufs(idx + i) = Asc(data.Substring(i, 1))
        Next
        Return idx + i
    End Function

    ''' <summary>
    ''' Appends an Integer as decimal digits. For example, a count of 120 is written as "120".
    ''' </summary>
    Private Function SetSendBufForDataInfo(ByVal idx As Integer, ByVal data As Integer) As Integer
        '-----------------------------------------------------------------------------
        ' Copy the numerical value to the send buffer
        ' Return : Length of the command (appointed position of the buffer)
        '-----------------------------------------------------------------------------
        Dim work As String          ' Work string
        Dim i As Integer

        work = data.ToString
        For i = 0 To work.Length - 1
            _ComInfo.Bufs(idx + i) = Asc(work.Substring(i, 1))
        Next
        Return idx + i
    End Function

    ''' <summary>
    ''' Every command goes out through here. It appends one terminator byte (CR) after the last
    ''' written byte, so length must be the exact end index returned by the SetSendBuf functions.
    ''' </summary>
    Friend Overrides Function SendData(ByVal length As Integer) As Integer
        '-----------------------------------------------------------------------------
        ' Write the separator code to the end of the send data
        '-----------------------------------------------------------------------------
        _ComInfo.Bufs(length) = CR
        ' The terminator is counted in the length passed to the base send.
        length += 1
        Return MyBase.SendData(length)
    End Function

    ''' <summary>
    ''' Sends "WR &lt;device&gt; 1" or "WR &lt;device&gt; 0" for a single bit device. Example: "WR
    ''' R01203 1". Word devices with a bit suffix are refused here; SetBit, ResetBit and InverseBit
    ''' handle them with read-modify-write instead.
    ''' </summary>
    Private Function WriteBitDevice(ByVal Device As String, ByVal fset As Boolean) As Integer
        '-----------------------------------------------------------------------------
        ' Write the Bit-device to 0 or 1
        '   Device : Bit-device name
        '   fset   : 0 is reset, 1 is set
        '-----------------------------------------------------------------------------
        Dim DevTyp As Integer       ' Device type
        Dim DevNum As Integer       ' Device number (address)
        Dim BitNum As Integer       ' Bit number of the word devices
        Dim len As Integer          ' String length of the command
        Dim res As Integer          ' Length of the response data

        If Not IsOpened() Then
            WriteBitDevice = RET_NOT_OPENED
            Exit Function
        End If
        If Not SeparateDevice(Device, DevTyp, DevNum, BitNum) Then
            WriteBitDevice = RET_INVALID_ARGUMENT
            Exit Function
        End If
        'Get the Device-code and Device-Type (data structure)
        Dim dtp As DeviceCodeType = JudgeDeviceType(DevTyp, DevNum, BitNum)
        ' T, C, CTH and CTC are refused, as in WriteDeviceBlock. So SetBit, ResetBit and
        ' InverseBit on these return RET_DEVICE_CODE_ERROR.
        If dtp.fBitDev = False OrElse DevTyp < 0 OrElse DevTyp > 27 _
                OrElse DevTyp = DEV_T OrElse DevTyp = DEV_C OrElse DevTyp = DEV_CTH OrElse DevTyp = DEV_CTC Then
            WriteBitDevice = RET_DEVICE_CODE_ERROR
            Exit Function
        End If

        Dim i As Integer
        Dim sw As Stopwatch

        sw = Stopwatch.StartNew()       ' Start time monitoring
        'Create the command data
        len = MakeCommandData("WR ")
        '----------------------------------------------------------------------------
        ' Create the command data
        '----------------------------------------------------------------------------
        len = SetSendBufForDeviceInfo(len, DevTyp, DevNum, dtp.fHex)
        ' The value is sent as a single digit after a space.
        If fset Then
            len = SetSendBufForStringInfo(len, " 1")
        Else
            len = SetSendBufForStringInfo(len, " 0")
        End If
        '----------------------------------------------------------------------------
        ' Send the command data
        '----------------------------------------------------------------------------
        i = SendData(len)
        If i Then
            sw.Stop()               ' Stop time monitoring
            _ComInfo.Elapsed = sw.ElapsedMilliseconds
            WriteBitDevice = i
            Exit Function
        End If
        '----------------------------------------------------------------------------
        ' Receive the response data
        '----------------------------------------------------------------------------
        i = ReceiveWithTimeoutChecking(res)
        If i Then
            sw.Stop()               ' Stop time monitoring
            _ComInfo.Elapsed = sw.ElapsedMilliseconds
            WriteBitDevice = i
            Exit Function
        End If
        ' As in WriteDeviceBlock, only a four-byte reply is accepted. Success is judged by the "O"
        ' or "K" test, and anything else is parsed as a hex error code.
        If res = 4 Then
            If _ComInfo.Bufr(0) = Asc("O"c) OrElse _
                        _ComInfo.Bufr(1) = Asc("K"c) Then
                '----------------------------------------------------------------------------
                ' Normal response
                '----------------------------------------------------------------------------
            Else
                sw.Stop()               ' Stop time monitoring
                _ComInfo.Elapsed = sw.ElapsedMilliseconds
                WriteBitDevice = Integer.Parse(Chr(_ComInfo.Bufr(0)) + Chr(_ComInfo.Bufr(1)), Globalization.NumberStyles.HexNumber)
                Exit Function
            End If
        Else
            sw.Stop()               ' Stop time monitoring
            _ComInfo.Elapsed = sw.ElapsedMilliseconds
            WriteBitDevice = RET_RECV_LENGTH_ERROR
            Exit Function
        End If

        sw.Stop()               ' Stop time monitoring
        _ComInfo.Elapsed = sw.ElapsedMilliseconds
        WriteBitDevice = 0
    End Function

    ''' <summary>
    ''' Formats a device name from its parts after moving it by Offset. With BitNum &lt; 0, Offset
    ''' moves the device number. With a bit number, Offset counts bits and carries into the word
    ''' number. Returns "" for a negative result, for Z below 1, or for a type with no format.
    ''' </summary>
    Private Shared Overloads Function RemakeDevice(ByVal DevTyp As Integer, ByVal DevNum As Integer, ByVal BitNum As Integer, ByVal Offset As Integer) As String
        '-----------------------------------------------------------------------------
        ' Change the device number using the offset value
        '   DevTyp : Device type
        '   DevNum : Device number
        '   BitNum : Bit number (-1 : not appointed)
        '   Offset : Offset value
        '-----------------------------------------------------------------------------
        Dim d As Integer
        Dim i As Integer
        Dim num As Integer
        Dim bit As Integer

        '-----------------------------------------------------------------------------
        '   Not appointed BitNum
        Dim ret As Integer
        ' No bit suffix: for R, MR, LR and CR, Offset is added to the bit held in the last two
        ' digits, and carries move to the next or previous hundred.
        If BitNum < 0 Then
            '-----------------------------------------------------------------------------
            '   R, MR, LR and CR : the last 2 digits are the bit number
            '-----------------------------------------------------------------------------
            Select Case DevTyp
                Case 0, 2, 3, 4
                    '-----------------------------------------------------------------------------
                    num = DevNum \ 100
                    ' Example: DevNum 1203 gives num 12 and bit 3, so an Offset of 5 gives 1208.
                    bit = DevNum Mod 100
                    ' A number whose last two digits are not a valid bit cannot be moved and gives
                    ' "".
                    If bit < 0 OrElse bit > MAX_BIT_NUMBER Then Return ""
                    bit += Offset
                    ' Any carry that passes MAX_BIT_NUMBER moves up one word and takes BITS_PER_WORD
                    ' off the bit. A large Offset loops once per word crossed.
                    Do While bit > MAX_BIT_NUMBER
                        num += 1
                        bit -= BITS_PER_WORD
                    Loop
                    ' A negative bit borrows from the word number in the same way. If num goes
                    ' negative, the check below returns "".
                    Do While bit < 0
                        num -= 1
                        bit += BITS_PER_WORD
                    Loop
                    ret = num * 100 + bit
                Case Else
                    ret = DevNum + Offset
            End Select
            ' Z is numbered from 1, so this limit matches the one SeparateDevice enforces.
            If DevTyp = DEV_Z Then
                If ret < 1 Then Return ""
            Else
                If ret < 0 Then Return ""
            End If
            '-----------------------------------------------------------------------------
            Select Case DevTyp
                Case 0
                    ' Fixed-width zero padding. DevNum 1203 gives "R01203", and W 31 gives
                    ' "W001F". SeparateDevice accepts both padded and unpadded forms.
                    Return "R" & ret.ToString("D5")
                Case 1
                    Return "B" & ret.ToString("X4")
                Case 2
                    Return "MR" & ret.ToString("D5")
                Case 3
                    Return "LR" & ret.ToString("D5")
                Case 4
                    Return "CR" & ret.ToString("D4")
                Case 5
                    Return "VB" & ret.ToString("X4")
                Case 6
                    Return "DM" & ret.ToString("D5")
                Case 7
                    Return "EM" & ret.ToString("D5")
                Case 8
                    Return "FM" & ret.ToString("D5")
                Case 9
                    Return "ZF" & ret.ToString("D5")
                Case DEV_W
                    Return "W" & ret.ToString("X4")
                Case DEV_TM
                    Return "TM" & ret.ToString("D3")
                Case DEV_Z
                    Return "Z" & ret.ToString("D2")
                Case DEV_T
                    Return "T" & ret.ToString("D4")
                Case DEV_TC
                    Return "TC" & ret.ToString("D4")

                Case DEV_TS
                    Return "TS" & ret.ToString("D4")
                Case DEV_C
                    Return "C" & ret.ToString("D4")
                Case DEV_CC
                    Return "CC" & ret.ToString("D4")
                Case DEV_CS
                    Return "CS" & ret.ToString("D4")
                Case DEV_CTH
                    ' The CTH and CTC families are written without padding, and all three codes in
                    ' each family share one prefix.
                    Return "CTH" & ret.ToString
                Case DEV_CTHC
                    Return "CTH" & ret.ToString
                Case DEV_CTHS
                    Return "CTH" & ret.ToString
                Case DEV_CTC
                    Return "CTC" & ret.ToString
                Case DEV_CTCC
                    Return "CTC" & ret.ToString
                Case DEV_CTCS
                    Return "CTC" & ret.ToString
                Case DEV_AT
                    Return "AT" & ret.ToString
                Case DEV_CM
                    Return "CM" & ret.ToString("D4")
                Case 27
                    Return "VM" & ret.ToString("D5")
                Case Else
            End Select
            '-----------------------------------------------------------------------------
            '   Appointed BitNum
            '-----------------------------------------------------------------------------
        Else
            '-----------------------------------------------------------------------------
            d = (BitNum + Offset) \ BITS_PER_WORD
            ' VB "\" and Mod truncate toward zero, so a negative sum gives a negative remainder.
            ' The fix-up below borrows one word so that i is a valid bit index.
            i = (BitNum + Offset) Mod BITS_PER_WORD
            If i < 0 Then
                d -= 1
                i += BITS_PER_WORD
            End If
            ' The carry is added to the word number only after the remainder is settled. For
            ' example, DM100.3 with a positive Offset that passes the top bit gives DM101 and a
            ' lower bit.
            d += DevNum
            '-----------------------------------------------------------------------------
            If d < 0 Then
                Return ""
            Else
                Select Case DevTyp
                    Case 6
                        ' Example: type 6, d = 100, i = 3 gives "DM00100.3".
                        Return "DM" & d.ToString("D5") & "." & i.ToString
                    Case 7
                        Return "EM" & d.ToString("D5") & "." & i.ToString
                    Case 8
                        Return "FM" & d.ToString("D5") & "." & i.ToString
                    Case 9
                        Return "ZF" & d.ToString("D5") & "." & i.ToString
                    Case DEV_W
                        Return "W" & d.ToString("X4") & "." & i.ToString
                    Case DEV_TM
                        Return "TM" & d.ToString("D3") & "." & i.ToString
                    Case DEV_CM
                        Return "CM" & d.ToString("D4") & "." & i.ToString
                    Case 27
                        Return "VM" & d.ToString("D5") & "." & i.ToString
                    ' Types with no bit-suffix form fall through and return "".
                    Case Else
                End Select
            End If
        End If
        ' Reached only for type codes without a name format on either path.
        Return ""
    End Function

    ''' <summary>
    ''' Returns the prefix used in commands. The C/S variants of CTH and CTC share their family's
    ''' prefix. An unknown code gives "", which would leave only the number in the command.
    ''' </summary>
    Private Shared Function GetDeviceCode(ByVal DevTyp As Integer) As String
        '-----------------------------------------------------------------------------
        ' Get the device name using by the device type
        '-----------------------------------------------------------------------------
        Select Case DevTyp
            Case 0
                Return "R"
            Case 1
                Return "B"
            Case 2
                Return "MR"
            Case 3
                Return "LR"
            Case 4
                Return "CR"
            Case 5
                Return "VB"
            Case 6
                Return "DM"
            Case 7
                Return "EM"
            Case 8
                Return "FM"
            Case 9
                Return "ZF"
            Case DEV_W
                Return "W"
            Case DEV_TM
                Return "TM"
            Case DEV_Z
                Return "Z"
            Case DEV_T
                Return "T"
            Case DEV_TC
                Return "TC"
            Case DEV_TS
                Return "TS"
            Case DEV_C
                Return "C"
            Case DEV_CC
                Return "CC"
            Case DEV_CS
                Return "CS"
            Case DEV_CTH
                Return "CTH"
            Case DEV_CTHC
                Return "CTH"
            Case DEV_CTHS
                Return "CTH"
            Case DEV_CTC
                Return "CTC"
            Case DEV_CTCC
                Return "CTC"
            Case DEV_CTCS
                Return "CTC"
            Case DEV_AT
                Return "AT"
            Case DEV_CM
                Return "CM"
            Case 27
                Return "VM"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' IsOpened and Close pass straight through to the base class.
    ''' </summary>
    Public Overrides Function IsOpened() As Boolean
        Return MyBase.IsOpened()
    End Function

    Public Overrides Function Close() As Integer
        Return MyBase.Close()
    End Function
End Class
