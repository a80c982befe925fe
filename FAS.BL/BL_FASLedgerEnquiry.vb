Imports WELNONO.FAS.DAL

' Check of a ledger enquiry request: that of the GL enquiry plus its account (TBLCONTROL.AcctID).
Public Class clsBL_FASLedgerEnquiry
    Inherits clsBL_FASGLEnquiry
    Private objDAL As New clsDAL_FASLedgerEnquiry

    ' The GL enquiry's messages, then V017 for an unknown account.
    Protected Overrides Function FnChkRequest(ByVal strUnqID As String, ByVal drReq As DataRow, ByVal strLang As String) As String
        Try
            Dim StrErrMsg As String = MyBase.FnChkRequest(strUnqID, drReq, strLang)
            If objDAL.FnChkAcct(strUnqID, drReq("AcctID"))(0) = "0" Then StrErrMsg = FnNotFound(StrErrMsg, "AcctID", strLang)
            Return StrErrMsg
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
