Imports TTDataAccess.FRW.TTDataAccess

' The end-of-day checks of a branch and its EOD status, on the connection the screen opened
' under strUnqID. Each check counts (or lists) what is still open for the branch and business date.
Public Class DAL_ReadyForEOD
    ' Accounts of the branch with a negative balance.
    Public Function FunChknegativaccts(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As DataSet
        Try
            Return DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""AcctID"" FROM ""SAM_tAcctMst"" WHERE ""BrID"" = @p0 AND ""ClrBal"" < 0", strBrId)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Instrument ledger groups of the day neither approved nor rejected, with who entered them.
    Public Function FunChkTxnStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As DataSet
        Try
            Return DAComCon.FuncExecuteDataSet(strUnqID, "SELECT DISTINCT ""InsGrpID"" AS ""Inst.GroupID"", ""CrtdBy"" AS ""OprName"" FROM ""INT_tInstLdgrHdr"" WHERE ""OprBrID"" = @p0 AND ""BusnsDt"" = @p1 AND ""Approve"" <> 'Y' AND ""Reject"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Cashiers of the branch not closed for the business date.
    Public Function FunChkBrCashierStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "CSH_tCashier", """Closed"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The branch vault not closed for the business date.
    Public Function FunChkBrVaultStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "CSH_tVault", """Closed"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Pay orders of the day not yet approved.
    Public Function Fn_SAM_sIDHEODValidation(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "SAM_tPayOrder", """Approve"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Cheque book requests of the day not yet printed.
    Public Function Fn_SAM_sChlnPrntIDHEOD(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "SAM_tChqBkReq", """Printed"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Remittances of the day not yet approved.
    Public Function Fn_SAM_sDEPAcctEODValidn(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "SAM_tRemittance", """Approve"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Inward clearing instruments of the day not yet realised.
    Public Function Fn_SAM_sDEPDDCVRDValidn(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "SAM_tInwClg", """Realised"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Deposit transactions of the day not yet posted.
    Public Function Fn_DEP_sDDCPostEODValdtn(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "DEP_tTxn", """Posted"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Sundry accounts of the branch with a balance outstanding.
    Public Function Fn_SAM_sChkSundriesAmt(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return CInt(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT count(*) FROM ""SAM_tSundry"" WHERE ""BrID"" = @p0 AND ""Amount"" <> 0", strBrId).Tables(0).Rows(0)(0))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Inter-branch transactions of the day not yet approved.
    Public Function FunChkIBTTxnStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "IBT_tTxn", """Approve"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Fixed asset depreciation of the day not yet posted.
    Public Function FunChkFAMDEPStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "FAM_tAssetDepr", """Posted"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Inward and outward clearing instruments of the day not yet cleared.
    Public Function FunChkIWOWCLRStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Try
            Return FnCountOpen(strUnqID, "IWOW_tClgInst", """Cleared"" <> 'Y'", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' GL heads of the day whose balance differs from the sum of their pay orders and deposits.
    Public Function FunREM_sChkGLBalPayOrderFD(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String) As DataSet
        Try
            Return DAComCon.FuncExecuteDataSet(strUnqID, "SELECT ""GLHeadID"", ""HeadName"" FROM ""REM_tGLBal"" WHERE ""BrID"" = @p0 AND ""BusnsDt"" = @p1 AND ""GLBal"" <> ""SubBal""", strBrId, strBusnsDt)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Rows of the table for the branch and business date that are still open by the condition.
    Private Function FnCountOpen(ByVal strUnqID As String, ByVal strTable As String, ByVal strOpen As String, ByVal strBrId As String, ByVal strBusnsDt As String) As Integer
        Return CInt(DAComCon.FuncExecuteDataSet(strUnqID, "SELECT count(*) FROM """ & strTable & """ WHERE ""BrID"" = @p0 AND ""BusnsDt"" = @p1 AND " & strOpen, strBrId, strBusnsDt).Tables(0).Rows(0)(0))
    End Function

    ' Records the branch's EOD status for the business date and frequency.
    Public Function FunUpdateBrEODStatus(ByVal strUnqID As String, ByVal strBrId As String, ByVal strBusnsDt As String, ByVal strFreq As String, ByVal strStatus As String, ByVal strUsrID As String, ByVal strLogDt As String) As String()
        Try
            DAComCon.FuncExecuteNonQuery(strUnqID, "INSERT INTO ""FAS_tBrEODStatus"" VALUES (@p0, @p1, @p2, @p3, @p4, @p5) ON CONFLICT (""BrID"", ""BusnsDt"", ""Freq"") DO UPDATE SET ""EODReady"" = @p3, ""UpdBy"" = @p4, ""UpdDt"" = @p5", strBrId, strBusnsDt, strFreq, strStatus, strUsrID, strLogDt)
            Return New String() {"-1", "", ""}
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
