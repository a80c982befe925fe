' The voucher variants' data access: the base voucher's, whose tables keep the variants' extra
' header and line columns (cheque fields, EMICHG). The bulk forms add the pre-advance check.
Public Class DAL_MiscTrans_BPV
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_BPVRO
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_BPVSO
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_BRV
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_BRVRO
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_BRVSO
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_CPV
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_CPVSO
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_CRV
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_CRVSO
    Inherits DAL_MiscTrans
End Class

Public Class DAL_MiscTrans_SO
    Inherits DAL_MiscTrans
End Class

' Bulk voucher: lines flagged for EMI (EMICHG) and the pre-advance payment check on approval.
Public Class DAL_MiscTrans_bulk
    Inherits DAL_MiscTrans

    ' With the header's flag "Y" the voucher's EMI lines (EMICHG "Y") are a pre-advance payment:
    ' "-1" with their count and total as the P042 text, or "0" with E001 when it has none.
    ' Without the flag: "-1" and "0" (no P042).
    Public Function FnPreAdvancePayement(ByVal strUnqID As String, ByVal strHdrXml As String, ByVal strDetXml As String, ByVal strOprtn As String, ByVal strPreAdvPay As String) As String()
        Try
            If strPreAdvPay <> "Y" Then Return New String() {"-1", "", "0"}
            Dim drEMI() As DataRow = objTTDepr.FnXMLToDS(strDetXml).Tables(0).Select("EMICHG = 'Y'")
            If drEMI.Length = 0 Then Return New String() {"0", objXMLMsg.FuncAppendMessage("", "E001", "ERROR", objTTDepr.FNReadResource("E001", "en-US", "MSG")), "0"}
            Dim strFASTxnID As String = objTTDepr.FnXMLToDS(strHdrXml).Tables(0).Rows(0)("FASTxnID")
            Return New String() {"-1", "", "Pre-advance payment of " & drEMI.Sum(Function(r) CDec(Val(r("TxnAmt")))) & " on " & drEMI.Length & " EMI line(s) of voucher " & strFASTxnID}
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class

' The bank and cash receipt bulk forms: the bulk voucher's behaviour.
Public Class DAL_MiscTrans_BRV_bulk
    Inherits DAL_MiscTrans_bulk
End Class

Public Class DAL_MiscTrans_CRV_bulk
    Inherits DAL_MiscTrans_bulk
End Class
