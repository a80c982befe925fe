' Serves one miscellaneous-transaction screen. Each public entry point parses the incoming XML
' into the shared dataset dsOM and the entity collection ColnEntVar, reloads the session fields,
' and keys a connection on user, menu and timestamp. It then dispatches on the operation tag to
' fetch, draft, save, approve, reject, delete or print. Saves run FnConfirm and then
' FnSetMiscTran, which rebuilds scratch datasets and turns header, detail and ledger rows into XML
' before writing them, the ledger posting and the unauthorised-queue entry in one serializable
' transaction. Replies are string arrays: element 0 is "-1" on success, and element 1 is the
' reserialised screen with its messages.
Imports System.Xml
Imports System.IO
Imports WELNONO.BRValidation
Imports WELNONOFRW
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports TTDataAccess

Partial Public Class OM_MiscTrans_BPVRO

#Region "Variable Declaration"

    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' Business-rule object. Each entry point copies this screen's caption and schema into it
    ''' before it validates key fields or whole records.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_BPV                     'BL Class
    ''' <summary>
    ''' Data-access object for this screen: record fetches, inserts, modifies, approvals, rejections
    ''' and deletes, plus the operation-id lookups that the builders need.
    ''' </summary>
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_BPVRO                 'DAL Class
    ''' <summary>
    ''' Posts and removes the ledger entries built by FnBuildHdrDS and FnBuildDelXMl. Its caption is
    ''' set just before each posting call.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting


    ''' <summary>
    ''' Connections and transactions are looked up by the string key strUnqID. Every begin, commit,
    ''' rollback and close in this class must therefore pass the same key that the entry point
    ''' built.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence source used by FnSetAutoNum, FnGenID and FnSetID to issue group numbers,
    ''' transaction ids and BRS detail ids.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Maintains the unauthorised queue. Records awaiting approval are stored, fetched, updated,
    ''' approved, rejected and deleted under a menu id and the composite key held in strScrMVal.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft storage. Drafts are addressed by the HDU_PK_ID value of TBLCONTROLDEF, which becomes
    ''' strKeyID.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft                ' Object for Draft

    Private objbr As New WELNONO.BRValidation.ClsBRValidation

    ''' <summary>
    ''' Report objects used by Fnprint: the data object lists the report parameters in order, and
    ''' the report object turns the formatted parameters into a URL.
    ''' </summary>
    Private objViewReport As New WELNONO.OM_Reports.Report ' Report Class
    Private objReports As New WELNONO.DAL_Reports.DAL_Report


    ''' <summary>
    ''' Screen dataset shared by every method. Each FuncGetXMLString call refills it from the given
    ''' XML, so an edit made before a reparse survives only if it was first serialised back into
    ''' that XML.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity-variable collection filled by the same parse as dsOM. The ev* values are read with
    ''' FnRtnEntColValue and changed with FnChngEntColValues before being serialised back into the
    ''' reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Message language for resource lookups. Fnprint replaces it with the browser language from
    ''' evUsrBrwLang, and the instance keeps that value for later calls.
    ''' </summary>
    Dim strLang As String = "en-US"

#Region "PublicVariable"
    ''' <summary>
    ''' Set to "Y" once a transaction has been opened, and also by the fetch helpers. The Catch
    ''' blocks of FnSetMiscTran and FnSetDraft use it to decide whether to roll back. Nothing in
    ''' this class sets it to any other value.
    ''' </summary>
    Dim strTxnFlg As String
#End Region

