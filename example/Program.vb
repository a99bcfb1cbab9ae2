''' <summary>
''' The README example, the library's caller:
'''   renkei &lt;ProcessName&gt; [userId] [key=value ...]
'''   seikyu &lt;jigyoshoNo&gt; &lt;todofukenNo&gt; &lt;shoriTaishoNengetsu&gt; &lt;seikyuKubun&gt; &lt;dataShubetsuCode&gt; &lt;shoruiMei&gt; &lt;file&gt; [file ...]
''' Options before the command: --silent &lt;password&gt; (silent mode), --user &lt;userId&gt;.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim a As New List(Of String)(args)
        ' Each option and the value after it are cut from the list wherever they stand, so the
        ' command and its arguments keep fixed positions; for example "--silent pw renkei None"
        ' leaves ["renkei", "None"].
        Dim userId As String = TakeOption(a, "--user")
        Dim password As String = TakeOption(a, "--silent")
        If password IsNot Nothing Then
            SilentModeManager.silentModeFlag = True
            SilentModeManager.password = password
        End If

        If a.Count >= 2 AndAlso a(0) = "renkei" Then
            Dim data As New Dictionary(Of String, String)
            ' Arguments after the process name that contain "=" become data, and any other one
            ' replaces userId, so the last bare argument wins over --user.
            For Each arg In a.Skip(2)
                If arg.Contains("=") Then
                    ' Splits at the first "=", so "k=a=b" gives key "k" and value "a=b".
                    NetworkLogic.SettingDictionary(data, arg.Substring(0, arg.IndexOf("="c)), arg.Substring(arg.IndexOf("="c) + 1))
                Else
                    userId = arg
                End If
            Next
            ' Enum.Parse is case-sensitive and throws ArgumentException for a name that
            ' ProcessName lacks.
            Dim res = NetworkLogic.CallSendShoriJoho(CType(System.Enum.Parse(GetType(ProcessName), a(1)), ProcessName), data, userId)
            Console.WriteLine("CancelFlag: " & res.CancelFlag)
            Console.WriteLine("UserId: " & res.UserId)
            If res.DataSet IsNot Nothing Then res.DataSet.WriteXml(Console.Out)
            Console.WriteLine()
            Return 0
        ElseIf a.Count >= 8 AndAlso a(0) = "seikyu" Then
            Dim files = a.Skip(7).Select(Function(f) Path.GetFullPath(f)).ToList()
            ' Every file maps to the same pair of data type code and document name. ToDictionary
            ' throws ArgumentException when two files share a file name.
            Dim dataShubetsu = files.ToDictionary(Function(f) Path.GetFileName(f), Function(f) New List(Of String) From {a(5), a(6)})
            ' The processing month a(3) is passed twice, once alone and once as a one-element
            ' list. The count dictionary holds one entry: the document name with the number of
            ' files.
            Dim res = NetworkLogic.SendSeikyuJoho(a(1), a(2), files, a(3), a(4), New List(Of String) From {a(3)}, New Dictionary(Of String, Integer) From {{a(6), files.Count}}, dataShubetsu, userId)
            ' Prints every public field of the result by reflection. Convert.ToString turns
            ' Nothing into an empty string.
            For Each field In GetType(SendResultData).GetFields()
                Console.WriteLine(field.Name & ": " & Convert.ToString(field.GetValue(res)))
            Next
            Return 0
        End If
        Console.Error.WriteLine("usage: Example.exe [--silent <password>] [--user <userId>] renkei <ProcessName> [userId] [key=value ...]")
        Console.Error.WriteLine("       Example.exe [--silent <password>] [--user <userId>] seikyu <jigyoshoNo> <todofukenNo> <shoriTaishoNengetsu> <seikyuKubun> <dataShubetsuCode> <shoruiMei> <file> [file ...]")
        Return 2
    End Function

    Private Function TakeOption(a As List(Of String), name As String) As String
        Dim i = a.IndexOf(name)
        ' An option given last with no value stays in the list and yields Nothing.
        If i < 0 OrElse i + 1 >= a.Count Then Return Nothing
        Dim value = a(i + 1)
        a.RemoveRange(i, 2)
        Return value
    End Function
End Module
