Imports System.Xml

' The BO entry screen's jobs: fetch and init on SAM_tBOEntity, save, delete and print on the
' voucher (menu BOENTRY needs one approval, BOENTRY0 none).
<Collection("db")>
Public Class BOEntryTests
    Private Const OM As String = "OM_BOEntry"

    Private Shared Function Req(ByVal ParamArray arrSets() As String) As String
        Return Request("BOEntry", arrSets)
    End Function

    Private Shared Function SetToDB(ByVal strXml As String, ByVal ParamArray arrSets() As String) As String()
        Return Run(OM, "FnSetToDB", Edit(strXml, arrSets), "False")
    End Function

    ' A new voucher of the request's two lines from the initialised screen, saved on the menu.
    Private Shared Function Create(ByVal strMnu As String, ByVal ParamArray arrSets() As String) As String()
        Return SetToDB(Run(OM, "FnInitPage", Req())(1), {"evOprtnTag=NC", "evMnuId=" & strMnu}.Concat(arrSets).ToArray())
    End Function



    Private Shared Function Col(ByVal strTable As String, ByVal strCol As String, ByVal strId As String) As String
        Dim dtRes As DataTable = Query("SELECT """ & strCol & """ FROM """ & strTable & """ WHERE ""FASTxnID"" = @p0 AND ""OprBrID"" = '101'", strId)
        Return If(dtRes.Rows.Count = 0, "none", CStr(dtRes.Rows(0)(0)))
    End Function

    <Fact>
    Public Sub InitPageSeedsTheBOEntity()
        Dim arrRes() As String = Run(OM, "FnInitPage", Req())
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("101", Cell(arrRes(1), "SAM_tBOEntity/OppBrId"))
        Assert.Equal("15-Dec-2026", Cell(arrRes(1), "SAM_tBOEntity/InstrDt"))
    End Sub

    <Fact>
    Public Sub NewStartsTheGroupAtZero()
        Dim arrRes() As String = Run(OM, "FnFetchFrmDB", Req())
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("0", Cell(arrRes(1), "SAM_tBOEntity/InsGrpID"))
    End Sub

    <Fact>
    Public Sub CreateStoresTheVoucherWithItsBOEntity()
        Dim arrRes() As String = Create("BOENTRY0", "SAM_tBOEntity.OppBrId=102")
        Assert.Equal("P023", Codes(arrRes(1)))
        Assert.Equal("Y", Col("INT_tMiscTxnHdr", "Approve", Id(arrRes(1))))
        Assert.Equal("102", Col("SAM_tBOEntity", "OppBrId", Id(arrRes(1))))
    End Sub

    <Fact>
    Public Sub ViewShowsTheLinesOfTheBOEntitysVoucher()
        Dim strId As String = Id(Create("BOENTRY0")(1))
        Dim arrRes() As String = Run(OM, "FnFetchFrmDB", Req("evOprtnTag=V", "SAM_tBOEntity.FASTxnID=" & strId, "SAM_tBOEntity.BusnDt=15-Dec-2026"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("GrdRecStatus=""U""", Cell(arrRes(1), "TBLCONTROL/TranDet_GrdXml"))
        Assert.Equal("N", Cell(arrRes(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ApproveByAnotherUserPosts()
        Dim strQueued As String = Create("BOENTRY")(1)
        Assert.Equal("N", Col("INT_tMiscTxnHdr", "Approve", Id(strQueued)))
        Assert.Equal("P003", Codes(SetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(1)))
        Assert.Equal("Y", Col("INT_tMiscTxnHdr", "Approve", Id(strQueued)))
    End Sub

    <Fact>
    Public Sub RejectMarksTheVoucher()
        Dim strQueued As String = Create("BOENTRY")(1)
        Assert.Equal("P004", Codes(SetToDB(strQueued, "evOprtnTag=R", "evUsrId=U02")(1)))
        Assert.Equal("Y", Col("INT_tMiscTxnHdr", "Reject", Id(strQueued)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAPendingVoucherWithItsBOEntityButNotAnApprovedOne()
        Dim strQueued As String = Create("BOENTRY")(1)
        Assert.Equal("P002", Codes(Run(OM, "FnDeleteFrmDB", Edit(strQueued, "evOprtnTag=D"))(1)))
        Assert.Equal("none", Col("SAM_tBOEntity", "OppBrId", Id(strQueued)))
        Dim strApproved As String = Create("BOENTRY0")(1)
        Assert.Equal("V099", Codes(Run(OM, "FnDeleteFrmDB", Edit(strApproved, "evOprtnTag=D"))(1)))
        Assert.Equal("101", Col("SAM_tBOEntity", "OppBrId", Id(strApproved)))
    End Sub

    <Fact>
    Public Sub DraftIsSaved()
        Assert.Equal("P005", Codes(SetToDB(Req("TBLCONTROL.IBTNo=71"), "evOprtnTag=NF")(1)))
        Assert.Equal(1, Query("SELECT 1 FROM ""FRW_tDraft"" WHERE ""ScrMVal"" = '71|0|15-Dec-2026'").Rows.Count)
    End Sub

    <Fact>
    Public Sub DraftLoadsByItsId()
        Dim arrRes() As String = Run(OM, "FnFetchFrmDB", Req("evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=BO1"))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("103", Cell(arrRes(1), "SAM_tBOEntity/OppBrId"))
    End Sub

    <Fact>
    Public Sub DraftConfirmedBecomesAVoucher()
        SetToDB(Run(OM, "FnInitPage", Req("TBLCONTROL.IBTNo=72"))(1), "evOprtnTag=NF")
        Dim strKey As String = Query("SELECT ""HDU_PK_ID"" FROM ""FRW_tDraft"" WHERE ""ScrMVal"" = '72|0|15-Dec-2026'").Rows(0)(0)
        Dim arrRes() As String = SetToDB(Run(OM, "FnFetchFrmDB", Req("evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))(1), "evOprtnTag=GC", "evMnuId=BOENTRY0")
        Assert.Equal("P023", Codes(arrRes(1)))
        Assert.Equal(0, Query("SELECT 1 FROM ""FRW_tDraft"" WHERE ""HDU_PK_ID"" = @p0", strKey).Rows.Count)
        Assert.Equal("101", Col("SAM_tBOEntity", "OppBrId", Id(arrRes(1))))
    End Sub

    <Fact>
    Public Sub PrintPutsTheReportUrlOnTheScreen()
        Dim strSaved As String = Create("BOENTRY0")(1)
        Dim arrRes() As String = SetToDB(strSaved, "evOprtnTag=P")
        Assert.Equal("P010", Codes(arrRes(1)))
        Assert.Contains("FromNo=" & Id(strSaved), Cell(arrRes(1), "TBLCONTROLDEF/URL"))
    End Sub

    <Fact>
    Public Sub UIEventHidesTheKeyFieldsOfANewEntry()
        Dim arrRes() As String = Run(OM, "FnCallFrmUIEvent", Req(), "OppBrId", "OnChange")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("HideKeyFlds", Cell(arrRes(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsOfCurrencies()
        Dim objDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Assert.Equal("INR", CStr(objDepr.FnXMLToDS(CStr(Run(OM, "FnRtnListItem", Req(), "CY"))).Tables(0).Rows(0)("Code")))
    End Sub
End Class
