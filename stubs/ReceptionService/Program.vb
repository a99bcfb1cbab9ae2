' Stand-in for the claims reception service, which can't be had here; not the real service.
' Written from what NetworkLogic sends and reads: it takes the form that the library POSTs and
' answers text/xml with the table ShoriKekkaJouhou (KekkaCode 0001 ok / 0002 error, MessageId,
' MessageNaiyou). Accounts ("userId=password" lines) are read from accounts.txt, and notices from
' notices/<oshiraseBangou>/<attachment>, both in the folder of this program.
'   ReceptionService.exe <prefix>     e.g. http://localhost:8790/uketsuke/
Public Class ReceptionServer
    Implements IDisposable

    Private ReadOnly listener As New HttpListener
    Private ReadOnly folder As String = Path.GetDirectoryName(New Uri(GetType(ReceptionServer).Assembly.CodeBase).LocalPath)
    Private ReadOnly accounts As New Dictionary(Of String, String)
    Private ReadOnly loggedIn As New HashSet(Of String)
    Private ReadOnly readNotices As New HashSet(Of String)

    Public Shared Sub Main(args As String())
        Using New ReceptionServer(args(0))
            Console.WriteLine("Listening on " & args(0) & "; press Enter to stop.")
            Console.ReadLine()
        End Using
    End Sub

    Public Sub New(prefix As String)
        For Each line In File.ReadAllLines(Path.Combine(folder, "accounts.txt"))
            If line.Contains("=") Then accounts(line.Substring(0, line.IndexOf("="c))) = line.Substring(line.IndexOf("="c) + 1)
        Next
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Text.Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim bytes = Text.Encoding.UTF8.GetBytes(Answer(ReadForm(body)).ToString())
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Shared Function ReadForm(body As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each pair In body.Split("&"c)
            Dim i = pair.IndexOf("="c)
            If i > 0 Then form(Decode(pair.Substring(0, i))) = Decode(pair.Substring(i + 1))
        Next
        Return form
    End Function

    Private Shared Function Decode(text As String) As String
        Return Uri.UnescapeDataString(text.Replace("+", " "))
    End Function

    Private Function Answer(form As Dictionary(Of String, String)) As XElement
        SyncLock loggedIn
            If Field(form, "uji.verb") <> "doJigyoushoRenkei" Then Return Result("0002", "STUB0001E", "未対応の要求です。")
            Dim userId = Field(form, "userId")
            If Not accounts.ContainsKey(userId) OrElse accounts(userId) <> Field(form, "password") Then
                Return Result("0002", "STUB0002E", "ユーザIDまたはパスワードが正しくありません。")
            End If
            If Field(form, "sessionYuukouFlag") = "0" AndAlso loggedIn.Contains(userId) AndAlso Field(form, "nijuuLoginKeikokuMushiFlag") <> "1" Then
                Return Result("0002", "S1MNM5C30W", "このユーザIDは既にログインしています。続行しますか。")
            End If
            loggedIn.Add(userId)

            Dim bango = Field(form, "oshiraseBangou")
            Dim notice = Path.Combine(folder, "notices", bango)
            Dim known = bango <> "" AndAlso Directory.Exists(notice)
            Select Case Field(form, "shoriMei")
                Case "OshiraseTempuFileDownload"
                    If Not known Then Exit Select
                    Dim reply = Result("0001", Nothing, Nothing)
                    For Each attachment In Directory.GetFiles(notice)
                        reply.Add(New XElement("TempuFile", New XElement("FileName", Path.GetFileName(attachment)), New XElement("FileData", Convert.ToBase64String(File.ReadAllBytes(attachment)))))
                    Next
                    Return reply
                Case "OshiraseKidokuJouhouKoushin"
                    If Not known Then Exit Select
                    readNotices.Add(bango)
                    Return Result("0001", Nothing, Nothing)
                Case Else
                    Return Result("0002", "STUB0003E", "未対応の処理名です。")
            End Select
            Return Result("0002", "STUB0004E", "お知らせ番号が見つかりません。")
        End SyncLock
    End Function

    Private Shared Function Field(form As Dictionary(Of String, String), name As String) As String
        Return If(form.ContainsKey(name), form(name), "")
    End Function

    Private Shared Function Result(kekkaCode As String, messageId As String, messageNaiyou As String) As XElement
        Dim row As New XElement("ShoriKekkaJouhou", New XElement("KekkaCode", kekkaCode))
        If messageId IsNot Nothing Then row.Add(New XElement("MessageId", messageId), New XElement("MessageNaiyou", messageNaiyou))
        Return New XElement("Response", row)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
