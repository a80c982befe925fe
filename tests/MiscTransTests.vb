Imports System.Xml

' The jobs of a voucher screen through its OM class, on its request file and menus (Menu needs
' one approval, Menu & "0" none, Menu & "2" two). MiscTransTests and MiscTransTDSTests run them.
Public MustInherit Class MiscTransJobs
    Protected MustOverride ReadOnly Property OM As String
    Protected MustOverride ReadOnly Property ScreenName As String
    Protected MustOverride ReadOnly Property Menu As String

    Private Function Req(ByVal ParamArray arrSets() As String) As String
        Return Request(ScreenName, arrSets)
    End Function

    Private Function SetToDB(ByVal strXml As String, ByVal ParamArray arrSets() As String) As String()
        Return Run(OM, "FnSetToDB", Edit(strXml, arrSets), "False")
    End Function

    ' A new voucher of the request's two lines, saved on the menu.
    Private Function Create(ByVal strMnu As String) As String()
        Return SetToDB(Req(), "evOprtnTag=NC", "evMnuId=" & strMnu)
    End Function




    Private Shared Function Count(ByVal strTable As String, ByVal strIdCol As String, ByVal strId As String) As Integer
        Return CInt(Query("SELECT count(*) FROM """ & strTable & """ WHERE """ & strIdCol & """ = @p0", strId).Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPageSetsTheDefaults()
        Dim arrRes() As String = Run(OM, "FnInitPage", Req())
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("101", Cell(arrRes(1), "INT_tMiscTxnDet/BrId"))
        Assert.Equal("INR", Cell(arrRes(1), "INT_tMiscTxnDet/TxnCyID"))
    End Sub

    <Fact>
    Public Sub NewPrefillsTheMenusDefaultLine()
        Dim arrRes() As String = Run(OM, "FnFetchFrmDB", Req())
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("GL01", Cell(arrRes(1), "INT_tMiscTxnDet/PrdID"))
        Assert.NotEqual("", Cell(arrRes(1), "INT_tMiscTxnDet/GlHeadID"))
    End Sub

    <Fact>
    Public Sub NewWithAnIBTNumberLoadsItsLines()
        Dim arrRes() As String = Run(OM, "FnFetchFrmDB", Req("TBLCONTROL.IBTNo=9001"))
        Dim dtGrd As DataTable = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(arrRes(1), "TBLCONTROL/TranDet_GrdXml")).Tables(0)
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(2, dtGrd.Rows.Count)
        Assert.Equal("250", CStr(dtGrd.Rows(1)("CrAmt")))
    End Sub

    <Fact>
    Public Sub CreateWithoutApprovalPostsAtOnce()
        Dim arrRes() As String = Create(Menu & "0")
        Dim strId As String = Id(arrRes(1))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P023", Codes(arrRes(1)))
        Assert.Contains("number " & strId, arrRes(1))
        Assert.Equal("Y", CStr(Hdr(strId)("Approve")))
        Assert.Equal("Auto", CStr(Hdr(strId)("LstApprvdBy")))
        Assert.Equal(2, Count("INT_tMiscTxnDet", "FASTxnID", strId))
        Assert.Equal(2, Count("INT_tInstLdgrHdr", "FASTxnID", strId))
        Assert.Equal(2, Count("FAS_tDayTrans", "FASTxnID", strId))
    End Sub

    <Fact>
    Public Sub ApprovalFlowQueuesThenPosts()
        Dim strQueued As String = Create(Menu)(1)
        Dim strId As String = Id(strQueued)
        Assert.Equal("N", CStr(Hdr(strId)("Approve")))
        Assert.Equal(2, Count("INT_tInstLdgrHdr", "FASTxnID", strId))
        Assert.Equal(0, Count("FAS_tDayTrans", "FASTxnID", strId))
        Assert.Equal("P007", Codes(SetToDB(strQueued, "evOprtnTag=A")(1)))
        Dim arrRes() As String = SetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P003", Codes(arrRes(1)))
        Assert.Equal("U02", CStr(Hdr(strId)("LstApprvdBy")))
        Assert.Equal("Y", CStr(Query("SELECT DISTINCT ""Approve"" FROM ""INT_tInstLdgrHdr"" WHERE ""FASTxnID"" = @p0", strId).Rows(0)(0)))
        Assert.Equal(2, Count("FAS_tDayTrans", "FASTxnID", strId))
        Assert.Equal("P008", Codes(SetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(1)))
    End Sub

    <Fact>
    Public Sub ApprovalKeepsTheIdDrawnForABRSLine()
        Dim strQueued As String = SetToDB(Req(), "evOprtnTag=NC", "TBLCONTROL.TranDet_GrdXml=" & Cell(Req(), "TBLCONTROL/TranDet_GrdXml").Replace("PrdID=""GL01""", "PrdID=""BRS01"""))(1)
        Dim strSql As String = "SELECT string_agg(""BRDID"", ',') FROM ""INT_tInstLdgrDet"" WHERE ""FASTxnID"" = @p0 AND ""BRDID"" <> ''"
        Dim strBRDIDs As String = CStr(Query(strSql, Id(strQueued)).Rows(0)(0))
        Assert.Equal("-1", SetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(0))
        Assert.Equal(strBRDIDs, CStr(Query(strSql, Id(strQueued)).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SecondLevelMenuRecordsOneApprovalPerUser()
        Dim strQueued As String = Create(Menu & "2")(1)
        Assert.Equal("P014", Codes(SetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(1)))
        Assert.Equal("V040", Codes(SetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(1)))
        Assert.Equal("N", CStr(Hdr(Id(strQueued))("Approve")))
    End Sub

    <Fact>
    Public Sub UnbalancedLinesAreRefused()
        Dim arrRes() As String = SetToDB(Req(), "evOprtnTag=NC", "TBLCONTROL.TranDet_GrdXml=<NewDataSet><ITEMDET PrdID=""GL01"" GLHeadID=""501010"" TxnType=""Debit"" DrAmt=""100"" CrAmt=""0""/><ITEMDET PrdID="""" GLHeadID=""501023"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""60""/></NewDataSet>")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V002,V600", Codes(arrRes(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsTheSavedLines()
        Dim strId As String = Id(Create(Menu & "0")(1))
        Dim arrRes() As String = Run(OM, "FnFetchFrmDB", Req("evOprtnTag=V", "INT_tMiscTxnHdr.FASTxnID=" & strId))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("GrdRecStatus=""U""", Cell(arrRes(1), "TBLCONTROL/TranDet_GrdXml"))
        Assert.Equal("N", Cell(arrRes(1), "evRecModifiedStatus"))
        Assert.Equal("P019", Codes(Run(OM, "FnFetchFrmDB", Req("evOprtnTag=V", "INT_tMiscTxnHdr.FASTxnID=999"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyLoadsTheQueuedScreenOnly()
        Dim strId As String = Id(Create(Menu)(1))
        Dim arrRes() As String = Run(OM, "FnFetchFrmDB", Req("evOprtnTag=M", "INT_tMiscTxnHdr.FASTxnID=" & strId))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(strId, Id(arrRes(1)))
        Dim strApproved As String = Id(Create(Menu & "0")(1))
        Assert.Equal("V017", Codes(Run(OM, "FnFetchFrmDB", Req("evOprtnTag=M", "INT_tMiscTxnHdr.FASTxnID=" & strApproved))(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryLoadsByItsId()
        Dim strId As String = Id(Create(Menu)(1))
        Dim strKey As String = Query("SELECT ""HDU_PK_ID"" FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = @p0 AND ""ScrMVal"" = @p1", Menu, "0|" & strId & "|15-Dec-2026").Rows(0)(0)
        Dim arrRes() As String = Run(OM, "FnFetchFrmDB", Req("evOprtnTag=U", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(strId, Id(arrRes(1)))
        Assert.Equal("Y", Cell(arrRes(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub HistoryIsNotImplemented()
        Assert.Equal("Err013", Codes(Run(OM, "FnFetchFrmDB", Req("evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=1"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyReplacesTheLinesAndDropsTheDeletedOne()
        Dim strQueued As String = Create(Menu)(1)
        Dim strId As String = Id(strQueued)
        Dim dtLines As DataTable = Query("SELECT ""TxnInsGrpSlNo"", ""TxnID"" FROM ""INT_tMiscTxnDet"" WHERE ""FASTxnID"" = @p0 AND ""OprBrID"" = '101' ORDER BY 1", strId)
        Dim strLine As String = " BrID=""101"" PrdID=""GL01"" AcctID="""" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" OptnTypeID=""GL"" BOID="""" TTNDAcctlsas="""" "
        Dim strKept As String = "<ITEMDET TxnInsGrpSlNo=""1"" TxnIDHdr=""" & dtLines.Rows(0)(1) & """ GLHeadID=""501010"" TxnType=""Debit"" DrAmt=""100"" CrAmt=""0"" Narration=""Rent"" GrdRecStatus=""U""" & strLine & "/>"
        Dim strAdded As String = "<ITEMDET TxnInsGrpSlNo="""" TxnIDHdr="""" GLHeadID=""501023"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""100"" Narration=""Rent payable"" GrdRecStatus=""MI""" & strLine & "/>"
        Dim strDeleted As String = "<ITEMDET TxnInsGrpSlNo=""2"" TxnIDHdr=""" & dtLines.Rows(1)(1) & """ GLHeadID=""501023"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""100"" Narration=""Rent"" GrdRecStatus=""U""" & strLine & "/>"
        Dim arrRes() As String = SetToDB(strQueued, "evOprtnTag=MC", "TBLCONTROL.TranDet_GrdXml=<NewDataSet>" & strKept & strAdded & "</NewDataSet>", "TBLCONTROL.TranDet_DelRows=" & strDeleted)
        Assert.Equal("-1", arrRes(0))
        Dim dtNow As DataTable = Query("SELECT ""TxnInsGrpSlNo"", ""Narration"" FROM ""INT_tMiscTxnDet"" WHERE ""FASTxnID"" = @p0 AND ""OprBrID"" = '101' ORDER BY 1", strId)
        Assert.Equal("1,3", String.Join(",", dtNow.Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        Assert.Equal("Rent payable", CStr(dtNow.Rows(1)(1)))
        Assert.Equal(0, Count("INT_tInstLdgrHdr", "TxnID", dtLines.Rows(1)(1)))
        Assert.Equal("U01", CStr(Hdr(strId)("LstModBy")))
    End Sub

    <Fact>
    Public Sub RejectMarksTheVoucher()
        Dim strQueued As String = Create(Menu)(1)
        Dim arrRes() As String = SetToDB(strQueued, "evOprtnTag=R", "evUsrId=U02")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P004", Codes(arrRes(1)))
        Assert.Equal("Y", CStr(Hdr(Id(strQueued))("Reject")))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAPendingVoucherButNotAnApprovedOne()
        Dim strQueued As String = Create(Menu)(1)
        Dim arrRes() As String = Run(OM, "FnDeleteFrmDB", Edit(strQueued, "evOprtnTag=D"))
        Assert.Equal("P002", Codes(arrRes(1)))
        Assert.Equal(0, Count("INT_tMiscTxnHdr", "FASTxnID", Id(strQueued)))
        Assert.Equal(0, Count("INT_tInstLdgrHdr", "FASTxnID", Id(strQueued)))
        Dim strApproved As String = Create(Menu & "0")(1)
        arrRes = Run(OM, "FnDeleteFrmDB", Edit(strApproved, "evOprtnTag=D"))
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V099", Codes(arrRes(1)))
        Assert.Equal(1, Count("INT_tMiscTxnHdr", "FASTxnID", Id(strApproved)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedLoadedUpdatedAndConfirmed()
        Assert.Equal("P005", Codes(SetToDB(Req(), "evOprtnTag=NF")(1)))
        Dim strKey As String = Query("SELECT max(""HDU_PK_ID""::integer)::text FROM ""FRW_tDraft"" WHERE ""MnuID"" = @p0", Menu).Rows(0)(0)
        Dim arrRes() As String = Run(OM, "FnFetchFrmDB", Req("evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P005", Codes(SetToDB(arrRes(1), "evOprtnTag=GF")(1)))
        arrRes = SetToDB(arrRes(1), "evOprtnTag=GC")
        Assert.Equal("P023", Codes(arrRes(1)))
        Assert.Equal(0, Count("FRW_tDraft", "HDU_PK_ID", strKey))
        Assert.Equal(2, Count("INT_tMiscTxnDet", "FASTxnID", Id(arrRes(1))))
    End Sub

    <Fact>
    Public Sub PrintPutsTheReportUrlOnTheScreen()
        Dim strId As String = Id(Create(Menu & "0")(1))
        Dim arrRes() As String = SetToDB(Req("INT_tMiscTxnHdr.FASTxnID=" & strId), "evOprtnTag=P")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P010", Codes(arrRes(1)))
        Assert.Contains("FromNo=" & strId, Cell(arrRes(1), "TBLCONTROLDEF/URL"))
    End Sub

    <Fact>
    Public Sub ConfirmInfoGivesTheVouchersReference()
        Dim strSaved As String = Create(Menu & "0")(1)
        Dim arrRes() As String = Run(OM, "FnLSASMSG", Edit(strSaved, "evOprtnTag=MC"), "False")
        Assert.Matches("^\d+,\d+$", arrRes(0))
        Assert.Equal(Id(strSaved), arrRes(1))
    End Sub

    <Fact>
    Public Sub UIEventHidesTheKeyFieldsOfANewVoucher()
        Dim arrRes() As String = Run(OM, "FnCallFrmUIEvent", Req(), "TxnType", "OnChange")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("HideKeyFlds", Cell(arrRes(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsOfTaskTypesAndCurrencies()
        Dim objDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Assert.Equal("FAS", CStr(objDepr.FnXMLToDS(CStr(Run(OM, "FnRtnListItem", Req(), "TSKTY"))).Tables(0).Rows(0)("Code")))
        Assert.Equal("INR", CStr(objDepr.FnXMLToDS(CStr(Run(OM, "FnRtnListItem", Req(), "CY"))).Tables(0).Rows(0)("Code")))
    End Sub
End Class

<Collection("db")>
Public Class MiscTransTests
    Inherits MiscTransJobs
    Protected Overrides ReadOnly Property OM As String = "OM_MiscTrans"
    Protected Overrides ReadOnly Property ScreenName As String = "MiscTrans"
    Protected Overrides ReadOnly Property Menu As String = "MISCTRN"
End Class
