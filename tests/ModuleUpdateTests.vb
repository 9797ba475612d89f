Imports System.IO
Imports Xunit

'ModuleUpdate on lists read through file: addresses, checked against Application.StartupPath,
'the tests' folder, where the runner is too.
Public Class ModuleUpdateTests

    Private Shared Function List(ByVal ParamArray lines As String()) As String
        Dim file As String = Path.GetTempFileName()
        ' Lines are joined by CRLF with no final line break, so no lines give an empty file and
        ' therefore an empty list.
        IO.File.WriteAllText(file, String.Join(vbCrLf, lines))
        ' WebClient reads a file: URI the same way as a server address.
        Return New Uri(file).AbsoluteUri
    End Function

    <Fact>
    Public Sub SortsFilesAndFoldersOntoTheirStacks()
        ' checkUp2Date resolves paths against Application.StartupPath, so entries are prefixed
        ' with a random folder d made there.
        Dim d As String = Path.GetRandomFileName(), root As String = Path.Combine(Application.StartupPath, d)
        Directory.CreateDirectory(Path.Combine(root, "old"))
        File.WriteAllText(Path.Combine(root, "same.txt"), "same")
        File.WriteAllText(Path.Combine(root, "changed.txt"), "changed")
        Dim isSuccess As Boolean = True, isUpdated As Boolean = False, msg As String
        ' The third List1 line quotes a name holding a tab, so it is one field with hash "0";
        ' being absent, it needs an update.
        msg = ModuleUpdate.getUpdateInfo("user", "password",
            List(d & "\same.txt" & vbTab & LauncherTests.Md5("same"), d & "\changed.txt" & vbTab & LauncherTests.Md5("other"), """" & d & "\a" & vbTab & "b c""" & vbTab & "0"),
            List(d & "\old" & vbTab & d & "\new", d & "\gone" & vbTab & d & "\x"),
            List(d & "\old", """" & d & "\no more"""), 0, """", isSuccess)
        Assert.True(isSuccess)

        Dim upToDate As New Stack, needUpdate As New Stack, chgProv As New Stack, outUse As New Stack, noUse As New Stack
        ModuleUpdate.checkUp2Date("""", upToDate, needUpdate, chgProv, outUse, noUse, msg, isUpdated)
        ' Deleting before the asserts leaves nothing behind if one of them fails.
        Directory.Delete(root, True)
        Assert.Equal({d & "\same.txt"}, upToDate.ToArray())
        ' Stack.ToArray lists the last pushed item first, so the third entry comes before
        ' changed.txt.
        Assert.Equal({d & "\a" & vbTab & "b c", d & "\changed.txt"}, needUpdate.ToArray())
        ' Only old exists, so gone is not proposed.
        Assert.Equal({New String() {d & "\old", d & "\new"}}, chgProv.ToArray())
        Assert.Equal({d & "\old"}, outUse.ToArray())
        Assert.Equal({d & "\no more"}, noUse.ToArray())
        Assert.Equal("", msg)
    End Sub

    <Fact>
    Public Sub AListThatCannotBeReadFailsWithItsMessage()
        Dim isSuccess As Boolean = True
        ' List1 is empty but readable. List2 names a missing file, so the exception message, which
        ' holds its path, is returned.
        Assert.Contains("nowhere", ModuleUpdate.getUpdateInfo("", "", List(), "file:///nowhere/list2.txt", "", 0, """", isSuccess))
        Assert.False(isSuccess)
    End Sub

End Class
