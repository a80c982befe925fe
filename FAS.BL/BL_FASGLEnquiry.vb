Imports System.Globalization
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONO.FAS.DAL

' Check of a GL enquiry request (TBLCONTROL: GLHeadId, BrID, FromDt, ToDt) before the screen shows it.
Public Class clsBL_FASGLEnquiry
    Protected objXMLMsg As New clsXMLMessage
    Protected objTTDepr As New StrManip
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objDAL As New clsDAL_FASGLEnquiry
    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ' "-1" when the request passes; else "0" with its messages. Runs on the connection opened under strUnqID.
    Public Function FnChkValidAuditBL(ByVal XMLStr As String, ByVal strUnqID As String) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim dsOM As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            StrErrMsg = FnChkRequest(strUnqID, dsOM.Tables("TBLCONTROL").Rows(0), objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"))
            Return New String() {If(StrErrMsg = "", "-1", "0"), StrErrMsg, ""}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Messages for an unknown GL head or branch (V017) and for dates out of order (V800).
    Protected Overridable Function FnChkRequest(ByVal strUnqID As String, ByVal drReq As DataRow, ByVal strLang As String) As String
        Try
            Dim StrErrMsg As String = ""
            Dim dtFrom, dtTo As Date
            If objDAL.FnChkGLHead(strUnqID, drReq("GLHeadId"))(0) = "0" Then StrErrMsg = FnNotFound(StrErrMsg, "GLHeadId", strLang)
            If objDAL.FnChkBranch(strUnqID, drReq("BrID"))(0) = "0" Then StrErrMsg = FnNotFound(StrErrMsg, "BrID", strLang)
            If Not (Date.TryParse(CStr(drReq("FromDt")), CultureInfo.InvariantCulture, DateTimeStyles.None, dtFrom) AndAlso Date.TryParse(CStr(drReq("ToDt")), CultureInfo.InvariantCulture, DateTimeStyles.None, dtTo) AndAlso dtFrom <= dtTo) Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V800", "Validations", clsXMLMessage.FnAssgnMsgParam(drReq("FromDt") & "|" & drReq("ToDt"), objTTDepr.FNReadResource("V800", strLang, "MSG")), "")
            End If
            Return StrErrMsg
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Appends V017 naming the field by its caption.
    Protected Function FnNotFound(ByVal StrErrMsg As String, ByVal strFld As String, ByVal strLang As String) As String
        Return objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), ": " & clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", strFld))
    End Function
End Class
