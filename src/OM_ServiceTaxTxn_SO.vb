' Runs the server side of a miscellaneous-transaction screen that carries service tax and TDS
' amounts. Each public entry point parses the screen XML into the shared ColnEntVar entity
' collection and the dsOM dataset, opens a connection keyed by strUnqID, and dispatches on the
' operation tag. Fetch paths work out the tax split and GL rows, or reload a record from the main
' tables, drafts or the unauthorised queue. Save paths build header, detail, ledger and FAS XML
' and post them in one transaction. Private helpers read the fields the entry points set, and
' results are string arrays whose first element is "-1" when the code commits or succeeds.
Imports System.Xml
Imports System.IO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO

''' <summary>
''' Fields such as strUnqID, strOPRTN, dsOM and StrErrMsg are overwritten by each public call and
''' read by the private helpers it calls, so interleaved calls on one instance would see each
''' other's values.
''' </summary>
Public Class OM_ServiceTaxTxn_SO

    ''' <summary>
    ''' Entity-value collection filled from the screen XML by FuncGetXMLString, read by
    ''' FnRtnEntColValue, changed by FnChngEntColValues, and written back into the returned XML by
    ''' FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Business-layer validator for record and key-field checks; this class copies its own caption
    ''' and schema into it before each use.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_ServiceTaxTxn_SO
    Dim objDAL As New FAS.DAL.DAL_ServiceTaxTxn_SO

    ''' <summary>
    ''' Posts and deletes ledger entries from the Ledger XML that FnBuildHdrDS and FnBuildDelXMl
    ''' produce, together with the FAS XML from FnBuildFASRecs and FnBuildFASDet.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Connection and transaction manager; every create, begin, commit, rollback and close in this
    ''' class passes strUnqID as the key, so that key must be set before any of them runs.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Sequence source behind FnSetAutoNum, FnGenID and FnSetID; its XML replies carry Value and
    ''' Changed columns.
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' Unauthorised-queue service used for approval checks, queue insert, update, fetch and delete,
    ''' and for the approve and reject steps.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New StrManip
    ''' <summary>
    ''' Draft store used by the NF and GF saves, the G fetch and the draft delete after a GC save;
    ''' entries are keyed by HDU_PK_ID.
    ''' </summary>
    Dim objDrafts As New DAL_Draft
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New OM_Reports.Report
    Dim objReports As New DAL_Reports.DAL_Report
    Dim XMLSchema As String
    ''' <summary>
    ''' Screen dataset rebuilt by every parse; the code reads and writes row 0 of INT_tMiscTxnHdr,
    ''' INT_tMiscTxnDet, TBLCONTROL and TBLCONTROLDEF, and removes TBLOMTASK from its copy when
    ''' saving.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' strUnqID joins user, menu and log date-time, so user "U7", menu "M3" and time "T1" give
    ''' "U7M3T1"; it keys the connection, the transaction and every data-access call.
    ''' </summary>
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID, strLogDt, strLogDtTime, strUnqID As String
    Dim strTNameHdr, strTNameDet, strConn, strKeyID As String
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg becomes "Y" once a transaction may be open, and the Catch blocks of FnSetMiscTran
    ''' and FnSetDraft roll back only when it holds "Y".
    ''' </summary>
    Dim strTxnFlg, strBrId, strOprBrID, strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' StrErrMsg collects messages through FuncAppendMessage and is embedded in the XML returned by
    ''' FuncSetXMLString.
    ''' </summary>
    Dim StrErrMsg, strMsgs As String
    Dim DsFas As New DataSet

    Dim strXML As String
    Dim XMLCaption As String

    Dim xmlDoc As New XmlDocument
    ''' <summary>
    ''' strIGrp is the group id written as InsGrpID and FASTxnID; FnBuildMiscTxnHdrDS sets it and
    ''' the ledger builders and the post-insert step read it.
    ''' </summary>
    Dim strTxnId, StrVchId, strIGrp, strBusnsDt As String
    ''' <summary>
    ''' Ledger work tables created by FnInitOwnHdrDS and FnInitOwnDetlDS; the ledger builders add
    ''' one row to each, serialise it and remove it again, so both tables are empty between grid
    ''' rows.
    ''' </summary>
    Dim dsOwnHdr, dsOwnDet As DataSet
    ''' <summary>
    ''' Work tables for the MiscTxnHdr, MiscTxnDet and FASDet XML; each init helper replaces its
    ''' dataset, and the builders write from row 0, so they expect the tables to start empty.
    ''' </summary>
    Dim dsMiscHdr, dsMiscDet, dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo found before new rows are numbered; FnBuildMiscTxnDetDS sets it and
    ''' FnBuildHdrDS numbers from it.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Record key "IBTNo|FASTxnID|BusnDt" used for the unauthorised queue, drafts and record-status
    ''' lookups; IBTNo "0" and FASTxnID "57" give "0|57|" followed by the business date.
    ''' </summary>
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' The parent menu id and parent XML are read by FnSetUnAuthorize, which also queues an entry
    ''' under the parent menu when the parent menu id is not empty.
    ''' </summary>
    Dim _ParentScrId As String
    Dim _ParentMnuId As String
    Dim _ParentXML As String

    ''' <summary>
    ''' Schema string passed to every FuncGetXMLString parse in this class and copied into objBL
    ''' before validation.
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
    ''' Caption string copied into objBL and objILP before they are called.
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
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' When this is non-empty, FnSetUnAuthorize first makes sure the record is queued under this
    ''' parent menu, using ParentXML, before queuing it under the screen's own menu.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' XML stored in the parent menu's unauthorised-queue entry when FnSetUnAuthorize has to create
    ''' one.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Fetch entry point. For a new record ("N") it looks up tax details and GL rows and fills the
    ''' grid; for V, M, H, G and U it calls FnView. A successful result is parsed again so dsOM
    ''' holds the fetched record, and for operations other than N the record's edit status is copied
    ''' into the entity values. The connection opened here is closed in Finally, even when an
    ''' exception is rethrown.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strResult() As String
        Try

            Dim strDtl() As String = New String(2) {}
            Dim strNewDtl() As String = New String(2) {}
            Dim strTmp() As String = New String(2) {}
            Dim strStatus() As String = New String(2) {}
            Dim dsData As New DataSet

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
            ' The key needs user, menu and date-time, so the three fields above must be read
            ' before it is built; the connection is created under it next.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo is replaced by "0" so the key strings built later always have a first
            ' part and the data calls receive a value.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "N"
                    ' A new record carries FASTxnID "0" until a confirm save gives it a real id
                    ' through FnBuildMiscTxnHdrDS.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"

                    ' The task-name entity returned to the screen is set to "HideKeyFlds";
                    ' FnSetTaskGrp writes the same value for N and NC.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")

                    Dim strGlHead, strcashamt, strPrdId, strAcctId, strBrId As String
                    Dim strGLAcctNo, strGLAcctNoAmt As String
                    Dim strBrDt As String

                    Dim strAmt As String
                    Dim strNarration, strEligibleNetAmt, strEligibleAMount, strTDSamt As String

                    strPrdId = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdID1")
                    ' Convert.ToInt64 turns the cash amount into a whole number before it is held
                    ' as a string for FnGetSTDET.
                    strcashamt = Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashAmt"))
                    strGlHead = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GlHeadID1")
                    strBrId = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrID1")
                    strAcctId = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("AcctID1")

                    ' FnGetSTDET returns a status array whose element 1 is XML; row 0 of its
                    ' "Table" table supplies the service tax and TDS values copied into the header
                    ' below.
                    strStatus = objDAL.FnGetSTDET(strUnqID, strMnuID, strBrId, strPrdId, strAcctId, strGlHead, strcashamt)
                    dsData = objTTDepr.FnXMLToDS(strStatus(1), "")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STApp") = dsData.Tables("Table").Rows(0).Item("STApp")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STRegNo") = dsData.Tables("Table").Rows(0).Item("STRegNo")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STPercent") = dsData.Tables("Table").Rows(0).Item("STPercent")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STGrossAmt") = dsData.Tables("Table").Rows(0).Item("STGrossAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STEligiblePercentage") = dsData.Tables("Table").Rows(0).Item("STEligiblePercentage")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt") = dsData.Tables("Table").Rows(0).Item("STAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSApp") = dsData.Tables("Table").Rows(0).Item("TDSApp")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPANNo") = dsData.Tables("Table").Rows(0).Item("TDSPANNo")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPercent") = dsData.Tables("Table").Rows(0).Item("TDSPercent")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt") = dsData.Tables("Table").Rows(0).Item("TDSAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TLimit") = dsData.Tables("Table").Rows(0).Item("TLimit")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TCumAmt") = dsData.Tables("Table").Rows(0).Item("TCumAmt")

                    ' These values are read back from the header after the copy, so they hold what
                    ' FnGetSTDET returned, not what the screen sent.
                    strTDSamt = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt")
                    strNarration = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("Narration1")
                    strBrDt = dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt")
                    strEligibleAMount = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")
                    strGLAcctNo = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTLtaxGL")
                    strGLAcctNoAmt = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTLtaxGLamt")

                    ' The STAmt string is compared numerically with 0. With cashAmt 1000, STAmt 0
                    ' and TDSAmt 100, strAmt is 1000 - 100 = 900 and the non-tax GL lookup
                    ' FnGetGLHead_BVP is used.
                    If strEligibleAMount = 0 Then
                        strAmt = Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) - Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
                        strStatus = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID, strGlHead, strAmt, strTDSamt, strBrId, strBrDt, strAcctId, strNarration, strGLAcctNo, strGLAcctNoAmt)
                    End If
                    ' With cashAmt 1000, STAmt 180 and TDSAmt 100, strAmt is 1000 + 180 - 100 =
                    ' 1080 and strEligibleNetAmt is 1000 - 100 = 900, both passed to
                    ' FnGetGLHead_BVP_ST with the tax amount.
                    If strEligibleAMount <> 0 Then
                        strAmt = Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) + Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")) - Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
                        strEligibleNetAmt = Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) - Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))

                        strStatus = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, strGlHead, strAmt, strTDSamt, strBrId, strBrDt, strAcctId, strNarration, strEligibleAMount, strEligibleNetAmt, strGLAcctNo, strGLAcctNoAmt)
                    End If

                    ' On a failed GL lookup, its message is returned with "0" and the screen
                    ' XML.
                    If strStatus(0) = "-1" Then
                        'fill grid
                        Dim dsHoldMultiple As New DataSet
                        Dim dt As DataTable
                        dt = New DataTable
                        Dim dt1 As DataTable
                        dt = New DataTable
                        dt1 = New DataTable
                        Dim ds12 As New DataSet
                        ' The GL lookup's XML becomes a dataset whose first table is copied into
                        ' ds12 as ITEMDET, so FnXMLInAttrFrmt emits ITEMDET rows under NewDataSet,
                        ' the shape FnSetMiscTran later reads back from TranDet_GrdXml as
                        ' dsTranDet.
                        dsHoldMultiple = objTTDepr.FnXMLToDS(strStatus(1), "")

                        dt.Columns.Add("TranDet_GrdXml", Type.GetType("System.String"))
                        Dim drow As DataRow
                        drow = dt.NewRow
                        dt.Rows.Add(drow)


                        dt1 = dsHoldMultiple.Tables(0).Copy
                        ds12.Tables.Add(dt1)
                        ds12.Tables(0).TableName = "ITEMDET"
                        ds12.DataSetName = "NewDataSet"

                        ' The single helper row in dt only carries the grid XML string before it
                        ' is copied into TBLCONTROL.
                        dt.Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(ds12)
                        ' The record count is the number of returned rows. FnBuildFASRecs keys
                        ' its voucher types on whether the grid holds exactly 5 rows.
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GridRecCnt") = ds12.Tables(0).Rows.Count
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = dt.Rows(0).Item("TranDet_GrdXml")

                        strDtl(0) = "-1"
                        strDtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' The lookup's second element is taken as the message text, and the
                        ' unchanged screen is returned with status "0".
                        StrErrMsg = strStatus(1)
                        strDtl(0) = "0"
                        strDtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                Case "V", "M", "H", "G", "U"
                    ' FnView parses the XML again and routes V and M to the main-table fetch and
                    ' G, U and H to drafts or the queue.
                    strDtl = FnView(XMLStr)
            End Select
            ' Parsing the result again is needed so the lock check below reads FASTxnID from the
            ' fetched record, not from the request.
            If strDtl(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strDtl(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                If Not strOPRTN = "N" Then
                    'Check the Record Status for Modify / View / Retreive / ReverifY by Other User for Lock Fecility
                    Dim dsRecStat As New DataSet
                    'sending branchcode and businessdate as parameters
                    strResult = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If strResult(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strResult(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                ' The XML is rebuilt here so the record-status entity values set above travel back
                ' to the screen.
                strDtl(0) = "-1"
                strDtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strDtl
        Catch

            Throw

        Finally
            ' Closing in Finally releases the connection on success, failure and rethrow alike.
            objTxn.FuncCloseConnection(strUnqID)

        End Try


    End Function

    ''' <summary>
    ''' Save entry point: it parses the XML, opens the connection and dispatches NC, MC, A, GC and R
    ''' to FnConfirm, NF and GF to FnSetDraft, and P to Fnprint. Any other tag returns the
    ''' three-element array with nothing set. The helpers begin and end their own transactions; this
    ''' method only closes the connection in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim strDtl(2) As String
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
            ' Helpers called below use strUnqID, strOPRTN and the other fields set here, so these
            ' reads must come before the dispatch.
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
                ' NC, MC and GC are validated and saved, A approves and R rejects; all go through
                ' FnConfirm to FnSetMiscTran.
                Case "NC", "MC", "A", "GC", "R"
                    strDtl = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    strDtl = FnSetDraft(XMLStr)

                Case "P"
                    strDtl = Fnprint(XMLStr, AllowOverride)
            End Select

            Return strDtl
        Catch

            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try


    End Function


    ''' <summary>
    ''' Delete entry point. It begins a read-committed transaction before dispatching, and for "D"
    ''' removes an approved record from the queue, the main tables and the ledger, or a send-to-edit
    ''' record from the queue and main tables only. It commits on "-1", rolls back otherwise, and
    ''' rolls back and rethrows on any exception.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim strDtl() As String = New String(2) {}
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
            ' The transaction starts before any check, so each delete below joins the same unit
            ' and the final commit or rollback covers all of them.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' This key must match the one used when the record was queued, so the queue delete
            ' below finds it.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

            'Checks is Rec is Marked for Delete.
            'Call Unauthorised Record check function
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' FnMiscTxnApprvdChk returns a single status string; "-1" selects the
                    ' approved-record path, anything else the send-to-edit path.
                    strDtl(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)

                    If strDtl(0) = "-1" Then
                        strDtl = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)

                        If strDtl(0) = "-1" Then
                            strDtl = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)

                            If strDtl(0) = "-1" Then
                                ' For an approved record the ledger entry keyed by FASTxnID is
                                ' also deleted, with "Y" as the last argument.
                                strDtl = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                If strDtl(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strDtl(1) = StrErrMsg
                                Else
                                    ' A failed ledger delete makes the whole delete fail: its
                                    ' message becomes StrErrMsg and the status "0" causes a
                                    ' rollback.
                                    StrErrMsg = strDtl(1)
                                    strDtl(0) = "0"
                                End If
                            End If
                        End If

                    Else
                        'For Send To Edit records
                        'Check the Record status.
                        'Call Unauthorised Record check function
                        strDtl(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If strDtl(0) = "-1" Then
                            strDtl = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strDtl(0) = "-1" Then

                                strDtl = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strDtl(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strDtl(1)
                                    strDtl(0) = "0"
                                End If
                            End If
                        Else
                            ' When neither check passes, message V099 is appended and strDtl(0)
                            ' keeps the check's result, so the rollback below runs.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' All steps above report through strDtl(0), so a failure at any step leaves it
                    ' other than "-1" and rolls back every earlier delete.
                    If strDtl(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select

            strDtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strDtl
        Catch ex As Exception
            ' An exception mid-delete rolls back before rethrowing, so partly deleted records are
            ' not committed.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' UI-event entry point: whatever the control or event, it parses the XML, applies FnSetTaskGrp
    ''' and returns the rebuilt XML with status "-1" whenever it does not throw.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dsTime As New DataSet
            Dim strDtl() As String = New String(2) {}
            Dim strVchNo() As String = New String(2) {}
            Dim strVchFlg As String
            Dim dsDtl As New DataSet

            strDtl(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)

            strDtl(0) = "-1"
            strDtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strDtl


        Catch

            Throw

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Seeds a fresh screen: branch, business date, value date, currency and operating branch come
    ''' from the entity values, and the header product id is fixed to "1000". Status "-1" and the
    ''' rebuilt XML are returned.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strDtl() As String = New String(2) {}
        Try

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrId1") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' FnGetSTDET and the GL lookups read PrdID1, so this default is what they receive
            ' unless the screen changes it.
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdId1") = "1000"
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strDtl(0) = "-1"
            strDtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strDtl
        Catch

            Throw

        Finally

        End Try
    End Function

    ''' <summary>
    ''' List lookup: it passes the purpose and two empty collections to FnRtnListItem and returns
    ''' the resulting dataset as plain XML, not as a status array.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try

            Dim colQvar As New Collection
            Dim colCvar As New Collection
            Dim stroutXML As String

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
                Case "TSKTY"

                Case "CY"
            End Select

            ' dsOM is replaced by the lookup result, so a later call on this instance must parse
            ' its own XML before using dsOM.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colQvar, colCvar)
            stroutXML = objTTDepr.FnDSToXML(dsOM)

            Return stroutXML
        Catch

            Throw

        Finally

        End Try
    End Function

#Region "Confirm Proc"
    ''' <summary>
    ''' Runs objBL.FnRecordValdtion for NC, MC and GC, and passes the save to FnSetMiscTran unless
    ''' validation returned "0".
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strDtl() As String = New String(2) {}
        Try


            ' Presetting "-1" lets A and R skip validation and still reach FnSetMiscTran.
            strDtl(0) = "-1"
            'If strOPRTN is new then BL Function FnRecordValdtion(ByVal strUnqID As String, ByVal strVchXML As String) As String() call
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strDtl = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            ' When validation returns "0", its array, including its message XML, is returned
            ' without saving.
            If strDtl(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strDtl = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return strDtl
        Catch

            Throw

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Saves a confirmed record. It splits the screen into a header copy and the grid rows, stamps
    ''' approval and audit columns for the operation, builds header, detail, ledger and FAS XML,
    ''' then in one transaction inserts, modifies, rejects or approves and posts the ledger. New and
    ''' modified records are queued for approval when required, and the transaction commits only if
    ''' strResult(0) is "-1" at the end. An exception rolls back when strTxnFlg is "Y" and rethrows.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim dsTranMst, dsTranDet As DataSet
        Dim strHdr, strDet, strInsLdgr, strFASTxn, strResult() As String
        Dim strFASDet As String = ""
        Dim strBRS_Apvd As String
        Dim strGrid As String
        Dim strDtl() As String = New String(2) {}
        Dim strTmp() As String = New String(2) {}
        Dim strDelTrans As String
        Dim strDelGL As String
        Dim strBrsUnqId, strStrScrMVal As String
        Dim strApprovalGrid As String
        Dim strDeletedRows As String = ""
        Dim strConfMsg As String = ""
        Dim strVchApprv As String = ""
        Dim strChk As String
        Dim strMsg As String = ""
        Dim strFASRecs As String = ""
        Dim strNewTranCode, strNewTranflg, strVoucherChkSeq As Boolean
        Try
            dsTranDet = New DataSet
            dsTranMst = New DataSet

            strResult = New String(2) {}
            strDtl = New String(2) {}
            strTmp = New String(2) {}
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID names the draft to delete after a GC save succeeds.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' After the four non-header tables are removed, the builders read header fields
            ' through dsTranMst.Tables(0), so they depend on the header being the first table that
            ' remains.
            dsTranMst = dsOM.Copy
            ' The grid XML stored in TBLCONTROL becomes the row-per-entry dataset that every
            ' builder below walks.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")

            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' FnChkApprv returning "0" is treated as auto-approval: the record is stamped
                ' approved by "Auto" and FAS records are built now.
                strResult = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strResult(0) = "0" Then
                    ' FnAssignToDS writes the value into every row of the first table, adding the
                    ' column first if it is missing.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    'update FAS table
                    FnInitDSForFAS()
                    ' FnInitDSForFAS must run first, because FnBuildFASRecs adds rows to DsFas and
                    ' writes them by row index.
                    strFASRecs = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS ignores empty values, so these calls only make sure the columns
                    ' exist; the rows keep whatever they held.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                ' Creation stamps are written for both branches, so a pending record still records
                ' its creator and time.
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                ' A modify is always stamped as awaiting edit and not approved, and FAS records
                ' are not built, so the ledger post gets empty FAS strings.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then

                ' Approval stamps the approver and builds the FAS records, which the ledger post
                ' in the A branch passes on.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                'update FAS table
                FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(dsTranMst, dsTranDet)
                FnInitFASDS()

                strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End If


            ' The work datasets are rebuilt here, and the three builders must run in this order:
            ' the header sets strIGrp, the detail sets intFinVal and each row's TxnID, and the
            ' ledger builder reads all of these.
            FnInitializesDS()
            strHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strInsLdgr = FnBuildHdrDS(dsTranMst, dsTranDet)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction begins only after all XML is built, so a failure while building
                ' throws before anything is written.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                ' strHdr and strDet carry the new header and detail rows, and the raw screen XML
                ' is passed too.
                strResult = objDAL.FnInsertMiscTran(strUnqID, strHdr, strDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strResult(0) = "-1" Then
                    ' The key is rebuilt with the new group id so the queue entry and the message
                    ' refer to the saved record, not to FASTxnID "0".
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Marking each grid row "U" in the returned XML makes a later save of this
                    ' screen treat the rows as existing ones.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strResult(1)

                    ' FnAssgnMsgParam puts the new group id into the P023 message text.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")


                    'NBFC - Institutional Ledger 
                    objILP.ScrXmlCaption = XMLCaption

                    ' A new record has no deleted rows, so the delete-XML argument is empty; "MT"
                    ' is passed as the source tag.
                    strResult = objILP.FnInsertInstLdgrEntry(strUnqID, strInsLdgr, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    If strOPRTN = "GC" And strResult(0) = "-1" Then
                        'Delete To Draft Table
                        strResult = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        ' If the draft cannot be deleted, P027 is appended and the "0" status is
                        ' kept, so the whole save rolls back.
                        If strResult(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            ' On success the accumulated messages are kept in element 1 so later
                            ' steps that use the array carry them on.
                            strResult(1) = StrErrMsg
                        End If
                    ElseIf strResult(0) <> "-1" Then

                        StrErrMsg = strResult(1)

                    End If
                Else
                    StrErrMsg = strResult(1)
                End If


            ElseIf strOPRTN = "MC" Then
                'If no chnages so for no deletes
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDeletedRows = ""
                    strDelGL = ""
                Else
                    'It will have all the deleted rows for  the passed seqnumbers from the user.
                    strDeletedRows = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    'this table (dsTranDet) should have all the deleted rows of all insgrp
                    strDelGL = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDeletedRows, ""))
                End If

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                ' Deleted rows go to FnModifyMiscTran as the wrapped XML, or as an empty string
                ' when none were removed.
                strResult = objDAL.FnModifyMiscTran(strUnqID, strHdr, strDet, strDeletedRows, strMnuID, strOPRTN, strLang, Xmlstr)
                If strResult(0) = "-1" Then
                    StrErrMsg = strResult(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    'NBFC-Institutional Ledger 
                    objILP.ScrXmlCaption = XMLCaption

                    'Need to pass Delelete TXNDET deleted by the user
                    strResult = objILP.FnInsertInstLdgrEntry(strUnqID, strInsLdgr, strDelGL, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    If strResult(0) <> "-1" Then

                        StrErrMsg = strResult(1)

                    End If
                Else
                    StrErrMsg = strResult(1)
                End If


            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                strBrsUnqId = ""
                ' The queue reject runs first; FnRejectMiscTran is called only when it returns
                ' "-1". If it fails, strResult still holds the empty array from the start, so the
                ' final check rolls back.
                strTmp = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)

                If strTmp(0) = "-1" Then
                    ' strBrsUnqId is empty here and is passed through as is.
                    strResult = objDAL.FnRejectMiscTran(strUnqID, strHdr, strDet, strBrsUnqId, strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strResult(1)
                End If

            ElseIf strOPRTN = "A" Then
                strDeletedRows = ""
                strMsgs = ""

                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"


                    ' FnApprove result codes: "1" proceeds to update the main tables; "2", "3",
                    ' "4" and "5" select messages P014, P007, V040 and P008.
                    strResult = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strResult(0) = "1" Then
                        'Update Actual DB
                        strResult = objDAL.FnApproveMiscTran(strUnqID, strHdr, strDet, strDeletedRows, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strResult(0) = "-1" Then
                            StrErrMsg = strResult(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strResult = objILP.FnInsertInstLdgrEntry(strUnqID, strInsLdgr, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If strResult(0) = "-1" Then
                            strMsgs = ""
                            ' A non-"0" third element is a count placed into message P042; for
                            ' example "3" fills the P042 text with 3.
                            If strResult(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam((strResult(2)).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' The queue entry is deleted only after the main update and ledger
                            ' post succeed; its result picks P003 or E002 and also decides commit
                            ' or rollback.
                            strResult = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strResult(0) = "-1" Then
                                strChk = "P003"
                            Else
                                strChk = "E002"
                            End If
                        Else
                            StrErrMsg = strResult(1)
                        End If
                    ElseIf strResult(0) = "2" Then
                        ' Code "2" is forced to success, so the transaction commits with message
                        ' P014; codes 3, 4 and 5 leave strResult(0) as that code and roll back.
                        strChk = "P014" 'Modification_Not_Allowed- User doesn't have modified the record
                        strResult(0) = "-1"
                    ElseIf strResult(0) = "3" Then
                        strChk = "P007" 'Same_User_Not_allowed-for same user approval not allowed
                    ElseIf strResult(0) = "4" Then
                        strChk = "V040" 'Record_Already_Approved-
                    ElseIf strResult(0) = "5" Then
                        strChk = "P008" 'Modification_Not_Allowed- User doesn't have modified the record
                    End If
                End With


                ' strChk stays Nothing when no branch sets it, and VB treats Nothing as equal to
                ' "", so no message is added then.
                If strChk <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strChk, "PROCESS", objTTDepr.FNReadResource(strChk, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If

            ' After a successful new, draft or modify save, FnChkApprv runs again. "0" meant
            ' auto-approval in the earlier check, while "-1" here sends the whole screen XML to
            ' the unauthorised queue. A modify is always queued, because it was saved awaiting
            ' edit. Otherwise no approval is needed, and the result is forced to success.
            If strResult(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strResult = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strResult(0) = "-1" Or strOPRTN = "MC" Then
                    strResult = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strResult(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strResult(0) = "-1"
                End If
            End If
            ' Every branch reports through strResult(0), so this single check decides commit or
            ' rollback for all operations; element 1 of the reply is the rebuilt screen in both
            ' cases.
            If strResult(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTmp(0) = "-1"
                strTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTmp(0) = "0"
                strTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strTmp

        Catch


            ' strTxnFlg guards the rollback so an exception thrown before any transaction began
            ' does not try to roll back.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw


        End Try
    End Function


    ''' <summary>
    ''' Builds the one-row MiscTxnHdr XML. A new record gets a fresh group id from the "IGRP"
    ''' sequence; MC, A and R reuse the record's FASTxnID. Screen header fields are copied across
    ''' and the audit and status columns are chosen by operation.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim dsSelect As DataSet
        Dim dr As DataRow
        Dim dsSlSet As DataSet
        Dim strMiscTxnHdrDS As String
        Try
            dsSlSet = New DataSet
            dsSelect = New DataSet
            ' The row is added to the table FnInitMiscHdrDS created, and the With block writes row
            ' 0, so this must be the table's first row.
            dr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(dr)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' FnSetAutoNum draws and commits the next "IGRP" value for the branch, and this
                ' value becomes both InsGrpID and FASTxnID.
                strIGrp = CType(FnSetAutoNum("IGRP", strBrId), String)

            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsSlSet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                ' For existing records the group id is the current FASTxnID, so the ledger rows
                ' keep pointing at the same group.
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")

            End If
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTCHQNo")
                .Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TTDCHQDt")
                .Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTInFavour")
                .Item("cashamt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")
                .Item("BrID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrID1")
                .Item("PrdID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdID1")
                .Item("GLHeadID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GLHeadID1")
                .Item("AcctID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("AcctID1")
                .Item("STApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STApp")
                .Item("STRegNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STRegNo")
                .Item("STPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STPercent")
                .Item("STAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")
                .Item("STEligiblePercentage") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STEligiblePercentage")
                .Item("STGrossAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STGrossAmt")
                .Item("TDSApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSApp")
                .Item("TDSPanNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPanNo")
                .Item("TDSPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPercent")
                .Item("TDSAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt")
                .Item("Narration1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("Narration1")
                .Item("TLimit") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TLimit")
                .Item("TCumAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TCumAmt")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' NC and GC copy creation and approval stamps and mark the row "I"; MC copies
                ' modification stamps and marks it "U"; A copies approval stamps; R only sets
                ' Reject to "Y".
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
                    .Item("Reject") = "Y"
                End If
            End With
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            ' FnXMLInAttrFrmt serialises the row for the data layer, with the dataset named
            ' NewDataSet and the table MiscTxnHdr.
            strMiscTxnHdrDS = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strMiscTxnHdrDS
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds MiscTxnDet rows from the grid. It finds the highest serial already used, numbers
    ''' blank rows after it, draws a TxnID for rows without one, resolves the operation and option
    ''' ids per row, and writes serials and TxnIDs back into dsTranDet so FnBuildHdrDS and the
    ''' returned grid see the same values.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dsHdrMiscTxn As DataSet
        Dim dr As DataRow, dsOprtnID As DataSet, dsSlSet As DataSet, dsDltSet As DataSet
        Dim intRows, intRw, intSlNo As Integer
        Dim strSlNo, strPrdId, strGLHead, strTxnBrID As String
        Dim strTxnPrdID, strTxnOprtnID, strPrdType, strTxnType, strOtnTypID As String
        Dim strMiscTxnDetDS As String
        Try

            dsHdrMiscTxn = New DataSet
            dsSlSet = New DataSet
            dsDltSet = New DataSet
            intSlNo = 0
            ' Blank serials are skipped; with grid serials 1, 2 and blank, the highest is 2.
            For intRows = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Not Trim(dsTranDet.Tables(0).Rows(intRows).Item("TxnInsGrpSlNo")) = "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intRows).Item("TxnInsGrpSlNo")) > intSlNo Then intSlNo = dsTranDet.Tables(0).Rows(intRows).Item("TxnInsGrpSlNo")

                End If
            Next

            intRows = 0
            ' Deleted rows count toward the highest serial, so a new row does not reuse a serial a
            ' deleted row still holds; a deleted row with serial 3 raises the highest to 3.
            If Not Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) = "" Then
                dsDltSet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"), "")
                For intRows = 0 To dsDltSet.Tables(0).Rows.Count - 1
                    If CInt(dsDltSet.Tables(0).Rows(intRows).Item("TxnInsGrpSlNo")) > intSlNo Then intSlNo = dsDltSet.Tables(0).Rows(intRows).Item("TxnInsGrpSlNo")
                Next
            End If
            ' intFinVal keeps the highest serial before new numbering; in the example above the
            ' blank row then gets 4 while intFinVal stays 3.
            intFinVal = intSlNo
            For intRows = 0 To dsTranDet.Tables(0).Rows.Count - 1

                dr = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dr)
                strPrdId = dsTranDet.Tables(0).Rows(intRows).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(intRows).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intRows).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRows).Item("OptnTypeID")

                ' Only the first grid row may carry a BOID; when it does, that BOID is the
                ' operation id and the credit lookup is made only for the product type.
                If intRows = 0 Then
                    If Not Trim(dsTranDet.Tables(0).Rows(intRows).Item("BOID")) = "" Then
                        strTxnOprtnID = dsTranDet.Tables(0).Rows(intRows).Item("BOID")
                        dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    Else
                        If dsTranDet.Tables(0).Rows(intRows).Item("TxnType") = "Credit" Then
                            dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                            strTxnOprtnID = dsOprtnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                            strTxnOprtnID = dsOprtnID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                Else
                    If dsTranDet.Tables(0).Rows(intRows).Item("TxnType") = "Credit" Then
                        dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strTxnOprtnID = dsOprtnID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strTxnOprtnID = dsOprtnID.Tables(0).Rows(0).Item("OprtnId")
                    End If

                End If

                ' The product type comes from the second table of the operation-id lookup and
                ' prefixes the TXN sequence name below.
                strPrdType = dsOprtnID.Tables(1).Rows(0).Item("PrdType")
                ' The business-operation lookup takes "D" or "C" from the grid's Debit/Credit text
                ' and supplies OptnType and OptnId for the row.
                dsSlSet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strTxnOprtnID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(intRows)
                    ' A blank serial takes the next number and is also written into dsTranDet, so
                    ' later builders see the filled value.
                    If Trim(dsTranDet.Tables(0).Rows(intRows).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intSlNo + 1
                        dsTranDet.Tables(0).Rows(intRows).Item("TxnInsGrpSlNo") = intSlNo + 1
                        intSlNo = intSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intRows).Item("TxnInsGrpSlNo")
                    End If
                    'For Jv posting grdTxnID will be the key of part_tTxn to
                    'get TxnOprID
                    If Trim(dsTranDet.Tables(0).Rows(intRows).Item("TxnIDHdr")) = "" Then
                        ' A row with no TxnIDHdr gets a new id from the sequence named after its
                        ' product type plus "TXN", stored in the grid row as well.
                        dsTranDet.Tables(0).Rows(intRows).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intRows).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intRows).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intRows).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intRows).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intRows).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intRows).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intRows).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strTxnOprtnID
                    .Item("OptnType") = dsSlSet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRows).Item("OptnTypeID")
                    .Item("OptnID") = dsSlSet.Tables(0).Rows(0).Item("OptnId")
                    ' "Debit" maps to "D" with DrAmt as the amount; any other text maps to "C"
                    ' with CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intRows).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intRows).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRows).Item("DrAmt"), dsTranDet.Tables(0).Rows(intRows).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intRows).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intRows).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRows).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' For NC every row is sent as "NI"; other operations pass on the grid row's
                    ' own status, such as MI or U.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intRows).Item("GrdRecStatus")
                    End If
                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strMiscTxnDetDS = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strMiscTxnDetDS


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the Ledger XML for the ledger post, one Ledger element per grid row, each holding one
    ''' HeaderLdgr and one DetailLdgr row. It depends on FnBuildMiscTxnHdrDS for strIGrp and on
    ''' FnBuildMiscTxnDetDS for TxnIDs, serials and intFinVal, and it leaves dsOwnHdr and dsOwnDet
    ''' empty.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drHdr, drDet As DataRow
        Dim intRow, intHdrUnqID As Integer
        Dim strhdr, strPrdId, strGLHead, strTxnBrID As String
        Dim strGL_OprID, strCashOprID, strTxnOprtnID, strLdgrXML, strTxnOprtnTyp, strPrdType As String
        Dim dsTxnOprtn, dsOprtnID, dsSlSet, dsCashOprtnID, dsContraDr, dsTxnBusnsOprtn As DataSet
        Try
            intHdrUnqID = 0
            dsCashOprtnID = New DataSet
            dsTxnOprtn = New DataSet
            dsOprtnID = New DataSet
            dsSlSet = New DataSet
            dsContraDr = New DataSet

            dsTxnBusnsOprtn = New DataSet
            ' Serials for rows still lacking one continue from intFinVal, the highest serial
            ' before FnBuildMiscTxnDetDS numbered new rows.
            Dim intSeq As Integer = intFinVal
            ' The BRDID column is added to the detail table FnInitOwnDetlDS created; adding it
            ' twice to the same table would throw, so this runs once per init.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))

            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drHdr)

                ' Both the credit and debit operation ids for the row's product are fetched, plus
                ' the two operation-type-wide ids used as contra ids below.
                dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRow).Item("PrdID"))
                dsCashOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRow).Item("PrdID"))

                dsTxnOprtn = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraDr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strPrdType = dsOprtnID.Tables(1).Rows(0).Item("PrdType")

                ' intHdrUnqID stays 0 because each row is removed after serialising, so row 0 is
                ' always the current one.
                With dsOwnHdr.Tables(0).Rows(intHdrUnqID)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intRow).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRow).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The TxnID is taken by index from dsMiscDet, so both loops must walk
                    ' dsTranDet in the same order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRow).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp  'To correct BalDet for JV generated from Part txns
                    .Item("JVNo") = ""
                    ' The operation id is the row's BOID when given, else the credit or debit id
                    ' fetched for the product.
                    If dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprtnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow).Item("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow).Item("BOID")) = "" Then
                            .Item("OprID") = dsCashOprtnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' NC and GC copy creation and approval stamps; MC marks MI and NI rows as
                    ' inserts and other rows as updates, stamped with the modifier; A uses the
                    ' approver as creator.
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
                        If dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "NI" Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intRow).Item("TxnCyID")
                    ' HdrUnqID numbers the header and its detail with the same value, so grid row
                    ' 0 pairs header 1 with detail 1.
                    .Item("HdrUnqID") = intRow + 1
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
                ' Each grid row becomes one Ledger element holding a NewDataSet with that row's
                ' header and detail. With 2 grid rows the string is <Ledger><NewDataSet>hdr1
                ' det1</NewDataSet></Ledger><Ledger><NewDataSet>hdr2 det2</NewDataSet></Ledger>.
                ' strLdgrXML starts as Nothing, which & treats as an empty string.
                strLdgrXML = strLdgrXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                drDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drDet)

                strPrdId = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(intRow).Item("GLHeadID")
                strTxnOprtnTyp = dsTranDet.Tables(0).Rows(intRow).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                ' The detail's option lookup uses the operation id just chosen for the header, so
                ' both rows agree.
                strTxnOprtnID = dsOwnHdr.Tables(0).Rows(intHdrUnqID).Item("OprID")
                dsTxnBusnsOprtn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHead, IIf(strTxnOprtnTyp = "Debit", "D", "C"), strTxnOprtnID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intHdrUnqID)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTxnBusnsOprtn.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                    .Item("OptnName") = dsTxnBusnsOprtn.Tables(0).Rows(0).Item("OptnName")
                    ' The option id here is the row's GL head id, not the lookup's OptnId.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intRow).Item("GLHeadID")
                    .Item("SetlmntID") = dsTxnBusnsOprtn.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsTxnBusnsOprtn.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow).Item("DrAmt"), dsTranDet.Tables(0).Rows(intRow).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRow).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"

                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"

                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' On a BRS ledger each newly added row, MI or NI, gets a BRDID from a sequence
                    ' named after the product type.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intRow).Item("GrdRecStatus") = "NI" Then
                            'this is to get the no of records in the ldgr DET which got newly added either in PartTxn or in JV.
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If

                    ' When the first grid row has a BOID, every later row uses that BOID as its
                    ' contra; the first row, and every row when no BOID is given, takes the
                    ' opposite operation's id, the debit id for a credit and the credit id for a
                    ' debit.
                    If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                        If intRow <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnOprtnTyp = "Credit" Then
                                .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsTxnOprtn.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnOprtnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsTxnOprtn.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0).Item("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0).Item("TXTInFavour")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intRow).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow).Item("Narration")

                    .Item("HdrUnqID") = intRow + 1

                    ' A row whose serial is a single space gets the next number after intSeq;
                    ' otherwise the grid serial, which FnBuildMiscTxnDetDS has already filled for
                    ' blank rows, is used.
                    If dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intSeq + 1
                        intSeq = intSeq + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnOprtnTyp = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                ' The detail row is appended inside the same NewDataSet and the element is closed,
                ' completing one Ledger element per grid row.
                strLdgrXML = strLdgrXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet") & "</NewDataSet></Ledger>"

                ' Removing the rows keeps row 0 free for the next grid row and leaves both tables
                ' empty for FnBuildDelXMl.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds Ledger XML for rows the user deleted in a modify, in the same shape as FnBuildHdrDS
    ''' but with every header and detail marked "WH". It runs after FnBuildHdrDS and reuses its
    ''' emptied dsOwnHdr and dsOwnDet, including the BRDID column added there.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drHdr, drDet As DataRow

        Dim intRow, intHdrUnqID As Integer
        Dim strhdr, strPrdId, strGLHead, strTxnBrID As String
        Dim strGL_OprID, strCashOprID, strTxnOprtnID, strLdgrXML, strTxnOprtnTyp, strPrdType As String

        Dim dsTxnOprtn, dsOprtnID, dsSlSet, dsCashOprtnID, dsDltSet, dsTxnBusnsOprtn As DataSet
        Try
            intHdrUnqID = 0

            dsCashOprtnID = New DataSet
            dsTxnOprtn = New DataSet
            dsOprtnID = New DataSet
            dsSlSet = New DataSet
            dsDltSet = New DataSet

            dsTxnBusnsOprtn = New DataSet

            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drHdr)

                ' Here dsCashOprtnID holds the credit lookup and dsDltSet the debit lookup, and
                ' they supply the operation id as in FnBuildHdrDS.
                dsCashOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRow).Item("PrdID"))
                dsDltSet = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRow).Item("PrdID"))

                dsTxnOprtn = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprtnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                ' The product type is read from the credit lookup's second table, as in the other
                ' builders.
                strPrdType = dsCashOprtnID.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intHdrUnqID)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intRow).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRow).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow).Item("BOID")) = "" Then
                            .Item("OprID") = dsCashOprtnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow).Item("BOID")) = "" Then
                            .Item("OprID") = dsDltSet.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' "WH" is the status this code gives to rows being withdrawn; HdrUnqID is left
                    ' empty for them.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intRow).Item("TxnCyID")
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
                strLdgrXML = strLdgrXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                drDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drDet)

                strPrdId = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(intRow).Item("GLHeadID")
                strTxnOprtnTyp = dsTranDet.Tables(0).Rows(intRow).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                strTxnOprtnID = dsOwnHdr.Tables(0).Rows(intHdrUnqID).Item("OprID")
                dsTxnBusnsOprtn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHead, IIf(strTxnOprtnTyp = "Debit", "D", "C"), strTxnOprtnID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intHdrUnqID)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTxnBusnsOprtn.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow).Item("OptnTypeID")
                    .Item("OptnName") = dsTxnBusnsOprtn.Tables(0).Rows(0).Item("OptnName")
                    ' For deleted rows the option id comes from the business-operation lookup,
                    ' unlike FnBuildHdrDS, which uses the GL head id.
                    .Item("OptnID") = dsTxnBusnsOprtn.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsTxnBusnsOprtn.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsTxnBusnsOprtn.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow).Item("DrAmt"), dsTranDet.Tables(0).Rows(intRow).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"

                    .Item("TokenNo") = 0
                    If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                        If intRow <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnOprtnTyp = "Credit" Then
                                .Item("ContraOprtnID") = dsOprtnID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsTxnOprtn.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnOprtnTyp = "Credit" Then
                            .Item("ContraOprtnID") = dsOprtnID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsTxnOprtn.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""

                    ' These three transfer and cheque columns are read from the header copy, so
                    ' the screen header must contain them when a modify removes rows.
                    .Item("TXTtrBrID") = dsTranMst.Tables(0).Rows(0).Item("TXTtrBrID")
                    .Item("TXTTrnACNo") = dsTranMst.Tables(0).Rows(0).Item("TXTTrnACNo")
                    .Item("TXTCHQSlNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQSlNo")
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0).Item("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0).Item("TXTInFavour")
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow).Item("Narration")

                    .Item("HdrUnqID") = ""
                    ' A deleted row keeps its original serial, so the ledger can match the entry
                    ' being withdrawn.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet") & "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet holding only the rows whose TxnType
    ''' equals strFilterTyp. The filter value is placed inside single quotes in the Select
    ''' expression.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dsFilteredDS, dsTempFilteredDS, dsTxnOprtnTyp As DataSet
        Dim dtTemp As DataTable
        Dim drnew As DataRow
        dsFilteredDS = New DataSet
        dsTempFilteredDS = New DataSet
        dtTemp = New DataTable

        drnew = dtTemp.NewRow

        dsTempFilteredDS = dsTranDet.Copy
        ' Reading the source schema first gives the new dataset a table with matching columns, so
        ' LoadDataRow can take each row's ItemArray unchanged.
        Dim stream As New StringReader(dsTempFilteredDS.GetXmlSchema.ToString) 'this schema is to be used for the filtered DS
        dsFilteredDS.ReadXmlSchema(stream)
        If dsTempFilteredDS.Tables(0).DefaultView.Count <> 0 Then
            dtTemp = dsTempFilteredDS.Tables(0).Copy
        End If
        Dim FRows() As DataRow
        FRows = dsTempFilteredDS.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        Dim row As Integer
        Dim Rnew() As Object

        For row = 0 To FRows.Length - 1
            Rnew = FRows(row).ItemArray
            ' LoadDataRow with False leaves the loaded rows in the Added state instead of
            ' accepting them.
            dsFilteredDS.Tables(0).LoadDataRow(Rnew, False)

        Next
        Return dsFilteredDS
    End Function

    ''' <summary>
    ''' Recreates the four work datasets the header, detail and ledger builders write into, so they
    ''' start empty on each save.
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
    ''' Defines the HeaderLdgr table used by the two ledger builders; every column is a string, and
    ''' IsRvrsl is defined but not filled by them.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Dim dcHdrLdgr As DataColumnCollection
        Try

            dsOwnHdr = New DataSet

            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"

            dcHdrLdgr = dsOwnHdr.Tables(0).Columns
            With dcHdrLdgr
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("OprBrID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("JVNo", Type.GetType("System.String"))
                .Add("TXTtrBrID", Type.GetType("System.String"))
                .Add("TXTTrnACNo", Type.GetType("System.String"))
                .Add("TXTCHQSlNo", Type.GetType("System.String"))
                .Add("TXTCHQNo", Type.GetType("System.String"))
                .Add("TTDCHQDt", Type.GetType("System.String"))
                .Add("TXTInFavour", Type.GetType("System.String"))
                .Add("OprType", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))
                .Add("BusnsDt", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
                .Add("CyFK", Type.GetType("System.String"))
                .Add("LstModDt", Type.GetType("System.String"))
                .Add("LstModBy", Type.GetType("System.String"))
                .Add("LstApprvdBy", Type.GetType("System.String"))
                .Add("LstApprvdDt", Type.GetType("System.String"))
                .Add("Approve", Type.GetType("System.String"))
                .Add("Reject", Type.GetType("System.String"))
                .Add("SendToEdit", Type.GetType("System.String"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("MnLdgrInsGrpID", Type.GetType("System.String"))
                .Add("MnLdgrInsGrpSlNo", Type.GetType("System.String"))
                .Add("FrmIDH", Type.GetType("System.String"))
                .Add("Ldgr", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("RVersion", Type.GetType("System.String"))
                .Add("SunRevBrId", Type.GetType("System.String"))
                .Add("SunRevBusnsDt", Type.GetType("System.String"))
                .Add("SunRevTxnId", Type.GetType("System.String"))
                .Add("SunReversed", Type.GetType("System.String"))
                .Add("IsRvrsl", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Defines the DetailLdgr table; FnBuildHdrDS adds a BRDID column to it later.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Dim dcDtlLdgr As DataColumnCollection
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")

            dcDtlLdgr = dsOwnDet.Tables(0).Columns
            With dcDtlLdgr
            .Add("TxnIDSubSlNo", Type.GetType("System.String"))
            .Add("OptnType", Type.GetType("System.String"))
            .Add("OptnTypeID", Type.GetType("System.String"))
            .Add("OptnName", Type.GetType("System.String"))
            .Add("OptnID", Type.GetType("System.String"))
            .Add("SetlmntID", Type.GetType("System.String"))
            .Add("SetlmntOptnName", Type.GetType("System.String"))
            .Add("Amount", Type.GetType("System.String"))
            .Add("TxnID", Type.GetType("System.String"))
            .Add("FASTxnID", Type.GetType("System.String"))
            .Add("GrdRecStatus", Type.GetType("System.String"))
            ' TokenNo is the only non-string column, and both ledger builders set it to 0.
            .Add("TokenNo", Type.GetType("System.Int32"))
            .Add("ContraOprtnID", Type.GetType("System.String"))
            .Add("TxnBrID", Type.GetType("System.String"))
            .Add("TxnPrdID", Type.GetType("System.String"))
            .Add("TxnACNo", Type.GetType("System.String"))
            .Add("TxnJVNo", Type.GetType("System.String"))
            .Add("TxnChqNo", Type.GetType("System.String"))
            .Add("TXTtrBrID", Type.GetType("System.String"))
            .Add("TXTTrnACNo", Type.GetType("System.String"))
            .Add("TXTCHQSlNo", Type.GetType("System.String"))
            .Add("TXTCHQNo", Type.GetType("System.String"))
            .Add("TTDCHQDt", Type.GetType("System.String"))
            .Add("TXTInFavour", Type.GetType("System.String"))
            .Add("TxnChqDt", Type.GetType("System.String"))
            .Add("TxnDraweeBnk", Type.GetType("System.String"))
            .Add("TxnDraweeBrn", Type.GetType("System.String"))
            .Add("TxnInFavourof", Type.GetType("System.String"))
            .Add("ValueDt", Type.GetType("System.String"))
            .Add("AvailDt", Type.GetType("System.String"))
            .Add("Narration", Type.GetType("System.String"))
            .Add("Realised", Type.GetType("System.String"))
            .Add("RealisedDt", Type.GetType("System.String"))
            .Add("HdrUnqID", Type.GetType("System.String"))
            .Add("InsGrpSlNo", Type.GetType("System.String"))
            .Add("MnLdgrInsGrpID", Type.GetType("System.String"))
            .Add("MnLdgrInsGrpSlNo", Type.GetType("System.String"))
            .Add("Ldgr", Type.GetType("System.String"))
            .Add("TxnType", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Defines the MiscTxnHdr table that FnBuildMiscTxnHdrDS fills with one row.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Dim dcHdr As DataColumnCollection
        Try
            dsMiscHdr = New DataSet

            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            dcHdr = dsMiscHdr.Tables(0).Columns
            With dcHdr
                .Add("OprBrID", Type.GetType("System.String"))
                .Add("IBTNo", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TXTtrBrID", Type.GetType("System.String"))
                .Add("TXTTrnACNo", Type.GetType("System.String"))
                .Add("TXTCHQSlNo", Type.GetType("System.String"))
                .Add("TXTCHQNo", Type.GetType("System.String"))
                .Add("TTDCHQDt", Type.GetType("System.String"))
                .Add("TXTInFavour", Type.GetType("System.String"))
                .Add("cashamt", Type.GetType("System.String"))
                .Add("BrID1", Type.GetType("System.String"))
                .Add("PrdID1", Type.GetType("System.String"))
                .Add("AcctID1", Type.GetType("System.String"))
                .Add("GLHeadID1", Type.GetType("System.String"))
                .Add("DBrID1", Type.GetType("System.String"))
                .Add("DPrdID1", Type.GetType("System.String"))
                .Add("DAcctID1", Type.GetType("System.String"))
                .Add("DGLHeadID1", Type.GetType("System.String"))
                .Add("STApp", Type.GetType("System.String"))
                .Add("STRegNo", Type.GetType("System.String"))
                .Add("STPercent", Type.GetType("System.String"))
                .Add("STAmt", Type.GetType("System.String"))
                .Add("STEligiblePercentage", Type.GetType("System.String"))
                .Add("STGrossAmt", Type.GetType("System.String"))
                .Add("TDSApp", Type.GetType("System.String"))
                .Add("TDSPanNo", Type.GetType("System.String"))
                .Add("TDSPercent", Type.GetType("System.String"))
                .Add("TDSAmt", Type.GetType("System.String"))
                .Add("Narration1", Type.GetType("System.String"))
                .Add("TLimit", Type.GetType("System.String"))
                .Add("TCumAmt", Type.GetType("System.String"))
                .Add("IsRvrsl", Type.GetType("System.String"))
                .Add("JVNo", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("Approve", Type.GetType("System.String"))
                .Add("Reject", Type.GetType("System.String"))
                .Add("SendToEdit", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
                .Add("LstModDt", Type.GetType("System.String"))
                .Add("LstModBy", Type.GetType("System.String"))
                .Add("ApprvdDt", Type.GetType("System.String"))
                .Add("ApprvdBy", Type.GetType("System.String"))
                .Add("LstApprvdDt", Type.GetType("System.String"))
                .Add("LstApprvdBy", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Defines the MiscTxnDet table that FnBuildMiscTxnDetDS fills with one row per grid entry.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Dim dcDet As DataColumnCollection
        Try
            dsMiscDet = New DataSet

            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"

            dcDet = dsMiscDet.Tables(0).Columns
            With dcDet

                .Add("TxnInsGrpSlNo", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("BrId", Type.GetType("System.String"))
                .Add("PrdId", Type.GetType("System.String"))
                .Add("AcctId", Type.GetType("System.String"))
                .Add("GlHeadId", Type.GetType("System.String"))
                .Add("OprType", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))
                .Add("OptnType", Type.GetType("System.String"))
                .Add("OptnTypeID", Type.GetType("System.String"))
                .Add("OptnID", Type.GetType("System.String"))
                .Add("TxnType", Type.GetType("System.String"))
                .Add("TxnAmt", Type.GetType("System.String"))
                .Add("TxnCyID", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("ProcessingDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Realised", Type.GetType("System.String"))
                .Add("RealisedDt", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Defines the one-table FASDet dataset that FnBuildFASDet fills.
    ''' </summary>
    Private Function FnInitFASDS()
        Dim dcHdrCBJVDet As DataColumnCollection

        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            dcHdrCBJVDet = dsFasDet.Tables(0).Columns
            With dcHdrCBJVDet

                .Add("BrID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row FASDet XML with branch, business date, creator, log date and FASTxnID. It
    ''' writes row 0, so FnInitFASDS must run just before it.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drHdrCBJVDet As DataRow

        Dim intRow As Integer
        Try

            drHdrCBJVDet = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drHdrCBJVDet)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                ' FASTxnID comes from the screen header, so a new record sends the "0" set at
                ' fetch, not the group id drawn later by FnBuildMiscTxnHdrDS.
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")

            End With

            Dim strHdrDS As String
            strHdrDS = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strHdrDS
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Routes fetch operations: V and M run key-field validation and then FnFetchDetls; G, U and H
    ''' go to FnFetchHDU. Other tags return an empty array.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Dim strDtl() As String = New String(2) {}


        Try

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V", "M"
                    strDtl = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strDtl(0) = "-1" Then
                        strDtl = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    strDtl = FnFetchHDU(XMLStr)
            End Select

            Return strDtl
        Catch

            Throw
        Finally

        End Try


    End Function

    ''' <summary>
    ''' Prints the voucher list for the record. It builds a two-row TBLCONTROL table from the XML in
    ''' TBLCONTROL's second column, runs business-rule validation unless overridden, fills each
    ''' report parameter from its configured source, and stores the report URL in TBLCONTROLDEF. It
    ''' closes the connection in Finally.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim strDtl(0 To 3) As String
        Dim strTmp(2) As String
        Dim dsPrnttbl, dsReport, dsParam As DataSet
        Dim strQuery, strQuery1, strRepName, strURL, RvID, Reportname, StrEntStmnts, strBrnDt As String
        Dim strreportid, strOprBRID As String
        Dim strname() As String
        Dim strbrReportCode As String
        Dim strpmrtValue() As String
        Dim tname As String = ""
        Dim tvalue, fvalue As String
        Dim ivalue As Integer = 0
        Dim wid, parentGid As String
        Dim strParamval() As String
        Dim ParamPos() As String
        Dim tableNames() As String
        Dim strResult() As String = New String(2) {}
        Dim strExceptionMsg As String
        Dim breportURL, strVchNo As String
        Dim breportName, strNewXML, strbrec, strbMsg, strCrencyID As String

        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' strLang is a field, so the browser language set here stays in effect for later calls
            ' on this instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBRID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)


            strRepName = "VchrLst"
            strXML = objTTDepr.FnDSToXML(dsOM)
            Dim dsVchLst As DataSet = New DataSet
            ' The XML in the second column of TBLCONTROL must parse to a table with at least two
            ' rows, since rows 0 and 1 are both filled below.
            dsVchLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsVchLst.Tables(0).TableName = "TBLCONTROL"
            dsVchLst.Tables(0).Columns.Add("VchrDt")
            dsVchLst.Tables(0).Columns.Add("VchrType")
            dsVchLst.Tables(0).Columns.Add("FromDate")
            dsVchLst.Tables(0).Columns.Add("OptionType")
            dsVchLst.Tables(0).Columns.Add("ToDate")
            dsVchLst.Tables(0).Columns.Add("FromNo")
            dsVchLst.Tables(0).Columns.Add("ToNo")
            dsVchLst.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsVchLst.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsVchLst.Tables(0).Rows(0).Item("FromDate") = ""
            dsVchLst.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsVchLst.Tables(0).Rows(0).Item("ToDate") = ""
            dsVchLst.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsVchLst.Tables(0).Rows(0).Item("ToNo") = ""

            ' Row 1 gets the same voucher date, type "JVP", option "ALL" and FASTxnID as row 0.
            dsVchLst.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsVchLst.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsVchLst.Tables(0).Rows(1).Item("FromDate") = ""
            dsVchLst.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsVchLst.Tables(0).Rows(1).Item("ToDate") = ""
            dsVchLst.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsVchLst.Tables(0).Rows(1).Item("ToNo") = ""

            ' With override the validation is skipped and the status preset to "-1".
            If AllowOverride = "True" Then
                strResult(0) = "-1"
            Else
                strResult = objbr.FnBrValidation(strMnuID, strXML, strOPRTN, strUnqID, strLang)
            End If

        ' A "0" from validation is returned as it came back, without building report parameters.
        If strResult(0) = 0 Then
        Else

            strResult(0) = "-1"
                strResult = objReports.FnGetParamByOrder(strUnqID, strRepName)

            If strResult(0) = "-1" Then
                dsParam = objTTDepr.FnXMLToDS(strResult(1), "")
                Dim strValue As String
                Dim strTableName(), strFieldNames() As String
                ReDim strName(dsParam.Tables(0).Rows.Count - 1)
                ReDim strFieldNames(dsParam.Tables(0).Rows.Count - 1)
                ReDim strTableName(dsParam.Tables(0).Rows.Count - 1)
                For ivalue = 0 To dsParam.Tables(0).Rows.Count - 1
                    strName(ivalue) = dsParam.Tables(0).Rows(ivalue).Item("ParameterName")
                    strTableName(ivalue) = dsParam.Tables(0).Rows(ivalue).Item("ParamTblName")
                    strFieldNames(ivalue) = dsParam.Tables(0).Rows(ivalue).Item("ParameterField")
                    strValue = dsParam.Tables(0).Rows(ivalue).Item("ParamSection")
                    ' Parameter sources: D takes a field from dsVchLst, H takes an entity value, X
                    ' takes strURL, and V takes the stored literal.
                    If strValue = "D" Then
                        ' With ParameterName "P1", source "D", table TBLCONTROL and field
                        ' VchrType, this produces "P1=JVP", since row 0's VchrType was set to
                        ' "JVP" above.
                        strName(ivalue) = strName(ivalue) & "=" & FnGetFldValues(dsVchLst, strTableName(ivalue), strFieldNames(ivalue))
                    ElseIf strValue = "H" Then
                        strName(ivalue) = strName(ivalue) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strFieldNames(ivalue))
                    ElseIf strValue = "X" Then
                        'for direct passing values
                        strName(ivalue) = strName(ivalue) & "=" & strURL
                    ElseIf strValue = "V" Then
                        strName(ivalue) = (strName(ivalue) & "=") + dsParam.Tables(0).Rows(ivalue).Item("ParamValue")

                    End If
                Next


                ' The connection is closed before the report call, and Finally closes it once more
                ' after return.
                objTxn.FuncCloseConnection(strUnqID)
                ' ViewReport receives the "name=value" strings and returns the URL placed into
                ' TBLCONTROLDEF for the screen.
                strURL = objViewReport.ViewReport(strUnqID, strRepName, strUsrID, strName)
                strResult(0) = "-1"


                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL
                RvID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                ' The P010 message text is built here from "Receipt Number " and the FASTxnID, not
                ' read from resources.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & RvID, "")
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                    strResult(0) = "0"
                    ' When the report parameter lookup fails, V002 is appended and status "0"
                    ' returned.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
        End If
            Return strResult

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Returns the named field from row 0 of the first table whose name matches TableName. A blank
    ''' value becomes the literal text "Null", so a report parameter reads "Name=Null".
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim ivalue As Integer
        Dim strvalue As Object
        Try
            For ivalue = 0 To Ds.Tables.Count - 1
                If Ds.Tables(ivalue).TableName = TableName Then
                    strvalue = Ds.Tables(ivalue).Rows(0).Item(FieldName)

                    If Len(Trim(strvalue)) = 0 Then
                        strvalue = "Null"
                    End If
                    Return strvalue
                End If
            Next
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fetches a record from the main tables by FASTxnID and business date. V loads the rows into
    ''' the grid and sets record-status entities; M instead reloads the pending version from the
    ''' unauthorised queue, including when the main fetch returns "0". The result is then mapped to
    ''' "-1" or "0" with a message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim dsDtl, dsDtlFild As DataSet
        Dim strIBTNo, strBusnDt As String
        Dim strVchNo, strFASTxnID As String, strDtl() As String = New String(2) {}
        Dim strResult() As String = New String(2) {}
        Try
            dsDtlFild = New DataSet
            dsDtl = New DataSet
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"

                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                ' FnMiscTran_Sel is keyed by operation, menu, FASTxnID and business date; its
                ' element 1 carries the rows as XML.
                strResult = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strVchNo, strBusnDt, "0")

                If strResult(0) = "-1" Then

                    If strOPRTN = "V" Then
                        'Fetch the data into Dataset
                        dsDtlFild = objTTDepr.FnXMLToDS(strResult(1), "")
                        dsDtlFild.Tables(0).TableName = "ITEMDET"
                        ' FASTxnID and BusnDt are dropped from the grid rows before storing them,
                        ' since the header already carries them.
                        dsDtlFild.Tables(0).Columns.Remove("FASTxnID")
                        dsDtlFild.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDtlFild)

                        strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                        ' The record-status entities are filled for the V key, with "Y" and "N" as
                        ' the last two flags.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And strResult(0) = "-1" Then
                        strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                        ' For M the screen shown is the queued copy, parsed back into dsOM by
                        ' FnChkRtnDS.
                        strResult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strResult(0) = "-1" Then
                            strResult = FnChkRtnDS(objTTDepr.FnXMLToDS(strResult(1), ""), XMLstr)
                        End If
                    Else
                        strResult(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strResult(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And strResult(0) = "0" Then
                    strScrMVal = strIBTNo & "|" & strFASTxnID & "|" & strBusnDt
                    strResult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strResult(0) = "-1" Then
                        strResult = FnChkRtnDS(objTTDepr.FnXMLToDS(strResult(1), ""), XMLstr)
                    End If
                End If

                If strResult(0) = "-1" Then
                    strDtl(0) = "-1"
                    strDtl(1) = strResult(1)
                ElseIf strResult(0) = "6" Then
                    strDtl(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strDtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strResult(2) = "0" Then
                    strDtl(0) = "0"
                    strDtl(1) = strResult(1)
                Else
                    ' Any other failure appends P019 for V or V017 otherwise, and rebuilds the
                    ' XML.
                    strDtl(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If

                    strDtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End With
            Return strDtl
        Catch


            Throw

        End Try
    End Function
    ''' <summary>
    ''' Reloads a screen saved elsewhere: G from drafts and U from the unauthorised queue, both
    ''' keyed by HDU_PK_ID, with the stored XML restored through FnChkRtnDS. H and an empty key do
    ''' no lookup, so they fail and get Err013 or, for an empty key, the message for their
    ''' operation.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()

        Dim strResult() As String = New String(2) {}
        Dim strDel As String
        Dim strDtl() As String = New String(2) {}
        Dim dtTbl1, dtTbl2, dtTbl3, dtTemp As DataTable
        Dim dsTmp, dsQry As DataSet

        Try
            dsQry = New DataSet
            dsTmp = New DataSet
            dtTbl1 = New DataTable(strTNameHdr)
            dtTbl2 = New DataTable("TBLCONTROL")
            dtTbl3 = New DataTable("TBLCONTROLDEF")
            dtTemp = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"

            If Not strKeyID = "" Then
                If strOPRTN = "G" Then
                    strDtl = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strDtl(0) = "-1" Then
                        strDtl = FnChkRtnDS(objTTDepr.FnXMLToDS(strDtl(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strDtl = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)

                    If strDtl(0) = "-1" Then
                        strDtl = FnChkRtnDS(objTTDepr.FnXMLToDS(strDtl(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then
                End If

            Else
                ' With no key, the original XML is set as element 1 and then replaced by the
                ' rebuilt XML below.
                strDtl(0) = "0"
                strDtl(1) = XMLstr
            End If

            ' Any status other than "-1", including an unset one after H, adds Err012 for G,
            ' Err013 for H or Err011 for U.
            If strDtl(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If

                strDtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If

            Return strDtl

        Catch

            Throw

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Puts the screen XML into the unauthorised queue under strScrMVal. For MC, an entry already
    ''' in the queue is updated in place. Otherwise, when a parent menu is set and has no entry, the
    ''' parent entry is inserted first from ParentXML and then the screen's own entry; a failed
    ''' parent insert skips the second insert. Any insert failure is reported as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim strRtnMsg() As String, strDtl() As String = New String(2) {}
        Try
            strRtnMsg = New String(2) {}
            With objUnAuth
                ' FuncInitComp is called once before any queue operation in this method.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    strRtnMsg = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' A "0" from the fetch is taken to mean no queued entry exists, so the code
                    ' inserts; any other result leads to FnUpdateUnAuth.
                    If strRtnMsg(0) = "0" Then
                        If Not _ParentMnuId = "" Then

                            strRtnMsg = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

                            If strRtnMsg(0) = "0" Then
                                ' The parent entry goes in before the child, so the child's insert
                                ' runs only after the parent insert returned "-1".
                                strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)

                                If strRtnMsg(0) = "-1" Then
                                    strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If Not strRtnMsg(0) = "-1" Then
                                        strRtnMsg(0) = "0"
                                    End If
                                Else
                                    strRtnMsg(0) = "0"
                                End If
                            Else
                                strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not strRtnMsg(0) = "-1" Then
                                    strRtnMsg(0) = "0"
                                End If
                            End If
                        Else
                            strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not strRtnMsg(0) = "-1" Then
                                strRtnMsg(0) = "0"
                            End If
                        End If
                    Else
                        ' The update passes the modifier and modification time received as ModBy
                        ' and ModDt.
                        strRtnMsg = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' For new saves the same parent-then-child insert order applies, with no
                    ' update path.
                    If Not _ParentMnuId = "" Then

                        strRtnMsg = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

                        If strRtnMsg(0) = "0" Then
                            strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)

                            If strRtnMsg(0) = "-1" Then
                                strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not strRtnMsg(0) = "-1" Then
                                    strRtnMsg(0) = "0"
                                End If
                            Else
                                strRtnMsg(0) = "0"
                            End If
                        Else
                            strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not strRtnMsg(0) = "-1" Then
                                strRtnMsg(0) = "0"
                            End If
                        End If
                    Else
                        strRtnMsg = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not strRtnMsg(0) = "-1" Then
                            strRtnMsg(0) = "0"
                        End If
                    End If
                End If
            End With
            Return strRtnMsg
        Catch

            Throw

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen as a draft inside its own transaction: a new draft when HDU_PK_ID is
    ''' empty, an update otherwise. It commits with P005 or rolls back with P026, then closes the
    ''' connection.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strKeyId, strDtl As String
        Dim strDraft(2) As String
        Try

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft stores the entire dsOM as XML, so a G fetch can restore every table
            ' through FnChkRtnDS.
            strDtl = objTTDepr.FnDSToXML(dsOM)
            ' The draft key uses the same "IBTNo|FASTxnID|BusnDt" form as the queue entries.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            strKeyId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strKeyId = "" Then
                    strDraft = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDtl, strUsrID, strLogDtTime)
                Else
                    strDraft = .FnUpdateDraft(strUnqID, strKeyId, strDispFld, strDtl, strUsrID, strLogDtTime)
                End If
            End With

            If strDraft(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here, and FnSetToDB's Finally closes the same key once
            ' more.
            objTxn.FuncCloseConnection(strUnqID)
            Return strDraft
        Catch

            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        Finally

        End Try
    End Function


    ''' <summary>
    ''' Restores a screen stored as XML in the first cell of the first row of DS, keeps the current
    ''' HDU_PK_ID so a later save or delete targets the same stored entry, and fills record-status
    ''' entities for M, U and H. If DS has no table or no rows, the array is returned with no
    ''' elements set, which callers do not treat as "-1".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim dsTmp As DataSet
        Dim strKeyID As String
        Dim strStatus() As String = New String(2) {}
        Try

            dsTmp = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then

                    Dim strTmpXML As String
                    ' The stored value is itself a screen XML document, parsed into a second
                    ' dataset that replaces dsOM.
                    strTmpXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strTmpXML, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet

                            dsOM = DS.Copy


                            ' The request's HDU_PK_ID overwrites the stored one, so the reply
                            ' keeps pointing at the draft or queue entry it was loaded from.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            strStatus(0) = "-1"

                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                ' For U the key is rebuilt from the restored record, since the
                                ' request may not carry its IBTNo, FASTxnID and date.
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")

                            End If
                            strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strStatus(0) = "0"
                            strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strStatus(0) = "0"
                        strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If

            Return strStatus
        Catch

            Throw

        Finally

        End Try
    End Function


    ''' <summary>
    ''' Defines the TransactionDetails table FnBuildFASRecs fills; DsFas is replaced each time, so
    ''' earlier rows are discarded.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Dim dcHdrCBJVTxn As DataColumnCollection
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")

            dcHdrCBJVTxn = DsFas.Tables(0).Columns
            With dcHdrCBJVTxn
                .Add("OprtngBrID", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                .Add("VchNo", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("GLHeadID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("AcctBrID", Type.GetType("System.String"))
                .Add("ValDt", Type.GetType("System.String"))
                .Add("AvalDt", Type.GetType("System.String"))
                .Add("TxnType", Type.GetType("System.String"))
                .Add("DrAmt", Type.GetType("System.String"))
                .Add("CrAmt", Type.GetType("System.String"))
                .Add("CyID", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("InitFrom", Type.GetType("System.String"))
                .Add("IsRvrsl", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds one TransactionDetails row per grid row with branch, product, GL head, account,
    ''' amounts and currency, tagged InitFrom "STSO". The voucher type depends on the row count:
    ''' with 5 rows, rows 0 to 2 are BPVSO and rows 3 and 4 JVSO; with any other count, rows 0 and 1
    ''' are BPVSO and rows 2 and 3 JVSO.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drHdrCBJVTxn As DataRow
        Dim intRow As Integer
        Try

            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drHdrCBJVTxn = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drHdrCBJVTxn)

                With DsFas.Tables(0).Rows(intRow)
                    .Item("OprtngBrID") = strBrId
                    ' With 4 rows, rows 0 and 1 get BPVSO and rows 2 and 3 JVSO; with 6 rows, rows
                    ' 4 and 5 match neither block and keep an empty VchType.
                    If dsTranDet.Tables(0).Rows.Count = 5 Then
                        If intRow = 0 Or intRow = 1 Or intRow = 2 Then
                            .Item("VchType") = "BPVSO"
                        End If
                        If intRow = 3 Or intRow = 4 Then
                            .Item("VchType") = "JVSO"
                        End If
                    End If
                    If dsTranDet.Tables(0).Rows.Count <> 5 Then
                        If intRow = 0 Or intRow = 1 Then
                            .Item("VchType") = "BPVSO"
                        End If
                        If intRow = 2 Or intRow = 3 Then
                            .Item("VchType") = "JVSO"
                        End If
                    End If
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRow).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intRow).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRow).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intRow).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intRow).Item("ValueDt")
                    ' AvalDt is the business date for every row, while ValDt comes from the grid
                    ' row.
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intRow).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intRow).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intRow).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow).Item("Narration")
                    .Item("InitFrom") = "STSO"
                End With

            Next
            Dim strHdrDS As String
            strHdrDS = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strHdrDS
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the next sequence value for the purpose and branch without calling SetNextValue; it
    ''' returns Nothing when the reply has no table or no row.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeqNo, dsSeq As DataSet
        Dim strSeqNo As String
        Try
            dsSeqNo = New DataSet
            dsSeq = New DataSet

            With objSeqGen
                dsSeqNo = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsSeqNo.Tables.Count > 0 Then
                    If dsSeqNo.Tables(0).Rows.Count > 0 Then
                        strSeqNo = dsSeqNo.Tables(0).Rows(0).Item("Value")
                        Return strSeqNo
                    End If
                End If
            End With
        Catch

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Passes strCurVal to SetNextValue and returns the reply's Value when Changed is not "0", or
    ''' strCurVal otherwise.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeq As DataSet
        Dim strSeqNo As String
        Try
            dsSeq = New DataSet
            Dim dsTmp As DataSet = New DataSet
            With objSeqGen
                dsTmp = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsTmp.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strSeqNo = dsTmp.Tables(0).Rows(0).Item("Value")
                Else
                    strSeqNo = strCurVal
                End If
            End With
            Return strSeqNo
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Draws the next value, then confirms it through SetNextValue. If the reply's Changed is "1"
    ''' the value it returns is used, else the drawn value, so a value changed by the sequence store
    ''' wins. It uses the strUnqID field, so that field must be set first.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeqNo, dsSeq As DataSet
        Dim strSeqNo As String
        Try
            dsSeqNo = New DataSet
            dsSeq = New DataSet

            With objSeqGen
                dsSeqNo = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsSeqNo.Tables.Count > 0 Then
                    If dsSeqNo.Tables(0).Rows.Count > 0 Then
                        strSeqNo = dsSeqNo.Tables(0).Rows(0).Item("Value")

                        dsSeq = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strSeqNo, strPurpose, "", strBrID), "")
                        If dsSeq.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsSeq.Tables(0).Rows(0).Item("Value")
                        Else
                            Return strSeqNo
                        End If
                    End If
                End If
            End With
        Catch

            Throw

        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column when missing and writes ItmVal into every row of the first
    ''' table. An empty ItmVal writes nothing, so passing "" only ensures the column exists.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intRows As Integer
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For intRows = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(intRows).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row HeaderDetail XML from the menu id, branch, group id, business date, log
    ''' date and user, with fixed TxnSrc text; the dataset name is set to NewDataSet before
    ''' serialising.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim strXMLOutput() As String = New String(2) {}
        Dim dcApprvl As DataColumnCollection
        Dim drApprovl As DataRow
        Dim strApprvl As String
        Try
            dsApproval = New DataSet
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dcApprvl = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dcApprvl
                .Add("ScrID", Type.GetType("System.String"))
                .Add("OprtnID", Type.GetType("System.String"))
                .Add("SetlmntID", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("UIMapID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TXTtrBrID", Type.GetType("System.String"))
                .Add("TXTTrnACNo", Type.GetType("System.String"))
                .Add("TXTCHQSlNo", Type.GetType("System.String"))
                .Add("TXTCHQNo", Type.GetType("System.String"))
                .Add("TTDCHQDt", Type.GetType("System.String"))
                .Add("TXTInFavour", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
            End With
            drApprovl = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(drApprovl)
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
            strApprvl = objTTDepr.FnDSToXML(dsApproval)
            Return strApprvl
        Catch ex As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' For N and NC it sets the task-name entity and returns the dataset it was given; the
    ''' parameter dsOM hides the field of the same name.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strKeyID As String
        Try
            Dim strGrid As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                ' strKeyID is never assigned in this method, and concatenating Nothing adds no
                ' text, so the value written is "HideKeyFlds".
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strKeyID & "HideKeyFlds")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
