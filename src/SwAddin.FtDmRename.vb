' Runs the batch feature and dimension rename command. After a license check it requires the
' active document to have no unsaved changes and offers to save it. It then reads setting.xml
' beside the DLL to get the log file path, and opens the rename dialog modally with the
' application and that path.
Option Strict Off
Option Explicit On

Imports System
Imports SolidWorksTools
Imports SolidWorksTools.File
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SldWorks = SolidWorks.Interop.sldworks.SldWorks
Imports System.Runtime.InteropServices
Partial Public Class SwAddin

    Public Sub SWFtDmRename()

        'ライセンスチェック
        If MTimeCheck.LicCheck(False) = False Then
            MsgBox("ライセンスの取得ができないため実行できません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
            Exit Sub
        End If

        'アクティブドキュメントの保存状態確認
        Dim swModel As ModelDoc2 = Nothing
        Try
            swModel = TryCast(iSwApp.ActiveDoc, ModelDoc2)
            If swModel Is Nothing Then
                Exit Sub
            End If

            ' GetSaveFlag is True while there are unsaved changes. Yes saves and checks the flag
            ' again, No or Cancel stops, and a save that leaves changes stops the command with a
            ' message.
            If swModel.GetSaveFlag() Then
                If MessageBox.Show("開いているファイルが保存されていません。" & vbCrLf & "保存した状態から起動する必要があります。" & vbCrLf & "ファイルを保存しますか？", "フィーチャー名/寸法名一括変更", MessageBoxButtons.YesNoCancel) = DialogResult.Yes Then
                    Dim lErrors As Integer = 0
                    Dim lWarnings As Integer = 0
                    swModel.Save3(0, lErrors, lWarnings)
                    If swModel.GetSaveFlag() Then
                        MessageBox.Show("ファイルが保存されていません。", "フィーチャー名/寸法名一括変更")
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' Any error while reading or saving the document ends the command without a message.
            Exit Sub
        Finally
            If swModel IsNot Nothing Then
                ' The document reference is released here on every path; the dialog gets only the
                ' application and must fetch the document itself.
                Marshal.ReleaseComObject(swModel)
                swModel = Nothing
            End If
        End Try

        '### 2016/9/2 ユーザー用設定ファイルパスチェック処理追加 ここから ###

        'dll配置コンポーネントフォルダパス取得
        Dim sDllPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location

        '設定ファイルパス取得 ※文字列で "\" と "/" が混在しているための対応
        Dim SettingFilePath As String = System.IO.Path.GetDirectoryName(sDllPath) + "\setting.xml"

        Dim LogFilePath As String = ""

        '設定ファイル読込処理
        Dim msg As String = ReadSettingXML(SettingFilePath, LogFilePath)

        ' A non-empty result is an error message from ReadSettingXML; LogFilePath is then still
        ' empty, and the dialog is not opened.
        If msg.Length > 0 Then
            MessageBox.Show(msg, "フィーチャー名/寸法名一括変更")
            Exit Sub
        End If


        '### 2016/9/2 ユーザー用設定ファイルパスチェック処理追加 ここまで ###

        'フィーチャー名寸法名一括変更ダイアログ起動
        Using FeatureDimDlg As New FtDmRenameDialog(iSwApp, LogFilePath)
            FeatureDimDlg.ShowDialog()
        End Using

    End Sub

End Class
