' Adds missing settings to the application's config file without changing values that already
' exist. Update backs the file up, calls CheckAndUpdate once per required setting, reloads
' My.Settings if anything was added, and then deletes the backup. CheckAndUpdate loads and saves
' the whole XML document for each setting, counts additions in the shared _UpdateCounter, and
' restores the backup if the write fails. Update must run first, because it sets the path, backup
' path and writer settings that CheckAndUpdate reads.
Imports System.IO
Imports System.Xml
Imports System.Configuration

Public Class ConfigUpdate

    Public Shared _Path As String
    Public Shared _BackupPath As String
    ''' <summary>
    ''' Reset to 0 by Update and raised by CheckAndUpdate for each setting actually written; any
    ''' value above 0 triggers the settings reload.
    ''' </summary>
    Public Shared _UpdateCounter As Integer
    Public Shared _XmlWriterSettings As XmlWriterSettings

    Public Shared Sub Update()
        _Path = Path.Combine(Util.AppPath, "SELNOTIA.exe.config")
        _BackupPath = Path.Combine(Util.AppPath, "_SELNOTIA.execonig")
        _UpdateCounter = 0

        _XmlWriterSettings = New XmlWriterSettings()
        _XmlWriterSettings.Indent = True
        _XmlWriterSettings.NewLineOnAttributes = False
        _XmlWriterSettings.OmitXmlDeclaration = False
        _XmlWriterSettings.NewLineHandling = NewLineHandling.None

        ' 更新前にバックアップを作成する
        If Not File.Exists(_BackupPath) Then
            File.Copy(_Path, _BackupPath)
        End If

        ' Scope 2 targets applicationSettings, and each call adds its setting only when no setting
        ' of that name exists, so values already in the file are left as they are.
        CheckAndUpdate(2, "CATHelpDesc", "String", "次の番号へご連絡ください。\n\nCARDNETサービスデスク\nTEL.0120-800-661\n\n富士通ヘルプデスク\nTEL.0120-995-639")
        CheckAndUpdate(2, "CATTerminalNo", "String", "XXXXX-XXX-XXXXX")
        CheckAndUpdate(2, "EnableZeroPayment", "String", "False")
        CheckAndUpdate(2, "PosUrl", "String", "http://192.168.1.11:8080")

        ' 追加があれば設定を読み直す
        If _UpdateCounter > 0 Then
            ' RefreshSection makes the next read go back to the file and Reload reapplies it to
            ' My.Settings, so the added defaults take effect in this run.
            ConfigurationManager.RefreshSection("applicationSettings/SELNOTIA.My.MySettings")
            My.Settings.Reload()
            Logger.WriteTrace("Config", "Reload...")
        End If

        ' バックアップを削除する
        For retry As Integer = 1 To 5
            Try
                File.Delete(_BackupPath)
                Exit For
            Catch ex As Exception
                Logger.WriteTrace("Config", "BackupFile delete ex={0}", ex.ToString())
                If retry = 5 Then
                    Logger.WriteTrace("Config", "BackupFile delete failed")
                End If
            End Try
        Next
    End Sub

    Public Shared Sub CheckAndUpdate(ByVal scope As Integer, ByVal name As String, ByVal [type] As String, ByVal value As String)
        Dim doc As New XmlDocument()
        doc.Load(_Path)

        Dim node As XmlNode = Nothing
        Dim parentPath As String = ""

        ' Scope 1 looks under userSettings and scope 2 under applicationSettings, and the setting
        ' is matched by its name attribute.
        Select Case scope
            Case 1
                node = doc.DocumentElement.SelectSingleNode(String.Format("/configuration/userSettings/SELNOTIA.My.MySettings/setting[@name='{0}']", name))
                parentPath = "/configuration/userSettings/SELNOTIA.My.MySettings"
            Case 2
                node = doc.DocumentElement.SelectSingleNode(String.Format("/configuration/applicationSettings/SELNOTIA.My.MySettings/setting[@name='{0}']", name))
                parentPath = "/configuration/applicationSettings/SELNOTIA.My.MySettings"
        End Select

        ' 設定が存在しない場合のみ追加する
        If node Is Nothing Then
            Try
                Logger.WriteTrace("Config", "AddConfig({0} / {1} / {2})", name, [type], value)

                Dim settingElement As XmlElement = doc.CreateElement("setting")
                settingElement.SetAttribute("name", name)
                settingElement.SetAttribute("serializeAs", [type])

                Dim valueElement As XmlElement = doc.CreateElement("value")
                valueElement.InnerText = value
                settingElement.AppendChild(valueElement)

                ' The new setting is appended as the last child of the settings section, and the
                ' whole document is then rewritten with the indenting writer settings.
                doc.DocumentElement.SelectSingleNode(parentPath).AppendChild(settingElement)

                Using writer As XmlWriter = XmlWriter.Create(_Path, _XmlWriterSettings)
                    doc.Save(writer)
                End Using

                _UpdateCounter += 1
            Catch ex As Exception
                ' バックアップから復元する
                File.Copy(_BackupPath, _Path, True)
                Logger.WriteTrace("ERROR", ex.Message)
                Logger.WriteTrace("ERROR", ex.StackTrace)
            End Try
        End If
    End Sub

End Class
