Imports WELNONOFRW.FRW

' Key and compulsory-field validation of the task entity screen.
Public Class BL_TaskEntity
    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objTTDepr As New TTDeveloper.StrManip
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ' TaskID is always needed; a save (NC, MC, GC) also needs TaskName and TaskType. "-1" or "0"
    ' with the screen XML and a V002 message per empty field.
    Public Function FnKeyFiledValdtion(ByVal XMLStr As String) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim dsOM As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            Dim lstFlds As New List(Of String) From {"TaskID"}
            If {"NC", "MC", "GC"}.Contains(objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")) Then lstFlds.AddRange({"TaskName", "TaskType"})
            For Each strFld As String In lstFlds
                If dsOM.Tables("FAS_tTaskEntity").Rows(0)(strFld) = "" Then
                    Dim strCap As String = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "FAS_tTaskEntity", strFld)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validations", TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strCap, objTTDepr.FNReadResource("V002", "en-US", "MSG")), "")
                End If
            Next
            Return New String() {If(StrErrMsg = "", "-1", "0"), objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), ""}
        Catch
            Throw
        End Try
    End Function
End Class
