' Drives a USB HID licence key through Windows SetupAPI and HID feature reports, and also provides
' a software block cipher for strings. isfindmydevice enumerates the present HID interfaces and
' matches the key's vendor and product IDs. OpenMydivece turns an empty path into the first match.
' Most exchange routines then open the device, send one command through SetFeature, read the reply
' through GetFeature and close the handle again. Every public routine that touches the device
' holds a named system-wide semaphore with a count of 1 for the whole exchange, so only one
' exchange holds it at a time. Results are 0 for success or a negative error code; EnCode/DeCode
' and StrEnc/StrDec work only in memory with a hex key.
Imports System.Text
Imports System.Runtime.InteropServices

#Region "SoftKey dll"
Module modSoftKey
    'soft key defines
    Private Const VID As Short = &H3689S
    Private Const PID As Short = &H8762S
    Private Const DIGCF_PRESENT As Short = &H2S
    Private Const DIGCF_DEVICEINTERFACE As Short = &H10S
    ''' <summary>
    ''' Compared with the Integer handles from SetupDiGetClassDevsA and CreateFile; the Short -1
    ''' widens to Integer -1, the all-ones value Windows returns when those calls fail.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Short = -1S
    Private Const ERROR_NO_MORE_ITEMS As Short = 259S
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const FILE_SHARE_READ As Short = &H1S
    Private Const FILE_SHARE_WRITE As Short = &H2S
    Private Const OPEN_EXISTING As Short = 3S
    Private Const FILE_ATTRIBUTE_NORMAL As Short = &H80S
    ''' <summary>
    ''' Widened to Integer -1 when passed to WaitForSingleObject, which makes every semaphore wait
    ''' block with no time limit.
    ''' </summary>
    Private Const INFINITE As Short = -1S

    ''' <summary>
    ''' Highest ordinary key-memory address accepted by the read and write range checks. Y_Write
    ''' alone lets the last byte reach 512, so SetReadPassword and SetWritePassword can write at 496
    ''' and 504, above this limit.
    ''' </summary>
    Private Const MAX_LEN As Short = 495S

    'struct for soft key
    Private Structure HIDD_ATTRIBUTES
        Public Size As Integer
        Public VendorID As Short
        Public ProductID As Short
        Public VersionNumber As Short
    End Structure

    ''' <summary>
    ''' Sixteen bytes split into fixed-size arrays so the marshaller lays it out like a Windows
    ''' GUID. It is filled by HidD_GetHidGuid and handed back to SetupAPI; its bytes are never
    ''' inspected here.
    ''' </summary>
    Private Structure GUID
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public Data1() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public Data2() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public Data3() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public Data4() As Byte
    End Structure

    ''' <summary>
    ''' SetupDiEnumDeviceInterfaces needs cbSize to hold this structure's marshalled length before
    ''' it fills the rest; isfindmydevice sets it with Len.
    ''' </summary>
    Private Structure SP_INTERFACE_DEVICE_DATA
        Public cbSize As Integer
        Public InterfaceClassGuid As GUID
        Public Flags As Integer
        Public Reserved As Integer
    End Structure

    Private Structure SP_DEVINFO_DATA
        Public cbSize As Integer
        Public ClassGuid As GUID
        Public DevInst As Integer
        Public Reserved As Integer
    End Structure

    ''' <summary>
    ''' Receives the device interface path as ANSI characters; isfindmydevice builds a StringBuilder
    ''' from DevicePath and opens that path with CreateFile.
    ''' </summary>
    Private Structure SP_DEVICE_INTERFACE_DETAIL_DATA
        Public cbSize As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=255)> Public DevicePath() As Char
    End Structure

    ''' <summary>
    ''' Filled by HidP_GetCaps. This module reads only FeatureReportByteLength, which sets how many
    ''' bytes each feature report transfer moves in both directions.
    ''' </summary>
    Private Structure HIDP_CAPS
        Public Usage As Short
        Public UsagePage As Short
        Public InputReportByteLength As Short
        Public OutputReportByteLength As Short
        Public FeatureReportByteLength As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public Reserved() As Short
        Public NumberLinkCollectionNodes As Short
        Public NumberInputButtonCaps As Short
        Public NumberInputValueCaps As Short
        Public NumberInputDataIndices As Short
        Public NumberOutputButtonCaps As Short
        Public NumberOutputValueCaps As Short
        Public NumberOutputDataIndices As Short
        Public NumberFeatureButtonCaps As Short
        Public NumberFeatureValueCaps As Short
        Public NumberFeatureDataIndices As Short
    End Structure

    'declare functions for soft key dlls
    Private Declare Sub CopyByteArray Lib "kernel32.dll" Alias "RtlMoveMemory" (ByRef pDest As Byte, ByRef pSource As Byte, ByVal ByteLen As Integer)
    ''' <summary>
    ''' A String passed ByVal through a Declare is marshalled as an ANSI, NUL-terminated copy, so
    ''' ByteLen counts ANSI bytes. StrEnc, EncString and YWriteString size it with lstrlenA to
    ''' match.
    ''' </summary>
    Private Declare Sub CopyStringToByte Lib "kernel32.dll" Alias "RtlMoveMemory" (ByRef pDest As Byte, ByVal pSource As String, ByVal ByteLen As Integer)
    ''' <summary>
    ''' The StringBuilder is marshalled as an ANSI buffer and turned back into text when the call
    ''' returns; StrDec and YReadString use it to turn decrypted or read bytes into a string.
    ''' </summary>
    Private Declare Sub CopyByteToString Lib "kernel32.dll" Alias "RtlMoveMemory" (ByVal pDest As StringBuilder, ByRef pSource As Byte, ByVal ByteLen As Integer)
    ''' <summary>
    ''' Device handles and preparsed-data pointers are carried as 32-bit Integer values throughout
    ''' the module.
    ''' </summary>
    Private Declare Function HidD_GetAttributes Lib "HID.dll" (ByVal HidDeviceObject As Integer, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
    Private Declare Function HidD_GetHidGuid Lib "HID.dll" (ByRef HidGuid As GUID) As Integer
    Private Declare Function HidD_GetPreparsedData Lib "HID.dll" (ByVal HidDeviceObject As Integer, ByRef PreparsedData As Integer) As Boolean
    Private Declare Function HidP_GetCaps Lib "HID.dll" (ByVal PreparsedData As Integer, ByRef Capabilities As HIDP_CAPS) As Integer
    Private Declare Function HidD_FreePreparsedData Lib "HID.dll" (ByVal PreparsedData As Integer) As Boolean
    Private Declare Function HidD_SetFeature Lib "HID.dll" (ByVal HidDeviceObject As Integer, ByRef ReportBuffer As Byte, ByVal ReportBufferLength As Integer) As Boolean
    Private Declare Function HidD_GetFeature Lib "HID.dll" (ByVal HidDeviceObject As Integer, ByRef ReportBuffer As Byte, ByVal ReportBufferLength As Integer) As Boolean
    ''' <summary>
    ''' The ANSI SetupAPI entry points are used, which matches the Char array in
    ''' SP_DEVICE_INTERFACE_DETAIL_DATA and the CreateFileA call that opens the returned path.
    ''' </summary>
    Private Declare Function SetupDiGetClassDevsA Lib "SetupApi.dll" (ByRef ClassGuid As GUID, ByVal Enumerator As Integer, ByVal hwndParent As Integer, ByVal Flags As Integer) As Integer
    Private Declare Function SetupDiDestroyDeviceInfoList Lib "SetupApi.dll" (ByVal DeviceInfoSet As Integer) As Boolean
    Private Declare Function SetupDiGetDeviceInterfaceDetailA Lib "SetupApi.dll" (ByVal DeviceInfoSet As Integer, ByRef DeviceInterfaceData As SP_INTERFACE_DEVICE_DATA, ByRef DeviceInterfaceDetailData As SP_DEVICE_INTERFACE_DETAIL_DATA, ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, ByVal DeviceInfoData As Integer) As Boolean
    Private Declare Function SetupDiEnumDeviceInterfaces Lib "SetupApi.dll" (ByVal DeviceInfoSet As Integer, ByVal DeviceInfoData As Integer, ByRef InterfaceClassGuid As GUID, ByVal MemberIndex As Integer, ByRef DeviceInterfaceData As SP_INTERFACE_DEVICE_DATA) As Boolean
    Private Declare Function CreateFile Lib "kernel32.dll" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As Integer) As Integer
    Private Declare Function GetLastError Lib "kernel32.dll" () As Integer
    Private Declare Function lstrcpy Lib "kernel32.dll" Alias "lstrcpyA" (ByVal lpString1 As String, ByRef lpString2 As Byte) As Integer
    ' 以下为增加函数定义
    Private Declare Function CreateSemaphore Lib "kernel32" Alias "CreateSemaphoreA" (ByVal lpSemaphoreAttributes As Integer, _
                        ByVal lInitialCount As Integer, ByVal lMaximumCount As Integer, _
                        ByVal lpName As String) As Integer
    ''' <summary>
    ''' Every public device wrapper uses this with CreateSemaphore and ReleaseSemaphore. Each one
    ''' creates or opens the same named semaphore with an initial and maximum count of 1, waits on
    ''' it, runs one operation, then releases it and closes its handle.
    ''' </summary>
    Private Declare Function WaitForSingleObject Lib "kernel32" _
                            (ByVal hHandle As Integer, _
                            ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function ReleaseSemaphore Lib "kernel32" (ByVal hSemaphore As Integer, ByVal lReleaseCount As Integer, ByRef lpPreviousCount As Integer) As Integer
    ''' <summary>
    ''' Gives the byte length of a string's ANSI form, which can differ from String.Length when a
    ''' character takes more than one ANSI byte; the string routines size their byte buffers from
    ''' it.
    ''' </summary>
    Declare Function lstrlenA Lib "kernel32" Alias "lstrlenA" (ByVal InString As String) As Integer

    'general functions for soft key
    Private Function HexToInt(ByVal s As String) As Integer
        Dim Tempstr As String
        Dim TempChar As String
        Dim i As Integer
        Dim j As Integer
        Dim TempNumber As Integer
        Dim Prv As Integer
        ' Upper-casing lets lowercase hex digits match the table.
        s = UCase(s)
        Tempstr = "0123456789ABCDEF"
        Prv = 1
        HexToInt = 0
        ' Digits are read from the last character to the first while Prv grows 1, 16, 256, so "1F"
        ' gives 15*1 + 1*16 = 31. Callers pass at most two characters, so results stay within 0 to
        ' 255.
        For i = s.Length To 1 Step -1
            TempChar = Mid(s, i, 1)
            TempNumber = 0
            j = 1
            ' The whole table is scanned for every character. A character not in it leaves
            ' TempNumber at 0, so it counts as the digit 0 and raises no error; an empty string
            ' returns 0.
            Do While (j <= 16)
                If TempChar = Mid(Tempstr, j, 1) Then
                    TempNumber = (j) - 1
                End If
                j += 1
            Loop
            HexToInt += TempNumber * Prv
            Prv *= 16
        Next
    End Function

    'Encrypt X_MiniCrypt
    Public Sub EnCode(ByVal inb() As Byte, ByRef outb() As Byte, ByVal Key As String)

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        ' New UInt32(16) has 17 slots, indexes 0 to 16, one per parsed key byte. Only the first 16
        ' feed the round keys, so the key is expected as 32 hex digits.
        Dim DTA() As UInt32 = New UInt32(16) {}


        Dim Delta As UInt32
        Dim Z As UInt32
        Dim Y As UInt32
        Dim UK1 As UInt32
        Dim UK2 As UInt32
        Dim UK3 As UInt32
        Dim UK4 As UInt32
        Dim uSum As UInt32



        Dim strkey As String

        ' 下面为变量赋初值
        Delta = &H9E3779B9UI

        ' Kept as a ULong and never masked, so it grows past 32 bits. Every use adds it inside an
        ' And &HFFFFFFFF, so the round results equal 32-bit wrap-around arithmetic.
        Dim sum As ULong = &H0UL
        Dim ustep, ltemp As ULong

        j = Key.Length

        k = 0


        ' Each pair of hex digits becomes one key byte, in string order. Substring needs an
        ' even-length key, because the last step takes two characters.
        For i = 1 To j Step 2
            strkey = Key.Substring(i - 1, 2)
            DTA(k) = CType(HexToInt(strkey), UInt32)

            k += 1

        Next i

        UK1 = 0
        UK2 = 0
        UK3 = 0
        UK4 = 0


        ' Bytes 0-3, 4-7, 8-11 and 12-15 form the four 32-bit round keys with the first byte
        ' lowest, so a key starting "01020304" gives UK1 = &H04030201.
        For k = 0 To 3
            UK1 = (DTA(k) << (k * 8)) Or UK1
            UK2 = (DTA(k + 4) << (k * 8)) Or UK2
            UK3 = (DTA(k + 4 + 4) << (k * 8)) Or UK3
            UK4 = (DTA(k + 4 + 4 + 4) << (k * 8)) Or UK4
        Next

        Y = 0
        Z = 0

        ' The 8-byte block splits into two 32-bit halves, least significant byte first: inb(0..3)
        ' go into Y and inb(4..7) into Z. inb needs at least 8 elements.
        For k = 0 To 3

            uSum = inb(k)
            Y = (uSum << (k * 8)) Or Y

            uSum = inb(k + 4)
            Z = (uSum << (k * 8)) Or Z

        Next


        ' There are 32 rounds. Each updates Y from Z and then Z from the new Y, so the order
        ' inside a round matters, and DeCode undoes the two steps in reverse.
        For k = 32 To 1 Step -1


            sum = Delta + sum

            ' Y gains ((Z << 4) + UK1) Xor (Z + sum) Xor ((Z >> 5) + UK2), each part reduced to 32
            ' bits. Z << 4 is done in UInt32, so bits shifted out of the top are already gone.
            ustep = Z << 4
            ustep = (ustep + UK1) And &HFFFFFFFFUL
            ltemp = (Z + sum) And &HFFFFFFFFUL
            ustep = (ustep) Xor ltemp

            ltemp = Z >> 5
            ltemp = (ltemp + UK2) And &HFFFFFFFFUL
            ustep = (ustep) Xor ltemp

            ustep = (ustep + Y) And &HFFFFFFFFUL
            Y = CType(ustep, UInt32)

            ' Z gains the same mix built from the updated Y, using UK3 and UK4.
            ustep = Y << 4
            ustep = (ustep + UK3) And &HFFFFFFFFUL
            ltemp = (Y + sum) And &HFFFFFFFFUL
            ustep = (ustep) Xor ltemp

            ltemp = Y >> 5
            ltemp = (ltemp + UK4) And &HFFFFFFFFUL
            ustep = (ustep) Xor ltemp

            ustep = (Z + ustep) And &HFFFFFFFFUL
            Z = CType(ustep, UInt32)


        Next

        ' Y and Z are written back least significant byte first into outb(0..7). outb is filled in
        ' place, so it must already hold 8 elements.
        For k = 0 To 3
            outb(k) = CByte((CULng(Y >> (k * 8)) And &HFFUL))
            outb(k + 4) = CByte((CULng(Z >> (k * 8)) And &HFFUL))
        Next

    End Sub

    'Decrypt X_MiniCrypt
    Public Sub DeCode(ByVal inb() As Byte, ByRef outb() As Byte, ByVal Key As String)

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        ' Same 17-slot key byte buffer as EnCode. Mid is used instead of Substring, so an
        ' odd-length key gives a one-digit last byte instead of an exception.
        Dim DTA() As UInt32 = New UInt32(16) {}

        Dim Delta As UInt32
        Dim Z As UInt32
        Dim Y As UInt32
        Dim UK1 As UInt32
        Dim UK2 As UInt32
        Dim UK3 As UInt32
        Dim UK4 As UInt32
        Dim uSum As UInt32

        Dim strkey As String

        Delta = &H9E3779B9UI

        ' &HC6EF3720 is 32 times Delta kept to 32 bits (&H9E3779B9 * 32 = &H13C6EF3720). That is
        ' the sum EnCode's last round used, so the first round here works on EnCode's last round.
        Dim sum As Long = &HC6EF3720L
        Dim ustep, ltemp As Long

        j = Key.Length

        k = 0
        For i = 1 To j Step 2

            strkey = Mid(Key, i, 2)
            DTA(k) = CType(HexToInt(strkey), UInt32)

            k += 1

        Next

        UK1 = 0
        UK2 = 0
        UK3 = 0
        UK4 = 0

        ' Round keys and block halves are assembled exactly as in EnCode, so the same key and
        ' block bytes give the same words.
        For k = 0 To 3
            UK1 = (DTA(k) << (k * 8)) Or UK1
            UK2 = (DTA(k + 4) << (k * 8)) Or UK2
            UK3 = (DTA(k + 4 + 4) << (k * 8)) Or UK3
            UK4 = (DTA(k + 4 + 4 + 4) << (k * 8)) Or UK4
        Next

        Y = 0
        Z = 0

        For k = 0 To 3

            uSum = inb(k)
            Y = (uSum << (k * 8)) Or Y

            uSum = inb(k + 4)
            Z = (uSum << (k * 8)) Or Z

        Next


        ' Each round takes one EnCode round back in reverse order. Z is done first with UK3 and
        ' UK4 from the current Y, then Y with UK1 and UK2 from the restored Z, and then the sum
        ' steps back by Delta.
        For k = 32 To 1 Step -1

            ustep = Y << 4
            ustep = (ustep + UK3) And &HFFFFFFFFL
            ltemp = (Y + sum) And &HFFFFFFFFL
            ustep = ustep Xor ltemp

            ltemp = Y >> 5
            ltemp = (ltemp + UK4) And &HFFFFFFFFL
            ustep = ustep Xor ltemp

            ' Subtraction is done in Long and masked, so a negative difference wraps to the value
            ' 32-bit unsigned arithmetic gives; for example 5 - 7 becomes &HFFFFFFFE.
            ltemp = CLng(Z)
            ustep = (ltemp - ustep) And &HFFFFFFFFL
            Z = CType(ustep, UInt32)


            ustep = Z << 4
            ustep = (ustep + UK1) And &HFFFFFFFFL
            ltemp = (Z + sum) And &HFFFFFFFFL
            ustep = ustep Xor ltemp

            ltemp = Z >> 5
            ltemp = (ltemp + UK2) And &HFFFFFFFFL
            ustep = ustep Xor ltemp


            ltemp = CLng(Y)

            ustep = (ltemp - ustep) And &HFFFFFFFFL
            Y = CType(ustep, UInt32)


            ' The sum drops by Delta after each round and reaches 0 after the 32nd.
            ustep = sum
            ltemp = Delta
            sum = (ustep - ltemp) And &HFFFFFFFFL

        Next

        ' Y and Z go back into outb(0..7) in the same byte order EnCode read them from its input.
        For k = 0 To 3
            outb(k) = CByte((CULng(Y >> (k * 8)) And &HFFUL))
            outb(k + 4) = CByte((CULng(Z >> (k * 8)) And &HFFUL))
        Next

    End Sub

    ' Encrypt String
    Public Function StrEnc(ByVal InString As String, ByVal Key As String) As String
        Dim inb() As Byte
        Dim outb() As Byte
        Dim gin(8) As Byte
        Dim gout(8) As Byte

        Dim glen As Integer
        Dim minlen As Integer
        Dim i, j As Integer

        ' glen counts the ANSI bytes plus one for the terminating NUL, which is copied and
        ' encrypted along with the text.
        glen = lstrlenA(InString)
        glen = glen + 1

        ' Input shorter than 8 bytes is padded to one full block; the extra bytes stay 0 from the
        ' array allocation.
        If glen < 8 Then
            minlen = 8
        Else
            minlen = glen
        End If

        ' ReDim with minlen gives minlen+1 elements; only indexes 0 to minlen-1 are encrypted or
        ' turned into hex.
        ReDim inb(minlen)
        ReDim outb(minlen)

        CopyStringToByte(inb(0), InString, glen)
        inb.CopyTo(outb, 0)

        ' Whole 8-byte blocks are encrypted at offsets 0, 8, 16 and so on while a full block still
        ' fits, and bytes past the last whole block keep the values copied into outb. For "HELLO
        ' WORLD" (11 bytes), glen and minlen are 12, only offset 0 is encrypted, and bytes 8 to 11
        ' are output as copied.
        For i = 0 To minlen - 8 Step 8
            For j = 0 To 7
                gin(j) = inb(j + i)
            Next j
            EnCode(gin, gout, Key)
            For j = 0 To 7
                outb(j + i) = gout(j)
            Next j
        Next i

        ' Each byte becomes two uppercase hex digits, so the result is 2*minlen characters: 24 in
        ' the 12-byte example.
        StrEnc = ""
        For i = 0 To minlen - 1
            StrEnc = StrEnc & outb(i).ToString("X2")
        Next i


    End Function

    ' Decrypt String
    Public Function StrDec(ByVal InString As String, ByVal Key As String) As String
        Dim inb() As Byte
        Dim outb() As Byte
        Dim gin(8) As Byte
        Dim gout(8) As Byte
        Dim glen As Integer
        Dim minlen As Integer
        Dim i, j As Integer
        Dim strgAsc2 As String
        Dim MyBuilder As StringBuilder


        ' InString is expected to be StrEnc output: an even number of hex digits, two per byte.
        glen = InString.Length

        If glen < 16 Then
            minlen = 16
        End If

        ' minlen is half the hex length, one byte per digit pair; 24 digits give 12 bytes.
        minlen = CInt(glen / 2)

        ReDim inb(minlen)
        ReDim outb(minlen)

        j = 0
        ' Hex pairs are parsed back into bytes in order with HexToInt; any non-hex character
        ' counts as 0.
        For i = 1 To glen Step 2
            strgAsc2 = InString.Substring(i - 1, 2)
            inb(j) = CType(HexToInt(strgAsc2), Byte)
            j += 1
        Next

        inb.CopyTo(outb, 0)

        ' The same block offsets as StrEnc are decoded, so bytes that StrEnc left as copied are
        ' also left as they are here.
        For i = 0 To minlen - 8 Step 8
            For j = 0 To 7
                gin(j) = inb(j + i)
            Next j
            DeCode(gin, gout, Key)
            For j = 0 To 7
                outb(j + i) = gout(j)
            Next j
        Next i


        ' The decoded bytes are copied into an ANSI buffer, and the text ends at the NUL byte that
        ' StrEnc encrypted along with the string.
        MyBuilder = New StringBuilder("", minlen)
        CopyByteToString(MyBuilder, outb(0), minlen)

        StrDec = MyBuilder.ToString()
    End Function
    ' Convert Hex String to Byte array, return length
    Private Function HexStringToByteArray(ByVal InString As String, ByRef b() As Byte) As Long
        Dim MyLen As Integer
        Dim bLen As Long
        Dim i, j As Integer
        Dim strAsc As String

        MyLen = Len(InString)
        If MyLen < 16 Then
            bLen = 16
        End If

        ' bLen is half the hex length. ReDim b(bLen) allocates bLen+1 elements and the function
        ' returns bLen, so a 32-digit key fills indexes 0 to 15 and leaves a spare zero at 16.
        bLen = CLng(MyLen / 2)
        ReDim b(bLen)

        j = 0
        ' Each two-digit pair becomes one byte via HexToInt. b is replaced by the new array, which
        ' is why callers pass it ByRef.
        For i = 1 To MyLen Step 2
            strAsc = Mid(InString, i, 2)
            b(j) = CType(HexToInt(strAsc), Byte)
            j += 1
        Next

        HexStringToByteArray = bLen
    End Function

    'soft key do functions
    Private Function GetFeature(ByVal hDevice As Integer, ByRef array_out() As Byte, ByVal out_len As Short) As Boolean
        'get feature
        Dim i As Short
        ' HidD_GetFeature fills FeatureReportByteLength bytes of this buffer, starting at index 0.
        Dim iReport(512) As Byte
        Dim PreparsedData As Integer
        ' If preparsed data cannot be obtained, the function leaves without assigning a result and
        ' so returns False; the same happens when HidP_GetCaps fails below.
        If HidD_GetPreparsedData(hDevice, PreparsedData) Then
            Dim Capabilities As HIDP_CAPS
            Capabilities.Usage = 0
            Capabilities.UsagePage = 0
            Capabilities.InputReportByteLength = 0
            Capabilities.OutputReportByteLength = 0
            Capabilities.FeatureReportByteLength = 0
            ReDim Capabilities.Reserved(0)
            Capabilities.NumberLinkCollectionNodes = 0
            Capabilities.NumberInputButtonCaps = 0
            Capabilities.NumberInputValueCaps = 0
            Capabilities.NumberInputDataIndices = 0
            Capabilities.NumberOutputButtonCaps = 0
            Capabilities.NumberOutputValueCaps = 0
            Capabilities.NumberOutputDataIndices = 0
            Capabilities.NumberFeatureButtonCaps = 0
            Capabilities.NumberFeatureValueCaps = 0
            Capabilities.NumberFeatureDataIndices = 0
            ' The code treats a 0 result from HidP_GetCaps as failure. Preparsed data is freed on
            ' both the failure path and the normal path.
            If (HidP_GetCaps(PreparsedData, Capabilities) = 0) Then
                HidD_FreePreparsedData(PreparsedData)
                Exit Function
            End If
            Dim iResult As Boolean = True
            ' Byte 0 selects feature report 1 for the read; SetFeature sends commands as report 2.
            iReport(0) = 1
            Dim tmp As Boolean
            tmp = HidD_GetFeature(hDevice, iReport(0), Capabilities.FeatureReportByteLength)
            If tmp Then
                ' The first out_len bytes after the report ID at index 0 go to the caller, so
                ' callers find their status or version byte at index 0 and any data after it.
                ' array_out is left unchanged when the read fails.
                For i = 0 To out_len - 1
                    array_out(i) = iReport(i + 1)

                Next i
            End If
            iResult = iResult And tmp
            Call HidD_FreePreparsedData(PreparsedData)
            GetFeature = iResult
        End If
    End Function
    ''' <summary>
    ''' Sends a command as feature report 2. Callers fill array_in from index 1 (command byte first,
    ''' then arguments), and in_len says how many of those bytes to copy. The report always goes out
    ''' at the length HidP_GetCaps reports, padded with zeros; the function returns False if
    ''' preparsed data or caps cannot be obtained.
    ''' </summary>
    Private Function SetFeature(ByVal hDevice As Integer, ByRef array_in() As Byte, ByVal in_len As Short) As Boolean
        'set feature
        Dim i As Short
        Dim iRtn As Boolean
        Dim iReport(512) As Byte
        Dim PreparsedData As Integer
        If (HidD_GetPreparsedData(hDevice, PreparsedData)) Then
            Dim Capabilities As HIDP_CAPS
            Capabilities.Usage = 0
            Capabilities.UsagePage = 0
            Capabilities.InputReportByteLength = 0
            Capabilities.OutputReportByteLength = 0
            Capabilities.FeatureReportByteLength = 0
            ReDim Capabilities.Reserved(0)
            Capabilities.NumberLinkCollectionNodes = 0
            Capabilities.NumberInputButtonCaps = 0
            Capabilities.NumberInputValueCaps = 0
            Capabilities.NumberInputDataIndices = 0
            Capabilities.NumberOutputButtonCaps = 0
            Capabilities.NumberOutputValueCaps = 0
            Capabilities.NumberOutputDataIndices = 0
            Capabilities.NumberFeatureButtonCaps = 0
            Capabilities.NumberFeatureValueCaps = 0
            Capabilities.NumberFeatureDataIndices = 0
            If Not (HidP_GetCaps(PreparsedData, Capabilities) <> 0) Then
                Call HidD_FreePreparsedData(PreparsedData)
                Exit Function
            End If
            Dim iResult As Boolean = True
            iReport(0) = 2

            ' Index 0 of array_in is skipped because the report ID occupies iReport(0); array_in
            ' must hold at least in_len elements past index 0.
            For i = 0 To in_len - 1
                iReport(i + 1) = array_in(i + 1)
            Next i
            iRtn = HidD_SetFeature(hDevice, iReport(0), Capabilities.FeatureReportByteLength)
            iResult = iResult And iRtn
            HidD_FreePreparsedData(PreparsedData)
            SetFeature = iResult
        End If
    End Function
    ''' <summary>
    ''' Finds the matching key numbered pos among the present HID devices. count says how many
    ''' matching keys are already behind; each match whose number is not pos adds one to it. The
    ''' match where pos equals count returns True with OutPath holding its device path, and any
    ''' failure or exception returns False.
    ''' </summary>
    Private Function isfindmydevice(ByVal pos As Short, ByRef count As Short, ByRef OutPath As StringBuilder) As Boolean
        'search device for id VID and ProductID
        Dim Attributes As HIDD_ATTRIBUTES
        Dim hDevInfoSet As Integer
        Dim DeviceInterfaceData As SP_INTERFACE_DEVICE_DATA

        Dim DevGuid As GUID
        ReDim DevGuid.Data1(0)
        ReDim DevGuid.Data2(0)
        ReDim DevGuid.Data3(0)
        ReDim DevGuid.Data4(0)

        Dim ReturnCode As Boolean
        Dim dwDevIndex As Integer
        Dim OutputSize As Integer

        ' The HID interface class GUID drives both the device-list query and the enumeration
        ' below.
        Call HidD_GetHidGuid(DevGuid)
        Try
            ' Only present devices that expose the HID interface are listed.
            hDevInfoSet = SetupDiGetClassDevsA(DevGuid, 0, 0, DIGCF_DEVICEINTERFACE Or DIGCF_PRESENT)

            If hDevInfoSet = INVALID_HANDLE_VALUE Then
                Exit Function
            End If

            DeviceInterfaceData.cbSize = 0
            DeviceInterfaceData.InterfaceClassGuid = DevGuid
            DeviceInterfaceData.Flags = 0
            DeviceInterfaceData.Reserved = 0
            DeviceInterfaceData.cbSize = Len(DeviceInterfaceData)

            ' dwDevIndex starts at 0 and rises by one per interface; the loop ends when
            ' enumeration returns False after the last interface.
            Do While SetupDiEnumDeviceInterfaces(hDevInfoSet, 0, DevGuid, dwDevIndex, DeviceInterfaceData)
                If GetLastError = ERROR_NO_MORE_ITEMS Then
                    Exit Do
                End If
                Dim DeviceInterfaceDetailData As SP_DEVICE_INTERFACE_DETAIL_DATA
                DeviceInterfaceDetailData.cbSize = 0
                DeviceInterfaceDetailData.DevicePath = ""
                DeviceInterfaceDetailData.cbSize = 5 'for win95 get it from win98 5+249/251 for win2000/XP 6+248/250

                ' A failed detail query abandons the whole search and returns False instead of
                ' skipping that interface.
                ReturnCode = SetupDiGetDeviceInterfaceDetailA(hDevInfoSet, DeviceInterfaceData, DeviceInterfaceDetailData, 300, OutputSize, 0)

                If (ReturnCode = False) Then
                    SetupDiDestroyDeviceInfoList(hDevInfoSet)
                    Exit Function
                End If

                OutPath = New StringBuilder(DeviceInterfaceDetailData.DevicePath, 260)
                Dim hdevice As Integer
                ' Opened with zero access rights, which is enough to query attributes without
                ' claiming read or write access.
                hdevice = CreateFile(OutPath.ToString(), 0, FILE_SHARE_READ Or FILE_SHARE_WRITE, 0, OPEN_EXISTING, 0, 0)
                If (-1 <> hdevice) Then
                    ReturnCode = HidD_GetAttributes(hdevice, Attributes)
                    If (True = ReturnCode) Then
                        ' Only devices with both the key's vendor ID and product ID count toward
                        ' pos.
                        If (Attributes.ProductID = PID) And (Attributes.VendorID = VID) Then
                            ' Example: with pos 1 and count 0, the first matching key raises count
                            ' to 1 and the second returns True.
                            If (pos = count) Then
                                SetupDiDestroyDeviceInfoList(hDevInfoSet)
                                CloseHandle(hdevice)
                                Return True
                            Else
                                count += 1
                            End If
                        End If
                    End If
                    ' The probe handle is closed for every device opened; OpenMydivece reopens the
                    ' chosen path with read and write access later.
                    CloseHandle(hdevice)
                End If
                dwDevIndex += 1
            Loop

            ' Reached when enumeration finishes without a hit; the function then returns its
            ' default False.
            SetupDiDestroyDeviceInfoList(hDevInfoSet)
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Returns 0 and the path of the matching key numbered start (0 for the first), or -92 when
    ''' there is no such key; OutPath is left unchanged on failure.
    ''' </summary>
    Private Function NT_FindPort(ByVal start As Short, ByRef OutPath As String) As Integer
        'find first my device after #start
        Dim ret As Boolean
        Dim count As Short
        Dim sb As New StringBuilder("", 260)
        ret = isfindmydevice(start, count, sb)
        If (ret = False) Then
            NT_FindPort = -92
        Else
            OutPath = sb.ToString()
            NT_FindPort = 0
        End If
    End Function
    ''' <summary>
    ''' Looks for a key that answers a challenge. For each candidate position from start, it writes
    ''' in_data through NT_Write, reads the value back with ReadDword, and accepts the first device
    ''' whose answer equals verf_data. Write or read errors are returned at once, and running out of
    ''' devices gives -92.
    ''' </summary>
    Private Function NT_FindPort_2(ByVal start As Short, ByVal in_data As Integer, ByVal verf_data As Integer, ByRef OutPath As String) As Integer
        'find one device after #start, and read
        Dim ret As Boolean
        Dim count, i As Short
        Dim rtn As Short
        Dim ReadData As Integer
        Dim sb As New StringBuilder("", 260)


        For i = start To 256
            count = 0
            ret = isfindmydevice(i, count, sb)
            If (ret = False) Then
                NT_FindPort_2 = -92
                Exit Function
            End If
            rtn = WriteDword(in_data, sb.ToString()) ' write again
            If (0 <> rtn) Then
                NT_FindPort_2 = rtn
                Exit Function
            End If
            rtn = ReadDword(ReadData, sb.ToString()) ' read middle
            If (0 <> rtn) Then
                NT_FindPort_2 = rtn
                Exit Function
            End If
            ' Only a device whose reply equals verf_data sets OutPath.
            If (ReadData = verf_data) Then
                OutPath = sb.ToString()
                NT_FindPort_2 = 0
                Exit Function
            End If
        Next i

        NT_FindPort_2 = -92 'error
        Exit Function

    End Function
    ''' <summary>
    ''' Returns 0 with hUsbDevice open for read and write, or -92. Callers test the result with If,
    ''' where any non-zero value counts as failure, and must close hUsbDevice with CloseHandle after
    ''' success.
    ''' </summary>
    Private Function OpenMydivece(ByRef hUsbDevice As Integer, ByVal Path As String) As Integer
        'open a device with path if path is not blank else open the first one
        Dim sb As StringBuilder
        Dim ret As Boolean
        Dim count As Short
        ' An empty path picks the first matching key, as found by isfindmydevice with pos 0.
        If (Len(Path) < 1) Then
            sb = New StringBuilder("", 260)
            ret = isfindmydevice(0, count, sb)
            If (ret = False) Then
                OpenMydivece = -92
                Exit Function
            End If
            hUsbDevice = CreateFile(sb.ToString(), GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, 0, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)
            If (hUsbDevice = INVALID_HANDLE_VALUE) Then
                OpenMydivece = -92
                Exit Function
            End If
        Else
            hUsbDevice = CreateFile(Path, GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, 0, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)
            If (hUsbDevice = INVALID_HANDLE_VALUE) Then
                OpenMydivece = -92
                Exit Function
            End If
        End If
        OpenMydivece = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Reads four bytes from the key without sending a command first: bytes 0 to 3 of the feature
    ''' report become ele1 to ele4. Returns -92 if the device cannot be opened and -93 if the read
    ''' fails; in both cases the outputs are left unchanged.
    ''' </summary>
    Private Function NT_Read(ByRef ele1 As Byte, ByRef ele2 As Byte, ByRef ele3 As Byte, ByRef ele4 As Byte, ByVal Path As String) As Integer
        Dim hDevice As Integer
        Dim MyBuffer(25) As Byte
        ' 读软加密狗中的数据
        If (OpenMydivece(hDevice, Path)) Then
            NT_Read = -92
            Exit Function
        End If

        If (GetFeature(hDevice, MyBuffer, 5) = False) Then
            Call CloseHandle(hDevice)
            NT_Read = -93
            Exit Function
        End If

        Call CloseHandle(hDevice)

        ele1 = MyBuffer(0)
        ele2 = MyBuffer(1)
        ele3 = MyBuffer(2)
        ele4 = MyBuffer(3)

        NT_Read = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Sends command 3 followed by the four bytes. Success is judged only by the feature write; no
    ''' reply is read.
    ''' </summary>
    Private Function NT_Write(ByVal ele1 As Byte, ByVal ele2 As Byte, ByVal ele3 As Byte, ByVal ele4 As Byte, ByVal Path As String) As Integer
        Dim hDevice As Integer
        Dim MyBuffer(25) As Byte
        '向软加密狗中写入数据
        If (OpenMydivece(hDevice, Path)) Then
            NT_Write = -92
            Exit Function
        End If


        MyBuffer(1) = &H3
        MyBuffer(2) = ele1
        MyBuffer(3) = ele2
        MyBuffer(4) = ele3
        MyBuffer(5) = ele4


        If (SetFeature(hDevice, MyBuffer, 5) = False) Then
            Call CloseHandle(hDevice)
            NT_Write = -93
            Exit Function
        End If

        Call CloseHandle(hDevice)
        NT_Write = 0
        Exit Function

    End Function
    ''' <summary>
    ''' Same as NT_Write but with command 4; sWrite_2 and sWrite_2Ex reach it through WriteDword_2.
    ''' </summary>
    Private Function NT_Write_2(ByVal ele1 As Byte, ByVal ele2 As Byte, ByVal ele3 As Byte, ByVal ele4 As Byte, ByVal Path As String) As Integer
        Dim hDevice As Integer
        Dim MyBuffer(25) As Byte
        '向软加密狗中写入数据
        If (OpenMydivece(hDevice, Path)) Then
            NT_Write_2 = -92
            Exit Function
        End If


        MyBuffer(1) = &H4
        MyBuffer(2) = ele1
        MyBuffer(3) = ele2
        MyBuffer(4) = ele3
        MyBuffer(5) = ele4


        If (SetFeature(hDevice, MyBuffer, 5) = False) Then
            Call CloseHandle(hDevice)
            NT_Write_2 = -93
            Exit Function
        End If

        Call CloseHandle(hDevice)
        NT_Write_2 = 0
        Exit Function

    End Function
    ''' <summary>
    ''' Sends command 1 and reads one byte back as Version, widened to Short, so Version ranges from
    ''' 0 to 255.
    ''' </summary>
    Private Function GetIDVersion(ByRef Version As Short, ByVal Path As String) As Integer
        Dim MyBufferout(25) As Byte
        Dim MyBufferin(25) As Byte
        Dim hDevice As Integer
        ' 向软加密狗中写入数据
        If (OpenMydivece(hDevice, Path)) Then
            GetIDVersion = -92
            Exit Function
        End If

        MyBufferout(1) = &H1

        If (SetFeature(hDevice, MyBufferout, 1) = False) Then
            CloseHandle(hDevice)
            GetIDVersion = -93
            Exit Function
        End If

        ' 从软加密狗中读取出数据
        If (GetFeature(hDevice, MyBufferin, 1) = False) Then
            Call CloseHandle(hDevice)
            GetIDVersion = -93
            Exit Function
        End If

        Call CloseHandle(hDevice)

        Version = MyBufferin(0)
        GetIDVersion = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Sends command 2 and reads eight bytes, which are packed into two IDs with the first byte
    ''' most significant.
    ''' </summary>
    Private Function NT_GetID(ByRef ID_1 As Integer, ByRef ID_2 As Integer, ByVal Path As String) As Integer
        Dim MyBufferout(25) As Byte
        Dim MyBufferin(25) As Byte
        Dim hDevice As Integer
        Dim ByteArray(8) As Integer
        ' 向软加密狗中写入数据
        If (OpenMydivece(hDevice, Path)) Then
            NT_GetID = -92
            Exit Function
        End If

        MyBufferout(1) = &H2

        If (SetFeature(hDevice, MyBufferout, 1) = False) Then
            Call CloseHandle(hDevice)
            NT_GetID = -93
            Exit Function
        End If

        ' 从软加密狗中读取出数据
        If (GetFeature(hDevice, MyBufferin, 8) = False) Then
            Call CloseHandle(hDevice)
            NT_GetID = -93
            Exit Function
        End If

        Call CloseHandle(hDevice)

        ByteArray(0) = MyBufferin(0)
        ByteArray(1) = MyBufferin(1)
        ByteArray(2) = MyBufferin(2)
        ByteArray(3) = MyBufferin(3)
        ByteArray(4) = MyBufferin(4)
        ByteArray(5) = MyBufferin(5)
        ByteArray(6) = MyBufferin(6)
        ByteArray(7) = MyBufferin(7)

        ' Bytes &H12 &H34 &H56 &H78 give ID_1 = &H12345678; a first byte of &H80 or more makes the
        ' Integer negative.
        ID_1 = ByteArray(3) Or ByteArray(2) << 8 Or ByteArray(1) << 16 Or ByteArray(0) << 24
        ID_2 = ByteArray(7) Or ByteArray(6) << 8 Or ByteArray(5) << 16 Or ByteArray(4) << 24

        NT_GetID = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Reads nlen (at most 16) bytes of key memory starting at address, authorised by the 8-byte
    ''' password, and stores them in OutData from index pos. Range errors return -81, -87 or -88
    ''' before the device is touched. -92, -93 and -94 report open, send and receive failures, and
    ''' -83 a non-zero status byte from the key.
    ''' </summary>
    Private Function Y_Read(ByRef OutData() As Byte, ByVal address As Short, ByVal nlen As Short, ByRef password() As Byte, ByVal Path As String, ByVal pos As Short) As Integer

        Dim Myh As Short
        Dim Mylow As Short
        Dim i As Short

        Dim hDevice As Integer
        Dim MyBufferout(25) As Byte
        Dim MyBufferin(25) As Byte

        ' 检查地址的有效性

        ' 检查读取数据是否超过地址空间
        If (address > MAX_LEN) Or (address < 0) Then
            Y_Read = -81
            Exit Function
        End If

        ' 检查读取的数据长度？？
        If (nlen > 16) Then
            Y_Read = -87
            Exit Function
        End If
        ' 检查读取数据是否超过地址空间
        If ((nlen + address - 1) > MAX_LEN) Then
            Y_Read = -88
            Exit Function
        End If

        ' 计算页面
        Myh = CType((address >> 8) * 2, Short)
        Mylow = CType(address And CType(255, Short), Short)

        If (OpenMydivece(hDevice, Path)) Then
            Y_Read = -92
            Exit Function
        End If

        ' Command 18, followed by page, low byte and length, with the password at indexes 5 to 12.
        MyBufferout(1) = 18
        MyBufferout(2) = CType(Myh, Byte)
        MyBufferout(3) = CType(Mylow, Byte)
        MyBufferout(4) = CType(nlen, Byte)
        For i = 0 To 7
            MyBufferout(5 + i) = password(i)
        Next

        If (0 = SetFeature(hDevice, MyBufferout, 13)) Then
            Call CloseHandle(hDevice)
            Y_Read = -93
            Exit Function
        End If

        ' The reply holds a status byte at index 0 and the data after it, hence nlen + 1 bytes.
        If GetFeature(hDevice, MyBufferin, nlen + 1) = False Then
            Call CloseHandle(hDevice)
            Y_Read = -94
            Exit Function
        End If

        Call CloseHandle(hDevice)

        ' OutData is written only after a zero status; any other status leaves it untouched.
        If (MyBufferin(0) <> 0) Then
            Y_Read = -83
            Exit Function
        End If

        ' OutData must have at least pos + nlen elements.
        For i = 0 To nlen - 1
            OutData(CType(i + pos, Short)) = MyBufferin(i + 1)
        Next

        Y_Read = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Writes up to 8 bytes from indata(pos..) to key memory at address using command &amp;H13 and
    ''' the 8-byte password. It then reads a 2-byte reply whose first byte must be 0, or -82 is
    ''' returned. The range check lets the last byte reach 512, above MAX_LEN, which the password
    ''' setters rely on.
    ''' </summary>
    Private Function Y_Write(ByRef indata() As Byte, ByVal address As Short, ByVal nlen As Short, ByRef password() As Byte, ByVal Path As String, ByVal pos As Short) As Integer
        Dim Myh As Short
        Dim Mylow As Short
        Dim i As Short

        Dim hDevice As Integer
        Dim MyBufferout(25) As Byte
        Dim MyBufferin(25) As Byte

        ' 写驱动最大长度8
        If (nlen > 8) Then
            Y_Write = -87
            Exit Function
        End If

        ' 检查写入数据是否超过地址空间
        If ((address + nlen - 1) > 512) Or (address < 0) Then
            Y_Write = -81
            Exit Function
        End If

        ' 计算页面
        Myh = CType((address >> 8) * 2, Short)
        Mylow = CType(address And CType(255, Short), Short)

        If (OpenMydivece(hDevice, Path)) Then
            Y_Write = -92
            Exit Function
        End If

        MyBufferout(1) = &H13
        MyBufferout(2) = CType(Myh, Byte)
        MyBufferout(3) = CType(Mylow, Byte)
        MyBufferout(4) = CType(nlen, Byte)
        For i = 0 To 7
            MyBufferout(5 + i) = password(i)
        Next
        ' The data follows the password at index 13, so SetFeature is told to copy 13 + nlen
        ' bytes.
        For i = 0 To nlen - 1
            MyBufferout(13 + i) = indata(i + pos)
        Next

        If (0 = SetFeature(hDevice, MyBufferout, CType(13 + nlen, Short))) Then
            Call CloseHandle(hDevice)
            Y_Write = -93
            Exit Function
        End If

        If (0 = GetFeature(hDevice, MyBufferin, 2)) Then
            Call CloseHandle(hDevice)
            Y_Write = -94
            Exit Function
        End If

        Call CloseHandle(hDevice)

        If (MyBufferin(0) <> 0) Then
            Y_Write = -82
            Exit Function

        End If

        Y_Write = 0
        Exit Function

    End Function
    ''' <summary>
    ''' Has the key transform one 8-byte block: command 8 carries InBuf(pos..pos+7), and reply bytes
    ''' 0 to 7 are copied to outbuf(pos..pos+7). The ninth reply byte must be &amp;H55, or -20 is
    ''' returned; outbuf has already been overwritten by then.
    ''' </summary>
    Private Function NT_Cal(ByRef InBuf() As Byte, ByRef outbuf() As Byte, ByVal Path As String, ByVal pos As Short) As Integer
        Dim hDevice As Integer
        Dim MyBufferout(25) As Byte
        Dim MyBufferin(25) As Byte
        Dim i As Short
        ' 向软加密狗中写入数据
        If (OpenMydivece(hDevice, Path)) Then
            NT_Cal = -92
            Exit Function
        End If

        MyBufferout(1) = &H8

        For i = 2 To 9
            MyBufferout(i) = InBuf(i - 2 + pos)
        Next

        If (SetFeature(hDevice, MyBufferout, 9) = False) Then
            Call CloseHandle(hDevice)
            NT_Cal = -93
            Exit Function
        End If

        If (GetFeature(hDevice, MyBufferin, 9) = False) Then
            Call CloseHandle(hDevice)
            NT_Cal = -93
            Exit Function
        End If

        Call CloseHandle(hDevice)

        For i = 0 To 7
            outbuf(CType(i + pos, Short)) = MyBufferin(i)
        Next

        If (MyBufferin(8) <> &H55) Then
            NT_Cal = -20
            Exit Function
        End If

        NT_Cal = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Sends command 9 with the IsHi selector and eight bytes from indata(pos..). A reply whose
    ''' first byte is not 0 gives -82. SetCal_2 calls this twice to load 16 bytes.
    ''' </summary>
    Private Function NT_SetCal_2(ByRef indata() As Byte, ByVal IsHi As Byte, ByVal Path As String, ByVal pos As Short) As Integer
        Dim hDevice As Integer
        Dim MyBufferout(30) As Byte
        Dim MyBufferin(25) As Byte
        Dim i As Short
        ' 向软加密狗中写入数据
        If (OpenMydivece(hDevice, Path)) Then
            NT_SetCal_2 = -92
            Exit Function
        End If

        MyBufferout(1) = &H9
        MyBufferout(2) = IsHi

        For i = 0 To 7
            MyBufferout(3 + i) = indata(i + pos)
        Next

        If (SetFeature(hDevice, MyBufferout, 11) = False) Then
            Call CloseHandle(hDevice)
            NT_SetCal_2 = -93
            Exit Function
        End If

        If (GetFeature(hDevice, MyBufferin, 2) = False) Then
            Call CloseHandle(hDevice)
            NT_SetCal_2 = -94
            Exit Function
        End If

        Call CloseHandle(hDevice)

        If (MyBufferin(0) <> 0) Then
            NT_SetCal_2 = -82
            Exit Function
        End If

        NT_SetCal_2 = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Packs NT_Read's four bytes with ele1 lowest, so &amp;H78 &amp;H56 &amp;H34 &amp;H12 give
    ''' &amp;H12345678, the reverse of NT_GetID's byte order. On a failed read the bytes stay 0, so
    ''' out_data becomes 0 and the error code is returned.
    ''' </summary>
    Private Function ReadDword(ByRef out_data As Integer, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim iByte1, iByte2, iByte3, iByte4 As Byte
        Dim i1, i2, i3, i4 As Integer
        ret = NT_Read(iByte1, iByte2, iByte3, iByte4, Path)
        i1 = iByte1
        i2 = iByte2
        i3 = iByte3
        i4 = iByte4
        out_data = i1 Or i2 << 8 Or i3 << 16 Or i4 << 24

        ReadDword = ret
    End Function
    ''' <summary>
    ''' Splits in_data lowest byte first, the order ReadDword reassembles, and sends it with
    ''' NT_Write; &amp;H12345678 goes out as &amp;H78, &amp;H56, &amp;H34, &amp;H12.
    ''' </summary>
    Private Function WriteDword(ByVal in_data As Integer, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim iByte1, iByte2, iByte3, iByte4 As Byte
        iByte1 = CType(in_data And 255, Byte)
        ' Shift binds tighter than And here, so each line is (in_data >> n) And 255; the mask
        ' keeps one byte even when a negative value shifts in sign bits.
        iByte2 = CType(in_data >> 8 And 255, Byte)
        iByte3 = CType(in_data >> 16 And 255, Byte)
        iByte4 = CType(in_data >> 24 And 255, Byte)
        ret = NT_Write(iByte1, iByte2, iByte3, iByte4, Path)
        WriteDword = ret
    End Function
    ''' <summary>
    ''' Same byte split as WriteDword, but sent with NT_Write_2 (command 4).
    ''' </summary>
    Private Function WriteDword_2(ByVal in_data As Integer, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim iByte1, iByte2, iByte3, iByte4 As Byte
        iByte1 = CType(in_data And 255, Byte)
        iByte2 = CType(in_data >> 8 And 255, Byte)
        iByte3 = CType(in_data >> 16 And 255, Byte)
        iByte4 = CType(in_data >> 24 And 255, Byte)
        ret = NT_Write_2(iByte1, iByte2, iByte3, iByte4, Path)
        WriteDword_2 = ret
    End Function

    'API functions for soft key
    Public Function NT_GetIDVersion(ByRef Version As Short, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        ' CreateSemaphore opens the existing semaphore when another caller has already created it
        ' under this name, so all callers share one count of 1.
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = GetIDVersion(Version, Path)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        Return ret
    End Function
    ''' <summary>
    ''' Returns the two 32-bit key IDs from NT_GetID while holding the semaphore.
    ''' </summary>
    Public Function GetID(ByRef ID_1 As Integer, ByRef ID_2 As Integer, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = NT_GetID(ID_1, ID_2, Path)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Reads the key's 32-bit value through ReadDword while holding the semaphore.
    ''' </summary>
    Public Function sRead(ByRef in_data As Integer, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = ReadDword(in_data, Path)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        sRead = ret
    End Function
    ''' <summary>
    ''' Sends a 32-bit value with command 3 through WriteDword while holding the semaphore.
    ''' </summary>
    Public Function sWrite(ByVal out_data As Integer, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = WriteDword(out_data, Path)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        sWrite = ret
    End Function
    ''' <summary>
    ''' Writes nlen bytes from indata to key memory at address, with the password given as two hex
    ''' strings. The range check runs before the semaphore is taken. The data then goes out in
    ''' Y_Write pieces of at most 8 bytes; the first error stops the writing, and its code is
    ''' returned after the semaphore is released.
    ''' </summary>
    Public Function YWriteEx(ByRef indata() As Byte, ByVal address As Short, ByVal nlen As Short, ByVal HKey As String, ByVal LKey As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim MyPassword(8) As Byte
        Dim i, GLen As Short
        Dim IStart, Mlen As Short
        Dim hSemaphore As Integer

        ' 检查写入数据是否超过地址空间
        If (((address + nlen - 1) > MAX_LEN) Or (address < 0)) Then '
            YWriteEx = -81
            Exit Function
        End If
        '如果加密锥的容量为 496 字节，如下地址空间设定为[0 - 495]

        'change the 16 hex string key to unsigle long buffer
        myconvert(HKey, LKey, MyPassword) '

        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        '前面的16 字节一次写入
        IStart = address Mod 16 'start pos
        Mlen = 16 - IStart 'length of First one
        If (Mlen > nlen) Then Mlen = nlen

        If (Mlen > 0) Then
            ' GLen is the number of whole 8-byte writes minus one. With Mlen below 8 it is -1, the
            ' loop does not run and i stays 0, so the remainder test writes all Mlen bytes.
            GLen = Mlen \ 8 - 1
            For i = 0 To GLen 'do front
                ret = Y_Write(indata, CType(address + i * 8, Short), 8, MyPassword, Path, CType(8 * i, Short))
                If (ret <> 0) Then
                    Call ReleaseSemaphore(hSemaphore, 1, 0)
                    Call CloseHandle(hSemaphore)
                    YWriteEx = ret
                    Exit Function
                End If
            Next
            ' After the loop, i equals GLen + 1, so 8 * i bytes are already written and the
            ' remainder starts there.
            If (Mlen - 8 * i > 0) Then 'front write the remain ones
                ret = Y_Write(indata, CType(address + i * 8, Short), CType(Mlen - i * 8, Short), MyPassword, Path, CType(8 * i, Short))
                If (ret <> 0) Then
                    Call ReleaseSemaphore(hSemaphore, 1, 0)
                    Call CloseHandle(hSemaphore)
                    YWriteEx = ret
                    Exit Function
                End If
            End If
        End If
        'do rear ones
        nlen = (nlen - Mlen)
        ' The rest starts at a multiple of 16. Continuing the example, 14 bytes remain at address
        ' 16: 8 bytes from indata(6), then 6 bytes at address 24 from indata(14).
        address = (address + Mlen)

        If (nlen > 0) Then
            GLen = nlen \ 8 - 1
            For i = 0 To GLen 'FRONT
                ret = Y_Write(indata, CType(address + i * 8, Short), 8, MyPassword, Path, CType(Mlen + 8 * i, Short))
                If (ret <> 0) Then
                    Call ReleaseSemaphore(hSemaphore, 1, 0)
                    Call CloseHandle(hSemaphore)
                    YWriteEx = ret
                    Exit Function
                End If
            Next
            If (nlen - 8 * i > 0) Then 'front write the remain ones
                ret = Y_Write(indata, CType(address + i * 8, Short), CType(nlen - i * 8, Short), MyPassword, Path, CType(Mlen + 8 * i, Short))
                If (ret <> 0) Then
                    Call ReleaseSemaphore(hSemaphore, 1, 0)
                    Call CloseHandle(hSemaphore)
                    YWriteEx = ret
                    Exit Function
                End If
            End If
        End If


        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        ' ret holds the last Y_Write result, or 0 when nlen is 0 and nothing was written.
        YWriteEx = ret
    End Function
    ''' <summary>
    ''' Reads nlen bytes from address into OutData in 16-byte Y_Read calls plus one shorter final
    ''' call; OutData must already hold nlen elements. Example: address 0 and nlen 40 read 0-15,
    ''' then 16-31, then 8 bytes at 32 into OutData(32).
    ''' </summary>
    Public Function YReadEx(ByRef OutData() As Byte, ByVal address As Short, ByVal nlen As Short, ByVal HKey As String, ByVal LKey As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim MyPassword(8) As Byte
        Dim i As Short
        Dim hSemaphore As Integer

        ' 检查写入数据是否超过地址空间
        If (((address + nlen - 1) > MAX_LEN) Or (address < 0)) Then '
            YReadEx = -81
            Exit Function
        End If
        '如果加密锥的容量为 496 字节，如下地址空间设定为[0 - 495]


        'change the 16 hex string key to byte buffer
        myconvert(HKey, LKey, MyPassword)

        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ' When nlen is under 16 the loop is skipped, i stays 0, and the remainder call reads
        ' everything.
        For i = 0 To (nlen \ 16 - 1)
            ret = Y_Read(OutData, CType(address + i * 16, Short), 16, MyPassword, Path, CType(i * 16, Short))
            If (ret <> 0) Then
                Call ReleaseSemaphore(hSemaphore, 1, 0)
                Call CloseHandle(hSemaphore)
                YReadEx = ret
                Exit Function
            End If
        Next

        If ((nlen - 16 * i) > 0) Then
            ret = Y_Read(OutData, CType(address + i * 16, Short), CType(nlen - 16 * i, Short), MyPassword, Path, CType(16 * i, Short))
            If (ret <> 0) Then
                Call ReleaseSemaphore(hSemaphore, 1, 0)
                Call CloseHandle(hSemaphore)
                YReadEx = ret
                Exit Function
            End If
        End If

        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        YReadEx = ret
    End Function
    ''' <summary>
    ''' Runs NT_FindPort_2 while holding the semaphore for the whole search, so no other caller's
    ''' exchange falls between a candidate's write and its read-back.
    ''' </summary>
    Public Function FindPort_2(ByVal start As Short, ByVal in_data As Integer, ByVal verf_data As Integer, ByRef OutPath As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = NT_FindPort_2(start, in_data, verf_data, OutPath)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        Return ret
    End Function
    ''' <summary>
    ''' Runs NT_FindPort while holding the semaphore; start 0 gives the first key's path.
    ''' </summary>
    Public Function FindPort(ByVal start As Short, ByRef OutPath As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = NT_FindPort(start, OutPath)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        Return ret
    End Function
    ''' <summary>
    ''' Same as sWrite, but the value goes out with command 4 through WriteDword_2.
    ''' </summary>
    Public Function sWrite_2(ByVal out_data As Integer, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = WriteDword_2(out_data, Path)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        sWrite_2 = ret
    End Function
    ''' <summary>
    ''' Pads on the left to 8 characters, so "1234" becomes "00001234"; strings of 8 or more
    ''' characters come back unchanged.
    ''' </summary>
    Private Function AddZero(ByVal InKey As String) As String
        'make a char string to 8 in length by add '0' on the left side
        Dim mlen, i As Short
        mlen = Len(InKey)
        For i = mlen To 7
            InKey = "0" + InKey
        Next
        AddZero = InKey
    End Function
    ''' <summary>
    ''' Turns HKey and LKey into the 8-byte password the key commands carry: HKey fills bytes 0 to 3
    ''' and LKey bytes 4 to 7, each read as hex pairs from the left. HKey "1234" pads to "00001234"
    ''' and gives 00 00 12 34; characters past the eighth are ignored. out_data needs at least 8
    ''' elements.
    ''' </summary>
    Private Sub myconvert(ByVal HKey As String, ByVal LKey As String, ByRef out_data() As Byte)
        'convert two chars string to two long buffer, then byte array for soft key password
        Dim i As Short
        HKey = AddZero(HKey) ' make key 8 bytes' in length
        LKey = AddZero(LKey)
        For i = 0 To 3
            out_data(i) = CType(HexToInt(Mid(HKey, 1 + i * 2, 2)), Byte)
        Next
        For i = 0 To 3
            out_data(i + 4) = CType(HexToInt(Mid(LKey, 1 + i * 2, 2)), Byte)
        Next
    End Sub
    ''' <summary>
    ''' Reads one byte at address (0 to MAX_LEN) with the password from HKey and LKey. An address
    ''' out of range returns -81 before the semaphore is taken.
    ''' </summary>
    Public Function YRead(ByRef indata As Byte, ByVal address As Integer, ByVal HKey As String, ByVal LKey As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim MyPassword(8) As Byte
        Dim hSemaphore As Integer

        If ((address > MAX_LEN) Or (address < 0)) Then ' 检查写入数据是否超过地址空间
            YRead = -81
            Exit Function
        End If
        '如果加密锥的容量为 496 字节，如下地址空间设定为[0 - 495]

        'change the 16 hex string key to unsigle long buffer
        myconvert(HKey, LKey, MyPassword) '
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = sub_YRead(indata, CType(address, Short), MyPassword, Path)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        YRead = ret
    End Function
    ''' <summary>
    ''' Single-byte read with command &amp;H10. Addresses above 255 switch the header from &amp;H80
    ''' to &amp;HA0 and have 256 subtracted, so address 300 is sent as header &amp;HA0 with offset
    ''' 44. The reply must start with &amp;H53, or -83 is returned; the data byte is at index 1.
    ''' </summary>
    Private Function sub_YRead(ByRef OutData As Byte, ByVal address As Short, ByRef password() As Byte, ByVal Path As String) As Integer
        Dim Myh As Byte
        Dim i As Short
        Dim hDevice As Integer
        Dim MyBufferout(25) As Byte
        Dim MyBufferin(25) As Byte

        If ((address > MAX_LEN) Or (address < 0)) Then '
            sub_YRead = -81
            Exit Function
        End If

        Myh = CByte(&H80) 'YF_PREAD_HEAD
        If (address > 255) Then
            Myh = CByte(&HA0) 'YF_PREAD_HEAD_P2
            address = address - 256
        End If


        If (OpenMydivece(hDevice, Path)) Then
            sub_YRead = -92
            Exit Function
        End If

        MyBufferout(1) = &H10 'YF_READ
        MyBufferout(2) = Myh
        ' The offset byte is sent at both index 3 and index 4.
        MyBufferout(3) = CType(address, Byte)
        MyBufferout(4) = CType(address, Byte)
        For i = 0 To 7
            MyBufferout(5 + i) = password(i)
        Next

        If (SetFeature(hDevice, MyBufferout, 13) = False) Then
            Call CloseHandle(hDevice)
            sub_YRead = -93
            Exit Function
        End If

        If (GetFeature(hDevice, MyBufferin, 2) = False) Then
            Call CloseHandle(hDevice)
            sub_YRead = -94
            Exit Function
        End If

        Call CloseHandle(hDevice)

        If (MyBufferin(0) <> &H53) Then
            sub_YRead = -83
            Exit Function
        End If

        OutData = MyBufferin(1)

        sub_YRead = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Writes one byte at address (0 to MAX_LEN) via sub_YWrite while holding the semaphore; an
    ''' out-of-range address returns -81 without touching the device.
    ''' </summary>
    Public Function YWrite(ByVal indata As Byte, ByVal address As Integer, ByVal HKey As String, ByVal LKey As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim MyPassword(8) As Byte
        Dim hSemaphore As Integer

        If ((address > MAX_LEN) Or (address < 0)) Then '  检查写入数据是否超过地址空间
            YWrite = -81
            Exit Function
        End If
        '如果加密锥的容量为 496 字节，如下地址空间设定为[0 - 495]

        'change the 16 hex string key to unsigle long buffer
        myconvert(HKey, LKey, MyPassword) '
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = sub_YWrite(indata, CType(address, Short), MyPassword, Path)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        YWrite = ret
    End Function
    ''' <summary>
    ''' Single-byte write with command &amp;H11: header &amp;H40 for addresses up to 255, and
    ''' &amp;H60 above that with 256 subtracted. Its own check allows addresses up to MAX_LEN + 16 =
    ''' 511. Success is judged by reply byte 1 being 1; otherwise -82 is returned.
    ''' </summary>
    Private Function sub_YWrite(ByVal indata As Byte, ByVal address As Short, ByRef password() As Byte, ByVal Path As String) As Integer

        Dim Myh As Byte
        Dim i As Short
        Dim hDevice As Integer
        Dim MyBufferout(25) As Byte
        Dim MyBufferin(25) As Byte

        If ((address > MAX_LEN + 16) Or (address < 0)) Then
            sub_YWrite = -81
            Exit Function
        End If  ' 检查写入数据是否超过地址空间


        Myh = CByte(&H40) 'YF_PWRITE_HEAD
        If (address > 255) Then
            Myh = CByte(&H60) 'YF_PWRITE_HEAD_P2
            address = CType(address - 256, Short)
        End If
        If (OpenMydivece(hDevice, Path)) Then
            sub_YWrite = -92
            Exit Function
        End If

        MyBufferout(1) = &H11 'YF_WRITE
        MyBufferout(2) = Myh
        MyBufferout(3) = CType(address, Byte)
        MyBufferout(4) = CType(indata, Byte)
        For i = 0 To 7
            MyBufferout(5 + i) = password(i)
        Next

        If (SetFeature(hDevice, MyBufferout, 13) = False) Then
            Call CloseHandle(hDevice)
            sub_YWrite = -93
            Exit Function
        End If

        If (GetFeature(hDevice, MyBufferin, 2) = False) Then
            Call CloseHandle(hDevice)
            sub_YWrite = -94
            Exit Function
        End If

        Call CloseHandle(hDevice)

        If (MyBufferin(1) <> 1) Then
            sub_YWrite = -82
            Exit Function
        End If


        sub_YWrite = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Stores a new 8-byte password at addresses 496 to 503 with Y_Write, authorised by the
    ''' password built from W_HKey and W_LKey. Both passwords go through myconvert, so each is given
    ''' as two strings of up to 8 hex digits.
    ''' </summary>
    Public Function SetReadPassword(ByVal W_HKey As String, ByVal W_LKey As String, ByVal new_HKey As String, ByVal new_LKey As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim MyPassword1(8) As Byte
        Dim MyPassword2(8) As Byte
        Dim address As Short
        Dim hSemaphore As Integer
        'change the 16 hex string key to unsigle long buffer 
        myconvert(W_HKey, W_LKey, MyPassword1) '
        myconvert(new_HKey, new_LKey, MyPassword2) '
        address = 496 '设读口令
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = Y_Write(MyPassword2, address, 8, MyPassword1, Path, 0)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        SetReadPassword = ret
    End Function
    ''' <summary>
    ''' Same as SetReadPassword, but writes the new password at 504 to 511, the last 8 addresses
    ''' Y_Write's range check allows.
    ''' </summary>
    Public Function SetWritePassword(ByVal W_HKey As String, ByVal W_LKey As String, ByVal new_HKey As String, ByVal new_LKey As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim MyPassword1(8) As Byte
        Dim MyPassword2(8) As Byte
        Dim address As Short
        Dim hSemaphore As Integer
        'change the 16 hex string key to unsigle long buffer
        myconvert(W_HKey, W_LKey, MyPassword1) '
        myconvert(new_HKey, new_LKey, MyPassword2) '
        address = 504 '设写口令
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = Y_Write(MyPassword2, address, 8, MyPassword1, Path, 0)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        SetWritePassword = ret
    End Function
    ''' <summary>
    ''' Writes the ANSI bytes of InString, without a terminator, at address, split into pieces the
    ''' same way as YWriteEx. If address plus the length exceeds MAX_LEN, -47 is returned before the
    ''' semaphore is taken; a negative address gives -81.
    ''' </summary>
    Public Function YWriteString(ByVal InString As String, ByVal address As Short, ByVal HKey As String, ByVal LKey As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim MyPassword(8) As Byte
        Dim i, GLen As Short
        Dim IStart, Mlen As Short
        Dim hSemaphore As Integer
        Dim inlen, outlen As Short
        Dim indata() As Byte

        ' 检查写入数据是否超过地址空间
        If (address < 0) Then '
            YWriteString = -81
            Exit Function
        End If

        'change the 16 hex string key to unsigle long buffer
        myconvert(HKey, LKey, MyPassword) '

        ' inlen counts ANSI bytes; indata gets inlen + 1 elements, but only inlen bytes are copied
        ' and written.
        inlen = CType(lstrlenA(InString), Short)
        ReDim indata(inlen)
        CopyStringToByte(indata(0), InString, inlen)
        outlen = (address + inlen)
        If ((outlen > MAX_LEN)) Then
            YWriteString = -47
            Exit Function
        End If

        '-----------------------------------------------------------------
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        '前面的16 字节一次写入
        IStart = address Mod 16 'start pos
        Mlen = 16 - IStart 'length of First one
        If (Mlen > inlen) Then Mlen = inlen

        If (Mlen > 0) Then
            GLen = Mlen \ 8 - 1
            For i = 0 To GLen 'do front
                ret = Y_Write(indata, CType(address + i * 8, Short), 8, MyPassword, Path, CType(8 * i, Short))
                If (ret <> 0) Then
                    Call ReleaseSemaphore(hSemaphore, 1, 0)
                    Call CloseHandle(hSemaphore)
                    YWriteString = ret
                    Exit Function
                End If
            Next
            If (Mlen - 8 * i > 0) Then 'front write the remain ones
                ret = Y_Write(indata, CType(address + i * 8, Short), CType(Mlen - i * 8, Short), MyPassword, Path, CType(8 * i, Short))
                If (ret <> 0) Then
                    Call ReleaseSemaphore(hSemaphore, 1, 0)
                    Call CloseHandle(hSemaphore)
                    YWriteString = ret
                    Exit Function
                End If
            End If
        End If
        'do rear ones
        inlen = (inlen - Mlen)
        address = (address + Mlen)

        If (inlen > 0) Then
            GLen = inlen \ 8 - 1
            For i = 0 To GLen 'FRONT
                ret = Y_Write(indata, CType(address + i * 8, Short), 8, MyPassword, Path, CType(Mlen + 8 * i, Short))
                If (ret <> 0) Then
                    Call ReleaseSemaphore(hSemaphore, 1, 0)
                    Call CloseHandle(hSemaphore)
                    YWriteString = ret
                    Exit Function
                End If
            Next
            If (inlen - 8 * i > 0) Then 'front write the remain ones
                ret = Y_Write(indata, CType(address + i * 8, Short), CType(inlen - i * 8, Short), MyPassword, Path, CType(Mlen + 8 * i, Short))
                If (ret <> 0) Then
                    Call ReleaseSemaphore(hSemaphore, 1, 0)
                    Call CloseHandle(hSemaphore)
                    YWriteString = ret
                    Exit Function
                End If
            End If
        End If

        '---------------------------------------------------------------
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        YWriteString = ret
    End Function
    ''' <summary>
    ''' Reads nlen bytes from address and returns them as text in OutString, which is set only on
    ''' success. If address plus nlen exceeds MAX_LEN the result is -47, and a negative address
    ''' gives -81. Reading works as in YReadEx, and the result code is returned as a Short.
    ''' </summary>
    Public Function YReadString(ByRef OutString As String, ByVal address As Short, ByVal nlen As Integer, ByVal HKey As String, ByVal LKey As String, ByVal Path As String) As Short
        Dim ret As Integer
        Dim MyPassword(8) As Byte
        Dim i As Short
        Dim hSemaphore As Integer
        Dim outdata() As Byte
        Dim MyBuilder As StringBuilder
        Dim Position, outlen As Short
        ' outdata gets nlen + 1 elements; Y_Read fills indexes 0 to nlen-1, and the spare last
        ' byte stays 0.
        ReDim outdata(nlen)
        'change the 16 hex strings key to byte buffer
        myconvert(HKey, LKey, MyPassword)
        ' 检查写入数据是否超过地址空间
        If ((address) < 0) Then
            YReadString = -81
            Exit Function
        End If

        outlen = address + nlen
        If (outlen > MAX_LEN) Then
            YReadString = -47
            Exit Function
        End If

        '-------------------------------------------------------

        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        For i = 0 To (nlen \ 16 - 1)
            ret = Y_Read(outdata, CType(address + i * 16, Short), 16, MyPassword, Path, CType(i * 16, Short))
            If (ret <> 0) Then
                Call ReleaseSemaphore(hSemaphore, 1, 0)
                Call CloseHandle(hSemaphore)
                YReadString = CShort(ret)
                Exit Function
            End If
        Next

        If ((nlen - 16 * i) > 0) Then
            ret = Y_Read(outdata, CType(address + i * 16, Short), CType(nlen - 16 * i, Short), MyPassword, Path, CType(16 * i, Short))
            If (ret <> 0) Then
                Call ReleaseSemaphore(hSemaphore, 1, 0)
                Call CloseHandle(hSemaphore)
                YReadString = CShort(ret)
                Exit Function
            End If
        End If
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)


        ' The builder is first filled with nlen "0" characters and then overwritten by the bytes
        ' read; the text ends at the first zero byte.
        MyBuilder = New StringBuilder("", nlen)
        For Position = 1 To nlen
            MyBuilder.Append(0)
        Next Position
        CopyByteToString(MyBuilder, outdata(0), nlen)
        OutString = MyBuilder.ToString()
        YReadString = ret
    End Function
    ''' <summary>
    ''' Loads a 16-byte key, given as 32 hex digits, with two NT_SetCal_2 calls: bytes 8 to 15 with
    ''' IsHi 0 first, then bytes 0 to 7 with IsHi 1, but only if the first call succeeded.
    ''' </summary>
    Public Function SetCal_2(ByVal Key As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim indata() As Byte
        Dim MyPassword(8) As Byte
        Dim hSemaphore As Integer


        ' HexStringToByteArray replaces this one-element array with one sized from Key; Key needs
        ' at least 32 hex digits so that indexes 0 to 15 exist.
        ReDim indata(0)
        HexStringToByteArray(Key, indata)
        'do write
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = NT_SetCal_2(indata, 0, Path, 8)
        If (ret = 0) Then
            ret = NT_SetCal_2(indata, 1, Path, 0)
        End If
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        SetCal_2 = ret
    End Function
    ''' <summary>
    ''' Transforms one 8-byte block, InBuf(0..7) into outbuf(0..7), on the key while holding the
    ''' semaphore; the &amp;H55 check is done in NT_Cal.
    ''' </summary>
    Public Function Cal(ByRef InBuf() As Byte, ByRef outbuf() As Byte, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = NT_Cal(InBuf, outbuf, Path, 0)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        Cal = ret
    End Function
    ''' <summary>
    ''' Works like StrEnc but runs each 8-byte block through the key's NT_Cal instead of EnCode,
    ''' with the same sizing, block offsets and hex output; the whole loop holds the semaphore once.
    ''' The first failing block stops the loop: later bytes stay as copied, the hex string is still
    ''' produced, and the error code is returned.
    ''' </summary>
    Public Function EncString(ByVal InString As String, ByRef OutString As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim gin(), gout() As Byte
        Dim glen As Integer
        Dim minlen As Integer
        Dim i As Integer
        Dim hSemaphore As Integer

        glen = lstrlenA(InString)
        glen = glen + 1

        If glen < 8 Then
            minlen = 8
        Else
            minlen = glen
        End If
        ReDim gin(minlen)
        ReDim gout(minlen)
        CopyStringToByte(gin(0), InString, glen)
        gin.CopyTo(gout, 0)

        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        For i = 0 To minlen - 8 Step 8
            ' NT_Cal reads and writes at the same offset i, so each block of gout is replaced in
            ' place while gin keeps the original bytes.
            ret = NT_Cal(gin, gout, Path, CType(i, Short))
            If (ret <> 0) Then
                Exit For
            End If
        Next
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)

        OutString = ""
        For i = 0 To minlen - 1
            OutString = OutString & gout(i).ToString("X2")
        Next i
        EncString = ret
    End Function
    ''' <summary>
    ''' Writes a value with command 3 and, only if that succeeds, reads the key's value back. Both
    ''' steps run inside one semaphore hold, so no other caller's exchange falls between them.
    ''' </summary>
    Public Function sWriteEx(ByVal in_data As Integer, ByRef out_data As Integer, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = WriteDword(in_data, Path)
        If (ret = 0) Then
            ret = ReadDword(out_data, Path)
        End If
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        Return ret
    End Function
    ''' <summary>
    ''' Same as sWriteEx, but the write uses command 4.
    ''' </summary>
    Public Function sWrite_2Ex(ByVal in_data As Integer, ByRef out_data As Integer, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = WriteDword_2(in_data, Path)
        If (ret = 0) Then
            ret = ReadDword(out_data, Path)
        End If
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        Return ret
    End Function
    ''' <summary>
    ''' Runs NT_ReSet while holding the semaphore.
    ''' </summary>
    Public Function ReSet(ByVal Path As String) As Integer
        Dim ret As Integer
        Dim hSemaphore As Integer
        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = NT_ReSet(Path)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        Return ret
    End Function
    ''' <summary>
    ''' Sends command &amp;H20 and expects a zero status byte in reply; any other status returns
    ''' -82.
    ''' </summary>
    Private Function NT_ReSet(ByVal Path As String) As Integer
        Dim hDevice As Integer
        Dim ret As Integer
        Dim MyBufferout(25) As Byte
        Dim MyBufferin(25) As Byte
        ' 向软加密狗中写入数据
        If (OpenMydivece(hDevice, Path)) Then
            NT_ReSet = -92
            Exit Function
        End If

        MyBufferout(1) = &H20
        ' SetFeature's Boolean is stored in an Integer, where True becomes -1 and False becomes 0,
        ' so ret = 0 means the transfer failed; the same holds for GetFeature below.
        ret = SetFeature(hDevice, MyBufferout, 2)
        If (ret = 0) Then
            CloseHandle(hDevice)
            NT_ReSet = -93
            Exit Function
        End If

        ret = GetFeature(hDevice, MyBufferin, 2)
        If (ret = 0) Then
            CloseHandle(hDevice)
            NT_ReSet = -93
            Exit Function
        End If
        CloseHandle(hDevice)
        If (MyBufferin(0) <> 0) Then
            NT_ReSet = -82
            Exit Function
        End If
        NT_ReSet = 0
        Exit Function
    End Function
    ''' <summary>
    ''' Sends command 6 with two zero bytes, the length, the 8-byte password and up to 8 data bytes
    ''' from indata(0..), then expects a zero status byte, returning -82 otherwise.
    ''' </summary>
    Private Function y_setcal(ByRef indata() As Byte, ByVal address As Short, ByVal nlen As Short, ByRef password() As Byte, ByVal Path As String) As Integer
        Dim i As Short
        Dim hDevice As Integer
        Dim MyBufferout(25) As Byte
        Dim MyBufferin(25) As Byte
        ' 写驱动最大长度8

        ' 检查写入数据是否超过设置串口最大长度
        If (nlen > 8) Then
            y_setcal = -87
            Exit Function
        End If

        ' 向软加密狗中写入数据
        If (OpenMydivece(hDevice, Path)) Then
            y_setcal = -92
            Exit Function
        End If

        MyBufferout(1) = &H6
        MyBufferout(2) = &H0
        MyBufferout(3) = &H0
        MyBufferout(4) = CType(nlen, Byte)
        For i = 0 To 7
            MyBufferout(5 + i) = password(i)
        Next

        For i = 0 To nlen - 1
            MyBufferout(13 + i) = indata(i)
        Next

        If (SetFeature(hDevice, MyBufferout, CType(13 + nlen, Short)) = False) Then
            Call CloseHandle(hDevice)
            y_setcal = -93
            Exit Function
        End If

        If (GetFeature(hDevice, MyBufferin, 2) = False) Then
            Call CloseHandle(hDevice)
            y_setcal = -93
            Exit Function
        End If

        Call CloseHandle(hDevice)

        If (MyBufferin(0) <> 0) Then
            y_setcal = -82
            Exit Function
        End If

        y_setcal = 0
        Exit Function

    End Function
    ''' <summary>
    ''' Sends the 8 bytes built from new_HKey and new_LKey through y_setcal, authorised by the
    ''' password built from W_HKey and W_LKey.
    ''' </summary>
    Public Function SetCal(ByVal W_HKey As String, ByVal W_LKey As String, ByVal new_HKey As String, ByVal new_LKey As String, ByVal Path As String) As Integer
        Dim ret As Integer
        Dim MyPassword1(8) As Byte
        Dim MyPassword2(8) As Byte
        Dim address As Short
        Dim hSemaphore As Integer

        ' 变量区域
        myconvert(W_HKey, W_LKey, MyPassword1) '
        myconvert(new_HKey, new_LKey, MyPassword2) '

        '设置计算器功能
        address = 0

        hSemaphore = CreateSemaphore(0, 1, 1, "eHouse")
        WaitForSingleObject(hSemaphore, INFINITE)
        ret = y_setcal(MyPassword2, address, 8, MyPassword1, Path)
        Call ReleaseSemaphore(hSemaphore, 1, 0)
        Call CloseHandle(hSemaphore)
        SetCal = ret
    End Function
End Module
#End Region
