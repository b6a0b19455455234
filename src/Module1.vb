Imports System.Text
Imports System.Runtime.InteropServices

Module Module1
    ''' <summary>
    ''' Filled by init before Main reads them; "IdmGet" selects IDm output, and any other value
    ''' selects the URL push.
    ''' </summary>
    Public sFelicaMode As String            '出力モード
    Public sFelicaURL As String             'バーコード情報
    ''' <summary>
    ''' Read from the "Pollig" key with "15" as the default; kept as text and not read by Main.
    ''' </summary>
    Public lPollingTime As String           '再送時間？
    ''' <summary>
    ''' Read by init from Astaff2.ini, defaulting to "gray".
    ''' </summary>
    Public sColorMode As String             '色テーマ choice or define


    ''' <summary>
    ''' ANSI entry point; Main uses it to leave its result in the RETURN section.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "kernel32" Alias _
                                               "WritePrivateProfileStringA" (ByVal lpAppName As String, _
                                                                             ByVal lpKeyName As String, _
                                                                             ByVal lpString As String, _
                                                                             ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' ANSI entry point that copies the value into the StringBuilder, truncated to nSize characters
    ''' including the terminator; init passes the builder's capacity as nSize.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpReturnedString As StringBuilder, ByVal nSize As UInt32, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As UInt32

    ''' <summary>
    ''' Executable file name without directory or extension, computed once when the module is first
    ''' used.
    ''' </summary>
    Public AppExeName As String = _
        System.IO.Path.GetFileNameWithoutExtension( _
        System.Windows.Forms.Application.ExecutablePath)

    Public Sub Main()
        ' Result file; the same Felica.ini that init reads its settings from.
        Dim strFileName As String = GetAppPath() & "\Felica.ini"
        Dim strRetCode As String
        Dim strRetComment As String

        Try
            Dim bytReturnValue As Byte
            Dim bytCardNumberOfCards As Byte
            Dim bytSystemCode() As Byte
            Dim bytCardIdm() As Byte
            Dim bytCardPmm() As Byte
            Dim bytSystemCodeHandler As IntPtr
            Dim bytIdmHandler As IntPtr
            Dim bytPmmHandler As IntPtr
            Dim udtPolling As StructurePolling
            Dim udtCardInformation As StructureCardInformation
            Dim bytInputCardCommandPacketData() As Byte
            Dim lngIndex As Long
            Dim lngX As Long
            Dim lngCardCommandPacketLength As Long
            Dim strHex As String

            ' Must run before the mode check, because it fills sFelicaMode and sFelicaURL.
            init()
            bytReturnValue = FeliCaDllWrapperBasic.InitializeLibrary()
            If bytReturnValue = NG Then
                PrintLogMessage("Felica初期化失敗")
                ErrorRoutine()
                strRetCode = "1"
                strRetComment = "Felica初期化失敗"
                Exit Sub
            End If
            bytReturnValue = FeliCaDllWrapperBasic.OpenReaderWriterAuto()
            If bytReturnValue = NG Then
                PrintLogMessage("Felica端末の起動が確認できません。")
                ErrorRoutine()
                strRetCode = "2"
                strRetComment = "Felica端末の起動が確認できません。"
                Exit Sub
            End If

            ' Two-byte system code, both bytes 0xFF, pinned so its address can be handed to the
            ' native polling call as an Int32 inside StructurePolling.
            ReDim bytSystemCode(1)
            bytSystemCode(0) = &HFFS
            bytSystemCode(1) = &HFFS

            HandleContainer.gchSystemCode = GCHandle.Alloc(bytSystemCode, GCHandleType.Pinned)
            bytSystemCodeHandler = HandleContainer.gchSystemCode.AddrOfPinnedObject
            udtPolling.lngSystemCode = bytSystemCodeHandler.ToInt32
            udtPolling.bytTimeSlot = &H0S
            ' Eight-byte output buffers for IDm and PMm, pinned so the library can write into them
            ' through the addresses in StructureCardInformation; HandleContainer.FreeHandle
            ' releases the pins in Finally.
            ReDim bytCardIdm(7)
            ReDim bytCardPmm(7)
            HandleContainer.gchCardIdm = GCHandle.Alloc(bytCardIdm, GCHandleType.Pinned)
            bytIdmHandler = HandleContainer.gchCardIdm.AddrOfPinnedObject
            udtCardInformation.lngCardIdm = bytIdmHandler.ToInt32
            HandleContainer.gchCardPmm = GCHandle.Alloc(bytCardPmm, GCHandleType.Pinned)
            bytPmmHandler = HandleContainer.gchCardPmm.AddrOfPinnedObject
            udtCardInformation.lngCardPmm = bytPmmHandler.ToInt32

            bytReturnValue = FeliCaDllWrapperBasic.PollingAndGetCardInformation(udtPolling, bytCardNumberOfCards, udtCardInformation)
            If bytReturnValue = NG Then
                PrintLogMessage("Felicaを認識できません。")
                ErrorRoutine()
                strRetCode = "3"
                strRetComment = "Felicaを認識できません。"
                Exit Sub
            End If

            If sFelicaMode = "IdmGet" Then
                strRetCode = "0"
                ' Each byte is written as three decimal digits with no separator, so the result is
                ' 24 digits. For example, bytes 1,2,10,255,0,0,0,5 give "001002010255000000000005".
                strRetComment = Format(bytCardIdm(0), "000") & Format(bytCardIdm(1), "000") & Format(bytCardIdm(2), "000") & Format(bytCardIdm(3), "000") & Format(bytCardIdm(4), "000") & Format(bytCardIdm(5), "000") & Format(bytCardIdm(6), "000") & Format(bytCardIdm(7), "000")
            Else
                'URL出力
                lngCardCommandPacketLength = Len(sFelicaURL)
                ' Packet layout: bytes 0-5 are a header (01, 02, URL length + 2, 00, URL length,
                ' 00), then one byte per URL character, then two check bytes; for URL "A" the
                ' array has 9 bytes.
                ReDim bytInputCardCommandPacketData(6 + lngCardCommandPacketLength + 2 - 1)
                bytInputCardCommandPacketData(0) = &H1S
                bytInputCardCommandPacketData(1) = &H2S
                ' These Byte assignments and the CType in the RWPush call throw OverflowException
                ' above 255, so the URL can be at most 247 characters (6 + 247 + 2 = 255). The
                ' Catch below reports a longer URL as a send failure.
                bytInputCardCommandPacketData(2) = lngCardCommandPacketLength + 2
                bytInputCardCommandPacketData(3) = &H0S
                bytInputCardCommandPacketData(4) = lngCardCommandPacketLength
                bytInputCardCommandPacketData(5) = &H0S
                lngIndex = 6
                For lngX = 1 To lngCardCommandPacketLength
                    ' Mid from position lngX, cut to one character, gives the lngX-th character,
                    ' and Asc turns it into its code.
                    bytInputCardCommandPacketData(lngIndex) = Asc(Left(Mid(sFelicaURL, CInt(lngX)), 1))
                    lngIndex = lngIndex + 1
                Next
                ' The header and URL bytes are summed, and the sum is negated; the last four hex
                ' digits become the two check bytes, high byte first, so that the sum plus the
                ' check value is a multiple of 65536. For "A": 1+2+3+0+1+0+65 = 72, and -72 ends
                ' in FFB8, giving FF and B8.
                For lngX = 0 To 6 + lngCardCommandPacketLength - 1
                    strHex = strHex + bytInputCardCommandPacketData(CInt(lngX))
                Next
                strHex = Hex(-strHex)
                ' The "&H.." strings convert to Byte values on assignment.
                bytInputCardCommandPacketData(lngIndex) = "&H" & Left(Right(strHex, 4), 2)
                bytInputCardCommandPacketData(lngIndex + 1) = "&H" & Right(strHex, 2)
                ' The first IDm element is passed ByRef, so the native code receives the buffer's
                ' address; the length is header plus URL plus the two check bytes.
                bytReturnValue = FeliCaDllWrapperBasic.RWPush(bytCardIdm(0), CType(lngIndex + 2, Byte), bytInputCardCommandPacketData(0))
                If bytReturnValue = NG Then
                    PrintLogMessage("Felicaへの送信に失敗。")
                    ErrorRoutine()
                    strRetCode = "4"
                    strRetComment = "Felicaへの送信に失敗。"
                    Exit Sub
                End If

                'CardとReaderWriterとの接続を断ち切る
                Dim bytActionFlag As Byte = 0
                Dim bytStatus As Byte = 0
                ' Called with zero flags after the push; a failure here gives code 5, since the
                ' push may already have reached the card.
                bytReturnValue = FeliCaDllWrapperBasic.RWActivate2(bytCardIdm(0), bytActionFlag, bytStatus)
                If bytReturnValue = NG Then
                    PrintLogMessage("Can't activate2.")
                    ErrorRoutine()
                    strRetCode = "5"
                    strRetComment = "Felicaへの送信に失敗している可能性があります。"
                    Exit Sub
                End If
                ' One-second pause before reporting success.
                System.Threading.Thread.Sleep(1000)
                strRetCode = "0"
                strRetComment = "Felicaへ送信しました。"
                PrintLogMessage("Felica正常終了")
            End If
            ' Both modes succeed here, so the reader is closed and the library disposed as
            ' ErrorRoutine does on a failure.
            Call FeliCaDllWrapperBasic.CloseReaderWriter()
            Call FeliCaDllWrapperBasic.DisposeLibrary()
        Catch ex As OverflowException
            PrintLogMessage("Felicaへの送信に失敗。")
            ErrorRoutine()
            strRetCode = "4"
            strRetComment = "Felicaへの送信に失敗。"
        Finally
            ' Runs on every exit, including the Exit Sub paths, so the caller always finds
            ' "code:comment": 0 success, 1 init, 2 open, 3 polling, 4 send, 5 release.
            WritePrivateProfileString("RETURN", "Ret", strRetCode & ":" & strRetComment, strFileName)
            HandleContainer.FreeHandle()
            FreeConsole_wait()
        End Try
    End Sub

    ''' <summary>
    ''' Logs the library's last FeliCa and reader/writer error types, then closes the reader and
    ''' disposes the library, so that callers only need to set their return code and exit.
    ''' </summary>
    Public Sub ErrorRoutine()
        Dim lngFelicaErrorType As Integer
        Dim lngReadWriterErrorType As Integer
        Call FeliCaDllWrapperBasic.GetLastErrorTypes(lngFelicaErrorType, lngReadWriterErrorType)
        PrintLogMessage("felica error type: ", CStr(lngFelicaErrorType))
        PrintLogMessage("rw error type: ", CStr(lngReadWriterErrorType))
        Call FeliCaDllWrapperBasic.CloseReaderWriter()
        Call FeliCaDllWrapperBasic.DisposeLibrary()
    End Sub

    ''' <summary>
    ''' Logs strTitle followed by each byte as two hex digits. An NG (0) length, passed or
    ''' defaulted, prints the whole array; any other value prints that many bytes from the lower
    ''' bound, so 3 prints indexes 0-2. Because the parameter is ByRef, a variable passed in is left
    ''' holding the last index printed.
    ''' </summary>
    Public Sub PrintVector(ByRef strTitle As String, ByRef bytVector() As Byte, Optional ByRef lngVectorLength As Integer = NG)
        Dim lngX As Short
        Dim strMessageString As String = strTitle

        If lngVectorLength = NG Then
            lngVectorLength = UBound(bytVector)
        Else
            lngVectorLength = lngVectorLength - 1
        End If
        For lngX = LBound(bytVector) To lngVectorLength
            strMessageString = strMessageString + Right("0" & Hex(bytVector(lngX)), 2)
        Next
        PrintLogMessage(strMessageString)
    End Sub

    ''' <summary>
    ''' Appends vntValue to strTitle only when vntValue is non-empty, then writes the line to the
    ''' console and to FelicaErr.log through ErrLog.
    ''' </summary>
    Public Sub PrintLogMessage(ByRef strTitle As String, Optional ByRef vntValue As String = "")
        Dim strMessageString As String

        If vntValue <> "" Then
            strMessageString = strTitle + vntValue
        Else
            strMessageString = strTitle
        End If
        Console.WriteLine(strMessageString)
        ErrLog(strMessageString)

    End Sub

    Public Sub FreeConsole_wait()
        Console.WriteLine("Program Stop.")
    End Sub

    ''' <summary>
    ''' Reads every setting into the module fields, reusing the same 256-character builder for each
    ''' key; each value is trimmed, and a missing key takes the default passed in. Returns lRet,
    ''' which is never assigned, so the result is 0.
    ''' </summary>
    Function init() As Integer
        ' iniファイルから各項目を呼び出す
        Dim stTemp As New StringBuilder(256)
        Dim ret As UInt32
        Dim iniFilePath As String
        Dim lRet As Integer

        ' 送信される文字の読み込み
        iniFilePath = GetAppPath() + "\Felica.ini"
        ret = GetPrivateProfileString("FELICA", "MODE", "", stTemp, Convert.ToUInt32(stTemp.Capacity), iniFilePath)
        sFelicaMode = Trim(stTemp.ToString)
        ret = GetPrivateProfileString("FELICA", "URL", "", stTemp, Convert.ToUInt32(stTemp.Capacity), iniFilePath)
        sFelicaURL = Trim(stTemp.ToString)
        ' The key name is "Pollig", exactly as it must appear in the ini file.
        ret = GetPrivateProfileString("FELICA", "Pollig", "15", stTemp, Convert.ToUInt32(stTemp.Capacity), iniFilePath)
        lPollingTime = Trim(stTemp.ToString)

        iniFilePath = GetAppPath() + "\Astaff2.ini"

        ' 色テーマ
        ret = GetPrivateProfileString("INIT", "Theme", "gray", stTemp, Convert.ToUInt32(stTemp.Capacity), iniFilePath)
        sColorMode = Trim(stTemp.ToString)

        init = lRet

    End Function

    ''' <summary>
    ''' Directory of the running assembly; both ini files and the log sit beside it.
    ''' </summary>
    Function GetAppPath() As String

        GetAppPath = System.IO.Path.GetDirectoryName( _
                     System.Reflection.Assembly.GetExecutingAssembly.Location)

    End Function

    ' エラー処理
    Sub ErrLog(ByVal ErrMes As String)

        Dim LenNo As Integer
        Dim S As String

        Dim LogFileName As String
        LogFileName = GetAppPath() & "\FelicaErr.log"

        ' Appends one line per message: the long date and long time joined without a separator,
        ' then " - " and the text. The file is opened and closed on each call under a fresh number
        ' from FreeFile.
        LenNo = FreeFile()
        S = Format(Now(), "Long Date") & Format(Now(), "Long Time") & " - " & ErrMes
        FileOpen(LenNo, LogFileName, OpenMode.Append)
        PrintLine(LenNo, S)
        FileClose(LenNo)

    End Sub
End Module
