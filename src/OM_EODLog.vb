' Serves a task-to-branch linking screen. It takes an XML message from the page, reads session
' values and the FAS_tTaskBrLink and TBLCONTROL tables, and returns an XML reply. Each public
' entry point hands the XML to objXMLMsg.FuncGetXMLString, works on the shared ColnEntVar
' collection and dsOM dataset, and builds the reply with FuncSetXMLString. Session fields such as
' strUnqID and strOPRTN are set only by FnFetchFrmDB and FnRtnListItem, yet FnSetToDB and the
' Finally blocks read them, so their values carry over between calls on one instance. Replies are
' string arrays whose first element is a status such as "-1" and whose second is the XML.
Imports System
Imports System.Xml
Imports System.Data
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW
Imports BL_FAS = WELNONO.FAS.BL
Imports DAL_FAS = WELNONO.FAS.DAL
Imports REPORTS = WELNONO.FAS.REPORTS
Imports DAL_RPT = WELNONO.FAS.REPORTS.DAL
Imports DAL_CM = WELNONO.DAL_WELNONO
Imports BL_CM = WELNONO.WELNONOGEN

Public Class OM_EODLog

    Dim objAdds As New DAL_Address
    Dim objBSyGen As New BL_CM.clsWELNONOGEN
    Dim objDALBSy As New DAL_CM.clsWELNONO
    Dim objBL As New BL_FAS.BL_TaskBrLink
    Dim objDAL As New DAL_FAS.DAL_TaskBrLink
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New TTDeveloper.StrManip
    Dim objDrafts As New TTDraft.DAL_Draft

    ''' <summary>
    ''' Dataset for the latest incoming XML. FnInitPage and FnRtnListItem replace it with a new
    ''' instance before parsing. The other entry points pass the instance already held.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Session values carried in the message, read by key through FnRtnEntColValue, for example
    ''' evUsrId or evBrId.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String = "en-US"
    Dim strTxnFlg As String
    Dim strKeyID As String
    Dim strScrMVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim strScrID, strLogDtTime, strUsrID, strOPRTN, strMnuID, strLogDt, strUnqID As String
    Dim strTName, strBrId As String
    Dim dsHeadCode As New DataSet
    Dim drTopLwl(), drAllHdCd(), drLeafChild() As DataRow
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New System.Xml.XmlDocument
    Dim strTaskID, strFreq As String

    ''' <summary>
    ''' Every entry point passes this schema to FuncGetXMLString, and FnFetchFrmDB copies it to
    ''' objBL, so it has to be set before any entry point runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = XMLSchema
        End Get

        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = XMLCaption
        End Get

        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property


    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            Dim strDsBrID, strLastExecTime As String
            Dim strXMLStr, strRtn(2) As String
            Dim strRet(2) As String
            'Get session vriables from xml
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Connection key made of user, menu and date-time joined in that order, so U1, M5 and
            ' T9 give U1M5T9. FuncCloseConnection in the Finally block must get the same key.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objBL.ScrXmlCaption = Me.XMLCaption
            objBL.ScrXmlSchema = Me.XMLSchema
            strTName = "FAS_tTaskBrLink"

            ' Only the first row of FAS_tTaskBrLink is read. An empty table makes Rows(0) throw,
            ' and the Catch rethrows after the Finally has closed the connection.
            strDsBrID = CStr(dsOM.Tables(strTName).Rows(0)("BrID"))
            strLastExecTime = CStr(dsOM.Tables(strTName).Rows(0)("ExecTime"))
            ' Branch and last execution time are joined with a pipe, so BR01 and T9 give BR01|T9.
            Me.strScrMVal = strDsBrID & "|" & strLastExecTime
            Select Case strOPRTN
                Case "N"
                Case "V"
                Case "M", "H", "G"
                Case "U"
            End Select

            FnFetchFrmDB = strRtn
        Catch

            Throw
        Finally
            ' Runs on success and on failure, so the connection opened under strUnqID is released
            ' either way.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim strXMLStr As String
            Dim strRet(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN

                Case "NC"
                Case "MC"
                Case "A"
                Case "GC"
                Case "R"
                Case "NF"
                Case "GF"
            End Select
            ' "-1" is the status this class returns alongside a rebuilt XML reply.
            strRet(0) = "-1"

            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnSetToDB = strRet

        Catch
            Throw
        Finally
            ' This method does not rebuild strUnqID, so it closes the connection under the key
            ' left by the last FnFetchFrmDB or FnRtnListItem call.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String) As String()
        Try

        Catch
            ' Rollback and close happen only when the transaction flag is "Y". Otherwise the error
            ' is just rethrown.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try
    End Function

    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String) As String()
        Try
            Dim strRet(2) As String, strXMLStr As String
            'Get session vriables from xml
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strRet(0) = "-1"
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = strRet
        Catch
            Throw
        End Try
    End Function

    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Try
            Dim strRet(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Seeds the first rows with the session branch and business date so the page opens
            ' with them filled. Both FAS_tTaskBrLink and TBLCONTROL need at least one row in the
            ' incoming XML, or Rows(0) throws.
            dsOM.Tables("FAS_tTaskBrLink").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strRet(0) = "-1"
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = strRet
        Catch
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim colParam As New Collection
            Dim Col1 As Collection
            Col1 = New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Key built from user, menu and date-time, as in FnFetchFrmDB, and passed to the list
            ' lookup.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            Select Case purpose
                Case "FREQ"

            End Select
            ' The lookup result replaces the parsed request in dsOM, and only that result is
            ' serialized back to the caller.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, Col1, colParam)

            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try
    End Function

End Class
