' Serves a miscellaneous-transaction screen. Each public entry point unpacks the request XML into
' the entry-variable collection ColnEntVar and the DataSet dsOM, then opens a connection named by
' user, menu and timestamp, and branches on the operation tag. Fetch paths load a saved record, a
' draft or a pending unauthorised copy back into the screen XML. Save paths validate, build
' header, detail, ledger and FAS XML from the grid rows, and write them in one transaction,
' storing a pending copy when authorisation applies. The private helpers read class fields that
' the public methods fill (strOPRTN, strUnqID, strBrId, dsOM and the builder DataSets), so a
' public entry point has to run first on the same instance. Results are string arrays whose first
' slot is "-1" for success and "0" for failure, with the re-serialised screen XML in the second.
Imports System.Xml
Imports System.Data
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
''' <summary>
''' Request state lives in the fields below and every call overwrites it, so one instance must serve
''' only one request at a time.
''' </summary>
Public Class OM_MiscTrans_CPVSO

    '######################################################################
    '#
    '# Project Name    : Financial Accounting System
    '# Created Date    : 08-Jan-2009 [DD-MMM-YYYY]
    '# Brief Desc      : These functions are used for
    '#                   processing(Insert/Update/Approve/Reject/Authorize) the Misc Transaction CPVSO
    '#
    '#######################################################################

    'Object Creation
    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' Reads and changes entry variables in ColnEntVar, and supplies the auto-approval, list and
    ''' record-status services used below.
    ''' </summary>
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objBL As New BL.BL_MiscTrans_CPVSO
    Dim objDAL As New DAL.DAL_MiscTrans_CPVSO
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Owns the connections and transactions, keyed by strUnqID; every begin, commit, rollback and
    ''' close in this class names that key.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' Pending-authorisation store. FnSetUnAuthorize writes to it, approve and reject clear it, and
    ''' FnFetchDetls and FnFetchHDU read it back.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report


    'Variable Declaration
    Dim dsOM As DataSet
    ''' <summary>
    ''' FuncGetXMLString fills this from the request. Values such as evOprtnTag and evBrId are read
    ''' from it, and FnChngEntColValues writes some back before FuncSetXMLString re-serialises it
    ''' with dsOM.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection


    ''' <summary>
    ''' Default language for resource messages. Fnprint replaces it from evUsrBrwLang, and the new
    ''' value stays in force for later calls on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to Y wherever a transaction may be open, so the Catch blocks of FnSetMiscTran and
    ''' FnSetDraft know to roll back. No line in the class assigns it any value other than Y.
    ''' </summary>
    Dim strTxnFlg As String

    ''' <summary>
    ''' HDU_PK_ID of the draft or pending record the screen was loaded from. FnFetchHDU uses it to
    ''' fetch that record, and after a GC save FnSetMiscTran deletes the draft it names.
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
    ''' Concatenation of user ID, menu ID and evDateTime, e.g. U1, M5 and T9 give U1M5T9. It names
    ''' the connection opened by FuncCreateConnection and is passed to every data-access call so
    ''' they share that connection and its transaction.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Name of the header table inside dsOM. FnFetchFrmDB, FnLSASMSG, FnSetToDB and FnDeleteFrmDB
    ''' set it before any helper indexes dsOM.Tables(strTNameHdr).
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    ''' <summary>
    ''' Display field handed to the draft and pending-record stores; every path that uses it sets it
    ''' to an empty string first.
    ''' </summary>
    Dim strDispFld As String
    Dim strCyId As String


    ''' <summary>
    ''' FAS transaction rows. FnInitDSForFAS recreates it before FnBuildFASRecs adds one row per
    ''' grid line, because the builder indexes rows from 0.
    ''' </summary>
    Dim DsFas As DataSet = New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As XmlDocument = New XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Group number of the transaction: FnBuildMiscTxnHdrDS generates a new one for NC and GC and
    ''' reuses FASTxnID otherwise. The ledger builders, the post-insert key and the approval XML
    ''' then read it.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' Ledger header and detail builders. FnBuildHdrDS and then FnBuildDelXMl fill them and empty
    ''' them again one row at a time.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    ''' <summary>
    ''' Header and detail rows sent to the misc-transaction insert, modify, approve and reject
    ''' calls. FnInitializesDS recreates them on every save.
    ''' </summary>
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Largest TxnInsGrpSlNo seen by FnBuildMiscTxnDetDS before it numbered blank rows;
    ''' FnBuildHdrDS starts its own counter j from this value.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Record key of the form IBTNo|FASTxnID|BusnDt, e.g. 0|57| followed by the business date. The
    ''' draft and pending-authorisation stores find records by it, so every path assembles it the
    ''' same way before calling them.
    ''' </summary>
    Dim strScrMVal As String = ""

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse and copied to the business layer before its
    ''' validations run.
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
    ''' Caption copied to the business layer and to the instant-ledger poster before they build
    ''' messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

    Dim _ParentScrId As String

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Dim _ParentMnuId As String
    ''' <summary>
    ''' When set, FnSetUnAuthorize also files a pending record under this parent menu for the same
    ''' key, using ParentXML as its body, provided the parent has none yet.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Dim _ParentXML As String
    ''' <summary>
    ''' Body stored with the parent menu's pending record; read only when ParentMnuId is not empty.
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
    ''' Loads the screen either for a new entry (N) or, through FnView, for view, modify, draft,
    ''' pending and history tags. On success it re-parses the result and, for existing records,
    ''' copies the record's edit status and last-modified details into the entry variables.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            '-------------------------------------------------------------
            'Function Name  : FnFetchFrmDB 
            'Params         : XMLStr,AllowOverride
            'Purpose        : For getting XMLString from DB
            'Created Date   : 08-Jan-2009
            '-------------------------------------------------------------

            Dim Rtn() As String = New String(2) {}
            ' Holds answers from the IBT lookup and the record-status lookup, so Rtn keeps the
            ' overall outcome.
            Dim Rtn1() As String = New String(2) {}
            Dim ArrData(2) As String
            Dim dsdata As DataSet = New DataSet

            '''''''Extracting the DataEntry(ColnEntVar) and DataSet(dsOM) from XMLStr

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' The helpers read these fields rather than the XML, so this block is repeated in each
            ' public entry point before any dispatch.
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

            ' Connection key; the connection opened next is closed in Finally even when an
            ' exception escapes.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ''Extracting the parameters
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN

                Case "N"
                    ' New entries start with FASTxnID 0; the real group number is only generated
                    ' when the record is saved.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    ' Entry variable that the screen reads; HideKeyFlds is the same value
                    ' FnSetTaskGrp writes for N and NC.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")

                    ' The header's cashamt becomes the control credit amount the screen starts
                    ' from.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")
                    ' ArrData(1) holds XML whose first row gives the default product, GL head,
                    ' account, transaction type and option type for this menu.
                    ArrData = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If ArrData(0) = "-1" Then
                        dsdata = objTTDepr.FnXMLToDS(ArrData(1), "")
                        dsdata.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsdata.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsdata.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsdata.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsdata.Tables("ITEMDET").Rows(0).Item("AcctID")
                        ' The source column is spelled OptiontypeId, unlike the screen column it
                        ' fills.
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsdata.Tables("ITEMDET").Rows(0).Item("OptiontypeId")
                        Rtn(0) = "-1"
                        Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        Rtn(0) = "0"
                        Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' A non-zero IBT number triggers key validation and then loads that transfer's
                    ' lines into the grid XML. Rtn is replaced, so the GL-head outcome above no
                    ' longer decides the result.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        Rtn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If Rtn(0) = "-1" Then
                            Dim strIBTNo As String = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            Dim strBusnDt As String = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            Dim DSItemDetl As New DataSet
                            Rtn1 = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            If Rtn1(0) = "-1" Then
                                DSItemDetl = objTTDepr.FnXMLToDS(Rtn1(1), "")
                                DSItemDetl.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped from the grid rows because the
                                ' header already carries them.
                                DSItemDetl.Tables(0).Columns.Remove("FASTxnID")
                                DSItemDetl.Tables(0).Columns.Remove("BusnDt")
                                ' Grid lines travel as attribute-format XML inside TranDet_GrdXml,
                                ' which FnSetMiscTran later parses back into rows.
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DSItemDetl)
                                Rtn(0) = "-1"
                                Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                Rtn(0) = "0"
                                Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        ' With no IBT number the result is set to -1 here, whatever the GL-head
                        ' lookup returned.
                        Rtn(0) = "-1"
                        Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                Case "V", "M", "H", "G", "U"

                    ' FnView re-parses the same request and branches on the strOPRTN already set
                    ' above.
                    Rtn = Me.FnView(XMLStr)

            End Select

            If Rtn(0) = "-1" Then

                ' Re-parsing Rtn(1) refreshes ColnEntVar and dsOM from what the branch produced,
                ' so the status lookup below sees the loaded record's FASTxnID.
                objXMLMsg.FuncGetXMLString(Rtn(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                If strOPRTN <> "N" Then
                    Dim DSRecStat As New DataSet
                    ' Only existing records have a status row. Its SendToEdit, LstModBy and
                    ' LstModDt become entry variables the screen shows.
                    Rtn1 = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If Rtn1(0) = "-1" Then
                        DSRecStat = objTTDepr.FnXMLToDS(Rtn1(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DSRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DSRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DSRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                End If

                Rtn(0) = "-1"
                Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If

            ' A tag matching no case leaves every slot Nothing, which fails the -1 test above, so
            ' the array is returned empty.
            Return Rtn

        Catch

            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Same dispatch as FnSetToDB, except that the save tags only look up a reference number for
    ''' the current FASTxnID; drafts and printing use the same helpers.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim Rtn() As String = New String(2) {}

            ''Extracting the parameters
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

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN

                Case "NC", "MC", "A", "GC", "R"

                    ' Rtn(0) receives the lookup's own answer rather than a -1/0 flag, and Rtn(1)
                    ' receives the FASTxnID as text.
                    Rtn(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    Rtn(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString

                Case "NF", "GF"

                    ' FnSetDraft opens and commits its own transaction on the connection opened
                    ' above.
                    Rtn = Me.FnSetDraft(XMLStr)

                Case "P"

                    Rtn = Me.Fnprint(XMLStr, AllowOverride)

            End Select


            Return Rtn

        Catch

            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function


    ''' <summary>
    ''' Main save entry. NC, MC, GC, A and R pass through FnConfirm to validation and FnSetMiscTran,
    ''' NF and GF store a draft, and P prints.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try

            Dim Rtn() As String = New String(2) {}

            ''Extracting the parameters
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
            ' FnSetMiscTran and FnSetDraft begin their transactions on this connection; Finally
            ' closes it after they return or throw.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN

                Case "NC", "MC", "A", "GC", "R"

                    ' AllowOverride is passed on to the instant-ledger insert inside
                    ' FnSetMiscTran.
                    Rtn = Me.FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"

                    Rtn = Me.FnSetDraft(XMLStr)

                Case "P"
                    Rtn = Me.Fnprint(XMLStr, AllowOverride)

            End Select


            Return Rtn

        Catch

            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a transaction (tag D) inside one read-committed transaction. An approved record also
    ''' loses its instant-ledger entry; an unapproved one must first pass the send-to-edit check.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            '------------------------------------------------------------------------
            'Function Name  : FnDeleteFrmDB 
            'Params         : XMLStr, AllowOverride
            'Purpose        : For Deleting the Misc Transaction
            'Created Date   : 08-Jan-2009
            '------------------------------------------------------------------------

            Dim Rtn() As String = New String(2) {}

            ''Extracting the parameters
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

            'Populating the UnqID which will be used in Other Functions
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Begun before any delete so the pending-record, master and ledger removals commit or
            ' roll back together.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AsReadCommitted)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' Key of the pending-authorisation rows removed below, built exactly as FnSetMiscTran
            ' builds it on save.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            Select Case strOPRTN

                Case "D"

                    'Checking the record status if the record is Approved then only the record will be
                    'send to the temp table so that it can be able to reject
                    Rtn(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    ' FnMiscTxnApprvdChk fills only Rtn(0). A -1 leads down the approved path,
                    ' which removes the ledger entry as well as the master.
                    If Rtn(0) = "-1" Then
                        ' Pending rows go first, then the master, then the ledger entry; each step
                        ' runs only if the previous one returned -1.
                        Rtn = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If Rtn(0) = "-1" Then
                            Rtn = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If Rtn(0) = "-1" Then
                                'Instant Ledger Delete
                                Rtn = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                ' On success the P002 message becomes the running message; on
                                ' failure the ledger call's text replaces it and the flag becomes
                                ' 0.
                                If Rtn(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    Rtn(1) = StrErrMsg
                                Else
                                    StrErrMsg = Rtn(1)
                                    Rtn(0) = "0"
                                End If
                            End If

                        End If
                    Else
                        ' Records that are not approved take this check instead. Their master is
                        ' deleted but no ledger delete is attempted.
                        Rtn(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        'Handling success and failure of this check will be taken care based
                        'on the Difference in rows and also handled in Dal saying that it is the last authorizer and
                        'the record was modified by same guy else records were modified
                        If Rtn(0) = "-1" Then
                            Rtn = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If Rtn(0) = "-1" Then
                                Rtn = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If Rtn(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = Rtn(1)
                                    Rtn(0) = "0"
                                End If
                            End If
                        Else
                            ' A failed send-to-edit check leaves Rtn(0) other than -1, so the
                            ' rollback below runs.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If

                    ' The single commit point: any step that did not end with -1 rolls back every
                    ' earlier delete.
                    If Rtn(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If

            End Select

            ' Rtn(1) is overwritten with the screen XML, so step errors reach the caller only
            ' through the messages collected in StrErrMsg.
            Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return Rtn

        Catch ex As Exception
            ' Rolled back before rethrowing; Finally still closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' UI event hook. It re-parses the request, applies FnSetTaskGrp and always returns -1 with the
    ''' re-serialised XML; no connection is opened.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim Rtn() As String = New String(2) {}
            Dim Rtn1() As String = New String(2) {}
            Dim DSet As New DataSet

            Rtn1(0) = "-1"

            'Extracting the DataEntry(ColnEntVar) and DataSet(dsOM) from XMLStr
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' For N and NC this sets evTASKNAME in ColnEntVar, which the serialisation below
            ' carries back to the screen.
            dsOM = FnSetTaskGrp(dsOM)

            Rtn1(0) = "-1"
            Rtn1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return Rtn1

        Catch

            Throw

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Seeds a blank screen. Branch, business date, currency, value date and operating branch are
    ''' copied from the entry variables into row 0 of the detail, header and control tables, each of
    ''' which must already have a row.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim ArrData(2) As String

            dsOM = New DataSet
            'Extracting the DataEntry(ColnEntVar) and DataSet(dsOM) from XMLStr
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            ' The value date defaults to the business date.
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ArrData(0) = "-1"
            ArrData(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrData


        Catch

            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns list items for the given purpose as DataSet XML. The Select does nothing, and the
    ''' empty ColVar and ColEntVar collections are passed on, so the lookup sees only the connection
    ''' key and the purpose.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim strXmlstr As String

            Dim ColVar As New Collection
            Dim ColEntVar As New Collection
            dsOM = New DataSet
            'Extracting the DataEntry(ColnEntVar) and DataSet(dsOM) from XMLStr
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' No connection is opened here, so the list call relies on the data layer to handle
            ' the key it is given.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            Select Case purpose
                Case "TSKTY"

                Case "CY"


            End Select

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColVar, ColEntVar)
            strXmlstr = objTTDepr.FnDSToXML(dsOM)

            Return strXmlstr
        Catch

            Throw

        End Try

    End Function


    ''' <summary>
    ''' Gate before saving. NC, MC and GC run the business-layer record validation; A and R go
    ''' straight to FnSetMiscTran.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try

            '------------------------------------------------------------------------
            'Function Name  : FnConfirm 
            'Params         : XMLStr,AllowOverride
            'Purpose        : For validating and saving the Misc Transaction
            '------------------------------------------------------------------------

            Dim Rtn() As String = New String(2) {}

            Rtn(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then 'if it is a new validation bussiness rules can be applied for edited cases only.
                Rtn = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            ' Rtn(0) starts at -1, so a skipped validation lets the save run; only an explicit 0
            ' from FnRecordValdtion stops it.
            If Rtn(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    Rtn = Me.FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If

            Return Rtn


        Catch

            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes one transaction for tags NC, GC, MC, A or R. It stamps audit and approval columns on
    ''' a header copy, builds header, detail and ledger XML (plus FAS XML when the record ends up
    ''' approved), and runs the matching data-layer call and instant-ledger posting in one
    ''' transaction. NC, GC and MC then store a pending-authorisation copy when required. The return
    ''' array carries -1 or 0 and the screen XML with messages.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)

        Try

            Dim dsRecMst As New DataSet
            Dim RtnUnAuth() As String = New String(2) {}
            Dim strMiscTxnDet As String
            Dim strMiscTxnHdr As String
            Dim strLdgrXML As String
            Dim Rtn() As String = New String(2) {}
            Dim strErrTobeAppend As String
            Dim strDelPbrVchDetXml As String
            Dim strDelVchDetXml As String
            Dim dsTranDet As New DataSet()
            Dim strFASDet As String = ""
            Dim strFASRecs As String = ""
            Dim RtnFas() As String = New String(2) {}

            ' Re-parsed so dsOM matches this request even though FnConfirm's validation used the
            ' same XML.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Key of the draft or pending record the screen came from; the GC branch deletes that
            ' draft after a successful insert.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""


            ' Key used by FnReject and FnApprove below; the NC/GC success branch rebuilds it with
            ' the new group number.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' After the four screen tables are removed, the header table is Tables(0), and every
            ' builder reads Tables(0).Rows(0) as the header, so the header must be the only table
            ' left.
            dsRecMst = dsOM.Copy
            ' Grid lines parsed from TranDet_GrdXml; the builders iterate these rows and
            ' FnBuildMiscTxnDetDS writes serials and transaction IDs back into them.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            dsRecMst.Tables.Remove("INT_tMiscTxnDet")
            dsRecMst.Tables.Remove("TBLCONTROLDEF")
            dsRecMst.Tables.Remove("TBLCONTROL")
            dsRecMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' A 0 from FnChkApprv is handled as auto-approval: the header is stamped approved
                ' by Auto and the FAS records are built now, as for A.
                RtnUnAuth = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If RtnUnAuth(0) = "0" Then
                    FnAssignToDS(dsRecMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsRecMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsRecMst, "APPROVE", "Y")
                    FnAssignToDS(dsRecMst, "REJECT", "N")
                    FnAssignToDS(dsRecMst, "SENDTOEDIT", "N")
                    FnInitDSForFAS()
                    ' FnInitDSForFAS must run first because FnBuildFASRecs adds rows to DsFas and
                    ' indexes them from 0.
                    strFASRecs = FnBuildFASRecs(dsRecMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsRecMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these two lines only make sure the
                    ' columns exist; any value already in them stays.
                    FnAssignToDS(dsRecMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsRecMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsRecMst, "APPROVE", "N")
                    FnAssignToDS(dsRecMst, "REJECT", "N")
                    FnAssignToDS(dsRecMst, "SENDTOEDIT", "Y")
                End If
                ' Creator and creation time are stamped for both NC and GC, whichever approval
                ' branch ran.
                FnAssignToDS(dsRecMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsRecMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then
                ' A modify is always saved unapproved and sent to edit, so no FAS records are
                ' built for it.
                FnAssignToDS(dsRecMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsRecMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsRecMst, "APPROVE", "N")
                FnAssignToDS(dsRecMst, "REJECT", "N")
                FnAssignToDS(dsRecMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then
                ' Approval records the approving user and time and builds FAS records from the
                ' header as it now stands.
                FnAssignToDS(dsRecMst, "APPROVE", "Y")
                FnAssignToDS(dsRecMst, "REJECT", "N")
                FnAssignToDS(dsRecMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsRecMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsRecMst, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(dsRecMst, dsTranDet)
                FnInitFASDS()
                strFASDet = FnBuildFASDet(dsRecMst, dsTranDet)
            End If

            ' The order matters. FnBuildMiscTxnHdrDS sets strIGrp, FnBuildMiscTxnDetDS assigns
            ' serials and transaction IDs and fills dsMiscDet, and FnBuildHdrDS reads both. For
            ' "MC" and "R" no FAS records are built, so strFASRecs and strFASDet stay empty.
            FnInitializesDS()
            strMiscTxnHdr = FnBuildMiscTxnHdrDS(dsRecMst, dsTranDet)
            strMiscTxnDet = FnBuildMiscTxnDetDS(dsRecMst, dsTranDet)
            ' FnBuildHdrDS leaves dsOwnHdr and dsOwnDet empty but with the BRDID column added;
            ' FnBuildDelXMl in the MC branch reuses them in that state.
            strLdgrXML = FnBuildHdrDS(dsRecMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction starts only after all XML is built, so the builders' lookups and
                ' number generation run outside it.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AsReadCommitted)
                strTxnFlg = "Y"
                Rtn = objDAL.FnInsertMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)

                If Rtn(0) = "-1" Then
                    ' The key is rebuilt with the new group number so the pending record filed
                    ' below matches the saved transaction.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Grid rows are marked U so a later MC save treats them as existing lines
                    ' rather than inserts.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = Rtn(1)
                    ' P023 is filled in with the new group number before being appended to the
                    ' insert's messages.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = Me.XMLCaption
                    ' Posts the ledger XML and FAS XML; an empty deleted-rows argument is passed
                    ' because a new record has no removed lines.
                    Rtn = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' A draft-based save also deletes the draft; the ledger result is checked
                    ' first so the draft stays when posting failed.
                    If strOPRTN = "GC" And Rtn(0) = "-1" Then
                        Rtn = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        ' A failed draft delete leaves Rtn(0) at 0, so the whole insert is rolled
                        ' back below.
                        If Rtn(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            Rtn(1) = StrErrMsg
                        End If
                    ElseIf Rtn(0) <> "-1" Then
                        StrErrMsg = Rtn(1)
                    End If

                Else
                    StrErrMsg = Rtn(1)
                End If


            ElseIf strOPRTN = "MC" Then

                ' Removed grid lines arrive in TranDet_DelRows. With none, both delete XML strings
                ' are empty and the ledger call receives no removals.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelPbrVchDetXml = ""
                    strDelVchDetXml = ""
                Else
                    ' The removed rows are wrapped in a NewDataSet element before being parsed
                    ' here and before going to FnModifyMiscTran.
                    strDelPbrVchDetXml = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    ' Ledger rows for the removed lines, marked WH, which the ledger insert below
                    ' receives next to the new posting.
                    strDelVchDetXml = FnBuildDelXMl(dsRecMst, objTTDepr.FnXMLToDS(strDelPbrVchDetXml, ""))
                End If
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AsReadCommitted)
                strTxnFlg = "Y"

                Rtn = objDAL.FnModifyMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, strDelPbrVchDetXml, strMnuID, strOPRTN, strLang, Xmlstr)

                If Rtn(0) = "-1" Then
                    StrErrMsg = Rtn(1)

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = Me.XMLCaption
                    ' Posts the modified lines together with the removals; a failure replaces the
                    ' message with the ledger call's text and rolls back.
                    Rtn = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strDelVchDetXml, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If Rtn(0) <> "-1" Then
                        StrErrMsg = Rtn(1)
                    End If
                Else
                    StrErrMsg = Rtn(1)
                End If



            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AsReadCommitted)
                strTxnFlg = "Y"
                ' The pending record is rejected first; the misc-transaction reject runs only if
                ' that returned -1.
                RtnFas = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If RtnFas(0) = "-1" Then
                    Rtn = objDAL.FnRejectMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = Rtn(1)
                End If


            ElseIf strOPRTN = "A" Then
                strDelVchDetXml = ""
                strMsgs = ""
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AsReadCommitted)
                strTxnFlg = "Y"
                ' FnApprove answers with codes: 1 continues the approval, 2 to 5 pick a message,
                ' and only 1 and 2 can end in a commit.
                Rtn = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                If Rtn(0) = "1" Then
                    ' Approves the stored transaction, then posts the ledger and FAS XML built
                    ' above.
                    Rtn = objDAL.FnApproveMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, strDelVchDetXml, strMnuID, strOPRTN, strLang, Xmlstr)
                    If Rtn(0) = "-1" Then
                        StrErrMsg = Rtn(1)
                        objILP.ScrXmlCaption = Me.XMLCaption
                        Rtn = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    End If

                    If Rtn(0) = "-1" Then
                        strMsgs = ""
                        ' A non-zero Rtn(2) from the ledger insert becomes the parameter of
                        ' message P042, which is appended after the main message.
                        If (Rtn(2) <> "0") Then strMsgs = clsXMLMessage.FnAssgnMsgParam(Rtn(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                        ' The pending record is cleared only after a successful posting; a failure
                        ' here selects E002 and leaves Rtn(0) other than -1.
                        Rtn = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                        If Rtn(0) = "-1" Then
                            strErrTobeAppend = "P003"
                        Else
                            strErrTobeAppend = "E002"
                        End If
                    Else
                        StrErrMsg = Rtn(1)
                    End If

                ElseIf Rtn(0) = "2" Then
                    ' Code 2 is handled as success: P014 is reported and the transaction is
                    ' committed.
                    strErrTobeAppend = "P014"
                    Rtn(0) = "-1"
                ElseIf Rtn(0) = "3" Then
                    ' Codes 3, 4 and 5 leave Rtn(0) other than -1, so the transaction is rolled
                    ' back after the message is added.
                    strErrTobeAppend = "P007"
                ElseIf Rtn(0) = "4" Then
                    strErrTobeAppend = "V040"
                ElseIf Rtn(0) = "5" Then
                    strErrTobeAppend = "P008"


                End If
                ' When no code matched, strErrTobeAppend is still Nothing, which VB compares equal
                ' to an empty string, so nothing is appended.
                If strErrTobeAppend <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrTobeAppend, "PROCESS", objTTDepr.FNReadResource(strErrTobeAppend, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If

            End If

            ' After a successful create or modify, FnChkApprv "-1" means authorization is needed
            ' and the whole request is stored as a pending record. A modify is always stored,
            ' because it was saved awaiting edit. Any other answer counts as success, so the
            ' commit below still happens.
            If Rtn(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                Rtn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If Rtn(0) = "-1" Or strOPRTN = "MC" Then
                    ' The whole screen DataSet, including the updated grid XML and FASTxnID, is
                    ' stored. The log timestamp and user fill ModDt and ModBy.
                    Rtn = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If Rtn(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    Rtn(0) = "-1"
                End If

            End If


            ' The only commit point for every tag; RtnFas is reused here as the returned array
            ' whatever it held after a reject.
            If Rtn(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                RtnFas(0) = "-1"
                RtnFas(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                RtnFas(0) = "0"
                RtnFas(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return RtnFas

        Catch
            ' Rolls back only when a branch reached FuncBeginTransaction; an exception in the
            ' builders needs no rollback.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds the single MiscTxnHdr row: it picks or generates the group number and copies the
    ''' status columns that apply to the tag.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim drDN As DataRow
            Dim DSet1 As New DataSet
            Dim DsAcct As New DataSet
            Dim strOutPutDsXml As String

            drDN = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drDN)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' New records get the next IGRP sequence value for the branch; strIGrp also
                ' becomes this header's FASTxnID.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                DsAcct = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                ' Modify, approve and reject keep the existing FASTxnID as the group number.
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If

            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                .Item("JVNo") = ""

                ' FASTxnID and InsGrpID always hold the same value on the header.
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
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
                    ' A reject sets only Reject = Y; the other status columns go out empty.
                    .Item("Reject") = "Y"
                End If

            End With

            dsMiscHdr.DataSetName = "NewDataSet"

            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            ' Attribute-format XML is the form the misc-transaction data calls receive.
            strOutPutDsXml = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)

            Return strOutPutDsXml

        Catch ex As System.Exception
            Throw

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid line. It numbers lines with blank serials, generates
    ''' missing transaction IDs, resolves operation and option IDs, and writes the serials and IDs
    ''' back into the grid rows.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim drDN As DataRow
            Dim DSet2, dsOPRDet, dsUptDetOPRDet As New DataSet
            Dim strOutPutDsXml As String
            Dim intMaxInsGrpSlNo As Integer = 0

            Dim strOprID As String
            Dim intCount As Integer
            Dim i As Integer = 0
            Dim strPrdID, strGlHeadID, strTxnType As String
            Dim strPrdType As String

            'Procedure to get the Multiline trap's maximum Rowcounts
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                ' Rows with a blank serial are skipped here and numbered in the main loop.
                If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > intMaxInsGrpSlNo Then
                        intMaxInsGrpSlNo = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next

            For i = 0 To 0
                ' Serials of removed rows also raise the maximum, so a new line never reuses a
                ' removed line's number.
                If Trim(dsOM.Tables("TBLCONTROL").Rows(i).Item("TranDet_DelRows")) <> "" Then

                    DSet2 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(i).Item("TranDet_DelRows"), "")

                    For intCount = 0 To DSet2.Tables(0).Rows.Count - 1

                        If CInt(DSet2.Tables(0).Rows(intCount).Item("TxnInsGrpSlNo")) > intMaxInsGrpSlNo Then
                            intMaxInsGrpSlNo = CInt(DSet2.Tables(0).Rows(intCount).Item("TxnInsGrpSlNo"))
                        End If
                    Next
                End If

            Next

            ' Kept for FnBuildHdrDS, which numbers with its own counter starting from this value.
            intFinVal = intMaxInsGrpSlNo

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drDN = dsMiscDet.Tables("MiscTxnDet").NewRow()

                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drDN)

                strPrdID = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGlHeadID = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")

                ' Only the first grid line may carry a BOID, which is then used directly as its
                ' operation ID.
                If i = 0 Then

                    If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) <> "" Then

                        strOprID = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        ' The lookup still runs so Tables(1) can supply the product type.
                        dsOPRDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)

                    Else

                        ' Without a BOID, the operation comes from the credit or debit lookup for
                        ' the line's product.
                        If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                            dsOPRDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            strOprID = dsOPRDet.Tables(0).Rows(0).Item("OprtnId")

                        Else
                            dsOPRDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            strOprID = dsOPRDet.Tables(0).Rows(0).Item("OprtnId")

                        End If

                    End If
                Else


                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        dsOPRDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsOPRDet.Tables(0).Rows(0).Item("OprtnId")


                    Else
                        dsOPRDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOPRDet.Tables(0).Rows(0).Item("OprtnId")


                    End If
                End If
                ' The product type picks the transaction-ID sequence and becomes the ledger type
                ' in FnBuildHdrDS.
                strPrdType = dsOPRDet.Tables(1).Rows(0).Item("PrdType")

                ' Yields the option type and option ID stored on the detail row for this product,
                ' GL head, side and operation.
                dsUptDetOPRDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGlHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(i)

                    ' Example: existing serials 1 and 3 plus a removed line with 4 give a maximum
                    ' of 4, so the next blank line gets 5 and the one after it 6.
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intMaxInsGrpSlNo + 1
                        dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = intMaxInsGrpSlNo + 1
                        intMaxInsGrpSlNo = intMaxInsGrpSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If

                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")) = "" Then


                        ' Missing IDs come from the sequence named by the product type plus TXN,
                        ' e.g. BRS becomes BRSTXN. The ID is written back into the grid so
                        ' FnBuildHdrDS and the saved grid XML agree.
                        dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    Else

                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(i).Item("PrdID")

                    .Item("AcctId") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(i).Item("GlHeadID")

                    ' OprType follows the same credit/debit split as the operation lookup above.
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = dsUptDetOPRDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnID") = dsUptDetOPRDet.Tables(0).Rows(0).Item("OptnId")

                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")

                    ' Only one amount column applies per line: DrAmt for Debit lines, CrAmt
                    ' otherwise.
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))

                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' Lines of a new NC record are marked NI, which the ledger builder treats as
                    ' inserts; other tags keep the status the grid sent.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus")
                    End If


                End With

            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strOutPutDsXml = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)

            Return strOutPutDsXml

        Catch ex As System.Exception
            Throw

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Builds the instant-ledger XML. Each grid line becomes one Ledger element holding one
    ''' HeaderLdgr and one DetailLdgr row, with operation, contra operation and status chosen by
    ''' tag. It reads the transaction IDs FnBuildMiscTxnDetDS placed in dsMiscDet.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim drDN, drDNDetl As DataRow
            Dim dsPrdDr, dsContraCr, dsContraDr, dsPrd, dsOprtnDet As DataSet
            Dim i, j, intlen As Integer
            Dim strOprID As String
            Dim strPrdId, strGLHeadId, strTxnType As String
            Dim strPrdType As String
            Dim strOutPutDsXml As String

            intlen = 0
            dsPrdDr = New DataSet
            dsPrd = New DataSet
            dsContraCr = New DataSet
            dsContraDr = New DataSet
            dsOprtnDet = New DataSet
            ' Serial counter for lines whose serial is still a single space.
            j = intFinVal

            ' A second call on the same dsOwnDet would fail on the duplicate column, so
            ' FnInitializesDS must run before each call.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drDN = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drDN)
                ' Four lookups per line: product-specific credit and debit operations, and the
                ' default credit and debit operations used as contras.
                dsPrd = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsPrdDr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsContraCr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraDr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strPrdType = dsPrd.Tables(1).Rows(0).Item("PrdType")
                ' Each pass removes the row it added, so i - intlen is always 0 and the builder
                ' only ever holds one row.
                With dsOwnHdr.Tables(0).Rows(i - intlen)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(i).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    ' FIN. US-012
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(i).Item("TTNDAcctlsas")
                    'End Fin. US-012
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"


                        ' A line's own BOID overrides the product operation on either side.
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsPrd.Tables(0).Rows(0).Item("OprtnId")

                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")

                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"

                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsPrdDr.Tables(0).Rows(0).Item("OprtnId")

                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")

                        End If

                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")

                    ' New records insert every ledger line with the header's creation and approval
                    ' stamps.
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
                        ' On modify, lines marked MI or NI are inserted and all others updated.
                        If dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    ' HdrUnqID ties this header row to the detail row built next, numbered from 1
                    ' per line.
                    .Item("HdrUnqID") = i + 1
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

                ' Each line adds the opening tags and the header row's inner XML; the detail row
                ' and closing tags are appended below.
                strOutPutDsXml = strOutPutDsXml & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                drDNDetl = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drDNDetl)
                strPrdId = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")

                ' The detail lookup uses the operation just chosen for the header, including a
                ' BOID override.
                strOprID = dsOwnHdr.Tables(0).Rows(i - intlen).Item("OprID")

                dsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(i - intlen)

                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnName") = dsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' The ledger detail's OptnID is the line's GL head, not the option ID from the
                    ' lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                    .Item("SetlmntID") = dsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(i).Item("TxnID")

                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0

                    ' BRS lines being inserted get a new BRDID number from the BRS sequence.
                    If strPrdType = "BRS" Then

                        If dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)

                        End If

                    End If

                    ' When the first line has a BOID, later lines use it as their contra while the
                    ' first line takes the default opposite operation; without a BOID every line
                    ' takes the default opposite.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If i <> 0 Then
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("HdrUnqID") = i + 1

                    ' Lines whose serial is a single space take the next value after intFinVal;
                    ' all others keep the serial the grid carries.
                    If dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = j + 1
                        j = j + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")

                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strOutPutDsXml = strOutPutDsXml + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strOutPutDsXml += "</NewDataSet></Ledger>"

                ' Removing both rows leaves the builders empty for the next line, which keeps the
                ' one-header-one-detail layout of each Ledger element.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
                intlen += 1
            Next

            Return strOutPutDsXml

        Catch ex As System.Exception
            Throw

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Builds ledger XML for lines removed during a modify. It has the same one-line-per-Ledger
    ''' layout as FnBuildHdrDS, but rows are marked WH and carry the removed line's own transaction
    ''' ID and serial.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim drDN, drDNDetl As DataRow
            Dim DsTemp As DataSet
            Dim dsPrdDr, dsContraCr, dsContraDr, dsPrd, dsOprtnDet As DataSet
            Dim i, intlen As Integer
            Dim strOprID As String
            Dim strPrdId, strGLHeadId, strTxnType As String
            Dim strPrdType As String
            Dim strOutPutDsXml As String

            intlen = 0
            DsTemp = New DataSet

            dsPrdDr = New DataSet
            dsPrd = New DataSet
            dsContraCr = New DataSet
            dsContraDr = New DataSet
            dsOprtnDet = New DataSet

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drDN = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drDN)
                dsPrd = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsPrdDr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsContraCr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraDr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsPrd.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(i - intlen)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Removed lines already have IDs, so TxnIDHdr is used rather than dsMiscDet.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"

                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsPrd.Tables(0).Rows(0).Item("OprtnId")

                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")

                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"

                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsPrdDr.Tables(0).Rows(0).Item("OprtnId")

                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")

                        End If

                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")

                    ' Every row built here is marked WH, the status the ledger insert receives for
                    ' removals.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With

                dsOwnHdr.DataSetName = "NewDataSet"
                strOutPutDsXml = strOutPutDsXml & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                drDNDetl = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drDNDetl)

                strPrdId = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(i - intlen).Item("OprID")
                dsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)


                With dsOwnDet.Tables(0).Rows(i - intlen)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOprtnDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnName") = dsOprtnDet.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike FnBuildHdrDS, the option ID comes from the operation lookup.
                    .Item("OptnID") = dsOprtnDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsOprtnDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsOprtnDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    ' The contra rule matches FnBuildHdrDS, but row 0 here is the first removed
                    ' line.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If i <> 0 Then 'for reject hdr shld give def val  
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' The removed line's own serial is reused as is; no new number is assigned.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType

                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strOutPutDsXml = strOutPutDsXml + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strOutPutDsXml += "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
                intlen += 1
            Next

            Return strOutPutDsXml

        Catch ex As System.Exception
            Throw

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns a new DataSet with the same schema as dsTranDet, holding only the rows whose TxnType
    ''' equals strFilterTyp.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim drDN() As Object
        Dim DSet2 As New DataSet
        Dim DSet As New DataSet
        Dim intCount As Integer
        Dim DtTab As New DataTable

        'Just to store the Original Table Structure

        Dim drow As DataRow = DtTab.NewRow()



        DSet = dsTranDet.Copy

        'Clear the DataSet
        Dim sw As Object = New System.IO.StringReader(DSet.GetXmlSchema())
        ' Reading the schema alone gives an empty copy of the table structure for the matching
        ' rows to go into.
        DSet2.ReadXmlSchema(sw)
        'Now DSet2 has only the source schema but no row
        If DSet.Tables(0).DefaultView.Count <> 0 Then
            DtTab = DSet.Tables(0).Copy
        End If

        Dim Arr() As Object

        ' Exact match on TxnType; the filter value is placed inside single quotes in the Select
        ' expression.
        drDN = DSet.Tables(0).Select("TxnType = '" + strFilterTyp + "'")

        For intCount = 0 To drDN.Length - 1
            Arr = drDN(intCount).ItemArray
            ' Passing False to LoadDataRow leaves the copied rows in the Added state.
            DSet2.Tables(0).LoadDataRow(Arr, False)
        Next intCount


        Return DSet2
    End Function

    ''' <summary>
    ''' Recreates the four builder DataSets. It runs once per save before the header, detail and
    ''' ledger builders, which add rows and a column to them.
    ''' </summary>
    Private Function FnInitializesDS()

        Try
            Call FnInitMiscHdrDS()
            Call FnInitMiscDetDS()
            Call FnInitOwnHdrDS()
            Call FnInitOwnDetlDS()

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Schema of the ledger header rows; every column is a string, and the builders fill them by
    ''' name.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Dim ColumnColl As DataColumnCollection
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")

            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            ColumnColl = dsOwnHdr.Tables(0).Columns


            With ColumnColl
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
                ' FIN. US-012
                .Add("TTNDAcctlsas", System.Type.GetType("System.String"))
                'End Fin. US-012
            End With


        Catch ex As System.Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Schema of the ledger detail rows; FnBuildHdrDS adds BRDID later.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Dim ColumnColl As DataColumnCollection
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            ColumnColl = dsOwnDet.Tables(0).Columns

            With ColumnColl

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
                ' TokenNo is the one non-string column, which is why both ledger builders assign
                ' the integer 0.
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
        Catch ex As System.Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Schema of the misc-transaction header row that FnBuildMiscTxnHdrDS fills.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Dim ColumnColl As DataColumnCollection
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")

            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            ColumnColl = dsMiscHdr.Tables(0).Columns


            With ColumnColl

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

            End With


        Catch ex As System.Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Schema of the misc-transaction detail rows; FnBuildMiscTxnDetDS adds one per grid line.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Dim ColumnColl As DataColumnCollection
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")

            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            ColumnColl = dsMiscDet.Tables(0).Columns

            With ColumnColl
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


        Catch ex As System.Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Schema of the single FAS summary row.
    ''' </summary>
    Private Function FnInitFASDS()
        Dim ColumnColl As DataColumnCollection
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")

            dsFasDet.Tables(0).TableName = "FASDet"
            ColumnColl = dsFasDet.Tables(0).Columns

            With ColumnColl
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
            End With
        Catch ex As System.Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Builds the single FASDet row from branch, business date, user, log date and the header's
    ''' FASTxnID. It runs before FnBuildMiscTxnHdrDS, so FASTxnID is the value the request brought.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drDN As DataRow
        Dim strOutPutDsXml As String
        Try

            drDN = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(drDN)


            With dsFasDet.Tables(0).Rows(0)


                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                ' The log date rather than the log timestamp is recorded as the creation date.
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")

            End With

            strOutPutDsXml = objTTDepr.FnXMLInAttrFrmt(dsFasDet)

            Return strOutPutDsXml
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For V and M, key validation runs before FnFetchDetls loads the saved record; for G, U and H,
    ''' FnFetchHDU loads a draft or pending copy. Any other tag returns an array of Nothing.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try

            Dim Rtn() As String = New String(2) {}

            'Extracting the DataEntry(ColnEntVar) and DataSet(dsOM) from XMLStr
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN

                Case "V", "M"
                    Rtn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If Rtn(0) = "-1" Then
                        Rtn = Me.FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    Rtn = Me.FnFetchHDU(XMLStr)

            End Select
            Return Rtn
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher list report for the current transaction. Unless override is allowed, it
    ''' first runs the audit validations, then fills the report parameters by section, requests the
    ''' report URL and returns it inside the screen XML with a receipt-number message.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim DsMsc As New DataSet
        Dim strReceiptNum As String
        Dim Rtn() As String = New String(3) {}
        Dim dsdButXml As New DataSet()
        Dim ParamSection, strResult, strPrnBrId As String
        Dim aryParam(), ParamFld(), ParamTbl() As String
        Dim i As Integer
        Dim objAuditValidation() As String = New String(2) {}
        Dim RtnRctNo() As String = New String(2) {}
        Dim strURL As String = ""
        Dim DStmp As New DataSet
        Dim RtnBr() As String = New String(2) {}


        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Sets the Required values into the Variables, which were passed as a part of XML
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' This replaces the class-wide language, which stays in effect for later calls on the
            ' instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strPrnBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strConn = objBConfg.GetCnStr
            ' strUnqID is not recomputed here; it is the key already set by FnLSASMSG or
            ' FnSetToDB.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strRepName As String = "VchrLst"
            Dim strXML1 As String = objTTDepr.FnDSToXML(dsOM)
            Dim RecData As New DataSet
            ' The second column of TBLCONTROL holds XML that is parsed into the report data. Rows
            ' 0 and 1 are filled below, so it must contain at least two rows.
            RecData = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            RecData.Tables(0).TableName = "TBLCONTROL"
            RecData.Tables(0).Columns.Add("VchrDt")
            RecData.Tables(0).Columns.Add("VchrType")
            RecData.Tables(0).Columns.Add("FromDate")
            RecData.Tables(0).Columns.Add("OptionType")
            RecData.Tables(0).Columns.Add("ToDate")
            RecData.Tables(0).Columns.Add("FromNo")
            RecData.Tables(0).Columns.Add("ToNo")
            RecData.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            ' Both rows request voucher type JVP for the current FASTxnID and business date, with
            ' open dates and option ALL.
            RecData.Tables(0).Rows(0).Item("VchrType") = "JVP"
            RecData.Tables(0).Rows(0).Item("FromDate") = ""
            RecData.Tables(0).Rows(0).Item("OptionType") = "ALL"
            RecData.Tables(0).Rows(0).Item("ToDate") = ""
            RecData.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            RecData.Tables(0).Rows(0).Item("ToNo") = ""

            RecData.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            RecData.Tables(0).Rows(1).Item("VchrType") = "JVP"
            RecData.Tables(0).Rows(1).Item("FromDate") = ""
            RecData.Tables(0).Rows(1).Item("OptionType") = "ALL"
            RecData.Tables(0).Rows(1).Item("ToDate") = ""
            RecData.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            RecData.Tables(0).Rows(1).Item("ToNo") = ""

            ' With override allowed, validation is skipped by faking its success flag.
            If AllowOverride <> True Then
                objAuditValidation = objbr.FnBrValidation(strMnuID, strXML1, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                objAuditValidation(0) = "-1"
            End If

            ' A 0 from validation is returned as is, carrying the validator's own XML and
            ' messages.
            If CDbl(objAuditValidation(0)) = 0 Then
            Else
                objAuditValidation(0) = "-1"
                ' Report parameters come back in order; each becomes a name=value string for
                ' ViewReport.
                objAuditValidation = objReports.FnGetParamByOrder(strUnqID, strRepName)
                If objAuditValidation(0) = "-1" Then
                    DStmp = objTTDepr.FnXMLToDS(objAuditValidation(1), "")

                    ReDim aryParam(DStmp.Tables(0).Rows.Count - 1)
                    ReDim ParamFld(DStmp.Tables(0).Rows.Count - 1)
                    ReDim ParamTbl(DStmp.Tables(0).Rows.Count - 1)


                    For i = 0 To DStmp.Tables(0).Rows.Count - 1

                        aryParam(i) = DStmp.Tables(0).Rows(i).Item("ParameterName")
                        ParamTbl(i) = DStmp.Tables(0).Rows(i).Item("ParamTblName")
                        ParamFld(i) = DStmp.Tables(0).Rows(i).Item("ParameterField")
                        ParamSection = DStmp.Tables(0).Rows(i).Item("ParamSection")

                        ' Example: parameter FromNo, section D, table TBLCONTROL, field FromNo
                        ' gives FromNo= followed by the FASTxnID. H reads an entry variable, X
                        ' appends strResult, and V uses the stored ParamValue.
                        If ParamSection = "D" Then
                            aryParam(i) = aryParam(i) & "=" & FnGetFldValues(RecData, ParamTbl(i), ParamFld(i))
                        ElseIf ParamSection = "H" Then
                            aryParam(i) = aryParam(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ParamFld(i))
                        ElseIf ParamSection = "X" Then
                            aryParam(i) = aryParam(i) & "=" & strResult
                        ElseIf ParamSection = "V" Then
                            aryParam(i) = (aryParam(i) & "=") + DStmp.Tables(0).Rows(i).Item("ParamValue")
                        End If

                    Next

                    ' The connection is closed before the report call; Finally closes it again.
                    objTxn.FuncCloseConnection(strUnqID)
                    strURL = objViewReport.ViewReport(strUnqID, strRepName, strUsrID, aryParam, Nothing, Nothing)
                    objAuditValidation(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL
                    strReceiptNum = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                    ' The receipt number shown is the header's FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNum, "")
                    objAuditValidation(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objAuditValidation(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    objAuditValidation(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

            End If


            Return objAuditValidation

        Finally

            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Returns the named field from row 0 of the named table; blank or space-only values become the
    ''' literal text Null. If no table has that name, the function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim FldVal As Object
        Dim i As Integer
        Try
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    FldVal = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(FldVal)) = 0 Then
                        FldVal = "Null"
                    End If
                    FnGetFldValues = FldVal
                    Exit Function
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a saved record for V, or its pending modified copy for M. Status codes from the data
    ''' layer are mapped to messages, and the result is -1 with the record's screen XML or 0 with
    ''' the messages.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try

            Dim ArrData As String()
            Dim dsData As DataSet
            Dim strTxnDt, strIBTref, strHdID As String
            Dim strVchNo As String
            Dim ArrData1 As String()

            ArrData = New String(2) {}
            ArrData1 = New String(2) {}
            dsData = New DataSet
            With objDAL
                'Extracting the DataEntry(ColnEntVar) and DataSet(dsOM) from XMLStr
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                strTxnFlg = "Y"
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If

                strIBTref = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strHdID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strTxnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                ' strVchNo is passed without being assigned, and the trailing 0 is passed as is.
                ArrData1 = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strHdID, strVchNo, strTxnDt, "0")


                If ArrData1(0) = "-1" Then

                    ' View puts the stored lines into the grid XML and adds the record-status
                    ' entry variables before serialising.
                    If strOPRTN = "V" Then
                        dsData = objTTDepr.FnXMLToDS(ArrData1(1), "")
                        dsData.Tables(0).TableName = "ITEMDET"
                        dsData.Tables(0).Columns.Remove("FASTxnID")
                        dsData.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsData)
                        strScrMVal = strIBTref & "|" & strHdID & "|" & strTxnDt
                        ' The two flags passed here are Y and N, while FnChkRtnDS passes N and N.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        ArrData1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    ElseIf strOPRTN = "M" And ArrData1(0) = "-1" Then
                        strScrMVal = strIBTref & "|" & strHdID & "|" & strTxnDt
                        ' Modify loads the pending copy stored under the same key, so an edit
                        ' resumes from its last unapproved state.
                        ArrData1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If ArrData1(0) = "-1" Then
                            ArrData1 = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrData1(1), ""), XMLstr)
                        End If

                    Else
                        ' Any tag other than V or M gets V038 and 0 in slot 2, which the mapping
                        ' below passes through unchanged.
                        ArrData1(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        ArrData1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        ArrData1(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And ArrData1(0) = "0" Then

                    ' When the saved-record lookup returns 0, modify still tries the pending
                    ' store; a record that exists only as a pending copy can therefore be edited.
                    strScrMVal = strIBTref & "|" & strHdID & "|" & strTxnDt
                    ArrData1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If ArrData1(0) = "-1" Then
                        ArrData1 = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrData1(1), ""), XMLstr)
                    End If
                End If

                ' Mapping order: -1 succeeds, 6 gives P009, a 0 in slot 2 passes the earlier
                ' result through, and anything else gives P019 for view or V017 for modify.
                If ArrData1(0) = "-1" Then
                    ArrData(0) = "-1"
                    ArrData(1) = ArrData1(1)

                ElseIf ArrData1(0) = "6" Then
                    ArrData(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    ArrData(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                ElseIf ArrData1(2) = "0" Then
                    ArrData(0) = "0"
                    ArrData(1) = ArrData1(1)
                Else


                    ArrData(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    ArrData(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If


            End With
            Return ArrData
        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Loads a draft (G) or pending record (U) named by HDU_PK_ID through FnChkRtnDS. A blank key,
    ''' a failed fetch, or tag H ends with a tag-specific error message and 0 or an empty status.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim ArrData As String()
        Dim ArrData1 As String()
        Dim DStmp As DataSet
        Dim DStmp1 As DataSet

        Try

            Dim dtTemp, dtCntrl, dtCntrlDef As DataTable
            Dim dtAcctDayTrn As DataTable


            ArrData = New String(2) {}
            ArrData1 = New String(2) {}
            DStmp = New DataSet
            DStmp1 = New DataSet

            dtTemp = New DataTable(strTNameHdr)
            dtCntrl = New DataTable("TBLCONTROL")
            dtCntrlDef = New DataTable("TBLCONTROLDEF")
            dtAcctDayTrn = New DataTable("FAS_tDayTrans")


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            ' An empty key means the screen names no draft or pending record, so nothing is
            ' fetched.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ' The stored draft is a one-cell DataSet wrapping the screen XML; FnChkRtnDS
                    ' unwraps it.
                    ArrData = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If ArrData(0) = "-1" Then
                        ArrData = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrData(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "U" Then
                    ArrData = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If ArrData(0) = "-1" Then
                        ArrData = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrData(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then

                End If

            Else
                ' ArrData(1) is replaced by the re-serialised screen XML just below, since 0 fails
                ' the -1 test.
                ArrData(0) = "0"
                ArrData(1) = XMLstr
            End If
            ' Tag H runs no fetch, so its status stays Nothing and always reaches Err013 here.
            If ArrData(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                ArrData(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return ArrData
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Files the request in the pending-authorisation store under strScrMVal. MC updates an
    ''' existing entry when one is found, and otherwise inserts; with ParentMnuId set, a parent
    ''' entry is inserted first when the parent has none. Any answer other than -1 becomes 0.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim Rtn() As String = New String(2) {}
            Dim RtnUna() As String = New String(2) {}
            With objUnAuth
                ' Component initialisation runs before any pending-store call.
                .FuncInitComp()

                If Oprtn = "MC" Then
                    RtnUna = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' A 0 from the fetch is handled as no entry under this menu and key, so one is
                    ' inserted; any other answer updates the existing entry with ModBy and ModDt.
                    If RtnUna(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            RtnUna = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If RtnUna(0) = "0" Then

                                ' The parent's entry is inserted before this screen's; if it
                                ' fails, this screen's insert is skipped and the result is 0.
                                Rtn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If Rtn(0) = "-1" Then
                                    Rtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If Rtn(0) <> "-1" Then
                                        Rtn(0) = "0"
                                    End If
                                Else
                                    Rtn(0) = "0"
                                End If
                            Else
                                Rtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Rtn(0) <> "-1" Then
                                    Rtn(0) = "0"
                                End If
                            End If
                        Else
                            Rtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Rtn(0) <> "-1" Then
                                Rtn(0) = "0"
                            End If
                        End If
                    Else
                        ' The update result is returned as is, without the 0 normalisation the
                        ' insert paths apply.
                        Rtn = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)

                    End If
                Else
                    ' Non-modify tags always insert, following the same parent-first rule as
                    ' above.
                    If _ParentMnuId <> "" Then
                        RtnUna = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If RtnUna(0) = "0" Then

                            Rtn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If Rtn(0) = "-1" Then
                                Rtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Rtn(0) <> "-1" Then
                                    Rtn(0) = "0"
                                End If
                            Else
                                Rtn(0) = "0"
                            End If
                        Else
                            Rtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Rtn(0) <> "-1" Then
                                Rtn(0) = "0"

                            End If
                        End If
                    Else
                        Rtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Rtn(0) <> "-1" Then
                            Rtn(0) = "0"
                        End If
                    End If
                End If

            End With
            FnSetUnAuthorize = Rtn
        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen DataSet as a draft in its own transaction. A blank HDU_PK_ID inserts
    ''' a new draft under strScrMVal, and otherwise the named draft is updated; the result carries
    ''' P005 or P026.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim Rtn() As String = New String(2) {}
            Dim strKey As String
            Dim strDetlXml As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft body is the complete dsOM as XML, which FnChkRtnDS later unwraps with the
            ' G tag.
            strDetlXml = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' The draft write commits or rolls back alone, on the connection the calling entry
            ' point opened.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AsReadCommitted)
            strTxnFlg = "Y"

            strKey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                ' An empty key means the screen was not loaded from a draft, so a new one is
                ' created.
                If strKey = "" Then
                    Rtn = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDetlXml, strUsrID, strLogDtTime)
                Else
                    Rtn = .FnUpdateDraft(strUnqID, strKey, strDispFld, strDetlXml, strUsrID, strLogDtTime)
                End If
            End With
            If Rtn(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            ' The connection is closed here and again in the caller's Finally.
            objTxn.FuncCloseConnection(strUnqID)
            FnSetDraft = Rtn
        Catch ex As System.Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Unwraps a stored record: the first cell of the first row holds a full screen DataSet as XML.
    ''' That DataSet becomes dsOM while the request's HDU_PK_ID is kept. If the wrapper has no table
    ''' or row, every slot stays Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim Rtn() As String = New String(2) {}
        Dim XMLDs As String
        Dim ApprvDs As New DataSet
        Dim KeyID As String

        Try


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The request's key is read before dsOM is replaced so it can be restored on the
            ' loaded copy.
            KeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' Only the first cell is read; any other rows or columns of the wrapper are
                    ' ignored.
                    XMLDs = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet

                    DS = objTTDepr.FnXMLToDS(XMLDs, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' Restoring the request's key keeps later draft updates and deletes
                            ' aimed at the record the screen asked for.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = KeyID
                            Rtn(0) = "-1"
                            ' The check uses the strOPRTN field, not the Oprtn argument; for these
                            ' tags the record-status entry variables are refreshed.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                ' Pending records are loaded by ID alone, so the key is rebuilt
                                ' from the loaded data for the status lookup.
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If

                            Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            Rtn(0) = "0"
                            Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        Rtn(0) = "0"
                        Rtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            FnChkRtnDS = Rtn
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recreates DsFas with the TransactionDetails schema, all string columns, before
    ''' FnBuildFASRecs fills it.
    ''' </summary>
    Private Function FnInitDSForFAS() As Object

        Try
            Dim ColumnColl As DataColumnCollection
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            ColumnColl = DsFas.Tables(0).Columns
            With ColumnColl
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

    ''' <summary>
    ''' Builds one FAS TransactionDetails row per grid line, marked CPVSO, with account, amounts,
    ''' narration and the header's reversal flag, and returns them as attribute-format XML.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drDN As DataRow
        Dim i As Integer
        Dim strOutPutDsXml As String


        Try


            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drDN = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(drDN)

                With DsFas.Tables(0).Rows(i)

                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "CPVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    ' The available date is the business date; the value date comes from the grid
                    ' line.
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    ' Both amount columns are copied for every line, unlike the misc-detail
                    ' builder, which keeps only the amount for the line's side.
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(i).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(i).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("InitFrom") = "CPVSO"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")

                End With

            Next
            strOutPutDsXml = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strOutPutDsXml
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Reads the next value of a sequence without advancing it; with no row in the answer it
    ''' returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try

            Dim DStmp1 As New DataSet
            Dim DSTmp2 As New DataSet
            With objSeqGen
                DStmp1 = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBranchID), "")
                If DStmp1.Tables.Count > 0 Then
                    If DStmp1.Tables(0).Rows.Count > 0 Then
                        Dim strValue As String
                        strValue = DStmp1.Tables(0).Rows(0).Item("Value")
                        Return (strValue)
                    End If
                End If
            End With

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Advances a sequence from strCurVal. It returns the stored value when the answer's Changed
    ''' flag is not 0, and strCurVal otherwise.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try

            Dim DStmp2 As New DataSet
            Dim DSTmp1 As New DataSet
            With objSeqGen
                DStmp2 = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBranchID), "")
                If DStmp2.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    Return (CStr(DStmp2.Tables(0).Rows(0).Item("Value")))
                Else
                    Return (strCurVal)
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads and then advances a sequence for the branch on the current connection; the newly
    ''' stored value is returned when Changed is 1. An empty answer returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBranchID As String)
        Try

            Dim DStmp1 As New DataSet
            Dim DSTmp2 As New DataSet
            With objSeqGen
                DStmp1 = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")
                If DStmp1.Tables.Count > 0 Then
                    If DStmp1.Tables(0).Rows.Count > 0 Then
                        Dim strCurVal As String
                        strCurVal = DStmp1.Tables(0).Rows(0).Item("Value")
                        DSTmp2 = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBranchID), "")
                        ' Otherwise the value first read is returned.
                        If DSTmp2.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return (DSTmp2.Tables(0).Rows(0).Item("Value"))
                        Else
                            Return (strCurVal)
                        End If
                    End If
                End If
            End With

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets a column on every row of the first table, adding the column as a string if it is
    ''' missing. An empty value leaves existing data untouched, so blanking a column through this
    ''' function does nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object

        Try

            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty ItmVal still adds the missing column, but no row is written.
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal
                End If
            Next
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail DataSet of menu, branch, group number, business date, source
    ''' and creator, and returns it as XML. strIGrp must already be set by FnBuildMiscTxnHdrDS for
    ''' InsGrpID to be filled.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            dsApproval = New DataSet
            Dim Rtn() As String = New String(2) {}
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                Dim ColumnColl As DataColumnCollection
                ColumnColl = .Tables(0).Columns

                .Tables(0).TableName = "HeaderDetail"
                With ColumnColl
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
            End With
            Dim drDN As DataRow
            drDN = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(drDN)

            ' The DETAIL name given above is replaced here, so the XML root is NewDataSet.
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

            Dim strXMl1 As String
            strXMl1 = objTTDepr.FnDSToXML(dsApproval)
            Return strXMl1
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For N and NC, sets evTASKNAME in ColnEntVar; the DataSet is returned as received.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim StrTaskGrp As String
        Dim strTbName As String
        Try
            strTbName = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                ' StrTaskGrp holds Nothing, which concatenates as an empty string, so the value
                ' written is HideKeyFlds.
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", StrTaskGrp & "HideKeyFlds")
            End If
            Return dsOM
        Catch

            Throw
        End Try
    End Function
End Class
