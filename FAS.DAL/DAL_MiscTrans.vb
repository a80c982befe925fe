Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

' The miscellaneous-transaction vouchers (INT_tMiscTxnHdr and its lines INT_tMiscTxnDet, keyed by
' OprBrID and FASTxnID) and the reference data their screens read, on the connection the screen
' opened under strUnqID. Shared by OM_MiscTrans, OM_MiscTransTDS and the voucher variants.
Public Class DAL_MiscTrans
    Protected objTTDepr As New StrManip
    Protected objXMLMsg As New clsXMLMessage

    ' Grid columns of a line (the screen's ITEMDET row) read from a table aliased d.
    Private Const strGrdCols As String = "d.""BrId"" AS ""BrID"", d.""PrdId"" AS ""PrdID"", d.""AcctId"" AS ""AcctID"", d.""GlHeadId"" AS ""GLHeadID"", CASE d.""TxnType"" WHEN 'D' THEN " & _
    "'Debit' ELSE 'Credit' END AS ""TxnType"", (CASE d.""TxnType"" WHEN 'D' THEN d.""TxnAmt"" ELSE 0 END)::text AS ""DrAmt"", (CASE d.""TxnType"" WHEN 'C' " & _
    "THEN d.""TxnAmt"" ELSE 0 END)::text AS ""CrAmt"", d.""TxnCyID"", d.""Narration"", d.""OptnTypeID"", '' AS ""BOID"", '' AS ""TTNDAcctlsas"""
    ' The voucher of a branch, FASTxnID and business date, aliased h.
    Private Const strHdrKey As String = " h.""FASTxnID"" = @p0 AND h.""OprBrID"" = @p1 AND h.""BusnDt"" = @p2"

    ' The menu's default first line: TxnType ("Debit"/"Credit"), PrdID, GlHeadID, AcctID, OptiontypeId.
    Public Function FnGetGLHead_BVP(ByVal strUnqID As String, ByVal strMnuID As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""TxnType"", ""PrdID"", ""GlHeadID"", ""AcctID"", ""OptiontypeId"" FROM ""FAS_tMnuGLHead"" WHERE ""MnuID"" = @p0", strMnuID))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The lines of an inter-branch transfer as new grid rows, valued on the voucher's date.
    Public Function FnIBTMiscTran_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strIBTNo As String, ByVal strBusnDt As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT '' AS ""TxnInsGrpSlNo"", '' AS ""TxnIDHdr"", " & strGrdCols & ", @p1 AS ""ValueDt"", 'NI' AS ""GrdRecStatus"", '0' AS ""FASTxnID"", @p1 AS ""BusnDt"" FROM ""IBT_tTxnDet"" d WHERE d.""IBTNo"" = @p0 ORDER BY d.""SlNo""", strIBTNo, strBusnDt))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The voucher's lines as grid rows (the bulk forms' EMI flag in CBOEMI) with its FASTxnID and
    ' BusnDt; "0" (and "" in (2)) when
    ' there is no such voucher.
    Public Function FnMiscTran_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strFASTxnID As String, ByVal strVchNo As String, ByVal strBusnDt As String, Optional ByVal strFlag As String = "0") As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT d.""TxnInsGrpSlNo"", d.""TxnID"" AS ""TxnIDHdr"", " & strGrdCols & ", d.""ValueDt"", d.""EMICHG"" AS ""CBOEMI"", 'U' AS ""GrdRecStatus"", h.""FASTxnID"", h.""BusnDt"" FROM ""INT_tMiscTxnHdr"" h JOIN " & _
            """INT_tMiscTxnDet"" d USING (""OprBrID"", ""FASTxnID"") WHERE h.""FASTxnID"" = @p0 AND h.""BusnDt"" = @p1 ORDER BY d.""TxnInsGrpSlNo""::integer", strFASTxnID, strBusnDt))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' SendToEdit, LstModBy and LstModDt of the voucher.
    Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM ""INT_tMiscTxnHdr"" h WHERE" & strHdrKey, strFASTxnID, strBrId, strBusnsDt))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The reference shown before saving: the saved voucher's line TxnIDs, "" for a new one.
    Public Function FnFetchASLSRefNo(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String
        Try
            Return DAComCon.FuncExecuteDataSet(strUnqID, "SELECT COALESCE(string_agg(d.""TxnID"", ',' ORDER BY d.""TxnInsGrpSlNo""::integer), '') FROM ""INT_tMiscTxnHdr"" h JOIN ""INT_tMiscTxnDet"" d USING (""OprBrID"", ""FASTxnID"") WHERE" & strHdrKey, strFASTxnID, strOprBrID, strBusnsDt).Tables(0).Rows(0)(0)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' "-1" when the voucher is pending (neither approved nor rejected).
    Public Function FnMiscTxnApprvdChk(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String
        Try
            Return FnRtnExists(strUnqID, " AND h.""Approve"" <> 'Y' AND h.""Reject"" <> 'Y'", strFASTxnID, strOprBrID, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' "-1" when the voucher was sent back to edit.
    Public Function FnMiscTxnSendToEditChk(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String
        Try
            Return FnRtnExists(strUnqID, " AND h.""SendToEdit"" = 'Y'", strFASTxnID, strOprBrID, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Removes the voucher and its lines.
    Public Function FnDelMiscTxnMst(ByVal strUnqID As String, ByVal strFASTxnID As String, ByVal strLang As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String()
        Try
            Dim intRows As Integer = DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""INT_tMiscTxnHdr"" h WHERE" & strHdrKey, strFASTxnID, strOprBrID, strBusnsDt)
            Return New String() {If(intRows > 0, "-1", "0"), "", ""}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Stores a new voucher; (1) gives back the messages received.
    Public Function FnInsertMiscTran(ByVal strUnqID As String, ByVal strHdrXml As String, ByVal strDetXml As String, ByVal StrErrMsg As String, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal XMLStr As String) As String()
        Try
            FnSaveMiscTran(strUnqID, objTTDepr.FnXMLToDS(strHdrXml).Tables(0).Rows(0), strDetXml, strMnuID)
            Return New String() {"-1", StrErrMsg, ""}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Stores the modified voucher, pending again (Approve N). The grid holds every remaining line,
    ' so the lines in strDelXml go with the replaced ones.
    Public Function FnModifyMiscTran(ByVal strUnqID As String, ByVal strHdrXml As String, ByVal strDetXml As String, ByVal strDelXml As String, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal XMLStr As String) As String()
        Try
            Dim drHdr As DataRow = objTTDepr.FnXMLToDS(strHdrXml).Tables(0).Rows(0)
            drHdr("Approve") = "N"
            FnSaveMiscTran(strUnqID, drHdr, strDetXml, strMnuID)
            Return New String() {"-1", "", ""}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Stores the approval (Approve Y, Reject N, SendToEdit N, approver) with the approved lines.
    Public Function FnApproveMiscTran(ByVal strUnqID As String, ByVal strHdrXml As String, ByVal strDetXml As String, ByVal strDelXml As String, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal XMLStr As String) As String()
        Try
            FnSaveMiscTran(strUnqID, objTTDepr.FnXMLToDS(strHdrXml).Tables(0).Rows(0), strDetXml, strMnuID)
            Return New String() {"-1", "", ""}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Marks the voucher and its ledger rows rejected (the header carries Reject Y) and reports P004.
    Public Function FnRejectMiscTran(ByVal strUnqID As String, ByVal strHdrXml As String, ByVal strDetXml As String, Optional ByVal StrErrMsg As String = "", Optional ByVal strMnuID As String = "", Optional ByVal strOprtn As String = "", Optional ByVal strLang As String = "en-US", Optional ByVal XMLStr As String = "") As String()
        Try
            Dim drHdr As DataRow = objTTDepr.FnXMLToDS(strHdrXml).Tables(0).Rows(0)
            FnUpsertHdr(strUnqID, drHdr, strMnuID)
            DAComCon.FuncExecuteNonQuery(strUnqID, "UPDATE ""INT_tInstLdgrHdr"" SET ""Reject"" = 'Y' WHERE ""OprBrID"" = @p0 AND ""FASTxnID"" = @p1", drHdr("OprBrID"), drHdr("FASTxnID"))
            Return New String() {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG")), ""}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The voucher's header rows.
    Public Function FnFetchKeyDet(ByVal strUnqID As String, ByVal strFASTxnID As String) As DataSet
        Try
            Return DAComCon.FuncExecuteDataSet(strUnqID, "SELECT * FROM ""INT_tMiscTxnHdr"" WHERE ""FASTxnID"" = @p0", strFASTxnID)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Table 0: the product's operation of that type (OprtnId); table 1: the product's PrdType.
    Public Function FnFetchOprId(ByVal strUnqID As String, ByVal strOprType As String, ByVal strPrdID As String) As DataSet
        Try
            Return DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""OprtnId"" FROM ""FAS_tOprtn"" WHERE ""OprType"" = @p0 AND ""PrdID"" = @p1; SELECT ""PrdType"" FROM ""FAS_tProduct"" WHERE ""PrdID"" = @p1", strOprType, strPrdID)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The generic operation of that type (OprtnId), the contra of the product operations.
    Public Function FnFetchOprnId(ByVal strUnqID As String, ByVal strOprType As String) As DataSet
        Try
            Return DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""OprtnId"" FROM ""FAS_tOprtn"" WHERE ""OprType"" = @p0 AND ""PrdID"" = ''", strOprType)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Table 0: the option (OptnType, OptnId = the line's GL head, OptnName) and table 1: the
    ' settlement (SetlmntId, SetlmntName) of the operation on that side ("D"/"C").
    Public Function FnFetchBusnsOprtnDet(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strGLHeadID As String, ByVal strDrCr As String, ByVal strOprID As String, ByVal strOptnTypeID As String) As DataSet
        Try
            Return DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""OptnType"", @p2 AS ""OptnId"", ""OptnName"" FROM ""FAS_tBusnsOprtn"" WHERE ""OprtnId"" = @p0 AND ""DrCr"" = @p1; SELECT ""SetlmntId"", " & _
            """SetlmntName"" FROM ""FAS_tBusnsOprtn"" WHERE ""OprtnId"" = @p0 AND ""DrCr"" = @p1", strOprID, strDrCr, strGLHeadID)
        Catch ex As Exception
            Throw
        End Try
    End Function


    Private Function FnRtnExists(ByVal strUnqID As String, ByVal strCond As String, ByVal strFASTxnID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String) As String
        Dim dsRes As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT 1 FROM ""INT_tMiscTxnHdr"" h WHERE" & strHdrKey & strCond, strFASTxnID, strOprBrID, strBusnsDt)
        Return If(dsRes.Tables(0).Rows.Count > 0, "-1", "0")
    End Function

    ' Upserts the header and replaces the voucher's lines with those of strDetXml.
    Private Sub FnSaveMiscTran(ByVal strUnqID As String, ByVal drHdr As DataRow, ByVal strDetXml As String, ByVal strMnuID As String)
        FnUpsertHdr(strUnqID, drHdr, strMnuID)
        DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""INT_tMiscTxnDet"" WHERE ""OprBrID"" = @p0 AND ""FASTxnID"" = @p1", drHdr("OprBrID"), drHdr("FASTxnID"))
        For Each drDet As DataRow In objTTDepr.FnXMLToDS(strDetXml).Tables(0).Rows
            FnInsertRow(strUnqID, "INT_tMiscTxnDet", drDet, "", "OprBrID", drHdr("OprBrID"), "FASTxnID", drHdr("FASTxnID"), "TxnAmt", CDec(Val(drDet("TxnAmt"))))
        Next
    End Sub

    ' Inserts the header, or updates the stored one with its non-blank values.
    Private Sub FnUpsertHdr(ByVal strUnqID As String, ByVal drHdr As DataRow, ByVal strMnuID As String)
        FnInsertRow(strUnqID, "INT_tMiscTxnHdr", drHdr, """OprBrID"", ""FASTxnID""", "MnuID", strMnuID)
    End Sub

    ' Inserts the name/value pairs of objExtra and the row's other columns, each into the column of
    ' its name. GrdRecStatus is screen state; Attach is stored by the office-note call. With a
    ' conflict key, an existing row takes the non-blank values instead.
    Private Sub FnInsertRow(ByVal strUnqID As String, ByVal strTable As String, ByVal drRow As DataRow, ByVal strKey As String, ByVal ParamArray objExtra() As Object)
        Dim lstCols As New List(Of String)
        Dim lstVals As New List(Of Object)
        For intI As Integer = 0 To objExtra.Length - 1 Step 2
            lstCols.Add(objExtra(intI))
            lstVals.Add(objExtra(intI + 1))
        Next
        For Each dcCol As DataColumn In drRow.Table.Columns
            If Not lstCols.Contains(dcCol.ColumnName) AndAlso dcCol.ColumnName <> "GrdRecStatus" AndAlso dcCol.ColumnName <> "Attach" Then
                lstCols.Add(dcCol.ColumnName)
                lstVals.Add(drRow(dcCol))
            End If
        Next
        Dim strSql As String = "INSERT INTO """ & strTable & """ AS t (""" & String.Join(""", """, lstCols) & """) VALUES (" & String.Join(", ", lstCols.Select(Function(s, i) "@p" & i)) & ")"
        If strKey <> "" Then strSql &= " ON CONFLICT (" & strKey & ") DO UPDATE SET " & String.Join(", ", lstCols.Select(Function(s) """" & s & """ = COALESCE(NULLIF(EXCLUDED.""" & s & """, ''), t.""" & s & """)"))
        DAComCon.FuncExecuteNonQuery(strUnqID, strSql, lstVals.ToArray())
    End Sub
End Class
