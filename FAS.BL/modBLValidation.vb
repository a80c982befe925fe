Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

' The compulsory-field check and the answer the screens' validations share.
Friend Module modBLValidation
    ' "-1" with the screen XML when every field of the table's first row is filled in; otherwise
    ' "0" with the screen XML carrying one V002 per empty field.
    Friend Function FnChkCompulsory(ByVal XMLStr As String, ByVal strTable As String, ByVal arrFlds() As String, ByVal strCaption As String, ByVal strSchema As String) As String()
        Try
            Dim objXMLMsg As New clsXMLMessage
            Dim ColnEntVar() As Collection = Nothing
            Dim dsOM As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, strSchema)
            For Each strFld As String In arrFlds
                If Trim(dsOM.Tables(strTable).Rows(0)(strFld)) = "" Then StrErrMsg = FnAppendV002(StrErrMsg, clsXMLMessage.FnReadCaption(strCaption, strTable, strFld))
            Next
            Return FnRtnResult(XMLStr, ColnEntVar, dsOM, StrErrMsg)
        Catch
            Throw
        End Try
    End Function

    ' The messages with V002 for the field (its caption) appended.
    Friend Function FnAppendV002(ByVal StrErrMsg As String, ByVal strField As String) As String
        Return New clsXMLMessage().FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(strField, New StrManip().FNReadResource("V002", "en-US", "MSG")), "")
    End Function

    ' "-1" with the XML when no message was raised, else "0" with the screen XML and the messages.
    Friend Function FnRtnResult(ByVal XMLStr As String, ByVal ColnEntVar() As Collection, ByVal dsOM As DataSet, ByVal StrErrMsg As String) As String()
        If StrErrMsg = "" Then Return New String() {"-1", XMLStr, ""}
        Return New String() {"0", New clsXMLMessage().FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), ""}
    End Function
End Module
