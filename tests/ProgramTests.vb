Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Each test starts a built Felica.exe the way its user does, through stubs/run, in a folder of
''' its own with its Felica.ini and the reader's settings; it must end with exit code 0. Then the
''' test reads [RETURN] Ret of that Felica.ini.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' Eight IDm bytes in hex. CardDecimals is the return code 0, a colon, then each byte as three
    ''' decimal digits, so 0A becomes 010 and FF becomes 255.
    ''' </summary>
    Private Const Card As String = "01020AFF00000005"
    Private Const CardDecimals As String = "0:001002010255000000000005"
    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own temporary folder, and
    ''' every Run call within one test shares it.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ''' <summary>
    ''' program is "program" (Module1.Main) or "window" (fm_felica). xdotool, where given, runs
    ''' with those arguments while the program does.
    ''' </summary>
    Private Function Run(program As String, mode As String, pollig As String, idm As String, Optional fail As String = "", Optional xdotool As String = Nothing) As String
        Dim tests As String = AppDomain.CurrentDomain.BaseDirectory
        ' Overwriting is needed because one test can call Run several times in the same folder.
        File.Copy(Path.Combine(tests, program, "Felica.exe"), Path.Combine(folder, "Felica.exe"), True)
        File.WriteAllText(Path.Combine(folder, "Felica.ini"), $"[FELICA]{vbLf}MODE={mode}{vbLf}URL=http://example.com/a{vbLf}Pollig={pollig}{vbLf}")
        ' EnvironmentVariables only take effect with UseShellExecute set to False. The stubs path
        ' is resolved relative to the tests' build output folder.
        Dim start As New ProcessStartInfo(Path.GetFullPath(Path.Combine(tests, "../../../../stubs/run")), Path.Combine(folder, "Felica.exe")) With {.UseShellExecute = False}
        start.EnvironmentVariables("FELICA_IDM") = idm
        start.EnvironmentVariables("FELICA_FAIL") = fail
        start.EnvironmentVariables("FELICA_PUSH_LOG") = Path.Combine(folder, "push.log")
        Using started As Process = Process.Start(start)
            ' xdotool starts after the program, and --sync makes it wait for a window. The wait
            ' for the program itself begins only once xdotool ends or 60 seconds pass.
            If xdotool IsNot Nothing Then Process.Start("xdotool", xdotool).WaitForExit(60000)
            Assert.True(started.WaitForExit(60000))
            Assert.Equal(0, started.ExitCode)
        End Using
        ' Takes the last line starting with Ret=, whatever section it is in, and drops the
        ' four-character prefix. Last throws if no such line exists.
        Return File.ReadAllLines(Path.Combine(folder, "Felica.ini")).Last(Function(line) line.StartsWith("Ret=")).Substring(4)
    End Function

    <Fact>
    Public Sub Program_IdmGet_WritesTheIdmBytesAsDecimals()
        Assert.Equal(CardDecimals, Run("program", "IdmGet", "15", Card))
    End Sub

    <Fact>
    Public Sub Program_Push_SendsTheUrlWithItsCheckBytes()
        Assert.Equal("0:Felicaへ送信しました。", Run("program", "", "15", Card))
        ' push.log is read from this test's folder right after its only Run call.
        Assert.Equal("010216001400687474703A2F2F6578616D706C652E636F6D2F61F892", File.ReadAllText(Path.Combine(folder, "push.log")).Trim())
    End Sub

    ''' <summary>
    ''' All five runs share one folder, and each run rewrites Felica.ini before its Ret is read.
    ''' </summary>
    <Fact>
    Public Sub Program_Failures_WriteTheirCodes()
        Assert.Equal("1:Felica初期化失敗", Run("program", "IdmGet", "15", Card, "init"))
        Assert.Equal("2:Felica端末の起動が確認できません。", Run("program", "IdmGet", "15", Card, "open"))
        Assert.Equal("3:Felicaを認識できません。", Run("program", "IdmGet", "15", ""))
        ' FelicaErr.log is read right after the no-card run, before the next run starts.
        Assert.Contains(" - Felicaを認識できません。", File.ReadAllText(Path.Combine(folder, "FelicaErr.log")))
        Assert.Equal("4:Felicaへの送信に失敗。", Run("program", "", "15", Card, "push"))
        Assert.Equal("5:Felicaへの送信に失敗している可能性があります。", Run("program", "", "15", Card, "activate"))
    End Sub

    <Fact>
    Public Sub Window_IdmGet_WritesTheIdmBytesAsDecimals()
        Assert.Equal(CardDecimals, Run("window", "IdmGet", "15", Card))
    End Sub

    <Fact>
    Public Sub Window_NoCardWithPollig0_EndsAfterTheFirstPoll()
        ' With Pollig 0 and no card, the window must exit with code 3 without any outside input.
        Assert.Equal("3:Felicaを認識できません。", Run("window", "IdmGet", "0", ""))
    End Sub

    <Fact>
    Public Sub Window_Escape_Cancels()
        ' With Pollig -1 and no card, xdotool presses Escape in a visible window, and the result
        ' must be code 6.
        Assert.Equal("6:キャンセルされました。", Run("window", "IdmGet", "-1", "", xdotool:="search --sync --onlyvisible --name . mousemove --window %1 1 1 key Escape"))
    End Sub
End Class
