Imports TTDataAccess.FRW.TTDataAccess

' Lookup of the ledger enquiry's own check (its GL head and branch go through clsDAL_FASGLEnquiry).
Public Class clsDAL_FASLedgerEnquiry
    ' "-1" (with the row) when the account is in the account master, else "0".
    Public Function FnChkAcct(ByVal strUnqID As String, ByVal strAcctID As String) As String()
        Try
            Return FnRtnRows(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT 1 FROM ""SAM_tAcctMst"" WHERE ""AcctID"" = @p0", strAcctID))
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
