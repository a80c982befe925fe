' The jobs of a voucher screen through its OM class, on its request file and menus (Menu needs
' one approval, Menu & "0" none, Menu & "2" two). MiscTransTests and MiscTransTDSTests run them.
Public MustInherit Class MiscTransJobs
    ''' <summary>
    ''' Each subclass supplies these three values. Every test below builds its request from
    ''' ScreenName, calls methods of the OM class by name and picks menus derived from Menu, so one
    ''' subclass yields the whole suite for one screen.
    ''' </summary>
    Protected MustOverride ReadOnly Property OM As String
    Protected MustOverride ReadOnly Property ScreenName As String
    Protected MustOverride ReadOnly Property Menu As String

    ''' <summary>
    ''' Builds a fresh request from the screen's request file, with any "path=value" settings
    ''' applied.
    ''' </summary>
    Private Function FnReq(ByVal ParamArray arrSets() As String) As String
        Return FnRequest(ScreenName, arrSets)
    End Function

    ''' <summary>
    ''' Edits a copy of an earlier request or response before FnSetToDB runs. This lets a test
    ''' resubmit the screen a save returned (for approve, reject or modify) instead of building a
    ''' new one. The trailing "False" is passed through to the OM method as given.
    ''' </summary>
    Private Function FnSetToDB(ByVal strXml As String, ByVal ParamArray arrSets() As String) As String()
        Return FnRun(OM, "FnSetToDB", FnEdit(strXml, arrSets), "False")
    End Function

    ' A new voucher of the request's two lines, saved on the menu.
    Private Function FnCreate(ByVal strMnu As String) As String()
        ' Returns the whole result array. Callers read element 1 as the saved screen, from which
        ' FnId takes the voucher id.
        Return FnSetToDB(FnReq(), "evOprtnTag=NC", "evMnuId=" & strMnu)
    End Function

    <Fact>
    Public Sub InitPageSetsTheDefaults()
        ' Across these tests, element 0 is '-1' when the OM method accepts and '0' when it
        ' refuses. Element 1 is the returned screen XML, which FnCell reads by path.
        Dim arrRes() As String = FnRun(OM, "FnInitPage", FnReq())
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("101", FnCell(arrRes(1), "INT_tMiscTxnDet/BrId"))
        Assert.Equal("INR", FnCell(arrRes(1), "INT_tMiscTxnDet/TxnCyID"))
    End Sub

    <Fact>
    Public Sub NewPrefillsTheMenusDefaultLine()
        ' A fetch with no operation tag prefills the menu's default line: product GL01 and a
        ' non-empty GL head.
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnReq())
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("GL01", FnCell(arrRes(1), "INT_tMiscTxnDet/PrdID"))
        Assert.NotEqual("", FnCell(arrRes(1), "INT_tMiscTxnDet/GlHeadID"))
    End Sub

    <Fact>
    Public Sub NewWithAnIBTNumberLoadsItsLines()
        ' An IBT number makes the fetch load that transfer's lines into the TranDet_GrdXml grid.
        ' The test expects two rows, the second a credit of 250.
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnReq("TBLCONTROL.IBTNo=9001"))
        Dim dtGrd As DataTable = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(FnCell(arrRes(1), "TBLCONTROL/TranDet_GrdXml")).Tables(0)
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(2, dtGrd.Rows.Count)
        Assert.Equal("250", CStr(dtGrd.Rows(1)("CrAmt")))
    End Sub

    <Fact>
    Public Sub CreateWithoutApprovalPostsAtOnce()
        ' With no approval needed, the save posts at once: the header is approved by 'Auto', and
        ' each of the two lines reaches the detail, ledger and day-transaction tables.
        Dim arrRes() As String = FnCreate(Menu & "0")
        Dim strId As String = FnId(arrRes(1))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P023", FnCodes(arrRes(1)))
        Assert.Contains("number " & strId, arrRes(1))
        Assert.Equal("Y", CStr(FnHdr(strId)("Approve")))
        Assert.Equal("Auto", CStr(FnHdr(strId)("LstApprvdBy")))
        Assert.Equal(2, FnCount("INT_tMiscTxnDet", "FASTxnID", strId))
        Assert.Equal(2, FnCount("INT_tInstLdgrHdr", "FASTxnID", strId))
        Assert.Equal(2, FnCount("FAS_tDayTrans", "FASTxnID", strId))
    End Sub

    <Fact>
    Public Sub ApprovalFlowQueuesThenPosts()
        ' On Menu the save queues the voucher: ledger headers are written, but FAS_tDayTrans stays
        ' empty until approval.
        Dim strQueued As String = FnCreate(Menu)(1)
        Dim strId As String = FnId(strQueued)
        Assert.Equal("N", CStr(FnHdr(strId)("Approve")))
        Assert.Equal(2, FnCount("INT_tInstLdgrHdr", "FASTxnID", strId))
        Assert.Equal(0, FnCount("FAS_tDayTrans", "FASTxnID", strId))
        ' Approval by the same default user that saved the voucher is refused with P007. Only U02
        ' gets P003 and the posting.
        Assert.Equal("P007", FnCodes(FnSetToDB(strQueued, "evOprtnTag=A")(1)))
        Dim arrRes() As String = FnSetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P003", FnCodes(arrRes(1)))
        Assert.Equal("U02", CStr(FnHdr(strId)("LstApprvdBy")))
        ' Approval sets Approve to 'Y' on every ledger header of the voucher, so the DISTINCT
        ' query returns one row.
        Assert.Equal("Y", CStr(FnQuery("SELECT DISTINCT ""Approve"" FROM ""INT_tInstLdgrHdr"" WHERE ""FASTxnID"" = @p0", strId).Rows(0)(0)))
        Assert.Equal(2, FnCount("FAS_tDayTrans", "FASTxnID", strId))
        ' A second approval of an already approved voucher is refused with P008.
        Assert.Equal("P008", FnCodes(FnSetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(1)))
    End Sub

    <Fact>
    Public Sub ApprovalKeepsTheIdDrawnForABRSLine()
        ' Swaps the grid's GL01 product for BRS01 before saving, so the ledger detail rows get
        ' BRDIDs at save time.
        Dim strQueued As String = FnSetToDB(FnReq(), "evOprtnTag=NC", "TBLCONTROL.TranDet_GrdXml=" & FnCell(FnReq(), "TBLCONTROL/TranDet_GrdXml").Replace("PrdID=""GL01""", "PrdID=""BRS01"""))(1)
        ' string_agg joins the non-empty BRDIDs into one text. Equal text before and after
        ' approval shows that approval kept the ids instead of drawing new ones.
        Dim strSql As String = "SELECT string_agg(""BRDID"", ',') FROM ""INT_tInstLdgrDet"" WHERE ""FASTxnID"" = @p0 AND ""BRDID"" <> ''"
        Dim strBRDIDs As String = CStr(FnQuery(strSql, FnId(strQueued)).Rows(0)(0))
        Assert.Equal("-1", FnSetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(0))
        Assert.Equal(strBRDIDs, CStr(FnQuery(strSql, FnId(strQueued)).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SecondLevelMenuRecordsOneApprovalPerUser()
        ' Menu & "2" takes two approvals. U02's first is recorded (P014), U02 approving again is
        ' refused (V040), and the header stays unapproved.
        Dim strQueued As String = FnCreate(Menu & "2")(1)
        Assert.Equal("P014", FnCodes(FnSetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(1)))
        Assert.Equal("V040", FnCodes(FnSetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(1)))
        Assert.Equal("N", CStr(FnHdr(FnId(strQueued))("Approve")))
    End Sub

    <Fact>
    Public Sub UnbalancedLinesAreRefused()
        ' A debit of 100 against a credit of 60, with the credit line's PrdID empty. The expected
        ' codes are V002 then V600.
        Dim arrRes() As String = FnSetToDB(FnReq(), "evOprtnTag=NC", "TBLCONTROL.TranDet_GrdXml=<NewDataSet><ITEMDET PrdID=""GL01"" GLHeadID=""501010"" TxnType=""Debit"" DrAmt=""100"" CrAmt=""0""/><ITEMDET PrdID="""" GLHeadID=""501023"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""60""/></NewDataSet>")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V002,V600", FnCodes(arrRes(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsTheSavedLines()
        Dim strId As String = FnId(FnCreate(Menu & "0")(1))
        ' View (V) returns the saved lines marked GrdRecStatus U and evRecModifiedStatus N. An
        ' unknown id such as 999 gives P019.
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=V", "INT_tMiscTxnHdr.FASTxnID=" & strId))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("GrdRecStatus=""U""", FnCell(arrRes(1), "TBLCONTROL/TranDet_GrdXml"))
        Assert.Equal("N", FnCell(arrRes(1), "evRecModifiedStatus"))
        Assert.Equal("P019", FnCodes(FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=V", "INT_tMiscTxnHdr.FASTxnID=999"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyLoadsTheQueuedScreenOnly()
        Dim strId As String = FnId(FnCreate(Menu)(1))
        ' Modify (M) loads a voucher still waiting for approval. An auto-approved one is refused
        ' with V017.
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=M", "INT_tMiscTxnHdr.FASTxnID=" & strId))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(strId, FnId(arrRes(1)))
        Dim strApproved As String = FnId(FnCreate(Menu & "0")(1))
        Assert.Equal("V017", FnCodes(FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=M", "INT_tMiscTxnHdr.FASTxnID=" & strApproved))(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryLoadsByItsId()
        Dim strId As String = FnId(FnCreate(Menu)(1))
        ' The pending entry is found in FRW_tUnAuth, whose ScrMVal has the form "0|voucher
        ' id|business date". Its HDU_PK_ID then drives the U fetch.
        Dim strKey As String = FnQuery("SELECT ""HDU_PK_ID"" FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = @p0 AND ""ScrMVal"" = @p1", Menu, "0|" & strId & "|15-Dec-2026").Rows(0)(0)
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=U", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal(strId, FnId(arrRes(1)))
        ' Loading through the pending entry marks the screen as modified (Y), unlike the V view.
        Assert.Equal("Y", FnCell(arrRes(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub HistoryIsNotImplemented()
        ' History (H) on this screen answers Err013.
        Assert.Equal("Err013", FnCodes(FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=1"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyReplacesTheLinesAndDropsTheDeletedOne()
        Dim strQueued As String = FnCreate(Menu)(1)
        Dim strId As String = FnId(strQueued)
        ' Reads the two saved lines in serial order so their TxnIDs can be reused: row 0 is kept
        ' and row 1 is deleted.
        Dim dtLines As DataTable = FnQuery("SELECT ""TxnInsGrpSlNo"", ""TxnID"" FROM ""INT_tMiscTxnDet"" WHERE ""FASTxnID"" = @p0 AND ""OprBrID"" = '101' ORDER BY 1", strId)
        Dim strLine As String = " BrID=""101"" PrdID=""GL01"" AcctID="""" TxnCyID=""INR"" ValueDt=""15-Dec-2026"" OptnTypeID=""GL"" BOID="""" TTNDAcctlsas="""" "
        ' The kept line carries GrdRecStatus U and its existing TxnID. The added line has MI with
        ' an empty serial and id. The deleted line goes in TranDet_DelRows, not in the grid.
        Dim strKept As String = "<ITEMDET TxnInsGrpSlNo=""1"" TxnIDHdr=""" & dtLines.Rows(0)(1) & """ GLHeadID=""501010"" TxnType=""Debit"" DrAmt=""100"" CrAmt=""0"" Narration=""Rent"" GrdRecStatus=""U""" & strLine & "/>"
        Dim strAdded As String = "<ITEMDET TxnInsGrpSlNo="""" TxnIDHdr="""" GLHeadID=""501023"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""100"" Narration=""Rent payable"" GrdRecStatus=""MI""" & strLine & "/>"
        Dim strDeleted As String = "<ITEMDET TxnInsGrpSlNo=""2"" TxnIDHdr=""" & dtLines.Rows(1)(1) & """ GLHeadID=""501023"" TxnType=""Credit"" DrAmt=""0"" CrAmt=""100"" Narration=""Rent"" GrdRecStatus=""U""" & strLine & "/>"
        Dim arrRes() As String = FnSetToDB(strQueued, "evOprtnTag=MC", "TBLCONTROL.TranDet_GrdXml=<NewDataSet>" & strKept & strAdded & "</NewDataSet>", "TBLCONTROL.TranDet_DelRows=" & strDeleted)
        Assert.Equal("-1", arrRes(0))
        Dim dtNow As DataTable = FnQuery("SELECT ""TxnInsGrpSlNo"", ""Narration"" FROM ""INT_tMiscTxnDet"" WHERE ""FASTxnID"" = @p0 AND ""OprBrID"" = '101' ORDER BY 1", strId)
        ' Serials after the modify are 1 and 3: the kept line stays 1, the deleted line's 2 is not
        ' reused, and the added line takes the next number.
        Assert.Equal("1,3", String.Join(",", dtNow.Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        Assert.Equal("Rent payable", CStr(dtNow.Rows(1)(1)))
        Assert.Equal(0, FnCount("INT_tInstLdgrHdr", "TxnID", dtLines.Rows(1)(1)))
        ' No evUsrId is set on this save, and the header records U01 as the modifier.
        Assert.Equal("U01", CStr(FnHdr(strId)("LstModBy")))
    End Sub

    <Fact>
    Public Sub RejectMarksTheVoucher()
        Dim strQueued As String = FnCreate(Menu)(1)
        ' Reject (R) by U02 returns P004 and sets the header's Reject flag.
        Dim arrRes() As String = FnSetToDB(strQueued, "evOprtnTag=R", "evUsrId=U02")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P004", FnCodes(arrRes(1)))
        Assert.Equal("Y", CStr(FnHdr(FnId(strQueued))("Reject")))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAPendingVoucherButNotAnApprovedOne()
        Dim strQueued As String = FnCreate(Menu)(1)
        ' FnDeleteFrmDB removes a pending voucher's header and ledger headers (P002). It refuses
        ' an auto-approved one with status '0' and V099 and leaves its header.
        Dim arrRes() As String = FnRun(OM, "FnDeleteFrmDB", FnEdit(strQueued, "evOprtnTag=D"))
        Assert.Equal("P002", FnCodes(arrRes(1)))
        Assert.Equal(0, FnCount("INT_tMiscTxnHdr", "FASTxnID", FnId(strQueued)))
        Assert.Equal(0, FnCount("INT_tInstLdgrHdr", "FASTxnID", FnId(strQueued)))
        Dim strApproved As String = FnCreate(Menu & "0")(1)
        arrRes = FnRun(OM, "FnDeleteFrmDB", FnEdit(strApproved, "evOprtnTag=D"))
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V099", FnCodes(arrRes(1)))
        Assert.Equal(1, FnCount("INT_tMiscTxnHdr", "FASTxnID", FnId(strApproved)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedLoadedUpdatedAndConfirmed()
        Assert.Equal("P005", FnCodes(FnSetToDB(FnReq(), "evOprtnTag=NF")(1)))
        ' The key is cast to integer for max so that keys compare as numbers, e.g. 10 above 9, not
        ' as text where "9" > "10".
        Dim strKey As String = FnQuery("SELECT max(""HDU_PK_ID""::integer)::text FROM ""FRW_tDraft"" WHERE ""MnuID"" = @p0", Menu).Rows(0)(0)
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        Assert.Equal("-1", arrRes(0))
        ' GF saves the loaded draft again (P005). GC then turns it into a voucher (P023), after
        ' which the draft row is gone and two detail lines exist.
        Assert.Equal("P005", FnCodes(FnSetToDB(arrRes(1), "evOprtnTag=GF")(1)))
        arrRes = FnSetToDB(arrRes(1), "evOprtnTag=GC")
        Assert.Equal("P023", FnCodes(arrRes(1)))
        Assert.Equal(0, FnCount("FRW_tDraft", "HDU_PK_ID", strKey))
        Assert.Equal(2, FnCount("INT_tMiscTxnDet", "FASTxnID", FnId(arrRes(1))))
    End Sub

    <Fact>
    Public Sub PrintPutsTheReportUrlOnTheScreen()
        Dim strId As String = FnId(FnCreate(Menu & "0")(1))
        ' Print (P) of a posted voucher returns P010, a 'Receipt Number' message and a report URL
        ' whose FromNo is the voucher id.
        Dim arrRes() As String = FnSetToDB(FnReq("INT_tMiscTxnHdr.FASTxnID=" & strId), "evOprtnTag=P")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P010", FnCodes(arrRes(1)))
        Assert.Equal("Receipt Number " & strId, FnCell(arrRes(1), "Messages/Msg"))
        Assert.Contains("FromNo=" & strId, FnCell(arrRes(1), "TBLCONTROLDEF/URL"))
    End Sub

    <Fact>
    Public Sub ConfirmInfoGivesTheVouchersReference()
        Dim strSaved As String = FnCreate(Menu & "0")(1)
        ' FnLSASMSG on a saved screen returns two comma-joined numbers in element 0 and the
        ' voucher id in element 1.
        Dim arrRes() As String = FnRun(OM, "FnLSASMSG", FnEdit(strSaved, "evOprtnTag=MC"), "False")
        Assert.Matches("^\d+,\d+$", arrRes(0))
        Assert.Equal(FnId(strSaved), arrRes(1))
    End Sub

    <Fact>
    Public Sub UIEventHidesTheKeyFieldsOfANewVoucher()
        ' A TxnType OnChange event on a new voucher's screen returns the task HideKeyFlds.
        Dim arrRes() As String = FnRun(OM, "FnCallFrmUIEvent", FnReq(), "TxnType", "OnChange")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("HideKeyFlds", FnCell(arrRes(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsOfTaskTypes()
        Dim objDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
        ' The TSKTY list comes back as XML whose first row has Code FAS.
        Assert.Equal("FAS", CStr(objDepr.FnXMLToDS(CStr(FnRun(OM, "FnRtnListItem", FnReq(), "TSKTY"))).Tables(0).Rows(0)("Code")))
    End Sub
End Class

<Collection("db")>
Public Class MiscTransTests
    Inherits MiscTransJobs
    ''' <summary>
    ''' Runs the shared jobs on the plain screen with menus MISCTRN, MISCTRN0 and MISCTRN2.
    ''' </summary>
    Protected Overrides ReadOnly Property OM As String = "OM_MiscTrans"
    Protected Overrides ReadOnly Property ScreenName As String = "MiscTrans"
    Protected Overrides ReadOnly Property Menu As String = "MISCTRN"
End Class