#Region "Private Variable"

    ''' <summary>
    ''' Draft or queue key read from TBLCONTROLDEF.HDU_PK_ID. After a GC save, FnSetMiscTran deletes
    ''' the draft stored under this key.
    ''' </summary>
    Private strKeyID As String
    Private strConn As String
    Private StrErrMsg As String
    Private XMLSchema As String
    Private strMsgs As String

    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strOptnTypeID As String
    Private strLogDt As String
    Private strLogDtTime As String
    ''' <summary>
    ''' Connection key built from user id, menu id and timestamp joined with no separator; for
    ''' example user "U1", menu "M7" and timestamp "T9" give "U1M7T9". Fnprint does not rebuild it,
    ''' so it relies on the entry point that called it.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Set to "INT_tMiscTxnHdr" by the entry points. The private helpers that index
    ''' dsOM.Tables(strTNameHdr) depend on that having happened first.
    ''' </summary>
    Private strTNameHdr As String
    Private strTNameDet As String
    Private strBrId As String
    Private strOprBrID As String
    ''' <summary>
    ''' Display text passed to the draft and queue calls. Every assignment in this class sets it to
    ''' an empty string.
    ''' </summary>
    Private strDispFld As String
    Private strCyId As String

    ''' <summary>
    ''' FAS transaction-detail rows built by FnBuildFASRecs. FnInitDSForFAS must recreate it first,
    ''' because the builder writes Rows(intCtr) and expects the table to start empty.
    ''' </summary>
    Private DsFas As New DataSet
    Private strXML As String
    Private XMLCaption As String
    Private xmlDoc As New XmlDocument

    Private strTxnId As String
    Private StrVchId As String
    ''' <summary>
    ''' Group id shared by the header, detail and ledger XML of one save. For NC and GC it is a new
    ''' number from the "IGRP" sequence; for MC, A and R it is the existing FASTxnID.
    ''' FnBuildMiscTxnHdrDS sets it, so that builder has to run before the others.
    ''' </summary>
    Private strIGrp As String
    Private strBusnsDt As String

    ''' <summary>
    ''' Scratch datasets rebuilt for every save by FnInitializesDS, FnInitFASDS and FnInitDSForFAS,
    ''' and filled by the matching FnBuild* helpers.
    ''' </summary>
    Private dsOwnHdr As DataSet
    Private dsOwnDet As DataSet
    Private dsMiscHdr As DataSet
    Private dsMiscDet As DataSet
    Private dsFasDet As DataSet
    Private dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS before it numbers new lines. FnBuildHdrDS
    ''' starts its own counter from this value, so the detail build must come first.
    ''' </summary>
    Private intFinVal As Integer
    ''' <summary>
    ''' Composite key for the queue and draft calls, built from IBTNo, FASTxnID and BusnDt joined
    ''' with "|". With IBTNo "0", FASTxnID "125" and BusnDt "D1" it reads "0|125|D1".
    ''' </summary>
    Private strScrMVal As String = ""

#End Region

#End Region

#Region "Public Function Need To keep constant"

    ''' <summary>
    ''' Schema handed to every FuncGetXMLString call and copied into the business-rule object. It
    ''' and the caption must be set before any entry point is called.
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

    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' Parent menu id. When it is not empty, FnSetUnAuthorize also queues a parent record under
    ''' this menu, using ParentXML as that record's body.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' XML body stored for the parent menu's queue entry when FnSetUnAuthorize inserts one.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    Private _ParentScrId As String
    Private _ParentMnuId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Loads the screen for a new entry ("N") or hands view-type tags to FnView. On success it
    ''' reparses the result and, except for new entries, copies the record's SendToEdit, LstModBy
    ''' and LstModDt into the entity variables. The connection opened here is closed in Finally,
    ''' even when an exception is rethrown.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim RtnArr(2) As String
        Dim strOut(2) As String
        Dim FilDs As New DataSet
        Dim strDocID As String
        Dim strFromDt As String
        Dim strDrStmt(2) As String
        Dim strOprtMsts(2) As String

        Try

            ' Parse first: every session value below comes from the entity collection that this
            ' call fills.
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

            ' The key must exist before the connection is opened, because the same string names
            ' the connection in every later data call.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo becomes "0", so the "<> "0"" test below and the composite keys see one
            ' fixed value when no IBTNo was entered.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            ' Any tag not listed leaves RtnArr empty, so the "-1" check below fails and the array
            ' is returned with Nothing in both elements.
            Select Case strOPRTN
                Case "N"
                    ' A new entry starts with FASTxnID "0". FnSetMiscTran replaces it with the
                    ' group number drawn for the save.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"

                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")

                    ' The cash amount in the header seeds the control row's CrAmt.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")

                    ' On "-1", the first row of the returned XML seeds the detail row's TxnType,
                    ' PrdID and AcctID. GlHeadID is taken from the header's TXTtrBrID instead of
                    ' from the lookup.
                    strOprtMsts = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)

                    If strOprtMsts(0) = "-1" Then
                        FilDs = objTTDepr.FnXMLToDS(strOprtMsts(1), "")
                        FilDs.Tables(0).TableName = "ITEMDET"

                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = FilDs.Tables("ITEMDET").Rows(0).Item("TxnType")

                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = FilDs.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTtrBrID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = FilDs.Tables("ITEMDET").Rows(0).Item("AcctID")

                        ' Both branches serialise the prepared dataset; only the status differs,
                        ' and the IBTNo branch below may replace it.
                        RtnArr(0) = "-1"
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        RtnArr(0) = "0"
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' When an IBTNo is given, RtnArr is overwritten by key-field validation. If
                    ' that passes, the lines of that document for the header's business date
                    ' become the grid XML. Without an IBTNo, the preparation above is returned as
                    ' a success.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        RtnArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        ' A failed validation leaves its own array, message included, as the
                        ' result.
                        If RtnArr(0) = "-1" Then


                            strDocID = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strFromDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                            strDrStmt = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strDocID, strFromDt)

                            If strDrStmt(0) = "-1" Then

                                FilDs = objTTDepr.FnXMLToDS(strDrStmt(1), "")
                                FilDs.Tables(0).TableName = "ITEMDET"

                                ' FASTxnID and BusnDt are dropped from the line rows before the
                                ' grid XML is built; the header row keeps its own copies.
                                FilDs.Tables(0).Columns.Remove("FASTxnID")
                                FilDs.Tables(0).Columns.Remove("BusnDt")

                                ' FnSetMiscTran later reads this attribute-format XML back from
                                ' TranDet_GrdXml as the grid lines.
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(FilDs)

                                RtnArr(0) = "-1"
                                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                            Else
                                RtnArr(0) = "0"
                                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                            End If

                        End If
                    Else
                        RtnArr(0) = "-1"
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' View, modify, draft, unauthorised and history tags are resolved in FnView, which
                ' reparses the same XML.
                Case "V", "M", "H", "G", "U"
                    RtnArr = FnView(XMLStr)
            End Select

            ' Reparsing makes dsOM and ColnEntVar match the XML just produced, so the status
            ' fields added next go into that version.
            If RtnArr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(RtnArr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsstat As New DataSet

                    ' Record status is looked up by FASTxnID, branch and business date. If the
                    ' lookup does not return "-1", the entity variables keep their earlier values.
                    strOut = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If strOut(0) = "-1" Then
                        dsstat = objTTDepr.FnXMLToDS(strOut(1), "")

                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsstat.Tables(0).Rows(0).Item("SendToEdit")))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsstat.Tables(0).Rows(0).Item("LstModBy")))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsstat.Tables(0).Rows(0).Item("LstModDt")))
                    End If
                End If

                RtnArr(0) = "-1"
                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If

            FnFetchFrmDB = RtnArr

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Routes save-type tags: NC, MC, A, GC and R go through FnConfirm, NF and GF save a draft, and
    ''' P prints. Other tags return an array with Nothing in both elements. The Finally block closes
    ''' the connection even where the called path has already closed it.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RtnArr(2) As String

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

            ' Same normalisation as in FnFetchFrmDB, so the composite keys built later never start
            ' with an empty IBTNo.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    RtnArr = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    RtnArr = FnSetDraft(XMLStr)

                Case "P"
                    RtnArr = Fnprint(XMLStr, AllowOverride)
            End Select

            FnSetToDB = RtnArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a record inside a serializable transaction. An approved record loses its queue
    ''' entry, master rows and ledger entries. An unapproved record that passes the send-to-edit
    ''' check loses only its queue entry and master rows; otherwise message V099 is added. Any step
    ''' that does not return "-1" leads to a rollback, which also undoes the earlier deletes.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim RtnArr(2) As String


        Try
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
            ' The transaction opened here is committed or rolled back only inside the "D" case.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The key uses the same IBTNo|FASTxnID|BusnDt form as when the record was queued, so
            ' FnDelUnAuthRecs finds the matching entry.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' Element 0 receives the approved-record check directly; "-1" selects the full
                    ' delete path, including the ledger entries.
                    RtnArr(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If RtnArr(0) = "-1" Then
                        RtnArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If RtnArr(0) = "-1" Then
                            RtnArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If RtnArr(0) = "-1" Then
                                ' Ledger entries are removed for this group id. A failure here
                                ' sets the status to "0", so the master delete above is rolled
                                ' back with it.
                                RtnArr = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                If RtnArr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    RtnArr(1) = StrErrMsg
                                Else
                                    StrErrMsg = RtnArr(1)
                                    RtnArr(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' For a record that fails the approved check, only the send-to-edit check
                        ' decides whether the delete may go ahead.
                        RtnArr(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If RtnArr(0) = "-1" Then
                            RtnArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If RtnArr(0) = "-1" Then
                                RtnArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If RtnArr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = RtnArr(1)
                                    RtnArr(0) = "0"
                                End If
                            End If
                        Else
                            ' If neither check returns "-1", nothing is deleted and RtnArr(0)
                            ' keeps the check's value, so the transaction is rolled back.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If

                    End If
                    ' Example: approved check "-1", queue delete "-1", master delete "-1" and
                    ' ledger delete "0" give RtnArr(0) "0" and a rollback, which restores the
                    ' queue entry and master rows.
                    If RtnArr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Whatever the outcome, element 1 becomes the reserialised screen with the accumulated
            ' messages.
            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnDeleteFrmDB = RtnArr
        Catch ex As Exception
            ' On an exception, the transaction is rolled back before the exception is rethrown;
            ' Finally still closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles a screen event: it reparses the XML, lets FnSetTaskGrp set the task name for new
    ''' entries, and returns the reserialised XML with status "-1". No connection is opened here.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim RtnArr(2) As String
        Dim strOut(2) As String
        Dim DsOut As New DataSet

        Try
            strOut(0) = "-1"

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            dsOM = FnSetTaskGrp(dsOM)

            strOut(0) = "-1"
            strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = strOut

        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Seeds a freshly parsed screen with session defaults: the detail branch, currency and value
    ''' date, the header business date, and the operating branch in the control row. The header's
    ''' TXTtrBrID is set to a fixed value.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim RtnArr(2) As String

        Try

            ' A new dataset is created so that no tables from an earlier call on this instance
            ' remain.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTtrBrID") = "501023"
            RtnArr(0) = "-1"
            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = RtnArr
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns list items for a dropdown as XML. The purpose cases are empty, so every purpose is
    ''' passed straight to the shared list lookup. dsOM is replaced by the list dataset.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim ColListItems As New Collection
        Dim ColListAttrs As New Collection
        Try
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

            ' No connection is opened in this method; the lookup receives only the key strUnqID.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColListAttrs, ColListItems)

            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Private Function"

    ''' <summary>
    ''' Runs full-record validation for NC, MC and GC, then saves through FnSetMiscTran. A and R
    ''' skip validation because RtnArr(0) is preset to "-1". A validation result of exactly "0" is
    ''' returned as is, and nothing is saved.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim RtnArr(2) As String
        Try
            RtnArr(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                RtnArr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            ' Any validation status other than "0" lets the save go ahead.
            If RtnArr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    RtnArr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If

            FnConfirm = RtnArr

        Catch
            Throw
        End Try
    End Function

#Region "FnLSASMSG"
    ''' <summary>
    ''' Same preparation as FnSetToDB, but for confirm tags it saves nothing. Instead it returns, in
    ''' element 0, the reference number that FnFetchASLSRefNo finds for the current FASTxnID, and
    ''' that FASTxnID in element 1. Draft and print tags behave as in FnSetToDB.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Dim RtnArr(2) As String

        Try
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

                    ' Element 0 holds the lookup's result itself, not a status code.
                    RtnArr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    RtnArr(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString

                Case "NF", "GF"
                    RtnArr = FnSetDraft(XMLStr)

                Case "P"
                    RtnArr = Fnprint(XMLStr, AllowOverride)
            End Select

            FnLSASMSG = RtnArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region


    ''' <summary>
    ''' Core save. It copies the header, applies the status fields for the tag, and builds FAS
    ''' records when the entry is approved now. It then rebuilds the scratch datasets and turns
    ''' header, detail and ledger rows into XML. These are written in one serializable transaction
    ''' together with the ledger posting and, where approval is needed, the queue entry. The
    ''' transaction is committed only if arrRes(0) is "-1" at the end.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)

        Try
            Dim DsMiscTran As New DataSet
            Dim dsFil As New DataSet
            Dim RtnArr(2) As String
            Dim arrRes(2) As String
            Dim strChkApprv(2) As String
            Dim strHdrDs As String
            Dim strDetlDs As String
            Dim strHdr As String
            Dim strDelXml As String
            Dim strDelDetl As String
            Dim strUnAuthStatus As String
            Dim strTypOfDel As String
            Dim strMsgCode As String
            Dim strFASAttchDet As String = ""

            Dim strSTDet As String = ""


            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' The draft key is kept so that a GC save can delete the draft it came from.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            ' Built from the incoming FASTxnID, which is "0" for a new entry. It is rebuilt with
            ' the real group id after the insert succeeds.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            '===========For Ledger========================================
            DsMiscTran = dsOM.Copy

            ' Grid lines as a dataset. FnBuildMiscTxnDetDS writes new TxnInsGrpSlNo and TxnIDHdr
            ' values into it, so the later builders and the saved grid XML see the same numbers.
            dsFil = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")

            DsMiscTran.Tables.Remove("INT_tMiscTxnDet")
            DsMiscTran.Tables.Remove("TBLCONTROLDEF")
            DsMiscTran.Tables.Remove("TBLCONTROL")
            DsMiscTran.Tables.Remove("TBLOMTASK")

            Select Case strOPRTN
                Case "NC", "GC"

                    ' FnChkApprv returning "0" means this menu has no approval step, so the entry
                    ' is stamped as approved by "Auto" and its FAS records are built now. Any
                    ' other result leaves it pending with SendToEdit "Y".
                    strChkApprv = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If strChkApprv(0) = "0" Then
                        FnAssignToDS(DsMiscTran, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(DsMiscTran, "LSTAPPRVDDT", strLogDtTime)
                        FnAssignToDS(DsMiscTran, "APPROVE", "Y")
                        FnAssignToDS(DsMiscTran, "REJECT", "N")
                        FnAssignToDS(DsMiscTran, "SENDTOEDIT", "N")

                        ' Each FAS dataset is recreated right before its builder, which fills rows
                        ' from index 0 and expects an empty table.
                        FnInitDSForFAS()
                        strFASAttchDet = FnBuildFASRecs(DsMiscTran, dsFil)


                        FnInitFASDS()
                        strSTDet = FnBuildFASDet(DsMiscTran, dsFil)

                    Else
                        ' FnAssignToDS skips empty values, so the approval columns are added but
                        ' stay DBNull for a pending entry.
                        FnAssignToDS(DsMiscTran, "LSTAPPRVDBY", "")
                        FnAssignToDS(DsMiscTran, "LSTAPPRVDDT", "")
                        FnAssignToDS(DsMiscTran, "APPROVE", "N")
                        FnAssignToDS(DsMiscTran, "REJECT", "N")
                        FnAssignToDS(DsMiscTran, "SENDTOEDIT", "Y")

                    End If

                    FnAssignToDS(DsMiscTran, "CRTDBY", strUsrID)
                    FnAssignToDS(DsMiscTran, "CRTDDT", strLogDtTime)

                ' A modification goes back to pending. No FAS records are built, so both FAS
                ' strings stay empty for the ledger call.
                Case "MC"
                    FnAssignToDS(DsMiscTran, "LSTMODBY", strUsrID)
                    FnAssignToDS(DsMiscTran, "LSTMODDT", strLogDtTime)
                    FnAssignToDS(DsMiscTran, "APPROVE", "N")
                    FnAssignToDS(DsMiscTran, "REJECT", "N")
                    FnAssignToDS(DsMiscTran, "SENDTOEDIT", "Y")

                ' Approval stamps the current user and time and builds the FAS records that go
                ' with the ledger posting.
                Case "A"
                    FnAssignToDS(DsMiscTran, "APPROVE", "Y")
                    FnAssignToDS(DsMiscTran, "REJECT", "N")
                    FnAssignToDS(DsMiscTran, "SENDTOEDIT", "N")
                    FnAssignToDS(DsMiscTran, "LSTAPPRVDBY", strUsrID)
                    FnAssignToDS(DsMiscTran, "LSTAPPRVDDT", strLogDtTime)

                    FnInitDSForFAS()
                    strFASAttchDet = FnBuildFASRecs(DsMiscTran, dsFil)


                    FnInitFASDS()
                    strSTDet = FnBuildFASDet(DsMiscTran, dsFil)

            End Select

            ' Order matters: the header builder sets strIGrp, the detail builder fills line
            ' numbers, transaction ids and intFinVal, and the ledger builder reads all three.
            FnInitializesDS()
            strHdrDs = FnBuildMiscTxnHdrDS(DsMiscTran, dsFil)
            strDetlDs = FnBuildMiscTxnDetDS(DsMiscTran, dsFil)
            strHdr = FnBuildHdrDS(DsMiscTran, dsFil)



            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' The transaction starts only after the builders have run, so the sequence numbers
                ' drawn while building are requested before it opens.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                arrRes = objDAL.FnInsertMiscTran(strUnqID, strHdrDs, strDetlDs, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)

                If arrRes(0) = "-1" Then

                    ' For a new entry, the office note attachment is written first; its result is
                    ' not checked here.
                    If strOPRTN = "NC" Then
                        FnInsertOffiNoteAttch(strHdrDs, strMnuID, AllowOverride)
                    End If
                    ' After the insert, the key and the screen's FASTxnID switch to the new group
                    ' id, so the queue entry and the reply refer to the saved record.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|"
                    strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp

                    ' Grid rows are marked "U" so that the returned grid treats them as existing
                    ' lines on the next save.
                    FnAssignToDS(dsFil, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsFil)

                    StrErrMsg = arrRes(1)
                    ' Message P023 carries the new group id as its parameter.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    objILP.ScrXmlCaption = XMLCaption
                    ' Ledger posting with no deleted rows; its status decides commit or rollback.
                    arrRes = objILP.FnInsertInstLdgrEntry(strUnqID, strHdr, "", strFASAttchDet, strSTDet, "MT", strLang, StrErrMsg, AllowOverride)
                    ' For GC, the draft the entry came from is deleted after posting. A draft
                    ' delete returning "0" adds P027, and because arrRes(0) is then "0", the whole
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
                ' Deleted grid rows arrive as XML fragments. They are wrapped in a NewDataSet root
                ' so they can be parsed, then turned into ledger entries marked "WH".
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXml = ""
                    strDelDetl = ""
                Else
                    strDelXml = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strDelDetl = FnBuildDelXMl(DsMiscTran, objTTDepr.FnXMLToDS(strDelXml, ""))
                End If

                ' The modify path opens its transaction only after the deleted-row ledger XML has
                ' been built.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                arrRes = objDAL.FnModifyMiscTran(strUnqID, strHdrDs, strDetlDs, strDelXml, strMnuID, strOPRTN, strLang, Xmlstr)

                If arrRes(0) = "-1" Then
                    StrErrMsg = arrRes(1)
                    If strOPRTN = "MC" Then

                        ' The office note is written after a successful modify, before the ledger
                        ' posting.
                        FnInsertOffiNoteAttch(strHdrDs, strMnuID, AllowOverride)
                    End If

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsFil)
                    objILP.ScrXmlCaption = XMLCaption
                    ' The ledger posting receives the deleted-row entries from FnBuildDelXMl
                    ' together with the rebuilt lines.
                    arrRes = objILP.FnInsertInstLdgrEntry(strUnqID, strHdr, strDelDetl, strFASAttchDet, strSTDet, "MT", strLang, StrErrMsg, AllowOverride)
                    If arrRes(0) <> "-1" Then
                        StrErrMsg = arrRes(1)
                    End If
                Else
                    StrErrMsg = arrRes(1)
                End If

            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                ' Rejection updates the queue first; the records are marked rejected only if that
                ' returns "-1". Otherwise arrRes stays empty and the final check rolls back.
                RtnArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If RtnArr(0) = "-1" Then
                    arrRes = objDAL.FnRejectMiscTran(strUnqID, strHdrDs, strDetlDs, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = arrRes(1)
                End If
            ElseIf strOPRTN = "A" Then
                strDelXml = ""
                strMsgs = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    strTxnFlg = "Y"
                    arrRes = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    ' FnApprove status: "1" approves now. "2" adds P014 and is treated as success
                    ' with no further writes. "3", "4" and "5" add P007, V040 or P008 and roll
                    ' back.
                    If arrRes(0) = "1" Then
                        If strOPRTN = "A" Then

                            FnInsertOffiNoteAttch(strHdrDs, strMnuID, AllowOverride)

                        End If

                        arrRes = objDAL.FnApproveMiscTran(strUnqID, strHdrDs, strDetlDs, strDelXml, strMnuID, strOPRTN, strLang, Xmlstr)
                        If arrRes(0) = "-1" Then
                            StrErrMsg = arrRes(1)
                            objILP.ScrXmlCaption = XMLCaption
                            ' The ledger posting runs only when the records were approved. If
                            ' element 2 of its result is not "0", it becomes the parameter of
                            ' message P042.
                            arrRes = objILP.FnInsertInstLdgrEntry(strUnqID, strHdr, "", strFASAttchDet, strSTDet, "MT", strLang, StrErrMsg, AllowOverride)
                        End If
                        If arrRes(0) = "-1" Then
                            strMsgs = ""
                            If arrRes(2) <> "0" Then
                                strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(arrRes(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' The queue entry is removed last. Success gives P003; a failed
                            ' removal gives E002 and rolls everything back.
                            arrRes = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If arrRes(0) = "-1" Then
                                strMsgCode = "P003"
                            Else
                                strMsgCode = "E002"
                            End If

                        Else
                            StrErrMsg = arrRes(1)
                        End If
                    ElseIf arrRes(0) = "2" Then
                        strMsgCode = "P014"
                        arrRes(0) = "-1"
                    ElseIf arrRes(0) = "3" Then
                        strMsgCode = "P007"
                    ElseIf arrRes(0) = "4" Then
                        strMsgCode = "V040"
                    ElseIf arrRes(0) = "5" Then
                        strMsgCode = "P008"
                    End If
                End With

                ' strMsgCode starts as Nothing, which compares equal to an empty string, so no
                ' message is added when no branch set a code.
                If strMsgCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"))
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                    End If
                End If

            End If

            ' For NC, GC and MC after a successful write, the queue entry is stored when approval
            ' is required or the tag is MC. A new entry with no approval step needs no queue entry
            ' and is forced to "-1" so that it commits.
            If arrRes(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                arrRes = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrRes(0) = "-1" Or strOPRTN = "MC" Then
                    ' The whole screen dataset, including the new group id, is stored as the queue
                    ' body.
                    arrRes = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If arrRes(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If

                Else
                    arrRes(0) = "-1"
                End If
            End If
            ' Single commit-or-rollback point for every path above; both branches return the
            ' reserialised screen with its messages.
            If arrRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                RtnArr(0) = "-1"
                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                RtnArr(0) = "0"
                RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            FnSetMiscTran = RtnArr
        Catch
            ' Rolls back only if a transaction was opened, then rethrows the exception.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row MiscTxnHdr table and returns it as attribute-format XML. For NC and GC it
    ''' draws a new group number from the branch's "IGRP" sequence; for MC, A and R it reuses the
    ''' header's FASTxnID. Status fields are copied per tag, and R sets only Reject to "Y".
    ''' dsMiscHdr must have been freshly created by FnInitMiscHdrDS.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim DrMTHdr As DataRow
            Dim dsMrg As New DataSet
            Dim dsChk As New DataSet
            Dim strDS As String


            DrMTHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(DrMTHdr)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsChk = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If
            ' The TXT* and cheque fields come from dsOM's header; the business date, reversal flag
            ' and attachment come from the copied header dsTranMst.
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("TXTtrBrID") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTtrBrID")
                .Item("TXTTrnACNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTTrnACNo")
                .Item("TXTCHQSlNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTCHQSlNo")
                .Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTCHQNo")
                .Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TTDCHQDt")
                .Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTInFavour")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")

                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""

                .Item("Attach") = dsTranMst.Tables(0).Rows(0).Item("Attach")

                ' New entries carry the create and approval fields plus GrdRecStatus "I".
                ' Modifications carry the modifier and "U". Approvals carry the approval fields.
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

            ' Names are set so the serialised XML uses NewDataSet as its root and MiscTxnHdr as
            ' its row element.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            FnBuildMiscTxnHdrDS = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid line and returns the table as attribute-format XML. It
    ''' numbers lines that lack TxnInsGrpSlNo, draws a transaction id for lines that lack TxnIDHdr,
    ''' and looks up the operation ids. The numbers are written back into the grid dataset so later
    ''' builders reuse them.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dsMrg As New DataSet
        Dim DrMTDet As DataRow
        Dim dsChk As New DataSet
        Dim dsFldVals As DataSet
        Dim dsInsChk As New DataSet
        Dim intCtr As Integer
        Dim intOldInsSlNo As Integer
        Dim intDelInsSlno As Integer
        Dim strPrdID As String
        Dim strGLHeadId As String
        Dim strOprtrID As String
        Dim dsOprChk As New DataSet
        Dim strOprtrType As String
        Dim strTxnType As String
        Dim strScrnMap As String

        Try

            dsInsChk = New DataSet
            dsOprChk = New DataSet
            dsFldVals = New DataSet

            intOldInsSlNo = 0

            ' The highest existing line number is taken across both the grid rows and the deleted
            ' rows, so a new line does not reuse a deleted line's number. Example: grid rows 1, 2
            ' and blank with deleted row 3 give a highest number of 3; the blank line becomes 4
            ' and intFinVal is 3.
            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")) > intOldInsSlNo Then
                        intOldInsSlNo = CInt(dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo"))
                    End If
                End If
            Next

            intCtr = 0


            ' Deleted rows take part only when TranDet_DelRows is not blank.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsFldVals = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"), "")

                For intCtr = 0 To dsFldVals.Tables(0).Rows.Count - 1
                    If CInt(dsFldVals.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")) > intOldInsSlNo Then
                        intOldInsSlNo = CInt(dsFldVals.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo"))
                    End If
                Next
            End If

            intFinVal = intOldInsSlNo

            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1

                DrMTDet = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(DrMTDet)

                strPrdID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))
                '*START*For Getting the BoID ****
                strGLHeadId = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("GLHeadID"))


                strTxnType = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType"))
                strOptnTypeID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID"))

                ' Only the first line may take its operation id from BOID. The MISCTRANCR lookup
                ' still runs for that line because its second table supplies PrdType. Later lines,
                ' and a first line without BOID, get the id for their credit or debit direction.
                If intCtr = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) <> "" Then

                        strOprtrID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("BOID"))
                        dsOprChk = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    ElseIf dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        dsOprChk = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprtrID = dsOprChk.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprChk = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprtrID = dsOprChk.Tables(0).Rows(0).Item("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        dsOprChk = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprtrID = dsOprChk.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprChk = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprtrID = dsOprChk.Tables(0).Rows(0).Item("OprtnId")
                    End If

                End If
                '**END** For Getting the BoID ****
                strOprtrType = dsOprChk.Tables(1).Rows(0).Item("PrdType")

                ' The business-operation lookup supplies OptnType and OptnId. Its direction
                ' argument is "D" for "Debit" and "C" for anything else.
                dsMrg = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprtrID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(intCtr)

                    ' A blank line number gets the next number, written both into the output row
                    ' and back into the grid row.
                    If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intOldInsSlNo + 1
                        dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo") = intOldInsSlNo + 1
                        intOldInsSlNo = intOldInsSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")
                    End If

                    ' A blank transaction id is drawn from the sequence named by the product type
                    ' plus "TXN"; for example, type "X" gives purpose "XTXN". It is written back
                    ' as TxnIDHdr so that FnBuildHdrDS and the returned grid reuse it.
                    If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr") = FnSetAutoNum(strOprtrType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(intCtr).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intCtr).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intCtr).Item("GlHeadID")

                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprtrID

                    .Item("OptnType") = dsMrg.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID")
                    .Item("OptnID") = dsMrg.Tables(0).Rows(0).Item("OptnId")

                    ' TxnType becomes "D" or "C". The amount is taken from DrAmt for debits and
                    ' from CrAmt otherwise.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intCtr).Item("DrAmt"), dsTranDet.Tables(0).Rows(intCtr).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCtr).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtr).Item("Narration")

                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC lines are marked "NI". Other tags keep the grid's own status, which
                    ' FnBuildHdrDS uses to tell inserted lines ("MI" or "NI") from updated ones.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus")
                    End If

                End With
            Next

            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            Dim res As String
            res = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            FnBuildMiscTxnDetDS = res

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger XML. For each grid line it serialises one header row and one detail row,
    ''' wraps them as Ledger/NewDataSet, and concatenates the fragments. Each pass removes its two
    ''' rows after serialising, so index 0 addresses the current line. It needs the TxnIDs in
    ''' dsMiscDet, strIGrp and intFinVal from the earlier builders.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim intCtr As Integer
        Dim DrOwnHdr As DataRow
        Dim DrOwnDet As DataRow
        Dim dsChk As New DataSet
        Dim dsOprtnId As New DataSet
        Dim dsOprtnName As New DataSet
        Dim dsBackOprtnId As New DataSet
        Dim dsBackOprtnName As New DataSet
        Dim intValGrp As Integer
        Dim intRowNo As Integer
        Dim strLdgr As String
        Dim strOprtrID1 As String
        Dim strTempOprtrID As String
        Dim strPrdID As String
        Dim dsMrg As New DataSet
        Dim strGLHeadId As String
        Dim strTxnType As String
        Try

            Dim dsOprBVT As New DataSet
            Dim dsOprLVT As New DataSet
            Dim dsOprBVD As New DataSet
            Dim dsOprLVD As New DataSet
            Dim StrOwnHdr As String

            intRowNo = 0


            intValGrp = intFinVal

            ' BRDID is added once per call, so dsOwnDet must have been recreated by
            ' FnInitOwnDetlDS; adding a column name that already exists throws.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))
            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1


                DrOwnHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(DrOwnHdr)

                ' Both direction lookups run for each line. The product-specific ids supply OprID
                ' when BOID is blank, and the generic ids supply the opposite-direction
                ' ContraOprtnID.
                dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))
                dsOprBVD = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))

                dsOprLVT = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprLVD = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                ' The ledger type comes from the PrdType column of the credit lookup's second
                ' table and is used for both directions.
                strLdgr = CStr(dsOprBVT.Tables(1).Rows(0).Item("PrdType"))
                With dsOwnHdr.Tables(0).Rows(intRowNo)


                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCtr).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCtr).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCtr).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intCtr).Item("TTNDAcctlsas")
                    .Item("JVNo") = ""


                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprBVT.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprBVD.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr).Item("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                    ' NC and GC copy the create and approval stamps. MC marks "MI" and "NI" lines
                    ' as inserts and the rest as updates. A uses the approver as the creator.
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
                        If dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "MI" Or _
                            dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                        ' These lines run for every MC line, so CrtdDt and CrtdBy hold the
                        ' modifier's values whether the line is inserted or updated.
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

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnCyID")

                    ' HdrUnqID pairs the header row with the detail row of the same fragment; both
                    ' get the line position plus one.
                    .Item("HdrUnqID") = intCtr + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"


                    .Item("Ldgr") = strLdgr
                    .Item("TxnSrc") = "M"

                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"

                ' StrOwnHdr starts as Nothing, which concatenates as an empty string. For two
                ' lines the result is Ledger(NewDataSet(H1 D1)) followed by Ledger(NewDataSet(H2
                ' D2)), where H and D are what GetTagValue takes from each serialised dataset.
                StrOwnHdr = StrOwnHdr & "<Ledger>" & "<NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                DrOwnDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(DrOwnDet)

                With dsOwnDet.Tables(0).Rows(intRowNo)

                    strPrdID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))
                    strGLHeadId = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("GLHeadID"))
                    strTxnType = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType"))
                    strOptnTypeID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID"))

                    ' The detail lookup uses the OprID just chosen for the header, so BOID or the
                    ' product-specific id applies to both rows.
                    strOprtrID1 = CStr(dsOwnHdr.Tables(0).Rows(intRowNo).Item("OprID"))

                    dsMrg = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprtrID1, strOptnTypeID)

                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsMrg.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID")
                    .Item("OptnName") = dsMrg.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID here is the line's GL head id, not the OptnId from the lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intCtr).Item("GLHeadID")
                    ' The settlement id and name come from the second table of the lookup.
                    .Item("SetlmntID") = dsMrg.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsMrg.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Debit", _
                                                                        dsTranDet.Tables(0).Rows(intCtr).Item("DrAmt"), _
                                                                        dsTranDet.Tables(0).Rows(intCtr).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCtr).Item("TxnID")
                    .Item("FASTxnID") = strIGrp

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "MI" Or _
                            dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If

                    .Item("TokenNo") = 0

                    ' Only for ledger type "BRS" and new lines ("MI" or "NI") is a BRDID drawn
                    ' from the sequence of that name.
                    If strLdgr = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "MI" Or _
                            dsTranDet.Tables(0).Rows(intCtr).Item("GrdRecStatus") = "NI" Then

                            .Item("BRDID") = FnSetAutoNum(strLdgr, strBrId)

                        End If
                    End If

                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intCtr <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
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

                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCtr).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtr).Item("Narration")

                    .Item("HdrUnqID") = intCtr + 1

                    ' FnBuildMiscTxnDetDS has already filled blank line numbers in this same
                    ' dataset, so lines normally take the stored number; only a value of exactly
                    ' one space draws from intValGrp.
                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intValGrp + 1
                        intValGrp = intValGrp + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""

                    .Item("Ldgr") = strLdgr

                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                StrOwnHdr = StrOwnHdr & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")

                StrOwnHdr = StrOwnHdr & "</NewDataSet></Ledger>"

                ' Removing the rows keeps each fragment to one header row and one detail row.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))

                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next

            FnBuildHdrDS = StrOwnHdr
            Return FnBuildHdrDS
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds ledger fragments for deleted grid rows in the same Ledger/NewDataSet form as
    ''' FnBuildHdrDS, marked "WH", with empty HdrUnqID and ValueDt. In the MC path it runs after
    ''' FnBuildHdrDS and reuses dsOwnHdr and dsOwnDet. That includes the BRDID column added there,
    ''' which stays empty here.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim intCtr As Integer
        Dim DrOwnHdr As DataRow
        Dim DrOwnDet As DataRow
        Dim dsChk As New DataSet
        Dim dsDel As New DataSet
        Dim dsOprtnId As New DataSet
        Dim dsOprtnName As New DataSet
        Dim dsBackOprtnId As New DataSet
        Dim dsBackOprtnName As New DataSet
        Dim intValGrp As Integer
        Dim intRowNo As Integer
        Dim strLdgr As String
        Dim strOprtrID As String
        Dim strTempOprtrID As String
        Dim strPrdID As String
        Dim dsMrg As New DataSet
        Dim strGLHeadId As String
        Dim strTxnType As String
        Try

            Dim dsOprBVT As New DataSet
            Dim dsOprLVT As New DataSet
            Dim dsOprBVD As New DataSet
            Dim dsOprLVD As New DataSet
            Dim StrOwnHdr As String

            intRowNo = 0


            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1


                DrOwnHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(DrOwnHdr)

                dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))
                dsOprBVD = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))

                dsOprLVT = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprLVD = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strLdgr = CStr(dsOprBVT.Tables(1).Rows(0).Item("PrdType"))
                With dsOwnHdr.Tables(0).Rows(intRowNo)


                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCtr).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCtr).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Deleted rows keep their stored transaction id and the header's FASTxnID
                    ' instead of newly drawn values.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""


                    If dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprBVT.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCtr).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprBVD.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCtr).Item("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("GrdRecStatus") = "WH"

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                    .Item("TxnSrc") = "M"

                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With

                dsOwnHdr.DataSetName = "NewDataSet"

                StrOwnHdr = StrOwnHdr & "<Ledger>" & "<NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                DrOwnDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(DrOwnDet)

                With dsOwnDet.Tables(0).Rows(intRowNo)

                    strPrdID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("PrdID"))
                    strGLHeadId = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("GLHeadID"))
                    strTxnType = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType"))

                    strOptnTypeID = CStr(dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID"))

                    strOprtrID = CStr(dsOwnHdr.Tables(0).Rows(intRowNo).Item("OprID"))
                    dsMrg = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprtrID, strOptnTypeID)


                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsMrg.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCtr).Item("OptnTypeID")
                    .Item("OptnName") = dsMrg.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike FnBuildHdrDS, OptnID here comes from the lookup rather than from the
                    ' GL head id.
                    .Item("OptnID") = dsMrg.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsMrg.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsMrg.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Debit", _
                                                                        dsTranDet.Tables(0).Rows(intCtr).Item("DrAmt"), _
                                                                        dsTranDet.Tables(0).Rows(intCtr).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intCtr <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtr).Item("Narration")

                    .Item("HdrUnqID") = ""
                    ' The line number is taken as stored; no new numbers are drawn for deleted
                    ' rows.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCtr).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr


                End With
                dsOwnDet.DataSetName = "NewDataSet"
                StrOwnHdr = StrOwnHdr & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")

                StrOwnHdr = StrOwnHdr & "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))

                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next

            FnBuildDelXMl = StrOwnHdr
            Return FnBuildDelXMl
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet that holds only the rows whose TxnType
    ''' equals strFilterTyp. The schema is copied by writing it to XML and reading it into a new
    ''' dataset, then the matching rows' values are loaded. Example: "Debit" keeps only the debit
    ''' lines.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim selRows() As Object
        Dim resultRow As Object()
        Dim dsIntDet As New DataSet
        Dim dsMRG As New DataSet
        Dim dtMRG As New DataTable
        Dim rowchk As DataRow
        Dim intCtr As Integer

        rowchk = dtMRG.NewRow
        dsMRG = dsTranDet.Copy
        Dim sStringReader As Object = New StringReader(dsMRG.GetXmlSchema.ToString)
        dsIntDet.ReadXmlSchema(sStringReader)

        If dsMRG.Tables(0).DefaultView.Count <> 0 Then
            dtMRG = dsMRG.Tables(0).Copy
        End If

        ' The filter value is placed inside single quotes in a DataTable.Select expression.
        selRows = dsMRG.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        For intCtr = 0 To selRows.Length - 1
            resultRow = selRows(intCtr).ItemArray
            dsIntDet.Tables(0).LoadDataRow(resultRow, False)
        Next
        Return dsIntDet

    End Function


    ''' <summary>
    ''' Recreates the header, detail and both ledger scratch datasets. FnSetMiscTran calls it before
    ''' each build so that rows and columns from an earlier save on the same instance do not carry
    ''' over.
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
    ''' Schema of the ledger header row. All columns are strings, and FnBuildHdrDS and FnBuildDelXMl
    ''' fill them by name.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet

            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            '################
            'Header Table
            '################
            With dsOwnHdr.Tables(0).Columns
                '*Start* Comon to all Records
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
                '*End* Comon to all Records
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
                .Add("TTNDAcctlsas", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema of the ledger detail row. TokenNo is the only Int32 column, and both builders set it
    ''' to 0. BRDID is not part of this schema; FnBuildHdrDS adds it.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet

            dsOwnDet.Tables.Add("DetailLdgr")
            '################
            'Detail Table
            '################
            With dsOwnDet.Tables(0).Columns
                '*Start* Comon to all Records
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
                '*End* Comon to all Records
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
    ''' Schema of the miscellaneous-transaction header sent to insert, modify, approve and reject.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet

            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            '################
            'Header Table
            '################
            With dsMiscHdr.Tables(0).Columns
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
                .Add("Attach", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema of the miscellaneous-transaction detail rows built by FnBuildMiscTxnDetDS.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet

            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"

            With dsMiscDet.Tables(0).Columns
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
    ''' One-row FASDet schema filled by FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet

            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"

            With dsFasDet.Tables(0).Columns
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
    ''' Fills the single FASDet row and returns it as attribute-format XML. It runs before
    ''' FnBuildMiscTxnHdrDS, so FASTxnID is the value in the incoming header, not the group number
    ''' drawn later for a new entry.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim DrFASDet As DataRow
        Try

            DrFASDet = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(DrFASDet)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            FnBuildFASDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reparses the XML and routes by tag. V and M need key-field validation before FnFetchDetls
    ''' reads the record; G, U and H go to FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim RtnArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    RtnArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If RtnArr(0) = "-1" Then
                        RtnArr = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    RtnArr = FnFetchHDU(XMLStr)
            End Select
            FnView = RtnArr
        Catch
            Throw
        End Try
    End Function

#Region "Function For Print"

    ''' <summary>
    ''' Produces the voucher report URL. It builds a parameter row set from TBLCONTROL, runs
    ''' business-rule validation unless overridden, and formats each report parameter as name=value
    ''' according to its section. It then closes the connection, asks the report object for a URL,
    ''' and stores it in TBLCONTROLDEF.URL with a P010 message. With no parameter list it returns
    ''' "0" and V002.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            Dim dsOut As DataSet
            Dim dsMIS As DataSet
            Dim strVReturnId As String, strReturnId As String
            Dim XMLtrkngstr As String, strpar As String
            Dim strValue As String()
            Dim strOutput(2) As String
            Dim strDepRecno As New DataSet
            Dim xmlstr As String
            Dim arr(2) As String
            Dim Input(), Para(), ParaType() As String
            Dim strParaValue As String
            Dim strOut(2) As String
            Dim strbr As String
            Dim cFIFasMsg As String

#Region "Connection String"

            Dim strxmlstr As String
            Dim Debit As Double
            Dim Credit As Double
            Dim Approve As String = ""
            Dim strDebit() As String
            Dim Amount() As String
            Dim DebitAc() As String
            Dim Narr() As String
            Dim Custname() As String
            Dim ApprvBy() As String
            Dim vchrNo() As String
            Dim Chequeno() As String
            Dim ChequeDate() As String
            Dim valueDate() As String

            Dim strURL As String
            Dim strFormatedInput() As String
            Dim strParameterName() As String
            Dim strTableName() As String
            Dim strFieldName() As String
            Dim strParamSection As String
            Dim selectformu As String
            Dim onOpen As String
            Dim strAction As String
#End Region
            Dim strAppNo As String
            Dim strTSrvType As String = ""
            Dim RtnSrvType As String = ""
            Dim dsPrint As New DataSet

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strbr = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' strUnqID is not rebuilt here, so this connection uses the key of the entry point
            ' that called Fnprint.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Dim strRptId As String = "VchrLst"            '### Getting function Key of the particular report
            Dim xmlstrnew As String = objTTDepr.FnDSToXML(dsOM)

            Dim dsNew As New DataSet

            ' Column 1 of TBLCONTROL holds XML that becomes the parameter table. Rows 0 and 1 are
            ' both written below, so that XML must contain at least two rows.
            dsNew = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsNew.Tables(0).TableName = "TBLCONTROL"
            dsNew.Tables(0).Columns.Add("VchrDt")
            dsNew.Tables(0).Columns.Add("VchrType")
            dsNew.Tables(0).Columns.Add("FromDate")
            dsNew.Tables(0).Columns.Add("OptionType")
            dsNew.Tables(0).Columns.Add("ToDate")

            dsNew.Tables(0).Columns.Add("FromNo")
            dsNew.Tables(0).Columns.Add("ToNo")

            ' Both rows describe the same voucher: type "JVP", option "ALL", start number
            ' FASTxnID, and empty date and end-number fields.
            dsNew.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

            dsNew.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsNew.Tables(0).Rows(0).Item("FromDate") = ""
            dsNew.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsNew.Tables(0).Rows(0).Item("ToDate") = ""
            dsNew.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsNew.Tables(0).Rows(0).Item("ToNo") = ""

            dsNew.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsNew.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsNew.Tables(0).Rows(1).Item("FromDate") = ""
            dsNew.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsNew.Tables(0).Rows(1).Item("ToDate") = ""
            dsNew.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsNew.Tables(0).Rows(1).Item("ToNo") = ""

            ' When AllowOverride is False, business-rule validation runs on the whole screen XML,
            ' and a status of 0 ends the method with that result. True skips the validation.
            If AllowOverride <> "True" Then
                strOutput = objbr.FnBrValidation(strMnuID, xmlstrnew, strOPRTN, strUnqID, strLang)
            Else
                strOutput(0) = "-1"
            End If
            If strOutput(0) = 0 Then
                Fnprint = strOutput
                Exit Function
            End If
            strOutput(0) = "-1"


            ' Report parameters are read in order for the report key "VchrLst".
            strOutput = objReports.FnGetParamByOrder(strUnqID, strRptId)

            If strOutput(0) = "-1" Then
                dsMIS = objTTDepr.FnXMLToDS(strOutput(1), "")

                ReDim strFormatedInput(dsMIS.Tables(0).Rows.Count - 1)
                ReDim strFieldName(dsMIS.Tables(0).Rows.Count - 1)
                ReDim strTableName(dsMIS.Tables(0).Rows.Count - 1)

                For i As Integer = 0 To dsMIS.Tables(0).Rows.Count - 1

                    strFormatedInput(i) = dsMIS.Tables(0).Rows(i).Item("ParameterName")
                    strTableName(i) = dsMIS.Tables(0).Rows(i).Item("ParamTblName")

                    strFieldName(i) = dsMIS.Tables(0).Rows(i).Item("ParameterField")
                    strParamSection = dsMIS.Tables(0).Rows(i).Item("ParamSection")

                    ' Sections: "D" takes the value from the parameter table, "H" from the entity
                    ' variable named by ParameterField, "X" from strParaValue and "V" from the
                    ' stored ParamValue. Example: name "FromNo", section "D", field "FromNo" and
                    ' FASTxnID "125" give "FromNo=125". Other section codes leave just the name.
                    If strParamSection = "D" Then
                        strFormatedInput(i) = strFormatedInput(i) & "=" & FnGetFldValues(dsNew, strTableName(i), strFieldName(i))
                    ElseIf strParamSection = "H" Then
                        strFormatedInput(i) = strFormatedInput(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strFieldName(i))
                    ElseIf strParamSection = "X" Then
                        strFormatedInput(i) = strFormatedInput(i) & "=" & strParaValue
                    ElseIf strParamSection = "V" Then
                        strFormatedInput(i) = strFormatedInput(i) + "=" + dsMIS.Tables(0).Rows(i).Item("ParamValue")

                    End If
                Next

                ' The connection is closed before the report call, and the Finally block closes it
                ' again.
                objTxn.FuncCloseConnection(strUnqID)
                strURL = objViewReport.ViewReport(strUnqID, strRptId, strUsrID, strFormatedInput)
                strOutput(0) = "-1"

                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL

                strReturnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                ' The message text is built from a fixed phrase and the FASTxnID, not read from
                ' resources.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReturnId)
                strOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                strOutput(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                strOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Fnprint = strOutput

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns row 0's value of FieldName from the first table named TableName. A value that is
    ''' empty after trimming becomes the string "Null". Example: "  " gives "Null", and "125" gives
    ''' "125".
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Try
            Dim value As Object
            Dim i As Integer

            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    value = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(value)) = 0 Then
                        value = "Null"
                    End If
                    Return value
                End If
            Next

        Catch
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Reads a record for V or M. V loads the saved lines into the grid XML and sets the
    ''' record-status entity variables. M reads the pending copy from the unauthorised queue, even
    ''' when the saved-record fetch returned "0", so a record that exists only in the queue can
    ''' still be modified. The final block maps status "6" to P009 and other failures to P019 for V
    ''' or V017 otherwise.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim DrRtn() As DataRow
            Dim dsFil As New DataSet
            Dim strFetch(2) As String
            Dim StrFetch2(2) As String
            Dim DsMisTxn As DataSet

            Dim StrVchid As String
            Dim UnAuth(2) As String
            Dim strVfasID As String

            Dim strDocID As String
            Dim strFromDt As String

            Dim strOprtMsts(2) As String

            DsMisTxn = New DataSet

            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                strTxnFlg = "Y"


                ' A blank IBTNo becomes "0" before it is used in the key strScrMVal.
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                strDocID = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strVfasID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strFromDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                ' Fetches by FASTxnID and business date, with "0" as the last argument.
                StrFetch2 = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strVfasID, StrVchid, strFromDt, "0")
            End With


            If StrFetch2(0) = "-1" Then
                If strOPRTN = "V" Then
                    DsMisTxn = objTTDepr.FnXMLToDS(StrFetch2(1), "")
                    DsMisTxn.Tables(0).TableName = "ITEMDET"
                    DsMisTxn.Tables(0).Columns.Remove("FASTxnID")
                    DsMisTxn.Tables(0).Columns.Remove("BusnDt")


                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DsMisTxn)
                    strScrMVal = strDocID & "|" & strVfasID & "|" & strFromDt
                    ' Record status is returned into the entity variables for the
                    ' IBTNo|FASTxnID|BusnDt key.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    StrFetch2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                ElseIf strOPRTN = "M" And StrFetch2(0) = "-1" Then
                    strScrMVal = strDocID & "|" & strVfasID & "|" & strFromDt
                    StrFetch2 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If StrFetch2(0) = "-1" Then
                        ' FnChkRtnDS replaces dsOM with the stored copy from the queue.
                        StrFetch2 = FnChkRtnDS(objTTDepr.FnXMLToDS(StrFetch2(1), ""), XMLstr)
                    End If
                Else
                    ' A successful fetch for any other tag is reported as V038, with status "0"
                    ' and element 2 "0".
                    StrFetch2(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                    StrFetch2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    StrFetch2(2) = "0"
                End If
            ElseIf strOPRTN = "M" And StrFetch2(0) = "0" Then
                strScrMVal = strDocID & "|" & strVfasID & "|" & strFromDt
                StrFetch2 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If StrFetch2(0) = "-1" Then
                    StrFetch2 = FnChkRtnDS(objTTDepr.FnXMLToDS(StrFetch2(1), ""), XMLstr)
                End If
            End If

            If StrFetch2(0) = "-1" Then
                strFetch(0) = "-1"
                strFetch(1) = StrFetch2(1)

            ElseIf StrFetch2(0) = "6" Then
                strFetch(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                strFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                ' When element 2 is "0", the failure is passed through with its own XML. Any other
                ' value adds P019 for a view or V017 otherwise.
                If StrFetch2(2) = "0" Then
                    strFetch(0) = "0"
                    strFetch(1) = StrFetch2(1)
                Else
                    strFetch(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                    End If
                    strFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            FnFetchDetls = strFetch
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a draft (G) or queued record (U) by the HDU_PK_ID key and replaces dsOM with it
    ''' through FnChkRtnDS. H has no branch, so its result stays empty and ends in Err013. An empty
    ''' key returns "0" with the original XML. Any failure adds Err012, Err013 or Err011 for G, H or
    ''' U and replaces element 1 with the reserialised screen.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim DrRtn1 As DataRow
            Dim strFetch(2) As String
            Dim StrFetch2(2) As String
            Dim strRetDs As String
            Dim StrVno As String
            Dim dsDraft As New DataSet

            Dim dsUnAuth As New DataSet
            Dim dtUnAuth As New DataTable(strTNameHdr)
            Dim dtControl As New DataTable("TBLCONTROL")
            Dim dtControlDef As New DataTable("TBLCONTROLDEF")
            Dim dsmerge As New DataSet
            Dim dtPNHD As New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"


            If strKeyID <> "" Then
                If strOPRTN = "G" Then

                    strFetch = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strFetch(0) = "-1" Then

                        strFetch = FnChkRtnDS(objTTDepr.FnXMLToDS(strFetch(1), ""), XMLstr, strOPRTN)

                    End If

                ElseIf strOPRTN = "U" Then
                    'Purpose : Calling the Unauthorised table from the list window
                    strFetch = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strFetch(0) = "-1" Then
                        strFetch = FnChkRtnDS(objTTDepr.FnXMLToDS(strFetch(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then

                End If
            Else

                strFetch(0) = "0"
                strFetch(1) = XMLstr
            End If

            If strFetch(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If
                strFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchHDU = strFetch
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the queue entry for a saved record. For MC, an existing entry under this menu is
    ''' updated; otherwise, and for every other tag, a new entry is inserted. When a parent menu is
    ''' set and has no entry yet, a parent entry with ParentXML is inserted first, and the screen's
    ''' own entry only if that succeeds. Failures are reduced to status "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim dsFnd As New DataSet
            Dim strRetArr(2) As String
            Dim strRtnArr(2) As String
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then

                    strRtnArr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strRtnArr(0) = "0" Then
                        ' Example: MC, no own entry, and parent menu "P1" with no entry: P1 is
                        ' inserted with ParentXML, then the own entry; if either insert fails, the
                        ' result is "0". If P1 already has an entry, only the own entry is
                        ' inserted.
                        If _ParentMnuId <> "" Then
                            strRtnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strRtnArr(0) = "0" Then
                                strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strRtnArr(0) = "-1" Then
                                    strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If strRtnArr(0) <> "-1" Then
                                        strRtnArr(0) = "0"
                                    End If
                                Else
                                    strRtnArr(0) = "0"
                                End If
                            Else
                                strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strRtnArr(0) <> "-1" Then
                                    strRtnArr(0) = "0"
                                End If
                            End If
                        Else
                            strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strRtnArr(0) <> "-1" Then
                                strRtnArr(0) = "0"
                            End If
                        End If
                    Else
                        ' An existing entry is updated with the new body and the modifier's id and
                        ' time.
                        strRtnArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If


                Else
                    If _ParentMnuId <> "" Then
                        strRtnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strRtnArr(0) = "0" Then
                            strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If strRtnArr(0) = "-1" Then
                                strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strRtnArr(0) <> "-1" Then
                                    strRtnArr(0) = "0"
                                End If
                            Else
                                strRtnArr(0) = "0"
                            End If
                        Else
                            strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strRtnArr(0) <> "-1" Then
                                strRtnArr(0) = "0"
                            End If

                        End If
                    Else
                        strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If strRtnArr(0) <> "-1" Then
                            strRtnArr(0) = "0"
                        End If

                    End If
                End If
            End With


            FnSetUnAuthorize = strRtnArr
            Exit Function
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction: a new draft when HDU_PK_ID is
    ''' empty, otherwise an update of that draft. "-1" commits and adds P005; anything else rolls
    ''' back and adds P026. The connection is closed here and again by the caller's Finally.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim dsOthTran As DataSet
            Dim strKyValOth As String
            Dim strDrafDel As String
            Dim strRetArr(2) As String
            Dim strCurDtXML As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft body is the full screen dataset as XML, so FnChkRtnDS can later restore it
            ' in one step.
            strCurDtXML = objTTDepr.FnDSToXML(dsOM)

            ' The key uses the same IBTNo|FASTxnID|BusnDt form as the queue.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"
            strKyValOth = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strKyValOth = "" Then
                    strRetArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strCurDtXML, strUsrID, strLogDtTime)
                Else
                    strRetArr = .FnUpdateDraft(strUnqID, strKyValOth, strDispFld, strCurDtXML, strUsrID, strLogDtTime)
                End If

            End With

            If strRetArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)

            FnSetDraft = strRetArr
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Restores a stored screen. The record's XML sits in the first column of the first row of DS.
    ''' It is parsed and copied into dsOM, keeping the current HDU_PK_ID so a later save addresses
    ''' the same draft or queue entry. For M, U and H the record-status entity variables are
    ''' refreshed, and U first rebuilds strScrMVal from the loaded record. If DS has no table or
    ''' row, RtnArr stays empty and the callers treat that as a failure.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try

            Dim strBodyDs As String
            Dim dsunAuth As New DataSet
            Dim Draftno As String
            Dim Pkid As String
            Dim RtnArr(2) As String

            ' The current XML is parsed first so its HDU_PK_ID can be kept before dsOM is
            ' replaced.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Draftno = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strBodyDs = DS.Tables(0).Rows(0).Item(0)

                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strBodyDs, "")

                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then

                            dsOM = New DataSet

                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = Draftno
                            RtnArr(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If

                            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        Else
                            ' An empty body returns "0" with the screen as it was parsed above.
                            RtnArr(0) = "0"
                            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        RtnArr(0) = "0"
                        RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If


            FnChkRtnDS = RtnArr
        Catch
            Throw
        End Try
    End Function

#End Region


#Region "Dataset for Applying FAS"

    ''' <summary>
    ''' Recreates the TransactionDetails table that FnBuildFASRecs fills. It must run before each
    ''' build because rows are written by index starting at 0.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New DataSet

            DsFas.Tables.Add("TransactionDetails")

            With DsFas.Tables(0).Columns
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
    ''' Builds one TransactionDetails row per grid line. Each row gets voucher type "BPV", the
    ''' business date as availability date, the branch currency rather than the line's, and source
    ''' "FAS". Both DrAmt and CrAmt are copied, TxnType is reduced to "D" or "C", and the reversal
    ''' flag comes from the header.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim intCtr As Integer
            Dim DrTD As DataRow
            Dim strDsTxnDtl As String

            For intCtr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                DrTD = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(DrTD)
                With DsFas.Tables(0).Rows(intCtr)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BPV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCtr).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intCtr).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCtr).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intCtr).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intCtr).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCtr).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intCtr).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intCtr).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCtr).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next

            strDsTxnDtl = objTTDepr.FnXMLInAttrFrmt(DsFas)

            FnBuildFASRecs = strDsTxnDtl
        Catch
            Throw
        End Try
    End Function

