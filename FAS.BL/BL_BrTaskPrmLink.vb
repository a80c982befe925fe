Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

' Key validation of the branch task parameter screen: the task, branch and execution time of the link.
Public Class BL_BrTaskPrmLink
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip
    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ' "-1" with the screen XML when TaskID, BrId and ExecTime are filled in; otherwise "0" with the
    ' screen XML carrying one V002 per missing field.
    Public Function FnKeyFiledValdtion(ByVal XMLStr As String) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim dsOM As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            For Each strFld As String In New String() {"TaskID", "BrId", "ExecTime"}
                If dsOM.Tables("FAS_tTaskPrmLink").Rows(0)(strFld) = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "FAS_tTaskPrmLink", strFld), objTTDepr.FNReadResource("V002", "en-US", "MSG")), "")
                End If
            Next
            If StrErrMsg = "" Then Return New String() {"-1", XMLStr, ""}
            Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), ""}
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
