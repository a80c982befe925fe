Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

' Data access of the BO entry screen (OM_BOEntry): the voucher's, and with a new voucher the
' screen's SAM_tBOEntity row (opposite branch, instrument date), which goes with the voucher.
Public Class DAL_BOEntry
    Inherits DAL_MiscTrans
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip

    ' Stores the new voucher, then the screen's BO entity under the voucher's branch and number.
    Public Shadows Function FnInsertMiscTran(ByVal strUnqID As String, ByVal strHdrXml As String, ByVal strDetXml As String, ByVal StrErrMsg As String, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal XMLStr As String) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing
            Dim dsOM As DataSet = Nothing
            Dim arrRes() As String = MyBase.FnInsertMiscTran(strUnqID, strHdrXml, strDetXml, StrErrMsg, strMnuID, strOprtn, strLang, XMLStr)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, "", "")
            Dim drBO As DataRow = dsOM.Tables("SAM_tBOEntity").Rows(0)
            Dim drHdr As DataRow = objTTDepr.FnXMLToDS(strHdrXml).Tables(0).Rows(0)
            DAComCon.FuncExecuteNonQuery(strUnqID, "INSERT INTO ""SAM_tBOEntity"" VALUES (@p0, @p1, @p1, @p2, @p3, @p4)", drHdr("OprBrID"), drHdr("FASTxnID"), drBO("BusnDt"), drBO("OppBrId"), drBO("InstrDt"))
            Return arrRes
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
