Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONO.FAS.DAL

' Key and record validation of the GL head master, on the connection the screen opened.
Public Class BL_GLHeadCode
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip
    Private objBSyGen As New clsWELNONOGEN
    Private objDAL As New DAL_GLHeadCode
    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ' N: a new head id under an existing parent; V, M: an existing head. "-1" with the screen
    ' XML, else "0" with the screen XML and its messages.
    Public Function FnKeyValdtion(ByVal XMLStr As String) As String()
        Try
            Return FnValidate(XMLStr, False)
        Catch
            Throw
        End Try
    End Function

    ' NC, GC, MC: the key (new for NC/GC, existing for MC), the compulsory fields and the parent.
    Public Function FnKeyFiledValdtion(ByVal Xmlstr As String) As String()
        Try
            Return FnValidate(Xmlstr, True)
        Catch
            Throw
        End Try
    End Function

    ' V002 per empty field; V038 for a new id that exists, V017 for an unknown head or parent
    ' (a top-level head is its own parent). The parent is checked for new heads and records.
    Private Function FnValidate(ByVal XMLStr As String, ByVal blnRecord As Boolean) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim dsOM As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, ScrXmlSchema)
            Dim strUnqID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim blnNew As Boolean = InStr("|N|NC|GC|", "|" & objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") & "|") > 0
            Dim drHd As DataRow = dsOM.Tables("FAS_tGLHead").Rows(0)
            Dim arrFlds() As String = If(blnRecord, New String() {"GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId"}, If(blnNew, New String() {"GLHeadId", "TopLvlHeadId"}, New String() {"GLHeadId"}))
            Dim arrRes() As String = FnChkCompulsory(XMLStr, "FAS_tGLHead", arrFlds, ScrXmlCaption, ScrXmlSchema)
            If arrRes(0) = "0" Then Return arrRes
            Dim blnExists As Boolean = objDAL.FnGetDescFld(strUnqID, drHd("GLHeadId"))(0) = "-1"
            If blnNew And blnExists Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Validations", objTTDepr.FNReadResource("V038", strLang, "MSG"), ": " & FnCaption("GLHeadId"))
            If Not blnNew And Not blnExists Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), ": " & FnCaption("GLHeadId"))
            If (blnNew Or blnRecord) AndAlso drHd("TopLvlHeadId") <> drHd("GLHeadId") AndAlso objDAL.FnGetDescFld(strUnqID, drHd("TopLvlHeadId"))(0) = "0" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), ": " & FnCaption("TopLvlHeadId"))
            End If
            Return FnRtnResult(XMLStr, ColnEntVar, dsOM, StrErrMsg)
        Catch
            Throw
        End Try
    End Function

    Private Function FnCaption(ByVal strFld As String) As String
        Return clsXMLMessage.FnReadCaption(ScrXmlCaption, "FAS_tGLHead", strFld)
    End Function
End Class
