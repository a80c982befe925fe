' Serves a miscellaneous-transaction screen. Each public entry point parses the screen XML into
' dsOM and the environment collection, copies values such as user, menu, operation tag, branch and
' business date into instance fields, opens a connection keyed by user, menu and timestamp, and
' then dispatches on the operation tag. Fetch tags load defaults, saved rows, drafts or records
' waiting for approval. Save tags validate and then build header, detail and ledger XML in
' FnSetMiscTran inside one serializable transaction, post ledger entries and queue unapproved
' records. Helpers pass data through shared fields rather than parameters, so the builders must
' run in a fixed order, and every reply is a string array whose first element is "-1" when the
' work is committed or accepted, with the re-serialized screen XML and messages in the second.
Imports System.IO
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL
Imports WELNONOFRW.FRW.TTXMLMessage

Partial Public Class OM_MiscTrans
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Business-rule object for key-field and record validation; every entry point copies
    ''' XMLCaption and XMLSchema into it before any validation call, so a validation started
    ''' elsewhere would run without them.
    ''' </summary>
    Dim objBL As New BL_MiscTrans
    Dim objDAL As DAL_MiscTrans = New DAL_MiscTrans
    ''' <summary>
    ''' Posts and deletes ledger entries; FnSetMiscTran sets its caption each time before it
    ''' inserts, and FnDeleteFrmDB deletes the entries of an approved record through it.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Holds connections and transactions by name; every create, begin, commit, rollback and close
    ''' in this class passes strUnqID, so that key must be built before the first database call of a
    ''' request.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence source used by FnSetAutoNum, FnGenID and FnSetID for group IDs, transaction IDs and
    ''' BRDID values.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Queue of records waiting for approval, keyed by menu ID and the pipe-joined strScrMVal; used
    ''' to fetch, insert, update, approve, reject and delete pending entries.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store keyed by HDU_PK_ID; FnSetDraft writes drafts, FnFetchHDU reads them and a GC
    ''' save deletes the draft it came from.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report
    ''' <summary>
    ''' Screen dataset parsed from the request; the code reads TBLCONTROL, TBLCONTROLDEF,
    ''' INT_tMiscTxnHdr and INT_tMiscTxnDet, always at row 0. FnChkRtnDS and FnRtnListItem replace
    ''' it outright, and every reply is produced by serializing it together with ColnEntVar.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Environment collections filled by each parse; values are read with FnRtnEntColValue and
    ''' changed with FnChngEntColValues, and the changes travel back to the screen in the reply XML.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Language for resource messages; Fnprint overwrites it from evUsrBrwLang, and the new value
    ''' stays in the field for later calls on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" right after a transaction is begun, and by the fetch helpers; catch blocks in
    ''' FnSetMiscTran and FnSetDraft roll back only when it is "Y". Nothing in this class sets it
    ''' back.
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF: the draft or pending-entry key. FnSetMiscTran uses it to
    ''' delete the source draft after a GC save.
    ''' </summary>
    Dim strKeyID As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim strMsgs As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strOptnTypeID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' Connection and transaction key built from user ID, menu ID and evDateTime by plain
    ''' concatenation, for example "u1" + "m2" + "t3" gives "u1m2t3".
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Name of the header table; every entry point sets it to INT_tMiscTxnHdr before any helper
    ''' reads dsOM.Tables(strTNameHdr).
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    ''' <summary>
    ''' Display text passed to draft and pending-entry calls; it is cleared before each of them.
    ''' </summary>
    Dim strDispFld As String
    Dim strCyId As String
    Dim DsFas As New DataSet
    Dim strXML As String
    Private XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Instrument group ID of the transaction being saved. FnBuildMiscTxnHdrDS sets it, a new
    ''' number for NC or GC and the existing FASTxnID otherwise, and the ledger builders and the
    ''' save path then use it as FASTxnID.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo found before new serials are handed out; FnBuildMiscTxnDetDS sets it
    ''' and FnBuildHdrDS starts from it.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Screen key "IBTNo|FASTxnID|BusnDt" that identifies the record in the draft and
    ''' pending-approval stores; for example IBTNo "0", FASTxnID "123" and BusnDt "BD" give
    ''' "0|123|BD".
    ''' </summary>
    Dim strScrMVal As String = ""
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse in this class and forwarded to objBL by each
    ''' entry point.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Caption forwarded to objBL by each entry point and to objILP before every ledger insert.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' When not empty, FnSetUnAuthorize makes sure a pending entry exists under this menu, carrying
    ''' ParentXML, before it queues the record under its own menu.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' XML stored with the parent-menu pending entry that FnSetUnAuthorize may create.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property


    ''' <summary>
    ''' Handles the fetch-type tags: "N" prepares a new record from the default GL head and any IBT
    ''' rows, while V, M, H, G and U go through FnView. On success the reply is parsed back into
    ''' dsOM and, for anything but a new record, the stored record status is copied into the
    ''' environment before the reply is rebuilt. The connection opened here is closed in Finally
    ''' whatever the outcome.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DS As DataSet
            Dim strBusnDt As String
            Dim strIBTNo As String
            Dim Arr(2) As String
            Dim ArrRes(2) As String
            Dim arrRecStat(2) As String
            Dim arrFAS(2) As String
            DS = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Each entry point repeats this block because the helpers read these fields, not the
            ' XML. strOprBrID comes from key evBrID and strBrId from evBrId; they are separate
            ' fields and go to different calls.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCyId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBT number becomes "0" so that the later "<> 0" tests and the pipe-joined
            ' key always see a value.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    ' A new record starts with FASTxnID "0"; the real group ID is assigned only
                    ' when it is saved.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"

                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' Looks up the default GL head for this menu; on success its TxnType, PrdID
                    ' and GlHeadID fill the first detail row of the screen.
                    ArrRes = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If ArrRes(0) = "-1" Then
                        DS = objTTDepr.FnXMLToDS(ArrRes(1))
                        DS.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = DS.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = DS.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = DS.Tables("ITEMDET").Rows(0)("GlHeadID")
                        Arr(0) = "-1"
                        Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        Arr(0) = "0"
                        Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With an IBT number, key fields are validated first; only if that passes are
                    ' the IBT rows loaded into the grid. If validation fails, its own result array
                    ' is what the method returns.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        Arr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If Arr(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            ArrRes = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            If ArrRes(0) = "-1" Then
                                DS = objTTDepr.FnXMLToDS(ArrRes(1))
                                DS.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped from the grid rows because the
                                ' header carries them; the grid XML keeps only detail fields.
                                DS.Tables(0).Columns.Remove("FASTxnID")
                                DS.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DS)
                                Arr(0) = "-1"
                                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                Arr(0) = "0"
                                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        ' Without an IBT number the result is forced to success whatever the GL
                        ' head lookup returned; for example a lookup returning "0" sets Arr(0) to
                        ' "0" above and this line turns it into "-1".
                        Arr(0) = "-1"
                        Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "V", "M", "H", "G", "U"
                    ' View, modify and draft or pending-entry loads go through FnView; any tag not
                    ' listed leaves Arr with empty elements, so the block below is skipped.
                    Arr = FnView(XMLStr)
            End Select
            If Arr(0) = "-1" Then
                ' The reply can hold a snapshot loaded from a store, so dsOM is parsed again from
                ' it; the record-status lookup below then uses the FASTxnID of what is being
                ' returned.
                objXMLMsg.FuncGetXMLString(Arr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    ' Copies SendToEdit, LstModBy and LstModDt of the stored record into the
                    ' environment so the screen can show them; a failed lookup just leaves them
                    ' out.
                    arrRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)

                    If arrRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(arrRecStat(1))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                Arr(0) = "-1"
                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchFrmDB = Arr
        Catch Exc As Exception
            Throw
        Finally
            'Closing the Connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Prepares the request like FnSetToDB. For confirm-type tags it only looks up a reference
    ''' number and returns it in Arr(0) with the current FASTxnID in Arr(1), without saving or
    ''' serializing dsOM; draft and print tags go to the same helpers as a save, and any other tag
    ''' returns an array of empty elements.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim Arr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCyId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' Arr(0) holds whatever the reference-number lookup returns, not a status
                    ' code, so callers must not read it as "-1" or "0".
                    Arr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    Arr(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    Arr = FnSetDraft(XMLStr)
                Case "P"
                    Arr = Fnprint(XMLStr, AllowOverride)


            End Select
            FnLSASMSG = Arr
        Catch Exc As Exception
            Throw
        Finally
            'Closing the Connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Entry point for saving: parses the request, fills the shared fields, opens the connection
    ''' and dispatches confirm tags to FnConfirm, draft tags to FnSetDraft and print to Fnprint. The
    ''' helpers begin and end their own transactions; this method only closes the connection in
    ''' Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim Arr(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCyId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID + strMnuID + strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    Arr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    Arr = FnSetDraft(XMLStr)
                Case "P"
                    Arr = Fnprint(XMLStr, AllowOverride)
            End Select
            FnSetToDB = Arr
        Catch Exc As Exception
            Throw
        Finally
            'Closing the Connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Deletes a transaction for tag "D" inside one serializable transaction. An approved record
    ''' loses its pending entry, its master rows and its ledger entries; one that is not approved is
    ''' deleted only if it is waiting for edit, and its ledger is left alone. The transaction is
    ''' committed only when the last step returns "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim Arr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTNameHdr = "INT_tMiscTxnHdr"
            strUnqID = strUsrID + strMnuID + strLogDtTime

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction is begun before any check, so the approval check, the deletions and
            ' the commit or rollback all run on the same connection key.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Pending entries are stored under this pipe-joined key, so it must match the form
            ' used when they were queued: IBTNo, FASTxnID and BusnDt joined by "|".
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' A result of "-1" means the record counts as approved for this branch and
                    ' business date; only in that branch are ledger entries deleted.
                    Arr(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If Arr(0) = "-1" Then
                        Arr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If Arr(0) = "-1" Then
                            Arr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If Arr(0) = "-1" Then
                                ' FASTxnID is cast to Integer here; a value that is not numeric
                                ' throws, and the catch block rolls the transaction back.
                                Arr = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CType(dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), Integer), , "Y")
                                If Arr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    Arr(1) = StrErrMsg
                                Else
                                    StrErrMsg = Arr(1)
                                    Arr(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' For a record that is not approved, deletion goes ahead only when this
                        ' check returns "-1"; otherwise the V099 message is added and nothing is
                        ' deleted.
                        Arr(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If Arr(0) = "-1" Then
                            Arr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If Arr(0) = "-1" Then
                                Arr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If Arr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = Arr(1)
                                    Arr(0) = "0"
                                End If
                            End If
                        Else
                            ' Arr(0) still holds the check's non "-1" result, so the block below
                            ' rolls back.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If

                    ' One decision for every path above: any step that did not return "-1" undoes
                    ' every deletion already made in this transaction.
                    If Arr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The reply is always rebuilt from dsOM and the collected messages, replacing whatever
            ' the delete calls left in Arr(1).
            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return Arr
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            'Closing the Connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Runs a UI event without touching the database: it parses the request, applies FnSetTaskGrp
    ''' to the environment and always returns "-1" with the re-serialized screen.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DS As DataSet
            Dim Arr(2) As String
            Dim ArrRecStat(2) As String
            DS = New DataSet
            ArrRecStat(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            ArrRecStat(0) = "-1"
            ArrRecStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = ArrRecStat
        Catch Exc As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Fills screen defaults from the environment without opening a connection: detail branch,
    ''' transaction currency and value date from the branch and business date, header business date,
    ''' and the operating branch in TBLCONTROL.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim Arr(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            Arr(0) = "-1"
            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = Arr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items as dataset XML from the shared list service. dsOM is replaced by the list
    ''' result, so it no longer holds the screen afterwards.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim colSAorAt As New Collection
            Dim colSTaskName As New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID + strMnuID + strLogDtTime
            Select Case purpose
                Case "TSKTY"


                Case "CY"

            End Select
            ' Passes empty task-name and filter collections, so the list depends only on the
            ' purpose code.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colSTaskName, colSAorAt)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "To Insert into Database"
    ''' <summary>
    ''' Validates then saves. Arr(0) starts at "-1" so approve and reject skip record validation;
    ''' NC, MC and GC are validated first and only a result of exactly "0" stops the save, in which
    ''' case the validation array is returned as is.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim Arr(2) As String
            Arr(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                Arr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If Arr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    Arr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            FnConfirm = Arr
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Saves, modifies, approves or rejects a transaction. It splits dsOM into a header copy and
    ''' the grid rows, stamps approval fields for the tag, builds the header, detail and ledger XML,
    ''' and then in one serializable transaction calls the DAL, posts ledger entries and updates the
    ''' draft and pending-approval stores. The reply is "-1" with the updated screen when committed,
    ''' or "0" after a rollback.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            Dim dsTranMst As DataSet
            Dim dsTranDet As DataSet
            Dim strMngrAuthStat() As String
            Dim strMiscTxnHdr As String
            Dim strMiscTxnDet As String
            Dim strHdr As String
            Dim arrRet(2) As String
            Dim arrRes(2) As String
            Dim strDelXML As String
            Dim strDelDetl As String
            Dim strEr As String
            Dim strRsn As String
            Dim strSTDet As String
            Dim strFASAttchDet As String

            dsTranMst = New DataSet
            dsTranDet = New DataSet
            arrRes = New String(2) {}
            strMngrAuthStat = New String(2) {}
            strFASAttchDet = ""
            strSTDet = ""
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Draft key of the current screen; a GC save deletes the draft under this key once it
            ' succeeds.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""

            ' Key of the record before saving; an NC or GC save rebuilds it later with the newly
            ' generated group ID.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""


            ' dsTranMst keeps only the header after the other screen tables are removed; the
            ' builders read it as Tables(0).Rows(0), so that table must remain first. dsTranDet is
            ' the grid, parsed from TranDet_GrdXml.
            dsTranMst = dsOM.Copy
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"))
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' A result of "0" from FnChkApprv means no approval is needed: the header is
                ' stamped approved by "Auto" and the accounting records are built now. Any other
                ' result leaves it waiting for edit and approval.
                strMngrAuthStat = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strMngrAuthStat(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' Each accounting table is reset before it is built, because both builders
                    ' write their rows by index starting at 0.
                    FnInitDSForFAS()
                    strFASAttchDet = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strSTDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these calls only make sure the columns
                    ' exist and leave any values already there unchanged.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' An approval stamps the approver and time and builds the accounting records;
                ' reject stamps nothing here, and FnBuildMiscTxnHdrDS sets Reject to "Y" on its
                ' own.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFASAttchDet = FnBuildFASRecs(dsTranMst, dsTranDet)
                FnInitFASDS()
                strSTDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End If

            ' The order matters: the tables are reset, the header builder fixes strIGrp, the
            ' detail builder assigns serials and TxnIDs and sets intFinVal, and the ledger builder
            ' reads all three.
            FnInitializesDS()
            strMiscTxnHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscTxnDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strHdr = FnBuildHdrDS(dsTranMst, dsTranDet)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction starts only after the XML is built, so the sequence numbers
                ' taken while building are not part of it.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                arrRes = objDAL.FnInsertMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If arrRes(0) = "-1" Then
                    If strOPRTN = "NC" Then
                        ' Only a new save (NC) attaches office notes here; GC does not.
                        FnInsertOffiNoteAttch(strMiscTxnHdr, strMnuID, AllowOverride)
                    End If
                    ' The key is rebuilt with the new group ID so a later pending-approval entry
                    ' points at the saved record; for example IBTNo "0" and strIGrp "77" give
                    ' "0|77|BD".
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    ' Every grid row is marked "U" so the returned screen treats them as stored
                    ' rows on its next modify; the grid XML is written after the detail builder
                    ' has filled in serials and TxnIDs.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = arrRes(1)
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs)
                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the ledger blocks for the new rows; there is no deletion XML for a new
                    ' save.
                    arrRes = objILP.FnInsertInstLdgrEntry(strUnqID, strHdr, "", strFASAttchDet, strSTDet, "MT", strLang, StrErrMsg, AllowOverride, , Nothing)
                    ' For a GC save the source draft is removed in the same transaction; if that
                    ' returns "0" the message is added and arrRes(0) is no longer "-1", so the
                    ' save is rolled back.
                    If strOPRTN = "GC" And arrRes(0) = "-1" Then
                        arrRes = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If arrRes(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                        Else
                            arrRes(1) = StrErrMsg
                        End If
                    ElseIf arrRes(0) <> "-1" Then
                        StrErrMsg = arrRes(1)
                    End If
                Else
                    StrErrMsg = arrRes(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds bare row fragments; they are wrapped in a NewDataSet root
                ' so they parse, then turned into ledger deletion blocks.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strDelDetl = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    strDelDetl = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML))
                End If
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                arrRes = objDAL.FnModifyMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If arrRes(0) = "-1" Then
                    StrErrMsg = arrRes(1)
                    If strOPRTN = "MC" Then
                        FnInsertOffiNoteAttch(strMiscTxnHdr, strMnuID, AllowOverride)
                    End If
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    ' The modify posts the new and changed rows and passes the deletion blocks in
                    ' the same call.
                    arrRes = objILP.FnInsertInstLdgrEntry(strUnqID, strHdr, strDelDetl, strFASAttchDet, strSTDet, "MT", strLang, StrErrMsg, AllowOverride, , Nothing)
                    If arrRes(0) <> "-1" Then
                        StrErrMsg = arrRes(1)
                    End If
                Else
                    StrErrMsg = arrRes(1)
                End If
            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                ' The pending entry is rejected first; if that fails, arrRes keeps its empty
                ' initial elements, which are not "-1", so the transaction is rolled back below.
                arrRet = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrRet(0) = "-1" Then
                    arrRes = objDAL.FnRejectMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = arrRes(1)
                End If
            ElseIf strOPRTN = "A" Then
                strDelXML = ""
                strMsgs = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    strTxnFlg = "Y"
                    ' FnApprove answers with a code: "1" continues with the approval, "2" is
                    ' reported with P014 and then treated as success, and "3", "4" and "5" only
                    ' pick a message, so the transaction is rolled back.
                    arrRes = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

                    If arrRes(0) = "1" Then
                        If strOPRTN = "A" Then
                            FnInsertOffiNoteAttch(strMiscTxnHdr, strMnuID, AllowOverride)
                        End If
                        arrRes = objDAL.FnApproveMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If arrRes(0) = "-1" Then
                            StrErrMsg = arrRes(1)
                            objILP.ScrXmlCaption = XMLCaption
                            arrRes = objILP.FnInsertInstLdgrEntry(strUnqID, strHdr, "", strFASAttchDet, strSTDet, "MT", strLang, StrErrMsg, AllowOverride, , Nothing)
                        End If
                        If arrRes(0) = "-1" Then
                            strMsgs = ""
                            ' A third element other than "0" from the ledger insert is shown to
                            ' the user as an extra P042 message.
                            If arrRes(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(arrRes(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' The pending entry is removed last; its result decides the commit
                            ' below and chooses between the P003 and E002 messages.
                            arrRes = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If arrRes(0) = "-1" Then
                                strEr = "P003"
                            Else
                                strEr = "E002"
                            End If
                        Else
                            StrErrMsg = arrRes(1)
                        End If
                    ElseIf arrRes(0) = "2" Then
                        strEr = "P014"
                        arrRes(0) = "-1"
                    ElseIf arrRes(0) = "3" Then
                        strEr = "P007"
                    ElseIf arrRes(0) = "4" Then
                        strEr = "V040"
                    ElseIf arrRes(0) = "5" Then
                        strEr = "P008"
                    End If
                End With
                ' strEr is set only for the FnApprove codes listed above; for any other code no
                ' message is added.
                If strEr <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strEr, "PROCESS", objTTDepr.FNReadResource(strEr, strLang, "MSG"))
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                    End If
                End If
            End If
            ' FnChkApprv is asked again. "-1" means approval is required, so the saved record is
            ' queued for an approver. A modify is always queued, because it was saved awaiting
            ' edit. Any other answer is turned into success, because the record was already saved
            ' as approved.
            If arrRes(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                arrRes = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrRes(0) = "-1" Or strOPRTN = "MC" Then
                    ' The whole updated dsOM, with the new FASTxnID and grid, is what gets stored
                    ' for the approver.
                    arrRes = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If arrRes(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    arrRes(0) = "-1"
                End If
            End If
            ' A single commit or rollback covers every DAL, ledger, draft and pending-entry call
            ' made since the transaction began.
            If arrRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrRet(0) = "-1"
                arrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrRet(0) = "0"
                arrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnSetMiscTran = arrRet
        Catch ex As Exception
            ' Rolls back only when a transaction was marked begun, then rethrows so the caller's
            ' Finally still closes the connection.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the MiscTxnHdr attribute XML with one row. NC and GC draw a new group ID from the
    ''' IGRP sequence for this branch, while MC, A and R reuse the screen's FASTxnID. That value
    ''' goes into both InsGrpID and FASTxnID and is kept in strIGrp for the later builders.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dsRow As DataRow
            Dim strDtls As String
            Dim strTxnNo As String
            Dim dsKeyDet As DataSet
            Dim dsKeyDetTmp As DataSet
            dsKeyDetTmp = New DataSet
            dsKeyDet = New DataSet
            ' The table must have been reset by FnInitMiscHdrDS in the same save, since the code
            ' below writes to row 0.
            dsRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(dsRow)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                'Attach
                .Item("Attach") = dsTranMst.Tables(0).Rows(0)("Attach")
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    ' Status "I" marks an insert and "U" an update; approve and reject leave it
                    ' unset.
                    .Item("GrdRecStatus") = "I"
                ElseIf strOPRTN = "MC" Then
                    .Item("LstModDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                    .Item("LstModBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    .Item("GrdRecStatus") = "U"
                ElseIf strOPRTN = "A" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                ElseIf strOPRTN = "R" Then
                    .Item("Reject") = "Y"
                End If
            End With
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            strDtls = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            FnBuildMiscTxnHdrDS = strDtls
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the MiscTxnDet XML with one row per grid row. It finds the operation ID and option
    ''' for each row, gives new rows the next free serial and a transaction ID from the ledger
    ''' type's sequence, and writes both back into dsTranDet so the saved grid keeps them.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dsRow As DataRow
            Dim dsFilteredDS As DataSet
            Dim dsOprBVT As DataSet
            Dim dsOprLVT As DataSet
            Dim dsTmp As DataSet
            Dim intCtr As Integer
            Dim intcntr1 As Integer
            Dim intValGrp As Integer
            Dim strGlId As String
            Dim strTxnTyp As String
            Dim strOprID As String
            Dim strPrdId As String
            Dim strShrtDesc As String
            Dim strOptnTyp As String
            Dim strDtls As String
            dsOprBVT = New DataSet
            dsOprLVT = New DataSet
            dsTmp = New DataSet
            intValGrp = 0

            ' Finds the highest serial in use; blank serials are skipped. For example existing
            ' rows 1 and 2 plus a deleted row 3 give 3, so new rows get 4 and 5.
            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count() - 1
                If Trim(dsTranDet.Tables(0).Rows(intCtr)("TxnInsGrpSlNo")) = "" Then

                ElseIf CType(dsTranDet.Tables(0).Rows(intCtr)("TxnInsGrpSlNo"), Integer) > intValGrp Then
                    intValGrp = CType(dsTranDet.Tables(0).Rows(intCtr)("TxnInsGrpSlNo"), Integer)
                End If
            Next
            intCtr = 0
            ' Deleted rows are counted as well, so a serial that was removed in this edit is not
            ' handed out again.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsTmp = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows"))
                For intCtr = 0 To dsTmp.Tables(0).Rows.Count() - 1
                    If CType(dsTmp.Tables(0).Rows(intCtr)("TxnInsGrpSlNo"), Integer) > intValGrp Then
                        intValGrp = CType(dsTmp.Tables(0).Rows(intCtr)("TxnInsGrpSlNo"), Integer)
                    End If
                Next
            End If
            ' Saved before new serials are assigned, so FnBuildHdrDS starts from the same base.
            intFinVal = intValGrp
            For intcntr1 = 0 To dsTranDet.Tables(0).Rows.Count() - 1
                dsRow = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dsRow)
                strPrdId = dsTranDet.Tables(0).Rows(intcntr1)("PrdID")
                strGlId = dsTranDet.Tables(0).Rows(intcntr1)("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(intcntr1)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intcntr1)("OptnTypeID")

                ' The first row may carry a BOID, which is then used directly as the operation ID;
                ' the credit operation list is still fetched because its second table gives the
                ' ledger type below. Every other row looks up its operation by credit or debit.
                If intcntr1 = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intcntr1)("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(intcntr1)("BOID")

                        dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    Else
                        If dsTranDet.Tables(0).Rows(intcntr1)("TxnType") = "Credit" Then
                            dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                            strOprID = dsOprBVT.Tables(0).Rows(0)("OprtnId")
                        Else
                            dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                            strOprID = dsOprBVT.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If

                Else
                    If dsTranDet.Tables(0).Rows(intcntr1)("TxnType") = "Credit" Then
                        dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOprID = dsOprBVT.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOprID = dsOprBVT.Tables(0).Rows(0)("OprtnId")
                    End If

                End If


                ' Ledger type of the product from the second table of the lookup; it names the
                ' TxnID sequence (type + "TXN") and the ledger.
                strShrtDesc = dsOprBVT.Tables(1).Rows(0)("PrdType")

                ' Settlement option for the product, GL head, direction, operation and option
                ' type; row 0 of its first table supplies OptnType and OptnID.
                dsFilteredDS = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGlId, IIf(strTxnTyp = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(intcntr1)
                    ' A blank serial gets the next number, which is written to both the detail row
                    ' and the grid row.
                    If Trim(dsTranDet.Tables(0).Rows(intcntr1)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intValGrp + 1
                        dsTranDet.Tables(0).Rows(intcntr1)("TxnInsGrpSlNo") = intValGrp + 1
                        intValGrp = intValGrp + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intcntr1)("TxnInsGrpSlNo")
                    End If
                    'TxnID
                    If Trim(dsTranDet.Tables(0).Rows(intcntr1)("TxnIDHdr")) = "" Then
                        ' A blank TxnIDHdr gets a new sequence value, written back to the grid so
                        ' the next modify keeps the same ID.
                        dsTranDet.Tables(0).Rows(intcntr1)("TxnIDHdr") = FnSetAutoNum(strShrtDesc + "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intcntr1)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intcntr1)("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(intcntr1)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intcntr1)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intcntr1)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intcntr1)("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intcntr1)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If

                    .Item("OprID") = strOprID

                    .Item("OptnType") = dsFilteredDS.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intcntr1)("OptnTypeID")
                    .Item("OptnID") = dsFilteredDS.Tables(0).Rows(0)("OptnId")
                    ' Debit rows become "D" and take DrAmt, all others "C" with CrAmt; for example
                    ' Debit with DrAmt 500 and CrAmt 0 gives "D" and 500.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intcntr1)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intcntr1)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intcntr1)("DrAmt"), dsTranDet.Tables(0).Rows(intcntr1)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intcntr1)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intcntr1)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intcntr1)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' A new save marks every row "NI"; other tags pass on the grid's own status.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intcntr1)("GrdRecStatus")
                    End If
                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strDtls = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            FnBuildMiscTxnDetDS = strDtls
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger XML: one Ledger block per grid row, each holding one HeaderLdgr row and
    ''' one DetailLdgr row linked by HdrUnqID. The two scratch tables hold a single row at a time,
    ''' filled at index 0, serialized and then removed. It needs strIGrp, intFinVal and the TxnIDs
    ''' in dsMiscDet from the two earlier builders.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim dsRow As DataRow
            Dim dsRow1 As DataRow
            Dim dsFilteredDS As DataSet
            Dim dsFilteredDS1 As DataSet
            Dim dsOprBVT As DataSet
            Dim dsOprLVT As DataSet
            Dim dsOprBVD As DataSet
            Dim dsOprLVD As DataSet
            Dim intCtr As Integer
            Dim intcntr1 As Integer
            Dim intValGrp As Integer
            Dim sbBuildDtls As String
            Dim strGlId As String
            Dim strValueDt As String
            Dim strNarative As String
            Dim strTxnTyp As String
            Dim strAcctId As String
            Dim strPrdId As String
            Dim strScheme As String
            Dim strTrnCntr As String
            Dim strApprvdTxn As String
            Dim strShrtDesc As String
            Dim strOptnTyp As String
            Dim strSubRefNo As String
            Dim inum As Integer = 0
            dsOprBVT = New DataSet
            dsOprLVT = New DataSet
            dsOprBVD = New DataSet
            dsOprLVD = New DataSet
            dsFilteredDS = New DataSet
            intValGrp = intFinVal
            ' Adds the BRDID column to the detail table; adding it twice throws, so dsOwnDet must
            ' be freshly built by FnInitOwnDetlDS before each call.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            For intcntr1 = 0 To dsTranDet.Tables(0).Rows.Count() - 1
                dsRow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dsRow)

                ' Credit and debit operation IDs are fetched for the product and also in generic
                ' form; the product lists give the row's own operation and ledger type, the
                ' generic ones the contra operation.
                dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intcntr1)("PrdID"))
                dsOprBVD = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intcntr1)("PrdID"))
                dsOprLVT = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprLVD = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strShrtDesc = dsOprBVT.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(inum)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intcntr1)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intcntr1)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intcntr1)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intcntr1)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intcntr1)("TTNDAcctlsas")
                    ' A row's BOID wins over the product's operation ID for its direction.
                    If dsTranDet.Tables(0).Rows(intcntr1)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intcntr1)("BOID")) = "" Then
                            .Item("OprID") = dsOprBVT.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intcntr1)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intcntr1)("BOID")) = "" Then
                            .Item("OprID") = dsOprBVD.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intcntr1)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("CrtdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("CrtdBy")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    ElseIf strOPRTN = "MC" Then
                        ' In a modify, grid rows marked MI or NI are inserted and all others
                        ' updated; every modified row then takes CrtdDt and CrtdBy from the
                        ' modification stamp.
                        If dsTranDet.Tables(0).Rows(intcntr1)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intcntr1)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                        .Item("LstModDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                        .Item("LstModBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    ElseIf strOPRTN = "A" Then
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intcntr1)("TxnCyID")
                    ' Header and detail rows of the same block get the same HdrUnqID, the row's
                    ' position plus one.
                    .Item("HdrUnqID") = intcntr1 + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strShrtDesc
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' Each block opens a Ledger element; the inner part of the serialized header,
                ' taken from its NewDataSet tag, is appended and the block is closed after the
                ' detail row.
                sbBuildDtls += "<Ledger><NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                dsRow1 = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dsRow1)
                strPrdId = dsTranDet.Tables(0).Rows(intcntr1)("PrdID")
                strGlId = dsTranDet.Tables(0).Rows(intcntr1)("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(intcntr1)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intcntr1)("OptnTypeID")

                ' The operation ID just written to the header row, either BOID or looked up,
                ' selects the settlement option for the detail row.
                strSubRefNo = dsOwnHdr.Tables(0).Rows(inum)("OprID")

                dsFilteredDS1 = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGlId, IIf(strTxnTyp = "Debit", "D", "C"), strSubRefNo, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(inum)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsFilteredDS1.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intcntr1)("OptnTypeID")
                    .Item("OptnName") = dsFilteredDS1.Tables(0).Rows(0)("OptnName")
                    ' Here OptnID is the row's GL head; the deletion builder takes it from the
                    ' lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intcntr1)("GLHeadID")
                    .Item("SetlmntID") = dsFilteredDS1.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsFilteredDS1.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intcntr1)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intcntr1)("DrAmt"), dsTranDet.Tables(0).Rows(intcntr1)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intcntr1)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intcntr1)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intcntr1)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' For ledger type "BRS", rows the grid marks MI or NI get a new BRDID from
                    ' that sequence. The grid's own status is read, not the "NI" the detail
                    ' builder writes.
                    If strShrtDesc = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intcntr1)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intcntr1)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strShrtDesc, strBrId)
                        End If
                    End If

                    ' Contra rule: if the first grid row has a BOID, every later row uses it as
                    ' its contra, while the first row uses the generic operation of the opposite
                    ' direction. For example, with row 0 a Credit whose BOID is X and row 1 a
                    ' Debit, row 0 gets the generic debit operation and row 1 gets X.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intcntr1 <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnTyp = "Credit" Then
                                .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intcntr1)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intcntr1)("Narration")
                    .Item("HdrUnqID") = intcntr1 + 1
                    ' A serial equal to a single space gets the next number from intFinVal; any
                    ' other value is copied from the grid.
                    If dsTranDet.Tables(0).Rows(intcntr1)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intValGrp + 1
                        intValGrp = intValGrp + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intcntr1)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strShrtDesc
                    .Item("TxnType") = IIf(strTxnTyp = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                sbBuildDtls = sbBuildDtls + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                sbBuildDtls = sbBuildDtls + "</NewDataSet>" + "</Ledger>"
                ' Removing the row leaves the scratch tables empty, so index 0 is the new row
                ' again in the next pass.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildHdrDS = sbBuildDtls
            Return FnBuildHdrDS
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds Ledger blocks for the rows deleted in a modify, in the same form as FnBuildHdrDS but
    ''' marked "WH". It uses each deleted row's own TxnIDHdr and serial, the header's FASTxnID, and
    ''' empty HdrUnqID and ValueDt. It uses the same scratch tables, so they must already exist.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim dsRow As DataRow
            Dim dsRow1 As DataRow
            Dim dsFilteredDS As DataSet
            Dim dsFilteredDS1 As DataSet
            Dim dsOprBVT As DataSet
            Dim dsOprLVT As DataSet
            Dim dsOprBVD As DataSet
            Dim dsOprLVD As DataSet
            Dim intCtr As Integer
            Dim intcntr1 As Integer
            Dim intValGrp As Integer
            Dim sbBuildDtls As String
            Dim strGlId As String
            Dim strValueDt As String
            Dim strNarative As String
            Dim strTxnTyp As String
            Dim strAcctId As String
            Dim strPrdId As String
            Dim strScheme As String
            Dim strTrnCntr As String
            Dim strApprvdTxn As String
            Dim strShrtDesc As String
            Dim strOptnTyp As String
            Dim strSubRefNo As String
            Dim inum As Integer = 0
            dsOprBVT = New DataSet
            dsOprLVT = New DataSet
            dsOprBVD = New DataSet
            dsOprLVD = New DataSet
            dsFilteredDS = New DataSet
            For intcntr1 = 0 To dsTranDet.Tables(0).Rows.Count() - 1
                dsRow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dsRow)

                dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intcntr1)("PrdID"))
                dsOprBVD = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intcntr1)("PrdID"))
                dsOprLVT = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprLVD = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strShrtDesc = dsOprBVT.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(inum)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intcntr1)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intcntr1)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intcntr1)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intcntr1)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intcntr1)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intcntr1)("BOID")) = "" Then
                            .Item("OprID") = dsOprBVT.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intcntr1)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intcntr1)("BOID")) = "" Then
                            .Item("OprID") = dsOprBVD.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intcntr1)("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intcntr1)("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strShrtDesc
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                sbBuildDtls += "<Ledger><NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                dsRow1 = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dsRow1)
                strPrdId = dsTranDet.Tables(0).Rows(intcntr1)("PrdID")
                strGlId = dsTranDet.Tables(0).Rows(intcntr1)("GLHeadID")
                strTxnTyp = dsTranDet.Tables(0).Rows(intcntr1)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intcntr1)("OptnTypeID")

                strSubRefNo = dsOwnHdr.Tables(0).Rows(inum)("OprID")


                dsFilteredDS1 = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGlId, IIf(strTxnTyp = "Debit", "D", "C"), strSubRefNo, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(inum)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsFilteredDS1.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intcntr1)("OptnTypeID")
                    .Item("OptnName") = dsFilteredDS1.Tables(0).Rows(0)("OptnName")
                    ' Unlike the posting builder, OptnID comes from the settlement lookup, not
                    ' from the GL head.
                    .Item("OptnID") = dsFilteredDS1.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsFilteredDS1.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsFilteredDS1.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intcntr1)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intcntr1)("DrAmt"), dsTranDet.Tables(0).Rows(intcntr1)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intcntr1)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intcntr1 <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnTyp = "Credit" Then
                                .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intcntr1)("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intcntr1)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strShrtDesc
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                sbBuildDtls = sbBuildDtls + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                sbBuildDtls = sbBuildDtls + "</NewDataSet>" + "</Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildDelXMl = sbBuildDtls
            Return FnBuildDelXMl
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a dataset with the same schema as the grid that holds only the rows whose TxnType
    ''' equals the filter, for example only "Credit" rows; the source is copied first, so the grid
    ''' is left unchanged.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim Dr As DataRow
        Dim DS As New DataSet
        Dim DeepCopyDS As New DataSet
        Dim TemptDS As New DataTable
        Dim tablename As String = "NewTable"
        Dim NewRow As DataRow = TemptDS.NewRow
        DeepCopyDS = dsTranDet.Copy
        Dim xmlSC As New StringReader(DeepCopyDS.GetXmlSchema().ToString)
        ' The schema alone is read into DS, so it starts with the grid's columns and no rows.
        DS.ReadXmlSchema(xmlSC)


        If (DeepCopyDS.Tables(0).DefaultView.Count() <> 0) Then
            TemptDS = DeepCopyDS.Tables(0).Copy()
        End If
        For Each Dr In DeepCopyDS.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
            Dim RowItems() As Object = Dr.ItemArray
            DS.Tables(0).LoadDataRow(RowItems, False)
        Next
        Return DS
    End Function

    ''' <summary>
    ''' Resets the four scratch datasets the posting builders fill by index; it must run before
    ''' every build so no row or column is left from an earlier save.
    ''' </summary>
    Private Function FnInitializesDS()
        Try
            FnInitMiscHdrDS()
            FnInitMiscDetDS()
            FnInitOwnHdrDS()
            FnInitOwnDetlDS()
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Creates an empty HeaderLdgr table with string columns; FnBuildHdrDS and FnBuildDelXMl add
    ''' and remove its single row.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            With dsOwnHdr.Tables(0).Columns
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("PrdID", System.Type.GetType("System.String"))
                .Add("AcctID", System.Type.GetType("System.String"))
                .Add("OprBrID", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))
                .Add("JVNo", System.Type.GetType("System.String"))
                .Add("OprType", System.Type.GetType("System.String"))
                .Add("OprID", System.Type.GetType("System.String"))
                .Add("BusnsDt", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("CyFK", System.Type.GetType("System.String"))
                .Add("LstModDt", System.Type.GetType("System.String"))
                .Add("LstModBy", System.Type.GetType("System.String"))
                .Add("LstApprvdBy", System.Type.GetType("System.String"))
                .Add("LstApprvdDt", System.Type.GetType("System.String"))
                .Add("Approve", System.Type.GetType("System.String"))
                .Add("Reject", System.Type.GetType("System.String"))
                .Add("SendToEdit", System.Type.GetType("System.String"))
                .Add("HdrUnqID", System.Type.GetType("System.String"))
                .Add("MnLdgrInsGrpID", System.Type.GetType("System.String"))
                .Add("MnLdgrInsGrpSlNo", System.Type.GetType("System.String"))
                .Add("FrmIDH", System.Type.GetType("System.String"))
                .Add("Ldgr", System.Type.GetType("System.String"))
                .Add("TxnSrc", System.Type.GetType("System.String"))
                .Add("RVersion", System.Type.GetType("System.String"))
                .Add("SunRevBrId", System.Type.GetType("System.String"))
                .Add("SunRevBusnsDt", System.Type.GetType("System.String"))
                .Add("SunRevTxnId", System.Type.GetType("System.String"))
                .Add("SunReversed", System.Type.GetType("System.String"))
                .Add("IsRvrsl", System.Type.GetType("System.String"))
                .Add("TTNDAcctlsas", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty DetailLdgr table; BRDID is not here, because FnBuildHdrDS adds it on each
    ''' call.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            With dsOwnDet.Tables(0).Columns
                .Add("TxnIDSubSlNo", System.Type.GetType("System.String"))
                .Add("OptnType", System.Type.GetType("System.String"))
                .Add("OptnTypeID", System.Type.GetType("System.String"))
                .Add("OptnName", System.Type.GetType("System.String"))
                .Add("OptnID", System.Type.GetType("System.String"))
                .Add("SetlmntID", System.Type.GetType("System.String"))
                .Add("SetlmntOptnName", System.Type.GetType("System.String"))
                .Add("Amount", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                ' TokenNo is the only numeric column; the builders set it to 0.
                .Add("TokenNo", System.Type.GetType("System.Int32"))
                .Add("ContraOprtnID", System.Type.GetType("System.String"))
                .Add("TxnBrID", System.Type.GetType("System.String"))
                .Add("TxnPrdID", System.Type.GetType("System.String"))
                .Add("TxnACNo", System.Type.GetType("System.String"))
                .Add("TxnJVNo", System.Type.GetType("System.String"))
                .Add("TxnChqNo", System.Type.GetType("System.String"))
                .Add("TxnChqDt", System.Type.GetType("System.String"))
                .Add("TxnDraweeBnk", System.Type.GetType("System.String"))
                .Add("TxnDraweeBrn", System.Type.GetType("System.String"))
                .Add("TxnInFavourof", System.Type.GetType("System.String"))
                .Add("ValueDt", System.Type.GetType("System.String"))
                .Add("AvailDt", System.Type.GetType("System.String"))
                .Add("Narration", System.Type.GetType("System.String"))
                .Add("Realised", System.Type.GetType("System.String"))
                .Add("RealisedDt", System.Type.GetType("System.String"))
                .Add("HdrUnqID", System.Type.GetType("System.String"))
                .Add("InsGrpSlNo", System.Type.GetType("System.String"))
                .Add("MnLdgrInsGrpID", System.Type.GetType("System.String"))
                .Add("MnLdgrInsGrpSlNo", System.Type.GetType("System.String"))
                .Add("Ldgr", System.Type.GetType("System.String"))
                .Add("TxnType", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the empty MiscTxnHdr table that FnBuildMiscTxnHdrDS fills with one row.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            With dsMiscHdr.Tables(0).Columns
                .Add("OprBrID", System.Type.GetType("System.String"))
                .Add("IBTNo", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("IsRvrsl", System.Type.GetType("System.String"))
                .Add("JVNo", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("Approve", System.Type.GetType("System.String"))
                .Add("Reject", System.Type.GetType("System.String"))
                .Add("SendToEdit", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("LstModDt", System.Type.GetType("System.String"))
                .Add("LstModBy", System.Type.GetType("System.String"))
                .Add("ApprvdDt", System.Type.GetType("System.String"))
                .Add("ApprvdBy", System.Type.GetType("System.String"))
                .Add("LstApprvdDt", System.Type.GetType("System.String"))
                .Add("LstApprvdBy", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                .Add("Attach", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Creates the empty MiscTxnDet table that FnBuildMiscTxnDetDS fills with one row per grid row;
    ''' the detail and ledger builders match its rows to grid rows by index.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            With dsMiscDet.Tables(0).Columns
                .Add("TxnInsGrpSlNo", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("BrId", System.Type.GetType("System.String"))
                .Add("PrdId", System.Type.GetType("System.String"))
                .Add("AcctId", System.Type.GetType("System.String"))
                .Add("GlHeadId", System.Type.GetType("System.String"))
                .Add("OprType", System.Type.GetType("System.String"))
                .Add("OprID", System.Type.GetType("System.String"))
                .Add("OptnType", System.Type.GetType("System.String"))
                .Add("OptnTypeID", System.Type.GetType("System.String"))
                .Add("OptnID", System.Type.GetType("System.String"))
                .Add("TxnType", System.Type.GetType("System.String"))
                .Add("TxnAmt", System.Type.GetType("System.String"))
                .Add("TxnCyID", System.Type.GetType("System.String"))
                .Add("ValueDt", System.Type.GetType("System.String"))
                .Add("AvailDt", System.Type.GetType("System.String"))
                .Add("ProcessingDt", System.Type.GetType("System.String"))
                .Add("Narration", System.Type.GetType("System.String"))
                .Add("Realised", System.Type.GetType("System.String"))
                .Add("RealisedDt", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the empty FASDet table; FnBuildFASDet assumes it has no rows.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            With dsFasDet.Tables(0).Columns
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row FASDet XML with the operating branch, the header's business date and
    ''' FASTxnID, the user and the log date. It writes to row 0, so FnInitFASDS must run right
    ''' before it.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try

            Dim strDetls As String
            Dim dRowsFAS As DataRow
            dRowsFAS = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(dRowsFAS)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With
            strDetls = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            FnBuildFASDet = strDetls
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
#Region "To fetch from Database"

    ''' <summary>
    ''' Dispatches fetch tags: view and modify validate key fields and then load details, while
    ''' draft, pending and H tags load by HDU key. Any other tag returns an array of empty elements.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim Arr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    Arr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If Arr(0) = "-1" Then
                        Arr = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    Arr = FnFetchHDU(XMLStr)
            End Select
            FnView = Arr
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Produces the voucher-list report for the current transaction. It validates business rules
    ''' unless AllowOverride is set, builds "name=value" parameters from the report's parameter list
    ''' and asks the report service for a URL, which goes into TBLCONTROLDEF with a P010 message
    ''' carrying the receipt number.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim DsResult As DataSet : Dim dsRep As DataSet
        Dim strDSXML As String
        Dim strUrl As String : Dim strPwd As String : Dim strReceiptNum As String
        Dim Arr(2) As String : Dim arrURL(3) As String : Dim arrValdtn(2) As String : Dim strReportName As String = ""
        Dim strlevel As String
        Dim strParamNms() As String : Dim strParamValues() As String : Dim strParamTblNm() As String
        Dim strParamFldNm() As String : Dim strSec As String
        ' This local strBrId hides the field, so the branch read here does not change the one the
        ' other methods use.
        Dim strBrId As String
        DsResult = New DataSet : dsRep = New DataSet : Dim dsPageInit As New DataSet
        Dim Arrtxn(2) As String
        strDSXML = ""
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' The browser language replaces strLang in the field, so later calls on this instance
            ' also use it.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strReportName = "VchrLst"
            strDSXML = objTTDepr.FnDSToXML(dsOM)
            Dim dsVchLst As New DataSet
            ' The second column of TBLCONTROL holds XML that parses into the report table; the
            ' code writes rows 0 and 1, so it must have at least two rows.
            dsVchLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1))
            dsVchLst.Tables(0).TableName = "TBLCONTROL"
            dsVchLst.Tables(0).Columns.Add("VchrDt")
            dsVchLst.Tables(0).Columns.Add("VchrType")
            dsVchLst.Tables(0).Columns.Add("FromDate")
            dsVchLst.Tables(0).Columns.Add("OptionType")
            dsVchLst.Tables(0).Columns.Add("ToDate")
            dsVchLst.Tables(0).Columns.Add("FromNo")
            dsVchLst.Tables(0).Columns.Add("ToNo")
            dsVchLst.Tables(0).Rows(0)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsVchLst.Tables(0).Rows(0)("VchrType") = "JVP"
            dsVchLst.Tables(0).Rows(0)("FromDate") = ""
            dsVchLst.Tables(0).Rows(0)("OptionType") = "ALL"
            dsVchLst.Tables(0).Rows(0)("ToDate") = ""
            dsVchLst.Tables(0).Rows(0)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsVchLst.Tables(0).Rows(0)("ToNo") = ""
            dsVchLst.Tables(0).Rows(1)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsVchLst.Tables(0).Rows(1)("VchrType") = "JVP"
            dsVchLst.Tables(0).Rows(1)("FromDate") = ""
            dsVchLst.Tables(0).Rows(1)("OptionType") = "ALL"
            dsVchLst.Tables(0).Rows(1)("ToDate") = ""
            dsVchLst.Tables(0).Rows(1)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsVchLst.Tables(0).Rows(1)("ToNo") = ""
            If AllowOverride <> "True" Then
                Arr = objbr.FnBrValidation(strMnuID, strDSXML, strOPRTN, strUnqID, strLang, False)
            Else
                Arr(0) = "-1"
            End If
            ' A validation result of 0 returns the validation array as is; any other result goes
            ' on to build the report.
            If Arr(0) = 0 Then
            Else
                Arr(0) = "-1"

                Arr = objReports.FnGetParamByOrder(strUnqID, strReportName)

                If Arr(0) = "-1" Then

                    DsResult = objTTDepr.FnXMLToDS(Arr(1))
                    ReDim strParamNms(DsResult.Tables(0).Rows.Count - 1)
                    ReDim strParamFldNm(DsResult.Tables(0).Rows.Count - 1)
                    ReDim strParamTblNm(DsResult.Tables(0).Rows.Count - 1)
                    Dim iTempIndex As Integer
                    For iTempIndex = 0 To DsResult.Tables(0).Rows.Count - 1

                        strParamNms(iTempIndex) = CType(DsResult.Tables(0).Rows(iTempIndex)("ParameterName"), String)

                        strParamTblNm(iTempIndex) = CType(DsResult.Tables(0).Rows(iTempIndex)("ParamTblName"), String)
                        strParamFldNm(iTempIndex) = CType(DsResult.Tables(0).Rows(iTempIndex)("ParameterField"), String)
                        strSec = CType(DsResult.Tables(0).Rows(iTempIndex)("ParamSection"), String)


                        ' The section code chooses each parameter's value: "D" from the report
                        ' table through FnGetFldValues, "H" from the environment variable named by
                        ' the field, "X" from strPwd and "V" from the stored ParamValue. For
                        ' example a D parameter named P whose field is empty becomes "P=Null".
                        If strSec = "D" Then
                            strParamNms(iTempIndex) = strParamNms(iTempIndex) + "=" + FnGetFldValues(dsVchLst, strParamTblNm(iTempIndex), strParamFldNm(iTempIndex))
                        ElseIf strSec = "H" Then
                            strParamNms(iTempIndex) = strParamNms(iTempIndex) + "=" + objBSyGen.FnRtnEntColValue(ColnEntVar, strParamFldNm(iTempIndex))
                        ElseIf strSec = "X" Then
                            strParamNms(iTempIndex) = strParamNms(iTempIndex) + "=" + strPwd
                        ElseIf strSec = "V" Then
                            strParamNms(iTempIndex) = strParamNms(iTempIndex) + "=" + DsResult.Tables(0).Rows(iTempIndex)("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report service runs; Finally closes it
                    ' again.
                    objTxn.FuncCloseConnection(strUnqID)

                    strUrl = objViewReport.ViewReport(strUnqID, strReportName, strUsrID, strParamNms, Nothing, Nothing)

                    Arr(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strUrl
                    strReceiptNum = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " + strReceiptNum)
                    Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Else
                    Arr(0) = "0"
                    ' A failure to read the report parameters is reported to the user as
                    ' validation message V002.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return Arr
        Finally
            'Closing the Connection
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns the named field from row 0 of the first table with the given name; an empty or blank
    ''' value becomes the text "Null". If no table matches, the function ends without assigning a
    ''' result and returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim fldValue
            Dim TmpCtr As Integer
            For TmpCtr = 0 To Ds.Tables.Count - 1
                If Ds.Tables(TmpCtr).TableName = TableName Then
                    fldValue = Ds.Tables(TmpCtr).Rows(0).Item(FieldName)
                    If Len(Trim(fldValue)) = 0 Then fldValue = "Null"
                    FnGetFldValues = fldValue
                    Exit Function
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a saved transaction. For "V" the stored grid rows go into TranDet_GrdXml and the
    ''' record status into the environment. For "M" the pending copy is loaded from the approval
    ''' queue, even when the main select found nothing. The results are then turned into reply codes
    ''' and messages.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim objMiscDal As DAL_MiscTrans = objDAL
            Dim Arr(2) As String
            Dim ArrReturn(2) As String
            Dim strIBTNo As String
            Dim dsDraft As DataSet
            Dim DS As DataSet
            Dim strBusnDt As String
            Dim strFASTxnID As String
            Dim strVchNo As String

            DS = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
            strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            ' strIBTNo is used only to build the key below; the select is by FASTxnID and business
            ' date.
            ArrReturn = objMiscDal.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strVchNo, strBusnDt, "0")
            If ArrReturn(0) = "-1" Then
                If strOPRTN = "V" Then
                    DS = objTTDepr.FnXMLToDS(ArrReturn(1))
                    DS.Tables(0).TableName = "ITEMDET"
                    DS.Tables(0).Columns.Remove("FASTxnID")
                    DS.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DS)
                    strScrMVal = strIBTNo + "|" + strFASTxnID + "|" + strBusnDt
                    ' Fills the environment with the record status for this key; the last two
                    ' arguments differ from the "N","N" used in FnChkRtnDS.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    ArrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                ElseIf strOPRTN = "M" And ArrReturn(0) = "-1" Then

                    ' A modify works on the copy in the approval queue, which replaces dsOM
                    ' through FnChkRtnDS.
                    strScrMVal = strIBTNo + "|" + strFASTxnID + "|" + strBusnDt
                    ArrReturn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If ArrReturn(0) = "-1" Then
                        ArrReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrReturn(1)), XMLstr)
                    End If
                Else
                    ArrReturn(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                    ArrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ArrReturn(2) = "0"
                End If
            ElseIf strOPRTN = "M" And ArrReturn(0) = "0" Then

                ' The main select found nothing, but a modify still tries the approval queue, so a
                ' record that exists only as a pending entry can be opened.
                strScrMVal = strIBTNo + "|" + strFASTxnID + "|" + strBusnDt
                ArrReturn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If ArrReturn(0) = "-1" Then
                    ArrReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrReturn(1)), XMLstr)
                End If
            End If
            ' Codes are mapped for the screen: "-1" passes the reply through, "6" gives P009, a
            ' third element of "0" passes the failing reply as is, and anything else gives P019
            ' for view or V017 otherwise.
            If ArrReturn(0) = "-1" Then
                Arr(0) = "-1"
                Arr(1) = ArrReturn(1)
            ElseIf ArrReturn(0) = "6" Then
                Arr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf ArrReturn(2) = "0" Then
                Arr(0) = "0"
                Arr(1) = ArrReturn(1)
            Else
                Arr(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                End If
                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return Arr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a draft (G) or pending entry (U) by the HDU key and replaces dsOM with the stored
    ''' snapshot. H loads nothing and always ends in the error branch. On failure a tag-specific
    ''' message is added and the reply rebuilt.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim Arr(2) As String
            Dim ArrReturn(2) As String
            Dim dsDraft As New DataSet
            Dim dsHdr As New DataSet
            Dim dsHdrFAS As DataSet
            Dim dtHdr As New DataTable(strTNameHdr)
            Dim dtTblCont As New DataTable("TBLCONTROL")
            Dim dtTblContDef As New DataTable("TBLCONTROLDEF")
            Dim dtHdrFAS As New DataTable("FAS_tDayTrans")


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"

            ' Without a key nothing is loaded; the result is "0" with the request XML, which the
            ' block below replaces with the serialized screen and message.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    Arr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If Arr(0) = "-1" Then
                        Arr = FnChkRtnDS(objTTDepr.FnXMLToDS(Arr(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    Arr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If Arr(0) = "-1" Then
                        Arr = FnChkRtnDS(objTTDepr.FnXMLToDS(Arr(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                End If
            Else
                Arr(0) = "0"
                Arr(1) = XMLstr
            End If

            If Arr(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If
                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return Arr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Common methods"
    ''' <summary>
    ''' Queues the saved record for approval under strScrMVal. If ParentMnuId is set and the parent
    ''' menu has no entry yet, the parent entry (with ParentXML) is inserted first; if that fails
    ''' the record is not queued. A modify updates its existing entry if there is one. Every insert
    ''' result other than "-1" becomes "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim Arr(2) As String
            Dim ArrVal(2) As String
            ' objTTUnAuth refers to the same object as objUnAuth, so calls through either name
            ' share its state.
            Dim objTTUnAuth As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = objUnAuth
            objTTUnAuth.FuncInitComp()
            If Oprtn = "MC" Then
                ' A modify first checks for its own pending entry: "0" means none, so one is
                ' inserted; otherwise the stored entry is updated with ModBy and ModDt.
                ArrVal = objTTUnAuth.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                If ArrVal(0) = "0" Then
                    If _ParentMnuId <> "" Then
                        ArrVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If ArrVal(0) = "0" Then
                            ArrVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If ArrVal(0) = "-1" Then
                                ArrVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If ArrVal(0) <> "-1" Then
                                    ArrVal(0) = "0"
                                End If
                            Else
                                ArrVal(0) = "0"
                            End If
                        Else
                            ArrVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If ArrVal(0) <> "-1" Then
                                ArrVal(0) = "0"
                            End If
                        End If
                    Else
                        ArrVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If ArrVal(0) <> "-1" Then
                            ArrVal(0) = "0"
                        End If
                    End If
                Else
                    ArrVal = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            Else
                ' Saves other than a modify always insert a new entry, preceded when needed by the
                ' parent entry.
                If _ParentMnuId <> "" Then
                    ArrVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                    If ArrVal(0) = "0" Then
                        ArrVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                        If ArrVal(0) = "-1" Then
                            ArrVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If ArrVal(0) <> "-1" Then
                                ArrVal(0) = "0"
                            End If
                        Else
                            ArrVal(0) = "0"
                        End If
                    Else
                        ArrVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If ArrVal(0) <> "-1" Then
                            ArrVal(0) = "0"
                        End If
                    End If
                Else
                    ArrVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                    If ArrVal(0) <> "-1" Then
                        ArrVal(0) = "0"
                    End If
                End If
            End If
            objTTUnAuth = Nothing
            Return ArrVal
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the current screen as a draft in its own serializable transaction: a new draft when
    ''' HDU_PK_ID is empty, otherwise the draft with that key is updated. It commits with P005 or
    ''' rolls back with P026, and it closes the connection itself, which the caller's Finally does
    ''' again.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strKeyID As String
            Dim Arr(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The snapshot is taken right after parsing, so the draft stores the screen exactly as
            ' the request sent it.
            Dim strCurDtXML As String = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strKeyID = "" Then
                    Arr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strCurDtXML, strUsrID, strLogDtTime)
                Else
                    Arr = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strCurDtXML, strUsrID, strLogDtTime)
                End If
            End With
            If Arr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            'Closing the Connection
            objTxn.FuncCloseConnection(strUnqID)
            Return Arr
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes a stored record, whose first cell holds saved screen XML, and makes it the current
    ''' screen. The request's HDU key is kept, and for M, U and H the record status is copied into
    ''' the environment. If either dataset is empty the result is "0", or empty elements when the
    ''' outer one has no rows.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsEnv As New DataSet
            Dim strHDU_PK_ID As String
            Dim Arr(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strHDU_PK_ID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim strXML As String
                    strXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXML)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet()
                            dsOM = DS.Copy
                            ' The key from the request overwrites the one in the snapshot, so a
                            ' later save or update targets the entry that was opened.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strHDU_PK_ID
                            Arr(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                ' For "U" the key is rebuilt from the loaded record, because that
                                ' path has not built strScrMVal before.
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            Arr(0) = "0"
                            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        Arr(0) = "0"
                        Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return Arr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the empty TransactionDetails table that FnBuildFASRecs fills by index from row 0; it
    ''' must be reset before each build.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            With DsFas.Tables(0).Columns
                .Add("OprtngBrID", System.Type.GetType("System.String"))
                .Add("VchType", System.Type.GetType("System.String"))
                .Add("VchNo", System.Type.GetType("System.String"))
                .Add("PrdID", System.Type.GetType("System.String"))
                .Add("GLHeadID", System.Type.GetType("System.String"))
                .Add("AcctID", System.Type.GetType("System.String"))
                .Add("AcctBrID", System.Type.GetType("System.String"))
                .Add("ValDt", System.Type.GetType("System.String"))
                .Add("AvalDt", System.Type.GetType("System.String"))
                .Add("TxnType", System.Type.GetType("System.String"))

                .Add("DrAmt", System.Type.GetType("System.String"))
                .Add("CrAmt", System.Type.GetType("System.String"))
                .Add("CyID", System.Type.GetType("System.String"))
                .Add("Narration", System.Type.GetType("System.String"))
                .Add("InitFrom", System.Type.GetType("System.String"))
                .Add("IsRvrsl", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Builds one accounting row per grid row as a JV voucher marked InitFrom "FAS". It copies
    ''' product, GL head, account, branch, value date, both amounts and narration, uses the business
    ''' date as available date and the branch currency as CyID, and takes IsRvrsl from the header.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dRow As DataRow
            Dim i As Integer
            Dim strDetls As String

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dRow = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(dRow)
                With DsFas.Tables(0).Rows(i)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "JV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(i).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(i).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next
            strDetls = objTTDepr.FnXMLInAttrFrmt(DsFas)
            FnBuildFASRecs = strDetls
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the next value of a sequence without advancing it; if the reply has no rows the
    ''' function returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim DS As New DataSet
            Dim DSNext As New DataSet
            Dim strSeqVal As String
            With objSeqGen
                DS = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        strSeqVal = DS.Tables(0).Rows(0).Item("Value")
                        FnGenID = strSeqVal
                        Exit Function
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets a sequence from strCurVal; if the reply marks Changed as anything but "0" its Value is
    ''' returned, otherwise strCurVal.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim DS As New DataSet
            Dim DSNext As New DataSet
            Dim strSeqVal As String
            With objSeqGen
                DSNext = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
                If DSNext.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strSeqVal = DSNext.Tables(0).Rows(0).Item("Value")
                Else
                    strSeqVal = strCurVal
                End If
                FnSetID = strSeqVal
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes a sequence value and then advances it on the current connection key. If the advance
    ''' reports Changed "1", its Value is returned, otherwise the value read first; for example a
    ''' read of 105 with an advance answering Changed "1" and 106 returns 106. An empty first reply
    ''' returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim DS As New DataSet
            Dim DSNext As New DataSet
            Dim strSeqVal As String
            With objSeqGen
                DS = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        strSeqVal = DS.Tables(0).Rows(0).Item("Value")
                        DSNext = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strSeqVal, strPurpose, , strBrID))
                        If DSNext.Tables(0).Rows(0).Item("Changed") = "1" Then
                            FnSetAutoNum = DSNext.Tables(0).Rows(0).Item("Value")
                        Else
                            FnSetAutoNum = strSeqVal
                        End If
                        Exit Function
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one value into every row of the first table, adding a string column first when
    ''' needed. An empty value writes nothing, so existing cells keep their contents. Column lookups
    ''' by name ignore case when there is no exact match, so LSTAPPRVDBY here and LstApprvdBy in the
    ''' builders reach the same column.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            If Not (DSet.Tables(0).Columns.Contains(ItmName)) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal
                End If
            Next i
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail XML for approval that carries the menu, branch, group ID,
    ''' business date, a fixed source text and the creator; the dataset name set at the start is
    ''' replaced by NewDataSet before serializing.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim intCntr As Integer
            Dim dRowApprvl As DataRow
            Dim dColApprvl As DataColumnCollection
            Dim strRtnXML As String
            Dim strRes(2) As String
            dsApproval = New DataSet
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dColApprvl = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dColApprvl
                .Add("ScrID", System.Type.GetType("System.String"))
                .Add("OprtnID", System.Type.GetType("System.String"))
                .Add("SetlmntID", System.Type.GetType("System.String"))
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("UIMapID", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("TxnSrc", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
            End With
            dRowApprvl = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(dRowApprvl)
            dsApproval.DataSetName = "NewDataSet"
            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuID
                .Item("OprtnID") = ""
                .Item("SetlmntID") = ""
                .Item("BrID") = strBrId
                .Item("UIMapID") = ""
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = strBusnsDt
                .Item("TxnSrc") = "MISCELLANEOUS TRANSACTION"
                .Item("CrtdDt") = strLogDt
                .Item("CrtdBy") = strUsrID
            End With
            strRtnXML = objTTDepr.FnDSToXML(dsApproval)
            FnRtnXMLForApprvl = strRtnXML
        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' For N and NC tags sets the environment task name to "HideKeyFlds", since TaskGrp is never
    ''' assigned and adds nothing to the text; the dataset is returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim DS As DataSet
        Dim InsGrpID As String
        Dim TaskGrp As String
        Dim HdrTbl As String
        Try
            HdrTbl = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", TaskGrp + "HideKeyFlds")
            End If
            FnSetTaskGrp = dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
End Class
