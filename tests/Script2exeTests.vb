Imports System.IO
Imports System.Text
Imports Xunit

' Each test starts the built App.exe with mono as a user does: stubs/ on PATH, a UTF-8 locale,
' and a fresh TMPDIR, so that a temp file left behind is seen.
Public Class Script2exeTests
    ''' <summary>
    ''' Four levels up from the test output folder is taken as the repository root, where src/ and
    ''' stubs/ are looked up.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))

    ''' <summary>
    ''' Registering the code-pages provider lets Encoding.GetEncoding(932) succeed in Run and Job2;
    ''' without it .NET Core throws for that code page.
    ''' </summary>
    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Returns {stdout, stderr}. Stdin is written and closed first so the program sees end of
    ''' input, then stderr is drained asynchronously while stdout is read to the end, so neither
    ''' pipe fills and stalls the child. The empty-folder assertion fails the test if the run left
    ''' anything in its TMPDIR.
    ''' </summary>
    Private Shared Function Run(pathVar As String, input As String, ParamArray args() As String) As String()
        Dim tmp As String = Directory.CreateTempSubdirectory().FullName
        Dim psi As New ProcessStartInfo("mono")
        psi.ArgumentList.Add(Path.Combine(Root, "src", "bin", "Debug", "net48", "App.exe"))
        For Each a As String In args
            psi.ArgumentList.Add(a)
        Next
        psi.Environment("PATH") = pathVar
        psi.Environment("LANG") = "C.UTF-8"
        psi.Environment("TMPDIR") = tmp
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.StandardInputEncoding = New UTF8Encoding(False)
        ' Output is decoded as code page 932 because the report is expected to declare a Shift_JIS
        ' charset.
        psi.StandardOutputEncoding = Encoding.GetEncoding(932)
        Dim p As Process = Process.Start(psi)
        p.StandardInput.Write(input)
        p.StandardInput.Close()
        Dim err As Task(Of String) = p.StandardError.ReadToEndAsync()
        Dim out As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Assert.Empty(Directory.GetFileSystemEntries(tmp))
        Directory.Delete(tmp)
        Return {out, err.Result}
    End Function

    ''' <summary>
    ''' Puts stubs/ ahead of the inherited PATH so the stub tools are found first, and keeps only
    ''' stdout.
    ''' </summary>
    Private Shared Function WithStubs(input As String, ParamArray args() As String) As String
        Return Run(Path.Combine(Root, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH"), input, args)(0)
    End Function

    <Fact>
    Sub Job1_StandardInputBecomesReport()
        ' The line starting with ■ must vanish, and the markup characters in the last line must
        ' come out escaped.
        Dim report As String = WithStubs(
            "1 [ボルト]と「ナット」" & vbLf &
            "■ 消える行" & vbLf &
            "2 「ボルト」と♪[ボルト]、♪1「ナット」、♪?[座金] a<b & c>d" & vbLf)
        Assert.StartsWith("<html><head><meta charset='Shift_JIS'>", report)
        Assert.Contains("<h1>特許請求の範囲チェックレポート</h1>", report)
        Assert.Contains("1 <span class=""blue"" id=""id1"">[ボルト]</span>と<span class=""blue"" id=""id2"">「ナット」</span>" & vbLf &
            "2 <a href=""#id1""><span class=""blue"">「ボルト」</span></a>と" &
            "<a href=""#id1""><span class=""red"" title=""現請求項内に先行詞あるも引用接頭辞欠落"">[ボルト]</span></a>、" &
            "<a href=""#id2""><span class=""red"" title=""引用請求項(1)内に先行詞あるも引用接頭辞欠落"">「ナット」</span></a>、" &
            "<span class=""red"" title=""引用接頭辞あるも先行詞なし"">[座金]</span> a&lt;b &amp; c&gt;d" & vbLf &
            "</pre></body></html>", report)
        Assert.DoesNotContain("■", report)
    End Sub

    <Fact>
    Sub Job2_ArgumentsGoToMawkBeforeRedirectedInput()
        ' The space in the name checks that the path reaches the program intact as one argument.
        Dim file As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & " claims.txt")
        System.IO.File.WriteAllText(file, "[ボルト]" & vbLf, Encoding.GetEncoding(932))
        ' With id_cnt=4 the ids run from id5, and the file's line precedes the piped line.
        Dim report As String = WithStubs("[ナット]" & vbLf, "-v", "id_cnt=4", file)
        System.IO.File.Delete(file)
        Assert.Contains("<span class=""blue"" id=""id5"">[ボルト]</span>" & vbLf &
            "<span class=""blue"" id=""id6"">[ナット]</span>" & vbLf, report)
        ' Even empty input yields the report's closing lines.
        Assert.EndsWith("<hr>" & vbLf & "</pre></body></html>" & vbLf, WithStubs(""))
    End Sub

    <Fact>
    Sub Job3_WithoutMawkTellsWhatIsNeeded()
        ' PATH holds only system folders, so the stubs are missing and the program must explain on
        ' stderr what it needs.
        Dim err As String = Run("/usr/bin:/bin", "[ボルト]" & vbLf)(1)
        Assert.Contains("App.exeの実行には　mawk.exe　が必要です。", err)
        Assert.Contains("mawk.exe {1.3.3 Adaptation for MBCS (P. yedoensis R28) by KIMURA Koichi}  expected for this EXE.", err)
    End Sub
End Class
