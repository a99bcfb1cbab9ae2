' Sends requests to the server at ConstNetwork.URL and, separately, hands claim files to an
' external tool. CallSendShoriJoho runs SendShoriJoho first: network check, proxy and silent-mode
' login arguments. It then runs DoUketsukeRenkei: session lookup, login dialog, optional delegate,
' form POST, session update and error dialogs that may retry recursively. It returns a Response or
' throws the exception that Response carries. SendSeikyuJoho copies files into a new temporary
' folder, writes and encrypts XML inputs, runs the registered tool, reads its encrypted results
' into a SendResultData and deletes the folder. SilentModeManager, which suppresses dialogs and
' supplies credentials, and SessionManager are shared by both paths.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Web.HttpUtility
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports TorneLix.DataSetLibrary
Imports TorneLix.DensoSeikyuAPILibrary.ResultClass

''' <summary>
''' Every member is Shared and the class keeps no fields of its own. Shared state lives in
''' SilentModeManager, SessionManager and the files written under the temporary folder.
''' </summary>
Class NetworkLogic

    ''' <summary>
    ''' デリゲート無し版送信処理
    ''' </summary>
    ''' <param name="processName"></param>
    ''' <param name="jigyoshoRenkeiData"></param>
    ''' <param name="userId"></param>
    ''' <param name="requiredLoginFlag"></param>
    ''' <param name="userIdDisableFlag"></param>
    ''' <param name="timeOut"></param>
    ''' <returns></returns>
    Friend Shared Function CallSendShoriJoho(ByVal processName As ProcessName, Optional jigyoshoRenkeiData As Dictionary(Of String, String) = Nothing, Optional userId As String = Nothing, Optional requiredLoginFlag As Boolean = True, Optional userIdDisableFlag As Boolean = False, Optional ByVal renkeiDataDelegate As RenkeiDataDelegate = Nothing, Optional timeOut As Integer = 500000) As Response

        ' ProcessName.None is rejected before any network check or dialog. Every other value is
        ' passed on, and its label is used in the messages built further down.
        If processName = ProcessName.None Then
            Throw New ArgumentNullException("処理名は必須です。")
        End If

        Dim response As Response = Nothing
        'デリゲートにパラメータを渡すため、ネットワーク処理を呼び出し側に分離。
        Try
            ' Exceptions from the whole chain are turned into a Response here, including the
            ' WebException that GetProxySetting throws, so the single rethrow below handles them
            ' all. A WebException also keeps its Status in the Response.
            response = SendShoriJoho(processName, jigyoshoRenkeiData, renkeiDataDelegate, userId, requiredLoginFlag, userIdDisableFlag, timeOut)
        Catch ex As WebException
            response = New Response(Nothing, Nothing, False, ex, ex.Status)
        Catch ex As Exception
            response = New Response(Nothing, Nothing, False, ex)
        End Try
        ' A Response leaves this method only when it carries no exception, so callers see failures
        ' as exceptions and cancellations or server results as a Response. Timeout and HTML-reply
        ' results carry no exception and come back as ordinary responses with result code 0002. A
        ' Nothing from SendShoriJoho is returned as is.
        If response IsNot Nothing AndAlso response.Exception IsNot Nothing Then
            Throw response.Exception
        End If
        Return response
    End Function

    ''' <summary>
    ''' 署名送信処理一覧の呼び出し
    ''' </summary>
    ''' <param name="processName"></param>
    ''' <param name="jigyoshoRenkeiData"></param>
    ''' <param name="renkeiDataDelegate"></param>
    ''' <param name="userId"></param>
    ''' <param name="requiredLoginFlag"></param>
    ''' <param name="userIdDisableFlag"></param>
    ''' <param name="timeOut"></param>
    ''' <returns></returns>
    Private Shared Function SendShoriJoho(ByVal processName As ProcessName, Optional jigyoshoRenkeiData As Dictionary(Of String, String) = Nothing, Optional renkeiDataDelegate As RenkeiDataDelegate = Nothing, Optional userId As String = Nothing, Optional requiredLoginFlag As Boolean = True, Optional userIdDisableFlag As Boolean = False, Optional timeOut As Integer = 500000) As Response
        ' 既存の処理に変更を加えずに、請求処理実行中にアプリケーションが落ちる不具合を回避するための処置
        If jigyoshoRenkeiData Is Nothing Then jigyoshoRenkeiData = New Dictionary(Of String, String)

        ' With no network available the request is never built. A 0002 row naming the process is
        ' created and the dialog is shown at once, in silent mode as well. The Response carries no
        ' exception, so CallSendShoriJoho returns it, and DoUketsukeRenkei is skipped, which also
        ' skips session updates and ErrorHandling.
        If NetworkInterface.GetIsNetworkAvailable = False Then


            Dim resds As ResponseDataSet = New ResponseDataSet
            Dim dr As ResponseDataSet.ShoriKekkaJouhouRow
            dr = resds.ShoriKekkaJouhou.NewShoriKekkaJouhouRow
            With dr
                .KekkaCode = "0002"
                .MessageId = MessageID.S1DSM2001E.ToString
                ' The S1DSM2001E label is a format string, and its placeholder receives the label
                ' of processName.
                .MessageNaiyou = String.Format(LabeledEnumAttribute.GetLabel(MessageID.S1DSM2001E), LabeledEnumAttribute.GetLabel(processName))
                MessageDialog.ShowMessageDialog(.MessageId, .MessageNaiyou)
            End With
            resds.ShoriKekkaJouhou.AddShoriKekkaJouhouRow(dr)

            Dim res As New Response(resds, Nothing, False, Nothing, Nothing)
            Return res
        End If


        'Proxy認証が必要かを判断
        Dim cancelFlag As Boolean = False
        Dim proxy As WebProxy = Nothing
        ' GetProxySetting either returns a proxy or throws. cancelFlag comes back True only when
        ' the proxy login dialog was cancelled, and that case returns a Response with CancelFlag
        ' True and no DataSet.
        proxy = GetProxySetting(cancelFlag)
        If proxy Is Nothing Then
            Return Nothing
        ElseIf cancelFlag Then
            Return New Response(Nothing, Nothing, cancelFlag, Nothing)
        Else
            '事業所連携ここから
            'ログイン情報の整理
            Dim password As String = Nothing
            Dim ignoreDubleLoginFlag As Boolean = False
            Dim existSessionFlag As Boolean = False
            ' Outside silent mode all three values keep their initial values, so the password is
            ' taken later from a stored session or from the login dialog.
            SetUketsukeRenkeiArg(password, ignoreDubleLoginFlag, existSessionFlag)
            Return DoUketsukeRenkei(processName, jigyoshoRenkeiData, proxy, renkeiDataDelegate, userId, password, requiredLoginFlag, userIdDisableFlag, ignoreDubleLoginFlag, existSessionFlag, timeOut)
        End If
    End Function

    ''' <summary>
    ''' Builds the proxy for ConstNetwork.URL from the system default proxy and, when the setting
    ''' proxyAuth is 1, attaches credentials from silent mode or from ProxyForm. A failure to
    ''' resolve the route is raised as a WebException with status SendFailure. CallSendShoriJoho
    ''' catches it into a Response and rethrows it.
    ''' </summary>
    Private Shared Function GetProxySetting(ByRef cancelFlag As Boolean) As WebProxy

        Dim proxy As WebProxy = Nothing
        Try
            Dim myProxyInfo As IWebProxy = WebRequest.DefaultWebProxy()
            Dim myUrl As String = ConstNetwork.URL
            Dim myUri = New Uri(myUrl)
            Dim myProxyUri As Uri = myProxyInfo.GetProxy(myUri)
            ' GetProxy returns the destination URI itself when the address is bypassed, so
            ' equality means a direct connection. In that case New WebProxy() is created with no
            ' Address.
            If myUri = myProxyUri Then
                proxy = New WebProxy()
            Else
                proxy = New WebProxy(myProxyUri)
            End If
        Catch ex As Exception
            Dim msg As String = LabeledEnumAttribute.GetLabel(MessageID.S1CLM0022E)
            Throw New WebException(msg, WebExceptionStatus.SendFailure)
        End Try


        Dim setting As New S1CLOfficeClientSetting
        Dim settingDic As Dictionary(Of String, String) = setting.settingDictionary

        Dim proxyAuth As Boolean = False
        Try
            ' A missing key or a non-numeric value throws and is treated as no proxy
            ' authentication. Only the value 1 enables it, so 0 and 2 both leave it off.
            If CInt(settingDic("proxyAuth")) = 1 Then
                proxyAuth = True
            Else
                proxyAuth = False
            End If
        Catch ex As Exception
            proxyAuth = False
        End Try
        If proxyAuth Then
            Dim dlg As New ProxyForm

            Try
                ' On a direct route Address is Nothing, so reading Host throws. Proxy
                ' authentication then ends in the same S1CLM0022E WebException as a route failure.
                dlg.ProxyServerUrl = proxy.Address.Host
            Catch ex As Exception
                Dim msg As String = LabeledEnumAttribute.GetLabel(MessageID.S1CLM0022E)
                Throw New WebException(msg, WebExceptionStatus.SendFailure)
            End Try

            Dim proxyUserId As String = Nothing
            Dim proxyPassword As String = Nothing
            If SilentModeManager.silentModeFlag Then
                proxyUserId = SilentModeManager.proxyUserId
                proxyPassword = SilentModeManager.proxyPassword
            End If

            ' Silent mode supplies both values. If either is blank, ProxyForm is shown with the ID
            ' prefilled; outside silent mode both are always Nothing, so the form always appears.
            ' On OK both values come from the form; on cancel cancelFlag is set and the caller
            ' returns a cancel Response.
            If String.IsNullOrWhiteSpace(proxyUserId) OrElse String.IsNullOrWhiteSpace(proxyPassword) Then
                dlg.UserId = proxyUserId
                If dlg.ShowDialog = DialogResult.OK Then
                    proxyUserId = dlg.UserId
                    proxyPassword = dlg.Password
                Else
                    cancelFlag = True
                End If
            End If

            ' Credentials are attached even after a cancel. The caller checks cancelFlag and
            ' returns before the proxy is used.
            proxy.Credentials = New NetworkCredential(proxyUserId, proxyPassword)

        End If

        Return proxy
    End Function


    ''' <summary>
    ''' Fills the login arguments only in silent mode. The password comes from SilentModeManager,
    ''' and when warnings are to be ignored both flags become True. That later skips the session
    ''' lookup and the login dialog and sends both request flags as 1.
    ''' </summary>
    Private Shared Sub SetUketsukeRenkeiArg(ByRef password As String, ByRef ignoreDubleLoginFlag As Boolean, ByRef existSessionFlag As Boolean)
        If SilentModeManager.silentModeFlag Then
            password = SilentModeManager.password

            If SilentModeManager.ignoreWarningFlag Then
                ignoreDubleLoginFlag = True
                existSessionFlag = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' 請求送信処理実行
    ''' </summary>
    ''' <param name="processName"></param>
    ''' <param name="jigyoshoRenkeiData"></param>
    ''' <param name="proxy"></param>
    ''' <param name="renkeiDataDelegate"></param>
    ''' <param name="userId"></param>
    ''' <param name="passWord"></param>
    ''' <param name="requiredLoginFlag"></param>
    ''' <param name="userIdDisableFlag"></param>
    ''' <param name="ignoreDubleLoginFlag"></param>
    ''' <param name="existSessionFlag"></param>
    ''' <param name="timeOut"></param>
    ''' <returns></returns>
    Private Shared Function DoUketsukeRenkei(ByVal processName As ProcessName, jigyoshoRenkeiData As Dictionary(Of String, String), ByVal proxy As WebProxy, Optional ByVal renkeiDataDelegate As RenkeiDataDelegate = Nothing, Optional ByVal userId As String = Nothing, Optional ByVal passWord As String = Nothing, Optional requiredLoginFlag As Boolean = True, Optional userIdDisableFlag As Boolean = False, Optional ignoreDubleLoginFlag As Boolean = False, Optional existSessionFlag As Boolean = False, Optional timeOut As Integer = 500000) As Response

        Dim response As Response = Nothing
        ' The copy holds the entries as received, before the delegate or SettingRequestData can
        ' add or overwrite keys in jigyoshoRenkeiData. Retries in ErrorHandling start from this
        ' copy, so the delegate sees the original entries again.
        Dim CloneJigyoshoRenkeiData = New Dictionary(Of String, String)

        For Each kvp As KeyValuePair(Of String, String) In jigyoshoRenkeiData
            CloneJigyoshoRenkeiData.Add(kvp.Key, kvp.Value)
        Next

        'すでにセッションが存在する場合
        CheckSession(requiredLoginFlag, userId, passWord, existSessionFlag)

        'ログインダイアログの表示
        If Not ShowLoginDialog(requiredLoginFlag, ignoreDubleLoginFlag, userIdDisableFlag, existSessionFlag, userId, passWord) Then
            ' Cancelling the login dialog returns a Response with CancelFlag True and no DataSet.
            ' No request is sent and the stored session is left unchanged.
            response = New Response(Nothing, Nothing, True, Nothing)
            Return response
        End If

        'デリゲートが渡された場合の処理を追加
        If Not ExeDelegate(processName, renkeiDataDelegate, jigyoshoRenkeiData, userId, response) Then
            ' When ExeDelegate returns False it has already built the Response, so sending, the
            ' session update and the error dialogs are all skipped.
            Return response
        End If

        ' SendUketsukeRenkei reports transport and parse failures inside the Response instead of
        ' throwing. When a request fails, the code below therefore finds a locally built DataSet
        ' with one result row.
        response = SendUketsukeRenkei(processName, jigyoshoRenkeiData, proxy, userId, passWord, ignoreDubleLoginFlag, existSessionFlag, timeOut)

        response.UserId = userId

        'XMLよりエラーコード及びエラーメッセージの取得
        Dim resds As New ResponseDataSet
        ' Merging with MissingSchemaAction.Ignore keeps only the tables and columns that
        ' ResponseDataSet defines, which turns the untyped DataSet read from XML into typed rows.
        ' At least one ShoriKekkaJouhou row must arrive, because row 0 is read unconditionally.
        resds.Merge(response.DataSet, False, MissingSchemaAction.Ignore)
        Dim kekka As String = resds.ShoriKekkaJouhou(0).KekkaCode
        Dim errCode As String = Nothing
        ' MessageId and MessageNaiyou may be null in a server row. The null checks then leave
        ' errCode and errMsg as Nothing instead of throwing on the typed accessor.
        If Not resds.ShoriKekkaJouhou(0).IsMessageIdNull Then errCode = resds.ShoriKekkaJouhou(0).MessageId
        Dim errMsg As String = Nothing
        If Not resds.ShoriKekkaJouhou(0).IsMessageNaiyouNull Then errMsg = resds.ShoriKekkaJouhou(0).MessageNaiyou

        'セッション情報更新
        If requiredLoginFlag Then UpdateSession(kekka, userId, passWord)

        'エラーハンドリング
        ErrorHandling(kekka, errCode, errMsg, response, processName, CloneJigyoshoRenkeiData, proxy, renkeiDataDelegate, userId, passWord, requiredLoginFlag, userIdDisableFlag, ignoreDubleLoginFlag, existSessionFlag, timeOut)

        ' When ErrorHandling retried or cancelled, response now holds that newer Response, because
        ' ErrorHandling receives it ByRef.
        Return response

    End Function

    ''' <summary>
    ''' ログイン済みか確認
    ''' </summary>
    ''' <param name="requiredLoginFlag"></param>
    ''' <param name="userId"></param>
    ''' <param name="passWord"></param>
    ''' <param name="existSessionFlag"></param>
    Private Shared Sub CheckSession(requiredLoginFlag As Boolean, userId As String, ByRef passWord As String, ByRef existSessionFlag As Boolean)

        ' The session lookup happens only when login is required, no session is assumed and no
        ' password is known. VB's = treats an empty string as equal to Nothing, so an empty
        ' password also triggers it. A found session supplies the password and sets
        ' existSessionFlag, which makes ShowLoginDialog skip the dialog and is sent as
        ' sessionYuukouFlag 1.
        If requiredLoginFlag AndAlso Not existSessionFlag AndAlso passWord = Nothing Then
            Dim sessionInfo As SessionInfo = SessionManager.GetSession(userId)
            If sessionInfo IsNot Nothing Then
                passWord = sessionInfo.password
                existSessionFlag = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' ログインダイアログの表示
    ''' </summary>
    ''' <param name="requiredLoginFlag"></param>
    ''' <param name="ignoreDubleLoginFlag"></param>
    ''' <param name="userIdDisableFlag"></param>
    ''' <param name="existSessionFlag"></param>
    ''' <param name="userId"></param>
    ''' <param name="passWord"></param>
    ''' <returns></returns>
    Private Shared Function ShowLoginDialog(requiredLoginFlag As Boolean, ignoreDubleLoginFlag As Boolean, userIdDisableFlag As Boolean, ByRef existSessionFlag As Boolean, ByRef userId As String, ByRef passWord As String) As Boolean

        ' The dialog appears only when login is required and none of these apply: an existing
        ' session, ignore-warning mode or silent mode. In every other case the current ID and
        ' password pass through unchanged and True is returned.
        If requiredLoginFlag AndAlso Not existSessionFlag AndAlso Not ignoreDubleLoginFlag AndAlso Not SilentModeManager.silentModeFlag Then

            Dim login As New LoginForm

            login.UserId = userId
            ' The ID field is locked only when an ID is already known and userIdDisableFlag is
            ' set. An empty ID stays editable whatever the flag says.
            If String.IsNullOrEmpty(userId) Then
                login.ReadOnlyUserId = False
            Else
                login.ReadOnlyUserId = userIdDisableFlag
            End If

            login.Password = passWord
            login.SendURL = ConstNetwork.URL

            ' OK replaces both ByRef values with what the user entered. Any other dialog result
            ' returns False, which DoUketsukeRenkei turns into a cancel Response.
            If login.ShowDialog() = DialogResult.OK Then
                userId = login.UserId
                passWord = login.Password
            Else
                Return False
            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' デリゲート使用時の処理
    ''' </summary>
    ''' <param name="processName"></param>
    ''' <param name="renkeiDataDelegate"></param>
    ''' <param name="jigyoshoRenkeiData"></param>
    ''' <param name="userId"></param>
    ''' <param name="response"></param>
    ''' <returns></returns>
    Private Shared Function ExeDelegate(ByVal processName As ProcessName, ByVal renkeiDataDelegate As RenkeiDataDelegate, jigyoshoRenkeiData As Dictionary(Of String, String), userId As String, ByRef response As Response) As Boolean

        ' Sending proceeds when there is no delegate or the delegate returns True. When it returns
        ' False, only the two process names below stop the send with a prepared Response; for any
        ' other process name the False is ignored and True is returned.
        If renkeiDataDelegate IsNot Nothing Then

            If Not renkeiDataDelegate.Invoke(jigyoshoRenkeiData, userId) Then
                If processName = ProcessName.OshiraseTempuFileDownload Then
                    Dim resds As ResponseDataSet = New ResponseDataSet
                    Dim dr As ResponseDataSet.ShoriKekkaJouhouRow
                    dr = resds.ShoriKekkaJouhou.NewShoriKekkaJouhouRow
                    With dr
                        .KekkaCode = "0002"
                        .MessageId = MessageID.S1DSM3011E.ToString
                        ' The key oshiraseBangou must be present in jigyoshoRenkeiData. Otherwise
                        ' the lookup throws KeyNotFoundException, which CallSendShoriJoho
                        ' rethrows.
                        .MessageNaiyou = String.Format(LabeledEnumAttribute.GetLabel(MessageID.S1DSM3011E), "お知らせ情報", jigyoshoRenkeiData("oshiraseBangou"))
                    End With
                    resds.ShoriKekkaJouhou.AddShoriKekkaJouhouRow(dr)
                    response = New Response(resds, userId, False, Nothing, Nothing)
                    Return False
                ElseIf processName = ProcessName.OshiraseKidokuJouhouKoushin Then
                    Dim resds As ResponseDataSet = New ResponseDataSet
                    Dim dr As ResponseDataSet.ShoriKekkaJouhouRow
                    dr = resds.ShoriKekkaJouhou.NewShoriKekkaJouhouRow
                    With dr
                        ' This branch reports result code 0001 with no message. DoUketsukeRenkei
                        ' returns it without sending, so no session update or dialog follows.
                        .KekkaCode = "0001"
                    End With
                    resds.ShoriKekkaJouhou.AddShoriKekkaJouhouRow(dr)

                    response = New Response(resds, userId)
                    Return False
                End If

            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' セッション情報更新
    ''' </summary>
    ''' <param name="kekka"></param>
    ''' <param name="userId"></param>
    ''' <param name="passWord"></param>
    Private Shared Sub UpdateSession(kekka As String, userId As String, passWord As String)
        ' Codes 0001 and 0003 store the ID and password as a session for later CheckSession
        ' lookups. Code 0002 removes the session, and any other code leaves it as it is.
        If kekka = "0001" OrElse kekka = "0003" Then
            SessionManager.CreateSession(userId, passWord)
        ElseIf kekka = "0002" Then
            SessionManager.ClearSession(userId)
        End If
    End Sub

    ''' <summary>
    ''' 送信処理のエラー発生時の処理
    ''' </summary>
    ''' <param name="kekka"></param>
    ''' <param name="errCode"></param>
    ''' <param name="errMsg"></param>
    ''' <param name="response"></param>
    ''' <param name="processName"></param>
    ''' <param name="CloneJigyoshoRenkeiData"></param>
    ''' <param name="proxy"></param>
    ''' <param name="renkeiDataDelegate"></param>
    ''' <param name="userId"></param>
    ''' <param name="passWord"></param>
    ''' <param name="requiredLoginFlag"></param>
    ''' <param name="userIdDisableFlag"></param>
    ''' <param name="ignoreDubleLoginFlag"></param>
    ''' <param name="existSessionFlag"></param>
    ''' <param name="timeOut"></param>
    Private Shared Sub ErrorHandling(kekka As String, errCode As String, errMsg As String, ByRef response As Response, processName As ProcessName, CloneJigyoshoRenkeiData As Dictionary(Of String, String), proxy As WebProxy, renkeiDataDelegate As RenkeiDataDelegate, userId As String, passWord As String, requiredLoginFlag As Boolean, userIdDisableFlag As Boolean, ignoreDubleLoginFlag As Boolean, existSessionFlag As Boolean, timeOut As Integer)

        'エラーメッセージ表示
        If kekka = "0002" AndAlso Not SilentModeManager.silentModeFlag Then
            ' Only result code 0002 reaches these dialogs. Rows built in this file store MessageID
            ' names through ToString, so the MessageID cases match them: S1DSM2002E from an HTML
            ' reply, S1ACM0001E from a timeout, S1CLM0015E from other WebExceptions and S1CLM0016E
            ' from unreadable replies. For the last two the Response also carries an exception, so
            ' the dialog appears and CallSendShoriJoho rethrows afterwards. Codes not listed show
            ' nothing.
            Select Case errCode
                Case "S1MNM0030E"
                    '処理中文書の作成進捗表示
                    If MessageDialog.ShowMessageDialog(errCode, errMsg) = DialogResult.OK Then
                        ' The retry passes Nothing for both flags, which Boolean parameters
                        ' receive as False. When login is required, the login dialog therefore
                        ' opens again, prefilled with the current ID and password. Any dialog
                        ' result other than OK keeps the original error Response.
                        response = DoUketsukeRenkei(processName, CloneJigyoshoRenkeiData, proxy, renkeiDataDelegate, userId, passWord, requiredLoginFlag, userIdDisableFlag, Nothing, Nothing, timeOut)
                    End If
                    Return
                Case "S1MNM5C27E"
                    '進捗中ファイルが削除済み
                    MessageDialog.ShowMessageDialog(errCode, errMsg)
                    Return
                Case "S1MNM5C30W"
                    '送信先の職員が一致しない場合に警告
                    If MessageDialog.ShowMessageDialog(errCode, errMsg) = DialogResult.Yes Then
                        ' Accepting the warning resends with ignoreDubleLoginFlag True and resets
                        ' existSessionFlag to False. That skips the login dialog and sends
                        ' nijuuLoginKeikokuMushiFlag 1. Declining replaces the error Response with
                        ' a cancel Response that has no DataSet.
                        response = DoUketsukeRenkei(processName, CloneJigyoshoRenkeiData, proxy, renkeiDataDelegate, userId, passWord, requiredLoginFlag, userIdDisableFlag, True, Nothing, timeOut)
                    Else
                        response = New Response(Nothing, Nothing, True, Nothing)
                    End If
                    Return
                Case "S1MNM5C28E", "S1MNM4C72E"
                    '差出人情報が一致しない場合にエラー
                    MessageDialog.ShowMessageDialog(errCode, errMsg)
                    Return
                Case "S1MNM5C29W", "S1MNM4C74W"
                    '署名年月日が有効期日外である場合に警告
                    If MessageDialog.ShowMessageDialog(errCode, errMsg) = DialogResult.Yes Then
                        ' Accepting resends with existSessionFlag True and keeps the incoming
                        ' ignoreDubleLoginFlag. That skips the session lookup and the login dialog
                        ' and sends sessionYuukouFlag 1. Each retry runs DoUketsukeRenkei in full,
                        ' including its own ErrorHandling, so warnings can be answered again one
                        ' after another.
                        response = DoUketsukeRenkei(processName, CloneJigyoshoRenkeiData, proxy, renkeiDataDelegate, userId, passWord, requiredLoginFlag, userIdDisableFlag, ignoreDubleLoginFlag, True, timeOut)
                    Else
                        response = New Response(Nothing, Nothing, True, Nothing)
                    End If
                    Return
                Case "S1CMM5C01E"
                    MessageDialog.ShowMessageDialog(errCode, errMsg)
                    Return
                Case MessageID.S1DSM2002E.ToString
                    MessageDialog.ShowMessageDialog(errCode, errMsg)
                    Return
                Case MessageID.S1ACM0001E.ToString
                    MessageDialog.ShowMessageDialog(errCode, errMsg)
                    Return
                Case "S1CMM0016S"
                    '正常時の結果表示
                    MessageDialog.ShowMessageDialog(errCode, errMsg)
                    Return
                Case MessageID.S1CLM0015E.ToString
                    MessageDialog.ShowMessageDialog(errCode, errMsg)
                    Return
                Case MessageID.S1CLM0016E.ToString
                    MessageDialog.ShowMessageDialog(errCode, errMsg)
                    Return
            End Select
        ElseIf kekka = "0002" AndAlso SilentModeManager.silentModeFlag Then
            ' In silent mode no dialog is shown. The two warnings mark the existing Response as
            ' cancelled but keep its DataSet. Every other 0002 code leaves the Response unchanged
            ' for the caller to inspect.
            Select Case errCode
                Case "S1MNM5C30W"
                    '送信先の職員が一致しない場合に警告
                    response.CancelFlag = True
                Case "S1MNM5C29W", "S1MNM4C74W"
                    '署名年月日が有効期日外である場合に警告
                    response.CancelFlag = True
            End Select
        End If
    End Sub

    'それぞれの引数追加
    ''' <summary>
    ''' 請求処理の送信
    ''' </summary>
    ''' <param name="processName"></param>
    ''' <param name="jigyoshoRenkeiData"></param>
    ''' <param name="proxy"></param>
    ''' <param name="userId"></param>
    ''' <param name="passWord"></param>
    ''' <param name="ignoreDubleLoginFlag"></param>
    ''' <param name="existSessionFlag"></param>
    ''' <param name="timeOut"></param>
    ''' <returns></returns>
    Private Shared Function SendUketsukeRenkei(processName As ProcessName, JigyoshoRenkeiData As Dictionary(Of String, String), proxy As WebProxy, userId As String, passWord As String, Optional ignoreDubleLoginFlag As Boolean = False, Optional existSessionFlag As Boolean = False, Optional timeOut As Integer = 500000) As Response


        'dicにデータを設定
        SettingRequestData(JigyoshoRenkeiData, "doJigyoushoRenkei", processName.ToString, userId, passWord, Convert.ToInt32(ignoreDubleLoginFlag).ToString, Convert.ToInt32(existSessionFlag).ToString)

        '送信パラメータの設定
        Dim requestParameters As Byte() = ConvertToRequestParameter(JigyoshoRenkeiData)

        'WebRequestオブジェクトの生成
        Dim request As HttpWebRequest = CreateWebRequest(requestParameters.Length, timeOut, proxy)

        ' processNameJP is the display label of the process. It fills the placeholder in the
        ' timeout and unreadable-reply messages.
        Dim processNameJP As String = LabeledEnumAttribute.GetLabel(processName)

        '請求受付システムからの受信
        Dim response As Response = Nothing
        ' SettingRequestData has added the fixed verb doJigyoushoRenkei, the enum name of
        ' processName and both flags as 0 or 1, since Convert.ToInt32 of True gives 1. The same
        ' byte array sets ContentLength and is written as the body, so the declared length matches
        ' what is sent.
        Try
            '請求受付システムに送信
            SendToSeikyuUketsuke(request, requestParameters)

            ' GetResponse throws WebException for timeouts, failed connections and HTTP error
            ' statuses. A reply that does arrive goes to ReceiveFromSeikyuUketsuke, which disposes
            ' it.
            response = ReceiveFromSeikyuUketsuke(request.GetResponse, processNameJP)

        Catch ex As WebException
            ' A timeout becomes an ordinary "0002" result without an exception. Every other
            ' WebException is attached to the Response and is rethrown by CallSendShoriJoho.
            ' An error reply that came with it is closed, which frees its connection.
            If ex.Response IsNot Nothing Then ex.Response.Close()
            If ex.Status = WebExceptionStatus.Timeout Then
                'タイムアウト
                Dim resds As ResponseDataSet = New ResponseDataSet
                Dim dr As ResponseDataSet.ShoriKekkaJouhouRow
                dr = resds.ShoriKekkaJouhou.NewShoriKekkaJouhouRow
                With dr
                    .KekkaCode = "0002"
                    .MessageId = MessageID.S1ACM0001E.ToString
                    .MessageNaiyou = String.Format(LabeledEnumAttribute.GetLabel(MessageID.S1ACM0001E), processNameJP)
                End With
                resds.ShoriKekkaJouhou.AddShoriKekkaJouhouRow(dr)
                response = New Response(resds, Nothing, False, Nothing, Nothing)
            Else
                ' The unformatted S1CLM0015E label becomes both the row message and the exception
                ' message. The original exception is kept as InnerException, so the exception
                ' CallSendShoriJoho rethrows still holds the transport detail.
                Dim exMsg As String = LabeledEnumAttribute.GetLabel(MessageID.S1CLM0015E)
                Dim resds As ResponseDataSet = New ResponseDataSet
                Dim dr As ResponseDataSet.ShoriKekkaJouhouRow
                dr = resds.ShoriKekkaJouhou.NewShoriKekkaJouhouRow
                With dr
                    .KekkaCode = "0002"
                    .MessageId = MessageID.S1CLM0015E.ToString
                    .MessageNaiyou = exMsg
                End With
                resds.ShoriKekkaJouhou.AddShoriKekkaJouhouRow(dr)

                Dim wex As New WebException(exMsg, ex)
                response = New Response(resds, Nothing, False, wex, Nothing)
            End If
        End Try

        Return response
    End Function

    ''' <summary>
    ''' データをHTTPパラメータに変換
    ''' </summary>
    ''' <param name="dic">キー=パラメータ名、値=パラメータ値となっているDictionary</param>
    ''' <returns>UTF-8に変換したHTTPパラメータ文字列</returns>
    ''' <remarks></remarks>
    Private Shared Function ConvertToRequestParameter(dic As Dictionary(Of String, String)) As Byte()

        '送信用リスト作成
        Dim requestList As New List(Of String)
        ' Entries whose value is Nothing are left out entirely. Keys are written as they are and
        ' only values are URL-encoded, as UTF-8 with spaces as +. For example userId "a b" and
        ' password Nothing give the body userId=a+b.
        For Each key As String In dic.Keys
            If dic(key) IsNot Nothing Then
                requestList.Add(key + "=" + UrlEncode(dic(key)))
            End If
        Next

        '送信用文字列作成
        Dim requestSrc As String = String.Join("&", requestList.ToArray)

        'バイト配列に変換
        Return System.Text.Encoding.UTF8.GetBytes(requestSrc)
    End Function

    ''' <summary>
    ''' Dictinaryにキーに紐づく要素が存在するか確認し、無ければ新たに設定する
    ''' </summary>
    Friend Shared Sub SettingDictionary(dic As Dictionary(Of String, String), key As String, value As String)
        ' A Nothing value never overwrites or removes an entry, so an existing key keeps its old
        ' value when the argument is Nothing. Any other value, an empty string included, replaces
        ' the entry or adds a new one.
        If value IsNot Nothing Then
            If dic.ContainsKey(key) = True Then
                dic(key) = value
            Else
                dic.Add(key, value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 送信処理用のパラメータをセットする
    ''' </summary>
    ''' <param name="dic">設定を行う送信用Dictionaryオブジェクト</param>
    ''' <param name="verb">送信処理のURI(jigyousho.renkei、doJigyoushoRenkei,doJigyoushoRenkei.end,saibanzumi.ichiran とか)</param>
    ''' <param name="shoriMei">処理名(通常は送信データのname)</param>
    ''' <param name="userId">ログインID</param>
    ''' <param name="password">パスワード</param>
    ''' <param name="nijuuLoginKeikokuMushiFlag">重複ログイン警告の無視及びセッション無視(0=有効 1=無効)</param>
    ''' <param name="sessionYuukouFlag">セッション状態(0=有効 1=無効)</param>
    ''' <returns></returns>
    ''' <remarks>requestParameterではなく明示的に項目指定で置き換え</remarks>
    Private Shared Function SettingRequestData(dic As Dictionary(Of String, String), Optional verb As String = Nothing, Optional shoriMei As String = Nothing, Optional userId As String = Nothing, Optional password As String = Nothing, Optional nijuuLoginKeikokuMushiFlag As String = Nothing, Optional sessionYuukouFlag As String = Nothing) As Dictionary(Of String, String)

        ' The dictionary is changed in place, and returning it only allows chaining. Arguments
        ' passed as Nothing leave any value that jigyoshoRenkeiData already held for that key.
        SettingDictionary(dic, "uji.verb", verb)
        SettingDictionary(dic, "shoriMei", shoriMei)
        SettingDictionary(dic, "userId", userId)
        SettingDictionary(dic, "password", password)
        SettingDictionary(dic, "nijuuLoginKeikokuMushiFlag", nijuuLoginKeikokuMushiFlag)
        SettingDictionary(dic, "sessionYuukouFlag", sessionYuukouFlag)
        Return dic

    End Function

    ''' <summary>
    ''' WebRequestオブジェクトの生成
    ''' </summary>
    ''' <param name="contentLength">Postするバイト数</param>
    ''' <returns>生成されたWebRequestオブジェクト</returns>
    ''' <remarks></remarks>
    Private Shared Function CreateWebRequest(contentLength As Long, timeout As Integer, proxy As WebProxy) As HttpWebRequest
        '接続先までの設定
        Dim request As HttpWebRequest = CType(WebRequest.Create(ConstNetwork.URL), HttpWebRequest)
        ' Builds a form-encoded POST over HTTP/1.1 with keep-alive. Timeout is in milliseconds and
        ' applies to GetRequestStream and GetResponse, so the default 500000 allows 500 seconds.
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = contentLength
        request.ProtocolVersion = HttpVersion.Version11
        request.KeepAlive = True
        request.Timeout = timeout
        request.Proxy = proxy
        Return request
    End Function

    ''' <summary>
    ''' 請求受付システムに送信
    ''' </summary>
    ''' <param name="request">送信元のWebRequestオブジェクト</param>
    ''' <param name="requestParameter">送信するバイト配列</param>
    ''' <remarks></remarks>
    Private Shared Sub SendToSeikyuUketsuke(request As WebRequest, requestParameter As Byte())
        ' Closing the stream at the end of Using completes the request body, which must happen
        ' before GetResponse is called. A Nothing array writes no bytes.
        Using sendStream As Stream = request.GetRequestStream
            If requestParameter IsNot Nothing Then
                sendStream.Write(requestParameter, 0, requestParameter.Length)
            End If
        End Using
    End Sub

    '200608 毎回異なるServiceURLを取得するため、ServiceURL分を引数から削除。
    ''' <summary>
    ''' 請求受付システムからの受信
    ''' </summary>
    ''' <param name="paramResponse"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ReceiveFromSeikyuUketsuke(paramResponse As WebResponse, processNameJP As String) As Response
        Dim response As Response = Nothing
        ' The reply and its stream are disposed on every branch, so the connection is released
        ' even when parsing fails.
        Using paramResponse
            Using responseStream As Stream = paramResponse.GetResponseStream()

                'XMLが返ってきた場合の処理
                If paramResponse.ContentType.Contains("xml") Then
                    Try
                        Dim bodyStr As String
                        Using sr As StreamReader = New StreamReader(responseStream, System.Text.Encoding.UTF8)
                            bodyStr = sr.ReadToEnd()
                            ' Every line ending becomes CRLF. CRLF and LF are first turned into
                            ' the two characters backslash and n, and those are then all turned
                            ' into CRLF. For example, a CRLF b LF c becomes a CRLF b CRLF c, and a
                            ' literal backslash-n already in the text also becomes CRLF.
                            bodyStr = bodyStr.Replace(ControlChars.CrLf, "\n").Replace(ControlChars.Lf, "\n").Replace("\n", ControlChars.CrLf)
                            Using strReader As New StringReader(bodyStr)
                                Dim ds As DataSet = New DataSet
                                ' ReadXml infers an untyped DataSet from the element structure,
                                ' and DoUketsukeRenkei later merges it into ResponseDataSet.
                                ds.ReadXml(strReader)
                                response = New Response(ds)
                            End Using
                        End Using
                    Catch ex As Exception
                        ' Unreadable XML becomes a 0002 S1CLM0016E row plus a ReceiveFailure
                        ' WebException that carries the reply. ErrorHandling shows the message,
                        ' and CallSendShoriJoho then throws.
                        Dim resds As ResponseDataSet = New ResponseDataSet
                        Dim dr As ResponseDataSet.ShoriKekkaJouhouRow
                        Dim exMsg As String = LabeledEnumAttribute.GetLabel(MessageID.S1CLM0016E)
                        dr = resds.ShoriKekkaJouhou.NewShoriKekkaJouhouRow
                        With dr
                            .KekkaCode = "0002"
                            .MessageId = MessageID.S1CLM0016E.ToString
                            .MessageNaiyou = String.Format(exMsg, processNameJP)
                        End With
                        resds.ShoriKekkaJouhou.AddShoriKekkaJouhouRow(dr)

                        Dim wex As New WebException(String.Format(exMsg, processNameJP), ex, WebExceptionStatus.ReceiveFailure, paramResponse)
                        response = New Response(resds, Nothing, False, wex, WebExceptionStatus.ReceiveFailure)
                    End Try

                    'HTMLが返ってきた場合の処理
                ElseIf paramResponse.ContentType.Contains("html") Then
                    ' whNm starts as ISF and is replaced by the first marker found in the page,
                    ' tested in the order below. A failure while reading keeps the current value,
                    ' and the catch formats the message with it.
                    Dim whNm As String = "ISF"
                    Dim msg As String = LabeledEnumAttribute.GetLabel(MessageID.S1DSM2002E)
                    Try

                        '帳票出力対象を取得
                        Dim html As String = String.Empty
                        Using sr As StreamReader = New StreamReader(responseStream, System.Text.Encoding.UTF8)
                            html = sr.ReadToEnd
                        End Using

                        If html.Contains("ISF-IAP(SHINSEI)") Then
                            whNm = "ISF-IAP(SHINSEI)"
                        ElseIf html.Contains("ISF-IWH") Then
                            whNm = "ISF-IWH"
                        ElseIf html.Contains("ISF-IWS") Then
                            whNm = "ISF-IWS"
                        End If

                        msg = String.Format(msg, whNm)
                    Catch ex As Exception
                        msg = String.Format(msg, whNm)
                    End Try

                    Dim resds As ResponseDataSet = New ResponseDataSet
                    Dim dr As ResponseDataSet.ShoriKekkaJouhouRow
                    dr = resds.ShoriKekkaJouhou.NewShoriKekkaJouhouRow
                    With dr
                        .KekkaCode = "0002"
                        .MessageId = MessageID.S1DSM2002E.ToString
                        .MessageNaiyou = msg
                    End With
                    resds.ShoriKekkaJouhou.AddShoriKekkaJouhouRow(dr)

                    ' No exception is attached and CancelFlag is False. CallSendShoriJoho
                    ' therefore returns this as an ordinary 0002 result after ErrorHandling shows
                    ' S1DSM2002E.
                    response = New Response(resds, Nothing, Nothing, Nothing)

                    'それ以外の場合はエラー
                Else
                    ' Any other content type is treated as an unreadable reply. The actual content
                    ' type is placed into the exception message through the ContentType label.
                    Dim resds As ResponseDataSet = New ResponseDataSet
                    Dim dr As ResponseDataSet.ShoriKekkaJouhouRow
                    dr = resds.ShoriKekkaJouhou.NewShoriKekkaJouhouRow
                    With dr
                        .KekkaCode = "0002"
                        .MessageId = MessageID.S1CLM0016E.ToString
                        .MessageNaiyou = String.Format(LabeledEnumAttribute.GetLabel(MessageID.S1CLM0016E), processNameJP)
                    End With
                    resds.ShoriKekkaJouhou.AddShoriKekkaJouhouRow(dr)
                    Dim mes As String = String.Format(LabeledEnumAttribute.GetLabel(MessageID.ContentType), paramResponse.ContentType)
                    Dim wex As New WebException(mes, WebExceptionStatus.ReceiveFailure)
                    response = New Response(resds, Nothing, False, wex, WebExceptionStatus.ReceiveFailure)
                End If
            End Using
        End Using
        Return response
    End Function

    'ここから署名送信
    Friend Class SendInfo
        ''' <summary>
        ''' Derived from kubun: the value 0 gives S001, and any other value, Nothing included, gives
        ''' 0001. The parameter file uses it for both of its version elements, and the definition
        ''' XML uses it for the procedure version.
        ''' </summary>
        Friend ReadOnly Property soshinKubun() As String
            Get

                If kubun = "0" Then
                    Return "S001"
                Else
                    Return "0001"
                End If
            End Get
        End Property
        ''' <summary>
        ''' kubun is also written unchanged into the test-claim element of the definition XML.
        ''' </summary>
        Friend Property kubun() As String
        Friend Property jigyoshoNo() As String
        Friend Property userID() As String
        Friend Property password() As String
        Friend Property userIdDisableFlag() As Boolean
        Friend Property todofukenNo() As String
        Friend Property version() As String
        Friend Property shoriTaishoNengetu() As String
        Friend Property seikyuDate() As String
        ''' <summary>
        ''' Paths of the copies in the temporary folder, not the caller's original paths.
        ''' </summary>
        Friend Property soshinFilePathList() As List(Of String)
        Friend Property serviceTeikyoNengetsuList() As List(Of String)
        ''' <summary>
        ''' Keys are document names and values their counts. They are written as numbered name and
        ''' count pairs in the count section.
        ''' </summary>
        Friend Property shoruiMeiCountDic() As Dictionary(Of String, Integer)
        ''' <summary>
        ''' Keyed by file name without its directory. Each list needs at least two items: index 0 is
        ''' written as the data type code and index 1 as the document name.
        ''' </summary>
        Friend Property dataShubetsuHaveDic() As Dictionary(Of String, List(Of String))
    End Class

    ''' <summary>
    ''' Runs the external tool synchronously and returns its parsed results, removing the temporary
    ''' folder once the tool has been started. The steps depend on their order. Files are copied
    ''' before their paths go into SendInfo, and plain XML is written before it is encrypted. One
    ''' S1CLEncrypter instance encrypts the inputs, writes the key file and decrypts the tool's
    ''' results.
    ''' </summary>
    Friend Shared Function SendSeikyuJoho(jigyoshoNo As String, todofukenNo As String, soshinFilePathList As List(Of String), shoriTaishoNengetsu As String, seikyuKubun As String, serviceTeikyoNengetsuList As List(Of String), shoruiMeiCountDic As Dictionary(Of String, Integer), dataShubetsuHaveDic As Dictionary(Of String, List(Of String)), Optional userId As String = Nothing, Optional userIdDisableFlag As Boolean = False, Optional version As String = Nothing) As ResultClass.SendResultData

        'WebRequest前準備,パラメータの設定,PostData
        Dim passWord As String = Nothing                                            'パスワード
        ' Silent mode takes the password from SilentModeManager. Otherwise a stored session for
        ' userId supplies it, and with no session it stays Nothing.
        passWord = GetSessionPassword(userId)

        ' The folder name is the current time to the second plus the millisecond without zero
        ' padding, so millisecond 7 adds a single 7. SetFolderNameBango is applied to the combined
        ' path before the folder is created.
        Dim strTempPathForDS As String = CreateTemporarilyDirectory(Now.ToString("yyyyMMddHHmmss") & Now.Millisecond.ToString)
        Dim copySeikyuFilePathList As New List(Of String)           '一時フォルダにコピーした請求情報一覧
        ' Copies are placed by file name alone, so two sources with the same name map to one
        ' target path.
        CopySeikyuFile(strTempPathForDS, soshinFilePathList, dataShubetsuHaveDic, copySeikyuFilePathList)

        ' SendInfo receives the copied paths, not soshinFilePathList. The definition and
        ' target-list XML therefore refer to files inside the temporary folder.
        Dim sendInfo As New SendInfo With {
            .todofukenNo = todofukenNo,
            .kubun = seikyuKubun,
            .soshinFilePathList = copySeikyuFilePathList,
            .shoriTaishoNengetu = shoriTaishoNengetsu,
            .jigyoshoNo = jigyoshoNo,
            .serviceTeikyoNengetsuList = serviceTeikyoNengetsuList,
            .shoruiMeiCountDic = shoruiMeiCountDic,
            .dataShubetsuHaveDic = dataShubetsuHaveDic,
            .version = version,
            .userID = userId,
            .password = passWord,
            .userIdDisableFlag = userIdDisableFlag
        }

        'ファイルパス取得
        Dim strParameterTxtPath As String = GetStrParameterTxtPath(strTempPathForDS)
        Dim strLoginXmlEncPath As String = GetStrLoginXmlEncPath(strTempPathForDS)
        Dim strLoginXmlPath As String = GetStrLoginXmlPath(strTempPathForDS)
        Dim strDummyXmlEncPath As String = GetStrDummyXmlEncPath(strTempPathForDS)
        Dim strDefineXmlEncPath As String = GetStrDefineXmlEncPath(strTempPathForDS)
        Dim strDefineXmlPath As String = GetStrDefineXmlPath(strTempPathForDS)
        Dim strTargetListXmlEncPath As String = GetStrTargetListXmlEncPath(strTempPathForDS)
        Dim strTargetListXmlPath As String = GetStrTargetListXmlPath(strTempPathForDS)
        Dim strProxyInfoXmlEncPath As String = GetStrProxyInfoXmlEncPath(strTempPathForDS)
        Dim strProxyInfoXmlPath As String = GetStrProxyInfoXmlPath(strTempPathForDS)
        Dim strKeyDatPath As String = GetStrKeyDatPath(strTempPathForDS)

        '起動パラメータXML作成
        CreateParameterXML(sendInfo, strTempPathForDS, strParameterTxtPath, strDummyXmlEncPath, strDefineXmlEncPath, strTargetListXmlEncPath, strLoginXmlEncPath, strProxyInfoXmlEncPath, strKeyDatPath)

        'XML作成
        CreateXMLFile(sendInfo, strDefineXmlPath, strTargetListXmlPath, strLoginXmlPath, strProxyInfoXmlPath)

        '暗号化
        Dim objEncrypter As New S1CLEncrypter
        ' Each plain XML file is encrypted and then deleted, so after this call only the .enc
        ' versions remain. EncryptKey then writes the key file with the same encrypter.
        FileEncrypter(objEncrypter, strDefineXmlPath, strTargetListXmlPath, strLoginXmlPath, strProxyInfoXmlPath, strDummyXmlEncPath, strDefineXmlEncPath, strTargetListXmlEncPath, strLoginXmlEncPath, strProxyInfoXmlEncPath)

        '暗号化キー暗号化
        EncryptKey(objEncrypter, strKeyDatPath)

        'S1CL起動
        Return StartSendProgram(strTempPathForDS, objEncrypter, strParameterTxtPath)

    End Function

    Private Shared Function GetSessionPassword(userID As String) As String

        Dim passWord As String = Nothing

        If SilentModeManager.silentModeFlag Then
            passWord = SilentModeManager.password
        Else
            Dim session = SessionManager.GetSession(userID)
            If session IsNot Nothing Then
                passWord = session.password
            End If
        End If
        Return passWord

    End Function

    ''' <summary>
    ''' TEMP must be set and FileUtil.FolderExists must confirm it. Otherwise a DataAccessException
    ''' with the S1DSM1010E message is thrown before anything is written.
    ''' </summary>
    Private Shared Function CreateTemporarilyDirectory(systemTime As String) As String
        Dim env_temp_path As String = Environment.GetEnvironmentVariable("TEMP")
        If (env_temp_path Is Nothing OrElse Not FileUtil.FolderExists(env_temp_path, "情報")) Then
            Throw New DataAccessException(String.Format(LabeledEnumAttribute.GetLabel(MessageID.S1DSM1010E), "一時フォルダ", "環境変数[TEMP]に一時フォルダ名を正しく設定してください。"))
        End If

        '請求情報を一時的に作成するためのフォルダを作成
        Dim strTempPathForDS As String = FileUtil.SetFolderNameBango(Path.Combine(env_temp_path, "DS_" & systemTime))
        FileUtil.CreateFolder(strTempPathForDS, "情報")

        Return strTempPathForDS
    End Function

    Private Shared Sub CopySeikyuFile(astrTempPath As String, soshinFilePathList As List(Of String), dataShubetsuHaveDic As Dictionary(Of String, List(Of String)), copySeikyuFileList As List(Of String))

        For Each pathName In soshinFilePathList
            Dim fileName As String = Path.GetFileName(pathName)
            Dim tempPathName As String = Path.Combine(astrTempPath, fileName)
            FileUtil.CopyFile(pathName, tempPathName, "請求情報ファイル")
            copySeikyuFileList.Add(tempPathName)
        Next

    End Sub

    ''' <summary>
    ''' Writes the launch parameter file that is passed to the tool on its command line. Every path
    ''' element points into the temporary folder, and the two elements that receive no value are
    ''' written empty.
    ''' </summary>
    Private Shared Sub CreateParameterXML(sendInfo As SendInfo, strTempPathForDS As String, strParameterTxtPath As String, strDummyXmlEncPath As String, strDefineXmlEncPath As String, strTargetListXmlEncPath As String, strLoginXmlEncPath As String, strProxyInfoXmlEncPath As String, strKeyDatPath As String)
        Dim sb As New StringBuilder

        sb.AppendLine("<起動パラメタ>")
        sb.Append("<暗号化OFFICE申請ファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(strDummyXmlEncPath))
        sb.AppendLine("</暗号化OFFICE申請ファイル名>")
        sb.Append("<暗号化XMLファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(strDefineXmlEncPath))
        sb.AppendLine("</暗号化XMLファイル名>")
        sb.Append("<暗号化共通鍵ファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(strKeyDatPath))
        sb.AppendLine("</暗号化共通鍵ファイル名>")
        sb.Append("<暗号化添付ファイル一覧ファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(strTargetListXmlEncPath))
        sb.AppendLine("</暗号化添付ファイル一覧ファイル名>")
        sb.Append("<暗号化委任状登録証ファイル名>")
        sb.AppendLine("</暗号化委任状登録証ファイル名>")
        sb.Append("<到達番号>")
        sb.AppendLine("</到達番号>")
        sb.Append("<団体コード>")
        Dim strTodofukenNo As String = sendInfo.todofukenNo & "999"
        sb.Append(strTodofukenNo & CalcM10W21CheckDigit(CLng(strTodofukenNo), 2).ToString)
        sb.AppendLine("</団体コード>")
        sb.Append("<手続識別子>")
        sb.Append("A")
        sb.AppendLine("</手続識別子>")
        sb.Append("<手続バージョン>")
        sb.Append(sendInfo.soshinKubun)
        sb.AppendLine("</手続バージョン>")
        sb.Append("<OFFICE様式バージョン>")
        sb.Append(sendInfo.soshinKubun)
        sb.AppendLine("</OFFICE様式バージョン>")
        sb.Append("<連携種別>")
        sb.Append("01")
        sb.AppendLine("</連携種別>")
        sb.Append("<処理結果出力先ファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(GetStrOfficeShinseiReturnTxtPath(strTempPathForDS)))
        sb.AppendLine("</処理結果出力先ファイル名>")
        sb.Append("<暗号化ログイン情報ファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(strLoginXmlEncPath))
        sb.AppendLine("</暗号化ログイン情報ファイル名>")
        sb.Append("<暗号化署名ツール処理結果出力先ファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(GetStrShomeiToolReturnPath(strTempPathForDS)))
        sb.AppendLine("</暗号化署名ツール処理結果出力先ファイル名>")
        sb.Append("<暗号化電子請求受付システム処理結果出力先ファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(GetStrDenshiSeikyuUketsukeReturnPath(strTempPathForDS)))
        sb.AppendLine("</暗号化電子請求受付システム処理結果出力先ファイル名>")
        sb.Append("<暗号化Proxy認証情報ファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(strProxyInfoXmlEncPath))
        sb.AppendLine("</暗号化Proxy認証情報ファイル名>")
        sb.Append("<サーバURL>")
        sb.Append(ConstNetwork.URL)
        sb.AppendLine("</サーバURL>")
        sb.Append("<エラー情報出力先ファイル名>")
        sb.Append(XmlUtil.ConvertEscapeString(GetStrErrorInfoXMLPath(strTempPathForDS)))
        sb.AppendLine("</エラー情報出力先ファイル名>")

        sb.Append("</起動パラメタ>")

        ' An existing parameter file is deleted first, so WriteXml starts with no file at that
        ' path.
        If FileUtil.FileExists(strParameterTxtPath, "情報") Then
            FileUtil.DeleteFile(strParameterTxtPath, "起動パラメータファイル")
        End If
        XmlUtil.WriteXml(strParameterTxtPath, sb.ToString)
    End Sub

    ''' <summary>
    ''' Writes the four plain XML files that FileEncrypter reads next.
    ''' </summary>
    Private Shared Sub CreateXMLFile(sendInfo As SendInfo, strDefineXmlPath As String, strTargetListXmlPath As String, strLoginXmlPath As String, strProxyInfoXmlPath As String)
        CreateDefineXML(sendInfo, strDefineXmlPath)
        CreateTargetListXML(sendInfo, strTargetListXmlPath)
        CreateLoginInfoXML(sendInfo, strLoginXmlPath)
        CreateProxyInfoXML(strProxyInfoXmlPath)
    End Sub

    ''' <summary>
    ''' Builds the definition XML from SendInfo. Element names numbered with i plus 1 count from 1,
    ''' and the three file loops walk soshinFilePathList in the same order, so entry n in every
    ''' section describes the same file. shoriTaishoNengetu needs at least six characters, four for
    ''' the year and two for the month, or Substring throws.
    ''' </summary>
    Private Shared Sub CreateDefineXML(sendInfo As SendInfo, strDefineXmlPath As String)
        Dim sb As New StringBuilder

        sb.AppendLine("<構成管理情報>")


        ' SectionID=1
        sb.AppendLine("<構成管理>")
        ' Item1000
        ' 管理情報
        sb.AppendLine("<管理情報>")

        ' Item1010
        ' 構成管理情報版番号
        sb.AppendLine("<構成管理情報版番号>" & "0001" & "</構成管理情報版番号>")

        ' Item1020
        ' 受付行政機関ID
        Dim strTodofukenNo As String = sendInfo.todofukenNo & "999"
        ' This element holds the code without its check digit. The key-information element further
        ' down appends the digit.
        sb.AppendLine("<受付行政機関ID>" & strTodofukenNo & "</受付行政機関ID>")

        ' Item1030
        ' 手続ID
        sb.AppendLine("<手続ID>" & "A" & "</手続ID>")

        ' Item1040
        ' 手続名称
        sb.AppendLine("<手続名称>" & "介護保険" & "</手続名称>")

        ' Item1070
        ' 初回受付番号
        sb.AppendLine("<初回受付番号>" & "</初回受付番号>")
        sb.AppendLine("</管理情報>")

        ' Item2000
        ' 申請書属性情報
        sb.AppendLine("<申請書属性情報>")

        ' Item2010
        ' 申請書様式ID
        sb.AppendLine("<申請書様式ID>" & "A" & "</申請書様式ID>")

        ' Item2020
        ' 申請書様式名称
        sb.AppendLine("<申請書様式名称>" & "介護保険" & "</申請書様式名称>")

        sb.AppendLine("</申請書属性情報>")

        ' Item2500
        ' 添付書類属性情報
        sb.AppendLine("<添付書類属性情報>")

        ' For each file only the reference element receives the escaped file name. The matching
        ' name element is left empty.
        For i As Integer = 0 To sendInfo.soshinFilePathList.Count - 1
            Dim fileName As String = Path.GetFileName(sendInfo.soshinFilePathList(i))

            ' Item2510, Item2520
            ' 添付書類名称, 添付書類参照情報
            sb.Append("<添付書類名称" & (i + 1).ToString & ">")
            sb.AppendLine("</添付書類名称" & (i + 1).ToString & ">")
            sb.Append("<添付書類参照情報" & (i + 1).ToString & ">")
            sb.Append(XmlUtil.ConvertEscapeString(fileName))
            sb.AppendLine("</添付書類参照情報" & (i + 1).ToString & ">")

        Next

        sb.AppendLine("</添付書類属性情報>")

        ' Section1000
        sb.AppendLine("</構成管理>")

        ' Section4000
        sb.AppendLine("<申請書>")

        ' Item4010
        ' 申請書情報(Subsection4020)
        sb.AppendLine("<申請書情報>")

        ' Item4030
        ' 手続識別子
        sb.AppendLine("<手続識別子>" & "A" & "</手続識別子>")

        ' Item4040
        ' 手続バージョン
        sb.AppendLine("<手続バージョン>" & sendInfo.soshinKubun & "</手続バージョン>")

        ' Item4050
        ' 申請種別
        sb.AppendLine("<申請種別>" & "</申請種別>")

        ' Item4060
        ' ページ番号
        sb.AppendLine("<ページ番号>" & "1" & "</ページ番号>")

        ' Item4070
        ' 申請年号
        sb.AppendLine("<申請年号>" & "</申請年号>")

        ' Item4080
        ' 申請年
        sb.AppendLine("<申請年>" & sendInfo.shoriTaishoNengetu.Substring(0, 4) & "</申請年>")

        ' Item4090
        ' 申請月
        sb.AppendLine("<申請月>" & sendInfo.shoriTaishoNengetu.Substring(4, 2) & "</申請月>")

        ' Item4100
        ' 申請日
        sb.AppendLine("<申請日>" & "01" & "</申請日>")

        ' Subsection4110
        ' キー情報
        sb.AppendLine("<キー情報>")

        ' Item4120
        ' 請求先連合会
        sb.AppendLine("<請求先連合会>" & strTodofukenNo & CalcM10W21CheckDigit(CLng(strTodofukenNo), 2).ToString & "</請求先連合会>")

        ' Item4130
        ' 事業所番号
        sb.AppendLine("<事業所番号>" & sendInfo.jigyoshoNo & "</事業所番号>")

        ' Item4140
        ' 請求年月
        sb.AppendLine("<請求年月>" & sendInfo.shoriTaishoNengetu & "</請求年月>")

        ' Item4141
        ' テスト請求有無
        sb.AppendLine("<テスト請求有無>" & sendInfo.kubun & "</テスト請求有無>")

        ' Item4150
        ' 請求区分
        sb.AppendLine("<請求区分>" & "</請求区分>")

        ' Item4160
        ' 基準該当事業所有無
        sb.AppendLine("<基準該当事業所有無>" & "</基準該当事業所有無>")

        ' Item4170
        ' 代理請求有無
        sb.AppendLine("<代理請求有無>" & "</代理請求有無>")

        sb.AppendLine("</キー情報>")

        ' One master-check block is written per service month, each repeating the same office
        ' number. An empty list writes no block.
        For Each serviceTeikyoNengetsu As String In sendInfo.serviceTeikyoNengetsuList
            ' Subsection4180
            ' 事業所マスタチェック
            sb.AppendLine("<事業所マスタチェック>")

            ' Item4190
            ' 事業所番号
            sb.AppendLine("<事業所番号>" & sendInfo.jigyoshoNo & "</事業所番号>")

            ' Item4200
            ' 事業所サービス提供年月
            sb.AppendLine("<事業所サービス提供年月>" & serviceTeikyoNengetsu & "</事業所サービス提供年月>")
            sb.AppendLine("</事業所マスタチェック>")
        Next

        ' Subsection4210
        ' 市町村マスタチェック
        sb.AppendLine("<市町村マスタチェック>")

        ' Item4220
        ' 市町村番号
        sb.AppendLine("<市町村番号>" & "</市町村番号>")

        ' Item4230
        ' 市町村サービス提供年月
        sb.AppendLine("<市町村サービス提供年月>" & "</市町村サービス提供年月>")

        sb.AppendLine("</市町村マスタチェック>")

        ' Subsection4240
        ' 本人性確認エラー情報
        sb.AppendLine("<本人性確認エラー情報>")

        ' Item4250
        ' エラーコード
        sb.AppendLine("<エラーコード>" & "</エラーコード>")

        ' Item4260
        ' エラーメッセージ
        sb.AppendLine("<エラーメッセージ>" & "</エラーメッセージ>")

        sb.AppendLine("</本人性確認エラー情報>")

        ' Subsection4270
        ' 申請者情報
        sb.AppendLine("<申請者情報>")

        ' Item4280
        ' 申請者住所都道府県名
        sb.AppendLine("<申請者住所都道府県名>" & "</申請者住所都道府県名>")

        ' Item4290
        ' 申請者住所
        sb.AppendLine("<申請者住所>" & "</申請者住所>")

        ' Item4300
        ' 申請者法人名
        sb.AppendLine("<申請者法人名>" & "</申請者法人名>")

        ' Item4310
        ' 申請者役職名
        sb.AppendLine("<申請者役職名>" & "</申請者役職名>")

        ' Item4320
        ' 申請者名
        sb.AppendLine("<申請者名>" & "</申請者名>")

        ' Item4330
        ' 申請者電話番号
        sb.AppendLine("<申請者電話番号>" & "</申請者電話番号>")

        sb.AppendLine("</申請者情報>")

        ' Subsection4340
        ' 連絡先情報
        sb.AppendLine("<連絡先情報>")

        ' Item4350
        ' 連絡先法人名
        sb.AppendLine("<連絡先法人名>" & "</連絡先法人名>")

        ' Item4360
        ' 連絡先役職名
        sb.AppendLine("<連絡先役職名>" & "</連絡先役職名>")

        ' Item4370
        ' 連絡先氏名
        sb.AppendLine("<連絡先氏名>" & "</連絡先氏名>")

        ' Item4380
        ' 連絡先電話番号
        sb.AppendLine("<連絡先電話番号>" & "</連絡先電話番号>")

        ' Item4390
        ' 連絡先FAX番号
        sb.AppendLine("<連絡先FAX番号>" & "</連絡先FAX番号>")

        ' Item4400
        ' 連絡先メールアドレス
        sb.AppendLine("<連絡先メールアドレス>" & "</連絡先メールアドレス>")

        sb.AppendLine("</連絡先情報>")

        ' Item4410
        ' 手続固有情報
        sb.AppendLine("<手続固有情報>")
        sb.AppendLine("</手続固有情報>")

        ' Subsection4420
        ' 本人性確認
        sb.AppendLine("<本人性確認>")

        ' Item4430
        sb.AppendLine("<確認用代表者姓名>" & "</確認用代表者姓名>")

        ' Item4440
        sb.AppendLine("<確認用代表者資格>" & "</確認用代表者資格>")

        ' Item4450
        sb.AppendLine("<確認用商号組織名>" & "</確認用商号組織名>")

        ' Item4460
        sb.AppendLine("<確認用法人所在地>" & "</確認用法人所在地>")

        ' Item4470
        sb.AppendLine("<確認用国名>" & "</確認用国名>")

        ' Item4480
        sb.AppendLine("<確認用組織名>" & "</確認用組織名>")

        ' Item4490
        sb.AppendLine("<確認用組織ユニット名>" & "</確認用組織ユニット名>")

        ' Item4500
        sb.AppendLine("<確認用一般名>" & "</確認用一般名>")

        ' Item4510
        sb.AppendLine("<確認用都道府県名>" & "</確認用都道府県名>")

        ' Item4520
        sb.AppendLine("<確認用地方公共団体名>" & "</確認用地方公共団体名>")

        ' Item4530
        sb.AppendLine("<確認用所属部門名>" & "</確認用所属部門名>")

        ' Item4540
        sb.AppendLine("<確認用役職名等>" & "</確認用役職名等>")

        sb.AppendLine("</本人性確認>")

        ' Item4550
        ' 添付データ種別コード
        sb.AppendLine("<添付データ種別コード>")

        ' dataShubetsuHaveDic must contain each copied file's name as a key, or the lookup throws
        ' KeyNotFoundException. The copies keep their source names, so the caller's keys are the
        ' original file names.
        For i As Integer = 0 To sendInfo.soshinFilePathList.Count - 1
            Dim fileName As String = Path.GetFileName(sendInfo.soshinFilePathList(i))
            Dim shoruiJohoList As List(Of String) = sendInfo.dataShubetsuHaveDic(fileName)
            sb.Append("<添付データ種別コード" & (i + 1).ToString & ">")
            sb.Append(XmlUtil.ConvertEscapeString(shoruiJohoList(0)))
            sb.Append("</添付データ種別コード" & (i + 1).ToString & ">")
        Next

        sb.AppendLine("</添付データ種別コード>")

        ' Item4560
        ' 添付書類名
        sb.AppendLine("<添付書類名>")

        For i As Integer = 0 To sendInfo.soshinFilePathList.Count - 1
            Dim fileName As String = Path.GetFileName(sendInfo.soshinFilePathList(i))
            Dim shoruiJohoList As List(Of String) = sendInfo.dataShubetsuHaveDic(fileName)
            sb.Append("<添付書類名" & (i + 1).ToString & ">")
            ' Index 1 of the same list feeds this section, and index 0 feeds the section above.
            sb.Append(XmlUtil.ConvertEscapeString(shoruiJohoList(1)))
            sb.Append("</添付書類名" & (i + 1).ToString & ">")
        Next

        sb.AppendLine("</添付書類名>")


        ' Item4570
        ' 添付ファイル名
        sb.AppendLine("<添付ファイル名>")

        For i As Integer = 0 To sendInfo.soshinFilePathList.Count - 1
            sb.Append("<添付ファイル名" & (i + 1).ToString & ">")
            sb.Append(XmlUtil.ConvertEscapeString(Path.GetFileName(sendInfo.soshinFilePathList(i))))
            sb.Append("</添付ファイル名" & (i + 1).ToString & ">")
        Next

        sb.AppendLine("</添付ファイル名>")

        ' Item4580
        ' 作成区分
        sb.AppendLine("<作成区分>" & "</作成区分>")

        'Item4590
        ' クライアントバージョン
        sb.AppendLine("<クライアントバージョン>" & sendInfo.version & "</クライアントバージョン>")

        'Item4591
        ' 統合インストーラバージョン
        sb.AppendLine("<統合インストーラバージョン>" & VersionUtil.GetDSInstallerVersion() & "</統合インストーラバージョン>")

        ' Item4600
        ' 件数情報
        sb.AppendLine("<件数情報>")

        ' Keys(i) and Values(i) are read by position. For an unchanged dictionary both collections
        ' enumerate in the same order, so the name and count with the same number belong together.
        For i As Integer = 0 To sendInfo.shoruiMeiCountDic.Count - 1

            sb.Append("<請求書類名" & (i + 1).ToString & ">")
            sb.Append(XmlUtil.ConvertEscapeString(sendInfo.shoruiMeiCountDic.Keys(i)))
            sb.AppendLine("</請求書類名" & (i + 1).ToString & ">")
            sb.Append("<件数" & (i + 1).ToString & ">")
            sb.Append(sendInfo.shoruiMeiCountDic.Values(i).ToString)
            sb.AppendLine("</件数" & (i + 1).ToString & ">")

        Next

        sb.AppendLine("</件数情報>")


        ' Subsection4610
        sb.AppendLine("</申請書情報>")

        ' Section4000
        sb.AppendLine("</申請書>")

        ' Section5000
        sb.AppendLine("<署名情報>")

        ' Item5010
        ' 署名方式
        sb.AppendLine("<署名方式>" & "</署名方式>")

        ' Item5011
        ' 署名値
        sb.AppendLine("<署名値>" & "</署名値>")

        ' Section5000
        sb.AppendLine("</署名情報>")

        'Section1000
        sb.Append("</構成管理情報>")

        ' The finished text goes to the plain Define.xml path. FileEncrypter later encrypts that
        ' file twice and then deletes it.
        XmlUtil.WriteXml(strDefineXmlPath, sb.ToString)
    End Sub

    ''' <summary>
    ''' Lists the full paths of the copied files in the temporary folder, numbered from 1.
    ''' </summary>
    Private Shared Sub CreateTargetListXML(sendInfo As SendInfo, strTargetListXmlPath As String)
        Dim sb As New StringBuilder

        sb.AppendLine("<添付ファイル一覧>")

        For i As Integer = 0 To sendInfo.soshinFilePathList.Count - 1
            sb.Append("<ファイル" & (i + 1).ToString & ">")
            sb.Append(XmlUtil.ConvertEscapeString(sendInfo.soshinFilePathList(i)))
            sb.AppendLine("</ファイル" & (i + 1).ToString & ">")
        Next

        sb.AppendLine("</添付ファイル一覧>")

        XmlUtil.WriteXml(strTargetListXmlPath, sb.ToString)
    End Sub

    ''' <summary>
    ''' The editable-ID flag is written as the text True or False from Boolean.ToString. It is True
    ''' only when a user ID is present and userIdDisableFlag is set.
    ''' </summary>
    Private Shared Sub CreateLoginInfoXML(sendInfo As SendInfo, strLoginXmlPath As String)
        Dim sb As New StringBuilder

        sb.Append("<ログイン情報>")
        sb.Append("<ユーザID>")
        sb.Append(XmlUtil.ConvertEscapeString(sendInfo.userID))
        sb.AppendLine("</ユーザID>")
        sb.Append("<パスワード>")
        sb.Append(XmlUtil.ConvertEscapeString(sendInfo.password))
        sb.AppendLine("</パスワード>")
        sb.Append("<ユーザID編集不可フラグ>")
        If Not String.IsNullOrEmpty(sendInfo.userID) Then
            sb.Append(sendInfo.userIdDisableFlag.ToString())
        Else
            sb.Append(False.ToString())
        End If
        sb.AppendLine("</ユーザID編集不可フラグ>")
        sb.AppendLine("</ログイン情報>")


        XmlUtil.WriteXml(strLoginXmlPath, sb.ToString)
    End Sub

    ''' <summary>
    ''' The tool's proxy credentials come from the file at ConstPath.GCstrInnerProxyInfoFile, not
    ''' from ProxyForm or SilentModeManager. A missing file or a missing key leaves that value
    ''' Nothing.
    ''' </summary>
    Private Shared Sub CreateProxyInfoXML(strProxyInfoXmlPath As String)
        Dim sb As New StringBuilder
        Dim userId As String = Nothing
        Dim password As String = Nothing

        'Proxy設定ファイルパス取得
        Dim proxyInfoFilePath As String = ConstPath.GCstrInnerProxyInfoFile
        If FileUtil.FileExists(proxyInfoFilePath, "情報") Then
            Dim proxyInfoDic = XmlUtil.ReadXml(proxyInfoFilePath)
            If proxyInfoDic.ContainsKey("ユーザID") Then userId = proxyInfoDic("ユーザID")
            If proxyInfoDic.ContainsKey("パスワード") Then password = proxyInfoDic("パスワード")
        End If
        sb.Append("<Proxy認証情報>")
        sb.Append("<ユーザID>")
        sb.Append(XmlUtil.ConvertEscapeString(userId))
        sb.AppendLine("</ユーザID>")
        sb.Append("<パスワード>")
        sb.Append(XmlUtil.ConvertEscapeString(password))
        sb.AppendLine("</パスワード>")
        sb.AppendLine("</Proxy認証情報>")

        XmlUtil.WriteXml(strProxyInfoXmlPath, sb.ToString)

    End Sub

    ''' <summary>
    ''' Dummy.enc is encrypted from the same Define.xml as Define.xml.enc. The plain files are
    ''' deleted only after all four encryptions have returned.
    ''' </summary>
    Private Shared Sub FileEncrypter(pobjEncrypter As S1CLEncrypter, strDefineXmlPath As String, strTargetListXmlPath As String, strLoginXmlPath As String, strProxyInfoXmlPath As String, strDummyXmlEncPath As String, strDefineXmlEncPath As String, strTargetListXmlEncPath As String, strLoginXmlEncPath As String, strProxyInfoXmlEncPath As String)

        'ダミーファイルも暗号化
        Encrypter(pobjEncrypter, strDefineXmlPath, strDummyXmlEncPath)

        'XMLファイルを暗号化
        Encrypter(pobjEncrypter, strDefineXmlPath, strDefineXmlEncPath)
        Encrypter(pobjEncrypter, strTargetListXmlPath, strTargetListXmlEncPath)
        Encrypter(pobjEncrypter, strLoginXmlPath, strLoginXmlEncPath)
        Encrypter(pobjEncrypter, strProxyInfoXmlPath, strProxyInfoXmlEncPath)

        '暗号化したXMLファイル削除
        If FileUtil.FileExists(strDefineXmlPath, "情報") Then
            FileUtil.DeleteFile(strDefineXmlPath, "定義XML")
        End If

        If FileUtil.FileExists(strTargetListXmlPath, "情報") Then
            FileUtil.DeleteFile(strTargetListXmlPath, "送信リストXML")
        End If

        If FileUtil.FileExists(strLoginXmlPath, "情報") Then
            FileUtil.DeleteFile(strLoginXmlPath, "ログイン情報XML")
        End If

        If FileUtil.FileExists(strProxyInfoXmlPath, "情報") Then
            FileUtil.DeleteFile(strProxyInfoXmlPath, "Proxy認証情報XML")
        End If

    End Sub

    ''' <summary>
    ''' Any earlier output file is deleted first, so the encrypter writes a fresh file.
    ''' </summary>
    Private Shared Sub Encrypter(ByRef pobjEncrypter As S1CLEncrypter, astrInPath As String, astrOutPath As String)
        If FileUtil.FileExists(astrOutPath, "情報") Then
            FileUtil.DeleteFile(astrOutPath, "暗号化ファイル")
        End If

        pobjEncrypter.EncryptFile(astrInPath, astrOutPath)
    End Sub

    ''' <summary>
    ''' Counterpart of Encrypter for the tool's result files. Both callers use it only after
    ''' confirming that the encrypted file exists.
    ''' </summary>
    Private Shared Sub Decrypter(ByRef pobjEncrypter As S1CLEncrypter, astrInPath As String, astrOutPath As String)
        If FileUtil.FileExists(astrOutPath, "情報") Then
            FileUtil.DeleteFile(astrOutPath, "復号化ファイル")
        End If

        pobjEncrypter.DecryptFile(astrInPath, astrOutPath)
    End Sub

    ''' <summary>
    ''' The key goes to the Key.dat path that the parameter file names. Any existing file there is
    ''' removed first.
    ''' </summary>
    Private Shared Sub EncryptKey(aobjEncrypter As S1CLEncrypter, astrKeyPath As String)

        If FileUtil.FileExists(astrKeyPath, "情報") Then
            FileUtil.DeleteFile(astrKeyPath, "暗号化キーファイル")
        End If

        aobjEncrypter.EncryptKey(astrKeyPath)

    End Sub

    ''' <summary>
    ''' Computes a modulus-10 check digit with weight aintWeight on every second digit, counting from
    ''' the rightmost digit. Because weighting starts from the right, leading zeros lost by CLng do
    ''' not change the result: "01999" and "1999" give the same digit. Worked example for 13999:
    ''' weighted digits 9,9,1 give 9,9,2 and unweighted digits 9,3 are added, so the sum is 32, the
    ''' remainder is 2, and the result is 8, giving "139998".
    ''' </summary>
    Private Shared Function CalcM10W21CheckDigit(alngTarget As Long, Optional aintWeight As Integer = 2) As Integer

        If IsNothing(alngTarget) Then
            'nullは不正なデータ
            Return -1
        End If

        Dim intCheckSum As Integer = 0 '合計
        Dim strTarget As String
        Dim i As Integer
        Dim intKeta As Integer

        strTarget = CStr(alngTarget)
        intKeta = Len(strTarget)
        For i = intKeta To 1 Step -2
            ' A product below 10 is added whole; otherwise its digits are summed, because Mod
            ' binds tighter than +. For example 9 times 2 is 18, and 18 Mod 10 plus 1 is 9. With
            ' weight 2 the tens digit is never more than 1, which the plus 1 relies on.
            If CInt(Mid(strTarget, i, 1)) * aintWeight \ 10 = 0 Then
                intCheckSum = intCheckSum + CInt(Mid(strTarget, i, 1)) * aintWeight
            Else
                intCheckSum = intCheckSum + CInt(Mid(strTarget, i, 1)) * aintWeight Mod 10 + 1
            End If
        Next

        For i = intKeta - 1 To 1 Step -2
            intCheckSum = intCheckSum + CInt(Mid(strTarget, i, 1))
        Next

        ' A remainder of 0 gives 0 instead of 10, so the result stays a single digit.
        Dim intRemainder As Integer = intCheckSum Mod 10

        Select Case intRemainder
            Case 0
                Return 0
            Case Else
                Return 10 - intRemainder
        End Select

    End Function

    ''' <summary>
    ''' Starts the tool found under the registry Path value, passing the parameter file as its
    ''' argument. It blocks until the tool exits and then turns the exit code and the result files
    ''' into SendResultData. CryptException and DataAccessException pass through unchanged, and
    ''' every other exception becomes a DataAccessException about reading the registry value.
    ''' </summary>
    Private Shared Function StartSendProgram(astrTempPath As String, aobjS1CLEnc As S1CLEncrypter, strParameterXmlPath As String) As SendResultData
        'プロセス起動
        Dim psi As System.Diagnostics.ProcessStartInfo
        Dim p As Process
        Dim intExitCode As Integer

        Try
            p = New System.Diagnostics.Process
            psi = p.StartInfo
            Dim strPath As String = RegistryUtil.GetValue("SOFTWARE\kaigo\eSeikyuClient\S1CLOfficeClient", "Path")
            psi.FileName = strPath
            psi.Arguments = GetClientToolArg(strParameterXmlPath)

            p.Start()

            ' WaitForExit has no timeout, so the calling thread waits for as long as the tool
            ' runs.
            p.WaitForExit()

            intExitCode = p.ExitCode

            Return CreateSendResultData(intExitCode, astrTempPath, aobjS1CLEnc)

        Catch ex As CryptException
            Throw ex
        Catch ex As DataAccessException
            Throw ex
        Catch ex As Exception
            Throw New DataAccessException("レジストリ値の取得エラー", False)
        Finally
            ' The temporary folder is removed even when the tool did not start or its results
            ' could not be read.
            DeleteTempDirectory(astrTempPath)
        End Try

    End Function

    ''' <summary>
    ''' GetErrorInfo must run before GetDenshiSeikyuUketsukeReturn, because the latter copies the
    ''' server's message only when result is already FormError. The folder is deleted here and again
    ''' in StartSendProgram's Finally, and DeleteTempDirectory skips a folder that no longer exists.
    ''' </summary>
    Private Shared Function CreateSendResultData(aintExitCode As Integer, astrTempPath As String, aobjS1CLEnc As S1CLEncrypter) As SendResultData

        Dim res As New SendResultData

        'エラー情報XML
        GetErrorInfo(astrTempPath, aintExitCode, res)

        '署名ツール処理結果
        GetShomeiToolReturn(astrTempPath, aobjS1CLEnc, res)

        '請求受付処理結果
        GetDenshiSeikyuUketsukeReturn(astrTempPath, aobjS1CLEnc, aintExitCode, res)

        '一時ディレクトリの削除
        DeleteTempDirectory(astrTempPath)

        Return res

    End Function

    ''' <summary>
    ''' Reads ErrorInfo.xml when the tool wrote it. Without that file, existCode, messageId, message
    ''' and result keep the values New SendResultData gave them.
    ''' </summary>
    Private Shared Sub GetErrorInfo(astrTempPath As String, aintExitCode As Integer, resultData As SendResultData)
        Dim strErrorInfoXMLPath As String

        strErrorInfoXMLPath = GetStrErrorInfoXMLPath(astrTempPath)

        If FileUtil.FileExists(strErrorInfoXMLPath, "情報") = True Then
            Dim dicXml = XmlUtil.ReadXml(strErrorInfoXMLPath)

            If dicXml.ContainsKey("処理結果") Then resultData.existCode = dicXml("処理結果")
            If dicXml.ContainsKey("エラーID") Then resultData.messageId = dicXml("エラーID")
            ' Line endings are normalised to CRLF in the same way as server XML replies.
            If dicXml.ContainsKey("エラーメッセージ") Then resultData.message = dicXml("エラーメッセージ").Replace(ControlChars.CrLf, "\n").Replace(ControlChars.Lf, "\n").Replace("\n", ControlChars.CrLf)

            ' The checks run in this order: exactly 4096 is Success, 33 to 45 is Cancel, above
            ' 4096 is FormError, and everything else is Error. The exception is -1, which deletes
            ' the folder and throws DataAccessException with the file's message. For example, 4097
            ' gives FormError and 46 gives Error.
            If aintExitCode = 4096 Then
                resultData.result = [Enum].Result.Success
            ElseIf aintExitCode >= 33 AndAlso aintExitCode <= 45 Then
                resultData.result = [Enum].Result.Cancel
            ElseIf aintExitCode > 4096 Then
                resultData.result = [Enum].Result.FormError
            Else
                If aintExitCode = -1 Then
                    DeleteTempDirectory(astrTempPath)
                    Throw New DataAccessException(resultData.message, True)
                End If

                resultData.result = [Enum].Result.Error
            End If

            FileUtil.DeleteFile(strErrorInfoXMLPath, "署名ツールエラー情報ファイル")

        End If

    End Sub

    ''' <summary>
    ''' Decrypts the tool's result file, copies the user ID, password and last communication time,
    ''' and deletes both the plain and the encrypted file. HasLoginError is set when no last
    ''' communication time was read, including when decryption produced no file. Without the
    ''' encrypted file nothing changes.
    ''' </summary>
    Private Shared Sub GetShomeiToolReturn(astrTempPath As String, aobjS1CLEnc As S1CLEncrypter, resultData As SendResultData)

        Dim strShomeiToolReturnEntPath As String
        Dim strShomeiToolReturnPath As String

        '署名ツール処理結果ファイル
        strShomeiToolReturnEntPath = GetStrShomeiToolReturnPath(astrTempPath)
        strShomeiToolReturnPath = Path.Combine(astrTempPath, "ShomeiToolReturn.xml")

        If FileUtil.FileExists(strShomeiToolReturnEntPath, "情報") Then
            Decrypter(aobjS1CLEnc, strShomeiToolReturnEntPath, strShomeiToolReturnPath)

            '暗号化署名ツール処理結果ファイルの取得
            If FileUtil.FileExists(strShomeiToolReturnPath, "情報") = True Then
                Dim dicXml = XmlUtil.ReadXml(strShomeiToolReturnPath)

                If dicXml.ContainsKey("ユーザID") Then
                    resultData.userID = dicXml("ユーザID")
                End If
                If dicXml.ContainsKey("パスワード") Then
                    resultData.password = dicXml("パスワード")
                End If
                If dicXml.ContainsKey("ログイン後最終通信日時") Then
                    resultData.lastConnectTime = dicXml("ログイン後最終通信日時")
                End If

                ' 一時ファイルを消去
                FileUtil.DeleteFile(strShomeiToolReturnPath, "復号化署名ツール処理結果ファイル")
            End If

            'ファイル削除
            FileUtil.DeleteFile(strShomeiToolReturnEntPath, "暗号化署名ツール処理結果ファイル")

            If String.IsNullOrWhiteSpace(resultData.lastConnectTime) Then
                resultData.HasLoginError = True
            End If

        End If

    End Sub

    Private Shared Sub GetDenshiSeikyuUketsukeReturn(astrTempPath As String, aobjS1CLEnc As S1CLEncrypter, aintExitCode As Integer, resultData As SendResultData)
        Dim strDenshiSeikyuUketsukeReturnEncPath As String
        Dim strDenshiSeikyuUketsukeReturnPath As String

        '請求受付処理結果ファイル
        strDenshiSeikyuUketsukeReturnEncPath = GetStrDenshiSeikyuUketsukeReturnPath(astrTempPath)
        ' The server reply is read only for exit codes of 4096 or more, the Success and FormError
        ' range in GetErrorInfo. The encrypted file is deleted below in every case.
        If aintExitCode >= 4096 Then


            strDenshiSeikyuUketsukeReturnPath = Path.Combine(astrTempPath, "DenshiSeikyuUketsukeReturn.xml")
            If FileUtil.FileExists(strDenshiSeikyuUketsukeReturnEncPath, "情報") Then

                Decrypter(aobjS1CLEnc, strDenshiSeikyuUketsukeReturnEncPath, strDenshiSeikyuUketsukeReturnPath)

                'gamenHtmlの数値を取得する。
                Dim strHTML As String
                ' The regex has no Singleline option, so the Base64 text must lie on one line
                ' between the tags. With no match Value is empty, FromBase64String returns an
                ' empty array, and every later match yields an empty string.
                strHTML = Regex.Match(FileUtil.ReadFile(strDenshiSeikyuUketsukeReturnPath, "情報"), "<gamenHtml>(?<HTMLData>.*?)</gamenHtml>").Groups("HTMLData").Value
                '既定の文字コード（utf-8）を変換する
                Dim utfStrHTML As String = Encoding.GetEncoding("utf-8").GetString(Convert.FromBase64String(strHTML))
                'サイレント時の特殊処理
                If SilentModeManager.silentModeFlag Then
                    ' In silent mode the decoded page is kept in SilentModeManager.additionalData
                    ' as UTF-8 bytes.
                    SilentModeManager.additionalData = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(utfStrHTML))
                End If
                '到達番号を取得
                resultData.arriveNo = Regex.Match(utfStrHTML, String.Format("<input type=""hidden"" name=""{0}"".*? value=""(?<{0}>.*?)"">", "toutatsuBangou")).Groups("toutatsuBangou").Value
                '到達日時を取得
                Dim ArriveDate As String
                ' Each hidden field is matched by its name. The lazy .*? skips any attributes
                ' between name and value, and the value is captured up to a quote directly
                ' followed by >, so value must be the last attribute.
                ArriveDate = Regex.Match(utfStrHTML, String.Format("<input type=""hidden"" name=""{0}"".*? value=""(?<{0}>.*?)"">", "toutatsuNichiji")).Groups("toutatsuNichiji").Value
                ' A value that does not match yyyyMMddHHmmss makes TryParseExact fail and set
                ' arriveDate to DateTime.MinValue, and no exception is raised.
                DateTime.TryParseExact(ArriveDate, "yyyyMMddHHmmss", Nothing, Globalization.DateTimeStyles.None, resultData.arriveDate)
                'メッセージIDを取得
                Dim messageId As String
                messageId = Regex.Match(utfStrHTML, String.Format("<input type=""hidden"" name=""{0}"".*? value=""(?<{0}>.*?)"">", "messageID")).Groups("messageID").Value
                'メッセージ文を取得
                Dim message As String
                ' Literal backslash-n, CRLF and LF all become ~CR. CRLF is replaced before LF, so
                ' one CRLF gives a single ~CR.
                message = Regex.Match(utfStrHTML, String.Format("<input type=""hidden"" name=""{0}"".*? value=""(?<{0}>.*?)"">", "messageNaiyou")).Groups("messageNaiyou").Value.Replace("\n", "~CR").Replace(ControlChars.CrLf, "~CR").Replace(ControlChars.Lf, "~CR")

                ' The server's message replaces the tool's only for FormError. For every other
                ' result the message read from ErrorInfo.xml stays.
                If resultData.result = [Enum].Result.FormError Then
                    resultData.messageId = messageId
                    resultData.message = message
                End If

                ' 一時ファイルを消去
                FileUtil.DeleteFile(strDenshiSeikyuUketsukeReturnPath, "復号化請求受付処理結果ファイル")
            End If

        End If

        'ファイルの消去
        If FileUtil.FileExists(strDenshiSeikyuUketsukeReturnEncPath, "情報") Then
            FileUtil.DeleteFile(strDenshiSeikyuUketsukeReturnEncPath, "暗号化請求受付処理結果ファイル")
        End If

    End Sub

    ''' <summary>
    ''' Removes the folder and everything in it. Any exception is swallowed, so cleanup never
    ''' replaces the returned result or an exception that is already propagating.
    ''' </summary>
    Private Shared Sub DeleteTempDirectory(astrTempPath As String)
        '一時フォルダを削除する（フォルダの中身全てを削除する）

        'フォルダが存在しない場合など、エラーを無視する

        Try
            If Directory.Exists(astrTempPath) Then
                FileUtil.DeleteFolder(astrTempPath, "署名送信一時フォルダ")
            End If

        Catch ex As Exception

        End Try

    End Sub

#Region "プロセス起動引数設定処理"
    Private Shared Function GetClientToolArg(strParameterXmlPath As String) As String

        Dim strArg As String = Nothing
        ' The path is quoted so spaces in the TEMP folder stay one argument. Silent mode adds /s,
        ' and within silent mode ignoring warnings also adds /i, giving the quoted path followed
        ' by /s /i.
        Dim strParameterArg As String = """" & strParameterXmlPath & """"

        If SilentModeManager.silentModeFlag Then
            If SilentModeManager.ignoreWarningFlag Then
                strArg = strParameterArg & " /s /i"
            Else
                strArg = strParameterArg & " /s"
            End If
        Else
            strArg = strParameterArg
        End If

        Return strArg
    End Function
#End Region

#Region "各種ファイルパス取得処理"
    ''' <summary>
    ''' The file names are fixed, so one temporary folder holds exactly one send. The paths written
    ''' into the parameter file and the paths read back after the tool exits come from these same
    ''' getters.
    ''' </summary>
    Private Shared Function GetStrParameterTxtPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "OfficeShinseiParam.txt")
    End Function

    Private Shared Function GetStrLoginXmlEncPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "LoginInfo.xml.enc")
    End Function

    Private Shared Function GetStrLoginXmlPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "LoginInfo.xml")
    End Function

    Private Shared Function GetStrDummyXmlEncPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "Dummy.enc")
    End Function

    Private Shared Function GetStrDefineXmlEncPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "Define.xml.enc")
    End Function

    Private Shared Function GetStrDefineXmlPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "Define.xml")
    End Function

    Private Shared Function GetStrTargetListXmlEncPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "TargetList.xml.enc")
    End Function

    Private Shared Function GetStrTargetListXmlPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "TargetList.xml")
    End Function

    Private Shared Function GetStrProxyInfoXmlEncPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "ProxyInfo.enc")
    End Function

    Private Shared Function GetStrProxyInfoXmlPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "ProxyInfo")
    End Function

    Private Shared Function GetStrKeyDatPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "Key.dat")
    End Function

    Private Shared Function GetStrShomeiToolReturnPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "ShomeiToolReturnEnc.enc")
    End Function

    Private Shared Function GetStrDenshiSeikyuUketsukeReturnPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "DenshiSeikyuUketsukeReturnEnc.enc")
    End Function

    Private Shared Function GetStrErrorInfoXMLPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "ErrorInfo.xml")
    End Function

    Private Shared Function GetStrOfficeShinseiReturnTxtPath(strTempPathForDS As String) As String
        Return Path.Combine(strTempPathForDS, "OfficeShinseiReturn.txt")
    End Function
