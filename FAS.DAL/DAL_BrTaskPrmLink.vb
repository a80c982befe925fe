Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

' A task linked to a branch and execution time (FAS_tTaskPrmLink) and the value of each of the
' task's parameters for that link (FAS_tTaskPrmLinkDtl), on the connection the screen opened.
Public Class DAL_BrTaskPrmLink
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip
    Private Const strKey As String = """TaskID"" = @p0 AND ""BrID"" = @p1 AND ""TskBrLnk_FK"" = @p2::integer AND ""ExecTime"" = @p3"

    ' "-1" with SendToEdit, LstModBy and LstModDt of the link, "0" when there is none.
    Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strTaskID As String, ByVal strBrId As String, ByVal intTskBrLnkId As Integer, ByVal strExecTime As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM ""FAS_tTaskPrmLink"" WHERE " & strKey, strTaskID, strBrId, CStr(intTskBrLnkId), strExecTime))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' "-1" with the branch name (BrName) and the task's purpose (Purpose), "0" when either is unknown.
    Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strTaskID As String, ByVal strBrId As String, ByVal intTskBrLnkId As Integer, ByVal strExecTime As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT b.""BrName"", t.""Purpose"" FROM ""GEN_tBranch"" b, ""FAS_tTaskEntity"" t WHERE t.""TaskID"" = @p0 AND b.""BrID"" = @p1", strTaskID, strBrId))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The task's parameter rows (PrmSlNo, PrmName, PrmType, PrmValue): for "N" its template, else
    ' with the link's values. "H" takes the link from strKeyID (TaskID|BrId|link id|ExecTime).
    ' "6" for an unknown task, "0" when the link does not exist.
    Public Function FnTaskPrmLink_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrId As String, ByVal strTaskID As String, ByVal intTskBrLnkId As Integer, ByVal strExecTime As String, Optional ByVal strKeyID As String = "") As String()
        Try
            If strOprtn = "H" Then
                Dim arrKey() As String = strKeyID.Split("|"c)
                strTaskID = arrKey(0)
                strBrId = arrKey(1)
                intTskBrLnkId = arrKey(2)
                strExecTime = arrKey(3)
            End If
            If DAComCon.FuncExecuteDataSet(strUnqID, "SELECT 1 FROM ""FAS_tTaskEntity"" WHERE ""TaskID"" = @p0", strTaskID).Tables(0).Rows.Count = 0 Then Return New String() {"6", "", ""}
            If strOprtn <> "N" AndAlso FnFetchRecStat(strUnqID, strTaskID, strBrId, intTskBrLnkId, strExecTime)(0) = "0" Then Return New String() {"0", "", ""}
            Return New String() {"-1", objTTDepr.FnDSToXML(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT e.""PrmSlNo"", e.""PrmName"", e.""PrmType"", COALESCE(d.""PrmValue"", '') AS ""PrmValue"" FROM ""FAS_tTaskPrmEntity"" e LEFT JOIN " & _
            """FAS_tTaskPrmLinkDtl"" d ON d.""TaskID"" = e.""TaskID"" AND d.""BrID"" = @p1 AND d.""TskBrLnk_FK"" = @p2::integer AND d.""ExecTime"" = @p3 AND " & _
            "d.""PrmSlNo"" = e.""PrmSlNo"" WHERE e.""TaskID"" = @p0 ORDER BY 1", strTaskID, strBrId, CStr(intTskBrLnkId), strExecTime)), ""}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Inserts the link row with the audit columns sent and its parameter values. An existing link
    ' is replaced when AllowOverride, else "0" with V038.
    Public Function FnTaskPrmLink_Ins(ByVal XMLStr As String, ByVal strDetlsPrnt As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strUnqID As String = ""
            Dim lstVal As New List(Of Object)
            Dim strCols As String = ""
            Dim strVals As String = ""
            FnReadLink(XMLStr, strUnqID, lstVal, strCols, strVals, "")
            If AllowOverride Then DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""FAS_tTaskPrmLink"" WHERE " & strKey, lstVal.ToArray())
            If DAComCon.FuncExecuteNonQuery(strUnqID, "INSERT INTO ""FAS_tTaskPrmLink"" (""TaskID"", ""BrID"", ""TskBrLnk_FK"", ""ExecTime""" & strCols & ") VALUES (@p0, @p1, @p2::integer, @p3" & strVals & ") ON CONFLICT DO NOTHING", lstVal.ToArray()) = 0 Then Return FnFail("V038")
            Return FnSetPrms(strUnqID, lstVal, strDetlsPrnt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Updates the audit columns sent on the link row (a reject also marks it rejected) and replaces
    ' its parameter values; "0" with V017 when the link does not exist.
    Public Function FnTaskPrmLink_UPD(ByVal XMLStr As String, ByVal strDetlsPrnt As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strUnqID As String = ""
            Dim lstVal As New List(Of Object)
            Dim strSets As String = ""
            FnReadLink(XMLStr, strUnqID, lstVal, "", "", strSets)
            If DAComCon.FuncExecuteNonQuery(strUnqID, "UPDATE ""FAS_tTaskPrmLink"" SET ""TaskID"" = @p0" & strSets & " WHERE " & strKey, lstVal.ToArray()) = 0 Then Return FnFail("V017")
            Return FnSetPrms(strUnqID, lstVal, strDetlsPrnt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The connection key (evUsrId & evMnuId & evDateTime) and the link row of the screen XML: its
    ' key values (a blank link id counting as 1, as R sends it), then its audit columns' values go
    ' into lstVal, the columns into strCols, strVals and strSets (FnColList).
    Private Sub FnReadLink(ByVal XMLStr As String, ByRef strUnqID As String, ByVal lstVal As List(Of Object), ByRef strCols As String, ByRef strVals As String, ByRef strSets As String)
        Dim ColnEntVar() As Collection = Nothing
        Dim dsLnk As DataSet = Nothing
        Dim StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsLnk, StrErrMsg, "")
        strUnqID = FnUnqID(ColnEntVar)
        Dim drLnk As DataRow = dsLnk.Tables("FAS_tTaskPrmLink").Rows(0)
        lstVal.AddRange(New Object() {drLnk("TaskID"), drLnk("BrId"), If(drLnk("TskBrLnk_FK") = "", "1", drLnk("TskBrLnk_FK")), drLnk("ExecTime")})
        FnColList(ColnEntVar, drLnk, arrAudit, lstVal, strCols, strVals, strSets)
    End Sub

    ' Replaces the link's parameter values by the ITEMDET rows (PrmSlNo, PrmValue) of strDetlsPrnt.
    Private Function FnSetPrms(ByVal strUnqID As String, ByVal lstVal As List(Of Object), ByVal strDetlsPrnt As String) As String()
        Dim arrKey() As Object = lstVal.GetRange(0, 4).ToArray()
        DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""FAS_tTaskPrmLinkDtl"" WHERE " & strKey, arrKey)
        For Each dtPrm As DataTable In objTTDepr.FnXMLToDS(strDetlsPrnt).Tables
            For Each drPrm As DataRow In dtPrm.Rows
                DAComCon.FuncExecuteNonQuery(strUnqID, "INSERT INTO ""FAS_tTaskPrmLinkDtl"" VALUES (@p0, @p1, @p2::integer, @p3, @p4::integer, @p5)", arrKey.Concat(New Object() {drPrm("PrmSlNo"), drPrm("PrmValue")}).ToArray())
            Next
        Next
        Return New String() {"-1", "", ""}
    End Function


    ' "0" with the message of that code, as the screen's message list.
    Private Function FnFail(ByVal strCode As String) As String()
        Return New String() {"0", objXMLMsg.FuncAppendMessage("", strCode, "VALIDATION", objTTDepr.FNReadResource(strCode, "en-US", "MSG"), ""), ""}
    End Function
End Class
