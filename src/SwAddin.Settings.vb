' Reads the log file path from the add-in's XML settings file and makes sure that log file exists.
' When the file is new, it creates the folder, writes a first timestamped line and grants Everyone
' full control. Errors come back as a message string instead of an exception, and an empty string
' means success.
#Region "Import Directives"
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Security
Imports System.Security.Principal
Imports System.Security.AccessControl
#End Region

Partial Public Class SwAddin

#Region " 設定ファイル読込処理 "

    ''' <summary>
    ''' 設定用xmlファイルを読み取り
    ''' </summary>
    ''' <param name="XMLFilePath">読み取る設定用xmlファイルのフルパス</param>
    ''' <param name="LogFilePath">設定用ファイルに記載されているログファイルフルパス</param>
    ''' <returns>失敗時はエラーメッセージ 成功時は空文字</returns>
    ''' <remarks></remarks>
    Private Function ReadSettingXML(ByVal XMLFilePath As String, ByRef LogFilePath As String) As String

        Try

            'Xmlドキュメント作成
            Dim xDoc As New XmlDocument()
            Dim strLogFilePath As String = ""
            'ファイル読み込み
            xDoc.Load(XMLFilePath)

            'ルートタグ取得
            Dim elem As XmlElement = xDoc.DocumentElement

            'タグ名で検索　子タグを取得
            Dim collection As XmlNodeList = elem.GetElementsByTagName("Log")

            ' GetElementsByTagName searches all descendants, so the first <Log> anywhere under the
            ' root is used, and within it the first <LogFilePath>, whose text becomes the path.
            If collection.Count > 0 Then

                Dim oneElem As XmlElement = CType(collection.Item(0), XmlElement)
                Dim ColElements As XmlNodeList = oneElem.GetElementsByTagName("LogFilePath")
                If ColElements.Count > 0 Then
                    Dim sElement As XmlElement = CType(ColElements.Item(0), XmlElement)
                    strLogFilePath = sElement.InnerText
                Else
                    Return "設定用xmlファイルにログファイルのパス用のタグ<LogFilePath>がありません。"
                End If
            Else
                Return "設定用xmlファイルにログファイルのパス用のタグ<Log>がありません。"
            End If

            ' ログファイルのフォルダパス取得
            Dim logFolderPath As String = Path.GetDirectoryName(strLogFilePath)

            'ログパスファイルの存在判定 なければ作成
            If File.Exists(strLogFilePath) = False Then
                'ログファイルフォルダパスが存在しない場合はフォルダ作成
                If Directory.Exists(logFolderPath) = False Then
                    ' Folder failure and file failure return separate messages, and both return
                    ' before LogFilePath is assigned.
                    Try
                        Directory.CreateDirectory(logFolderPath)
                    Catch ex As Exception
                        '失敗時はエラー終了
                        Return "ログファイル保存先のフォルダを作成できません。"
                    End Try
                End If
                ' An existing log file is left untouched; only a newly created one gets the header
                ' line and the access rule.
                Try
                    'フォルダ作成できている時はログファイル作成
                    Using swi As New StreamWriter(strLogFilePath, False, Encoding.UTF8)
                        swi.WriteLine(Now.ToString("yyyy年MM月dd日 HH時mm分ss秒") & " ログファイル作成")
                        swi.Close()
                    End Using

                    'ログファイルのフルコントロール付与
                    Dim logfileinfo As FileInfo = New FileInfo(strLogFilePath)
                    Dim fAccess As FileSecurity = logfileinfo.GetAccessControl()
                    ' The rule is added to the file's existing access list rather than replacing
                    ' it, and the list is then written back to the file.
                    Dim fAccessRule = New FileSystemAccessRule("Everyone", FileSystemRights.FullControl, AccessControlType.Allow)
                    fAccess.AddAccessRule(fAccessRule)
                    logfileinfo.SetAccessControl(fAccess)

                Catch ex As Exception
                    Return "ログファイルの作成中に例外発生" & vbCrLf & ex.Message
                End Try
            End If

            ' The ByRef output is set only here, so every error return leaves the caller's value
            ' unchanged.
            LogFilePath = strLogFilePath

        Catch ex As Exception
            Return "設定用xmlファイルを読み取り時に例外発生" & vbCrLf & ex.Message
        End Try

        'エラー用文字列
        Return ""

    End Function

#End Region


End Class
