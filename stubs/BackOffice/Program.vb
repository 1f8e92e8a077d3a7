' 店舗バックオフィス(ホストシステム)の代わり。
' 作業フォルダを監視し、PMHost (002) と AlreLor (003) が置く要求ファイル <種別><端末3桁>.xml を受け付けて
' <種別><端末3桁>.acc を作り、自分の状態から ret<端末3桁>.xml を(一時名で書いてから改名して)返す。
' 起動: mono BackOffice.exe <作業フォルダ> [データファイル(既定: exe と同じ場所の backoffice.xml)]
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program

    ''' <summary>
    ''' 受け付ける要求の種別。mif は状態通知のみ(.acc も ret も返さない)。
    ''' </summary>
    Private ReadOnly RequestName As New Regex("^(coi|coc|cop|cof|coa|mif|cor|cco|ccr|cir|cci|mci|vmm|cia|dci|dwi|gri|eor|tvq|tve|tvc|tva|ccp|cic|cij|col|gim)(\d{3})\.xml$")

    Private WorkPath As String
    Private Desk As Desk

    Function Main(args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: mono BackOffice.exe <workfolder> [datafile]")
            Return 2
        End If
        WorkPath = Path.GetFullPath(args(0))
        Dim datafile As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "backoffice.xml"))
        Directory.CreateDirectory(WorkPath)
        Desk = New Desk(WorkPath, datafile)
        Desk.LayStaticFiles()
        Console.WriteLine("BackOffice ready: {0} ({1})", WorkPath, datafile)

        ' 処理済みの要求: ファイル名 → 書込時刻。ファイルが消えたら忘れる(同じ名前で次の要求が来る)。
        Dim handled As New Dictionary(Of String, DateTime)
        Do
            Dim present As New HashSet(Of String)
            For Each f In New DirectoryInfo(WorkPath).GetFiles("*.xml")
                Dim m As Match = RequestName.Match(f.Name)
                If Not m.Success Then Continue For
                present.Add(f.Name)
                Dim seen As DateTime
                If handled.TryGetValue(f.Name, seen) AndAlso seen = f.LastWriteTimeUtc Then Continue For
                Dim req As XmlDocument = LoadRequest(f.FullName)
                If req Is Nothing Then Continue For
                handled(f.Name) = f.LastWriteTimeUtc
                Handle(m.Groups(1).Value, m.Groups(2).Value, req, f)
            Next
            For Each n In handled.Keys.Where(Function(k) Not present.Contains(k)).ToList()
                handled.Remove(n)
            Next
            Thread.Sleep(50)
        Loop
    End Function

    Private Function LoadRequest(ByVal file As String) As XmlDocument
        Try
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                doc.Load(fs)
            End Using
            Return doc
        Catch ex As Exception
            ' 書込中か、読む前に消された
            Return Nothing
        End Try
    End Function

    Private Sub Handle(ByVal kind As String, ByVal term As String, ByVal req As XmlDocument, ByVal f As FileInfo)
        Dim root As XmlElement = req.DocumentElement
        Dim fields As New Dictionary(Of String, String)
        For Each n As XmlNode In root.ChildNodes
            If TypeOf n Is XmlElement Then fields(n.Name) = n.InnerText
        Next
        Console.WriteLine("{0:HH:mm:ss.fff} {1} <{2}> {3}", DateTime.Now, f.Name, root.Name, String.Join(" ", fields.Select(Function(kv) kv.Key & "=" & kv.Value)))

        If kind = "mif" Then
            Desk.TerminalStatus(fields)
            Try
                f.Delete()
            Catch ex As Exception
            End Try
            Return
        End If

        File.WriteAllText(Path.Combine(WorkPath, kind & term & ".acc"), "")
        Dim ans As Answer
        Try
            ans = Desk.Reply(kind, root.Name, Integer.Parse(term), fields)
        Catch ex As Exception
            Console.WriteLine("  error: {0}", ex.Message)
            ans = New Answer(12, "要求の内容が不正です。")
        End Try
        WriteResult(term, f.Name, ans)
        Console.WriteLine("  -> {0} {1}", ans.Code, ans.Message)
    End Sub

    ''' <summary>
    ''' ret&lt;端末&gt;.xml を一時名 ret&lt;端末&gt;.tmp に書いてから改名する。
    ''' </summary>
    Private Sub WriteResult(ByVal term As String, ByVal processed As String, ByVal ans As Answer)
        Dim tmp As String = Path.Combine(WorkPath, "ret" & term & ".tmp")
        Dim ret As String = Path.Combine(WorkPath, "ret" & term & ".xml")
        Dim settings As New XmlWriterSettings With {.Encoding = New UTF8Encoding(True), .Indent = True}
        Using w As XmlWriter = XmlWriter.Create(tmp, settings)
            w.WriteStartDocument()
            w.WriteStartElement("OrderResult")
            w.WriteElementString("ResultCode", ans.Code.ToString())
            w.WriteElementString("Description", ans.Message)
            w.WriteElementString("ProcessedTime", DateTime.Now.ToString("yyyyMMddHHmmss"))
            w.WriteElementString("ProcessedFile", processed)
            w.WriteStartElement("Data")
            If ans.Blocks.Count > 0 Then
                For Each b In ans.Blocks
                    w.WriteStartElement(b.Key)
                    For Each kv In b.Value
                        w.WriteElementString(kv.Key, kv.Value)
                    Next
                    w.WriteEndElement()
                Next
            Else
                For Each kv In ans.Data
                    w.WriteElementString(kv.Key, kv.Value)
                Next
            End If
            w.WriteEndElement()
            w.WriteEndElement()
        End Using
        If File.Exists(ret) Then File.Delete(ret)
        File.Move(tmp, ret)
    End Sub

End Module
