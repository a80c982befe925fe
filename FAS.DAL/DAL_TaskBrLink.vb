Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

' Task-branch links (FAS_tTaskBrLink, key BrID and ExecTime) and their schedule rows
' (FAS_tTaskBrLinkDtl, one per grid row), on the connection the screen opened under strUnqID.
Public Class DAL_TaskBrLink
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip

    ' "-1" when the TaskID of every grid row is a defined task, else "0".
    Public Function FnChkTasks(ByVal strUnqID As String, ByVal strFreqMst As String) As String
        Try
            Dim dsFreq As DataSet = objTTDepr.FnXMLToDS(strFreqMst)
            If dsFreq.Tables.Count = 0 Then Return "-1"
            For Each drFreq As DataRow In dsFreq.Tables(0).Rows
                If DAComCon.FuncExecuteDataSet(strUnqID, "SELECT 1 FROM ""FAS_tTaskEntity"" WHERE ""TaskID"" = @p0", drFreq("TaskID")).Tables(0).Rows.Count = 0 Then Return "0"
            Next
            Return "-1"
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The link's SendToEdit, LstModBy and LstModDt.
    Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strExecTime As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM ""FAS_tTaskBrLink"" WHERE ""BrID"" = @p0 AND ""ExecTime"" = @p1", strBrID, strExecTime))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The branch's BrName.
    Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""BrName"" FROM ""GEN_tBranch"" WHERE ""BrID"" = @p0", strBrID))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The link of BrID and ExecTime, or of strKeyID ("BrID|ExecTime", for H), as Table (screen
    ' columns), Table1 (grid rows: TaskID, FreqDet) and Table2 (each grid row's schedule, same
    ' order). "0" when there is none, "6" when V asks for a link not yet approved.
    Public Function FnTaskBrLink_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strExecTime As String, ByVal strKeyID As String) As String()
        Try
            Dim dsLnk As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""BrID"", ""ExecTime"", ""Approve"" FROM ""FAS_tTaskBrLink"" WHERE (""BrID"" = @p0 AND ""ExecTime"" = @p1) OR ""BrID"" || '|' || ""ExecTime"" = @p2", strBrID, strExecTime, strKeyID)
            If dsLnk.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Dim drLnk As DataRow = dsLnk.Tables(0).Rows(0)
            If strOprtn = "V" And drLnk("Approve") <> "Y" Then Return New String() {"6", "", ""}
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""BrID"", '' AS ""DBrID"", ""ExecTime"" FROM ""FAS_tTaskBrLink"" WHERE ""BrID"" = @p0 AND ""ExecTime"" = @p1; " &
                "SELECT ""TaskID"", '' AS ""FreqDet"" FROM ""FAS_tTaskBrLinkDtl"" WHERE ""BrID"" = @p0 AND ""ExecTime"" = @p1 ORDER BY ""SlNo""; " &
                "SELECT ""ExecWhen"", ""ExecEvery"", ""ExecOn"", ""SchdTime"" AS ""ExecTime"" FROM ""FAS_tTaskBrLinkDtl"" WHERE ""BrID"" = @p0 AND ""ExecTime"" = @p1 ORDER BY ""SlNo""", drLnk("BrID"), drLnk("ExecTime")))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Inserts the link; an existing one is kept ("0", Err009) unless AllowOverride.
    Public Function FnTaskBrLink_Ins(ByVal strXml As String, ByVal strFreqMst As String, ByVal strFreqDet As String, ByVal AllowOverride As Boolean) As String()
        Try
            Return FnSaveLink(strXml, strFreqMst, strFreqDet, True, AllowOverride)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Updates the link's audit columns present in strXml; a reject also marks the link rejected.
    ' "0" with V017 when there is no link.
    Public Function FnTaskBrLink_UPD(ByVal strXml As String, ByVal strFreqMst As String, ByVal strFreqDet As String, ByVal AllowOverride As Boolean) As String()
        Try
            Return FnSaveLink(strXml, strFreqMst, strFreqDet, False, AllowOverride)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Writes the FAS_tTaskBrLink row of the screen XML strXml (on the connection its entity
    ' variables name) and replaces its schedule rows: grid row i of strFreqMst with ITEMDET row i
    ' of strFreqDet. Slot 1: the XML's messages plus any added here.
    Private Function FnSaveLink(ByVal strXml As String, ByVal strFreqMst As String, ByVal strFreqDet As String, ByVal blnIns As Boolean, ByVal AllowOverride As Boolean) As String()
        Dim ColnEntVar() As Collection = Nothing, dsLnk As DataSet = Nothing, StrErrMsg As String = ""
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLnk, StrErrMsg, "")
            StrErrMsg = clsXMLMessage.GetTagValue(strXml, "Messages")
            Dim strUnqID As String = FnUnqID(ColnEntVar)
            Dim drLnk As DataRow = dsLnk.Tables("FAS_tTaskBrLink").Rows(0)
            Dim lstVal As New List(Of Object) From {drLnk("BrID"), drLnk("ExecTime")}
            Dim strCols As String = ""
            Dim strVals As String = ""
            Dim strSet As String = """ExecTime"" = @p1"
            FnColList(ColnEntVar, drLnk, arrAudit, lstVal, strCols, strVals, strSet)
            Dim strSql As String = "UPDATE ""FAS_tTaskBrLink"" SET " & strSet & " WHERE ""BrID"" = @p0 AND ""ExecTime"" = @p1"
            If blnIns Then strSql = "INSERT INTO ""FAS_tTaskBrLink"" (""BrID"", ""ExecTime""" & strCols & ") VALUES (@p0, @p1" & strVals & ") ON CONFLICT (""BrID"", ""ExecTime"") DO " & If(AllowOverride, "UPDATE SET " & strSet, "NOTHING")
            If DAComCon.FuncExecuteNonQuery(strUnqID, strSql, lstVal.ToArray()) = 0 Then
                Dim strCode As String = If(blnIns, "Err009", "V017")
                Return New String() {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, strCode, "Error", objTTDepr.FNReadResource(strCode, "en-US", "MSG"), ""), ""}
            End If
            DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""FAS_tTaskBrLinkDtl"" WHERE ""BrID"" = @p0 AND ""ExecTime"" = @p1", lstVal(0), lstVal(1))
            Dim dsMst As DataSet = objTTDepr.FnXMLToDS(strFreqMst), dsDet As DataSet = objTTDepr.FnXMLToDS(strFreqDet)
            For intI As Integer = 0 To If(dsMst.Tables.Count = 0, 0, dsMst.Tables(0).Rows.Count) - 1
                Dim drDet As DataRow = dsDet.Tables("ITEMDET").Rows(intI)
                DAComCon.FuncExecuteNonQuery(strUnqID, "INSERT INTO ""FAS_tTaskBrLinkDtl"" VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", lstVal(0), lstVal(1), intI + 1, dsMst.Tables(0).Rows(intI)("TaskID"), drDet("ExecWhen"), drDet("ExecEvery"), drDet("ExecOn"), drDet("ExecTime"))
            Next
            Return New String() {"-1", StrErrMsg, ""}
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
