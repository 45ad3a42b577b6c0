' Lets the user point the upgrade at an existing installation folder, logging each step through
' the upgrade worker it is given. On load it shows the folder already held in slot 0 of the shared
' folder array and prefills the entry with the product folder under Program Files, if that folder
' exists. Continue checks that the entry holds the expected conf and mdb folders and files. It
' then stores the entry in slot 0, or in slot 1 when slot 0 already holds a different folder, and
' sets the result to OK. Exit sets Cancel after the user confirms.
Imports System.IO

Public Class frmInstallDir

    ''' <summary>
    ''' Upgrade worker passed to the constructor; every log line from this form goes through its
    ''' WriteLog.
    ''' </summary>
    Dim ugWork As ClsUpGrade

    Public Sub New(ByVal paraUgWork As ClsUpGrade)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        ugWork = paraUgWork
    End Sub

    Private Sub frmInstallDir_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If Common.InstallDir(0) <> String.Empty Then
                ' Mid from position 1 with length Len minus one drops the last character. For
                ' example, C:\Old\iTERAN\ is shown as C:\Old\iTERAN. This branch runs only for a
                ' non-empty value, so the length is never negative.
                lblInstallPath.Text = "既に見つかったiTERANのフォルダ : " & Mid(Common.InstallDir(0), 1, Len(Common.InstallDir(0)) - 1)
            Else
                lblInstallPath.Text = String.Empty
            End If
            'iTERANの初期インストール先フォルダをデフォルト値として設定
            Dim auPath As String = _
                        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), iteran)

            If Directory.Exists(auPath) Then
                txtAppPath.Text = auPath
            End If

            Me.Visible = True
        Catch ex As Exception
            ugWork.WriteLog("ンストールフォルダ選択画面ロードエラー", False)
            ' On a load failure the result is set to Cancel and the form is closed before the
            ' exception is rethrown.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
            Throw ex
        End Try

    End Sub


    Private Sub lnkDirPath_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkDirPath.LinkClicked
        Try
            Dim s As String = String.Empty
            s = txtAppPath.Text.Trim
            Dim dlg As New FolderBrowserDialog()
            dlg.Description = iteran & "インストールフォルダ選択"
            dlg.ShowNewFolderButton = False
            ' An existing entry seeds the starting folder. A nonexistent entry is ignored and the
            ' dialog opens at its default, while an empty entry roots the tree at My Computer.
            If s <> String.Empty Then
                If Directory.Exists(s) Then
                    dlg.SelectedPath = s
                End If
            Else
                dlg.RootFolder = Environment.SpecialFolder.MyComputer
            End If

            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                txtAppPath.Text = dlg.SelectedPath
            End If
            dlg.Dispose()
        Catch ex As Exception
            'システムエラー
            MsgBox("フォルダ指定エラー" & vbCrLf & ex.Message.ToString & vbCrLf & ex.StackTrace.ToString, _
                    MsgBoxStyle.Critical, "フォルダ指定エラー")
        End Try

    End Sub

    Private Sub btnContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContinue.Click
        Try
            Dim errMsg As String = String.Empty
            Dim auPath As String = txtAppPath.Text
            If auPath.Equals(String.Empty) Then
                MsgBox(iteran & "インストールフォルダが入力されていません", MsgBoxStyle.Exclamation, "フォルダ指定なし")
                Exit Sub
            End If

            If Not Directory.Exists(auPath) Then
                MsgBox("入力されたフォルダは存在しません", MsgBoxStyle.Exclamation, "フォルダ入力エラー")
                Exit Sub
            End If


            ' SelectDirCheck fills errMsg with one line per missing folder or file, and the
            ' message shows it as returned.
            If Not SelectDirCheck(auPath, errMsg) Then
                MsgBox("入力されたフォルダは" & vbCrLf _
                       & iteran & "のインストールフォルダとして認識できませんでした" & vbCrLf _
                       & "以下のファイル・フォルダが存在しません" & vbCrLf _
                       & errMsg _
                       , MsgBoxStyle.Exclamation, "フォルダ入力エラー")
                Exit Sub
            Else

                ' Slot 0 is empty when no installation was found earlier, so the choice fills it.
                ' Otherwise the choice goes to slot 1, unless it names the same folder as slot 0.
                If Common.InstallDir(0) = String.Empty Then
                    Common.InstallDir(0) = auPath
                Else
                    ' Slot 0 and the entry are compared without a trailing separator and regardless
                    ' of case, as Windows names folders. A match means the user picked the
                    ' installation already found, and the dialog stays open for another choice.
                    If auPath.TrimEnd(Path.DirectorySeparatorChar).Equals(Common.InstallDir(0).TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                        MsgBox("入力されたフォルダはバージョン5のインストールフォルダです" & vbCrLf _
                               & "バージョン5より古いバージョンのインストールフォルダを選択してください" _
                               , MsgBoxStyle.Exclamation, "フォルダ入力エラー")
                        Exit Sub
                    Else
                        Common.InstallDir(1) = auPath
                    End If
                End If
            End If


            ' Every path that reaches this line has stored the folder in slot 0 or slot 1.
            Me.DialogResult = Windows.Forms.DialogResult.OK

        Catch ex As Exception
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End Try


    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Dim rc As MsgBoxResult
        rc = MsgBox("アップグレードを中止します" & vbCrLf & _
                    "よろしいですか？", _
                    MsgBoxStyle.YesNo, _
                    "アップグレード中止")
        If rc = MsgBoxResult.Yes Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when errMsg is still empty after both checks. Each folder is tested before
    ''' its file, so a missing folder is reported without the file inside it. Both pairs are always
    ''' tested, so errMsg can hold up to two lines. For example, a root containing conf\iTeran.xml
    ''' but no mdb folder yields one line naming root\mdb and returns False.
    ''' </summary>
    Private Function SelectDirCheck(ByVal dirPath As String, ByRef errMsg As String) As Boolean

        Dim dirMdb As String
        Dim dirConf As String
        Dim fileMdb As String
        Dim fileConf As String
        Try
            dirMdb = Path.Combine(dirPath, MDB_DIR)
            dirConf = Path.Combine(dirPath, CONF_DIR)
            fileMdb = Path.Combine(dirMdb, ITERAN_MDB)
            fileConf = Path.Combine(dirConf, ITERAN_XML)
            errMsg = String.Empty

            ugWork.WriteLog("ユーザ選択フォルダ：" & dirPath, False)
            ugWork.WriteLog("ユーザ選択フォルダチェック開始", False)
            If Not Directory.Exists(dirConf) Then
                errMsg = errMsg & "[" & dirConf & "]フォルダが存在しません" & vbCrLf
                ugWork.WriteLog("ユーザ選択フォルダ認識エラー：[" & dirConf & "]フォルダが存在しません", False)
            ElseIf Not File.Exists(fileConf) Then
                errMsg = errMsg & "[" & fileConf & "]が存在しません" & vbCrLf
                ugWork.WriteLog("ユーザ選択フォルダ認識エラー：[" & fileConf & "]が存在しません", False)
            End If

            If Not Directory.Exists(dirMdb) Then
                errMsg = errMsg & "[" & dirMdb & "]フォルダが存在しません" & vbCrLf
                ugWork.WriteLog("ユーザ選択フォルダ認識エラー：[" & dirMdb & "]フォルダが存在しません", False)
            ElseIf Not File.Exists(fileMdb) Then
                errMsg = errMsg & "[" & fileMdb & "]が存在しません" & vbCrLf
                ugWork.WriteLog("ユーザ選択フォルダ認識エラー：[" & fileMdb & "]が存在しません", False)
            End If

            If errMsg = String.Empty Then
                ugWork.WriteLog("ユーザ選択フォルダチェック終了：" & iteran & "フォルダとして認識されました", False)
                Return True
            Else
                ugWork.WriteLog("ユーザ選択フォルダチェック終了：" & iteran & "フォルダとして認識できませんでした", False)
                Return False
            End If
        Catch ex As Exception
            ' The exception text is appended to any lines already collected, and False is
            ' returned, so the caller still reports a failure.
            errMsg = errMsg & "Exception：" & ex.Message
            Return False
        End Try
    End Function

End Class
