Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW

' Task definitions (FAS_tTaskEntity) and their parameter rows (FAS_tTaskPrmEntity). The saves
' find the handler's connection and transaction from the entity variables of the XML they get.
Public Class DAL_TaskEntity
    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objTTDepr As New TTDeveloper.StrManip
    Private arrCols() As String = {"TaskName", "TaskType", "Purpose", "TaskObject"}.Concat(arrAudit).ToArray()

    ' "-1" with one row SendToEdit, LstModBy, LstModDt of the task; "0" when there is none.
    Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strTaskID As String) As String()
        Try
            Dim dsStat As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM ""FAS_tTaskEntity"" WHERE ""TaskID"" = @p0", strTaskID)
            Return New String() {If(dsStat.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(dsStat), ""}
        Catch
            Throw
        End Try
    End Function

    ' The task (Table) and its parameter rows (Table1). "H" finds it by the history entry's id,
    ' which is the TaskID; "M" only an approved task. "0" when there is none.
    Public Function FnTaskEntity_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strTaskID As String, ByVal strKeyID As String) As String()
        Try
            If strOprtn = "H" Then strTaskID = strKeyID
            Dim dsTask As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""TaskID"", ""TaskName"", ""TaskType"", ""Purpose"", ""TaskObject"" FROM ""FAS_tTaskEntity"" WHERE ""TaskID"" = @p0 AND (@p1 <> 'M' OR " & _
            """Approve"" = 'Y'); SELECT ""PrmSlNo"", ""PrmName"", ""PrmType"" FROM ""FAS_tTaskPrmEntity"" WHERE ""TaskID"" = @p0 ORDER BY ""PrmSlNo""", strTaskID, strOprtn)
            Return New String() {If(dsTask.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(dsTask), ""}
        Catch
            Throw
        End Try
    End Function

    ' Inserts the task (with the audit columns the XML carries) and its parameter rows.
    Public Function FnTaskEntity_Ins(ByVal XMLStr As String, ByVal ctrlStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Return FnSave(XMLStr, ctrlStr, True)
        Catch
            Throw
        End Try
    End Function

    ' Updates the columns the XML carries; a reject also marks the task rejected.
    Public Function FnTaskEntity_UPD(ByVal XMLStr As String, ByVal ctrlStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Return FnSave(XMLStr, ctrlStr, False)
        Catch
            Throw
        End Try
    End Function

    ' Writes the task row and replaces its parameter rows (ctrlStr, attribute format); slot 1
    ' carries the screen's messages on.
    Private Function FnSave(ByVal XMLStr As String, ByVal ctrlStr As String, ByVal blnNew As Boolean) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim dsTask As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsTask, StrErrMsg, "")
            Dim strUnqID As String = FnUnqID(ColnEntVar)
            Dim dtTask As DataTable = dsTask.Tables("FAS_tTaskEntity")
            Dim strTaskID As String = dtTask.Rows(0)("TaskID")
            Dim lstVals As New List(Of Object) From {strTaskID}
            Dim strCols As String = ""
            Dim strPrms As String = ""
            Dim strSets As String = """TaskID"" = @p0"
            FnColList(ColnEntVar, dtTask.Rows(0), arrCols, lstVals, strCols, strPrms, strSets)
            If blnNew Then
                DAComCon.FuncExecuteNonQuery(strUnqID, "INSERT INTO ""FAS_tTaskEntity"" (""TaskID""" & strCols & ") VALUES (@p0" & strPrms & ")", lstVals.ToArray())
            Else
                DAComCon.FuncExecuteNonQuery(strUnqID, "UPDATE ""FAS_tTaskEntity"" SET " & strSets & " WHERE ""TaskID"" = @p0", lstVals.ToArray())
                DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""FAS_tTaskPrmEntity"" WHERE ""TaskID"" = @p0", strTaskID)
            End If
            For Each drPrm As DataRow In objTTDepr.FnXMLToDS(ctrlStr).Tables(0).Rows
                DAComCon.FuncExecuteNonQuery(strUnqID, "INSERT INTO ""FAS_tTaskPrmEntity"" (""TaskID"", ""PrmSlNo"", ""PrmName"", ""PrmType"") VALUES (@p0, @p1::integer, @p2, @p3)", strTaskID, drPrm("PrmSlNo"), drPrm("PrmName"), drPrm("PrmType"))
            Next
            Return New String() {"-1", TTXMLMessage.clsXMLMessage.GetTagValue(XMLStr, "Messages"), ""}
        Catch
            Throw
        End Try
    End Function
End Class
