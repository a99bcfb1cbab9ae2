' Stand-in for the external signing and sending tool (S1CLOfficeClient), which can't be had here;
' it signs nothing and sends nothing. Written from the files that NetworkLogic writes and reads:
'   S1CLOfficeClient.exe <launch parameter file> [/s] [/i]
' It reads the launch parameter file, takes the AES key and IV from Key.dat (ProtectedData,
' CurrentUser), decrypts the Define, TargetList, login and proxy files, and writes ErrorInfo.xml,
' ShomeiToolReturnEnc.enc and DenshiSeikyuUketsukeReturnEnc.enc as the parameters say. It shows
' no dialog, so /s (silent) and /i (ignore warnings) change nothing.
'   S1CLOfficeClient.exe /register     records its own path in
'   HKLM\SOFTWARE\kaigo\eSeikyuClient\S1CLOfficeClient, value Path, where the library looks.
' Exit codes: 4096 received, 4097 a listed file is missing (form error), 1 no login data (then
' ShomeiToolReturnEnc.enc holds the user ID and no last connection time).
Module Program

    Private key As Byte()
    Private iv As Byte()

    Function Main(args As String()) As Integer
        If args(0) = "/register" Then
            Using regKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\kaigo\eSeikyuClient\S1CLOfficeClient")
                regKey.SetValue("Path", Reflection.Assembly.GetExecutingAssembly().Location)
            End Using
            Return 0
        End If

        Dim param = XDocument.Load(args(0)).Root
        Dim keyAndIv = ProtectedData.Unprotect(File.ReadAllBytes(param.Element("暗号化共通鍵ファイル名").Value), Nothing, DataProtectionScope.CurrentUser)
        key = keyAndIv.Take(32).ToArray()
        iv = keyAndIv.Skip(32).ToArray()
        Dim define = Decrypt(param.Element("暗号化XMLファイル名").Value)
        Dim targetList = Decrypt(param.Element("暗号化添付ファイル一覧ファイル名").Value)
        Dim login = Decrypt(param.Element("暗号化ログイン情報ファイル名").Value)
        Decrypt(param.Element("暗号化Proxy認証情報ファイル名").Value)

        Dim userId = login.Element("ユーザID").Value
        Dim password = login.Element("パスワード").Value
        Dim shomeiToolReturn = param.Element("暗号化署名ツール処理結果出力先ファイル名").Value
        If userId = "" OrElse password = "" Then
            Encrypt(shomeiToolReturn, New XElement("署名ツール処理結果", New XElement("ユーザID", userId)))
            WriteErrorInfo(param, 1, "STUB1001E", "ユーザIDまたはパスワードがありません。")
            Return 1
        End If
        Encrypt(shomeiToolReturn,
                New XElement("署名ツール処理結果", New XElement("ユーザID", userId), New XElement("パスワード", password), New XElement("ログイン後最終通信日時", Now.ToString("yyyyMMddHHmmss"))))

        Dim files = targetList.Elements().Select(Function(e) e.Value).ToList()
        Dim missing = files.FirstOrDefault(Function(f) Not File.Exists(f))
        Dim hidden As New Dictionary(Of String, String)
        Dim exitCode As Integer
        If missing IsNot Nothing Then
            hidden("messageID") = "STUB2001E"
            hidden("messageNaiyou") = "添付ファイルがありません。" & Path.GetFileName(missing)
            exitCode = 4097
        Else
            hidden("toutatsuBangou") = define.Descendants("事業所番号").First().Value & Now.ToString("yyyyMMddHHmmssfff")
            hidden("toutatsuNichiji") = Now.ToString("yyyyMMddHHmmss")
            hidden("messageID") = "STUB2000I"
            hidden("messageNaiyou") = files.Count & "件のファイルを受け付けました。"
            exitCode = 4096
        End If
        Dim html = "<html><body>" & String.Concat(hidden.Select(Function(h) String.Format("<input type=""hidden"" name=""{0}"" value=""{1}"">", h.Key, Net.WebUtility.HtmlEncode(h.Value)))) & "</body></html>"
        Encrypt(param.Element("暗号化電子請求受付システム処理結果出力先ファイル名").Value,
                New XElement("電子請求受付システム処理結果", New XElement("gamenHtml", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(html)))))
        WriteErrorInfo(param, exitCode, "", "")
        Return exitCode
    End Function

    Private Sub WriteErrorInfo(param As XElement, exitCode As Integer, errorId As String, message As String)
        Call New XElement("エラー情報", New XElement("処理結果", exitCode), New XElement("エラーID", errorId), New XElement("エラーメッセージ", message)).Save(param.Element("エラー情報出力先ファイル名").Value)
    End Sub

    Private Function Decrypt(path As String) As XElement
        Using aes As Aes = Aes.Create(), input = File.OpenRead(path), crypto As New CryptoStream(input, aes.CreateDecryptor(key, iv), CryptoStreamMode.Read)
            Return XElement.Load(crypto)
        End Using
    End Function

    Private Sub Encrypt(path As String, content As XElement)
        Using aes As Aes = Aes.Create(), output = File.Create(path), crypto As New CryptoStream(output, aes.CreateEncryptor(key, iv), CryptoStreamMode.Write)
            Dim bytes = Text.Encoding.UTF8.GetBytes(content.ToString())
            crypto.Write(bytes, 0, bytes.Length)
        End Using
    End Sub
End Module
