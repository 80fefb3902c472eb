' Runs an external awk interpreter as a filter that turns claim text into an HTML check report,
' sending the awk program itself through the child's standard input. Main builds the command line
' from its own arguments. When input is piped in, it first copies all of that input to a Shift_JIS
' temp file, which becomes the interpreter's data file. It then writes the program, closes the
' pipe, waits for the child to exit and deletes the temp file; the HTML goes straight to this
' process's standard output, which is not redirected.
Imports System.IO
Imports System.Reflection
Imports System.Text

Class Script2exe
    Public Shared Sub Main(ByVal args() As String)
        ' "-f -" makes the interpreter read its program from standard input, so every user
        ' argument appended after it is an operand for the program, not program text.
        Dim mawkArgs As String = " -f - "
        Dim mawkExe As String = "mawk.exe"
        Dim argvTempFn, thisExeFn As String
        Dim psi As ProcessStartInfo
        ' Only used in the error message when the interpreter cannot be started.
        Dim tversion As String = " {1.3.3 Adaptation for MBCS (P. yedoensis R28) by KIMURA Koichi} "
        Dim p As Process = Nothing
        If args.Length <> 0 Then
            For Each a As String In args
                ' Each argument is wrapped in double quotes so one containing spaces stays a
                ' single operand.
                mawkArgs &= " """ & a & """"
            Next
        End If
        psi = New ProcessStartInfo(mawkExe)
        psi.Arguments = mawkArgs
        ' Redirecting standard input requires UseShellExecute to be False.
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        argvTempFn = Nothing
        p = Nothing
        ' Piped data must be moved to a file because the child's standard input is already taken
        ' by the program text.
        If Console.IsInputRedirected Then
            argvTempFn = Path.GetTempFileName
            ' Written as Shift_JIS to match the charset declared in the generated HTML head.
            Dim sw As New StreamWriter(argvTempFn, False, System.Text.Encoding.GetEncoding("Shift_JIS"))
            sw.Write(Console.In.ReadToEnd)
            sw.Close()
            ' Replaces the earlier Arguments so the temp file follows the user operands as the
            ' last input file.
            psi.Arguments = mawkArgs & " """ & argvTempFn & """"
        End If
        ' Only the file name is kept, for use in the error message.
        thisExeFn = Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Try
            p = Process.Start(psi)
            ' The BEGIN block prints the HTML head, styles and legend once, before any input line
            ' is read.
            p.StandardInput.WriteLine("BEGIN {")
            p.StandardInput.WriteLine("    # HTMLヘッダー：文字化け対策とレイアウトの再固定")
            p.StandardInput.WriteLine("    print ""<html><head><meta charset='Shift_JIS'>""")
            p.StandardInput.WriteLine("    print ""<style>""")
            p.StandardInput.WriteLine("    print ""  html, body { margin: 0; padding: 0; background-color: #f4f7f9; text-align: left; }""")
            p.StandardInput.WriteLine("    print ""  pre { """)
            p.StandardInput.WriteLine("    print ""    background: #ffffff; """)
            p.StandardInput.WriteLine("    print ""    margin: 40px; """)
            p.StandardInput.WriteLine("    print ""    padding: 30px; """)
            p.StandardInput.WriteLine("    print ""    border: 1px solid #ccc; """)
            p.StandardInput.WriteLine("    # 幅を全角26文字（52ch）で再定義し、狭くなりすぎないよう調整")
            p.StandardInput.WriteLine("    print ""    width: 52ch; """)
            p.StandardInput.WriteLine("    print ""    min-width: 52ch; """)
            p.StandardInput.WriteLine("    print ""    font-family: 'Hiragino Kaku Gothic ProN', 'Meiryo', sans-serif; """)
            p.StandardInput.WriteLine("    print ""    font-size: 22px; """)
            p.StandardInput.WriteLine("    print ""    line-height: 1.35; """)
            p.StandardInput.WriteLine("    print ""    letter-spacing: -0.02em; """)
            p.StandardInput.WriteLine("    print ""    white-space: pre-wrap; """)
            p.StandardInput.WriteLine("    print ""    word-break: break-all; """)
            p.StandardInput.WriteLine("    print ""  }""")
            p.StandardInput.WriteLine("    print ""  .blue { color: #0055ff; font-weight: bold; }""")
            p.StandardInput.WriteLine("    print ""  .red { color: #e60000; font-weight: bold; background-color: #fff0f0; border-bottom: 2px solid #e60000; cursor: help; }""")
            p.StandardInput.WriteLine("    print ""  a { text-decoration: none; }""")
            p.StandardInput.WriteLine("    print ""  :target { background-color: #ffffcc; }""")
            p.StandardInput.WriteLine("    print ""</style></head><body><pre>""")
            p.StandardInput.WriteLine("    print ""<h1>特許請求の範囲チェックレポート</h1>""")
            p.StandardInput.WriteLine("    print ""<p>●青色：初出<br> ●赤色：エラー（マウスホバーで内容表示、クリックで先行詞へジャンプ)</p><hr>""")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("}")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("{")
            ' Any line containing ■ is dropped from the report entirely.
            p.StandardInput.WriteLine(vbTab & "if($0~/■/){ next;}")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    # HTMLエスケープ（最初に行う）")
            ' Escaping must come before any tags are added, or the generated markup would be
            ' escaped too. The & goes first so that &lt; is not turned into &amp;lt;.
            p.StandardInput.WriteLine("    gsub(/&/, ""\&amp;""); gsub(/</, ""\&lt;""); gsub(/>/, ""\&gt;"");")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    # 1行を処理するワークエリア")
            p.StandardInput.WriteLine("    line = $0")
            p.StandardInput.WriteLine("    output = """"")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    # mawkのsubstr文字化けを避けるため、正規表現置換で少しずつ処理")
            ' Consumes the line left to right: text before each match is copied to output, the
            ' match is rendered, and the rest loops again; when nothing matches, the remainder is
            ' appended and line becomes empty, ending the loop.
            p.StandardInput.WriteLine("    while (line != """") {")
            p.StandardInput.WriteLine("        # ♪[0-9]*\??[\(\[「]|[\(\[「] を探す")
            ' A term is a [..] or 「..」 bracket, optionally prefixed by ♪, digits and ?; a bare ♪
            ' with no bracket does not match and stays plain text.
            p.StandardInput.WriteLine("        if (match(line, /♪[0-9]*\??(\[[^]]+\]|「[^」]+」)|(\[[^]]+\]|「[^」]+」)/)) {")
            p.StandardInput.WriteLine("            # マッチした前の部分を結合")
            p.StandardInput.WriteLine("            output = output substr(line, 1, RSTART-1)")
            p.StandardInput.WriteLine("            target = substr(line, RSTART, RLENGTH)")
            p.StandardInput.WriteLine("            line = substr(line, RSTART+RLENGTH)")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("            if (target ~ /^♪/) {")
            p.StandardInput.WriteLine("                # エラー処理")
            p.StandardInput.WriteLine("                msg = ""エラー""")
            p.StandardInput.WriteLine("                if (target ~ /♪\?/) msg = ""引用接頭辞あるも先行詞なし""")
            p.StandardInput.WriteLine("                else if (target ~ /♪[0-9]/) {")
            ' For target ♪3[ボルト], removing ♪ gives 3[ボルト], and cutting from the bracket onward
            ' leaves n = 3.
            p.StandardInput.WriteLine("                    n = target; sub(/^♪/, """", n); sub(/[\[「].*$/, """", n)")
            p.StandardInput.WriteLine("                    msg = ""引用請求項("" n "")内に先行詞あるも引用接頭辞欠落""")
            p.StandardInput.WriteLine("                } else msg = ""現請求項内に先行詞あるも引用接頭辞欠落""")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("                # 表示用：記号を消す")
            p.StandardInput.WriteLine("                visible = target; sub(/^♪[0-9]*\??/, """", visible)")
            p.StandardInput.WriteLine("                # 部品名（ID用）：括弧を消す")
            ' The name without brackets is the key shared with the blue branch, so 「ボルト」 and [ボルト]
            ' map to the same id.
            p.StandardInput.WriteLine("                pname = visible; sub(/^[\[「]/, """", pname); sub(/[\]」]$/, """", pname)")
            p.StandardInput.WriteLine("")
            ' id_map only holds terms already seen in reading order, so an error before the term's
            ' first normal occurrence gets no link.
            p.StandardInput.WriteLine("                if (pname in id_map) {")
            p.StandardInput.WriteLine("                    output = output ""<a href=\""#"" id_map[pname] ""\""><span class=\""red\"" title=\"""" msg ""\"">"" visible ""</span></a>""")
            p.StandardInput.WriteLine("                } else {")
            p.StandardInput.WriteLine("                    output = output ""<span class=\""red\"" title=\"""" msg ""\"">"" visible ""</span>""")
            p.StandardInput.WriteLine("                }")
            p.StandardInput.WriteLine("            } else {")
            p.StandardInput.WriteLine("                # 正常（青色）")
            p.StandardInput.WriteLine("                pname = target; sub(/^[\[「]/, """", pname); sub(/[\]」]$/, """", pname)")
            p.StandardInput.WriteLine("                if (!(pname in id_map)) {")
            ' id_cnt starts empty, which awk treats as 0, so ids run id1, id2, and so on, and
            ' id_map persists across all input lines.
            p.StandardInput.WriteLine("                    id_cnt++; id_map[pname] = ""id"" id_cnt")
            ' Only the first occurrence carries the id, so the links on later and erroneous
            ' occurrences jump back to it, where :target highlights it.
            p.StandardInput.WriteLine("                    output = output ""<span class=\""blue\"" id=\"""" id_map[pname] ""\"">"" target ""</span>""")
            p.StandardInput.WriteLine("                } else {")
            p.StandardInput.WriteLine("                    output = output ""<a href=\""#"" id_map[pname] ""\""><span class=\""blue\"">"" target ""</span></a>""")
            p.StandardInput.WriteLine("                }")
            p.StandardInput.WriteLine("            }")
            p.StandardInput.WriteLine("        } else {")
            p.StandardInput.WriteLine("            output = output line")
            p.StandardInput.WriteLine("            line = """"")
            p.StandardInput.WriteLine("        }")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("    print output")
            p.StandardInput.WriteLine("}")
            p.StandardInput.WriteLine("")
            ' The END block closes the pre, body and html elements opened in BEGIN.
            p.StandardInput.WriteLine("END { print ""</pre></body></html>"" }")
            ' Closing the pipe marks the end of the program text, after which the interpreter
            ' starts reading its data.
            p.StandardInput.Close()
            ' Waiting ensures the temp file is not deleted while the child is still reading it.
            p.WaitForExit()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            ' The file names are set off with ideographic spaces, and the message says the
            ' interpreter is required to run this executable.
            Console.Error.WriteLine(thisExeFn & "の実行には" & ChrW(&H3000) & mawkExe & ChrW(&H3000) & "が必要です。")
            Console.Error.WriteLine(mawkExe & tversion & " expected for this EXE.")
        End Try
        If Console.IsInputRedirected Then
            ' Deletes the temp file only under the same condition in which it was created.
            My.Computer.FileSystem.DeleteFile(argvTempFn)
        End If
    End Sub
End Class
