''' <summary>
''' Tests OM_TaskEntity, the task definition screen, on the seeded tasks 1 and 2, on the seeded
''' pending, history and draft entries, and on tasks that each test creates. FnCreate opens a task
''' with N and saves that XML with NC, and the menu it runs under picks the approval path: TSKENT0
''' stores the task approved at once, TSKENT queues it, and TSKENT2 needs two approvers. FnApprove
''' and FnTask then act on a task and read it back by its ID.
''' </summary>
<Collection("db")>
Public Class TaskEntityTests
    Private Const OM As String = "OM_TaskEntity"


    ' Opens a new task (N) and creates it (NC) under the menu as U01; returns the NC result.
    Private Function FnCreate(ByVal strMnu As String, ByVal ParamArray arrSets() As String) As String()
        ' N supplies the proposed TaskID and defaults; NC then runs on that returned XML rather
        ' than on a fresh request.
        Dim arrN() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=N", "evMnuId=" & strMnu))
        Return FnRun(OM, "FnSetToDB", FnEdit(arrN(1), {"evOprtnTag=NC"}.Concat(arrSets).ToArray()), "False")
    End Function

    Private Function FnApprove(ByVal strMnu As String, ByVal strTaskID As String, ByVal strUsr As String) As String()
        ' Built from the request file, not from the created XML: the TaskID alone finds the
        ' pending entry, and strUsr decides whose approval it is.
        Return FnRun(OM, "FnSetToDB", FnRequest("TaskEntity", "evOprtnTag=A", "evMnuId=" & strMnu, "evUsrId=" & strUsr, "FAS_tTaskEntity.TaskID=" & strTaskID), "False")
    End Function

    Private Function FnTask(ByVal strTaskID As String, ByVal strCol As String) As String
        ' Reads one column of the stored task; a missing task throws.
        Return FnQuery("SELECT * FROM ""FAS_tTaskEntity"" WHERE ""TaskID"" = @p0", strTaskID).Rows(0)(strCol)
    End Function

    <Fact>
    Public Sub InitPageSetsTheOperatingBranch()
        Dim arrRes() As String = FnRun(OM, "FnInitPage", FnRequest("TaskEntity", "evBrID=102"))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("102", FnCell(arrRes(1), "TBLCONTROL/OprBrID"))
    End Sub

    <Fact>
    Public Sub NewProposesTheNextTaskIDOfAllBranches()
        Dim lngLast As Long = FnQuery("SELECT ""LastValue"" FROM ""FRW_tSeq"" WHERE ""Purpose"" = 'TSK'").Rows(0)(0)
        ' Both spellings of the branch field are set to 102; the proposal is LastValue + 1 of the
        ' single TSK sequence, and the second read shows that N does not consume the sequence.
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=N", "evBrId=102", "evBrID=102"))
        Assert.Equal(CStr(lngLast + 1), FnCell(arrRes(1), "FAS_tTaskEntity/TaskID"))
        Assert.Equal(lngLast, CLng(FnQuery("SELECT ""LastValue"" FROM ""FRW_tSeq"" WHERE ""Purpose"" = 'TSK'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ViewLoadsTheTaskWithItsParameters()
        Dim arrRes() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=V", "FAS_tTaskEntity.TaskID=1"))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("Interest accrual", FnCell(arrRes(1), "FAS_tTaskEntity/TaskName"))
        Assert.Contains("PrmName=""BusnsDt""", FnCell(arrRes(1), "TBLCONTROL/PrmDet"))
        ' OnSPSelect is the layout for a task whose type is not Component, as
        ' TaskTypeSelectsTheLayout shows; N here contrasts with the Y given for a pending copy.
        Assert.Equal("OnSPSelect", FnCell(arrRes(1), "evTASKNAME"))
        Assert.Equal("N", FnCell(arrRes(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub ModifyLoadsAStoredTaskOrThePendingCopy()
        Dim arrStored() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=M", "FAS_tTaskEntity.TaskID=2"))
        ' Created under TSKENT, this task exists only as a pending copy; TaskName is blanked
        ' below, so the name found must come from that copy.
        Dim strID As String = FnCell(FnCreate("TSKENT", "FAS_tTaskEntity.TaskName=Pending only")(1), "FAS_tTaskEntity/TaskID")
        Dim arrPend() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=M", "FAS_tTaskEntity.TaskName=", "FAS_tTaskEntity.TaskID=" & strID))
        ' Task 2 loads the Component layout, OnCompSelect.
        Assert.Equal("OnCompSelect", FnCell(arrStored(1), "evTASKNAME"))
        Assert.Equal("-1", arrPend(0))
        Assert.Equal("Pending only", FnCell(arrPend(1), "FAS_tTaskEntity/TaskName"))
        Assert.Equal("Y", FnCell(arrPend(1), "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub PendingAndHistoryLoadByTheirIds()
        ' U loads a queued entry by its queue key TE1, and H loads a history entry by its key 2;
        ' both are seeded.
        Dim arrU() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=U", "TBLCONTROLDEF.HDU_PK_ID=TE1"))
        Dim arrH() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=2"))
        Assert.Equal("Loan interest", FnCell(arrU(1), "FAS_tTaskEntity/TaskName"))
        Assert.Equal("TE1", FnCell(arrU(1), "HDU_PK_ID"))
        Assert.Equal("GL balancing", FnCell(arrH(1), "FAS_tTaskEntity/TaskName"))
    End Sub

    <Fact>
    Public Sub CreateWithoutApprovalStoresTheTaskApprovedByAuto()
        Dim arrRes() As String = FnCreate("TSKENT0")
        Dim strID As String = FnCell(arrRes(1), "FAS_tTaskEntity/TaskID")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("Auto", FnTask(strID, "LstApprvdBy"))
        Assert.Equal("Y", FnTask(strID, "Approve"))
        ' The two parameter rows come from the request's parameter grid; ScrMVal on this screen is
        ' the TaskID, so 0 means nothing was queued.
        Assert.Equal(2, FnCount("FAS_tTaskPrmEntity", "TaskID", strID))
        Assert.Equal(0, FnCount("FRW_tUnAuth", "ScrMVal", strID))
    End Sub

    <Fact>
    Public Sub CreateWithATakenTaskIDQueuesUnderANewOne()
        ' TaskID 1 is taken, so the create is stored under a new ID, pending and queued, with
        ' P010.
        Dim arrRes() As String = FnRun(OM, "FnSetToDB", FnRequest("TaskEntity", "evOprtnTag=NC", "FAS_tTaskEntity.TaskID=1"), "False")
        Dim strID As String = FnCell(arrRes(1), "FAS_tTaskEntity/TaskID")
        Assert.Equal("P010", FnCodes(arrRes(1)))
        Assert.NotEqual("1", strID)
        Assert.Equal("N", FnTask(strID, "Approve"))
        Assert.Equal(1, FnCount("FRW_tUnAuth", "ScrMVal", strID))
    End Sub

    <Fact>
    Public Sub ModifyConfirmUpdatesTheTask()
        Dim arrM() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=M", "evMnuId=TSKENT0", "FAS_tTaskEntity.TaskID=" & FnCell(FnCreate("TSKENT0")(1), "FAS_tTaskEntity/TaskID")))
        Dim arrRes() As String = FnRun(OM, "FnSetToDB", FnEdit(arrM(1), "evOprtnTag=MC", "evUsrId=U05", "FAS_tTaskEntity.TaskName=Renamed"), "False")
        Dim strID As String = FnCell(arrRes(1), "FAS_tTaskEntity/TaskID")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("Renamed", FnTask(strID, "TaskName"))
        Assert.Equal("U05", FnTask(strID, "LstModBy"))
    End Sub

    <Fact>
    Public Sub ApprovalRulesGiveTheirCodes()
        ' Under TSKENT2 the maker U01 is refused (P007); U02 gives the first approval (P014) while
        ' Approve stays N; U02 again is refused with V040; U03 completes it (P003); after that,
        ' U04 finds nothing pending (P008).
        Dim strID As String = FnCell(FnCreate("TSKENT2")(1), "FAS_tTaskEntity/TaskID")
        Dim arrSelf() As String = FnApprove("TSKENT2", strID, "U01")
        Assert.Equal("0", arrSelf(0))
        Assert.Equal("P007", FnCodes(arrSelf(1)))
        Assert.Equal("P014", FnCodes(FnApprove("TSKENT2", strID, "U02")(1)))
        Assert.Equal("N", FnTask(strID, "Approve"))
        Assert.Equal("V040", FnCodes(FnApprove("TSKENT2", strID, "U02")(1)))
        Assert.Equal("P003", FnCodes(FnApprove("TSKENT2", strID, "U03")(1)))
        Assert.Equal("U03", FnTask(strID, "LstApprvdBy"))
        Dim arrNone() As String = FnApprove("TSKENT2", strID, "U04")
        Assert.Equal("0", arrNone(0))
        Assert.Equal("P008", FnCodes(arrNone(1)))
    End Sub

    <Fact>
    Public Sub RejectTakesTheEntryOutOfTheQueue()
        Dim strID As String = FnCell(FnCreate("TSKENT")(1), "FAS_tTaskEntity/TaskID")
        Dim arrRes() As String = FnRun(OM, "FnSetToDB", FnRequest("TaskEntity", "evOprtnTag=R", "evUsrId=U02", "FAS_tTaskEntity.TaskID=" & strID), "False")
        Assert.Equal("P004", FnCodes(arrRes(1)))
        Assert.Equal("Y", FnTask(strID, "Reject"))
        Assert.Equal(0, FnCount("FRW_tUnAuth", "ScrMVal", strID))
    End Sub

    <Fact>
    Public Sub DraftRoundTrip()
        Dim arrNF() As String = FnRun(OM, "FnSetToDB", FnRequest("TaskEntity", "evOprtnTag=NF", "FAS_tTaskEntity.TaskName=Round trip"), "False")
        ' A draft has no TaskID yet, so it is found by its display field, which holds the task
        ' name.
        Dim strKey As String = FnQuery("SELECT ""HDU_PK_ID"" FROM ""FRW_tDraft"" WHERE ""DispFld"" = 'Round trip'").Rows(0)(0)
        Dim arrG() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & strKey))
        ' GF saves the loaded draft back under the same key; the TaskType change is then read from
        ' its stored XML.
        Dim arrGF() As String = FnRun(OM, "FnSetToDB", FnEdit(arrG(1), "evOprtnTag=GF", "FAS_tTaskEntity.TaskType=Component"), "False")
        Assert.Equal("P005", FnCodes(arrNF(1)))
        Assert.Equal("Round trip", FnCell(arrG(1), "FAS_tTaskEntity/TaskName"))
        Assert.Equal("P005", FnCodes(arrGF(1)))
        Assert.Contains("<TaskType>Component</TaskType>", CStr(FnQuery("SELECT ""XmlStr"" FROM ""FRW_tDraft"" WHERE ""HDU_PK_ID"" = @p0", strKey).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub CreateFromADraftDeletesTheDraft()
        Dim arrG() As String = FnRun(OM, "FnFetchFrmDB", FnRequest("TaskEntity", "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=TE2"))
        ' GC on the seeded draft TE2 under TSKENT0 stores the task at once and deletes the draft.
        Dim arrRes() As String = FnRun(OM, "FnSetToDB", FnEdit(arrG(1), "evOprtnTag=GC", "evMnuId=TSKENT0"), "False")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("Deposit maturity", FnTask(FnCell(arrRes(1), "FAS_tTaskEntity/TaskID"), "TaskName"))
        Assert.Equal(0, FnCount("FRW_tDraft", "HDU_PK_ID", "TE2"))
    End Sub

    <Fact>
    Public Sub EmptyTaskNameIsRefused()
        ' A blank TaskName is refused with status 0, V002 and the message text in the XML.
        Dim arrRes() As String = FnRun(OM, "FnSetToDB", FnRequest("TaskEntity", "evOprtnTag=NC", "FAS_tTaskEntity.TaskName="), "False")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V002", FnCodes(arrRes(1)))
        Assert.Contains("TaskName is required", arrRes(1))
    End Sub

    <Fact>
    Public Sub TaskTypeSelectsTheLayout()
        Dim arrComp() As String = FnRun(OM, "FnCallFrmUIEvent", FnRequest("TaskEntity", "FAS_tTaskEntity.TaskType=Component"), "TaskType", "OnChange")
        ' An empty TaskType falls to the OnSPSelect layout.
        Dim arrOther() As String = FnRun(OM, "FnCallFrmUIEvent", FnRequest("TaskEntity", "FAS_tTaskEntity.TaskType="), "TaskType", "OnChange")
        Assert.Equal("OnCompSelect", FnCell(arrComp(1), "evTASKNAME"))
        Assert.Equal("OnSPSelect", FnCell(arrOther(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsComeFromTheDatabase()
        Dim dsAct = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(FnRun(OM, "FnRtnListItem", FnRequest("TaskEntity"), "ACT")))
        Assert.Equal("Component", CStr(dsAct.Tables(0).Rows(0)("Code")))
    End Sub
End Class
