' Replacement for the maker's draft store (TTDraft), which can't be had.
' Drafts live in FRW_tDraft, keyed by HDU_PK_ID, the screen XML in XmlStr.
Imports TTDataAccess.FRW.TTDataAccess

Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft
        Private objTTDepr As New TTDeveloper.StrManip

        ' "-1" with the draft (XmlStr first) as DataSet XML, "0" when there is none.
        Public Function FnGetDraft(ByVal strUnqID As String, ByVal strKeyID As String) As String()
            Try
                Dim dsDrft As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT * FROM ""FRW_tDraft"" WHERE ""HDU_PK_ID"" = @p0", strKeyID)
                If dsDrft.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
                Return New String() {"-1", objTTDepr.FnDSToXML(dsDrft), ""}
            Catch
                Throw
            End Try
        End Function

        Public Function FnDeleteDraft(ByVal strUnqID As String, ByVal strKeyID As String) As String()
            Try
                Dim intRows As Integer = DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""FRW_tDraft"" WHERE ""HDU_PK_ID"" = @p0", strKeyID)
                Return New String() {If(intRows > 0, "-1", "0"), "", ""}
            Catch
                Throw
            End Try
        End Function

        ' "-1" with the new draft's id.
        Public Function FnInsertDraft(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String, ByVal strDispFld As String, ByVal strXml As String, ByVal strUsrID As String, ByVal strLogDt As String) As String()
            Try
                Dim dsRes As DataSet = DAComCon.FuncExecuteDataSet(strUnqID, "INSERT INTO ""FRW_tDraft"" (""MnuID"", ""ScrMVal"", ""OprBrID"", ""DispFld"", ""XmlStr"", ""CrtdBy"", ""CrtdDt"") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6) RETURNING ""HDU_PK_ID""", strMnuID, strScrMVal, strOprBrID, strDispFld, strXml, strUsrID, strLogDt)
                Return New String() {"-1", dsRes.Tables(0).Rows(0)(0), ""}
            Catch
                Throw
            End Try
        End Function

        Public Function FnUpdateDraft(ByVal strUnqID As String, ByVal strKeyID As String, ByVal strDispFld As String, ByVal strXml As String, ByVal strUsrID As String, ByVal strLogDt As String) As String()
            Try
                Dim intRows As Integer = DAComCon.FuncExecuteNonQuery(strUnqID, "UPDATE ""FRW_tDraft"" SET ""DispFld"" = @p1, ""XmlStr"" = @p2, ""CrtdBy"" = @p3, ""CrtdDt"" = @p4 WHERE ""HDU_PK_ID"" = @p0", strKeyID, strDispFld, strXml, strUsrID, strLogDt)
                Return New String() {If(intRows > 0, "-1", "0"), "", ""}
            Catch
                Throw
            End Try
        End Function
    End Class
End Namespace
