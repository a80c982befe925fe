''' <summary>
''' Checks OM_EODLog. Init fills the branch and business date from the request, and fetch gives back
''' an empty three-element result. Save and the UI event both return the screen with its edits, and
''' the FREQ list is read from the database.
''' </summary>
<Collection("db")>
Public Class EODLogTests
    <Fact>
    Public Sub InitPageSeedsBranchAndBusinessDate()
        Dim arrRes() As String = FnRun("OM_EODLog", "FnInitPage", FnRequest("EODLog", "evBrId=102"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<BrID>102</BrID>", arrRes(1))
        Assert.Contains("<BusnsDt>15-Dec-2026</BusnsDt>", arrRes(1))
    End Sub

    <Fact>
    Public Sub FetchReturnsAnEmptyResult()
        Dim arrRes() As String = FnRun("OM_EODLog", "FnFetchFrmDB", FnRequest("EODLog"))
        ' The fetch gives three elements, all Nothing, so there is no status to check.
        Assert.Equal(3, arrRes.Length)
        Assert.All(arrRes, Sub(s) Assert.Null(s))
    End Sub

    <Fact>
    Public Sub SetToDBAndUIEventReturnTheScreen()
        ' The same request, with ExecTime 19:00, goes to both calls, and each must return it.
        Dim strXml As String = FnRequest("EODLog", "FAS_tTaskBrLink.ExecTime=19:00")
        Dim arrSet() As String = FnRun("OM_EODLog", "FnSetToDB", strXml, "False")
        Dim arrEvt() As String = FnRun("OM_EODLog", "FnCallFrmUIEvent", strXml, "BTNShow", "OnClick")
        Assert.Equal("-1", arrSet(0))
        Assert.Contains("<ExecTime>19:00</ExecTime>", arrSet(1))
        Assert.Equal("-1", arrEvt(0))
        Assert.Contains("<ExecTime>19:00</ExecTime>", arrEvt(1))
    End Sub

    <Fact>
    Public Sub FrequencyListComesFromTheDatabase()
        Dim ds = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(FnRun("OM_EODLog", "FnRtnListItem", FnRequest("EODLog"), "FREQ")))
        Assert.Equal(6, ds.Tables(0).Rows.Count)
    End Sub
End Class
