' The BO entry screen's jobs: fetch and init on SAM_tBOEntity, save, delete and print on the
' voucher (menu BOENTRY needs one approval, BOENTRY0 none).
<Collection("db")>
Public Class BOEntryTests
    ''' <summary>
    ''' Every call in this class names the OM_BOEntry class through this constant, which FnRun takes
    ''' as its first argument ahead of the function name and the screen XML.
    ''' </summary>
    Private Const OM As String = "OM_BOEntry"

    ''' <summary>
    ''' Builds the BOEntry screen request with the given "Table.Field=value" or "evVar=value" edits;
    ''' with no edits it gives the base request the other tests start from.
    ''' </summary>
    Private Shared Function FnReq(ByVal ParamArray arrSets() As String) As String
        Return FnRequest("BOEntry", arrSets)
    End Function

    ''' <summary>
    ''' Applies the edits to a screen XML that already exists, so a test can send a saved screen
    ''' again with a new tag and user; the trailing "False" goes to FnSetToDB as is.
    ''' </summary>
    Private Shared Function FnSetToDB(ByVal strXml As String, ByVal ParamArray arrSets() As String) As String()
        Return FnRun(OM, "FnSetToDB", FnEdit(strXml, arrSets), "False")
    End Function

    ' A new voucher of the request's two lines from the initialised screen, saved on the menu.
    Private Shared Function FnCreate(ByVal strMnu As String, ByVal ParamArray arrSets() As String) As String()
        ' Element 1 of FnInitPage's result is the initialised screen XML, which is saved as a new
        ' confirm (tag NC) under the given menu; the tests read the menu's effect back from
        ' INT_tMiscTxnHdr.Approve, which is Y after BOENTRY0 and N after BOENTRY.
        Return FnSetToDB(FnRun(OM, "FnInitPage", FnReq())(1), {"evOprtnTag=NC", "evMnuId=" & strMnu}.Concat(arrSets).ToArray())
    End Function

    ''' <summary>
    ''' Reads one column of the voucher's row in branch 101 and gives "none" when no row matches, so
    ''' a deleted record can be asserted as a plain string.
    ''' </summary>
    Private Shared Function FnCol(ByVal strTable As String, ByVal strCol As String, ByVal strId As String) As String
        ' Table and column names are put into the SQL text, while the id goes in as @p0; for
        ' example, FnCol("SAM_tBOEntity", "OppBrId", "7") reads OppBrId where FASTxnID = 7 and
        ' OprBrID = '101'.
        Dim dtRes As DataTable = FnQuery("SELECT """ & strCol & """ FROM """ & strTable & """ WHERE ""FASTxnID"" = @p0 AND ""OprBrID"" = '101'", strId)
        Return If(dtRes.Rows.Count = 0, "none", CStr(dtRes.Rows(0)(0)))
    End Function

    <Fact>
    Public Sub InitPageSeedsTheBOEntity()
        Dim arrRes() As String = FnRun(OM, "FnInitPage", FnReq())
        ' Element 0 is the status: the successful init and fetch tests expect "-1", and a fetch
        ' that finds nothing gives "0".
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("101", FnCell(arrRes(1), "SAM_tBOEntity/OppBrId"))
        Assert.Equal("15-Dec-2026", FnCell(arrRes(1), "SAM_tBOEntity/InstrDt"))
    End Sub

    <Fact>
    Public Sub NewStartsTheGroupAtZero()
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnReq())
        Assert.Equal("-1", arrRes(0))
        ' A fetch with the base request and no view tag returns InsGrpID 0.
        Assert.Equal("0", FnCell(arrRes(1), "SAM_tBOEntity/InsGrpID"))
    End Sub

    <Fact>
    Public Sub CreateStoresTheVoucherWithItsBOEntity()
        Dim arrRes() As String = FnCreate("BOENTRY0", "SAM_tBOEntity.OppBrId=102")
        ' FnCodes gives the result's message codes; the create must report P023, and it must carry
        ' OppBrId 102 into the stored BOEntity under an already approved header.
        Assert.Equal("P023", FnCodes(arrRes(1)))
        Assert.Equal("Y", FnCol("INT_tMiscTxnHdr", "Approve", FnId(arrRes(1))))
        Assert.Equal("102", FnCol("SAM_tBOEntity", "OppBrId", FnId(arrRes(1))))
    End Sub

    <Fact>
    Public Sub ViewShowsTheLinesOfTheBOEntitysVoucher()
        Dim strId As String = FnId(FnCreate("BOENTRY0")(1))
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=V", "SAM_tBOEntity.FASTxnID=" & strId, "SAM_tBOEntity.BusnDt=15-Dec-2026"))
        Assert.Equal("-1", arrRes(0))
        ' Viewing loads the voucher's grid lines with record status U and reports the record as
        ' unmodified (N).
        Assert.Contains("GrdRecStatus=""U""", FnCell(arrRes(1), "TBLCONTROL/TranDet_GrdXml"))
        Assert.Equal("N", FnCell(arrRes(1), "evRecModifiedStatus"))
        ' An id with no voucher gives status 0.
        arrRes = FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=V", "SAM_tBOEntity.FASTxnID=99999", "SAM_tBOEntity.BusnDt=15-Dec-2026"))
        Assert.Equal("0", arrRes(0))
    End Sub

    <Fact>
    Public Sub ApproveByAnotherUserPosts()
        Dim strQueued As String = FnCreate("BOENTRY")(1)
        ' The voucher saved under BOENTRY stays unapproved until a second user, U02, sends tag A.
        Assert.Equal("N", FnCol("INT_tMiscTxnHdr", "Approve", FnId(strQueued)))
        Assert.Equal("P003", FnCodes(FnSetToDB(strQueued, "evOprtnTag=A", "evUsrId=U02")(1)))
        Assert.Equal("Y", FnCol("INT_tMiscTxnHdr", "Approve", FnId(strQueued)))
    End Sub

    <Fact>
    Public Sub RejectMarksTheVoucher()
        Dim strQueued As String = FnCreate("BOENTRY")(1)
        ' A reject by U02 sets the header's Reject flag to Y.
        Assert.Equal("P004", FnCodes(FnSetToDB(strQueued, "evOprtnTag=R", "evUsrId=U02")(1)))
        Assert.Equal("Y", FnCol("INT_tMiscTxnHdr", "Reject", FnId(strQueued)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAPendingVoucherWithItsBOEntityButNotAnApprovedOne()
        Dim strQueued As String = FnCreate("BOENTRY")(1)
        ' Delete with tag D removes the pending voucher together with its SAM_tBOEntity row, so
        ' FnCol then finds none.
        Assert.Equal("P002", FnCodes(FnRun(OM, "FnDeleteFrmDB", FnEdit(strQueued, "evOprtnTag=D"))(1)))
        Assert.Equal("none", FnCol("SAM_tBOEntity", "OppBrId", FnId(strQueued)))
        Dim strApproved As String = FnCreate("BOENTRY0")(1)
        ' A voucher created under BOENTRY0 is already approved, so its delete gives V099 and its
        ' entity row keeps the initial branch 101.
        Assert.Equal("V099", FnCodes(FnRun(OM, "FnDeleteFrmDB", FnEdit(strApproved, "evOprtnTag=D"))(1)))
        Assert.Equal("101", FnCol("SAM_tBOEntity", "OppBrId", FnId(strApproved)))
    End Sub

    <Fact>
    Public Sub DraftLoadsByItsId()
        ' Tag G loads the stored draft with key BO1 and returns its entity's OppBrId 103.
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=BO1"))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("103", FnCell(arrRes(1), "SAM_tBOEntity/OppBrId"))
    End Sub

    <Fact>
    Public Sub DraftConfirmedBecomesAVoucher()
        ' Saving with NF stores the init screen for IBTNo 72 as a draft whose ScrMVal is "72|0|"
        ' followed by the business date; the next query finds the draft's key by that value.
        FnSetToDB(FnRun(OM, "FnInitPage", FnReq("TBLCONTROL.IBTNo=72"))(1), "evOprtnTag=NF")
        Dim strKey As String = FnQuery("SELECT ""HDU_PK_ID"" FROM ""FRW_tDraft"" WHERE ""ScrMVal"" = '72|0|15-Dec-2026'").Rows(0)(0)
        ' The draft is reloaded with G and confirmed with GC under BOENTRY0; this must create the
        ' voucher (P023) and remove the draft row.
        Dim arrRes() As String = FnSetToDB(FnRun(OM, "FnFetchFrmDB", FnReq("evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))(1), "evOprtnTag=GC", "evMnuId=BOENTRY0")
        Assert.Equal("P023", FnCodes(arrRes(1)))
        Assert.Equal(0, FnCount("FRW_tDraft", "HDU_PK_ID", strKey))
        Assert.Equal("101", FnCol("SAM_tBOEntity", "OppBrId", FnId(arrRes(1))))
    End Sub

    <Fact>
    Public Sub PrintPutsTheReportUrlOnTheScreen()
        Dim strSaved As String = FnCreate("BOENTRY0")(1)
        ' Print (tag P) on a saved voucher returns P010, a message naming the receipt number, and
        ' a report URL whose FromNo is the voucher id.
        Dim arrRes() As String = FnSetToDB(strSaved, "evOprtnTag=P")
        Assert.Equal("P010", FnCodes(arrRes(1)))
        Assert.Equal("Receipt Number " & FnId(strSaved), FnCell(arrRes(1), "Messages/Msg"))
        Assert.Contains("FromNo=" & FnId(strSaved), FnCell(arrRes(1), "TBLCONTROLDEF/URL"))
    End Sub

    <Fact>
    Public Sub UIEventHidesTheKeyFieldsOfANewEntry()
        ' A change event on OppBrId for the base request answers with HideKeyFlds in evTASKNAME.
        Dim arrRes() As String = FnRun(OM, "FnCallFrmUIEvent", FnReq(), "OppBrId", "OnChange")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("HideKeyFlds", FnCell(arrRes(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsOfCurrencies()
        Dim objDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
        ' FnRtnListItem with list code CY returns list XML; read into a DataSet, its first row's
        ' Code must be INR.
        Assert.Equal("INR", CStr(objDepr.FnXMLToDS(CStr(FnRun(OM, "FnRtnListItem", FnReq(), "CY"))).Tables(0).Rows(0)("Code")))
    End Sub
End Class
