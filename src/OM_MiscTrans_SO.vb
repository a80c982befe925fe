' Serves a miscellaneous-transaction screen. Each public entry point takes the screen's XML
' message and unpacks it into the shared entity collection ColnEntVar and the dataset dsOM. It
' then opens a connection keyed by a unique ID built from user, menu and date-time, and dispatches
' on the operation tag taken from that message. Fetch paths load defaults, stored details, drafts
' or unauthorised copies back into the XML. Save paths build header, detail, ledger and FAS XML,
' write them through the data-access object inside a RepeatableRead transaction, and record the
' entry with the unauthorised-records object when approval is still needed. The operation tag,
' unique ID, branch, dates and composite key are class fields that only the entry points fill, so
' the private helpers work only after one of them has run; every method returns a string array
' whose element 0 is a status ("-1" is the value on which callers continue or commit) and whose
' element 1 is the rebuilt XML.
Imports System.Xml
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports

Partial Public Class OM_MiscTrans_SO
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '                       Objects relating to the reference dlls
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' Reads and changes named values in the entity collection through FnRtnEntColValue and
    ''' FnChngEntColValues; every entry point uses it to pull the screen, user, menu, branch and
    ''' date values into the string fields below.
    ''' </summary>
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Used for list lookups in FnRtnListItem and, through FnReturnRecStatusEnt, to load
    ''' record-status values into the entity collection after a record is fetched.
    ''' </summary>
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' Runs key-field validation (FnKeyFiledValdtion) for fetches and record validation
    ''' (FnRecordValdtion) for confirms; it receives the same caption and schema as this class
    ''' before each use.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_SO
    ''' <summary>
    ''' Performs the miscellaneous-transaction reads and writes: GL head defaults, selects, insert,
    ''' modify, approve, reject, delete, record status and the operation-ID lookups that the builder
    ''' methods make once per grid row.
    ''' </summary>
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_SO
    ''' <summary>
    ''' Posts ledger entries built by FnBuildHdrDS and FnBuildDelXMl, and deletes them again when an
    ''' approved transaction is deleted.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting

    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'Objects relating to the framework
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Converts between the XML message and the ColnEntVar/dsOM pair in both directions, and
    ''' appends coded messages to StrErrMsg, which is carried back inside the rebuilt XML.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Supplies the connection string that each entry point passes to FuncCreateConnection.
    ''' </summary>
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence source used by FnSetAutoNum, which fetches a next value and then confirms it with
    ''' SetNextValue.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Handles the unauthorised-record queue: approval-needed check, insert, update, fetch,
    ''' approve, reject and delete, all keyed by menu ID plus the composite key in strScrMVal.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Helper for dataset/XML conversion (plain and attribute format) and for reading message text
    ''' from resources by code and language.
    ''' </summary>
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Stores, reads, updates and deletes draft copies of the screen, keyed by the HDU_PK_ID value
    ''' in TBLCONTROLDEF.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'Objects relating to DataSource
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Dim objbr As New ClsBRValidation
    ''' <summary>
    ''' Produces the report URL in Fnprint from the parameter strings built there.
    ''' </summary>
    Dim objViewReport As New WELNONO.OM_Reports.Report
    ''' <summary>
    ''' Supplies the ordered parameter list for a report ID in Fnprint.
    ''' </summary>
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '                                                                   Variables Declaration
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Dim dsOM As DataSet    '- primary dataset for entry level datafrom UI
    ''' <summary>
    ''' Filled by FuncGetXMLString and shared by every method, so each re-parse overwrites the
    ''' values that earlier steps of the same call changed unless they were written back to XML
    ''' first.
    ''' </summary>
    Dim ColnEntVar() As Collection   'Collection of all the entity variables
    Dim ColnEntVar1() As Collection    'Collection of all the entity variables
    ''' <summary>
    ''' Starts as "en-US" for resource lookups; Fnprint overwrites it from evUsrBrwLang, and being a
    ''' field the new language then stays in force for later calls on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" when a method starts a transaction (and in two fetch helpers); catch blocks in
    ''' FnSetMiscTran and FnSetDraft roll back only when it holds "Y".
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' Holds HDU_PK_ID from TBLCONTROLDEF; FnFetchHDU uses it to load a draft or unauthorised copy,
    ''' and FnSetMiscTran uses it to delete the draft after a draft-based confirm.
    ''' </summary>
    Dim strKeyID As String
    Dim strConn As String           '- DB Connectivity string
    Dim StrErrMsg As String           '- Error messages
    Dim XMLSchema As String         '- XML Schema
    Dim strMsgs As String
    Dim strScrID As String          '- Contains screen id
    Dim strUsrID As String          '- Contains user id
    ''' <summary>
    ''' Read from evOprtnTag; the methods here dispatch on N, V, M, G, U, H, NC, MC, GC, A, R, NF,
    ''' GF, P and D.
    ''' </summary>
    Dim strOPRTN As String          '- Contains operation (A,E,D,V,C)
    Dim strMnuID As String          '- Contains menu id   
    ''' <summary>
    ''' Overwritten for every grid row by the detail and ledger builders before each
    ''' business-operation lookup.
    ''' </summary>
    Dim strOptnTypeID As String     '- Contains option type id
    Dim strLogDt As String          '- Contains Login date
    ''' <summary>
    ''' Appended to user and menu IDs to form strUnqID, so two requests from the same user and menu
    ''' differ only by this value.
    ''' </summary>
    Dim strLogDtTime As String      '- Contains Login date & time for Unique ID purpose
    ''' <summary>
    ''' Built as user ID &amp; menu ID &amp; date-time, e.g. "U1" &amp; "M7" &amp; "T9" gives
    ''' "U1M7T9"; objTxn keys the connection and transaction by it, so begin, commit, rollback and
    ''' close must all receive the same value.
    ''' </summary>
    Dim strUnqID As String          '- Contains Unique ID   
    ''' <summary>
    ''' Set to "INT_tMiscTxnHdr" by the entry points; FnView, FnFetchDetls, FnChkRtnDS, FnSetDraft
    ''' and Fnprint read it without setting it, so they depend on an entry point having run first.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    ''' <summary>
    ''' Read from evBrId; used as the operating branch written into header and ledger rows and as
    ''' the branch for sequence numbers.
    ''' </summary>
    Dim strBrId As String
    ''' <summary>
    ''' Read from evBrID; passed to the unauthorised-queue, delete and reference-number calls.
    ''' </summary>
    Dim strOprBrID As String           'Contains Operational Branch ID
    ''' <summary>
    ''' Always reset to "" before it is handed to the unauthorised-queue and draft calls.
    ''' </summary>
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' Recreated by FnInitDSForFAS and filled by FnBuildFASRecs with one row per grid row.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New XmlDocument
    ''' <summary>
    ''' Reset to "" in the header builder; the shown code reads it nowhere afterwards.
    ''' </summary>
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Set by FnBuildMiscTxnHdrDS (a new sequence number for NC/GC, the existing FASTxnID
    ''' otherwise) and then read by FnBuildHdrDS, FnBuildDelXMl and FnSetMiscTran, so the header
    ''' builder must run before them.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' One-row scratch datasets reused per grid row by FnBuildHdrDS and FnBuildDelXMl; each row is
    ''' serialised and then removed before the next one is added.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    ''' <summary>
    ''' Recreated by FnInitializesDS; the header builder adds exactly one row and the detail builder
    ''' adds one row per grid row, indexing from 0.
    ''' </summary>
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest existing TxnInsGrpSlNo found by FnBuildMiscTxnDetDS before it numbers new rows;
    ''' FnBuildHdrDS starts its own counter from this value.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Composite key "IBTNo|FASTxnID|BusnDt", e.g. "0|125|BD" for IBT number 0, transaction 125 and
    ''' business date BD; the unauthorised-queue and draft calls identify the record by it.
    ''' </summary>
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' Passed to every FuncGetXMLString call and copied to objBL, so the caller must set it before
    ''' any entry point is used.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Copied to objBL and objILP before they are called, so they interpret the message with the
    ''' same captions.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize also records an unauthorised entry under this parent menu
    ''' before recording the screen's own entry.
    ''' </summary>
    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' XML stored with the parent menu's unauthorised entry when FnSetUnAuthorize has to create
    ''' one.
    ''' </summary>
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Handles the fetch-type tags: N prepares a new entry, defaulting from the GL head lookup and
    ''' loading inter-branch details when an IBT number is given; V, M, H, G and U go through
    ''' FnView. After a "-1" result, non-N tags also get the record's edit status and last-modifier
    ''' values copied into the entity collection. The connection is always closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            '- Collection object to store Control names and values Along with their Attributes
            Dim ArrOfArr(2), arrOMVchToCBS(2), ArrStr(2), StrArrValues(2) As String
            Dim dsTranDet As New DataSet
            Dim strIBTNo, strIBTBusnDt As String
            ' Fills ColnEntVar and dsOM from the incoming XML; every read below depends on this
            ' call running first.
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
            ' Rebuilt on every call from the entity values just read, so the connection opened
            ' next is keyed to this request.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            ' Opens the connection under strUnqID; the Finally block closes the same key even when
            ' an exception is rethrown.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            ' Gives the business-logic object the same caption and schema so its own parsing of
            ' XMLStr matches this class.
            objBL.ScrXmlCaption = XMLCaption : objBL.ScrXmlSchema = XMLSchema
            ' A blank IBT number is normalised to "0"; the comparison with "0" further down and
            ' the composite keys built later both rely on this.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            '-- VALIDATE THE VALUES AND PROCEED IF OK
            Select Case strOPRTN
                '-- A. NEW BUTTO CLICKED
                Case "N"
                    ' A new entry starts with transaction ID "0" until a confirm generates the
                    ' real group number.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    Dim arrstrCommVal(2), ArrFncTxnValue(2), arrstrCommValValidate(2), strUserVal, strProdVal, strAcctVal, strTxnVal, strTxnCur, strDepPr, strAvlbDt, strEntSDt, strEntDDt, strEntURDt As String
                    Dim dst As New DataSet
                    '--   Fetch the GL Head Relates details from GetGLHead ending with BVP
                    arrstrCommVal = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If arrstrCommVal(0) = "-1" Then
                        ' The first table is renamed ITEMDET so that the lookups by table name on
                        ' the next lines find it.
                        dst = objTTDepr.FnXMLToDS(arrstrCommVal(1), "") : dst.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dst.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dst.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dst.Tables("ITEMDET").Rows(0)("GlHeadID")
                        ' This XML result can still be replaced below, depending on whether an IBT
                        ' number was supplied.
                        ArrOfArr(0) = "-1" : ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ArrOfArr(0) = "0" : ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With an IBT number, key validation runs first; only when it returns "-1" are
                    ' the inter-branch rows fetched, otherwise the validation result itself is
                    ' returned.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        ArrOfArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If ArrOfArr(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            ' The business date from the header row, together with the IBT number,
                            ' selects the inter-branch rows.
                            strIBTBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            With objDAL
                                StrArrValues = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strIBTBusnDt)
                                If StrArrValues(0) = "-1" Then
                                    dst = objTTDepr.FnXMLToDS(StrArrValues(1), "")
                                    dst.Tables(0).TableName = "ITEMDET"
                                    ' The two header-level columns are dropped from the rows so
                                    ' that the grid XML carries only the per-row columns.
                                    dst.Tables(0).Columns.Remove("FASTxnID")
                                    dst.Tables(0).Columns.Remove("BusnDt")
                                    ' Stored as attribute-format XML in TranDet_GrdXml, the same
                                    ' field that FnSetMiscTran later parses as the detail grid.
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dst)
                                    ArrOfArr(0) = "-1" : ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Else
                                    ArrOfArr(0) = "0" : ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If
                    Else
                        ' Without an IBT number the status is set to "-1" here, replacing a "0"
                        ' left by the GL head lookup, so a new entry always proceeds with the
                        ' current XML.
                        ArrOfArr(0) = "-1" : ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                    '-- C.VIEW BUTTON CLICKED
                    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                Case "V", "M", "H", "G", "U"
Processview:
                    ' FnView re-parses XMLStr and returns its own status array, which replaces
                    ' ArrOfArr.
                    ArrOfArr = FnView(XMLStr)
            End Select
            '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            'END OF Case1
UpdateXML:  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' Only a "-1" result is re-parsed and enriched; any other status and its XML go back
            ' to the caller unchanged.
            If ArrOfArr(0) = "-1" Then
                ' Re-parsing the returned XML makes dsOM hold the loaded record, whose FASTxnID
                ' the status lookup below needs.
                objXMLMsg.FuncGetXMLString(ArrOfArr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    ' Reads the record's status by transaction ID, branch and business date; when
                    ' that read does not return "-1", the entity values are left as they were.
                    ArrStr = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If ArrStr(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(ArrStr(1), "")
                        ' The first row's SendToEdit, LstModBy and LstModDt become the entity
                        ' values evRecModifiedStatus, evModifiedBy and evModifiedDate.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                ' Rebuilds the XML so the entity values changed above travel back to the screen.
                ArrOfArr(0) = "-1" : ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            '- Return XML String
            Return ArrOfArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns reference data for the confirm tags and otherwise routes drafts and printing. For
    ''' NC, MC, A, GC and R, element 0 is the reference number from FnFetchASLSRefNo rather than a
    ''' status, and element 1 is the FASTxnID. For tags not listed, all three elements come back as
    ''' Nothing.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrstrAcReadMsg(2) As String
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
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption : objBL.ScrXmlSchema = XMLSchema
            ' Same blank-to-"0" normalisation of the IBT number as in FnFetchFrmDB, so the draft
            ' and print paths build the same composite key.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' Element 0 carries the fetched reference number here, so callers of this tag
                    ' must not read it as a status code.
                    arrstrAcReadMsg(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString(), strOprBrID, strBusnsDt)
                    arrstrAcReadMsg(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString()
                Case "NF", "GF"
                    ' Draft saving runs its own transaction and closes the connection itself; the
                    ' Finally below then closes the same key again.
                    arrstrAcReadMsg = FnSetDraft(XMLStr)
                Case "P"
                    arrstrAcReadMsg = Fnprint(XMLStr, AllowOverride)
            End Select
            Return arrstrAcReadMsg
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saving entry point: NC, MC, A, GC and R go through FnConfirm, NF and GF save a draft, and P
    ''' prints. Any other tag returns a three-element array of Nothing. The connection opened here
    ''' is used by whatever transaction the chosen path begins, and Finally closes it.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ArrOfArr(2) As String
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
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption : objBL.ScrXmlSchema = XMLSchema
            ' The IBT number is normalised before the dispatch because FnSetMiscTran, FnSetDraft
            ' and Fnprint all build the composite key from it.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ArrOfArr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    ArrOfArr = FnSetDraft(XMLStr)
                Case "P"
                    ArrOfArr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return ArrOfArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a transaction for tag D inside one RepeatableRead transaction that is begun before
    ''' any check runs. An approved record has its unauthorised entries, master rows and ledger
    ''' entries removed; otherwise only a record flagged for editing may be deleted, without ledger
    ''' removal. Every step must return "-1" for the commit, and any other status or an exception
    ''' leads to rollback.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrOfArrays(2) As String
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
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction starts before the checks so that the checks and every delete below
            ' share it and can be rolled back together.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            objBL.ScrXmlCaption = XMLCaption : objBL.ScrXmlSchema = XMLSchema
            ' Composite key "IBTNo|FASTxnID|BusnDt" that identifies the unauthorised entries
            ' removed below.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' The approval check decides between the two branches; only the approved
                    ' branch also removes the ledger entries.
                    ArrOfArrays(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If ArrOfArrays(0) = "-1" Then
                        ArrOfArrays = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If ArrOfArrays(0) = "-1" Then
                            ArrOfArrays = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If ArrOfArrays(0) = "-1" Then
                                ' CInt fails on a non-numeric transaction ID; the resulting
                                ' exception reaches the catch block, which rolls back.
                                ArrOfArrays = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), "", "Y")
                                If ArrOfArrays(0) = "-1" Then
                                    ' The success message goes into StrErrMsg; element 1 is
                                    ' rebuilt from StrErrMsg after the Select anyway.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    ArrOfArrays(1) = StrErrMsg
                                Else
                                    ' A failed ledger delete passes its message on and forces
                                    ' status "0", which makes the transaction roll back.
                                    StrErrMsg = ArrOfArrays(1)
                                    ArrOfArrays(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' For a record that is not approved, deletion goes ahead only when the
                        ' send-to-edit check returns "-1"; otherwise V099 is appended and the
                        ' non-"-1" status causes a rollback.
                        ArrOfArrays(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If ArrOfArrays(0) = "-1" Then
                            ArrOfArrays = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If ArrOfArrays(0) = "-1" Then
                                ArrOfArrays = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If ArrOfArrays(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = ArrOfArrays(1)
                                    ArrOfArrays(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' A single commit or rollback covers the approval check and all the deletes,
                    ' so a partial delete is never committed.
                    If ArrOfArrays(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Element 1 is always rebuilt here, with whatever messages the chosen path appended.
            ArrOfArrays(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrOfArrays
        Catch Ex As Exception
            ' Rolls back the transaction begun above before rethrowing; Finally still closes the
            ' connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles a UI event by re-parsing the message and applying FnSetTaskGrp; it opens no
    ''' connection and always returns "-1" with the rebuilt XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrOfArr(2), arrCommFnReturn(2) As String
            Dim dsTranMst As New DataSet
            arrCommFnReturn(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' FnSetTaskGrp changes only the entity collection and returns the same dataset it
            ' receives.
            dsOM = FnSetTaskGrp(dsOM)
            arrCommFnReturn(0) = "-1"
            arrCommFnReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrCommFnReturn
        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Fills the defaults of a fresh screen from the entity values without touching the database:
    ''' detail branch, currency and value date, and header business date. It always returns "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrOfArr(2) As String
            ' A fresh dataset is created before parsing so that nothing from an earlier call on
            ' this instance carries into the new page.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables.Item("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables.Item("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables.Item("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            ' The value date defaults to the same business date that was just placed in the
            ' header.
            dsOM.Tables.Item("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ArrOfArr(0) = "-1"
            ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrOfArr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for a purpose code as plain XML, not as a status array. The filter
    ''' collections are always empty, so the lookup is filtered by purpose alone.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim colnFilterFields, colnFilterKeys As Collection
            colnFilterFields = New Collection
            colnFilterKeys = New Collection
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
            ' The TSKTY and CY branches are empty, so every purpose reaches the lookup with the
            ' same empty filters.
            Select Case purpose
                Case "TSKTY"
                Case "CY"
            End Select
            ' Replaces dsOM with the lookup result, whose XML is what this method returns.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colnFilterFields, colnFilterKeys)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        Finally

        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- FNConfirm - Confirm Function handles both Confirm New and Modiy operations
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Runs record validation for NC, MC and GC, then hands every tag it serves to
        ' FnSetMiscTran unless that validation returned exactly "0". A and R skip validation
        ' because the status starts as "-1".
        Try
            Dim arrstrConfirmFnReturn(2) As String
            arrstrConfirmFnReturn(0) = "-1"
            If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC") Then
                arrstrConfirmFnReturn = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            ' Any result other than "0", including "-1", lets the save proceed; a "0" result and
            ' its XML go straight back to the caller.
            If arrstrConfirmFnReturn(0) <> "0" Then
                If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R") Then
                    arrstrConfirmFnReturn = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return arrstrConfirmFnReturn
        Catch
            Throw
        End Try
    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- FnSetMiscTran : Confirms the New, Modified, Approved and Rejected Miscellaneous Transactions
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        ' Saves NC, MC, GC, A and R in one pass. It re-parses the message, makes a header-only
        ' copy of dsOM, and parses the detail grid. It stamps audit and approval flags by tag,
        ' builds the FAS strings for auto-approved new entries and approvals, then builds header,
        ' detail and ledger XML. A RepeatableRead transaction is opened and the tag's writes run.
        ' NC, GC and MC are then recorded as unauthorised when approval is required. The final
        ' element-0 status decides commit or rollback.
        Dim dsConfHdr, dsConfDet As New DataSet
        Dim ArrDsConfHdr, arrCalc(2), arrStrUnAuth(2) As String
        Dim strGLHeadID, strlnInsGrID As String
        Dim strIBTNo As String
        Try
            Dim strOpTyp, strOprID, TranHdrValue, TranDetValue, strTxnCur, strAvlbDt, strEntDt, strEntSDt, strEntDDt, strEntURDt, strDepPr, DelXMl, strLdgrXML, strDelLdgrXML As String
            Dim ArrOfArr(2), arrstrConfirmFnReturn(2), arrstrProdVal(2), arrstrComnFnReturn(2) As String
            Dim dsFDConfHdr, dsTranDet As New DataSet
            Dim strErrorCode As String = ""
            Dim strFASRecs As String = ""
            Dim strFASDet As String = ""
            dsConfHdr = New DataSet
            dsTranDet = New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID identifies the draft that a GC confirm deletes once posting succeeds.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            ' Key built with the screen's current FASTxnID; for NC and GC it is rebuilt after the
            ' insert with the newly generated group number.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' The builders read header values from Tables(0).Rows(0) of this copy, which relies on
            ' the four removals leaving the header table in first position.
            dsConfHdr = dsOM.Copy()
            ' The detail rows come from the grid XML in TranDet_GrdXml; the detail builder later
            ' writes generated serials and transaction IDs back into this dataset.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            dsConfHdr.Tables.Remove("INT_tMiscTxnDet")
            dsConfHdr.Tables.Remove("TBLCONTROLDEF")
            dsConfHdr.Tables.Remove("TBLCONTROL")
            dsConfHdr.Tables.Remove("TBLOMTASK")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' Approval check for NC and GC: a "0" result stamps the entry as approved by
                ' "Auto" and builds the FAS records now; any other result stamps it as pending
                ' with SENDTOEDIT "Y" and leaves the FAS strings empty.
                arrCalc = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                '----------------------
                If arrCalc(0) = "0" Then
                    ' FnAssignToDS creates the column when it is missing and writes the value into
                    ' every row of the first table.
                    FnAssignToDS(dsConfHdr, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsConfHdr, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsConfHdr, "APPROVE", "Y")
                    FnAssignToDS(dsConfHdr, "REJECT", "N")
                    FnAssignToDS(dsConfHdr, "SENDTOEDIT", "N")
                    ' FnBuildFASRecs writes rows by index from 0, so DsFas has to be recreated
                    ' empty first; FnInitFASDS does the same for FnBuildFASDet.
                    FnInitDSForFAS()
                    strFASRecs = FnBuildFASRecs(dsConfHdr, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsConfHdr, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these two calls only make sure the
                    ' columns exist; existing values are kept and new columns stay DBNull.
                    FnAssignToDS(dsConfHdr, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsConfHdr, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsConfHdr, "APPROVE", "N")
                    FnAssignToDS(dsConfHdr, "REJECT", "N")
                    FnAssignToDS(dsConfHdr, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsConfHdr, "CRTDBY", strUsrID)
                FnAssignToDS(dsConfHdr, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                ' A modification records the editor and puts the entry back into pending state; no
                ' FAS strings are built, so the ledger call gets empty ones.
                FnAssignToDS(dsConfHdr, "LSTMODBY", strUsrID)
                FnAssignToDS(dsConfHdr, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsConfHdr, "APPROVE", "N")
                FnAssignToDS(dsConfHdr, "REJECT", "N")
                FnAssignToDS(dsConfHdr, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' An approval records the current user as approver and builds the FAS records that
                ' the ledger posting receives.
                FnAssignToDS(dsConfHdr, "APPROVE", "Y")
                FnAssignToDS(dsConfHdr, "REJECT", "N")
                FnAssignToDS(dsConfHdr, "SENDTOEDIT", "N")
                FnAssignToDS(dsConfHdr, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsConfHdr, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(dsConfHdr, dsTranDet)
                FnInitFASDS()
                strFASDet = FnBuildFASDet(dsConfHdr, dsTranDet)
            End If
            ' Recreates the header, detail and both ledger scratch datasets; the three builders
            ' below then have to run in this order, because the header builder sets strIGrp and
            ' the detail builder assigns serials and transaction IDs that the ledger builder
            ' reads.
            FnInitializesDS()
            TranHdrValue = FnBuildMiscTxnHdrDS(dsConfHdr, dsTranDet)
            TranDetValue = FnBuildMiscTxnDetDS(dsConfHdr, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsConfHdr, dsTranDet)
            ' The transaction begins only after the builders finish, so their sequence-number and
            ' lookup calls run outside it.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then    '-- InTransaction
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' Inserts the header and detail XML; on any status other than "-1", the returned
                ' message becomes StrErrMsg and the commit step below rolls back.
                ArrOfArr = objDAL.FnInsertMiscTran(strUnqID, TranHdrValue, TranDetValue, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If ArrOfArr(0) = "-1" Then
                    If strOPRTN = "NC" Then
                        FnInsertOffiNoteAttch(TranHdrValue, strMnuID, AllowOverride)
                    End If
                    ' The key and the screen's FASTxnID now use the newly generated group number,
                    ' so the queue entry and the returned XML refer to the saved record.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Every grid row is marked "U" before the grid XML is stored, so the returned
                    ' screen treats the rows as saved.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = ArrOfArr(1)

                    ' P023 is filled with the new group number as its parameter and appended as a
                    ' process message.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the ledger XML together with the FAS strings under source "MT"; its
                    ' status replaces the insert status and decides what follows.
                    ArrOfArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' For a GC confirm the source draft is deleted after posting; if that delete
                    ' returns "0", P027 is appended and the "0" status leads to a rollback of the
                    ' whole save.
                    If strOPRTN = "GC" And ArrOfArr(0) = "-1" Then
                        ArrOfArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If ArrOfArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            ArrOfArr(1) = StrErrMsg
                        End If
                    ElseIf ArrOfArr(0) <> "-1" Then
                        StrErrMsg = ArrOfArr(1)
                    End If
                Else
                    StrErrMsg = ArrOfArr(1)
                End If
            ElseIf strOPRTN = "MC" Then  '-- ModifiedRecords 
                ' Rows removed in the grid arrive in TranDet_DelRows as an XML fragment; with
                ' none, both delete strings stay empty.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    DelXMl = ""
                    strDelLdgrXML = ""
                Else
                    ' The fragment is wrapped in a NewDataSet root so that it parses as a dataset;
                    ' FnBuildDelXMl then turns each removed row into a "WH" ledger entry.
                    DelXMl = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strDelLdgrXML = FnBuildDelXMl(dsConfHdr, objTTDepr.FnXMLToDS(DelXMl, ""))
                End If

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' The modify call receives the header, detail and removed-row XML; the ledger
                ' posting below runs only if it returns "-1".
                ArrOfArr = objDAL.FnModifyMiscTran(strUnqID, TranHdrValue, TranDetValue, DelXMl, strMnuID, strOPRTN, strLang, Xmlstr)
                If ArrOfArr(0) = "-1" Then
                    StrErrMsg = ArrOfArr(1)
                    If strOPRTN = "MC" Then
                        FnInsertOffiNoteAttch(TranHdrValue, strMnuID, AllowOverride)
                    End If
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the new ledger XML and the removed-row ledger XML in one call; a
                    ' non-"-1" result puts its message into StrErrMsg and leads to a rollback.
                    ArrOfArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strDelLdgrXML, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If ArrOfArr(0) <> "-1" Then
                        StrErrMsg = ArrOfArr(1)
                    End If
                Else
                    StrErrMsg = ArrOfArr(1)
                End If
            ElseIf strOPRTN = "R" Then    '-- Reject the record
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' The unauthorised entry is rejected first; only when that returns "-1" does the
                ' data layer reject the record. Otherwise ArrOfArr keeps no status, which is not
                ' "-1", so the transaction rolls back.
                arrstrConfirmFnReturn = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrstrConfirmFnReturn(0) = "-1" Then
                    ArrOfArr = objDAL.FnRejectMiscTran(strUnqID, TranHdrValue, TranDetValue, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = ArrOfArr(1)
                End If
            ElseIf strOPRTN = "A" Then  '-- Approve the record
                strDelLdgrXML = ""
                strMsgs = ""
                With objUnAuth
                    '-- InTransaction
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    strTxnFlg = "Y"
                    ' FnApprove returns "1" to "5". "1" runs the approval writes. "2" maps to P014
                    ' and is forced to "-1" so the transaction commits. "3", "4" and "5" map to
                    ' P007, V040 and P008 and roll back.
                    ArrOfArr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If ArrOfArr(0) = "1" Then
                        If strOPRTN = "A" Then
                            FnInsertOffiNoteAttch(TranHdrValue, strMnuID, AllowOverride)
                        End If
                        ' The data-layer approval and then the ledger posting must both return
                        ' "-1" before the unauthorised entry is removed.
                        ArrOfArr = objDAL.FnApproveMiscTran(strUnqID, TranHdrValue, TranDetValue, strDelLdgrXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If ArrOfArr(0) = "-1" Then
                            StrErrMsg = ArrOfArr(1)
                            objILP.ScrXmlCaption = XMLCaption
                            ArrOfArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If ArrOfArr(0) = "-1" Then
                            strMsgs = ""
                            ' Element 2 of the posting result, when not "0", is inserted as the
                            ' parameter of an extra P042 message.
                            If ArrOfArr(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(ArrOfArr(2).ToString(), objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' Removing the unauthorised entry decides between message P003 and
                            ' E002, and its status is the one the commit step below checks.
                            ArrOfArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If ArrOfArr(0) = "-1" Then
                                strErrorCode = "P003"
                            Else
                                strErrorCode = "E002"
                            End If
                        Else
                            StrErrMsg = ArrOfArr(1)
                        End If
                    ElseIf ArrOfArr(0) = "2" Then
                        strErrorCode = "P014"
                        ArrOfArr(0) = "-1"
                    ElseIf ArrOfArr(0) = "3" Then
                        strErrorCode = "P007"
                    ElseIf ArrOfArr(0) = "4" Then
                        strErrorCode = "V040"
                    ElseIf ArrOfArr(0) = "5" Then
                        strErrorCode = "P008"
                    End If
                End With
                ' The message for the approval outcome is appended once here, followed by the P042
                ' line when one was prepared.
                If strErrorCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrorCode, "PROCESS", objTTDepr.FNReadResource(strErrorCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If

            'If Operation Is Confirm or Modify then check for any Unauthorised Operation required
            If ArrOfArr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                ArrOfArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ArrOfArr(0) = "-1" Or strOPRTN = "MC" Then
                    ArrOfArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' A failed queue write appends E002, and its "0" status makes the whole save
                    ' roll back.
                    If ArrOfArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    ArrOfArr(0) = "-1"
                End If
            End If

            ' This one decision commits or rolls back everything written since the transaction
            ' began, and element 1 carries the messages either way.
            If ArrOfArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrstrConfirmFnReturn(0) = "-1"
                arrstrConfirmFnReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrstrConfirmFnReturn(0) = "0"
                arrstrConfirmFnReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrstrConfirmFnReturn

        Catch
            ' Rollback only happens when a transaction was begun, so an exception thrown by the
            ' builders does not attempt it.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- FnBuildMiscTxnHdrDS : Builds the MiscTxnHdr Dataset
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Fills the single MiscTxnHdr row and returns it as attribute-format XML. It also sets
        ' strIGrp, which the later builders and FnSetMiscTran use: NC and GC draw a new number
        ' from the "IGRP" sequence, while MC, A and R reuse the header's FASTxnID. Audit fields
        ' are copied by tag, and R sets only Reject "Y".
        Try
            Dim dst, dstTxn As New DataSet
            Dim drHdrNew As DataRow
            Dim intI As Integer
            drHdrNew = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drHdrNew)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' The new group number is taken before any insert happens, and it serves as both
                ' InsGrpID and FASTxnID of the header row.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dst = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                ' For existing records the transaction ID itself is the group number, so ledger
                ' rows built later match the stored record.
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                .Item("Attach") = dsTranMst.Tables(0).Rows(0).Item("Attach")
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    ' New headers are flagged "I" and modified headers "U"; for A and R the status
                    ' column is left DBNull.
                    .Item("GrdRecStatus") = "I"
                ElseIf strOPRTN = "MC" Then
                    .Item("LstModDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                    .Item("LstModBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("GrdRecStatus") = "U"
                ElseIf strOPRTN = "A" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                ElseIf strOPRTN = "R" Then
                    .Item("Reject") = "Y"
                End If
            End With
            ' The dataset and table names are fixed before serialising, so the XML root and
            ' element names do not depend on how the dataset was created.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim StrData As String = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return StrData
        Catch ex As Exception
            Throw
        End Try
    End Function
    '--------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '---Build the MiscTxnDet dataset
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds one MiscTxnDet row per grid row. Grid rows without an instalment serial get the
        ' next number after the highest serial found among both current and removed rows, and rows
        ' without a transaction ID get one from the "<PrdType>TXN" sequence. Both values are
        ' written back into dsTranDet. Operation IDs come from the per-product lookups.
        Try
            Dim drDetNew As DataRow
            Dim dst, dsTranDetDel As New DataSet
            Dim strTxnType, strGlHdID, strPrdID, strLdgr, strOprID As String
            Dim strAmt As String
            Dim intLastInstNo As Integer
            Dim intI As Integer
            Dim dstTxn As New DataSet
            intLastInstNo = 0
            ' Highest existing serial among grid rows, skipping blanks; e.g. serials "1", "" and
            ' "3" give 3.
            For intI = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intI).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intI).Item("TxnInsGrpSlNo")) > intLastInstNo Then
                        intLastInstNo = dsTranDet.Tables(0).Rows(intI).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next
            intI = 0
            ' Serials of removed rows count too, so a number freed by a deletion is not handed out
            ' again: a removed row with 5 makes the next new row 6.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsTranDetDel = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"), "")
                For intI = 0 To dsTranDetDel.Tables(0).Rows.Count - 1
                    If CInt(dsTranDetDel.Tables(0).Rows(intI).Item("TxnInsGrpSlNo")) > intLastInstNo Then
                        intLastInstNo = dsTranDetDel.Tables(0).Rows(intI).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' Saved before any new numbers are assigned, so FnBuildHdrDS can start from the same
            ' base.
            intFinVal = intLastInstNo
            For intI = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drDetNew = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drDetNew)
                strGlHdID = dsTranDet.Tables(0).Rows(intI).Item("GLHeadID")
                strPrdID = dsTranDet.Tables(0).Rows(intI).Item("PrdID")
                strTxnType = dsTranDet.Tables(0).Rows(intI).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intI).Item("OptnTypeID")
                ' For the first row a supplied BOID becomes the operation ID, and the credit
                ' lookup then runs only for its product-type table; other rows always take the
                ' operation ID from the credit or debit lookup.
                If intI = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intI).Item("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(intI).Item("BOID")
                        dstTxn = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    ElseIf dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Credit" Then
                        dstTxn = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dstTxn.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dstTxn = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dstTxn.Tables(0).Rows(0).Item("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Credit" Then
                        dstTxn = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dstTxn.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dstTxn = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dstTxn.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If
                ' The second table of the lookup holds the product type; it prefixes the
                ' transaction-ID sequence, e.g. type "BRS" uses purpose "BRSTXN".
                strLdgr = dstTxn.Tables(1).Rows(0).Item("PrdType")
                ' The business-operation lookup is keyed by product, GL head, "D" or "C",
                ' operation ID and option type; its first row supplies OptnType and OptnId.
                dst = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHdID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(intI)
                    ' A blank serial gets the next number, e.g. with intLastInstNo at 3 two blank
                    ' rows become 4 and 5; writing it back keeps the ledger rows and the returned
                    ' grid in step.
                    If Trim(dsTranDet.Tables(0).Rows(intI).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intLastInstNo + 1
                        dsTranDet.Tables(0).Rows(intI).Item("TxnInsGrpSlNo") = intLastInstNo + 1
                        intLastInstNo = intLastInstNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intI).Item("TxnInsGrpSlNo")
                    End If
                    ' A new transaction ID is written back to the grid row as well, so
                    ' FnBuildHdrDS and later saves reuse the same ID.
                    If Trim(dsTranDet.Tables(0).Rows(intI).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intI).Item("TxnIDHdr") = FnSetAutoNum(strLdgr & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intI).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intI).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intI).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intI).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intI).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intI).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = dst.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intI).Item("OptnTypeID")
                    .Item("OptnID") = dst.Tables(0).Rows(0).Item("OptnId")
                    ' "Debit" becomes "D" with DrAmt as the amount; every other value becomes "C"
                    ' with CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intI).Item("DrAmt"), dsTranDet.Tables(0).Rows(intI).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intI).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intI).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intI).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC marks every row "NI"; other tags keep the grid's own status, which
                    ' FnBuildHdrDS reads to tell new rows from existing ones.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intI).Item("GrdRecStatus")
                    End If
                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            ' The table is renamed "MiscTxndet" before serialising, so that is the element name
            ' the data layer receives.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            Dim StrData As String = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return StrData
        Catch ex As Exception
            Throw
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '--  FnBuildHdrDS : Function BuildHdrDS Dataset
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds the ledger XML as one <Ledger><NewDataSet>…</NewDataSet></Ledger> fragment per
        ' grid row, concatenated without an outer root; two grid rows give two Ledger elements.
        ' Each fragment holds one header and one detail row linked by HdrUnqID. It reads
        ' transaction IDs from dsMiscDet by row index and strIGrp, so it must follow both other
        ' builders.
        Try
            Dim intLastInstNo, intI, intCount As Integer
            Dim drHdrNew, drOwnDetlNew As DataRow
            Dim strTxnType, strOprID, strGlHdID, strPrdType, strLdgrXML, strPrdID, strOpty1, strNewOp As String
            Dim dsContraCr, dsContraDr, dsTxnOprn, dsTxnOprnr As New DataSet
            Dim dst As New DataSet
            intCount = 0
            intLastInstNo = intFinVal
            ' BRDID is not part of FnInitOwnDetlDS, and adding it a second time to the same table
            ' would throw, so dsOwnDet must be freshly created before each call.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))
            For intI = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drHdrNew = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drHdrNew)
                ' Four lookups per row: the credit and debit operation IDs for the row's product,
                ' and the credit and debit contra operation IDs.
                dsTxnOprn = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intI).Item("PrdID"))
                dsTxnOprnr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intI).Item("PrdID"))
                dsContraCr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraDr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' The product type from the credit lookup names the ledger for both header and
                ' detail and triggers BRDID numbering for "BRS".
                strPrdType = dsTxnOprn.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intCount)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intI).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intI).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intI).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Taken from the detail dataset at the same index, which holds the ID assigned
                    ' or kept by FnBuildMiscTxnDetDS.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intI).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intI).Item("TTNDAcctlsas")
                    If dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        ' A supplied BOID overrides the looked-up operation ID for its row, for
                        ' credits and debits alike.
                        If Trim(dsTranDet.Tables(0).Rows(intI).Item("BOID")) = "" Then
                            .Item("OprID") = dsTxnOprn.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intI).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intI).Item("BOID")) = "" Then
                            .Item("OprID") = dsTxnOprnr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intI).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    ElseIf strOPRTN = "MC" Then
                        ' During modification, rows flagged MI or NI become ledger inserts ("I")
                        ' and all other rows updates ("U").
                        If dsTranDet.Tables(0).Rows(intI).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intI).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        .Item("LstModDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                        .Item("LstModBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    ElseIf strOPRTN = "A" Then
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intI).Item("TxnCyID")
                    ' HdrUnqID numbers the pair from 1, e.g. the third grid row gives 3 on both
                    ' its header and detail row.
                    .Item("HdrUnqID") = intI + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strPrdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' GetTagValue takes the content inside NewDataSet of the one-row header XML; the
                ' Ledger and NewDataSet tags opened here are closed after the detail row is
                ' appended.
                strLdgrXML = strLdgrXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                drOwnDetlNew = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drOwnDetlNew)
                strPrdID = dsTranDet.Tables(0).Rows(intI).Item("PrdID")
                strGlHdID = dsTranDet.Tables(0).Rows(intI).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intI).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intI).Item("OptnTypeID")
                ' The detail lookup uses the operation ID chosen for the header row, so a supplied
                ' BOID carries through to it.
                strOprID = dsOwnHdr.Tables(0).Rows(intCount).Item("OprID")
                dst = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHdID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intCount)
                    ' Each header gets exactly one detail row, hence sub-serial 1.
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dst.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intI).Item("OptnTypeID")
                    .Item("OptnName") = dst.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID takes the grid row's GL head ID here, while the option name and
                    ' settlement values come from the lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intI).Item("GLHeadID")
                    .Item("SetlmntID") = dst.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dst.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intI).Item("DrAmt"), dsTranDet.Tables(0).Rows(intI).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intI).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intI).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intI).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' For "BRS" ledgers, rows flagged MI or NI get a new BRDID from the "BRS"
                    ' sequence of the operating branch.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intI).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intI).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' When the first grid row has a BOID, every later row uses that BOID as its
                    ' contra. The first row, and every row when no BOID is given, takes the
                    ' opposite direction's ID: a credit row gets the debit contra, a debit row the
                    ' credit contra.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intI <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsContraCr.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraCr.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intI).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intI).Item("Narration")
                    .Item("HdrUnqID") = intI + 1
                    ' Serials were already written back into dsTranDet by the detail builder, so
                    ' this normally copies them; only a value of exactly one space takes the
                    ' counter started from intFinVal.
                    If dsTranDet.Tables(0).Rows(intI).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intLastInstNo + 1
                        intLastInstNo = intLastInstNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intI).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML & "</NewDataSet></Ledger>"
                ' Removing the row after serialising keeps each scratch table empty, so the next
                ' row is again added at index 0 (intCount stays 0) and serialised alone.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Function BuildDelXMl : Delete records 
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds ledger fragments for rows removed during modification, in the same per-row Ledger
        ' format as FnBuildHdrDS, but with status "WH", empty HdrUnqID and ValueDt, the row's
        ' existing transaction ID and serial, and the header's FASTxnID. It reuses the scratch
        ' datasets that FnBuildHdrDS leaves empty, and strIGrp.
        Try
            Dim intI, intCount As Integer
            Dim drHdrNew, drOwnDetlNew As DataRow
            Dim strTxnType, strOprID, strGlHdID, strPrdID, strLdgrXML, dsPrd, strLdgr1, strNewOp As String
            Dim dsContraCr, dsContraDr, dsTxnOprn, dsTxnOprnr As New DataSet
            Dim dst As New DataSet
            intCount = 0
            For intI = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drHdrNew = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drHdrNew)
                dsTxnOprn = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intI).Item("PrdID"))
                dsTxnOprnr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intI).Item("PrdID"))
                dsContraCr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraDr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' The product type from the credit lookup names the ledger for the removed row.
                strLdgr1 = dsTxnOprn.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intCount)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intI).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intI).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intI).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intI).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intI).Item("BOID")) = "" Then
                            .Item("OprID") = dsTxnOprn.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intI).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intI).Item("BOID")) = "" Then
                            .Item("OprID") = dsTxnOprnr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intI).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' Every header and detail row in this XML is flagged "WH", which is how the
                    ' ledger call receives removed rows.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intI).Item("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr1
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                drOwnDetlNew = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drOwnDetlNew)
                strPrdID = dsTranDet.Tables(0).Rows(intI).Item("PrdID")
                strGlHdID = dsTranDet.Tables(0).Rows(intI).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intI).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intI).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intCount).Item("OprID")
                dst = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHdID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intCount)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dst.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intI).Item("OptnTypeID")
                    .Item("OptnName") = dst.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike the insert path, OptnID here comes from the business-operation lookup
                    ' instead of the grid's GL head.
                    .Item("OptnID") = dst.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dst.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dst.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intI).Item("DrAmt"), dsTranDet.Tables(0).Rows(intI).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intI).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    ' Contra IDs follow the same rule as in FnBuildHdrDS: the first row's BOID is
                    ' used for later rows, and otherwise the opposite direction's contra is used.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intI <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsContraCr.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraCr.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intI).Item("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intI).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr1
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML & "</NewDataSet></Ledger>"
                ' The rows are removed so the scratch tables are empty again for the next removed
                ' row.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Function FilteredDS : Create DS for Transaction DataTables
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim i As Integer
        Dim dsFiltered, dsTranDetFlt As New DataSet
        Dim dtTranDetFlt As New DataTable
        Dim strTranDetSchema As String
        Dim strSteamToRead As Object
        Dim FilterResult() As Object
        Dim arrTranResult() As Object
        Dim dr As DataRow
        dr = dtTranDetFlt.NewRow
        dsTranDetFlt = dsTranDet.Copy
        strTranDetSchema = dsTranDetFlt.GetXmlSchema.ToString()
        strSteamToRead = New IO.StringReader(strTranDetSchema)
        dsFiltered.ReadXmlSchema(strSteamToRead)
        If dsTranDetFlt.Tables(0).DefaultView.Count <> 0 Then
            dtTranDetFlt = dsTranDetFlt.Tables(0).Copy
        End If
        FilterResult = dsTranDetFlt.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For i = 0 To FilterResult.Length - 1
            arrTranResult = FilterResult(i).ItemArray
            dsFiltered.Tables(0).LoadDataRow(arrTranResult, False)
        Next
        Return dsFiltered
    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Procedure Name : FnInitializesDS
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnInitializesDS()
        ' Recreates the four datasets the builders write into, so each save starts with empty
        ' tables and the row indexes used by the builders begin at 0.
        Try
            Call FnInitMiscHdrDS()
            Call FnInitMiscDetDS()
            Call FnInitOwnHdrDS()
            Call FnInitOwnDetlDS()
        Catch ex As Exception
            Throw
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'OwnHdr - INT_FINOWNLEDGERD
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnInitOwnHdrDS()
        ' Defines the HeaderLdgr columns, all strings, that FnBuildHdrDS and FnBuildDelXMl fill by
        ' name; writing to a column missing here would throw.
        Try
            dsOwnHdr = New DataSet
            Dim DCColOwnHdr As System.Data.DataColumnCollection
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            DCColOwnHdr = dsOwnHdr.Tables(0).Columns
            With DCColOwnHdr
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
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    ' Procedure Name : FnInitOwnDetlDS - OwnDetl - INT_FINOWNLEDGERH
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnInitOwnDetlDS()
        ' Defines the DetailLdgr columns; BRDID is added later by FnBuildHdrDS.
        Try
            dsOwnDet = New DataSet
            Dim DCColOwnDet As System.Data.DataColumnCollection
            dsOwnDet.Tables.Add("DetailLdgr")
            DCColOwnDet = dsOwnDet.Tables(0).Columns
            With DCColOwnDet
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
                ' TokenNo is the only non-string column; the builders always set it to 0.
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
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    ' MiscTxnHdr table
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnInitMiscHdrDS()
        ' Defines the MiscTxnHdr columns; any column that FnBuildMiscTxnHdrDS does not set for the
        ' current tag stays DBNull in the XML it produces.
        Try
            dsMiscHdr = New DataSet
            Dim DCColMiscHdr As System.Data.DataColumnCollection
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            DCColMiscHdr = dsMiscHdr.Tables(0).Columns
            With DCColMiscHdr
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
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    ' INT_MiscTxnDet table
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnInitMiscDetDS()
        ' Defines the MiscTxnDet columns that FnBuildMiscTxnDetDS fills once per grid row.
        Try
            dsMiscDet = New DataSet
            Dim DCColMiscDet As System.Data.DataColumnCollection
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            DCColMiscDet = dsMiscDet.Tables(0).Columns
            With DCColMiscDet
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
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'INT_tFASTxnDet table
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnInitFASDS()
        ' Recreates the one-table FASDet dataset that FnBuildFASDet fills with a single row.
        Try
            dsFasDet = New DataSet
            Dim DCColFASDet As System.Data.DataColumnCollection
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            DCColFASDet = dsFasDet.Tables(0).Columns
            With DCColFASDet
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
    ''' Fills one FASDet row from the branch, the header copy's business date and FASTxnID, the user
    ''' and the login date. For a new entry it runs before the group number is generated, so
    ''' FASTxnID is the value the screen sent.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewRow As DataRow
            drNewRow = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drNewRow)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            Dim StrData As String = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return StrData
        Catch
            Throw
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Function FnView : Modified, View screens
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnView(ByVal XMLStr As String) As String()
        ' Re-parses the message and routes V and M through key validation and FnFetchDetls, and G,
        ' U and H through FnFetchHDU; for any other tag the returned array holds only Nothing.
        Try
            Dim arrfnView(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    ' Key validation must return "-1" before the record is loaded; otherwise its
                    ' own status and XML are returned.
                    arrfnView = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If arrfnView(0) = "-1" Then
                        arrfnView = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    arrfnView = FnFetchHDU(XMLStr)
            End Select
            Return arrfnView
        Catch
            Throw
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Function Fnprint : Print screen
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        ' Prints the voucher list for the current transaction. It validates business rules unless
        ' override is allowed, then builds "Name=value" report parameters from the ordered
        ' parameter list, gets a report URL and returns it in TBLCONTROLDEF with a P010 message
        ' naming the transaction. It reuses strUnqID and strTNameHdr from the calling entry point.
        Try
            Dim strReceiptNumber As String
            Dim strParamFld(), strParamTbl() As String
            Dim strRprtUrl As String = ""
            Dim strParamNa() As String
            Dim ArrOfArr(2), ArrP(3), arrstrViewMSG() As String

            Dim dsVchDet, dsRepParam, dsAC As New DataSet
            Dim strVchr, strVchNo, strCurDate, newXML As String
            Dim StrMsg As String
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' The browser language replaces strLang here, and the message and resource lookups
            ' that follow use it.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCurDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strReportId As String = "VchrLst"
            Dim strXMLStr As String = objTTDepr.FnDSToXML(dsOM)
            Dim ArrDSValues, arrstrLSASReturnVal, arrstrLSASReturnVal1 As String()
            Dim intI As Integer
            Dim dsNewXml As DataSet
            dsNewXml = New DataSet
            ' The second column of TBLCONTROL holds an XML dataset; its first table must have at
            ' least two rows, because both Rows(0) and Rows(1) are filled below.
            dsNewXml = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsNewXml.Tables(0).TableName = "TBLCONTROL"
            dsNewXml.Tables(0).Columns.Add("VchrDt")
            dsNewXml.Tables(0).Columns.Add("VchrType")
            dsNewXml.Tables(0).Columns.Add("FromDate")
            dsNewXml.Tables(0).Columns.Add("OptionType")
            dsNewXml.Tables(0).Columns.Add("ToDate")
            dsNewXml.Tables(0).Columns.Add("FromNo")
            dsNewXml.Tables(0).Columns.Add("ToNo")

            ' Both rows get the same filter: the business date as voucher date, type "JVP", option
            ' "ALL" and the transaction ID as FromNo, with the date range and ToNo left empty.
            dsNewXml.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsNewXml.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsNewXml.Tables(0).Rows(0).Item("FromDate") = ""
            dsNewXml.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsNewXml.Tables(0).Rows(0).Item("ToDate") = ""
            dsNewXml.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsNewXml.Tables(0).Rows(0).Item("ToNo") = ""
            dsNewXml.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsNewXml.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsNewXml.Tables(0).Rows(1).Item("FromDate") = ""
            dsNewXml.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsNewXml.Tables(0).Rows(1).Item("ToDate") = ""
            dsNewXml.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsNewXml.Tables(0).Rows(1).Item("ToNo") = ""

            ' With override allowed, business-rule validation is skipped and the status is set to
            ' proceed.
            If AllowOverride <> "True" Then
                ArrOfArr = objbr.FnBrValidation(strMnuID, strXMLStr, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                ArrOfArr(0) = "-1"
            End If

            ' Only a "0" from validation stops printing, and the validation's own array is then
            ' returned; any other status goes on to the report.
            If ArrOfArr(0) <> 0 Then
                ArrOfArr(0) = "-1"
                ArrOfArr = objReports.FnGetParamByOrder(strUnqID, strReportId)
                If ArrOfArr(0) = "-1" Then
                    dsRepParam = objTTDepr.FnXMLToDS(ArrOfArr(1), "")
                    ' The three parameter arrays are sized to the number of parameter rows.
                    ReDim strParamNa(dsRepParam.Tables(0).Rows.Count - 1)
                    ReDim strParamFld(dsRepParam.Tables(0).Rows.Count - 1)
                    ReDim strParamTbl(dsRepParam.Tables(0).Rows.Count - 1)
                    For intI = 0 To dsRepParam.Tables(0).Rows.Count - 1
                        strParamNa(intI) = dsRepParam.Tables(0).Rows(intI).Item("ParameterName")
                        strParamTbl(intI) = dsRepParam.Tables(0).Rows(intI).Item("ParamTblName")
                        strParamFld(intI) = dsRepParam.Tables(0).Rows(intI).Item("ParameterField")
                        ' strXMLStr is reused for the parameter section letter: "D" reads from
                        ' dsNewXml, "H" from the entity collection, "X" uses strRprtUrl (still
                        ' empty at this point) and "V" uses the row's literal ParamValue. E.g.
                        ' name FromNo, section D, field FromNo gives "FromNo=125".
                        strXMLStr = dsRepParam.Tables(0).Rows(intI).Item("ParamSection")
                        If strXMLStr = "D" Then
                            strParamNa(intI) = strParamNa(intI) & "=" & FnGetFldValues(dsNewXml, strParamTbl(intI), strParamFld(intI))
                        ElseIf strXMLStr = "H" Then
                            strParamNa(intI) = strParamNa(intI) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strParamFld(intI))
                        ElseIf strXMLStr = "X" Then
                            strParamNa(intI) = strParamNa(intI) & "=" & strRprtUrl
                        ElseIf strXMLStr = "V" Then
                            strParamNa(intI) = strParamNa(intI) + "=" + dsRepParam.Tables(0).Rows(intI).Item("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report call; the Finally block closes it
                    ' again.
                    objTxn.FuncCloseConnection(strUnqID)
                    strRprtUrl = objViewReport.ViewReport(strUnqID, strReportId, strUsrID, strParamNa, Nothing, Nothing)
                    ArrOfArr(0) = "-1"
                    ' The report URL goes back to the screen in TBLCONTROLDEF, and the P010
                    ' message carries "Receipt Number" followed by the transaction ID.
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strRprtUrl
                    strReceiptNumber = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNumber, "")
                    ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' A failed parameter lookup returns "0" with message V002.
                    ArrOfArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return ArrOfArr
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns the named field from the first row of the table whose name matches exactly; a blank
    ''' or whitespace value becomes the literal "Null". When no table matches, the function ends
    ''' without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim strFieldValue As Object
            Dim i As Integer
            For i = 0 To Ds.Tables.Count - 1
                If (Ds.Tables(i).TableName = TableName) Then
                    strFieldValue = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(strFieldValue)) = 0 Then
                        strFieldValue = "Null"
                    End If
                    Return strFieldValue
                End If
            Next
        Catch
            Throw
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    ''-- Function FnFetchDetls : while loading for the first time (coming from browse grid)
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        ' Loads a stored transaction for V or M. V puts the selected rows into the grid XML and
        ' loads the record-status values. M loads the unauthorised copy through FnChkRtnDS, even
        ' when the select returns "0". The tail maps the outcome: "-1" returns the XML, "6" gives
        ' P009, element 2 "0" passes the prepared XML through, and anything else gives P019 for V
        ' or V017 otherwise.
        Try
            Dim arrstrRetrieveFnReturn(2), arrstrDatasetReturn(2) As String
            Dim ArrOfArr(2) As String
            Dim dsTran, dsTranMst, dsTranDet, temp As New DataSet
            Dim strIBTNo, strFasID, strBusinessDate, strTxnNo As String
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"
                ' A blank IBT number becomes "0" so the composite key matches the one used when
                ' the record was saved.
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strFasID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")

                strBusinessDate = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                ' Selects by operation, menu, transaction ID and business date; the loaded rows
                ' come back as XML in element 1.
                arrstrRetrieveFnReturn = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFasID, strTxnNo, strBusinessDate, "0")
                If arrstrRetrieveFnReturn(0) = "-1" Then
                    If strOPRTN = "V" Then
                        dsTran = objTTDepr.FnXMLToDS(arrstrRetrieveFnReturn(1), "")
                        dsTran.Tables(0).TableName = "ITEMDET"
                        ' The header-level columns are dropped so the grid XML holds only per-row
                        ' data, as in FnFetchFrmDB.
                        dsTran.Tables(0).Columns.Remove("FASTxnID")
                        dsTran.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTran)
                        strScrMVal = strIBTNo & "|" & strFasID & "|" & strBusinessDate
                        ' Loads the record-status values for key "IBTNo|FASTxnID|BusnDt" into the
                        ' entity collection before the XML is rebuilt.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        arrstrRetrieveFnReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And arrstrRetrieveFnReturn(0) = "-1" Then
                        strScrMVal = strIBTNo & "|" & strFasID & "|" & strBusinessDate
                        arrstrRetrieveFnReturn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If arrstrRetrieveFnReturn(0) = "-1" Then
                            ' Element 1 of the unauthorised fetch holds the stored screen XML,
                            ' which FnChkRtnDS unpacks into dsOM.
                            arrstrRetrieveFnReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(arrstrRetrieveFnReturn(1), ""), XMLstr, "")
                        End If
                    Else
                        ' Any other tag with a successful select yields "0", message V038 and
                        ' element 2 "0", which the mapping below passes through as prepared.
                        arrstrRetrieveFnReturn(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        arrstrRetrieveFnReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        arrstrRetrieveFnReturn(2) = "0"
                    End If
                Else
                    ' For M, a "0" from the select still lets the unauthorised copy be loaded.
                    If strOPRTN = "M" And arrstrRetrieveFnReturn(0) = "0" Then
                        strScrMVal = strIBTNo & "|" & strFasID & "|" & strBusinessDate
                        arrstrRetrieveFnReturn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If arrstrRetrieveFnReturn(0) = "-1" Then
                            arrstrRetrieveFnReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(arrstrRetrieveFnReturn(1), ""), XMLstr, "")
                        End If
                    End If
                End If
            End With
            If arrstrRetrieveFnReturn(0) = "-1" Then
                ArrOfArr(0) = "-1"
                ArrOfArr(1) = arrstrRetrieveFnReturn(1)
            ElseIf arrstrRetrieveFnReturn(0) = "6" Then
                ArrOfArr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf arrstrRetrieveFnReturn(2) = "0" Then
                ArrOfArr(0) = "0"
                ArrOfArr(1) = arrstrRetrieveFnReturn(1)
            Else
                ArrOfArr(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ArrOfArr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a stored copy by the HDU_PK_ID key: G reads a draft and U an unauthorised entry, both
    ''' unpacked by FnChkRtnDS. H fetches nothing, so its status stays Nothing and always ends with
    ''' Err013. A missing key, or any non-"-1" result, appends Err012, Err013 or Err011 by tag and
    ''' returns the rebuilt XML.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim dtH, dtc, dtd, dte As DataTable
            Dim ds, ds1 As DataSet
            Dim ArrOfArr(2), arrFncTxnValue(2), arrSweepInMstDS, arrstrDatasetReturn(2) As String
            dte = New DataTable("FAS_tDayTrans")
            ds = New DataSet
            ds1 = New DataSet
            dtH = New DataTable(strTNameHdr)
            dtc = New DataTable("TBLCONTROL")
            dtd = New DataTable("TBLCONTROLDEF")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            ' With no key there is nothing to load, so the status is "0" and the tag-specific
            ' error below is appended.
            If strKeyID <> "" Then  '---- KeyID Is Present Hence Processing Can Be Carried Out
                Select Case strOPRTN
                    Case "G"
                        '------------------ Get Draft Details ------------------------
                        arrFncTxnValue = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If arrFncTxnValue(0) = "-1" Then
                            arrFncTxnValue = FnChkRtnDS(objTTDepr.FnXMLToDS(arrFncTxnValue(1), ""), XMLstr, strOPRTN)
                        End If
                        '-------------------------------------------------------------
                    Case "U"
                        '------------------ Read UnAuthorise Information -------------------------
                        arrFncTxnValue = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If arrFncTxnValue(0) = "-1" Then
                            arrFncTxnValue = FnChkRtnDS(objTTDepr.FnXMLToDS(arrFncTxnValue(1), ""), XMLstr, strOPRTN)
                        End If
                        '-------------------------------------------------------------------------
                    Case "H"
                End Select
            Else
                arrFncTxnValue(0) = "0" : arrFncTxnValue(1) = XMLstr
            End If
            '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            If arrFncTxnValue(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                arrFncTxnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Return arrFncTxnValue
        Catch
            Throw
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Procedure Name : Function FnSetUnAuthorise
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        ' Records the saved screen XML as unauthorised under the current menu and composite key
        ' strScrMVal, which the caller must set first. MC updates an existing entry when one is
        ' found and inserts otherwise. When a parent menu is set and has no entry for the key, the
        ' parent entry with _ParentXML is inserted first, and a failed parent insert skips the own
        ' insert. Every failed insert is normalised to "0".
        Try
            Dim arrFncUnAuth() As String
            Dim arrFncTxnDt() As String
            Dim ArrPrntReturn(2) As String
            arrFncUnAuth = New String(2) {}
            arrFncTxnDt = New String(2) {}
            With objUnAuth
                .FuncInitComp()
                ' FnSetMiscTran passes strLogDtTime and strUsrID positionally, so ModDt receives
                ' the date-time and ModBy the user used by the update call.
                If Oprtn = "MC" Then
                    arrFncTxnDt = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' "0" from the fetch means no entry exists yet for this menu and key, so one
                    ' has to be inserted.
                    If arrFncTxnDt(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            arrFncTxnDt = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If arrFncTxnDt(0) = "0" Then
                                arrFncUnAuth = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If arrFncUnAuth(0) = "-1" Then
                                    arrFncUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If arrFncUnAuth(0) <> "-1" Then
                                        arrFncUnAuth(0) = "0"
                                    End If
                                Else
                                    arrFncUnAuth(0) = "0"
                                End If
                            Else
                                arrFncUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If arrFncUnAuth(0) <> "-1" Then
                                    arrFncUnAuth(0) = "0"
                                End If
                            End If
                        Else
                            arrFncUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrFncUnAuth(0) <> "-1" Then
                                arrFncUnAuth(0) = "0"
                            End If
                        End If
                    Else
                        ' An existing entry is updated with the new XML and modifier; its result
                        ' is returned without normalisation.
                        arrFncUnAuth = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' For NC and GC no own-menu lookup is made; the parent check decides whether
                    ' one or two entries are inserted.
                    If _ParentMnuId <> "" Then
                        arrFncTxnDt = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If arrFncTxnDt(0) = "0" Then
                            arrFncUnAuth = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If arrFncUnAuth(0) = "-1" Then
                                arrFncUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If arrFncUnAuth(0) <> "-1" Then
                                    arrFncUnAuth(0) = "0"
                                End If
                            Else
                                arrFncUnAuth(0) = "0"
                            End If
                        Else
                            arrFncUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrFncUnAuth(0) <> "-1" Then
                                arrFncUnAuth(0) = "0"
                            End If
                        End If
                    Else
                        arrFncUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If arrFncUnAuth(0) <> "-1" Then
                            arrFncUnAuth(0) = "0"
                        End If
                    End If
                End If
            End With
            Return arrFncUnAuth
        Catch
            Throw
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Procedure Name : Function FnSetDraft - Fn to save data in xml data type 
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        ' Saves the screen as a draft in its own RepeatableRead transaction. It inserts when
        ' HDU_PK_ID is empty and updates that draft otherwise, then commits with P005 or rolls
        ' back with P026. It closes the connection itself, and the calling entry point's Finally
        ' closes it again.
        Try
            Dim ArrDraftValues(2) As String
            Dim strKeyId As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The whole current dataset is stored as the draft XML, so reopening the draft
            ' restores every table.
            Dim strXMLStr As String = objTTDepr.FnDSToXML(dsOM)
            ' The draft is filed under "IBTNo|FASTxnID|BusnDt", the same key format the
            ' unauthorised queue uses.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)  '-- Begin Txn
            strTxnFlg = "Y"
            strKeyId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strKeyId = "" Then
                    ArrDraftValues = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXMLStr, strUsrID, strLogDtTime)
                Else
                    ArrDraftValues = .FnUpdateDraft(strUnqID, strKeyId, strDispFld, strXMLStr, strUsrID, strLogDtTime)
                End If
            End With
            ' Only "-1" commits; any other status rolls back and is reported with P026 while
            ' keeping the draft call's status.
            If ArrDraftValues(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                ArrDraftValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                ArrDraftValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return ArrDraftValues
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Procedure Name : Function FnChkRtnDS 
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        ' Replaces dsOM with a stored screen: the first cell of the first row of DS holds that
        ' screen's XML. The current HDU_PK_ID is kept so the loaded copy stays linked to its
        ' stored entry. For M, U and H the record-status values are loaded as well. If DS has no
        ' table or no row, all three elements come back as Nothing.
        Try
            Dim ArrOfArr(2) As String
            Dim XmlStrVal, strKeyID As String
            Dim DSTmp As New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key is read before dsOM is replaced, because the stored XML carries its own
            ' value.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    XmlStrVal = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(XmlStrVal, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            ArrOfArr(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then ' Is Record Getting Edited
                                ' For U the composite key is rebuilt from the loaded record, since
                                ' no earlier step of that path has set it.
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                                ' Loads the record-status values for the key into the entity
                                ' collection before the XML is rebuilt.
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' Stored XML without rows, or without tables, returns "0" with the
                            ' current screen's XML.
                            ArrOfArr(0) = "0"
                            ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        ArrOfArr(0) = "0"
                        ArrOfArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return ArrOfArr
        Catch
            Throw
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Procedure Name : Function InitDSForFAS
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnInitDSForFAS()
        ' Recreates the TransactionDetails table that FnBuildFASRecs fills, so its row indexes
        ' start at 0.
        Try
            DsFas = New DataSet
            Dim DCColFAS As System.Data.DataColumnCollection
            DsFas.Tables.Add("TransactionDetails")
            DCColFAS = DsFas.Tables(0).Columns
            With DCColFAS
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
        Catch
            Throw
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Procedure Name : Function FnBuildFASRecs - FAS records 
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Adds one FAS row per grid row with voucher type and origin "JVSO", the grid row's
        ' product, GL head, account, branch and value date, the business date as availability date
        ' and the branch currency. Both amounts are copied as they stand, and "Debit" becomes "D"
        ' while anything else becomes "C".
        Try
            Dim drNewRow As DataRow
            Dim intI As Integer = 0
            For intI = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drNewRow = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drNewRow)
                With DsFas.Tables(0).Rows(intI)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "JVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intI).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intI).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intI).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intI).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intI).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intI).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intI).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intI).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intI).Item("Narration")
                    .Item("InitFrom") = "JVSO"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next
            Dim StrData As String = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return StrData
        Catch
            Throw
        End Try
    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Function FnGenID : Generates IDs for Datasets
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strNewValue As String
            Dim dsValue As New DataSet
            Dim DSGen As New DataSet
            With objSeqGen
                dsValue = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsValue.Tables.Count > 0 Then
                    If dsValue.Tables(0).Rows.Count > 0 Then
                        strNewValue = dsValue.Tables(0).Rows(0).Item("Value")
                        Return strNewValue
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strReturnedID As String
            Dim strNewValue As String
            Dim dsValue As New DataSet
            Dim DSNew As New DataSet
            With objSeqGen
                DSNew = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If DSNew.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strReturnedID = DSNew.Tables(0).Rows(0).Item("Value")
                Else
                    strReturnedID = strCurVal
                End If
                Return strReturnedID
            End With
        Catch
            Throw
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Function FnSetAutoNum : It will handles both the generation of numbers and Setting of numbers used internally
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        ' Draws the next value of a sequence for a purpose and branch, then confirms it with
        ' SetNextValue. If that reply has Changed "1", its Value is returned, otherwise the drawn
        ' value; e.g. drawn "101" with reply Changed "1", Value "102" gives "102". With no table
        ' or row in the first reply the function returns Nothing. It keys the sequence calls by
        ' the strUnqID field.
        Try
            Dim strGeneratedNum, strReturnedID As String
            Dim dsValues As New DataSet
            Dim dsNew As New DataSet
            With objSeqGen
                dsValues = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsValues.Tables.Count > 0 Then
                    If dsValues.Tables(0).Rows.Count > 0 Then
                        strGeneratedNum = dsValues.Tables(0).Rows(0).Item("Value")
                        dsNew = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strGeneratedNum, strPurpose, "", strBrID), "")
                        If dsNew.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsNew.Tables(0).Rows(0).Item("Value")
                        Else
                            Return strGeneratedNum
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '-- Procedure Name :Function FnAssignToDS
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds the column as a string column when missing, then writes the value into every row of
        ' the first table. An empty value writes nothing, so "" cannot clear a column: an existing
        ' value stays and a new column stays DBNull.
        Try
            If DSet.Tables(0).Columns.Contains(ItmName) = False Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            Dim i As Integer
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString()
            Next
        Catch
            Throw
        End Try
    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    ' Procedure Name : Function FnRtnXMLForApprvl
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function FnRtnXMLForApprvl() As String
        Try
            dsApproval = New DataSet
            Dim DCAproval As System.Data.DataColumnCollection
            Dim drNewRow As DataRow
            Dim arrDS(2), strRtn As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                DCAproval = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With DCAproval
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
            drNewRow = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(drNewRow)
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
            strRtn = objTTDepr.FnDSToXML(dsApproval)
            Return strRtn
        Catch
            Throw
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------
    '---Function FnSetTaskGrp
    '-------------------------------------------------------------------------------------------------
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        ' For N and NC sets evTASKNAME; strXMLStr is Nothing here and VB concatenation treats it
        ' as empty, so the stored value is exactly "HideKeyFlds", as in FnFetchFrmDB.
        Dim strXMLStr, strTableName As String
        Try
            strTableName = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strXMLStr & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function
End Class
