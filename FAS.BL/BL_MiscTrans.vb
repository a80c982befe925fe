Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

' Key and record validation of the miscellaneous-transaction vouchers (OM_MiscTrans,
' OM_MiscTransTDS and the variants). On "0", element 1 is the screen XML with the messages.
Public Class BL_MiscTrans
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip
    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String
    ' Whether a line of amount zero is taken (the service-tax vouchers' zero TDS pair).
    Protected Overridable ReadOnly Property blnZeroAmt As Boolean = False

    ' The header's BusnDt, and for every tag but N its FASTxnID, must be filled in (V002 each).
    Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim arrFlds() As String = If(clsXMLMessage.GetTagValue(XMLStr, "evOprtnTag") = "N", New String() {"BusnDt"}, New String() {"BusnDt", "FASTxnID"})
            Return FnChkCompulsory(XMLStr, "INT_tMiscTxnHdr", arrFlds, ScrXmlCaption, ScrXmlSchema)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The voucher needs lines; each line its product, GL head and an amount above zero (or zero,
    ' with blnZeroAmt) on its side (V002 each); and the debits must equal the credits (V600).
    Public Function FnRecordValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim dsOM As DataSet = Nothing
            Dim StrErrMsg As String = ""
            Dim decDr As Decimal = 0
            Dim decCr As Decimal = 0
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            Dim dsGrd As DataSet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"))
            If dsGrd.Tables.Count = 0 Then Return FnRtnResult(XMLStr, ColnEntVar, dsOM, FnAppendV002(StrErrMsg, clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "TranDet_GrdXml")))
            For intI As Integer = 0 To dsGrd.Tables(0).Rows.Count - 1
                Dim drLine As DataRow = dsGrd.Tables(0).Rows(intI)
                Dim strAmtFld As String = If(drLine("TxnType") = "Debit", "DrAmt", "CrAmt")
                Dim decAmt As Decimal = CDec(Val(drLine(strAmtFld)))
                For Each strFld As String In New String() {"PrdID", "GLHeadID", strAmtFld}
                    If Trim(drLine(strFld)) = "" Or (strFld = strAmtFld And (decAmt < 0 Or decAmt = 0 And Not blnZeroAmt)) Then StrErrMsg = FnAppendV002(StrErrMsg, clsXMLMessage.FnReadCaption(ScrXmlCaption, "ITEMDET", strFld) & " (line " & (intI + 1) & ")")
                Next
                If strAmtFld = "DrAmt" Then decDr += decAmt Else decCr += decAmt
            Next
            If decDr <> decCr Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V600", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(decDr & "|" & decCr, objTTDepr.FNReadResource("V600", "en-US", "MSG")), "")
            Return FnRtnResult(XMLStr, ColnEntVar, dsOM, StrErrMsg)
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
