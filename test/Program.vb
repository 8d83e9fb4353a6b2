''' <summary>
''' Integration test for the download page: it starts ./start on a temporary music folder, waits for
''' it to answer, then checks the returned HTML and the downloaded files over HTTP. Check tallies
''' the results in the shared passed and failed counters, which become the exit code.
''' </summary>
Module Program
    Dim passed, failed As Integer
    Dim page As New Uri("http://127.0.0.1:8080/a_download.aspx")

    Sub Check(job As String, ok As Boolean)
        ' The colon puts WriteLine in the Else branch, so only failures print.
        If ok Then passed += 1 Else failed += 1 : Console.WriteLine("FAIL " & job)
    End Sub

    Function Has(text As String, ParamArray parts As String()) As Boolean
        Return parts.All(AddressOf text.Contains)
    End Function

    Function Fetch(query As String) As String
        Return New Net.Http.HttpClient().GetStringAsync(New Uri(page, query)).Result
    End Function

    Function Main() As Integer
        Dim music = IO.Directory.CreateTempSubdirectory().FullName
        IO.Directory.CreateDirectory(music & "/track/mp3")
        ' 1572864 bytes is 1.5 × 1048576, hence the expected 1.5MB; the one-byte b.txt shows 0MB.
        IO.File.WriteAllBytes(music & "/track/a.flac", New Byte(1572863) {})
        IO.File.WriteAllText(music & "/track/b.txt", "b")
        IO.File.WriteAllText(music & "/track/mp3/c.mp3", "c")
        Dim server = Process.Start("./start", music)
        Dim query = "?dl_cps=Cps&dl_dn=Name&dl_dpath=" & music & "/&dl_vpath=track&dls="
        Try
            Dim list = ""
            ' Retries once a second for up to two minutes while the server starts; if no request
            ' succeeds, the list stays empty and the check fails.
            For i = 1 To 120
                Try
                    list = Fetch(query)
                    Exit For
                Catch
                    Threading.Thread.Sleep(1000)
                End Try
            Next
            Check("file list", Has(list, "Name", "Cps", "../../access_res_music/track/a.flac", ">a<", "格式:.flac<br /> 大小:1.5MB", ">b<", "格式:.txt<br /> 大小:0MB", "display:none"))
            Dim ny = Fetch(query & "ny")
            Check("mp3 part", Has(ny, "display:block", ">c<", "格式:.mp3"))
            Dim links = Text.RegularExpressions.Regex.Matches(ny, "href=""(../../access_res_music(/[^""]+))""")
            Check("downloads", links.Count = 3 AndAlso links.All(Function(l) Fetch(l.Groups(1).Value) = IO.File.ReadAllText(music & l.Groups(2).Value)))
            ' Swapping track for .. points dl_vpath outside the folder.
            Check("outside MUSIC", Has(Fetch(query.Replace("track", "..")), "<h1>未知</h1>"))
            Check("no query string", Has(Fetch(""), "<h1>未知</h1>", "<p>未知</p>"))
        Catch ex As Exception
            Check(ex.Message, False)
        Finally
            ' In Finally, so this runs even when a check throws; True also ends child processes.
            server.Kill(True)
        End Try
        IO.Directory.Delete(music, True)
        Console.WriteLine($"{passed} passed, {failed} failed")
        Return If(failed > 0, 1, 0)
    End Function
End Module
