''' <summary>
''' Tests the branch task-link screen of OM_TaskBrLink, where a link of branch 101 is keyed by its
''' execution time and is queued or drafted under "101|&lt;time&gt;". Each test uses its own time,
''' so rows left by earlier tests in the shared database do not collide. FnLink builds the request,
''' FnFetch and FnSave put the operation tag on any XML and run it, and FnValue, FnGrid and FnCount
''' read back what was returned or stored.
''' </summary>
<Collection("db")>
Public Class TaskBrLinkTests
    ''' <summary>
    ''' Replaces the request's grid with one row for a task ID the database does not hold, with an
    ''' empty frequency.
    ''' </summary>
    Private Const UnknownTask As String = "TBLCONTROL.GrdTask=<NewDataSet><ITEMDET TaskID=""NOSUCH"" FreqDet="""" /></NewDataSet>"

    ' The request for the link of branch 101 at strTime, with the user's edits.
    Private Function FnLink(ByVal strTime As String, ByVal ParamArray arrSets() As String) As String
        ' The caller's edits are applied after ExecTime, so they can override it; an empty time is
        ' used when a load keys the link by HDU_PK_ID instead.
        Return FnEdit(FnRequest("TaskBrLink", "FAS_tTaskBrLink.ExecTime=" & strTime), arrSets)
    End Function

    Private Function FnFetch(ByVal strTag As String, ByVal strXml As String) As String()
        ' The tag is applied last, overriding whatever tag the given XML already carries, such as
        ' one returned by an earlier call.
        Return FnRun("OM_TaskBrLink", "FnFetchFrmDB", FnEdit(strXml, "evOprtnTag=" & strTag))
    End Function

    Private Function FnSave(ByVal strTag As String, ByVal strXml As String) As String()
        Return FnRun("OM_TaskBrLink", "FnSetToDB", FnEdit(strXml, "evOprtnTag=" & strTag), "False")
    End Function

    Private Function FnValue(ByVal strSql As String, ByVal strTime As String) As String
        ' Convert.ToString turns a DBNull into an empty string, while a query with no row throws;
        ' every call binds the time as @p0.
        Return Convert.ToString(FnQuery(strSql, strTime).Rows(0)(0))
    End Function

    ' The grid rows in TBLCONTROL of a screen XML.
    Private Function FnGrid(ByVal strXml As String) As DataTable
        ' The grid is held as text in GrdTask; FnCell's InnerText returns that text, which is
        ' itself XML and is read into a DataSet.
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(FnCell(strXml, "TBLCONTROL/GrdTask")).Tables(0)
    End Function

    <Fact>
    Public Sub InitPageSeedsTheBranches()
        Dim arrRes() As String = FnRun("OM_TaskBrLink", "FnInitPage", FnRequest("TaskBrLink", "evBrId=102"))
        Assert.Equal("-1", arrRes(0))
        ' The user's branch 102 fills BrID, while OprBrID comes back as 101.
        Assert.Contains("<BrID>102</BrID>", arrRes(1))
        Assert.Contains("<OprBrID>101</OprBrID>", arrRes(1))
    End Sub

    <Fact>
    Public Sub NewChecksTheKeyAndNamesTheBranch()
        Dim arrRes() As String = FnFetch("N", FnLink("00:10"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<DBrID>Head office</DBrID>", arrRes(1))
        ' An empty ExecTime is refused with status 0 and V002, since the key is required.
        arrRes = FnFetch("N", FnLink(""))
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V002", FnCodes(arrRes(1)))
    End Sub

    <Fact>
    Public Sub NewConfirmSavesAPendingLinkWithItsSchedule()
        Assert.Equal("-1", FnSave("NC", FnLink("01:00"))(0))
        Assert.Equal("NY", FnValue("SELECT ""Approve"" || ""SendToEdit"" FROM ""FAS_tTaskBrLink"" WHERE ""ExecTime"" = @p0", "01:00"))
        ' Each detail row joins TaskID, ExecWhen, ExecOn and SchdTime: "1D18:00" is task 1, D, no
        ' day, 18:00; "2WFRI18:30" is task 2, W, FRI, 18:30. Both come from the request's grid.
        Assert.Equal("1D18:00,2WFRI18:30", FnValue("SELECT string_agg(""TaskID"" || ""ExecWhen"" || ""ExecOn"" || ""SchdTime"", ',' ORDER BY ""SlNo"") FROM ""FAS_tTaskBrLinkDtl"" WHERE ""ExecTime"" = @p0", "01:00"))
        Assert.Equal(1, FnCount("FRW_tUnAuth", "ScrMVal", "101|01:00"))
    End Sub

    <Fact>
    Public Sub AnUnknownTaskIsRefused()
        Dim arrRes() As String = FnSave("NC", FnLink("01:10", UnknownTask))
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V002", FnCodes(arrRes(1)))
        ' No header row for 01:10 shows that the task check runs before anything is written.
        Assert.Equal(0, FnCount("FAS_tTaskBrLink", "ExecTime", "01:10"))
    End Sub

    <Fact>
    Public Sub ViewLoadsTheApprovedLinkAndItsGrid()
        ' Saved under menu TSKBRLNK0, the link is one that V can load, whereas V on a pending link
        ' gives P009 in SelectNotFoundPaths.
        FnSave("NC", FnLink("02:00", "evMnuId=TSKBRLNK0"))
        Dim arrRes() As String = FnFetch("V", FnLink("02:00"))
        Assert.Equal("-1", arrRes(0))
        Dim dtGrid As DataTable = FnGrid(arrRes(1))
        Assert.Equal(2, dtGrid.Rows.Count)
        ' Each row's FreqDet is XML again; the second row's ExecOn FRI matches "2WFRI18:30" from
        ' the save test.
        Assert.Equal("FRI", CStr(New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(dtGrid.Rows(1)("FreqDet")).Tables(0).Rows(0)("ExecOn")))
    End Sub

    <Fact>
    Public Sub SelectNotFoundPaths()
        FnSave("NC", FnLink("02:40"))
        ' 02:30 was never saved, so V gives P019 and M gives V017; the pending 02:40 gives P009 on
        ' V.
        Assert.Equal("P019", FnCodes(FnFetch("V", FnLink("02:30"))(1)))
        Assert.Equal("V017", FnCodes(FnFetch("M", FnLink("02:30"))(1)))
        Assert.Equal("P009", FnCodes(FnFetch("V", FnLink("02:40"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyLoadsAPendingLink()
        FnSave("NC", FnLink("03:00"))
        Dim arrRes() As String = FnFetch("M", FnLink("03:00"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<evRecModifiedStatus>Y</evRecModifiedStatus>", arrRes(1))
        Assert.Equal(2, FnGrid(arrRes(1)).Rows.Count)
    End Sub

    <Fact>
    Public Sub HelpLoadsTheLinkByItsKey()
        FnSave("NC", FnLink("04:00"))
        ' With no time in the request, the link is found by HDU_PK_ID, which takes the same
        ' "branch|time" form as the queue key.
        Dim arrRes() As String = FnFetch("H", FnLink("", "TBLCONTROLDEF.HDU_PK_ID=101|04:00"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<ExecTime>04:00</ExecTime>", arrRes(1))
    End Sub

    <Fact>
    Public Sub PendingLoadsTheQueuedScreen()
        FnSave("NC", FnLink("05:00"))
        ' The branch prefix is built in SQL so that the parameter stays just the time.
        Dim strID As String = FnValue("SELECT ""HDU_PK_ID"" FROM ""FRW_tUnAuth"" WHERE ""ScrMVal"" = '101|' || @p0", "05:00")
        Dim arrRes() As String = FnFetch("U", FnLink("", "TBLCONTROLDEF.HDU_PK_ID=" & strID))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<ExecTime>05:00</ExecTime>", arrRes(1))
    End Sub

    <Fact>
    Public Sub DraftLoadsBack()
        FnSave("NF", FnLink("06:10"))
        Dim strID As String = FnValue("SELECT ""HDU_PK_ID"" FROM ""FRW_tDraft"" WHERE ""ScrMVal"" = '101|' || @p0", "06:10")
        Dim arrRes() As String = FnFetch("G", FnLink("", "TBLCONTROLDEF.HDU_PK_ID=" & strID))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<ExecTime>06:10</ExecTime>", arrRes(1))
    End Sub

    <Fact>
    Public Sub DraftResaveUpdatesIt()
        FnSave("NF", FnLink("06:20"))
        Dim strID As String = FnValue("SELECT ""HDU_PK_ID"" FROM ""FRW_tDraft"" WHERE ""ScrMVal"" = '101|' || @p0", "06:20")
        ' GF resaves the same draft ID under the new time 06:25; the stored XmlStr containing
        ' 06:25 shows that the draft row was updated.
        Assert.Equal("P005", FnCodes(FnSave("GF", FnLink("06:25", "TBLCONTROLDEF.HDU_PK_ID=" & strID))(1)))
        Assert.Contains("06:25", FnValue("SELECT ""XmlStr"" FROM ""FRW_tDraft"" WHERE ""HDU_PK_ID"" = @p0", strID))
    End Sub

    <Fact>
    Public Sub DraftConfirmSavesTheLinkAndDropsTheDraft()
        FnSave("NF", FnLink("07:00"))
        Dim strID As String = FnValue("SELECT ""HDU_PK_ID"" FROM ""FRW_tDraft"" WHERE ""ScrMVal"" = '101|' || @p0", "07:00")
        Assert.Equal("-1", FnSave("GC", FnLink("07:00", "TBLCONTROLDEF.HDU_PK_ID=" & strID))(0))
        Assert.Equal(1, FnCount("FAS_tTaskBrLink", "ExecTime", "07:00"))
        Assert.Equal(0, FnCount("FRW_tDraft", "HDU_PK_ID", strID))
    End Sub

    <Fact>
    Public Sub ModifyConfirmOfALoadedLinkRecordsTheChange()
        FnSave("NC", FnLink("08:00"))
        Dim arrRes() As String = FnSave("MC", FnEdit(FnFetch("M", FnLink("08:00"))(1), "evUsrId=U03"))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("U03", FnValue("SELECT ""LstModBy"" FROM ""FAS_tTaskBrLink"" WHERE ""ExecTime"" = @p0", "08:00"))
        ' There are still two detail rows after MC, so a modify does not add the grid a second
        ' time.
        Assert.Equal(2, FnCount("FAS_tTaskBrLinkDtl", "ExecTime", "08:00"))
        Assert.Equal("U03", FnValue("SELECT ""LstModBy"" FROM ""FRW_tUnAuth"" WHERE ""ScrMVal"" = '101|' || @p0", "08:00"))
    End Sub

    <Fact>
    Public Sub ApproveNeedsAnotherUserAndAPendingLink()
        FnSave("NC", FnLink("09:00"))
        ' Approval by the user from the request, who created the link, is refused with P007.
        Assert.Equal("P007", FnCodes(FnSave("A", FnLink("09:00"))(1)))
        Dim arrRes() As String = FnSave("A", FnLink("09:00", "evUsrId=U02"))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P003", FnCodes(arrRes(1)))
        Assert.Equal("YU02", FnValue("SELECT ""Approve"" || ""LstApprvdBy"" FROM ""FAS_tTaskBrLink"" WHERE ""ExecTime"" = @p0", "09:00"))
        ' A second approval of the same link gives P008.
        Assert.Equal("P008", FnCodes(FnSave("A", FnLink("09:00", "evUsrId=U02"))(1)))
    End Sub

    <Fact>
    Public Sub RejectMarksTheLinkAndTakesItOutOfTheQueue()
        FnSave("NC", FnLink("10:00"))
        Dim arrRes() As String = FnSave("R", FnLink("10:00", "evUsrId=U02"))
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P004", FnCodes(arrRes(1)))
        Assert.Equal("Y", FnValue("SELECT ""Reject"" FROM ""FAS_tTaskBrLink"" WHERE ""ExecTime"" = @p0", "10:00"))
        Assert.Equal(0, FnCount("FRW_tUnAuth", "ScrMVal", "101|10:00"))
        ' Rejecting again, once the link is out of the queue, gives E002.
        Assert.Equal("E002", FnCodes(FnSave("R", FnLink("10:00", "evUsrId=U02"))(1)))
    End Sub

    <Fact>
    Public Sub FrequencyButtonSetsTheSchedulerScript()
        Dim arrRes() As String = FnRun("OM_TaskBrLink", "FnCallFrmUIEvent", FnRequest("TaskBrLink"), "BTNFrequency", "OnClick")
        Dim strScript As String = FnCell(arrRes(1), "evOMSplValue")
        Assert.Equal("-1", arrRes(0))
        ' The script is escaped twice in the XML: InnerText removes one level, leaving "&lt;" in
        ' the text compared.
        Assert.StartsWith("&lt;script language='javascript'&gt; ", strScript)
        Assert.Contains("window.showModalDialog('TskSchldr.aspx',objarg", strScript)
    End Sub

    <Fact>
    Public Sub FrequencyListComesFromTheDatabase()
        Dim ds = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(FnRun("OM_TaskBrLink", "FnRtnListItem", FnRequest("TaskBrLink"), "FREQ")))
        Assert.Equal(6, ds.Tables(0).Rows.Count)
    End Sub
End Class
