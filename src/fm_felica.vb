' Runs a small form that polls a FeliCa card through FeliCaDllWrapperBasic. It reports one outcome
' to the RETURN/Ret entry of Felica.ini in the program folder, as a code and a comment joined by a
' colon. Load initializes the library, opens the reader and starts a one-second timer. Each tick
' pins fresh buffers and polls, then either returns the card IDm or pushes a framed URL message to
' the card and activates it. Earlier ticks retry after a failure, the tick where ltimcnt reaches
' lPollingTime always ends the process, and Cancel ends it with code 6.
Option Strict Off
Option Explicit On 
Imports System.Runtime.InteropServices
Imports System.Threading
Imports VB = Microsoft.VisualBasic
Public Class fm_felica

	Public Sub New()
		MyBase.New()

		'この呼び出しは、Windows フォーム デザイナーで必要です。
		InitializeComponent()

		'InitializeComponent() 呼び出しの後で初期化を追加します

	End Sub

    ''' <summary>
    ''' Counts finished retry ticks from 0; only the Else branch of tim_Tick raises it. Example:
    ''' with lPollingTime 3, ticks at counts 0, 1 and 2 may retry and the fourth tick is the last
    ''' attempt.
    ''' </summary>
    Private ltimcnt As Long
    ''' <summary>
    ''' Prepares the reader before the timer runs and ends the process if it cannot. It writes only
    ''' codes 1 and 2; on success it writes nothing and leaves the reader open for tim_Tick.
    ''' </summary>
    Private Sub fm_felica_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sRetCode As String
        Dim sRetComment As String
        Dim sPath As String
        Dim lngRetCode As Long

        Try
            Call init()
            ' Sets the form and label to the same tint; a mode not listed falls back to the gray
            ' used for "gray".
            Select Case sColorMode
                Case "blue"
                    Me.BackColor = System.Drawing.Color.FromArgb(CType(192, Byte), CType(255, Byte), CType(255, Byte))
                    Me.lbl.BackColor = System.Drawing.Color.FromArgb(CType(192, Byte), CType(255, Byte), CType(255, Byte))
                Case "gray"
                    Me.BackColor = System.Drawing.Color.FromArgb(CType(224, Byte), CType(224, Byte), CType(224, Byte))
                    Me.lbl.BackColor = System.Drawing.Color.FromArgb(CType(224, Byte), CType(224, Byte), CType(224, Byte))
                Case "green"
                    Me.BackColor = System.Drawing.Color.FromArgb(CType(192, Byte), CType(255, Byte), CType(192, Byte))
                    Me.lbl.BackColor = System.Drawing.Color.FromArgb(CType(192, Byte), CType(255, Byte), CType(192, Byte))
                Case "orange"
                    Me.BackColor = System.Drawing.Color.FromArgb(CType(255, Byte), CType(224, Byte), CType(192, Byte))
                    Me.lbl.BackColor = System.Drawing.Color.FromArgb(CType(255, Byte), CType(224, Byte), CType(192, Byte))
                Case "pink"
                    Me.BackColor = System.Drawing.Color.FromArgb(CType(255, Byte), CType(192, Byte), CType(255, Byte))
                    Me.lbl.BackColor = System.Drawing.Color.FromArgb(CType(255, Byte), CType(192, Byte), CType(255, Byte))
                Case Else
                    Me.BackColor = System.Drawing.Color.FromArgb(CType(224, Byte), CType(224, Byte), CType(224, Byte))
                    Me.lbl.BackColor = System.Drawing.Color.FromArgb(CType(224, Byte), CType(224, Byte), CType(224, Byte))
            End Select

            '戻り情報
            sPath = (GetAppPath() & "\Felica.ini")
            '初期化
            lngRetCode = FeliCaDllWrapperBasic.InitializeLibrary
            ' A failed initialization does not leave the Try; the open is still tried, and the
            ' Finally then ends the program with code 1 unless the open also fails and overwrites
            ' it with code 2.
            If lngRetCode = NG Then
                Call PrintLogMessage("Felica初期化失敗")
                Call ErrorRoutine()
                sRetCode = "1"
                sRetComment = "Felica初期化失敗"
            End If
            'オープン
            lngRetCode = FeliCaDllWrapperBasic.OpenReaderWriterAuto()
            If lngRetCode = NG Then
                Call PrintLogMessage("Felica端末の起動が確認できません。")
                Call ErrorRoutine()
                sRetCode = "2"
                sRetComment = "Felica端末の起動が確認できません。"
                Exit Sub
            End If

            ' The first tick comes one second later; every poll happens in tim_Tick.
            Me.tim.Interval = 1000
            Me.tim.Enabled = True

        Finally
            ' Exit Sub still passes through here; for codes 1 and 2 the result is written, pinned
            ' handles are released and End stops the process.
            If sRetCode = "1" Or sRetCode = "2" Then
                Call WritePrivateProfileString("RETURN", "Ret", sRetCode & ":" & sRetComment, sPath)
                HandleContainer.FreeHandle()
                Call FreeConsole_wait()
                End
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each tick runs one full attempt. The tick where ltimcnt equals lPollingTime is final: its
    ''' outcome is written and the process ends. On earlier ticks a failure is written, the count
    ''' advances and the next tick tries again, while a success closes the reader and ends at once.
    ''' Only the final branch calls ErrorRoutine.
    ''' </summary>
    Private Sub tim_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tim.Tick
        Dim sPath As String = GetAppPath() & "\Felica.ini"
        Dim sRetCode As String
        Dim sRetComment As String
        Dim pSystemCode() As Byte
        Dim pCardIdm() As Byte
        Dim pCardPmm() As Byte
        Dim bytRes As Byte
        Dim bytCardLen As Byte
        Dim lngRetCode As Long
        Dim lngCount As Long
        Dim lngLen As Long
        Dim lngIdx As Long
        Dim ucCardInfo As StructureCardInformation
        Dim ucPolling As StructurePolling
        Dim pMessage() As Byte
        Dim sHex As String
        Dim bytActionFlag As Byte
        Dim sWrkData As String

        If Me.ltimcnt = CLng(lPollingTime) Then
            Try
                ' The two-byte system code is handed to the poll by address, so it and the card
                ' buffers are pinned; the IDm buffer is read back after the call.
                ReDim pSystemCode(1)
                pSystemCode(0) = CByte(&HFF)
                pSystemCode(1) = CByte(&HFF)
                HandleContainer.gchSystemCode = GCHandle.Alloc(pSystemCode, GCHandleType.Pinned)
                ucPolling.lngSystemCode = HandleContainer.gchSystemCode.AddrOfPinnedObject.ToInt32
                ucPolling.bytTimeSlot = CByte(&H0)
                ' Eight bytes each, indexes 0 to 7, to receive the card's IDm and PMm.
                ReDim pCardIdm(7)
                ReDim pCardPmm(7)
                HandleContainer.gchCardIdm = GCHandle.Alloc(pCardIdm, GCHandleType.Pinned)
                ucCardInfo.lngCardIdm = HandleContainer.gchCardIdm.AddrOfPinnedObject.ToInt32
                HandleContainer.gchCardPmm = GCHandle.Alloc(pCardPmm, GCHandleType.Pinned)
                ucCardInfo.lngCardPmm = HandleContainer.gchCardPmm.AddrOfPinnedObject.ToInt32
                'ポーリング
                lngRetCode = FeliCaDllWrapperBasic.PollingAndGetCardInformation(ucPolling, bytCardLen, ucCardInfo)
                If lngRetCode = NG Then
                    Call PrintLogMessage("Felicaを認識できません。")
                    Call ErrorRoutine()
                    sRetCode = "3"
                    sRetComment = "Felicaを認識できません。"
                    ' Exit Sub inside the Try still runs the Finally, so code 3 is written and the
                    ' process ends.
                    Exit Sub
                End If
                ' In IdmGet mode the IDm is the result and no message is sent; the Finally closes
                ' the reader and ends.
                If sFelicaMode = "IdmGet" Then
                    sRetCode = "0"
                    ' This joins the eight IDm bytes as three decimal digits each. Example: 1, 2, 10
                    ' gives "001002010", so the string is always 24 digits.
                    sRetComment = Format(pCardIdm(0), "000") & Format(pCardIdm(1), "000") & Format(pCardIdm(2), "000") & Format(pCardIdm(3), "000") & Format(pCardIdm(4), "000") & Format(pCardIdm(5), "000") & Format(pCardIdm(6), "000") & Format(pCardIdm(7), "000")
                    Exit Sub
                End If
                lngCount = sFelicaURL.Length
                lngLen = 6 + lngCount
                ' The layout is six header bytes, one byte per URL character, then two checksum
                ' bytes. Example: a 10-character URL gives 18 bytes, with byte 2 = 12, byte 4 =
                ' 10, and a checksum over bytes 0 to 15. A URL longer than 247 characters makes
                ' the Byte conversions throw, which the Catch below reports as a send failure.
                ReDim pMessage(lngCount + 8 - 1)
                pMessage(0) = &H1
                pMessage(1) = &H2
                pMessage(2) = CByte(lngCount + 2)
                pMessage(3) = &H0
                pMessage(4) = CByte(lngCount)
                pMessage(5) = &H0
                lngIdx = 6
                ' Copies the URL one character at a time, so each character needs an Asc code from
                ' 0 to 255; a wider code overflows the Byte and lands in the Catch as code 4.
                For lngCount = 1 To sFelicaURL.Length
                    pMessage(lngIdx) = Asc(VB.Left(VB.Mid(sFelicaURL, lngCount), 1))
                    lngIdx = lngIdx + 1
                Next
                ' Sums bytes 0 to lngLen - 1 as a decimal string; the two checksum bytes are not
                ' yet set and are left out.
                For lngCount = 0 To lngLen - 1
                    sWrkData = CStr(CDbl(sWrkData) + pMessage(lngCount))
                Next
                ' Hex of the negated sum is its two's complement, and the last four digits are its
                ' low 16 bits, so sum plus checksum is 0 mod 65536. Example: sum 291 gives
                ' ...FEDD, so the bytes are FE then DD.
                sHex = Hex(-(CDbl(sWrkData)))
                pMessage(lngIdx) = CByte("&H" & VB.Left(VB.Right(sHex, 4), 2))
                pMessage(lngIdx + 1) = CByte("&H" & VB.Right(sHex, 2))

                ' lngIdx + 2 is the full message length, 18 for a 10-character URL.
                bytRes = FeliCaDllWrapperBasic.RWPush(pCardIdm(0), lngIdx + 2, pMessage(0))
                If bytRes = NG Then
                    Call PrintLogMessage("Felicaへの送信に失敗。")
                    Call ErrorRoutine()
                    sRetCode = "4"
                    sRetComment = "Felicaへの送信に失敗。"
                    Exit Sub
                End If

                bytActionFlag = 0
                bytCardLen = 0
                bytRes = FeliCaDllWrapperBasic.RWActivate2(pCardIdm(0), bytActionFlag, bytCardLen)
                If bytRes = NG Then
                    Call PrintLogMessage("Can't activate2.")
                    Call ErrorRoutine()
                    sRetCode = "5"
                    sRetComment = "Felicaへの送信に失敗している可能性があります。"
                    Exit Sub
                End If
                ' Waits one second after activation before the result is written and the process
                ' ends.
                Call System.Threading.Thread.Sleep(1000)
                sRetCode = "0"
                sRetComment = "Felicaへ送信しました。"
                Call PrintLogMessage("Felica正常終了")
                Exit Sub

            Catch ex As OverflowException
                Call PrintLogMessage("Felicaへの送信に失敗。")
                Call ErrorRoutine()
                sRetCode = "4"
                sRetComment = "Felicaへの送信に失敗。"
            Finally
                ' Every exit from this branch writes its result here and ends with End, whatever
                ' the code.
                Call WritePrivateProfileString("RETURN", "Ret", sRetCode & ":" & sRetComment, sPath)
                ' A success leaves the reader open, so it is closed here.
                If sRetCode = "0" Then
                    Call FeliCaDllWrapperBasic.CloseReaderWriter()
                    Call FeliCaDllWrapperBasic.DisposeLibrary()
                End If
                HandleContainer.FreeHandle()
                Call FreeConsole_wait()
                End
            End Try
        Else
            ' Same steps as the final attempt, except failures skip ErrorRoutine and do not end
            ' the process.
            Try
                ReDim pSystemCode(1)
                pSystemCode(0) = CByte(&HFF)
                pSystemCode(1) = CByte(&HFF)
                HandleContainer.gchSystemCode = GCHandle.Alloc(pSystemCode, GCHandleType.Pinned)
                ucPolling.lngSystemCode = HandleContainer.gchSystemCode.AddrOfPinnedObject.ToInt32
                ucPolling.bytTimeSlot = CByte(&H0)
                ReDim pCardIdm(7)
                ReDim pCardPmm(7)
                HandleContainer.gchCardIdm = GCHandle.Alloc(pCardIdm, GCHandleType.Pinned)
                ucCardInfo.lngCardIdm = HandleContainer.gchCardIdm.AddrOfPinnedObject.ToInt32
                HandleContainer.gchCardPmm = GCHandle.Alloc(pCardPmm, GCHandleType.Pinned)
                ucCardInfo.lngCardPmm = HandleContainer.gchCardPmm.AddrOfPinnedObject.ToInt32
                lngRetCode = FeliCaDllWrapperBasic.PollingAndGetCardInformation(ucPolling, bytRes, ucCardInfo)
                ' A missing card here is not final: the Finally writes code 3, then counts this
                ' tick so a later tick polls again.
                If lngRetCode = NG Then
                    Call PrintLogMessage("Felicaを認識できません。")
                    sRetCode = "3"
                    sRetComment = "Felicaを認識できません。"
                    Exit Sub
                End If
                ' IDm-only mode succeeds here, so the Finally closes the reader and ends even
                ' before the last tick.
                If sFelicaMode = "IdmGet" Then
                    '返信あり
                    sRetCode = "0"
                    sRetComment = Format(pCardIdm(0), "000") & Format(pCardIdm(1), "000") & Format(pCardIdm(2), "000") & Format(pCardIdm(3), "000") & Format(pCardIdm(4), "000") & Format(pCardIdm(5), "000") & Format(pCardIdm(6), "000") & Format(pCardIdm(7), "000")
                    Exit Sub
                End If
                lngCount = sFelicaURL.Length
                lngLen = 6 + lngCount
                ReDim pMessage(lngCount + 8 - 1)
                pMessage(0) = &H1
                pMessage(1) = &H2
                pMessage(2) = CByte(lngCount + 2)
                pMessage(3) = &H0
                pMessage(4) = CByte(lngCount)
                pMessage(5) = &H0
                lngIdx = 6
                For lngCount = 1 To sFelicaURL.Length
                    pMessage(lngIdx) = Asc(VB.Left(VB.Mid(sFelicaURL, lngCount), 1))
                    lngIdx = lngIdx + 1
                Next
                For lngCount = 0 To lngLen - 1
                    sWrkData = CStr(CDbl(sWrkData) + pMessage(lngCount))
                Next
                sHex = Hex(-(CDbl(sWrkData)))
                pMessage(lngIdx) = CByte("&H" & VB.Left(VB.Right(sHex, 4), 2))
                pMessage(lngIdx + 1) = CByte("&H" & VB.Right(sHex, 2))

                bytRes = FeliCaDllWrapperBasic.RWPush(pCardIdm(0), lngIdx + 2, pMessage(0))
                If bytRes = NG Then
                    Call PrintLogMessage("Felicaへの送信に失敗。")
                    sRetCode = "4"
                    sRetComment = "Felicaへの送信に失敗。"
                    Exit Sub
                End If

                bytActionFlag = 0
                bytCardLen = 0
                bytRes = FeliCaDllWrapperBasic.RWActivate2(pCardIdm(0), bytActionFlag, bytCardLen)
                If bytRes = NG Then
                    Call PrintLogMessage("Can't activate2.")
                    sRetCode = "5"
                    sRetComment = "Felicaへの送信に失敗している可能性があります。"
                    Exit Sub
                End If

                Call System.Threading.Thread.Sleep(1000)
                sRetCode = "0"
                sRetComment = "Felicaへ送信しました。"
                Call PrintLogMessage("Felica正常終了")
            Catch ex As OverflowException
                Call PrintLogMessage("Felicaへの送信に失敗。")
                sRetCode = "4"
                sRetComment = "Felicaへの送信に失敗。"
            Finally
                Call WritePrivateProfileString("RETURN", "Ret", sRetCode & ":" & sRetComment, sPath)
                ' Each tick pins new buffers, so this tick's are freed here.
                HandleContainer.FreeHandle()
                ' Only a success closes the reader and ends here; codes 3, 4 and 5 leave it open
                ' for the next tick.
                If sRetCode = "0" Then
                    Call FeliCaDllWrapperBasic.CloseReaderWriter()
                    Call FeliCaDllWrapperBasic.DisposeLibrary()
                    Call FreeConsole_wait()
                    End
                End If
                ' Only ticks that did not end are counted, so ltimcnt moves one step toward
                ' lPollingTime per failed attempt.
                ltimcnt = ltimcnt + 1
                Call System.Windows.Forms.Application.DoEvents()
            End Try
        End If
    End Sub

	''' <summary>
	''' Writes code 6 to the same RETURN/Ret entry and ends the process at once, whatever tick would
	''' come next.
	''' </summary>
	Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim sPath As String = GetAppPath() & "\Felica.ini"
		Dim sRetCode As String
        Dim sRetComment As String
        sRetCode = "6"
        sRetComment = "キャンセルされました。"
        Call WritePrivateProfileString("RETURN", "Ret", sRetCode & ":" & sRetComment, sPath)
        End
    End Sub

End Class
