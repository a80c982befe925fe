Imports TTDataAccess.FRW.TTDataAccess

Namespace BRValidation
    ' Business rules checked before a voucher is printed.
    Public Class ClsBRValidation
        ' "-1" when the voucher of the screen's INT_tMiscTxnHdr row (FASTxnID, BusnDt) exists and
        ' is approved; otherwise "0" with the screen XML and V017 (no such voucher) or V038 (not
        ' approved). Runs on the connection open under strUnqID.
        Public Function FnBrValidation(ByVal strMnuID As String, ByVal strXml As String, ByVal strOprtn As String, ByVal strUnqID As String, ByVal strLang As String, Optional ByVal blnFlag As Boolean = False, Optional ByVal strP7 As String = "", Optional ByVal strP8 As String = "", Optional ByVal strP9 As String = "", Optional ByVal strP10 As String = "", Optional ByVal strP11 As String = "") As String()
            Try
                Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
                Dim ColnEntVar() As Collection = Nothing
                Dim dsScr As DataSet = Nothing
                Dim StrErrMsg As String = ""
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsScr, StrErrMsg, "")
                Dim drHdr As DataRow = dsScr.Tables("INT_tMiscTxnHdr").Rows(0)
                Dim dtVch As DataTable = DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""Approve"" FROM ""INT_tMiscTxnHdr"" WHERE ""FASTxnID"" = @p0 AND ""BusnDt"" = @p1", drHdr("FASTxnID"), drHdr("BusnDt")).Tables(0)
                Dim strCode As String = If(dtVch.Rows.Count = 0, "V017", If(dtVch.Rows(0)("Approve") = "Y", "", "V038"))
                If strCode = "" Then Return New String() {"-1", strXml, ""}
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strCode, "VALIDATION", New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource(strCode, strLang, "MSG"))
                Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg), ""}
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
