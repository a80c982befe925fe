' Marks a branch ready for end-of-day once a set of pending-work checks all come back clear. Each
' public entry point parses the incoming XML through objXMLMsg into the shared ColnEntVar
' collection and dsOM dataset. Most entry points answer with a three-slot string array: slot 0
' holds a status such as "-1", and slot 1 holds the XML rebuilt from that shared state. FnInitPage
' seeds the TBLCONTROL row and FnRtnListItem serves lookup lists. FnSetToDB does the real work: it
' opens a connection keyed by strUnqID, validates key fields, then goes through FnConfirm to
' FnExecTasks. FnExecTasks reads the branch, frequency and business date that FnSetToDB stored in
' fields, so it depends on that call order and on the connection still being open.
Imports WELNONO.FAS.BL
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports System.Xml

Public Class OM_ReadyForEOD
    Private objBSyGen As New clsWELNONOGEN
    Private objDALBSy As New clsWELNONO
    ''' <summary>
    ''' Business-layer object used here only for key-field validation; FnSetToDB hands it this
    ''' screen's caption and schema before each call.
    ''' </summary>
    Private objBL As New WELNONO.FAS.BL.BL_ReadyForEOD
    ''' <summary>
    ''' Data layer behind every readiness check in FnExecTasks and behind the final EOD status
    ''' update.
    ''' </summary>
    Private objDAL As New WELNONO.FAS.DAL.DAL_ReadyForEOD

    ''' <summary>
    ''' Connection manager keyed by strUnqID. FnSetToDB opens the connection and closes it in its
    ''' Finally block, and every DAL call passes the same key.
    ''' </summary>
    Private objTxn As New DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objBConfg As New CBS_Config
    Private objSeqGen As New clsDAL_SeqCreator
    Private objUnAuth As New TTUnAuthorized
    Private objTTDepr As New StrManip
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Parsed request state shared across calls. FuncGetXMLString fills ColnEntVar with entity
    ''' values such as evUsrId and dsOM with screen tables such as TBLCONTROL. FuncSetXMLString
    ''' serialises both back into the reply.
    ''' </summary>
    Private dsOM As DataSet
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Culture passed to every resource lookup, so all messages are read from the en-US set.
    ''' </summary>
    Private strLang As String = "en-US"
    Private strTxnFlg As String
    Private strKeyID As String
    Private strScrMVal As String
    Private strConn As String
    ''' <summary>
    ''' Accumulated message text. FuncAppendMessage returns the extended text each time, and the
    ''' result is written into the reply XML.
    ''' </summary>
    Private StrErrMsg As String
    Private XMLSchema As String
    Private XMLCaption As String
    Private strBrId As String
    Private strBrDt As String
    Private strFreq As String
    Private strBusnsDt As String

    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strLogDt As String
    Private strUnqID As String
    Private strXML As String
    Private strLogDtTime As String
    Private xmlDoc As New XmlDocument

    ''' <summary>
    ''' Schema handed to every FuncGetXMLString call and passed on to objBL. It needs to be set
    ''' before any entry point runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Fetch entry point with no database access. For operation tags N, V, M, H, G and U it echoes
    ''' the parsed request back as XML with "-1" in slot 0. Any other tag returns the array with
    ''' every slot left Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim ResultPrmtr(2) As String
            Dim ReturnPrmtr(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Select Case strOPRTN

                Case "N"
                    ReturnPrmtr(0) = "-1"
                    ReturnPrmtr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Case "V", "M", "H", "G", "U"
                    ReturnPrmtr(0) = "-1"
                    ReturnPrmtr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End Select
            FnFetchFrmDB = ReturnPrmtr

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Save entry point and the only path into the EOD checks. For tag E it runs key-field
    ''' validation, and only a "-1" result from objBL continues to FnConfirm. For any other tag it
    ''' returns an empty three-slot array after opening and closing the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ResultPrmtr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Connection key built by concatenation, e.g. "U01" & "M10" & "093015" gives
            ' "U01M10093015"; FnExecTasks reuses it for every DAL call.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' TBLCONTROL must hold at least one row with BrId, Freq and BusnsDt. These values feed
            ' every check in FnExecTasks and the status update.
            strBrId = dsOM.Tables("TBLCONTROL").Rows(0).Item("BrId")
            strFreq = dsOM.Tables("TBLCONTROL").Rows(0).Item("Freq")
            strBusnsDt = dsOM.Tables("TBLCONTROL").Rows(0).Item("BusnsDt")
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            Select Case strOPRTN
                Case "E"
                    ResultPrmtr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If ResultPrmtr(0) = "-1" Then
                        ResultPrmtr = FnConfirm(XMLStr, AllowOverride)
                    End If
            End Select
            Return ResultPrmtr
        Catch ex As Exception
            Throw
        Finally
            ' Runs on both success and error, so the connection opened above is released even when
            ' validation or a check throws.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Ctrl and EventName do not select any behaviour. The request is parsed and returned as XML
    ''' with "-1" in slot 0.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ResultPrmtr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ResultPrmtr(0) = "-1"
            ResultPrmtr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ResultPrmtr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates a fresh dsOM before parsing so tables from an earlier call cannot carry over. It
    ''' then fills BrId and OprBrID from the same evBrId value and BusnsDt from evBusnsDt, so the
    ''' screen opens on the branch and business date carried in the request.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ResultPrmtr(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ResultPrmtr(0) = "-1"
            ResultPrmtr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ResultPrmtr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a lookup list as XML for the given purpose. The key and display collections go to
    ''' the shared data layer empty. dsOM is replaced by the data layer's result, so the parsed
    ''' screen dataset is discarded after this call.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim hcollKeyFields As New Collection
            Dim hcollDispField As New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDtTime
            Select Case purpose
                Case "FREQ"
            End Select
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, hcollKeyFields, hcollDispField)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Slot 0 starts at "-1", which passes the following check. For tag E it therefore hands on to
    ''' FnExecTasks and returns that result; for other tags the array holds only the "-1".
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ResultPrmtr(2) As String
            ResultPrmtr(0) = "-1"
            If ResultPrmtr(0) <> "0" Then
                If strOPRTN = "E" Then
                    ResultPrmtr = FnExecTasks(XMLStr, AllowOverride)
                End If
            End If
            Return ResultPrmtr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Runs the EOD readiness checks for strBrId on strBusnsDt and appends one message for each
    ''' check that finds pending items. It flags the branch ready only when all counts are zero.
    ''' XMLStr is reparsed so dsOM and ColnEntVar reflect this request before the reply is built.
    ''' </summary>
    Private Function FnExecTasks(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ResultParms(2) As String
            Dim ResultPrmtr(2) As String
            Dim dsTrans As New DataSet
            Dim dsloanAcctDet As DataSet
            Dim dsChk As DataSet
            Dim intCnt, intloanAcctDet, intChk, intClg, intTxnMst, intPO, intChqBk, intRem, intIWO, intDEP, intSAM, intIBT, intFAM, intIWOWClr, intGLBal, intQDRCnt As Integer
            Dim Pass, stNegaBalAcc, strChkMsg As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' These checks, like the GL check below, return rows rather than counts. Their first
            ' table's row count becomes the check count, so an empty table counts as clear, but
            ' each dataset must contain at least one table.
            dsloanAcctDet = objDAL.FunChknegativaccts(strUnqID, strBrId, strBusnsDt)
            dsChk = objDAL.FunChkTxnStatus(strUnqID, strBrId, strBusnsDt)

            If dsloanAcctDet.Tables(0).Rows.Count > 0 Then
                intloanAcctDet = dsloanAcctDet.Tables(0).Rows.Count
            Else
                intloanAcctDet = 0
            End If
            If dsChk.Tables(0).Rows.Count > 0 Then
                intChk = dsChk.Tables(0).Rows.Count
            Else
                intChk = 0
            End If

            ' The remaining checks return counts directly. Any value above zero is reported and
            ' also blocks the status update below.
            intClg = objDAL.FunChkBrCashierStatus(strUnqID, strBrId, strBusnsDt)
            intTxnMst = objDAL.FunChkBrVaultStatus(strUnqID, strBrId, strBusnsDt)
            intPO = objDAL.Fn_SAM_sIDHEODValidation(strUnqID, strBrId, strBusnsDt)
            intChqBk = objDAL.Fn_SAM_sChlnPrntIDHEOD(strUnqID, strBrId, strBusnsDt)
            intRem = objDAL.Fn_SAM_sDEPAcctEODValidn(strUnqID, strBrId, strBusnsDt)
            intIWO = objDAL.Fn_SAM_sDEPDDCVRDValidn(strUnqID, strBrId, strBusnsDt)
            intDEP = objDAL.Fn_DEP_sDDCPostEODValdtn(strUnqID, strBrId, strBusnsDt)
            intSAM = objDAL.Fn_SAM_sChkSundriesAmt(strUnqID, strBrId, strBusnsDt)
            intIBT = objDAL.FunChkIBTTxnStatus(strUnqID, strBrId, strBusnsDt)
            intFAM = objDAL.FunChkFAMDEPStatus(strUnqID, strBrId, strBusnsDt)
            intIWOWClr = objDAL.FunChkIWOWCLRStatus(strUnqID, strBrId, strBusnsDt)
            dsTrans = objDAL.FunREM_sChkGLBalPayOrderFD(strUnqID, strBrId, strBusnsDt)

            If dsTrans.Tables(0).Rows.Count > 0 Then
                intGLBal = dsTrans.Tables(0).Rows.Count
            Else
                intGLBal = 0
            End If

            ' Negative-balance accounts go under P033 as a PROCESS message with the count in the
            ' text; e.g. 3 rows give "Negative balance Account Count is:3". They still block the
            ' update like the VALIDATION checks.
            If intloanAcctDet > 0 Then
                stNegaBalAcc = "Negative balance Account Count is:" & intloanAcctDet.ToString
                Pass = objXMLMsg.FnAssgnMsgParam(stNegaBalAcc, objTTDepr.FNReadResource("P033", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P033", "PROCESS", stNegaBalAcc, "")
            End If
            ' The V148 text takes the count, then gets one appended entry per row with the group
            ' ID and operator name joined by a pipe, e.g. 2 rows add two entries.
            If intChk > 0 Then
                strChkMsg = objXMLMsg.FnAssgnMsgParam(intChk.ToString, objTTDepr.FNReadResource("V148", strLang, "MSG"))
                For intCnt = 0 To intChk - 1
                    strChkMsg = strChkMsg + "\n" + "Transcation ID is " + dsChk.Tables(0).Rows(intCnt).Item("Inst.GroupID") + "|" + dsChk.Tables(0).Rows(intCnt).Item("OprName")
                Next
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V148", "VALIDATION", strChkMsg, "")
            End If
            ' Count-based checks substitute their count into the resource text. Checks appended
            ' without FnAssgnMsgParam use the resource text unchanged.
            If intPO > 0 Then
                strChkMsg = objXMLMsg.FnAssgnMsgParam(intPO.ToString, objTTDepr.FNReadResource("V215", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V215", "VALIDATION", strChkMsg, "")
            End If
            If intChqBk > 0 Then
                strChkMsg = objXMLMsg.FnAssgnMsgParam(intChqBk.ToString, objTTDepr.FNReadResource("V234", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V234", "VALIDATION", strChkMsg, "")
            End If
            If intRem > 0 Then
                strChkMsg = objXMLMsg.FnAssgnMsgParam(intRem.ToString, objTTDepr.FNReadResource("V216", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V216", "VALIDATION", strChkMsg, "")
            End If
            If intIWO > 0 Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V219", "VALIDATION", objTTDepr.FNReadResource("V219", strLang, "MSG"), "")
            End If
            If intClg > 0 Then
                strChkMsg = objXMLMsg.FnAssgnMsgParam(intClg.ToString, objTTDepr.FNReadResource("V146", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V146", "VALIDATION", strChkMsg, "")
            End If
            If intTxnMst > 0 Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V147", "VALIDATION", objTTDepr.FNReadResource("V147", strLang, "MSG"), "")
            End If
            If intDEP > 0 Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V235", "VALIDATION", objTTDepr.FNReadResource("V235", strLang, "MSG"), "")
            End If
            If intSAM > 0 Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V244", "VALIDATION", objTTDepr.FNReadResource("V244", strLang, "MSG"), "")
            End If
            If intIBT > 0 Then
                strChkMsg = objXMLMsg.FnAssgnMsgParam(intIBT.ToString, objTTDepr.FNReadResource("V300", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V300", "VALIDATION", strChkMsg, "")
            End If
            If intFAM > 0 Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V403", "VALIDATION", objTTDepr.FNReadResource("V403", strLang, "MSG"), "")
            End If
            If intIWOWClr > 0 Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V569", "VALIDATION", objTTDepr.FNReadResource("V569", strLang, "MSG"), "")
            End If
            ' The V574 text gets a single space as its parameter, followed by one "GLHeadID --
            ' HeadName" entry per returned GL head.
            If intGLBal > 0 Then
                strChkMsg = objXMLMsg.FnAssgnMsgParam(" ", objTTDepr.FNReadResource("V574", strLang, "MSG"))
                For intCnt = 0 To intGLBal - 1
                    strChkMsg = strChkMsg + "\n" + dsTrans.Tables(0).Rows(intCnt).Item("GLHeadID") + " -- " + dsTrans.Tables(0).Rows(intCnt).Item("HeadName")
                Next
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V574", "VALIDATION", strChkMsg, "")
            End If
            ' All fourteen counts must be zero to proceed. For example, one pending cashier
            ' (intClg = 1) skips the update even though its V146 message is already queued.
            If intChk = 0 And intClg = 0 And intTxnMst = 0 And intPO = 0 And intRem = 0 And intIWO = 0 And intDEP = 0 And intSAM = 0 And intChqBk = 0 And intIBT = 0 And intFAM = 0 And intIWOWClr = 0 And intloanAcctDet = 0 And intGLBal = 0 Then
                If intQDRCnt > 0 Then
                    strChkMsg = objXMLMsg.FnAssgnMsgParam(intQDRCnt.ToString, objTTDepr.FNReadResource("P033", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P033", "PROCESS", strChkMsg, "")
                End If
                ' Marks the branch ready with flag "Y" for strFreq and records the user and log
                ' date. A "-1" result adds a P034 message naming the branch.
                ResultParms = objDAL.FunUpdateBrEODStatus(strUnqID, strBrId, strBusnsDt, strFreq, "Y", strUsrID, strLogDt)
                If ResultParms(0) = "-1" Then
                    strChkMsg = objXMLMsg.FnAssgnMsgParam(strBrId, objTTDepr.FNReadResource("P034", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P034", "PROCESS", strChkMsg, "")
                End If
            End If
            ' Slot 1 always carries the rebuilt XML with every queued message. Slot 0 is filled by
            ' this method only when the status update ran.
            ResultParms(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ResultParms
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
