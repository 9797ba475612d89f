'Tora3 のconfigureクラス（tora3.ini / npu.ini, または MyConf: で指定したファイル）。
Public Class ClassIniTora3

    Public sUser As String 'アップデートサーバーのユーザー名
    Public sPassword As String 'アップデートサーバーのパスワード
    Public sList1 As String 'ファイル一覧のアドレス
    Public sList2 As String 'フォルダ名称変更一覧のアドレス
    Public sList3 As String '使用しなくなったフォルダ一覧のアドレス
    Public nOffline As Integer '1 ならオフラインでも起動する
    Public sAppName As String 'アプリケーション名称
    Public sExecute As String '起動するアプリケーション

    Public Sub New(ByVal path As String)
        ' Keys match without regard to case, and a key the file lacks comes back as Nothing, which
        ' each If(..., "") below turns into an empty string.
        Dim ini = ClassIniTora3Fld.ReadIni(path)
        sUser = If(ini("User"), "")
        sPassword = If(ini("Password"), "")
        sList1 = If(ini("List1"), "")
        sList2 = If(ini("List2"), "")
        sList3 = If(ini("List3"), "")
        ' Val gives 0 for an absent or non-numeric value and reads only the leading number, so
        ' "1x" gives 1.
        nOffline = CInt(Val(ini("Offline")))
        sAppName = If(ini("AppName"), "")
        sExecute = If(ini("Execute"), "")
    End Sub

End Class
