' Serves one maintenance screen for a task-parameter link record keyed by TaskID, BrId,
' TskBrLnk_FK and ExecTime, sitting between the screen's XML messages and the BL, DAL, draft and
' unauthorized-record components. Each public entry point parses the incoming XML into the shared
' ColnEntVar collections and the dsOM DataSet, reads user, menu, branch and operation tag from the
' entity values, opens a connection keyed by user+menu+datetime, and dispatches on the operation
' tag to private helpers that reuse those class-level fields. Every confirmed save writes the
' record; when approval is required the record is written as not approved and the full screen XML
' is also parked in the unauthorized store until FnApprove or FnReject settles it, while drafts
' are kept in a separate store. Methods return a string array whose slot 0 is "-1" for success and
' "0" (or a raw component code) otherwise, with slot 1 carrying the reply XML and any appended
' messages.
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports System.Xml
''' <summary>
''' Per-request state lives in instance fields: the public entry points set user, menu, operation
''' tag, connection key and record key, and the private helpers read those fields rather than taking
''' them as arguments, so a helper only works after an entry point has filled them for the same
''' request.
''' </summary>
Public Class OM_BrTaskPrmLink
    '-----------------OM Level Components---------
    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' Reads and writes named entity values (evUsrId, evOprtnTag, evRecModifiedStatus and so on)
    ''' inside ColnEntVar.
    ''' </summary>
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objBL As New BL_BrTaskPrmLink
    Dim objDAL As New DAL_BrTaskPrmLink
    ''' <summary>
    ''' Connections and transactions are addressed by the strUnqID string, so every create, begin,
    ''' commit, rollback and close in this class must pass the same key that the entry point
    ''' computed.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Pending-approval store; lookups, inserts, updates, approvals, rejections and deletions are
    ''' addressed by menu id, the pipe-joined strScrMVal key and the operator branch, while
    ''' FnGETUnAuth takes a single key id.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store; FnGetDraft, FnUpdateDraft and FnDeleteDraft address a draft by the HDU_PK_ID
    ''' value, and FnInsertDraft creates one from menu id and strScrMVal.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    '----------------------------------------------


    '------------- Form level declaration-------------
    Dim dsOM As DataSet
    ''' <summary>
    ''' Filled by every FuncGetXMLString call and written back by FuncSetXMLString, so any entity
    ''' value changed here (record status, modified-by) travels in the reply XML.
    ''' </summary>
    Dim ColnEntVar() As Collection

    ''' <summary>
    ''' Language passed to every FNReadResource lookup that turns a message code into text.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg is only ever assigned "Y", and the Catch blocks roll back only when it holds that
    ''' value; strScrMVal is the pipe-joined record key used to address unauthorized records.
    ''' </summary>
    Dim strTxnFlg, strKeyID, strScrMVal As String

    Private strConn, StrErrMsg As String
    ''' <summary>
    ''' strUnqID is the connection key built as user id, then menu id, then the evDateTime value;
    ''' for example "u01", "m10" and "t99" give "u01m10t99".
    ''' </summary>
    Dim XMLSchema, strScrID, strUsrID, strOPRTN, strMnuID, strLogDt, strUnqID, strLogDtTime, strTName, strBrId As String
    Dim dsHeadCode As New DataSet
    Dim drTopLwl() As DataRow
    Dim drAllHdCd() As DataRow
    Dim drLeafChild() As DataRow
    Dim strXML, XMLCaption As String
    Dim xmlDoc As New XmlDocument

    '-----Vars----
    Dim strTaskID, strExecTime, strBrchId As String
    ''' <summary>
    ''' A blank TskBrLnk_FK in the screen row is treated as 1 throughout the class.
    ''' </summary>
    Dim intTskBrLnkId As Integer
    ''' <summary>
    ''' strOprBrID comes from the entity value "evBrID" and is passed as the operator branch to the
    ''' unauthorized store and status calls; strDispFld is reset to "" before every use.
    ''' </summary>
    Dim strOprBrID, strDispFld As String

    '-----Retrieval param list
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwarded to objBL before each fetch or save so key validation uses the same caption XML as
    ''' this class.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    Private _ParentMnuId As String
    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize makes sure a pending record also exists under this parent
    ''' menu, creating it from ParentXML, before it inserts the record for this screen's own menu.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Handles the read-type operation tags: dispatches to FnView, then on success reloads the key
    ''' fields from the reply, fills description columns and, for anything but a new record, copies
    ''' stored status values into the entity collection before serializing the reply.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        ' strRes holds the FnView result; arrRecStat holds the record-status lookup, read only
        ' when it reports "-1".
        Dim strRes(2), arrRecStat(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr()

            ' Opened here and closed in the Finally below, so the helpers called in between share
            ' this one connection and must not close it themselves.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            strTName = "FAS_tTaskPrmLink"
            strTaskID = dsOM.Tables(strTName).Rows(0).Item("TaskID")
            strBrchId = dsOM.Tables(strTName).Rows(0).Item("BrId")
            ' A blank link id becomes 1, and "1" is written back into the row so the serialized
            ' reply carries the same value that intTskBrLnkId holds.
            If dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "" Then
                intTskBrLnkId = 1
                dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "1"
            Else
                intTskBrLnkId = dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK")
            End If
            strExecTime = dsOM.Tables(strTName).Rows(0).Item("ExecTime")
            ' Key format is TaskID|BrId|link id|ExecTime; for example task "T1", branch "001",
            ' blank link id and exec time "0900" give "T1|001|1|0900".
            strScrMVal = strTaskID & "|" & strBrchId & "|" & intTskBrLnkId & "|" & strExecTime
            strDispFld = ""
            ' Tags outside this list leave strRes with empty slots, so the success test below is
            ' false and the caller gets back an array with no values.
            Select Case strOPRTN
                Case "N", "V", "M", "H", "G", "U"
                    strRes = FnView(XMLStr)
            End Select
            If strRes(0) = "-1" Then
                ' The helper may have rebuilt dsOM and the key fields, so its reply XML is parsed
                ' again and the keys are reread before FnAssignDescrFlds uses them.
                objXMLMsg.FuncGetXMLString(strRes(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTaskID = dsOM.Tables(strTName).Rows(0).Item("TaskID")
                strBrchId = dsOM.Tables(strTName).Rows(0).Item("BrId")
                If dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "" Then
                    intTskBrLnkId = 1
                    dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "1"
                Else
                    intTskBrLnkId = dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK")
                End If
                strExecTime = dsOM.Tables(strTName).Rows(0).Item("ExecTime")
                ' Runs after the keys are refreshed because the description lookup reads
                ' strTaskID, strBrchId, intTskBrLnkId and strExecTime from the fields.
                FnAssignDescrFlds()
                ' A new record ("N") has nothing stored yet, so its status lookup is skipped.
                If strOPRTN <> "N" Then
                    Dim DsRecStat As New DataSet
                    arrRecStat = objDAL.FnFetchRecStat(strUnqID, strTaskID, strBrchId, intTskBrLnkId, strExecTime)
                    If arrRecStat(0) = "-1" Then
                        DsRecStat = objTTDepr.FnXMLToDS(arrRecStat(1))
                        ' The first row of the status result supplies SendToEdit, LstModBy and
                        ' LstModDt, which are copied into the entity values shown on the screen.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If

                strRes(0) = "-1"
                ' Serialized after the description and status changes so the reply includes them.
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRes
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles the save-type operation tags; AllowOverride is passed unchanged down to the DAL
    ''' insert or update.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strRes(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr()

            objTxn.FuncCreateConnection(strUnqID, strConn)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            strTName = "FAS_tTaskPrmLink"
            strTaskID = dsOM.Tables(strTName).Rows(0).Item("TaskID")
            strBrchId = dsOM.Tables(strTName).Rows(0).Item("BrId")
            If dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "" Then
                intTskBrLnkId = 1
                dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "1"
            Else
                intTskBrLnkId = dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK")
            End If
            strExecTime = dsOM.Tables(strTName).Rows(0).Item("ExecTime")

            ' FnApprove uses this key as it stands, and FnReject rebuilds the same value from the
            ' same fields.
            strScrMVal = strTaskID & "|" & strBrchId & "|" & intTskBrLnkId & "|" & strExecTime
            strDispFld = ""

            ' NC, MC and GC save the record, A approves and R rejects a pending change, NF and GF
            ' store a draft; any other tag returns an array with no values.
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strRes = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strRes = FnSetDraft(XMLStr)
            End Select
            Return strRes

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String) As String()
        Try

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses the message and serializes it straight back with "-1", so the reply is the caller's
    ''' own state passed through FuncGetXMLString and FuncSetXMLString.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String) As String()
        Dim strCode(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strCode(0) = "-1"
            strCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strCode
        Catch
            Throw
        End Try
    End Function

    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Dim arrCode(2) As String
        Try
            ' A fresh DataSet keeps values left by an earlier request on this instance out of the
            ' new page.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The record's branch defaults to the user's evBrId, and TBLCONTROL receives the user
            ' note and the operator branch from evBrID.
            dsOM.Tables("FAS_tTaskPrmLink").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("Note") = "Should type #BUSNSDT# in Parameter Value field where ever Business date comes."
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            arrCode(0) = "-1"
            arrCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrCode
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a list as plain XML rather than a status array; the purpose string selects which
    ''' list objDALBSy returns.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim eleVal As New Collection
            Dim eleKey As New Collection
            Dim EntColl() As Collection
            ' Locals shadow the fields with the same names, so building this list does not disturb
            ' the per-request state used by the other methods.
            Dim StrScrId, strUsrID, strOPRTN, strMnuID, strLogDt, strUnqID, strBrId, strLogDtTime As String
            Dim dsOM As New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, EntColl, dsOM, StrErrMsg, XMLSchema)
            StrScrId = objBSyGen.FnRtnEntColValue(EntColl, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(EntColl, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(EntColl, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(EntColl, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(EntColl, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(EntColl, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(EntColl, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDtTime
            Select Case purpose
                Case "FREQ"
            End Select
            ' eleKey and eleVal are passed as the empty collections created above.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, eleKey, eleVal)

            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes read operations: V, M and N need the key fields to pass validation before the record
    ''' is fetched, while G, U and H fetch by a stored key id through FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strRes(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M", "N"
                    ' Only a "-1" result from key validation lets the fetch run; otherwise the
                    ' validation result is returned as it stands.
                    strRes = objBL.FnKeyFiledValdtion(XMLStr)
                    If strRes(0) = "-1" Then
                        strRes = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    strRes = FnFetchHDU(XMLStr)
            End Select
            Return strRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Any key-validation result other than "0" lets the save go ahead, then the tag picks insert
    ''' or update (NC, MC, GC), approval (A) or rejection (R).
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRes(2) As String
            strRes = objBL.FnKeyFiledValdtion(XMLStr)
            If strRes(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    strRes = FnSetTaskPrmLink(XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    strRes = FnApprove(XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    strRes = FnReject(XMLStr, AllowOverride)
                End If
            End If
            Return strRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches the stored record by its four key parts and rebuilds dsOM as a DETAIL DataSet whose
    ''' TBLCONTROL row carries the detail rows; for M with no stored row it falls back to a pending
    ''' unauthorized copy.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim arrRes(2), strChkRes(2) As String
        Dim dsTaskPrmLink, dsTBLCONTROL, dsTBLCONTROLDEF, DsFAS_tTaskPrmEntity As New DataTable
        Dim DsITEMDET As New DataSet
        Dim DAL As New DAL_BrTaskPrmLink
        Try
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' A repeatable-read transaction is begun here but is neither committed nor rolled back
            ' in this method.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepRead)
            strTxnFlg = "Y"

            ' A DataTable can belong to only one DataSet, so copies are taken here to be added to
            ' the rebuilt dsOM after the old one is discarded.
            dsTaskPrmLink = dsOM.Tables(strTName).Copy
            dsTBLCONTROL = dsOM.Tables("TBLCONTROL").Copy
            dsTBLCONTROLDEF = dsOM.Tables("TBLCONTROLDEF").Copy
            DsFAS_tTaskPrmEntity = dsOM.Tables("FAS_tTaskPrmEntity").Copy

            strTaskID = dsOM.Tables(strTName).Rows(0).Item("TaskID")
            ' This overwrites the class-level strBrId, which held evBrId, with the record's own
            ' branch for the rest of the request.
            strBrId = dsOM.Tables(strTName).Rows(0).Item("BrId")
            If dsOM.Tables("FAS_tTaskPrmLink").Rows(0).Item("TskBrLnk_FK") = "" Then
                intTskBrLnkId = 1
            Else
                intTskBrLnkId = dsOM.Tables("FAS_tTaskPrmLink").Rows(0).Item("TskBrLnk_FK")
            End If
            strExecTime = dsOM.Tables(strTName).Rows(0).Item("ExecTime")
            strScrMVal = strTaskID & "|" & strBrId & "|" & intTskBrLnkId & "|" & strExecTime
            arrRes = DAL.FnTaskPrmLink_Sel(strUnqID, strOPRTN, strMnuID, strBrId, strTaskID, intTskBrLnkId, strExecTime)
            If arrRes(0) = "-1" Then
                DsITEMDET = objTTDepr.FnXMLToDS(arrRes(1))
                DsITEMDET.Tables(0).TableName = "ITEMDET"
                dsOM = New DataSet
                dsOM.Tables.Add(dsTaskPrmLink)
                dsOM.Tables.Add(dsTBLCONTROL)
                dsOM.Tables.Add(DsFAS_tTaskPrmEntity)
                dsOM.Tables.Add(dsTBLCONTROLDEF)
                dsOM.DataSetName = "DETAIL"
                ' The detail rows go into TBLCONTROL's first column in attribute format;
                ' FnSetTaskPrmLink, FnApprove and FnReject later read this same cell back as
                ' strDetlsPrnt.
                dsOM.Tables("TBLCONTROL").Rows(0).Item(0) = objTTDepr.FnXMLInAttrFrmt(DsITEMDET)
                dsOM.Tables("TBLCONTROL").Rows(0).Item("Note") = "Should type #BUSNSDT# in Parameter Value field where ever Business date comes"
                If strOPRTN <> "N" Then
                    ' Status entities are added for every tag except N, using "Y" and "N" as the
                    ' last two arguments, where FnChkRtnDS passes "N" and "N".
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                End If
                arrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strOPRTN = "M" And arrRes(0) = "0" Then
                strScrMVal = strTaskID & "|" & strBrId & "|" & intTskBrLnkId & "|" & strExecTime
                arrRes = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrRes(0) = "-1" Then
                    arrRes = FnChkRtnDS(objTTDepr.FnXMLToDS(arrRes(1)), XMLstr)
                End If
            End If
            strChkRes = arrRes
            ' Result mapping: "-1" passes through, "6" becomes "0" with message P009, and any
            ' other result becomes "0" with P019 for a view or V017 for other tags.
            If arrRes(0) = "-1" Then
                arrRes(0) = "-1"
                arrRes(1) = strChkRes(1)
            ElseIf arrRes(0) = "6" Then
                arrRes(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                arrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                arrRes(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                arrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches by the key id in TBLCONTROLDEF.HDU_PK_ID: G reads a draft, U reads a pending
    ''' unauthorized record, and H selects the stored record by that key alone.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim arrRes(2) As String
        Dim DsTemp As DataSet
        Dim dsTaskPrmLink, dsTBLCONTROL, dsTBLCONTROLDEF, DsFAS_tTaskPrmEntity As New DataTable
        Dim DAL As New DAL_BrTaskPrmLink

        Try
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            ' Without a key the request fails; the echo of XMLstr set here is replaced below by
            ' the serialized dsOM with E002 appended, since "0" is not "-1".
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    arrRes = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If arrRes(0) = "-1" Then
                        arrRes = FnChkRtnDS(objTTDepr.FnXMLToDS(arrRes(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    arrRes = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If arrRes(0) = "-1" Then
                        arrRes = FnChkRtnDS(objTTDepr.FnXMLToDS(arrRes(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    dsTaskPrmLink = dsOM.Tables(strTName).Copy
                    dsTBLCONTROL = dsOM.Tables("TBLCONTROL").Copy
                    dsTBLCONTROLDEF = dsOM.Tables("TBLCONTROLDEF").Copy
                    DsFAS_tTaskPrmEntity = dsOM.Tables("FAS_tTaskPrmEntity").Copy
                    ' For H the branch, task, link id and exec time are passed blank or zero so
                    ' that the key id alone selects the row.
                    arrRes = DAL.FnTaskPrmLink_Sel(strUnqID, strOPRTN, strMnuID, "", "", 0, "", strKeyID)
                    If arrRes(0) = "-1" Then
                        DsTemp = objTTDepr.FnXMLToDS(arrRes(1))
                        DsTemp.Tables(0).TableName = "ITEMDET"
                        dsOM = New DataSet
                        dsOM.Tables.Add(dsTaskPrmLink)
                        dsOM.Tables.Add(dsTBLCONTROL)
                        dsOM.Tables.Add(DsFAS_tTaskPrmEntity)
                        dsOM.Tables.Add(dsTBLCONTROLDEF)

                        dsOM.DataSetName = "DETAIL"
                        dsOM.Tables("TBLCONTROL").Rows(0).Item(0) = objTTDepr.FnXMLInAttrFrmt(DsTemp)
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("Note") = "Should type #BUSNSDT# in Parameter Value field where ever Business date comes"
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        arrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            Else
                arrRes(0) = "0"
                arrRes(1) = XMLstr
            End If

            ' G, H and U all report the same E002 message on failure.
            If arrRes(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                End If
                arrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen's record inside one transaction: NC and GC insert, MC updates, and when
    ''' approval is required the full screen XML is also written to the unauthorized store; all
    ''' steps commit together or roll back together.
    ''' </summary>
    Private Function FnSetTaskPrmLink(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strReturn(2), arrchk(2), strRes(2) As String
        Dim dsTmp As New DataSet
        Dim DsFAS_tTaskPrmLink As New DataSet
        Dim strDetlsPrnt As String

        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            If dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "" Then
                intTskBrLnkId = 1
                dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "1"
            Else
                intTskBrLnkId = dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK")
            End If
            '------setting Disp fld value to nothing
            strDispFld = ""
            ' For GC this key identifies the draft that is deleted once the insert succeeds.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The copy keeps the record table and drops the three control tables, so FnAssignToDS
            ' adds its stamp columns to whatever table is first in what remains.
            dsTmp = dsOM.Copy
            ' TBLCONTROL's first cell holds the detail XML placed there by the fetch, and it is
            ' passed separately to the DAL.
            strDetlsPrnt = dsOM.Tables("TBLCONTROL").Rows(0).Item(0)
            dsTmp.Tables.Remove("TBLCONTROLDEF")
            dsTmp.Tables.Remove("TBLCONTROL")
            dsTmp.Tables.Remove("FAS_tTaskPrmEntity")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                arrchk = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' FnChkApprv returning "0" means no approval is needed, so the row is stamped as
                ' approved automatically; any other result stamps it as not approved and sent to
                ' edit.
                If arrchk(0) = "0" Then
                    '---------- insert if approval not needed
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsTmp, "APPROVE", "Y")
                    FnAssignToDS(dsTmp, "REJECT", "N")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N")
                Else
                    ' Empty values are skipped by FnAssignToDS, so these columns are added but
                    ' left DBNull in every row.
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTmp, "APPROVE", "N")
                    FnAssignToDS(dsTmp, "REJECT", "")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTmp, "CRTDBY", strUsrID)
                FnAssignToDS(dsTmp, "CRTDDT", strLogDt)
                ' The transaction starts only after the stamp columns are added, so any exception
                ' before this point has nothing to roll back.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepRead)
                strTxnFlg = "Y"
                strReturn = objDAL.FnTaskPrmLink_Ins(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmp, StrErrMsg), strDetlsPrnt, AllowOverride)

                ' StrErrMsg takes the DAL's slot 1 whether the insert succeeded or failed.
                StrErrMsg = strReturn(1)
                If strOPRTN = "GC" And strReturn(0) = "-1" Then
                    ' A draft confirmed as a record is removed from the draft store; if that
                    ' delete fails, P027 is appended and its "0" result rolls the insert back
                    ' below.
                    strReturn = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If strReturn(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        ' On a successful delete, slot 1 is restored to the accumulated message
                        ' instead of the draft call's own output.
                        strReturn(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(dsTmp, "LSTMODDT", strLogDt)
                FnAssignToDS(dsTmp, "LSTMODBY", strUsrID)
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepRead)
                strTxnFlg = "Y"
                strReturn = objDAL.FnTaskPrmLink_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmp, StrErrMsg), strDetlsPrnt, AllowOverride)
                StrErrMsg = strReturn(1)
            End If

            If strReturn(0) = "-1" Then
                StrErrMsg = strReturn(1)
            End If

            If strReturn(0) = "-1" Then
                ' The second approval check decides whether a pending copy is needed; for example,
                ' an NC save that requires approval inserts the row with APPROVE "N" and also
                ' stores the screen here, committing only if both succeed.
                strReturn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strReturn(0) = "-1" Then
                    ' The whole dsOM, control tables included, is stored so that FnApprove can
                    ' later rebuild the full screen and its detail XML from it.
                    strReturn = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If strReturn(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    ' When no approval is needed, the unauthorized step is skipped and the save is
                    ' treated as successful.
                    strReturn(0) = "-1"
                End If
            End If

            If strReturn(0) = "-1" Then
                ' This single commit covers the insert or update, the draft delete and the
                ' unauthorized write together.
                objTxn.FuncCommitTransaction(strUnqID)
                strRes(0) = "-1"
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRes(0) = "0"
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strRes
        Catch
            ' Exceptions roll back only when strTxnFlg is "Y".
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Unwraps a stored record whose first table's first cell holds the XML of a whole screen
    ''' DataSet, replaces dsOM with it and keeps the key id from the current request.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim strCheckXML As String
            Dim strKeyID As String
            Dim StrRes(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Read from the current request before dsOM is replaced, then written into the loaded
            ' copy so the reply still points at the same draft or pending record.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' When DS has no tables, neither slot of StrRes is set, so callers that test for "-1"
            ' take their failure path.
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strCheckXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strCheckXML)
                End If
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        dsOM = New DataSet
                        dsOM = DS.Copy
                        dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                        StrRes(0) = "-1"
                        ' The status entity is added for M, U and H as held in the class field
                        ' strOPRTN.
                        If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                        End If
                        StrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        StrRes(0) = "0"
                        StrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Else
                    StrRes(0) = "0"
                    StrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return StrRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to the first table of DSet and fills it in every row; adding a name
    ''' that already exists throws, so each column name can be assigned only once per DataSet, and
    ''' an empty value leaves the column DBNull.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For IntCnt As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(IntCnt).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the pending-approval copy; results are normalized so that "-1" means stored and "0"
    ''' means failure, except the MC update branch, whose result is returned as the store gives it.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim strRetValue(2), arrRes(2) As String
        Try
            With objUnAuth
                .FuncInitComp()

                If Oprtn = "MC" Then
                    ' For MC an existing pending record under the same key is updated with ModBy
                    ' and ModDt instead of being inserted a second time.
                    arrRes = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If arrRes(0) = "0" Then
                        ' With a parent menu set, a parent pending record built from ParentXML is
                        ' inserted first when none exists, and this screen's record is inserted
                        ' only after that succeeds; if the parent already exists, only this
                        ' screen's record is inserted.
                        If _ParentMnuId <> "" Then
                            arrRes = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If arrRes(0) = "0" Then
                                arrRes = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                If arrRes(0) = "-1" Then
                                    arrRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If arrRes(0) <> "-1" Then
                                        arrRes(0) = "0"
                                    End If
                                Else
                                    arrRes(0) = "0"
                                End If
                            Else
                                arrRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If arrRes(0) <> "-1" Then
                                    arrRes(0) = "0"
                                End If
                            End If
                        Else
                            arrRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If arrRes(0) <> "-1" Then
                                arrRes(0) = "0"
                            End If
                        End If
                    Else
                        arrRes = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Tags other than MC always insert, applying the same parent-menu rule as
                    ' above.
                    If _ParentMnuId <> "" Then
                        arrRes = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If arrRes(0) = "0" Then
                            arrRes = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If arrRes(0) = "-1" Then
                                arrRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If arrRes(0) <> "-1" Then
                                    arrRes(0) = "0"
                                End If
                            Else
                                arrRes(0) = "0"
                            End If
                        Else
                            arrRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If arrRes(0) <> "-1" Then
                                arrRes(0) = "0"
                            End If
                        End If
                    Else
                        arrRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If arrRes(0) <> "-1" Then
                            arrRes(0) = "0"
                        End If
                    End If
                End If
            End With

            Return arrRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen as a draft: a blank HDU_PK_ID inserts a new draft, otherwise the existing
    ''' draft with that key is overwritten, and the result commits with P005 or rolls back with
    ''' P026.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strRes(2), strKeyID As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim strXML As String = objTTDepr.FnDSToXML(dsOM)

            ' The draft key order is BrID|TaskID|TskBrLnk_FK|ExecTime, with branch first unlike
            ' strScrMVal elsewhere; for example branch "001", task "T1", link "1" and time "0900"
            ' give "001|T1|1|0900".
            strScrMVal = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTName).Rows(0).Item("TaskID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTName).Rows(0).Item("ExecTime")
            strDispFld = ""

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepRead)
            strTxnFlg = "Y"
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strKeyID = "" Then
                    strRes = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXML, strUsrID, strLogDt)
                Else
                    strRes = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strXML, strUsrID, strLogDt)
                End If
            End With
            If strRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRes
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Approves a pending change: the unauthorized store returns the stored screen, the record
    ''' table is updated from it, the pending entry is deleted, and the outcome code chooses both
    ''' the message and whether to commit.
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strRes(2), arrRes(2), StrErrCode As String
        Dim dsFAS_tTaskPrmLink As New DataSet
        Dim dsParam, dsTemp, dsFAS_tTaskPrmLinkDtls As New DataSet
        Dim strDetlsPrnt As String
        Dim i As Integer
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            If dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "" Then
                intTskBrLnkId = 1
                dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK") = "1"
            Else
                intTskBrLnkId = dsOM.Tables(strTName).Rows(0).Item("TskBrLnk_FK")
            End If

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepRead)
            strTxnFlg = "Y"
            With objUnAuth
                ' Result codes: "1" returns the pending data; "2" is reported as P014 and
                ' committed as success; "3", "4" and "5" map to P007, V040 and P008 and are rolled
                ' back.
                arrRes = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)

                If arrRes(0) = "1" Then
                    dsParam = objTTDepr.FnXMLToDS(arrRes(1))
                    ' Column 0 of the returned row holds the stored screen XML; dsOM is replaced
                    ' with it so the reply shows the record as it was saved for approval.
                    dsFAS_tTaskPrmLink = objTTDepr.FnXMLToDS(dsParam.Tables(0).Rows(0).Item(0))
                    dsOM = dsFAS_tTaskPrmLink.Copy
                    '---------------Assigning values to Data Set
                    dsFAS_tTaskPrmLinkDtls = dsFAS_tTaskPrmLink.Copy
                    strDetlsPrnt = dsFAS_tTaskPrmLink.Tables("TBLCONTROL").Rows(0).Item(0)
                    dsFAS_tTaskPrmLinkDtls.Tables.Remove("TBLCONTROLDEF")
                    dsFAS_tTaskPrmLinkDtls.Tables.Remove("TBLCONTROL")
                    dsFAS_tTaskPrmLinkDtls.Tables.Remove("FAS_tTaskPrmEntity")
                    ' Columns from 1 onward are added as extra columns on the record table; column
                    ' 0 is skipped because it is the snapshot itself.
                    For i = 1 To dsParam.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsFAS_tTaskPrmLinkDtls, dsParam.Tables(0).Columns(i).ToString, dsParam.Tables(0).Rows(0).Item(i))
                    Next
                    arrRes = objDAL.FnTaskPrmLink_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsFAS_tTaskPrmLinkDtls, StrErrMsg), strDetlsPrnt, AllowOverride)
                    StrErrMsg = arrRes(1)
                    'if the Updatation status is -1..Deleting the record from un-authorized table
                    If arrRes(0) = "-1" Then
                        ' The pending entry is deleted only after the update succeeds, and under
                        ' the same key, so a failure at either step leaves code E002 and a
                        ' rollback.
                        arrRes = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If arrRes(0) = "-1" Then
                            StrErrCode = "P003"
                        Else
                            StrErrCode = "E002"
                        End If
                    Else
                        StrErrCode = "E002"
                    End If
                ElseIf arrRes(0) = "2" Then
                    StrErrCode = "P014"
                    arrRes(0) = "-1"
                ElseIf arrRes(0) = "3" Then
                    StrErrCode = "P007"
                ElseIf arrRes(0) = "4" Then
                    StrErrCode = "V040"
                ElseIf arrRes(0) = "5" Then
                    StrErrCode = "P008"
                End If
            End With

            ' A message is appended for every outcome handled above, success or failure, before
            ' the commit or rollback decision.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrErrCode, "PROCESS", objTTDepr.FNReadResource(StrErrCode, strLang, "MSG"), "")
            If arrRes(0) = "-1" Then
                strRes(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                strRes(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects a pending change: the unauthorized store is told first, then the record table is
    ''' updated from the current screen, and P004 with a commit or E002 with a rollback follows.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strRes(2), strDetlsPrnt As String
        Dim ds As New DataSet
        Try

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Rebuilt from the fields set by FnSetToDB, so it matches the key used when the
            ' pending record was stored.
            strScrMVal = strTaskID & "|" & strBrchId & "|" & intTskBrLnkId & "|" & strExecTime
            strDetlsPrnt = dsOM.Tables("TBLCONTROL").Rows(0).Item(0)
            ds = dsOM.Copy
            ds.Tables.Remove("TBLCONTROL")
            ds.Tables.Remove("FAS_tTaskPrmEntity")
            ds.Tables.Remove("TBLCONTROLDEF")
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepRead)
            strTxnFlg = "Y"
            strRes = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            ' Any rejection result other than "0" goes on to the update, and the update's own
            ' result then decides between commit and rollback.
            If strRes(0) <> "0" Then
                strRes = objDAL.FnTaskPrmLink_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg), strDetlsPrnt, AllowOverride)
                StrErrMsg = strRes(1)
            End If
            If strRes(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRes
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up the branch name and task purpose for the current key fields and writes them into
    ''' the DBrID and DTaskID columns of the record row; when the lookup does not return "-1", the
    ''' columns are left unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim arrRes() As String
            Dim dsDescrFld As New DataSet
            arrRes = objDAL.FnGetDescFld(strUnqID, strTaskID, strBrchId, intTskBrLnkId, strExecTime)
            If arrRes(0) = "-1" Then
                dsDescrFld = objTTDepr.FnXMLToDS(arrRes(1))
                dsOM.Tables(strTName).Rows(0).Item("DBrID") = dsDescrFld.Tables(0).Rows(0).Item("BrName")
                dsOM.Tables(strTName).Rows(0).Item("DTaskID") = dsDescrFld.Tables(0).Rows(0).Item("Purpose")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