#End Region


#Region "General Functions"

    ''' <summary>
    ''' Returns the next value of a sequence for the given purpose and branch, read from the Value
    ''' column of the first returned row.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim RtnDS As New DataSet
            Dim Dsout As New DataSet
            Dim strValue As String

            With objSeqGen
                RtnDS = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")

                If RtnDS.Tables.Count > 0 Then
                    If RtnDS.Tables(0).Rows.Count > 0 Then
                        strValue = RtnDS.Tables(0).Rows(0).Item("Value")
                        FnGenID = strValue
                        Exit Function
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Advances a sequence to strCurVal. If the result reports Changed other than "0", the returned
    ''' Value is used; otherwise strCurVal is.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dscur As New DataSet
            Dim dsSetID As New DataSet
            Dim strSetId As String
            With objSeqGen
                dsSetID = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsSetID.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strSetId = dsSetID.Tables(0).Rows(0).Item("Value")
                Else
                    strSetId = strCurVal
                End If
                FnSetID = strSetId
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Draws a number by reading the next value and then setting the sequence to it. If
    ''' SetNextValue reports Changed "1", its Value is returned instead. Example: next value "41"
    ''' with Changed "1" and Value "42" gives "42"; with Changed "0" the result is "41". It uses the
    ''' connection key strUnqID.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsCurVal As New DataSet
            Dim strCurVal As String
            Dim dsSetID As New DataSet
            With objSeqGen
                dsCurVal = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsCurVal.Tables.Count > 0 Then
                    If dsCurVal.Tables(0).Rows.Count > 0 Then
                        strCurVal = dsCurVal.Tables(0).Rows(0).Item("Value")
                        dsSetID = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBrID), "")

                        If dsSetID.Tables(0).Rows(0).Item("Changed") = "1" Then
                            FnSetAutoNum = dsSetID.Tables(0).Rows(0).Item("Value")
                        Else
                            FnSetAutoNum = strCurVal
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to Tables(0) if it is missing and writes the value into every row. An
    ''' empty value adds the column but writes nothing, so existing values or DBNull stay. Example:
    ''' "APPROVE" with "Y" on three rows sets all three to "Y".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For IntCnt As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(IntCnt).Item(ItmName) = ItmVal
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail table with menu, branch, group id, business date, creator and
    ''' a fixed TxnSrc, and returns it as XML. The dataset name set first is replaced by
    ''' "NewDataSet" before serialising.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim drApprov As DataRow
        Try
            dsApproval = New DataSet
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
            End With
            With dsApproval.Tables(0).Columns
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
            dsApproval.Tables(0).TableName = "HeaderDetail"
            drApprov = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(drApprov)
            dsApproval.DataSetName = "NewDataSet"
            Dim res As String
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
            res = objTTDepr.FnDSToXML(dsApproval)
            FnRtnXMLForApprvl = res
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For N and NC, sets evTASKNAME to "HideKeyFlds". strTaskGrp is Nothing here and concatenates
    ''' as an empty string. The dataset is returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTaskGrp As String
        Dim strTable As String
        Try
            strTable = "INT_tMiscTxnDet"
            If (strOPRTN = "N") Or (strOPRTN = "NC") Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskGrp & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function

#End Region

End Class
