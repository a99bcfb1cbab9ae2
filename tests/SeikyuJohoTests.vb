' Submitting claim files through the signing tool: SendSeikyuJoho.
Public Class SeikyuJohoTests

    ''' <summary>
    ''' Under HKEY_LOCAL_MACHINE, so changing it needs administrator rights. The stub tool's
    ''' /register writes its path to the same key, value Path.
    ''' </summary>
    Private Const ToolKey As String = "SOFTWARE\kaigo\eSeikyuClient\S1CLOfficeClient"

    ''' <summary>
    ''' Runs the test with TEMP at a new folder, the tool path registered as given (Nothing: none)
    ''' and silent mode on with this password; puts all back afterwards.
    ''' </summary>
    Private Shared Sub WithTool(toolPath As String, password As String, test As Action(Of String))
        ' The old TEMP is kept so that Finally can restore it. GetTempPath is read before TEMP
        ' changes, so the new folder lies under the previous temp folder.
        Dim temp = Environment.GetEnvironmentVariable("TEMP")
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        ' The registered path is saved first. When none was registered it is Nothing, and
        ' restoring it deletes the value.
        Dim registered = RegistryUtil.GetValue(ToolKey, "Path")
        Try
            Environment.SetEnvironmentVariable("TEMP", folder)
            SetToolPath(toolPath)
            ' Silent mode makes the library take this password instead of showing a login dialog.
            SilentModeManager.silentModeFlag = True
            SilentModeManager.password = password
            test(folder)
        Finally
            ' These are shared statics, so they are reset even when an assertion fails, to keep
            ' later tests free of them.
            SilentModeManager.silentModeFlag = False
            SilentModeManager.password = Nothing
            SetToolPath(registered)
            Environment.SetEnvironmentVariable("TEMP", temp)
            Directory.Delete(folder, True)
        End Try
    End Sub

    Private Shared Sub SetToolPath(value As String)
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ToolKey)
            ' The False argument makes a missing value no error.
            If value Is Nothing Then key.DeleteValue("Path", False) Else key.SetValue("Path", value)
        End Using
    End Sub

    ''' <summary>
    ''' Submits claim files of these names, written into the folder, as user1.
    ''' </summary>
    Private Shared Function Send(folder As String, ParamArray names As String()) As ResultClass.SendResultData
        Dim files As New List(Of String)
        Dim dataShubetsu As New Dictionary(Of String, List(Of String))
        For Each name In names
            files.Add(Path.Combine(folder, name))
            ' The content is arbitrary. What matters is that each file exists before the
            ' submission, because the stub tool answers 4097 for a listed file that is missing.
            File.WriteAllText(files.Last(), "1,2,3")
            ' Add throws on a repeated name, so each name must be distinct.
            dataShubetsu.Add(name, New List(Of String) From {"7111", "請求書"})
        Next
        ' Every call uses the same office number, prefecture "13", processing month "202611",
        ' claim kind "0", one month "202610", and 請求書 counted once per file.
        Return NetworkLogic.SendSeikyuJoho("1234567890", "13", files, "202611", "0", New List(Of String) From {"202610"},
                                           New Dictionary(Of String, Integer) From {{"請求書", names.Length}}, dataShubetsu, "user1")
    End Function

    ''' <summary>
    ''' The tool is expected beside the library's DLL, where ConstPath.LibraryFolder points.
    ''' </summary>
    Private Shared ReadOnly Tool As String = Path.Combine(ConstPath.LibraryFolder, "S1CLOfficeClient.exe")

    <Fact>
    Public Sub SubmitsTwoFilesThroughTheTool()
        WithTool(Tool, "password1", Sub(folder)
                                        Dim res = Send(folder, "a.csv", "b.csv")
                                        Assert.Equal("user1", res.userID)
                                        Assert.Equal("password1", res.password)
                                        ' Fourteen digits, the yyyyMMddHHmmss form in which the
                                        ' stub writes the last connection time.
                                        Assert.Matches("^\d{14}$", res.lastConnectTime)
                                        Assert.False(res.HasLoginError)
                                        ' Only the claim files may remain in the TEMP folder. Any
                                        ' work folder made during the submission must already be
                                        ' removed.
                                        Assert.Empty(Directory.GetDirectories(folder))
                                    End Sub)
    End Sub

    <Fact>
    Public Sub ToolsLoginErrorComesBack()
        ' An empty password makes the stub tool exit with 1 and STUB1001E. That must come back as
        ' Error with HasLoginError set.
        WithTool(Tool, "", Sub(folder)
                               Dim res = Send(folder, "a.csv")
                               Assert.Equal([Enum].Result.Error, res.result)
                               Assert.Equal("STUB1001E", res.messageId)
                               Assert.Equal("ユーザIDまたはパスワードがありません。", res.message)
                               Assert.True(res.HasLoginError)
                           End Sub)
    End Sub

    <Fact>
    Public Sub FailsWithoutTempFolderOrToolPath()
        WithTool(Nothing, "password1", Sub(folder)
                                           ' No tool path is registered, so the submission fails
                                           ' with DataAccessException.
                                           Assert.Throws(Of DataAccessException)(Function() Send(folder, "a.csv"))
                                           Environment.SetEnvironmentVariable("TEMP", Path.Combine(folder, "missing"))
                                           ' TEMP now names a folder that does not exist, and the
                                           ' tool path is still unregistered; the call must again
                                           ' end in DataAccessException.
                                           Assert.Throws(Of DataAccessException)(Function() Send(folder, "a.csv"))
                                       End Sub)
    End Sub

    ''' <summary>
    ''' Linux passes on only 8 bits of an exit status, so the tool's 4096 and 4097 are read here
    ''' straight from result files that the test writes.
    ''' </summary>
    <Fact>
    Public Sub ReadsTheToolsExitCodes()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        ' The same encrypter encrypts the reply file and is passed to the reader, so both use one
        ' key and IV.
        Dim encrypter As New S1CLEncrypter
        Dim read = Function(exitCode As Integer, hidden As String)
                       ' Recreated on each call because the reader removes the folder, as checked
                       ' below.
                       Directory.CreateDirectory(folder)
                       ' ErrorInfo.xml is written in plain XML with error ID E0. Only the system
                       ' reply is encrypted.
                       File.WriteAllText(Path.Combine(folder, "ErrorInfo.xml"), "<エラー情報><処理結果>" & exitCode & "</処理結果><エラーID>E0</エラーID></エラー情報>")
                       Dim html = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("<html>" & hidden & "</html>"))
                       File.WriteAllText(Path.Combine(folder, "plain.xml"), "<r><gamenHtml>" & html & "</gamenHtml></r>")
                       encrypter.EncryptFile(Path.Combine(folder, "plain.xml"), Path.Combine(folder, "DenshiSeikyuUketsukeReturnEnc.enc"))
                       ' The private shared reader is reached by reflection and called with (exit
                       ' code, folder, encrypter). Its own exceptions arrive wrapped in
                       ' TargetInvocationException.
                       Dim reader = GetType(NetworkLogic).GetMethod("CreateSendResultData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
                       Return DirectCast(reader.Invoke(Nothing, {exitCode, folder, encrypter}), ResultClass.SendResultData)
                   End Function
        Dim input = "<input type=""hidden"" name=""{0}"" value=""{1}"">"

        ' 4096 gives Success. The arrival number and the date, parsed from yyyyMMddHHmmss, come
        ' from the hidden fields, but messageId comes from ErrorInfo's E0, not from the hidden I1.
        Dim res = read(4096, String.Format(input, "toutatsuBangou", "T123") & String.Format(input, "toutatsuNichiji", "20261201102030") & String.Format(input, "messageID", "I1"))
        Assert.Equal([Enum].Result.Success, res.result)
        Assert.Equal("T123", res.arriveNo)
        Assert.Equal(New Date(2026, 12, 1, 10, 20, 30), res.arriveDate)
        Assert.Equal("E0", res.messageId)
        ' Reading the results also deletes the folder.
        Assert.False(Directory.Exists(folder))

        ' 4097 gives FormError, and here both the message ID and the text come from the hidden
        ' fields: E2 rather than E0.
        res = read(4097, String.Format(input, "messageID", "E2") & String.Format(input, "messageNaiyou", "a.csv がありません"))
        Assert.Equal([Enum].Result.FormError, res.result)
        Assert.Equal("E2", res.messageId)
        Assert.Equal("a.csv がありません", res.message)

        ' Exit codes 33 and 45 both give Cancel. Over 8 bits, 4096 would arrive as 0 and 4097 as
        ' 1.
        Assert.Equal([Enum].Result.Cancel, read(33, "").result)
        Assert.Equal([Enum].Result.Cancel, read(45, "").result)
    End Sub
End Class
