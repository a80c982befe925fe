Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

' The compulsory-field check the screens' key validations share.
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
                If dsOM.Tables(strTable).Rows(0)(strFld) = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(strCaption, strTable, strFld), New StrManip().FNReadResource("V002", "en-US", "MSG")), "")
                End If
            Next
            If StrErrMsg = "" Then Return New String() {"-1", XMLStr, ""}
            Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), ""}
        Catch
            Throw
        End Try
    End Function
End Module
