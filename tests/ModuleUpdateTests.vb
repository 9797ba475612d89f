Imports System.IO
Imports Xunit

'ModuleUpdate on lists read through file: addresses, checked against Application.StartupPath,
'the folder of the tests and of the runner beside them.
Public Class ModuleUpdateTests

    Private Shared Function List(ByVal text As String) As String
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, text)
        Return New Uri(file).AbsoluteUri
    End Function

    <Fact>
    Public Sub SortsFilesAndFoldersOntoTheirStacks()
        Dim d As String = Path.GetRandomFileName()
        Dim root As String = Path.Combine(Application.StartupPath, d)
        Directory.CreateDirectory(Path.Combine(root, "old"))
        File.WriteAllText(Path.Combine(root, "same.txt"), "same")
        File.WriteAllText(Path.Combine(root, "changed.txt"), "changed")
        Dim isSuccess As Boolean = True, isUpdated As Boolean = False, msg As String
        msg = ModuleUpdate.getUpdateInfo("user", "password",
            List(d & "\same.txt" & vbTab & LauncherTests.Md5("same") & vbCrLf & d & "\changed.txt" & vbTab & LauncherTests.Md5("other") & vbCrLf & """" & d & "\new" & vbTab & "file.txt""" & vbTab & LauncherTests.Md5("new") & vbCrLf),
            List(d & "\old" & vbTab & d & "\renamed" & vbLf & d & "\gone" & vbTab & d & "\x" & vbLf),
            List(d & "\old" & vbLf & """" & d & "\no more""" & vbLf), 0, """", isSuccess)
        Assert.Equal("", msg)
        Assert.True(isSuccess)

        Dim upToDate As New Stack, needUpdate As New Stack, chgProv As New Stack, outUse As New Stack, noUse As New Stack
        ModuleUpdate.checkUp2Date("""", upToDate, needUpdate, chgProv, outUse, noUse, msg, isUpdated)
        Directory.Delete(root, True)
        Assert.Equal({d & "\same.txt"}, upToDate.ToArray())
        Assert.Equal({d & "\new" & vbTab & "file.txt", d & "\changed.txt"}, needUpdate.ToArray())
        Assert.Equal({d & "\old", d & "\renamed"}, chgProv.Pop())
        Assert.Equal(0, chgProv.Count)
        Assert.Equal({d & "\old"}, outUse.ToArray())
        Assert.Equal({d & "\no more"}, noUse.ToArray())
        Assert.Equal("", msg)
        Assert.False(isUpdated)
    End Sub

    <Fact>
    Public Sub AListThatCannotBeReadFailsWithItsMessage()
        Dim isSuccess As Boolean = True
        Dim msg As String = ModuleUpdate.getUpdateInfo("", "", List(""), "file:///nowhere/list2.txt", "", 0, """", isSuccess)
        Assert.False(isSuccess)
        Assert.Contains("nowhere", msg)
    End Sub

End Class
