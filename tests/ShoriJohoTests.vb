' Job 1: CallSendShoriJoho.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ShoriJohoTests

    <Fact>
    Public Sub NoneIsRefusedBeforeAnythingIsSent()
        Assert.Throws(Of ArgumentNullException)(Function() NetworkLogic.CallSendShoriJoho(ProcessName.None))
    End Sub

    <Fact>
    Public Sub CallersCheckStopsTheNoticeRequests()
        Dim refuse As RenkeiDataDelegate = Function(d, id) False
        Dim data As New Dictionary(Of String, String) From {{"oshiraseBangou", "N0001"}}

        Dim res = NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseTempuFileDownload, data, "user1", False, renkeiDataDelegate:=refuse)
        Dim row = DirectCast(res.DataSet, DataSetLibrary.ResponseDataSet).ShoriKekkaJouhou(0)
        Assert.Equal("0002", row.KekkaCode)
        Assert.Equal("S1DSM3011E", row.MessageId)
        Assert.Contains("N0001", row.MessageNaiyou)

        res = NetworkLogic.CallSendShoriJoho(ProcessName.OshiraseKidokuJouhouKoushin, data, "user1", False, renkeiDataDelegate:=refuse)
        Assert.Equal("0001", DirectCast(res.DataSet, DataSetLibrary.ResponseDataSet).ShoriKekkaJouhou(0).KekkaCode)
    End Sub
End Class
