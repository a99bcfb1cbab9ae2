' Job 2: SendSeikyuJoho.
Public Class SeikyuJohoTests

    Private Shared Function Send(file As String) As ResultClass.SendResultData
        Return NetworkLogic.SendSeikyuJoho("1234567890", "13", New List(Of String) From {file}, "202611", "0", New List(Of String) From {"202610"},
                                           New Dictionary(Of String, Integer) From {{"請求書", 1}},
                                           New Dictionary(Of String, List(Of String)) From {{Path.GetFileName(file), New List(Of String) From {"7111", "請求書"}}}, "user1")
    End Function

    <Fact>
    Public Sub FailsWithoutTempFolderOrToolPath()
        Dim temp = Environment.GetEnvironmentVariable("TEMP")
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim file = Path.Combine(folder, "claim.csv")
        IO.File.WriteAllText(file, "1,2,3")
        Try
            Environment.SetEnvironmentVariable("TEMP", Path.Combine(folder, "missing"))
            Assert.Throws(Of DataAccessException)(Function() Send(file))

            Environment.SetEnvironmentVariable("TEMP", folder)
            Assert.Throws(Of DataAccessException)(Function() Send(file))
        Finally
            Environment.SetEnvironmentVariable("TEMP", temp)
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
