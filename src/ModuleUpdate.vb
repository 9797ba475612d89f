Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

'UpdateProg.NET の処理：アップデートサーバーのディレクトリ構成要求ファイルを読み、プログラムのフォルダと照らし合わせる。
'一覧は一行一件、項目はタブ区切り。半角スペースやタブを含む名称は HttpQuotations で囲む。
Public Module ModuleUpdate

    ''' <summary>
    ''' Each entry holds the fields of one list line. getUpdateInfo replaces these lists and
    ''' checkUp2Date reads them, so getUpdateInfo must be called first.
    ''' </summary>
    Private Files As New List(Of String()) 'List1: 相対パス, MD5
    Private FldChanges As New List(Of String()) 'List2: 旧フォルダ, 新フォルダ
    Private FldUnused As New List(Of String()) 'List3: 使用しなくなったフォルダ

    'List1..List3 のうち指定されたものを読み込む。読めなければ isSuccess を False にしてエラーの内容を返す。
    Public Function getUpdateInfo(ByVal sUser As String, ByVal sPassword As String, ByVal sList1 As String, ByVal sList2 As String, ByVal sList3 As String, ByVal nOffline As Integer, ByVal HttpQuotations As String, ByRef isSuccess As Boolean) As String
        Try
            Using client As New WebClient()
                client.Credentials = New NetworkCredential(sUser, sPassword)
                client.Encoding = Encoding.UTF8
                Files = ReadList(client, sList1, HttpQuotations)
                FldChanges = ReadList(client, sList2, HttpQuotations)
                FldUnused = ReadList(client, sList3, HttpQuotations)
            End Using
            Return ""
        Catch ex As Exception
            isSuccess = False
            Return ex.Message
        End Try
    End Function

    Private Function ReadList(ByVal client As WebClient, ByVal address As String, ByVal HttpQuotations As String) As List(Of String())
        Dim entries As New List(Of String())
        ' An empty address, which ClassIniTora3 gives for an absent key, yields an empty list
        ' without any request.
        If address = "" Then Return entries
        ' Splitting on both CR and LF with empty entries removed handles CRLF and LF lists alike
        ' and drops blank lines.
        For Each line As String In client.DownloadString(address).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim fields As New List(Of String), field As New StringBuilder(), quoted As Boolean = False
            For Each c As Char In line
                ' The quote character toggles quoting and is not kept, so a tab inside quotes
                ' stays in the field: "d\a<TAB>b c"<TAB>0 gives {"d\a<TAB>b c", "0"}.
                If c = HttpQuotations Then
                    quoted = Not quoted
                ElseIf c = vbTab AndAlso Not quoted Then
                    fields.Add(field.ToString())
                    field.Clear()
                Else
                    field.Append(c)
                End If
            Next
            ' The last field has no tab after it, so a line with n unquoted tabs gives n+1 fields.
            fields.Add(field.ToString())
            entries.Add(fields.ToArray())
        Next
        Return entries
    End Function

    'プログラムのフォルダを一覧と照らし合わせ、各スタックに振り分ける。
    Public Sub checkUp2Date(ByVal HttpQuotations As String, ByVal FilesUpToDate As Stack, ByVal FilesNeedUpdate As Stack, ByVal FldChgProv As Stack, ByVal FldOutUseTbl As Stack, ByVal FldNoUseTbl As Stack, ByRef msg As String, ByRef isUpdated As Boolean)
        ' List paths are relative to the program's folder and are appended after this backslash.
        Dim root As String = Application.StartupPath & "\"
        For Each entry As String() In Files
            Try
                ' A missing file needs an update. The hash is compared case-insensitively with
                ' Md5Of's uppercase hex, and entry(1) is read only when the file exists, so a
                ' one-field line throws only then.
                If File.Exists(root & entry(0)) AndAlso String.Compare(Md5Of(root & entry(0)), entry(1), True) = 0 Then
                    FilesUpToDate.Push(entry(0))
                    'アップデートモジュールがすでに更新されている
                    If String.Compare(entry(0), "FileDownload.exe", True) = 0 Then isUpdated = True
                Else
                    FilesNeedUpdate.Push(entry(0))
                End If
            Catch ex As Exception
                ' A failing entry goes onto no stack, and msg keeps only the last error.
                msg = ex.Message
            End Try
        Next
        For Each entry As String() In FldChanges
            ' The whole old/new pair is pushed when the old folder exists; the new folder is not
            ' checked.
            If Directory.Exists(root & entry(0)) Then FldChgProv.Push(entry)
        Next
        For Each entry As String() In FldUnused
            If Directory.Exists(root & entry(0)) Then FldOutUseTbl.Push(entry(0)) Else FldNoUseTbl.Push(entry(0))
        Next
    End Sub

    Private Function Md5Of(ByVal path As String) As String
        Using md5 As MD5 = MD5.Create(), stream As FileStream = File.OpenRead(path)
            ' Gives 32 uppercase hex digits without dashes, the same form as the tests' Md5.
            Return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "")
        End Using
    End Function

End Module
