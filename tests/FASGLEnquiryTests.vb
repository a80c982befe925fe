''' <summary>
''' Exercises the GL enquiry screen, OM_FASGLEnquiryFT, whose save and fetch check the request and
''' report the result. A good request gives status -1 and no message codes from either call, under
''' tag E or V. A head, branch or date range that fails its check gives status 0 with a V code.
''' </summary>
<Collection("db")>
Public Class FASGLEnquiryTests
    <Fact>
    Public Sub InitPageReturnsTheScreen()
        Dim arrRes() As String = FnRun("OM_FASGLEnquiryFT", "FnInitPage", FnRequest("FASGLEnquiryFT"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<GLHeadId>501010</GLHeadId>", arrRes(1))
    End Sub

    <Fact>
    Public Sub ExecuteAndViewPassAGoodRequest()
        ' Both calls take the trailing "False"; the pair is then run again with the tags swapped.
        Dim arrSet() As String = FnRun("OM_FASGLEnquiryFT", "FnSetToDB", FnRequest("FASGLEnquiryFT", "evOprtnTag=E"), "False")
        Dim arrFetch() As String = FnRun("OM_FASGLEnquiryFT", "FnFetchFrmDB", FnRequest("FASGLEnquiryFT"), "False")
        Assert.Equal("-1", arrSet(0))
        Assert.Equal("", FnCodes(arrSet(1)))
        Assert.Equal("-1", arrFetch(0))
        Assert.Equal("", FnCodes(arrFetch(1)))
        arrSet = FnRun("OM_FASGLEnquiryFT", "FnSetToDB", FnRequest("FASGLEnquiryFT", "evOprtnTag=V"), "False")
        arrFetch = FnRun("OM_FASGLEnquiryFT", "FnFetchFrmDB", FnRequest("FASGLEnquiryFT", "evOprtnTag=E"), "False")
        Assert.Equal("-1", arrSet(0))
        Assert.Equal("-1", arrFetch(0))
    End Sub

    <Fact>
    Public Sub UnknownHeadIsRefused()
        Dim arrRes() As String = FnRun("OM_FASGLEnquiryFT", "FnSetToDB", FnRequest("FASGLEnquiryFT", "evOprtnTag=E", "TBLCONTROL.GLHeadId=999999"), "False")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V017", FnCodes(arrRes(1)))
        ' The search starts at <Messages>, so only the message part, not the echoed screen, must
        ' name GLHeadId.
        Assert.Contains("GLHeadId", arrRes(1).Substring(arrRes(1).IndexOf("<Messages>")))
    End Sub

    <Fact>
    Public Sub UnknownBranchIsRefused()
        Dim arrRes() As String = FnRun("OM_FASGLEnquiryFT", "FnFetchFrmDB", FnRequest("FASGLEnquiryFT", "TBLCONTROL.BrID=999"), "False")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V017", FnCodes(arrRes(1)))
    End Sub

    <Fact>
    Public Sub ReversedDatesAreRefused()
        ' The later FromDt reverses the date range, and V800 comes back.
        Dim arrRes() As String = FnRun("OM_FASGLEnquiryFT", "FnFetchFrmDB", FnRequest("FASGLEnquiryFT", "TBLCONTROL.FromDt=16-Dec-2026"), "False")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V800", FnCodes(arrRes(1)))
    End Sub

    <Fact>
    Public Sub UIEventReturnsTheScreen()
        Dim arrRes() As String = FnRun("OM_FASGLEnquiryFT", "FnCallFrmUIEvent", FnRequest("FASGLEnquiryFT", "TBLCONTROL.ToDt=10-Dec-2026"), "ToDt", "OnChange")
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<ToDt>10-Dec-2026</ToDt>", arrRes(1))
    End Sub

    <Fact>
    Public Sub ListItemsOfOperators()
        Dim dsOpr = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(FnRun("OM_FASGLEnquiryFT", "FnRtnListItem", FnRequest("FASGLEnquiryFT"), "BSOPR")))
        ' List code BSOPR gives three rows.
        Assert.Equal(3, dsOpr.Tables(0).Rows.Count)
    End Sub
End Class
