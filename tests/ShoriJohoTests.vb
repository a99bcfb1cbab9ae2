' Processing requests to the claims reception service: CallSendShoriJoho.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a new instance, and xUnit calls Dispose after it; the shared SilentModeManager
''' flags and stored sessions are static, which is why the assembly attribute above turns off
''' parallel test runs.
''' </summary>
Public Class ShoriJohoTests
    Implements IDisposable

    ''' <summary>
    ''' Builds a new one-entry dictionary on every call; its notice number "N0001" is what the
    ''' refused-download test expects to see echoed in MessageNaiyou.
    ''' </summary>
    Private Shared Function Notice() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"oshiraseBangou", "N0001"}}
    End Function

    ''' <summary>
    ''' Passing Nothing turns silent mode off and clears the password; any other value turns it on
    ''' with that password, and ignoreWarning is only set to True to get past the double-login
    ''' warning.
    ''' </summary>
    Private Shared Sub Silent(password As String, Optional ignoreWarning As Boolean = False)
        SilentModeManager.silentModeFlag = password IsNot Nothing
        SilentModeManager.password = password
        SilentModeManager.ignoreWarningFlag = ignoreWarning
    End Sub

    ''' <summary>
    ''' Reads the first row of the ShoriKekkaJouhou table, so it throws if the response has no such
    ''' table or the table has no rows.
    ''' </summary>
    Private Shared Function Row(res As NetworkLogic.Response) As DataRow
        Return res.DataSet.Tables("ShoriKekkaJouhou").Rows(0)
    End Function

    ''' <summary>
    ''' Resets silent mode and drops both users' sessions so that a login stored by one test cannot
    ''' change the path taken by the next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Silent(Nothing)
        SessionManager.ClearSession("user1")
        SessionManager.ClearSession("user2")
    End Sub

    <Fact>
    Public Sub NoneIsRefusedBeforeAnythingIsSent()
        Assert.Throws(Of ArgumentNullException)(Function() NetworkLogic.CallSendShoriJoho(ProcessName.None))
    End Sub

    <Fact>
    Public Sub CallersCheckStopsTheNoticeRequests()
        ' No ReceptionServer is started here, and the delegate refuses every call: the download
        ' reports "0002" with the notice number in its message, while the read-state update still
        ' reports "0001".
        Dim refuse As RenkeiDataDelegate = Function(d, id) False

        Dim res = NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseTempuFileDownload, Notice(), "user1", False, renkeiDataDelegate:=refuse)
        Assert.Equal("0002", Row(res)("KekkaCode"))
        Assert.Equal("S1DSM3011E", Row(res)("MessageId"))
        Assert.Contains("N0001", CStr(Row(res)("MessageNaiyou")))

        res = NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseKidokuJouhouKoushin, Notice(), "user1", False, renkeiDataDelegate:=refuse)
        Assert.Equal("0001", Row(res)("KekkaCode"))
    End Sub

    <Fact>
    Public Sub DownloadsTheNoticeThenReusesTheSession()
        Using New ReceptionService.ReceptionServer(ConstNetwork.URL)
            Silent("password1")
            Dim res = NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseTempuFileDownload, Notice(), "user1")
            Assert.Equal("0001", Row(res)("KekkaCode"))
            Dim attachment = res.DataSet.Tables("TempuFile").Rows(0)
            Assert.Equal("oshirase.txt", attachment("FileName"))
            Assert.StartsWith("お知らせ", Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(attachment("FileData")))))
            Assert.Equal("password1", SessionManager.GetSession("user1").password)

            ' Without the stored session this would meet the login dialog or the double-login warning.
            Silent(Nothing)
            ' Runs on another thread and waits at most 30 seconds, so a dialog blocking the call
            ' fails the test instead of hanging it.
            Dim second = Task.Run(Function() NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseKidokuJouhouKoushin, Notice(), "user1"))
            Assert.True(second.Wait(30000), "a dialog is waiting")
            Assert.Equal("0001", Row(second.Result)("KekkaCode"))
        End Using
    End Sub

    <Fact>
    Public Sub DoubleLoginAndWrongPassword()
        Using New ReceptionService.ReceptionServer(ConstNetwork.URL)
            Silent("password2")
            ' The first call logs user2 in and stores a session, so the second call in silent mode
            ' without ignoreWarning hits the double-login warning and comes back cancelled.
            NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseKidokuJouhouKoushin, Notice(), "user2")
            Dim res = NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseKidokuJouhouKoushin, Notice(), "user2")
            Assert.True(res.CancelFlag)
            Assert.Equal("S1MNM5C30W", Row(res)("MessageId"))

            Silent("password2", True)
            res = NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseKidokuJouhouKoushin, Notice(), "user2")
            Assert.Equal("0001", Row(res)("KekkaCode"))
            Assert.NotNull(SessionManager.GetSession("user2"))

            ' A wrong password gives "0002" and also removes the session that the previous call
            ' stored.
            Silent("wrong")
            res = NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseKidokuJouhouKoushin, Notice(), "user2")
            Assert.Equal("0002", Row(res)("KekkaCode"))
            Assert.Null(SessionManager.GetSession("user2"))
        End Using
    End Sub

    ''' <summary>
    ''' Answers the next request on the service's URL with this reply, as another server would.
    ''' </summary>
    Private Shared Function SendTo(contentType As String, body As String, Optional status As Integer = 200, Optional delay As Integer = 0, Optional timeOut As Integer = 10000) As NetworkLogic.Response
        ' The listener takes the service's own URL, so it must not run while a ReceptionServer is
        ' up; the background task answers exactly one request, and the listener stops when the
        ' Using block ends after the call returns.
        Using listener As New HttpListener
            listener.Prefixes.Add(ConstNetwork.URL)
            listener.Start()
            Task.Run(Sub()
                         Dim context = listener.GetContext()
                         Threading.Thread.Sleep(delay)
                         context.Response.StatusCode = status
                         context.Response.ContentType = contentType
                         Dim bytes = Text.Encoding.UTF8.GetBytes(body)
                         context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                         context.Response.Close()
                     End Sub)
            Silent("password1")
            Return NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseKidokuJouhouKoushin, Notice(), "user1", False, timeOut:=timeOut)
        End Using
    End Function

    <Fact>
    Public Sub RepliesOtherThanTheServicesXml()
        ' An HTML error page does not throw: it becomes a "0002" result whose message carries the
        ' page's text.
        Dim html = Row(SendTo("text/html", "<html><body>ISF-IWH 内部エラー</body></html>"))
        Assert.Equal("0002", html("KekkaCode"))
        Assert.Equal("S1DSM2002E", html("MessageId"))
        Assert.Contains("ISF-IWH", CStr(html("MessageNaiyou")))

        ' Plain text, truncated XML and a 500 status with an empty body each surface as a
        ' WebException instead of a result row.
        Assert.Throws(Of WebException)(Function() SendTo("text/plain", "0001"))
        Assert.Throws(Of WebException)(Function() SendTo("text/xml", "<Response><ShoriKekkaJouhou>"))
        Assert.Throws(Of WebException)(Function() SendTo("text/xml", "", status:=500))

        ' The reply is delayed 3000 ms against a 500 ms timeout, so the call gives up first and
        ' reports it as a "0002" row with S1ACM0001E.
        Dim slow = Row(SendTo("text/xml", "", delay:=3000, timeOut:=500))
        Assert.Equal("0002", slow("KekkaCode"))
        Assert.Equal("S1ACM0001E", slow("MessageId"))
    End Sub
End Class
