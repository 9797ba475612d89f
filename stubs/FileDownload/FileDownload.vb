'Stand-in for the product's downloader FileDownload.exe, which is not part of this project.
'Started by tora3aux.exe as FileDownload.exe "MyConf:<config>", it reads the update lists with
'ModuleUpdate, checks its own folder (that of tora3aux.exe) and downloads each file that needs an
'update from the folder of the List1 address. Exit code: 0 when all went well, 1 when a step failed.
Imports System.IO
Imports System.Net

Module FileDownload

    Function Main(ByVal args As String()) As Integer
        Try
            Dim ini As New ClassIniTora3(args(0).Substring("MyConf:".Length))
            Dim isSuccess As Boolean = True, isUpdated As Boolean = False, msg As String
            Dim FilesNeedUpdate As New Stack
            msg = ModuleUpdate.getUpdateInfo(ini.sUser, ini.sPassword, ini.sList1, ini.sList2, ini.sList3, ini.nOffline, """", isSuccess)
            If Not isSuccess Then Throw New WebException(msg)
            ModuleUpdate.checkUp2Date("""", New Stack, FilesNeedUpdate, New Stack, New Stack, New Stack, msg, isUpdated)
            Using client As New WebClient()
                client.Credentials = New NetworkCredential(ini.sUser, ini.sPassword)
                For Each name As String In FilesNeedUpdate
                    Dim target As String = Path.Combine(Application.StartupPath, name.Replace("\", "/"))
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    client.DownloadFile(New Uri(New Uri(ini.sList1), name.Replace("\", "/")), target)
                Next
            End Using
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
