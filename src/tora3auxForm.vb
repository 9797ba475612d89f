' Runs an update step before starting an application, then starts that application. It first finds
' the updater folder (optionally renamed through upd_fld.ini or npu_fld.ini), picks the config
' file, and splits the command line into its own MyConf options and arguments to pass through. It
' then loads the config, asks ModuleUpdate for update information, and may run FileDownload.exe as
' a child process and wait for it. The isSuccess flag carries the outcome from one stage to the
' next, and together with noexec and sExecute it decides whether the application is started.
Imports System.IO
Imports System.Text

Public Class tora3auxForm

    <STAThread()> _
    Public Shared Sub Main(ByVal CmdArgs As String())

        Dim ini As ClassIniTora3 'Tora3 のconfigureクラス。
        Dim iniFld As ClassIniTora3Fld = Nothing 'フォルダ名称変更情報クラス。

        Dim HttpQuotations As String = """" 'ディレクトリ名称に含まれる半角スペースやタブを処理するための変数にして初期化。

        Dim isSuccess As Boolean = True 'UpDate処理が成功したかどうかを表すフラグを初期化。
        Dim NoExec As Boolean = False 'アプリケーション起動の処理をしないようにするための MyConf:noexec を指定している場合にtrue

        Dim isUpdated As Boolean = False 'すでにアップデートモジュールが更新されていたかどうか 

        Dim msg As String = "" 'UpdateProg.NET の実行に失敗した以外のエラーメッセージを保持する変数にして初期化。
        Dim myConf As String 'エラー報告・メッセージボックス・各種定数のファイル参照先などに使う定数等の定義

        'UpdatePrg処理関連変数の定義
        Dim FilesUpToDate As New Stack
        Dim FilesNeedUpdate As New Stack
        Dim FldOutUseTbl As New Stack
        Dim FldNoUseTbl As New Stack
        Dim FldChgProv As New Stack

        'フォルダ名称変更情報ファイルを取得する処理
        If File.Exists(Application.StartupPath & "\upd_fld.ini") Then
            'フォルダ名称変更情報ファイルのリネーム v1.1.1.4 より、アップデータの名称によらずこれを利用する。
            iniFld = New ClassIniTora3Fld(Application.StartupPath & "\upd_fld.ini")
        ElseIf File.Exists(Application.StartupPath & "\npu_fld.ini") Then
            '旧標準のままの物には互換性のため一応従っておく
            iniFld = New ClassIniTora3Fld(Application.StartupPath & "\npu_fld.ini")
        End If

        'フォルダ名称の取得
        Dim updDir As String
        ' With no folder ini, the updater folder is the startup folder; otherwise it is the
        ' startup folder's subfolder named by sUpdaterDir.
        If iniFld Is Nothing Then
            '未設定ならカレントディレクトリ
            updDir = Application.StartupPath()
        Else
            'フォルダ名称の変更を反映
            updDir = Application.StartupPath() & "\" & iniFld.sUpdaterDir
        End If

        'コンフィグファイルを取得（2010/09/04 ファイルのリネームに対応, Tora3 の場合）
        If File.Exists(updDir & "\tora3.ini") Then
            ' tora3.ini is preferred; npu.ini is chosen even when it does not exist, and a missing
            ' file is reported below before the program exits.
            myConf = updDir & "\tora3.ini"
        Else
            myConf = updDir & "\npu.ini"
        End If

        'コマンドライン引数で実行している場合の処理。
        Dim asProgArg As New StringBuilder() 'クオートで囲んだ引数を連結するための変数。
        If 0 < CmdArgs.Length() Then
            For Each PlainArg As String In CmdArgs
                ' Only arguments starting with the case-sensitive "MyConf:" prefix are options for
                ' this program, and the seven-character prefix is removed. An existing file path
                ' replaces the config; otherwise "noexec" in any case suppresses the launch, and
                ' any other value is dropped. Every other argument is quoted and appended after a
                ' space, so a b becomes ` "a" "b"`.
                If PlainArg.IndexOf("MyConf:") = 0 Then
                    'MyConf ini ファイル
                    If File.Exists(PlainArg.Substring(7)) Then
                        myConf = PlainArg.Substring(7)
                    Else
                        '自身に対するオプション
                        If PlainArg.Substring(7).ToLower() = "noexec" Then
                            NoExec = True
                        End If
                    End If

                Else
                    'コマンドラインからの引数を取得した処理
                    asProgArg.AppendFormat(" ""{0}""", PlainArg)
                End If
            Next
        End If

        'main processing ---------

        'Config ini をもとにして処理。
        If File.Exists(myConf) Then
            ini = New ClassIniTora3(myConf)
        Else
            MessageBox.Show("設定ファイルが見つかりませんでした。" & vbLf & _
            "プログラムの開発元にお問い合わせください。" & vbLf & vbLf & _
            "（" & myConf & "）", _
             "オンライン自動更新プログラム", MessageBoxButtons.OK, _
             MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
             MessageBoxOptions.DefaultDesktopOnly)
            Exit Sub
        End If

        'UpdateProg.NET Call ディレクトリ構成要求ファイル読み込み処理
        With ini
            ' The returned text is kept in msg so the failure messages below can show it.
            msg = ModuleUpdate.getUpdateInfo(.sUser, .sPassword, .sList1, .sList2, .sList3, .nOffline, HttpQuotations, isSuccess)
        End With


        'update Prg v1.2.0.0 よりネットワークアクセス失敗はエラーとしないが、オフライン起動は許可しない。
        'ただし、Vista 以外では共用エラー扱いとする。
        If (Not isSuccess) AndAlso 6 > System.Environment.OSVersion.Version.Major Then

            'これまでどおりのプログラムの動作
            If ini.nOffline = 1 Then
                'オフラインで実行可の設定の場合の処理
                'プログラム起動の処理を行わないオプションが指定されていない場合、更新失敗のメッセージを出した後に起動する。
                isSuccess = True
                ' Offline use is allowed here, so isSuccess was reset to True and the application
                ' still starts after this message.
                MessageBox.Show( _
                    "更新情報の取得ができませんでした。" & vbLf & _
                    "しばらく経ってからお試し下さい。" & vbLf & _
                    "（" & msg & "）" & vbLf & vbLf & _
                    ini.sAppName & "は起動します。", _
                ini.sAppName & "の更新", MessageBoxButtons.OK, _
                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.DefaultDesktopOnly)
            Else
                'Un OffLine
                MessageBox.Show( _
                "更新情報の取得ができませんでした。" & vbLf & _
                "しばらく経ってからお試し下さい。" & vbLf & _
                "（" & msg & "）" & vbLf & vbLf & _
                "取得できるようになるまで" & ini.sAppName & _
                "は起動できません。", _
                ini.sAppName & "の更新", MessageBoxButtons.OK, _
                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.DefaultDesktopOnly)

                'アプリケーションの終了
                Application.Exit()
                ' The program returns without starting the application, because offline use is not
                ' allowed.
                Exit Sub

            End If

        Else

            '最適なファイルを作る（UpDateProg.NET v1.2.0.0, FileUpd v1.3.0.0 より既存ファイルの世代更新を前提とできる。 個別のファイル成否には関知しない。）
            ModuleUpdate.checkUp2Date(HttpQuotations, FilesUpToDate, FilesNeedUpdate, FldChgProv, FldOutUseTbl, FldNoUseTbl, msg, isUpdated)

            ' The flag is reset here; only the downloader's exit code or an exception can clear it
            ' again.
            isSuccess = True

            'Update Prg Call  （メンテナンスモードのためトランスポート取得に失敗した場合は更新をスキップし強制起動する）
            Try
                ' The downloader runs when FilesUpToDate has entries or the OS major version is
                ' above 5; otherwise the application starts with no download. The config path goes
                ' in a single quoted MyConf: argument so that spaces in it survive, and only exit
                ' code 0 counts as success.
                If 0 < FilesUpToDate.Count OrElse System.Environment.OSVersion.Version.Major > 5 Then
                    'UpdateProg.NET を別プロセス呼び出し。
                    Dim envUpd As Process = Process.Start(System.IO.Path.GetDirectoryName(Application.ExecutablePath()) & "\FileDownload.exe", String.Format("""MyConf:{0}""", myConf))
                    envUpd.WaitForExit()
                    isSuccess = (envUpd.ExitCode = 0)
                    envUpd.Dispose()
                    envUpd = Nothing
                End If
            Catch ex As Exception
                ' If starting or waiting on the downloader throws, nOffline set to 1 still allows
                ' the launch with a warning; any other value blocks it.
                isSuccess = (ini.nOffline = 1)
                If isSuccess Then
                    msg = "更新しませんでした。" & vbLf & _
                        "できるだけ早めに更新して下さい。"

                Else
                    msg = "更新しませんでした。" & vbLf & _
                        "更新が完了するまで" & ini.sAppName & _
                        "は起動できません。"

                End If
                MessageBox.Show(msg, ini.sAppName & "の更新", MessageBoxButtons.OK, _
                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.DefaultDesktopOnly)
            End Try
        End If

        'Exec アプリケーション実行
        If isSuccess AndAlso (Not NoExec) AndAlso ini.sExecute <> "" Then

            Dim myExecute As System.Diagnostics.ProcessStartInfo
            Try
                myExecute = New System.Diagnostics.ProcessStartInfo
                myExecute.FileName = ini.sExecute
                ' Substring(1) removes the leading space added by AppendFormat, so ` "a" "b"`
                ' becomes `"a" "b"`.
                If asProgArg IsNot Nothing AndAlso asProgArg.Length() > 0 Then
                    myExecute.Arguments = asProgArg.ToString().Substring(1)
                End If
                myExecute.WorkingDirectory = System.IO.Path.GetDirectoryName(ini.sExecute)
                myExecute.WindowStyle = ProcessWindowStyle.Normal
                System.Diagnostics.Process.Start(myExecute)

            Catch ex As Exception
                ' A launch failure is only shown; the program then exits as usual.
                MessageBox.Show(ex.Message, "tora3auxForm")
            End Try

        End If

        Application.Exit()

    End Sub

End Class