#End Region

    ''' <summary>
    ''' Result of one request: the server DataSet or a locally built one, the user ID, a cancel flag
    ''' and an optional exception. CallSendShoriJoho throws Exception whenever it is set.
    ''' </summary>
    Friend Class Response

        ''' <summary>
        ''' Omitting webExceptionStatus gives the enum's zero value, WebExceptionStatus.Success.
        ''' Only responses built from a WebException carry a real status.
        ''' </summary>
        Friend Sub New(Optional dataSet As DataSet = Nothing, Optional userId As String = Nothing, Optional cancelFlag As Boolean = False, Optional exception As Exception = Nothing, Optional webExceptionStatus As WebExceptionStatus = Nothing)
            _dataSet = dataSet
            _userId = userId
            _cancelFlag = cancelFlag
            _exception = exception
            _webExceptionStatus = webExceptionStatus
        End Sub

        Friend ReadOnly Property DataSet As DataSet
            Get
                Return Me._dataSet
            End Get
        End Property

        Friend ReadOnly Property Exception As Exception
            Get
                Return Me._exception
            End Get
        End Property

        Friend ReadOnly Property WebExceptionStatus As WebExceptionStatus
            Get
                Return Me._webExceptionStatus
            End Get
        End Property

        ''' <summary>
        ''' DoUketsukeRenkei sets UserId after sending to the ID actually used, which may have come
        ''' from the login dialog.
        ''' </summary>
        Friend Property UserId As String
            Get
                Return Me._userId
            End Get
            Set(value As String)
                Me._userId = value
            End Set
        End Property

        ''' <summary>
        ''' ErrorHandling sets CancelFlag on an existing response in silent mode, which is why this
        ''' property has a setter while DataSet and Exception are read-only.
        ''' </summary>
        Friend Property CancelFlag As Boolean
            Get
                Return Me._cancelFlag
            End Get
            Set(value As Boolean)
                Me._cancelFlag = value
            End Set
        End Property

        Private _dataSet As DataSet
        Private _userId As String
        Private _cancelFlag As Boolean

        Private _exception As Exception
        Private _webExceptionStatus As WebExceptionStatus
    End Class
End Class
