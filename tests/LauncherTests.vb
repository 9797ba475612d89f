Imports System.IO
Imports System.Threading
Imports Xunit

'tora3aux.exe run as the program is run: copied with FileDownload.exe into a new folder and
'started as a process. The application that a config names is a script that writes its folder
'and arguments to out.txt beside itself.
Public Class LauncherTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a fresh instance for each test, so each test gets its own folder, which Dispose
    ''' deletes with everything written into it.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Dir)
        For Each exe As String In {"tora3aux.exe", "FileDownload.exe"}
            ' Both programs run from Dir, so Dir is the program folder they check and update.
            File.Copy(Path.Combine(Application.StartupPath, exe), Path.Combine(Dir, exe), True)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    Private Function Write(ByVal name As String, ByVal text As String) As String
        Dim target As String = Path.Combine(Dir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        File.WriteAllText(target, text)
        Return target
    End Function

    'Writes a config whose Execute is a script in the folder app; returns the config's path.
    Private Function Config(ByVal name As String, ByVal app As String, Optional ByVal lines As String = "") As String
        ' The script writes its working folder and then each argument in brackets, one per line,
        ' so a and "b c" give "[a]" and "[b c]". Writing out.tmp and then renaming it keeps
        ' Started from reading a half-written out.txt.
        Dim script As String = Write(app & "/app.sh", "#!/bin/sh" & vbLf & "{ pwd; printf '[%s]\n' ""$@""; } > out.tmp; mv out.tmp out.txt" & vbLf)
        ' The script must be executable to be started as Execute, which needs chmod on the test
        ' host.
        Process.Start("chmod", "+x " & script).WaitForExit()
        Return Write(name, "Execute=" & script & vbLf & lines)
    End Function

    Private Sub Run(ByVal args As String)
        Using launcher As Process = Process.Start(Path.Combine(Dir, "tora3aux.exe"), args)
            ' The launcher must exit within 60 seconds. The application it starts may still be
            ' running, which is why Started polls.
            Assert.True(launcher.WaitForExit(60000))
        End Using
    End Sub

    'What the application wrote, once it has run; Nothing when it was not started.
    Private Function Started(ByVal app As String) As String
        Dim out As String = Path.Combine(Dir, app, "out.txt")
        ' Polls 30 times at 100 ms, about three seconds, and finds out.txt only if the application
        ' ran with its own folder as its working folder.
        For i As Integer = 1 To 30
            If File.Exists(out) Then Return File.ReadAllText(out)
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub UpdatesTheFolderThenStartsTheApplicationWithTheArguments()
        Write("same.txt", "local")
        Write("server/same.txt", "changed on the server, but the list says the local copy is up to date")
        Write("server/new dir/got.txt", "got")
        ' same.txt is listed with the hash of its local text, so it stays even though the server
        ' copy differs. The quoted name holds a space and is missing locally, so it is fetched
        ' from the folder of the list's address.
        Dim list As String = Write("server/list1.txt", "same.txt" & vbTab & Md5("local") & vbLf & """new dir\got.txt""" & vbTab & Md5("got") & vbLf)
        Dim conf As String = Config("tora3.ini", "app", "List1=" & New Uri(list).AbsoluteUri)

        ' Arguments after MyConf: reach the application, with "b c" as one argument.
        Run("""MyConf:" & conf & """ a ""b c""")
        Assert.Equal(Path.Combine(Dir, "app") & vbLf & "[a]" & vbLf & "[b c]" & vbLf, Started("app"))
        Assert.Equal("got", File.ReadAllText(Path.Combine(Dir, "new dir", "got.txt")))
        Assert.Equal("local", File.ReadAllText(Path.Combine(Dir, "same.txt")))

        File.Delete(Path.Combine(Dir, "app", "out.txt"))
        File.Delete(Path.Combine(Dir, "new dir", "got.txt"))
        ' MyConf:NoExec still lets the missing file be downloaded but keeps the application from
        ' starting. out.txt was deleted first so an old one cannot pass.
        Run("""MyConf:" & conf & """ MyConf:NoExec a")
        Assert.True(File.Exists(Path.Combine(Dir, "new dir", "got.txt")))
        Assert.Null(Started("app"))

        File.Delete(Path.Combine(Dir, "new dir", "got.txt"))
        File.Delete(Path.Combine(Dir, "server", "new dir", "got.txt"))
        ' got.txt is now missing both locally and on the server, so the download fails, and with
        ' no Offline key the application must not start.
        Run("""MyConf:" & conf & """")
        Assert.Null(Started("app"))
    End Sub

    <Fact>
    Public Sub PicksTheConfigOfTheUpdaterFolderOrTheOneGivenByMyConf()
        Write("upd_fld.ini", "UpdaterDir=u")
        Write("npu_fld.ini", "UpdaterDir=n")
        Config("u/tora3.ini", "t")
        Config("u/npu.ini", "p")
        Config("n/tora3.ini", "n")
        Dim mine As String = Config("mine.ini", "m")

        ' With no arguments, upd_fld.ini names folder u and its tora3.ini wins over npu.ini. Later
        ' runs pick npu.ini next, then the folder named by npu_fld.ini, while MyConf: overrides
        ' all of them.
        Run("")
        Assert.NotNull(Started("t"))
        File.Delete(Path.Combine(Dir, "u", "tora3.ini"))
        Run("")
        Assert.NotNull(Started("p"))
        File.Delete(Path.Combine(Dir, "upd_fld.ini"))
        Run("")
        Assert.NotNull(Started("n"))
        Run("MyConf:" & mine)
        Assert.NotNull(Started("m"))
    End Sub

    <Fact>
    Public Sub ReaderSkipsSectionsAndCommentsAndReadsAbsentKeysAsEmpty()
        Dim ini As New ClassIniTora3(Write("c.ini", "[tora3]" & vbLf & ";User=x" & vbLf & " user = b=c " & vbLf))
        ' The section line and the ";User=x" line set nothing. The key matches without regard to
        ' case and keeps "=" in its value, and absent keys read as "" and 0.
        Assert.Equal({"b=c", "", "0"}, {ini.sUser, ini.sList1, ini.nOffline.ToString()})
    End Sub

    ''' <summary>
    ''' Hashes the UTF-8 bytes, which File.WriteAllText writes without a byte order mark, so it
    ''' matches Md5Of of the written file.
    ''' </summary>
    Friend Shared Function Md5(ByVal text As String) As String
        Using hash As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))).Replace("-", "")
        End Using
    End Function

End Class
