' GL head master (OM_GLHeadCode): each job through the OM class, on heads 5020xx of its own.
<Collection("db")>
Public Class GLHeadCodeTests
    ''' <summary>
    ''' Hides the shared Screen.FnRun so every call here goes to OM_GLHeadCode; the tree and list
    ''' tests call Screen.FnRun directly.
    ''' </summary>
    Private Function FnRun(ByVal strFunction As String, ByVal strXml As String, ByVal ParamArray arrArgs() As String) As String()
        Return Screen.FnRun("OM_GLHeadCode", strFunction, strXml, arrArgs)
    End Function

    ' The screen request for a head under 501000, with the given tag and edits.
    Private Function FnReq(ByVal strHeadId As String, ByVal strTag As String, ByVal ParamArray arrSets() As String) As String
        ' The head id and tag are set before the caller's edits; the history, draft and pending
        ' loads pass an empty head id and name the record through HDU_PK_ID instead.
        Return FnEdit(FnRequest("GLHeadCode", "FAS_tGLHead.GLHeadId=" & strHeadId, "evOprtnTag=" & strTag), arrSets)
    End Function

    Private Function FnHead(ByVal strHeadId As String) As DataTable
        ' The tests use the row count here to show whether a head exists.
        Return FnQuery("SELECT * FROM ""FAS_tGLHead"" WHERE ""GLHeadId"" = @p0", strHeadId)
    End Function

    Private Function FnPendingId(ByVal strHeadId As String) As String
        ' A head's queue ScrMVal is the bare head id, so its queue key can be found by id; Rows(0)
        ' throws when nothing is queued.
        Return FnQuery("SELECT ""HDU_PK_ID"" FROM ""FRW_tUnAuth"" WHERE ""ScrMVal"" = @p0", strHeadId).Rows(0)(0)
    End Function

    Private Function FnDraftId(ByVal strHeadId As String) As String
        ' Drafts are keyed the same way, by the bare head id.
        Return FnQuery("SELECT ""HDU_PK_ID"" FROM ""FRW_tDraft"" WHERE ""ScrMVal"" = @p0", strHeadId).Rows(0)(0)
    End Function

    <Fact>
    Public Sub InitPageCarriesTheHeadsForTheTree()
        Dim arrRes() As String = FnRun("FnInitPage", FnRequest("GLHeadCode"))
        Assert.Equal("-1", arrRes(0))
        ' Init carries the head list for the tree as escaped XML, so head 501023 appears between
        ' &lt; and &gt;.
        Assert.Contains("&lt;HeadCode&gt;501023&lt;/HeadCode&gt;", arrRes(1))
    End Sub

    <Fact>
    Public Sub NewFetchBuildsTheTree()
        ' FnNewFetch takes an empty XML plus user, menu and date arguments and returns the tree
        ' XML itself rather than a status array: 501000 is a branch with lower levels, and 501023
        ' is a named leaf.
        Dim strTree As String = Screen.FnRun("OM_GLHeadCode", "FnNewFetch", "", "U01", "GLHEAD", "15-Dec-2026")
        Assert.Contains("<branch id='501000' value='501000' HasLowLevel='Y'", strTree)
        Assert.Contains("<leaf><leafText>Pay orders</leafText><HeadCode>501023</HeadCode>", strTree)
    End Sub

    <Fact>
    Public Sub NewHeadGetsItsParentName()
        ' The new head 502001 gets its parent's name in DTopLvlHeadId.
        Dim arrRes() As String = FnRun("FnFetchFrmDB", FnReq("502001", "N"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<DTopLvlHeadId>Current liabilities</DTopLvlHeadId>", arrRes(1))
    End Sub

    <Fact>
    Public Sub ViewShowsTheHeadWithItsCategory()
        ' The view shows the head with its category name.
        Dim arrRes() As String = FnRun("FnFetchFrmDB", FnReq("501010", "V"))
        Assert.Contains("<HeadName>Sundry creditors</HeadName>", arrRes(1))
        Assert.Contains("<CatgName>Liabilities</CatgName>", arrRes(1))
    End Sub

    <Fact>
    Public Sub ModifyLoadsThePendingCopyOfAnUnapprovedHead()
        FnRun("FnSetToDB", FnReq("502002", "NC", "FAS_tGLHead.HeadName=Queued"))
        ' The head is queued with the name Queued, then fetched for modify with Typed on the
        ' screen; the fetch must return the pending copy's name, not the typed one.
        Dim arrRes() As String = FnRun("FnFetchFrmDB", FnReq("502002", "M", "FAS_tGLHead.HeadName=Typed"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<HeadName>Queued</HeadName>", arrRes(1))
    End Sub

    <Fact>
    Public Sub HistoryLoadsThePickedHead()
        ' History takes the head id from HDU_PK_ID, not from GLHeadId.
        Dim arrRes() As String = FnRun("FnFetchFrmDB", FnReq("", "H", "TBLCONTROLDEF.HDU_PK_ID=501023"))
        Assert.Contains("<GLHeadId>501023</GLHeadId><HeadName>Pay orders</HeadName>", arrRes(1))
    End Sub

    <Fact>
    Public Sub DraftSavedThenUpdatedThenLoaded()
        ' The first save with NF and the resave with GF under the draft's key both give P005;
        ' loading with G then shows the second name.
        Assert.Equal("P005", FnCodes(FnRun("FnSetToDB", FnReq("502003", "NF", "FAS_tGLHead.HeadName=First"))(1)))
        Dim strId As String = FnDraftId("502003")
        Assert.Equal("P005", FnCodes(FnRun("FnSetToDB", FnReq("502003", "GF", "FAS_tGLHead.HeadName=Second", "TBLCONTROLDEF.HDU_PK_ID=" & strId))(1)))
        Dim arrRes() As String = FnRun("FnFetchFrmDB", FnReq("", "G", "TBLCONTROLDEF.HDU_PK_ID=" & strId))
        Assert.Contains("<HeadName>Second</HeadName>", arrRes(1))
    End Sub

    <Fact>
    Public Sub PendingLoadsTheQueuedHead()
        FnRun("FnSetToDB", FnReq("502004", "NC", "FAS_tGLHead.HeadName=To approve"))
        ' The queued head's key is read from FRW_tUnAuth and loads the pending copy with tag U.
        Dim arrRes() As String = FnRun("FnFetchFrmDB", FnReq("", "U", "TBLCONTROLDEF.HDU_PK_ID=" & FnPendingId("502004")))
        Assert.Contains("<GLHeadId>502004</GLHeadId><HeadName>To approve</HeadName>", arrRes(1))
    End Sub

    <Fact>
    Public Sub CreateIsQueuedOrAutoApprovedByMenu()
        ' Under the request's default menu the head stays unapproved with one queue entry; under
        ' GLHEAD0 it is approved at once, with LstApprvdBy "Auto", and is not queued.
        Assert.Equal("-1", FnRun("FnSetToDB", FnReq("502005", "NC"))(0))
        Assert.Equal("-1", FnRun("FnSetToDB", FnReq("502006", "NC", "evMnuId=GLHEAD0"))(0))
        Assert.Equal("N", CStr(FnHead("502005").Rows(0)("Approve")))
        Assert.Equal(1, FnCount("FRW_tUnAuth", "ScrMVal", "502005"))
        Assert.Equal("Auto", CStr(FnHead("502006").Rows(0)("LstApprvdBy")))
        Assert.Equal(0, FnCount("FRW_tUnAuth", "ScrMVal", "502006"))
    End Sub

    <Fact>
    Public Sub CreateFromDraftDeletesTheDraft()
        FnRun("FnSetToDB", FnReq("502007", "NF"))
        Dim strId As String = FnDraftId("502007")
        ' GC under the draft's key creates the head and removes the draft.
        Assert.Equal("-1", FnRun("FnSetToDB", FnReq("502007", "GC", "TBLCONTROLDEF.HDU_PK_ID=" & strId))(0))
        Assert.Equal(1, FnHead("502007").Rows.Count)
        Assert.Equal(0, FnCount("FRW_tDraft", "HDU_PK_ID", strId))
    End Sub

    <Fact>
    Public Sub ModifyWritesTheNewValues()
        ' The head is created and then modified under GLHEAD0; the modify writes the new name and
        ' records U01 as last modifier.
        FnRun("FnSetToDB", FnReq("502008", "NC", "evMnuId=GLHEAD0"))
        Assert.Equal("-1", FnRun("FnSetToDB", FnReq("502008", "MC", "evMnuId=GLHEAD0", "FAS_tGLHead.HeadName=Renamed"))(0))
        Assert.Equal("Renamed", CStr(FnHead("502008").Rows(0)("HeadName")))
        Assert.Equal("U01", CStr(FnHead("502008").Rows(0)("LstModBy")))
    End Sub

    <Fact>
    Public Sub ApproveGivesItsCodesAndCreatesTheProduct()
        ' One XML is edited step by step: the create under GLHEAD2, then tag A from the default
        ' user, from U02 twice and from U03 twice, each attempt with its own expected code.
        Dim strXml As String = FnReq("502009", "NC", "evMnuId=GLHEAD2")
        FnRun("FnSetToDB", strXml)
        strXml = FnEdit(strXml, "evOprtnTag=A")
        Assert.Equal("P007", FnCodes(FnRun("FnSetToDB", strXml)(1)))
        Assert.Equal("P014", FnCodes(FnRun("FnSetToDB", FnEdit(strXml, "evUsrId=U02"))(1)))
        Assert.Equal("V040", FnCodes(FnRun("FnSetToDB", FnEdit(strXml, "evUsrId=U02"))(1)))
        Assert.Equal("P003", FnCodes(FnRun("FnSetToDB", FnEdit(strXml, "evUsrId=U03"))(1)))
        Assert.Equal("P008", FnCodes(FnRun("FnSetToDB", FnEdit(strXml, "evUsrId=U03"))(1)))
        Assert.Equal("Y", CStr(FnHead("502009").Rows(0)("Approve")))
        ' The final approval also leaves a FAS_tProduct row for the head, with HeadCatg L.
        Assert.Equal("L", CStr(FnQuery("SELECT ""HeadCatg"" FROM ""FAS_tProduct"" WHERE ""PrdID"" = '502009'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RejectMarksThePendingHead()
        FnRun("FnSetToDB", FnReq("502010", "NC"))
        ' A reject sets the head's Reject flag to Y and removes its queue entry.
        Assert.Equal("P004", FnCodes(FnRun("FnSetToDB", FnReq("502010", "R"))(1)))
        Assert.Equal("Y", CStr(FnHead("502010").Rows(0)("Reject")))
        Assert.Equal(0, FnCount("FRW_tUnAuth", "ScrMVal", "502010"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAPendingHeadButNotAnApprovedOne()
        FnRun("FnSetToDB", FnReq("502011", "NC"))
        ' A pending head is deleted outright with P002, while the approved head 501010 is refused
        ' with V099 and kept.
        Assert.Equal("P002", FnCodes(FnRun("FnDeleteFrmDB", FnReq("502011", "D"))(1)))
        Assert.Equal(0, FnHead("502011").Rows.Count)
        Assert.Equal("V099", FnCodes(FnRun("FnDeleteFrmDB", FnReq("501010", "D"))(1)))
        Assert.Equal(1, FnHead("501010").Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteKeepsAHeadThatHasChildHeads()
        FnRun("FnSetToDB", FnReq("502013", "NC"))
        ' 502014 is created under 502013, so deleting 502013 gives status 0 with V038 and leaves
        ' both that head and its queue entry in place.
        FnRun("FnSetToDB", FnReq("502014", "NC", "FAS_tGLHead.TopLvlHeadId=502013"))
        Dim arrRes() As String = FnRun("FnDeleteFrmDB", FnReq("502013", "D"))
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V038", FnCodes(arrRes(1)))
        Assert.Equal(1, FnHead("502013").Rows.Count)
        Assert.Equal(1, FnCount("FRW_tUnAuth", "ScrMVal", "502013"))
    End Sub

    <Fact>
    Public Sub MultiCurrencyEnablesOrDisables()
        ' The OnChange event on MultiCyId answers Enable for Y and Disable for N in evTASKNAME.
        Assert.Contains("<evTASKNAME>Enable</evTASKNAME>", FnRun("FnCallFrmUIEvent", FnReq("501023", "V", "FAS_tGLHead.MultiCyId=Y"), "MultiCyId", "OnChange")(1))
        Assert.Contains("<evTASKNAME>Disable</evTASKNAME>", FnRun("FnCallFrmUIEvent", FnReq("501023", "V", "FAS_tGLHead.MultiCyId=N"), "MultiCyId", "OnChange")(1))
    End Sub

    <Fact>
    Public Sub ListsComeFromTheDatabase()
        Dim ds = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(Screen.FnRun("OM_GLHeadCode", "FnRtnListItem", FnRequest("GLHeadCode"), "TXNTYP")))
        ' The TXNTYP list must have as many rows as GEN_tListItem holds for that purpose, so the
        ' expected count follows the data rather than a fixed number.
        Assert.Equal(FnCount("GEN_tListItem", "Purpose", "TXNTYP"), ds.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub HeadUnderAnUnknownParentIsRefused()
        ' A parent head that does not exist gives status 0 and a VALIDATIONS message naming
        ' TopLvlHeadId, and the head is not stored.
        Dim arrRes() As String = FnRun("FnSetToDB", FnReq("502012", "NC", "FAS_tGLHead.TopLvlHeadId=999999"))
        Assert.Equal("0", arrRes(0))
        Assert.Contains("<Msg Code=""V017"" Type=""VALIDATIONS"">Record does not exist: TopLvlHeadId</Msg>", arrRes(1))
        Assert.Equal(0, FnHead("502012").Rows.Count)
    End Sub
End Class
