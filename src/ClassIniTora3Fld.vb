Imports System.Collections.Specialized
Imports System.IO

'フォルダ名称変更情報ファイル（upd_fld.ini / npu_fld.ini）のクラス。
Public Class ClassIniTora3Fld

    Public sUpdaterDir As String 'アップデータのあるサブフォルダ名称

    Public Sub New(ByVal path As String)
        ' A file without UpdaterDir leaves sUpdaterDir empty, and a missing file makes
        ' File.ReadAllLines throw.
        sUpdaterDir = If(ReadIni(path)("UpdaterDir"), "")
    End Sub

    'key=value の行を読む（キーの大文字小文字は区別しない）。[section] 行と ; のコメント行のキーは読まれない。
    Friend Shared Function ReadIni(ByVal path As String) As NameValueCollection
        Dim values As New NameValueCollection()
        For Each line As String In File.ReadAllLines(path)
            ' A [section] line has no "=" and is dropped; a ";User=x" line is stored under the key
            ' ";User", so it never answers a lookup for User.
            If line.IndexOf("=") < 0 Then Continue For
            ' Splitting at the first "=" keeps any later ones in the value: " user = b=c " gives
            ' key "user" and value "b=c". A repeated key keeps its last value.
            values(line.Substring(0, line.IndexOf("=")).Trim()) = line.Substring(line.IndexOf("=") + 1).Trim()
        Next
        Return values
    End Function

End Class
