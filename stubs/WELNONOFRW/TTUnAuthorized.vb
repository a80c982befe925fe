' Replacement for the maker's maker-checker queue (TTUnAuthorized), which can't be had.
' Pending entries live in FRW_tUnAuth (stored screen XML in XmlStr); FRW_tMenu says how many
' approvals each menu needs (0: none).
Imports TTDataAccess.FRW.TTDataAccess

Namespace WELNONOFRW.FRW.TTUnAuthorized
    Public Class TTUnAuthorized
        Private objTTDepr As New TTDeveloper.StrManip

        Public Sub FuncInitComp()
        End Sub

        ' "0" when the menu needs no approval, else "-1".
        Public Function FnChkApprv(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Try
                Dim dsMnu As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""ApprvLvl"" FROM ""FRW_tMenu"" WHERE ""MnuID"" = @p0", strMnuID)
                Dim blnNone As Boolean = dsMnu.Tables(0).Rows.Count > 0 AndAlso dsMnu.Tables(0).Rows(0)("ApprvLvl") = 0
                Return New String() {If(blnNone, "0", "-1"), "", ""}
            Catch
                Throw
            End Try
        End Function

        Public Function FnInsertUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String, ByVal strDispFld As String, ByVal strUsrID As String, ByVal strCrtdDt As String, ByVal strXml As String) As String()
            Try
                Dim dsRes As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "INSERT INTO ""FRW_tUnAuth"" (""MnuID"", ""ScrMVal"", ""OprBrID"", ""DispFld"", ""CrtdBy"", ""CrtdDt"", ""XmlStr"") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6) RETURNING ""HDU_PK_ID""", strMnuID, strScrMVal, strOprBrID, strDispFld, strUsrID, strCrtdDt, strXml)
                Return New String() {"-1", dsRes.Tables(0).Rows(0)(0), ""}
            Catch
                Throw
            End Try
        End Function

        ' Replaces the stored XML; the approvals given so far no longer count.
        Public Function FnUpdateUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String, ByVal strDispFld As String, ByVal strXml As String, ByVal strModBy As String, ByVal strModDt As String) As String()
            Try
                Dim intRows As Integer = DAComCon.FuncExecuteNonQuery(strUnqID, "UPDATE ""FRW_tUnAuth"" SET ""DispFld"" = @p3, ""XmlStr"" = @p4, ""LstModBy"" = @p5, ""LstModDt"" = @p6, ""ApprvdBy"" = '' WHERE ""MnuID"" = @p0 AND ""ScrMVal"" = @p1 AND ""OprBrID"" = @p2", strMnuID, strScrMVal, strOprBrID, strDispFld, strXml, strModBy, strModDt)
                Return New String() {If(intRows > 0, "-1", "0"), "", ""}
            Catch
                Throw
            End Try
        End Function

        ' "-1" with the entry (XmlStr first) as DataSet XML, "0" when nothing is pending.
        Public Function FnFetchFrmUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String) As String()
            Try
                Return FnRtnEntry(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT * FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = @p0 AND ""ScrMVal"" = @p1 AND ""OprBrID"" = @p2", strMnuID, strScrMVal, strOprBrID))
            Catch
                Throw
            End Try
        End Function

        ' The pending entry the user picked by its id; with the history flag "*" also one that was
        ' approved or rejected since (its last stored XML).
        Public Function FnGETUnAuth(ByVal strUnqID As String, ByVal strKeyID As String, Optional ByVal strFlag As String = "") As String()
            Try
                Return FnRtnEntry(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT * FROM ""FRW_tUnAuth"" WHERE ""HDU_PK_ID"" = @p0" & If(strFlag = "*", " UNION ALL SELECT * FROM ""FRW_tUnAuthHist"" WHERE ""HDU_PK_ID"" = @p0", ""), strKeyID))
            Catch
                Throw
            End Try
        End Function

        ' Takes the approved or rejected entry out of the queue into its history.
        Public Function FnDeleteUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String) As String()
            Try
                Dim intRows As Integer = DAComCon.FuncExecuteNonQuery(strUnqID, "WITH d AS (DELETE FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = @p0 AND ""ScrMVal"" = @p1 AND ""OprBrID"" = @p2 RETURNING *) INSERT INTO ""FRW_tUnAuthHist"" SELECT * FROM d", strMnuID, strScrMVal, strOprBrID)
                Return New String() {If(intRows > 0, "-1", "0"), "", ""}
            Catch
                Throw
            End Try
        End Function

        ' Removes whatever is pending for the record on delete; "-1" also when nothing was.
        Public Function FnDelUnAuthRecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strLang As String) As String()
            Try
                DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""FRW_tUnAuth"" WHERE ""MnuID"" = @p0 AND ""ScrMVal"" = @p1", strMnuID, strScrMVal)
                Return New String() {"-1", "", ""}
            Catch
                Throw
            End Try
        End Function

        ' "5" nothing pending, "3" the approver made or last changed the entry, "4" the approver
        ' already approved it, "2" approval recorded and more are needed, "1" last approval: the
        ' entry's XmlStr and the approval fields as DataSet XML.
        Public Function FnApprove(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String, ByVal strUsrID As String, ByVal strLogDt As String) As String()
            Try
                Dim dsEnt As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT u.""HDU_PK_ID"", u.""CrtdBy"", u.""LstModBy"", u.""ApprvdBy"", COALESCE(m.""ApprvLvl"", 1) AS ""ApprvLvl"" FROM ""FRW_tUnAuth"" u LEFT JOIN " & _
                """FRW_tMenu"" m ON m.""MnuID"" = u.""MnuID"" WHERE u.""MnuID"" = @p0 AND u.""ScrMVal"" = @p1 AND u.""OprBrID"" = @p2", strMnuID, strScrMVal, strOprBrID)
                If dsEnt.Tables(0).Rows.Count = 0 Then Return New String() {"5", "", ""}
                Dim drEnt As DataRow = dsEnt.Tables(0).Rows(0)
                If strUsrID = drEnt("CrtdBy") Or strUsrID = drEnt("LstModBy") Then Return New String() {"3", "", ""}
                Dim lstApprvd As New List(Of String)(CStr(drEnt("ApprvdBy")).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries))
                If lstApprvd.Contains(strUsrID) Then Return New String() {"4", "", ""}
                If lstApprvd.Count + 1 < drEnt("ApprvLvl") Then
                    lstApprvd.Add(strUsrID)
                    DAComCon.FuncExecuteNonQuery(strUnqID, "UPDATE ""FRW_tUnAuth"" SET ""ApprvdBy"" = @p1 WHERE ""HDU_PK_ID"" = @p0", drEnt("HDU_PK_ID"), String.Join("|", lstApprvd))
                    Return New String() {"2", "", ""}
                End If
                Dim dsApprv As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""XmlStr"", 'Y' AS ""APPROVE"", 'N' AS ""REJECT"", 'N' AS ""SENDTOEDIT"", @p1 AS ""LSTAPPRVDBY"", @p2 AS ""LSTAPPRVDDT"" FROM ""FRW_tUnAuth"" WHERE ""HDU_PK_ID"" = @p0", drEnt("HDU_PK_ID"), strUsrID, strLogDt)
                Return New String() {"1", objTTDepr.FnDSToXML(dsApprv), ""}
            Catch
                Throw
            End Try
        End Function

        ' Takes the rejected entry out of the queue; "0" when nothing was pending.
        Public Function FnReject(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String) As String()
            Try
                Return FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
            Catch
                Throw
            End Try
        End Function

        Private Function FnRtnEntry(ByVal dsEnt As DataSet) As String()
            If dsEnt.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", objTTDepr.FnDSToXML(dsEnt), ""}
        End Function
    End Class
End Namespace
