''' <summary>
''' Runs the branch task parameter link screen, OM_BrTaskPrmLink, through its jobs against the
''' shared database: init, the fetches for new, view, modify, history, draft and pending, and the
''' saves for confirm, modify, approve, reject and drafts. Each save test works on task 2 in branch
''' 101 at an execution time of its own, such as 01:00 or 07:00, so the rows one test writes do not
''' meet another test's rows. FnReq builds and edits the request and FnSet saves it. FnLink,
''' FnPending and FnDraftID then read back the stored link with its parameter value, its approval
''' queue entry and its draft key. Tests of approval, reject and drafts first save with NC or NF,
''' then send the screen again with a new tag.
''' </summary>
<Collection("db")>
Public Class BrTaskPrmLinkTests
    ''' <summary>
    ''' A single parameter line for PrmDet puts the literal #BUSNSDT# in slot 1, and the stored link
    ''' must then carry that value.
    ''' </summary>
    Private Const strPrm As String = "TBLCONTROL.PrmDet=<ITEMDET PrmSlNo=""1"" PrmValue=""#BUSNSDT#""/>"

    ' The request for task 2 in branch 101 at its own execution time, with the user's edits.
    Private Function FnReq(ByVal strExecTime As String, ByVal ParamArray arrSets() As String) As String
        ' Task 2 and the execution time are set first and the caller's edits follow, so each test
        ' addresses its own link by its time.
        Return FnEdit(FnRequest("BrTaskPrmLink", "FAS_tTaskPrmLink.TaskID=2", "FAS_tTaskPrmLink.ExecTime=" & strExecTime), arrSets)
    End Function

    Private Function FnSet(ByVal strXml As String, ByVal ParamArray arrSets() As String) As String()
        ' Every save here passes the trailing "False" to FnSetToDB unchanged.
        Return FnRun("OM_BrTaskPrmLink", "FnSetToDB", FnEdit(strXml, arrSets), "False")
    End Function

    Private Function FnFetch(ByVal ParamArray arrSets() As String) As String()
        ' With no edits, this fetches the request's default link.
        Return FnRun("OM_BrTaskPrmLink", "FnFetchFrmDB", FnRequest("BrTaskPrmLink", arrSets))
    End Function

    Private Function FnLink(ByVal strExecTime As String) As DataTable
        ' Joins each link to its parameter lines on task, branch, link key and time. The LEFT JOIN
        ' keeps a link that has no line, with a null PrmValue, and a link with several lines gives
        ' one row per line.
        Return FnQuery("SELECT l.*, d.""PrmValue"" FROM ""FAS_tTaskPrmLink"" l LEFT JOIN ""FAS_tTaskPrmLinkDtl"" d USING (""TaskID"", ""BrID"", ""TskBrLnk_FK"", ""ExecTime"") WHERE l.""BrID"" = '101' AND l.""ExecTime"" = @p0", strExecTime)
    End Function

    Private Function FnPending(ByVal strExecTime As String) As DataTable
        ' The queue key joins task, branch, link key and time with "|"; for time 01:00, for
        ' example, it looks for "2|101|1|01:00".
        Return FnQuery("SELECT * FROM ""FRW_tUnAuth"" WHERE ""ScrMVal"" = @p0", "2|101|1|" & strExecTime)
    End Function

    Private Function FnDraftID(ByVal strExecTime As String) As String
        ' Drafts are keyed with the branch first and an empty third part, for example
        ' "101|2||06:00"; Rows(0) throws when no draft was stored.
        Return FnQuery("SELECT ""HDU_PK_ID"" FROM ""FRW_tDraft"" WHERE ""ScrMVal"" = @p0", "101|2||" & strExecTime).Rows(0)(0)
    End Function

    <Fact>
    Public Sub InitPageSetsBranchAndNote()
        ' With the link's BrId blank, init fills it from evBrId, so 102 must appear along with the
        ' note about typing #BUSNSDT#.
        Dim arrRes() As String = FnRun("OM_BrTaskPrmLink", "FnInitPage", FnRequest("BrTaskPrmLink", "evBrId=102", "FAS_tTaskPrmLink.BrId="))
        Assert.Contains("<BrId>102</BrId>", arrRes(1))
        Assert.Contains("Should type #BUSNSDT# in Parameter Value field", arrRes(1))
    End Sub

    <Fact>
    Public Sub NewGivesTheTaskParameterTemplate()
        Dim arrRes() As String = FnFetch("evOprtnTag=N", "FAS_tTaskPrmLink.TaskID=2", "FAS_tTaskPrmLink.ExecTime=23:00")
        Assert.Equal("-1", arrRes(0))
        ' The parameter template comes back inside a field as escaped XML: slot 1, BusnsDt, of
        ' type Date with an empty PrmValue.
        Assert.Contains("&lt;ITEMDET PrmSlNo=""1"" PrmName=""BusnsDt"" PrmType=""Date"" PrmValue="""" /&gt;&lt;/NewDataSet&gt;", arrRes(1))
        ' The names of the branch and the task come back in the D-prefixed display fields.
        Assert.Contains("<DBrID>Head office</DBrID><DTaskID>GL balance check</DTaskID>", arrRes(1))
    End Sub

    <Fact>
    Public Sub ViewGivesTheStoredValuesAndStatus()
        Dim arrRes() As String = FnFetch()
        ' Viewing the default link shows both stored parameters, branch 101 and #BUSNSDT#, and
        ' reports the record as unmodified.
        Assert.Contains("PrmName=""BrID"" PrmType=""Text"" PrmValue=""101"" /&gt;&lt;ITEMDET PrmSlNo=""2"" PrmName=""BusnsDt"" PrmType=""Date"" PrmValue=""#BUSNSDT#""", arrRes(1))
        Assert.Contains("<DTaskID>Daily interest accrual</DTaskID>", arrRes(1))
        Assert.Contains("<evRecModifiedStatus>N</evRecModifiedStatus>", arrRes(1))
    End Sub

    <Fact>
    Public Sub UnknownTaskOnViewIsNotFound()
        ' Task 99 has no link, so the view gives status 0 with P009.
        Dim arrRes() As String = FnFetch("FAS_tTaskPrmLink.TaskID=99")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("P009", FnCodes(arrRes(1)))
    End Sub

    <Fact>
    Public Sub ModifyLoadsTheLink()
        Dim arrRes() As String = FnFetch("evOprtnTag=M")
        Assert.Equal("-1", arrRes(0))
        ' Modify loads the existing link with TskBrLnk_FK 1 and its stored parameter value.
        Assert.Contains("<TskBrLnk_FK>1</TskBrLnk_FK>", arrRes(1))
        Assert.Contains("PrmValue=""#BUSNSDT#""", arrRes(1))
    End Sub

    <Fact>
    Public Sub HistoryLoadsTheLinkNamedByItsKey()
        ' History takes the key as task|branch|link key|time, here task 1 at 21:00, and returns
        ' that link's PrmValue 101.
        Dim arrRes() As String = FnFetch("evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=1|101|1|21:00")
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("PrmValue=""101""", arrRes(1))
    End Sub

    <Fact>
    Public Sub DraftLoadKeepsItsID()
        ' Draft BTP2 comes back with its branch 102 fields and keeps its HDU_PK_ID on the screen.
        Dim arrRes() As String = FnFetch("evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=BTP2")
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<BrId>102</BrId><TskBrLnk_FK>1</TskBrLnk_FK><ExecTime>22:00</ExecTime><DBrID>City branch</DBrID>", arrRes(1))
        Assert.Contains("<HDU_PK_ID>BTP2</HDU_PK_ID>", arrRes(1))
    End Sub

    <Fact>
    Public Sub PendingLoadShowsTheQueuedChange()
        ' Queue entry BTP1 loads the queued task 2 and marks the record as modified (Y).
        Dim arrRes() As String = FnFetch("evOprtnTag=U", "FAS_tTaskPrmLink.TaskID=2", "TBLCONTROLDEF.HDU_PK_ID=BTP1")
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<TaskID>2</TaskID>", arrRes(1))
        Assert.Contains("<evRecModifiedStatus>Y</evRecModifiedStatus>", arrRes(1))
    End Sub

    <Fact>
    Public Sub NewConfirmStoresTheLinkUnapprovedAndQueuesIt()
        Dim arrRes() As String = FnSet(FnReq("01:00", "evOprtnTag=NC", strPrm))
        Assert.Equal("-1", arrRes(0))
        Dim drLnk As DataRow = FnLink("01:00").Rows(0)
        ' The new link is stored with Approve N and SendToEdit Y, created by U01, with the
        ' #BUSNSDT# value, and exactly one queue entry is added.
        Assert.Equal("N|Y|U01|#BUSNSDT#", String.Join("|", drLnk("Approve"), drLnk("SendToEdit"), drLnk("CrtdBy"), drLnk("PrmValue")))
        Assert.Equal(1, FnPending("01:00").Rows.Count)
    End Sub

    <Fact>
    Public Sub ModifyConfirmRecordsTheChangeAndItsValues()
        FnSet(FnReq("02:00", "evOprtnTag=NC", strPrm))
        ' U02 modifies the same link with a new date value; afterwards both the link and its queue
        ' entry record U02 as the last modifier.
        Dim arrRes() As String = FnSet(FnReq("02:00", "evOprtnTag=MC", "evUsrId=U02", "TBLCONTROL.PrmDet=<ITEMDET PrmSlNo=""1"" PrmValue=""16-Dec-2026""/>"))
        Assert.Equal("-1", arrRes(0))
        Dim drLnk As DataRow = FnLink("02:00").Rows(0)
        Assert.Equal("U02|16-Dec-2026", String.Join("|", drLnk("LstModBy"), drLnk("PrmValue")))
        Assert.Equal("U02", CStr(FnPending("02:00").Rows(0)("LstModBy")))
    End Sub

    <Fact>
    Public Sub ApproveGivesEachQueueCode()
        ' Menu BRTSKPRM2 is set in the base XML, so the create and every approval attempt below go
        ' through it.
        Dim strXml As String = FnReq("03:00", "evMnuId=BRTSKPRM2")
        FnSet(strXml, "evOprtnTag=NC", strPrm)
        Dim lstCodes As New List(Of String)
        ' The same saved screen is sent with tag A by the creator U01, then by U02 twice and by
        ' U03 twice; each attempt is checked for its own code in that order.
        For Each strUsr As String In New String() {"U01", "U02", "U02", "U03", "U03"}
            lstCodes.Add(FnCodes(FnSet(strXml, "evOprtnTag=A", "evUsrId=" & strUsr)(1)))
        Next
        Assert.Equal("P007,P014,V040,P003,P008", String.Join(",", lstCodes))
        Dim drLnk As DataRow = FnLink("03:00").Rows(0)
        ' After U03's approval the link is approved and no longer SendToEdit, with U03 as last
        ' approver and its value unchanged.
        Assert.Equal("Y|N|U03|#BUSNSDT#", String.Join("|", drLnk("Approve"), drLnk("SendToEdit"), drLnk("LstApprvdBy"), drLnk("PrmValue")))
    End Sub

    <Fact>
    Public Sub RejectMarksTheLinkAndTakesItOutOfTheQueue()
        FnSet(FnReq("04:00", "evOprtnTag=NC", strPrm))
        ' A reject by U02 returns P004, sets Reject to Y and removes the queue entry for that
        ' time.
        Dim arrRes() As String = FnSet(FnReq("04:00", "evOprtnTag=R", "evUsrId=U02", strPrm))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P004", FnCodes(arrRes(1)))
        Assert.Equal("Y", CStr(FnLink("04:00").Rows(0)("Reject")))
        Assert.Equal(0, FnPending("04:00").Rows.Count)
    End Sub

    <Fact>
    Public Sub DraftResaveUpdatesTheDraft()
        ' A draft saved with NF and no parameters is saved again with GF under its key; the resave
        ' gives P005, and the stored XmlStr then holds #BUSNSDT#.
        FnSet(FnReq("06:00", "evOprtnTag=NF"))
        Dim strID As String = FnDraftID("06:00")
        Dim arrRes() As String = FnSet(FnReq("06:00", "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & strID, strPrm))
        Assert.Equal("P005", FnCodes(arrRes(1)))
        Assert.Contains("#BUSNSDT#", CStr(FnQuery("SELECT ""XmlStr"" FROM ""FRW_tDraft"" WHERE ""HDU_PK_ID"" = @p0", strID).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub DraftConfirmStoresTheLinkAndDropsTheDraft()
        FnSet(FnReq("07:00", "evOprtnTag=NF", strPrm))
        Dim strID As String = FnDraftID("07:00")
        ' Confirming the draft with GC writes the link with its parameter and removes the draft
        ' row.
        Dim arrRes() As String = FnSet(FnReq("07:00", "evOprtnTag=GC", "TBLCONTROLDEF.HDU_PK_ID=" & strID, strPrm))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("#BUSNSDT#", CStr(FnLink("07:00").Rows(0)("PrmValue")))
        Assert.Equal(0, FnCount("FRW_tDraft", "HDU_PK_ID", strID))
    End Sub

    <Fact>
    Public Sub UIEventEchoesTheScreen()
        ' The UI event returns the screen as sent, with the default ExecTime 21:00.
        Dim arrRes() As String = FnRun("OM_BrTaskPrmLink", "FnCallFrmUIEvent", FnRequest("BrTaskPrmLink"), "TaskID", "OnChange")
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<ExecTime>21:00</ExecTime>", arrRes(1))
    End Sub

    <Fact>
    Public Sub FrequencyListComesFromTheDatabase()
        Dim ds = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(FnRun("OM_BrTaskPrmLink", "FnRtnListItem", FnRequest("BrTaskPrmLink"), "FREQ")))
        Assert.Equal(6, ds.Tables(0).Rows.Count)
    End Sub
End Class
