Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN

' SQL of the GL head master (FAS_tGLHead), on the connection the screen opened under strUnqID.
Public Class DAL_GLHeadCode
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip
    Private objBSyGen As New clsWELNONOGEN
    Private Const strTreeSql As String = "SELECT h.""GLHeadId"" AS ""HeadCode"", h.""GLHeadId"" AS ""value"", h.""TopLvlHeadId"" AS ""TopLevel"", CASE WHEN EXISTS (SELECT 1 FROM " & _
    """FAS_tGLHead"" c WHERE c.""TopLvlHeadId"" = h.""GLHeadId"" AND c.""GLHeadId"" <> h.""GLHeadId"") THEN 'Y' ELSE 'N' END AS ""HasLowLevel"", " & _
    "h.""HeadType"", h.""HeadCatg"", h.""PostedHead"", h.""HeadName"" AS ""branchText"" FROM ""FAS_tGLHead"" h"
    ' The head's own columns, set from @p1 to @p8 (GLHeadId is @p0).
    Private Const strHeadSet As String = """HeadName"" = @p1, ""HeadType"" = @p2, ""HeadCatg"" = @p3, ""TopLvlHeadId"" = @p4, ""PostedHead"" = @p5, ""DirectPosting"" = @p6, ""MultiCyId"" = @p7, ""CyId"" = @p8"
    Private Const strDetlSql As String = "SELECT h.""GLHeadId"", h.""HeadName"", h.""HeadType"", h.""HeadCatg"", h.""TopLvlHeadId"", h.""PostedHead"", h.""DirectPosting"", h.""MultiCyId"", " & _
    "h.""CyId"", CASE WHEN EXISTS (SELECT 1 FROM ""FAS_tGLHead"" c WHERE c.""TopLvlHeadId"" = h.""GLHeadId"" AND c.""GLHeadId"" <> h.""GLHeadId"") THEN " & _
    "'Y' ELSE 'N' END AS ""HasLwLvl"", COALESCE(g.""CatgId"", '') AS ""CatgId"", COALESCE(g.""CatgName"", '') AS ""CatgName"", COALESCE(g.""BALCATGID"", " & _
    "'') AS ""BALCATGID"", COALESCE(b.""CatgName"", '') AS ""BALCatgName"" FROM ""FAS_tGLHead"" h LEFT JOIN ""FAS_tGLCatgMst"" g ON g.""CatgId"" = " & _
    "h.""HeadCatg"" LEFT JOIN ""FAS_tGLCatgMst"" b ON b.""CatgId"" = g.""BALCATGID"" WHERE h.""GLHeadId"" = @p0"

    ' "-1" with the head's SendToEdit, LstModBy, LstModDt; "0" when there is no such head.
    Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strGLHeadId As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM ""FAS_tGLHead"" WHERE ""GLHeadId"" = @p0", strGLHeadId))
        Catch
            Throw
        End Try
    End Function

    ' "-1" when the head is pending (neither approved nor rejected).
    Public Function FnGLHeadApprvdChk(ByVal strUnqID As String, ByVal strGLHeadId As String) As String
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT 1 FROM ""FAS_tGLHead"" WHERE ""GLHeadId"" = @p0 AND ""Approve"" <> 'Y' AND ""Reject"" <> 'Y'", strGLHeadId))(0)
        Catch
            Throw
        End Try
    End Function

    ' "-1" when the head was sent back to edit.
    Public Function FnGLHeadSendToEditChk(ByVal strUnqID As String, ByVal strGLHeadId As String) As String
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT 1 FROM ""FAS_tGLHead"" WHERE ""GLHeadId"" = @p0 AND ""SendToEdit"" = 'Y'", strGLHeadId))(0)
        Catch
            Throw
        End Try
    End Function

    ' Deletes the head; "0" with V038 and nothing removed when it has child heads.
    Public Function FnDelGLHeadIdMst(ByVal strUnqID As String, ByVal strGLHeadId As String, ByVal strLang As String) As String()
        Try
            If DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""FAS_tGLHead"" WHERE ""GLHeadId"" = @p0 AND NOT EXISTS (SELECT 1 FROM ""FAS_tGLHead"" c WHERE c.""TopLvlHeadId"" = @p0 AND c.""GLHeadId"" <> @p0)", strGLHeadId) = 0 Then Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), ""), ""}
            Return New String() {"-1", "", ""}
        Catch
            Throw
        End Try
    End Function

    ' The tree: top-level heads (TopLevel = HeadCode), then the other heads.
    Public Function FnFetchData(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String) As String()
        Try
            Return New String() {"-1", objTTDepr.FnDSToXML(DAComCon.FuncExecuteDataSet(strUnqID, strTreeSql & " WHERE h.""TopLvlHeadId"" = h.""GLHeadId"" ORDER BY 1; " & strTreeSql & " WHERE h.""TopLvlHeadId"" <> h.""GLHeadId"" ORDER BY 1")), ""}
        Catch
            Throw
        End Try
    End Function

    ' One head with its category, by strGLHeadId or, when that is "", by strHduKey (the picked
    ' head's id). For M an unapproved head gives "0", so the screen loads its pending copy.
    Public Function FnFetchGLHeadDetl(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strGLHeadId As String, ByVal strFlag As String, ByVal strHduKey As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, strDetlSql & " AND (@p1 <> 'M' OR h.""Approve"" = 'Y')", If(strGLHeadId = "", strHduKey, strGLHeadId), strOprtn))
        Catch
            Throw
        End Try
    End Function

    ' The head as stored, whatever its status (table "Table").
    Public Function FuncFAS_ViewUpd(ByVal strUnqID As String, ByVal strGLHeadId As String, ByVal blnHasLwLvl As Boolean) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, strDetlSql, strGLHeadId))
        Catch
            Throw
        End Try
    End Function

    ' Inserts the head of the screen XML with the audit columns the screen added.
    Public Function FnInsGLHeadIdMst(ByVal XMLStr As String) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim StrErrMsg As String = ""
            Dim arrVals() As Object = FnReadHead(XMLStr, ColnEntVar, StrErrMsg, "CRTDBY", "CRTDDT", "LSTAPPRVDBY", "LSTAPPRVDDT", "APPROVE", "REJECT", "SENDTOEDIT")
            DAComCon.FuncExecuteNonQuery(FnUnqID(ColnEntVar), "INSERT INTO ""FAS_tGLHead"" (""GLHeadId"", ""HeadName"", ""HeadType"", ""HeadCatg"", ""TopLvlHeadId"", ""PostedHead"", ""DirectPosting"", ""MultiCyId"", ""CyId"", " &
                """CrtdBy"", ""CrtdDt"", ""LstApprvdBy"", ""LstApprvdDt"", ""Approve"", ""Reject"", ""SendToEdit"") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15)", arrVals)
            Return New String() {"-1", StrErrMsg, ""}
        Catch
            Throw
        End Try
    End Function

    ' MC: the head's new values with LSTMODBY/LSTMODDT; R: marks a pending head rejected.
    Public Function FnMODGLHeadIdMst(ByVal XMLStr As String) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim StrErrMsg As String = ""
            Dim intRows As Integer
            Dim arrVals() As Object = FnReadHead(XMLStr, ColnEntVar, StrErrMsg, "LSTMODBY", "LSTMODDT")
            If objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "R" Then
                intRows = DAComCon.FuncExecuteNonQuery(FnUnqID(ColnEntVar), "UPDATE ""FAS_tGLHead"" SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN ""Reject"" ELSE 'Y' END WHERE ""GLHeadId"" = @p0", arrVals(0))
            Else
                intRows = DAComCon.FuncExecuteNonQuery(FnUnqID(ColnEntVar), "UPDATE ""FAS_tGLHead"" SET " & strHeadSet & ", ""LstModBy"" = @p9, ""LstModDt"" = @p10 WHERE ""GLHeadId"" = @p0", arrVals)
            End If
            Return New String() {If(intRows > 0, "-1", "0"), StrErrMsg, ""}
        Catch
            Throw
        End Try
    End Function

    ' Writes the approved copy of the head with the approval columns.
    Public Function FnAPPMODGLHeadIdMst(ByVal XMLStr As String) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim StrErrMsg As String = ""
            Dim arrVals() As Object = FnReadHead(XMLStr, ColnEntVar, StrErrMsg, "APPROVE", "REJECT", "SENDTOEDIT", "LSTAPPRVDBY", "LSTAPPRVDDT")
            Dim intRows As Integer = DAComCon.FuncExecuteNonQuery(FnUnqID(ColnEntVar), "UPDATE ""FAS_tGLHead"" SET " & strHeadSet & ", ""Approve"" = @p9, ""Reject"" = @p10, " &
                """SendToEdit"" = @p11, ""LstApprvdBy"" = @p12, ""LstApprvdDt"" = @p13 WHERE ""GLHeadId"" = @p0", arrVals)
            Return New String() {If(intRows > 0, "-1", "0"), StrErrMsg, ""}
        Catch
            Throw
        End Try
    End Function

    ' Creates or refreshes the approved head's product row (PrdID = the head's id, PrdType GL).
    Public Function FnInsGLHeadCreateProductMN(ByVal strUnqID As String, ByVal strGLHeadId As String, ByVal strHeadName As String, ByVal strHeadType As String, ByVal strHeadCatg As String, ByVal strPostedHead As String) As String
        Try
            DAComCon.FuncExecuteNonQuery(strUnqID, "INSERT INTO ""FAS_tProduct"" (""PrdID"", ""PrdName"", ""PrdType"", ""GLHeadId"", ""HeadType"", ""HeadCatg"", ""PostedHead"") VALUES (@p0, @p1, 'GL', " & _
            "@p0, @p2, @p3, @p4) ON CONFLICT (""PrdID"") DO UPDATE SET ""PrdName"" = @p1, ""HeadType"" = @p2, ""HeadCatg"" = @p3, ""PostedHead"" = @p4", strGLHeadId, strHeadName, strHeadType, strHeadCatg, strPostedHead)
            Return "-1"
        Catch
            Throw
        End Try
    End Function

    ' All heads, one row each as in the tree, in a DataSet named DETAIL.
    Public Function FnFetchHeadDetl(ByVal strUnqID As String) As String()
        Try
            Dim dsHd As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, strTreeSql & " ORDER BY 1")
            dsHd.DataSetName = "DETAIL"
            Return New String() {"-1", objTTDepr.FnDSToXML(dsHd), ""}
        Catch
            Throw
        End Try
    End Function

    ' "-1" with the HeadName of the head, "0" when there is none.
    Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strGLHeadId As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""HeadName"" FROM ""FAS_tGLHead"" WHERE ""GLHeadId"" = @p0", strGLHeadId))
        Catch
            Throw
        End Try
    End Function

    ' The entity variables and messages of the screen XML, and the values of its head row: @p0 to
    ' @p8 as strHeadSet names them, then those of the audit columns named (a column the screen
    ' left out, as empty audit values add no cell, reads as "").
    Private Function FnReadHead(ByVal XMLStr As String, ByRef ColnEntVar() As Collection, ByRef StrErrMsg As String, ByVal ParamArray arrCols() As String) As Object()
        Dim dsOM As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, "")
        Dim drHd As DataRow = dsOM.Tables("FAS_tGLHead").Rows(0)
        Dim lstVals As New List(Of Object)
        For Each strCol As String In New String() {"GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId", "PostedHead", "DirectPosting", "MultiCyId", "CyId"}.Concat(arrCols)
            lstVals.Add(If(drHd.Table.Columns.Contains(strCol), Convert.ToString(drHd(strCol)), ""))
        Next
        Return lstVals.ToArray()
    End Function
End Class
