Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

' Validation of the BO entry screen (OM_BOEntry): its key is the SAM_tBOEntity row's; the lines
' are checked as the voucher's.
Public Class BL_BOEntry
    Inherits BL_MiscTrans
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip

    ' The BO entity's FASTxnID and BusnDt must be filled in (V002 each). On "0", element 1 is the
    ' screen XML with the messages.
    Public Shadows Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim dsOM As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            For Each strFld As String In New String() {"FASTxnID", "BusnDt"}
                If Trim(dsOM.Tables("SAM_tBOEntity").Rows(0)(strFld)) = "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tBOEntity", strFld), objTTDepr.FNReadResource("V002", "en-US", "MSG")), "")
            Next
            If StrErrMsg = "" Then Return New String() {"-1", XMLStr, ""}
            Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), ""}
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
