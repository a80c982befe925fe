Option Explicit On
Imports System.IO
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTOracleConnection
Imports WELNONOFRW.FRW.TTAutoNum
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports

''' <summary>
''' The public methods overwrite the shared fields from their XML argument, so two calls that
''' interleave on one instance would overwrite each other's operation tag, connection key and
''' datasets.
''' </summary>
Public Class OM_MiscTrans_CRV
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_CRV
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_CRV
    Dim objILP As New clsInstLdgrPosting

    ''' <summary>
    ''' The connection and transaction manager. Every create, begin, commit, rollback and close call
    ''' passes strUnqID as the key, so a method must use the same strUnqID as the entry point that
    ''' opened the connection.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' The sequence source. FnSetAutoNum draws from it for the instruction group ("IGRP"),
    ''' transaction IDs (product type plus "TXN") and BRDID values; FnGenID and FnSetID also call
    ''' it.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator()
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New TTDraft.DAL_Draft
    Dim objbr As New ClsBRValidation
    Dim objViewReport As New Report
    Dim objReports As New DAL_Report

    ''' <summary>
    ''' The screen dataset parsed from the incoming XML. The code reads and writes its tables
    ''' TBLCONTROL, TBLCONTROLDEF, INT_tMiscTxnHdr and INT_tMiscTxnDet, and FuncSetXMLString turns
    ''' it back into the reply XML.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' FuncGetXMLString fills this entity-value collection and FnRtnEntColValue reads it. Values
    ''' changed with FnChngEntColValues reach the caller only through a later FuncSetXMLString call.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Defaults to en-US for resource messages. Only Fnprint replaces it, with evUsrBrwLang, and
    ''' later calls on the same instance keep that value.
    ''' </summary>
    Dim strLang As String = "en-US"

    ''' <summary>
    ''' Set to "Y" whenever a transaction or a fetch starts. The Catch blocks of FnSetMiscTran and
    ''' FnSetDraft check it before they roll back.
    ''' </summary>
    Dim strTxnFlg As String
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
    ''' The connection key, built from user, menu and log date-time. For example, user "U1", menu
    ''' "M5" and date-time "T9" give "U1M5T9".
    ''' </summary>
    Dim strUnqID As String

    ''' <summary>
    ''' Every entry point sets this to "INT_tMiscTxnHdr" before any helper runs, and the helpers
    ''' read it to find the header table of dsOM.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' Rebuilt by FnInitDSForFAS before each FnBuildFASRecs call, so rows from an earlier save are
    ''' not carried over.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' The instruction-group ID. FnBuildMiscTxnHdrDS takes a new "IGRP" number for NC and GC and
    ''' reuses the header FASTxnID for MC, A and R. The ledger builders then read it, and after an
    ''' insert it becomes the record's FASTxnID in dsOM.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String

    ''' <summary>
    ''' FnInitializesDS recreates these four datasets before each set of builder calls. FnBuildHdrDS
    ''' and FnBuildDelXMl add a row to dsOwnHdr and dsOwnDet and then remove it, so both are empty
    ''' between rows.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet

    ''' <summary>
    ''' The highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS finds before it numbers new rows.
    ''' FnBuildHdrDS starts its own serial counter from it, so it must run after that builder.
    ''' </summary>
    Dim intFinVal As Int32
    ''' <summary>
    ''' The record key "IBTNo|FASTxnID|BusnDt". The unauthorised queue, drafts and record-status
    ''' lookups all use it. For example, IBT "0", ID "55" and date "D" give "0|55|D".
    ''' </summary>
    Dim strScrMVal As String = ""

    ''' <summary>
    ''' The schema passed to every FuncGetXMLString call and copied to objBL by the entry points.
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
    ''' The caption copied to objBL by the entry points and to objILP before each ledger insert.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize also creates a queue entry under this menu if none exists
    ''' yet for the record key.
    ''' </summary>
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' The XML stored in the queue entry that FnSetUnAuthorize creates under the parent menu.
    ''' </summary>
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    '''''Following Function is called First to fetch the screen Properties & by default Saving mode is
    '''Initializing the Page Screen
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Loads the screen for a new record or for a view-type operation. For "N" it pre-fills the
        ' first detail row from the menu's GL head and, when an IBT number is present, loads the
        ' IBT lines into the grid. Other tags go to FnView. On success it reparses the result and,
        ' for every tag except "N", adds the record-status entity values. The Finally block closes
        ' the connection even when an exception is rethrown.
        Try
            Dim dsItemDet As DataSet
            Dim strBusnDt As String
            Dim strIbtNo As String
            ' All of these arrays have three elements, indexes 0 to 2: status, XML and an extra
            ' code that some callees fill.
            Dim strArr() As String = New String(2) {}
            Dim strArrHDU() As String = New String(2) {}
            Dim strAray(2) As String
            Dim strArrHdr(2) As String
            dsItemDet = New DataSet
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
            ' Every entry point builds this key the same way, so the helpers it calls share the
            ' connection it opens next.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBT number becomes "0", so the later test against "0" treats a missing
            ' number as "no IBT".
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    ' A new record gets the placeholder "0" until FnBuildMiscTxnHdrDS assigns the
                    ' real instruction group at save time.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' Copies the header cash amount into the control debit amount, so the screen
                    ' opens with the total already filled in.
                    dsOM.Tables("TBLCONTROL").Rows(0)("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")
                    ' The DAL returns [status, xml]. On "-1" only the first lookup row is used,
                    ' and its OptiontypeId column goes into the OptnTypeID column of the detail
                    ' row.
                    strArrHdr = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strArrHdr(0) = "-1" Then
                        dsItemDet = objTTDepr.FnXMLToDS(strArrHdr(1), "")
                        dsItemDet.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = dsItemDet.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = dsItemDet.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = dsItemDet.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = dsItemDet.Tables("ITEMDET").Rows(0)("OptiontypeId")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = dsItemDet.Tables("ITEMDET").Rows(0)("AcctID")
                        strAray(0) = "-1"
                        strAray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' A failed GL-head lookup still serialises dsOM. The outcome then depends
                        ' on the IBT branch below.
                        strAray(0) = "0"
                        strAray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' With an IBT number, key-field validation replaces strAray. If that
                    ' validation does not return "-1", its own result is returned and the GL-head
                    ' result above is discarded.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        strAray = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strAray(0) = "-1" Then
                            strIbtNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            ' strBusnDt carries the business date here, as in FnFetchDetls.
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            ' Fetches the IBT lines for this number and business date. FASTxnID
                            ' and BusnDt are removed from them before they are stored as grid XML,
                            ' as FnFetchDetls also does for a view.
                            strArr = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIbtNo, strBusnDt)
                            If strArr(0) = "-1" Then
                                dsItemDet = objTTDepr.FnXMLToDS(strArr(1), "")
                                dsItemDet.Tables(0).TableName = "ITEMDET"
                                dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                                dsItemDet.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)
                                strAray(0) = "-1"
                                strAray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                strAray(0) = "0"
                                strAray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        ' Without an IBT number the status is set to "-1" even when the GL-head
                        ' lookup returned "0". A new screen of this kind therefore always goes
                        ' through the reload below.
                        strAray(0) = "-1"
                        strAray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' View-type tags go to FnView, which uses strOPRTN and strUnqID set above. A tag
                ' outside both cases leaves strAray with Nothing elements, and that array is
                ' returned.
                Case "V", "M", "H", "G", "U"
                    strAray = FnView(XMLStr)
            End Select
            If strAray(0) = "-1" Then
                ' Reparses the result instead of the input, so record-status values are added to
                ' the XML that will be returned.
                objXMLMsg.FuncGetXMLString(strAray(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                If Not (strOPRTN = "N") Then
                    Dim dsRecStat As New DataSet
                    ' Reads the first row of the record status for the FASTxnID and copies
                    ' SendToEdit, LstModBy and LstModDt into the entity values. A non-"-1" result
                    ' leaves those values as they are.
                    strArrHDU = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If strArrHDU(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strArrHDU(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                strAray(0) = "-1"
                strAray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strAray
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    '''''Function is called to fetch Records from LSAS server
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Same prologue as the other entry points. For NC, MC, A, GC and R it returns a reference
        ' number and the FASTxnID. For NF and GF it saves a draft, and for P it prints. Other tags
        ' return an array of Nothing.
        Try
            Dim strArr(2) As String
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
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' Here the first element holds the reference number returned by
                    ' FnFetchASLSRefNo, not a "-1"/"0" status, and the second holds the header
                    ' FASTxnID.
                    strArr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    strArr(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                Case "NF", "GF"
                    ' FnSetDraft and Fnprint use the strUnqID set above for their own transaction
                    ' or connection calls.
                    strArr = FnSetDraft(XMLStr)
                Case "P"
                    strArr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    '''''Following Function is called to Save data into the Database.
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Saving entry point. It parses the XML, sets the shared fields and opens the connection.
        ' It then sends confirm-type tags (NC, MC, A, GC, R) to FnConfirm, draft tags (NF, GF) to
        ' FnSetDraft and P to Fnprint. Those helpers begin their own transactions on the
        ' connection opened here. An unmatched tag returns an array of Nothing.
        Try
            Dim strArr(2) As String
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
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If

            Select Case strOPRTN

                Case "NC", "MC", "A", "GC", "R"
                    strArr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strArr = FnSetDraft(XMLStr)

                Case "P"
                    strArr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return strArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''''Following Function is Called only for Delete Operation
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Delete entry point. The transaction begins before any check, so removing the queue
        ' entry, the master record and the ledger entries commits or rolls back as one unit. The
        ' record key for the queue is built before the operation switch.
        Try
            Dim strArray(2) As String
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
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Builds the same "IBTNo|FASTxnID|BusnDt" key that FnSetMiscTran uses, so
            ' FnDelUnAuthRecs finds the queue entry saved with the record.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"

                    ' Only the status element is taken from the first check. When it is "-1", the
                    ' queue entry, the master record and the instrument-ledger entries are deleted
                    ' in that order, and each step runs only if the one before returned "-1".
                    strArray(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If strArray(0) = "-1" Then
                        strArray = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strArray(0) = "-1" Then
                            strArray = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strArray(0) = "-1" Then
                                ' Deletes the ledger entries for this FASTxnID with the final flag
                                ' "Y". Only this branch removes ledger entries; the send-to-edit
                                ' branch below does not.
                                strArray = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), , "Y")
                                If strArray(0) = "-1" Then
                                    ' For example, if all four calls return "-1", P002 is appended
                                    ' and becomes element 1, and the transaction commits.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    strArray(1) = StrErrMsg
                                Else
                                    ' A ledger failure puts its message in StrErrMsg and forces
                                    ' "0", which rolls back the queue and master deletions made
                                    ' before it.
                                    StrErrMsg = strArray(1)
                                    strArray(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' Reached when the first check is not "-1". If the record passes the
                        ' send-to-edit check, the queue entry and the master record are deleted
                        ' without touching the ledger.
                        strArray(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If strArray(0) = "-1" Then
                            strArray = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strArray(0) = "-1" Then
                                strArray = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strArray(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else

                                    StrErrMsg = strArray(1)
                                    strArray(0) = "0"
                                End If
                            End If
                        Else
                            ' If neither check returns "-1", V099 is appended and strArray(0)
                            ' keeps the check's result, so the rollback below runs.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))

                        End If
                    End If

                    ' Commits only when every step on the chosen path returned "-1". Any other
                    ' value, including one forced to "0", rolls back.
                    If strArray(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Element 1 is always replaced with the serialised screen, which carries every message
            ' appended above, whatever the outcome.
            strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strArray
        Catch ex As Exception
            ' Rolls back before rethrowing; the Finally block still closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    '''''  This function called for Fetching the records from Non-Table Values and Based production function will apply condition ////
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, _
                                        Optional ByVal AllowOverride As Boolean = False) As String()
        ' Opens no connection. It reparses XMLStr, reads the operation tag, applies FnSetTaskGrp
        ' and returns "-1" with the re-serialised screen, so the result depends only on XMLStr and
        ' that tag.
        Try
            Dim strArray(2) As String
            Dim dsAddr As DataSet
            dsAddr = New DataSet
            strArray(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            strArray(0) = "-1"
            strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strArray
        Catch
            Throw
        Finally

        End Try
    End Function

    '''''  This function called for Initilize Screen.
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Fills the default values of a fresh screen from the entity values: detail branch and
        ' currency, header business date, value date equal to the business date, and the operating
        ' branch in the control table. It makes no database call.
        Try
            Dim strReturnArr(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strReturnArr(0) = "-1"
            strReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strReturnArr
        Catch
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        ' Opens no connection. The list comes from objDALBSy with an empty parameter collection,
        ' keyed by purpose and strUnqID, and is returned as plain XML rather than a status array.
        Try
            Dim colParam As New Collection
            Dim clnError As New Collection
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
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, clnError, colParam)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function

#Region "Fintionscalled from BL"

    '''''Function Called at the time of Save Button for Saving the records in table.
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' strArr(0) starts as "-1", so A and R skip record validation and go straight to
        ' FnSetMiscTran. NC, MC and GC first run FnRecordValdtion. If it returns "0", its array is
        ' returned unchanged; any other status goes on to the save.
        Try
            Dim strArr(2) As String
            strArr(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strArr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If strArr(0) <> "0" AndAlso (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or _
                strOPRTN = "A" Or strOPRTN = "R") Then
                strArr = FnSetMiscTran(XMLStr, AllowOverride)
            End If
            Return strArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The actual save. It stamps status columns on a copy of the header and builds every XML
    ''' payload. It then runs the insert, modify, reject or approve path inside a RepeatableRead
    ''' transaction, queues maker saves for approval, and commits or rolls back on the final status.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            Dim dsTranMst As DataSet
            Dim dsMiscTran As DataSet
            Dim strArr(2) As String
            Dim strArrQ(2) As String
            Dim strArrRtn() As String
            Dim strFASRecs As String = ""
            Dim strFASDet As String = ""
            Dim strMiscHdr As String
            Dim strMiscDet As String
            Dim strOwnHdr As String
            Dim strDelXMl As String
            Dim strDelRows As String

            dsTranMst = New DataSet
            dsMiscTran = New DataSet
            strArrQ = New String(2) {}
            strArr = New String(2) {}
            strArrRtn = New String(2) {}
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Holds the draft or queue key of the loaded record. After a GC save it is used to
            ' delete the draft the record came from.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            ' The header source is a copy of the whole dsOM, so stamping status columns on it does
            ' not change the dsOM that is returned. The detail rows come from the grid XML stored
            ' in TBLCONTROL.
            dsTranMst = dsOM.Copy
            dsMiscTran = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")
            ' The builders and FnAssignToDS read and write Tables(0) of dsTranMst, so these removals
            ' must leave INT_tMiscTxnHdr as the first table.
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            ' For NC and GC, a "0" from FnChkApprv leads to auto-approval: the approver is "Auto",
            ' Approve is "Y" and the FAS payloads are built now. Any other result marks the record
            ' as pending (Approve "N", SendToEdit "Y") and leaves both FAS strings empty.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strArrQ = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArrQ(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' FnInitDSForFAS must run before FnBuildFASRecs, and FnInitFASDS before
                    ' FnBuildFASDet, because each builder adds rows at fixed indexes of a freshly
                    ' created table.
                    FnInitDSForFAS()

                    strFASRecs = FnBuildFASRecs(dsTranMst, dsMiscTran)
                    FnInitFASDS()
                    ' Built before FnBuildMiscTxnHdrDS assigns strIGrp, so this payload carries
                    ' the FASTxnID the request arrived with.
                    strFASDet = FnBuildFASDet(dsTranMst, dsMiscTran)
                Else
                    ' FnAssignToDS writes nothing when the value is empty, so these two calls only
                    ' make sure the columns exist. New columns stay DBNull, and existing values
                    ' stay as they are.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If

                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            Else
                ' A modification records who changed the record and when, and returns it to
                ' pending (Approve "N", SendToEdit "Y"). No FAS payload is built, so the ledger
                ' call gets empty FAS strings.
                If strOPRTN = "MC" Then
                    FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                    FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                Else
                    ' Approval stamps the current user as approver and builds the FAS payloads.
                    ' Reject (R) stamps nothing here, because FnBuildMiscTxnHdrDS sets Reject to
                    ' "Y" itself.
                    If strOPRTN = "A" Then
                        FnAssignToDS(dsTranMst, "APPROVE", "Y")
                        FnAssignToDS(dsTranMst, "REJECT", "N")
                        FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                        FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                        FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                        FnInitDSForFAS()
                        strFASRecs = FnBuildFASRecs(dsTranMst, dsMiscTran)
                        FnInitFASDS()

                        strFASDet = FnBuildFASDet(dsTranMst, dsMiscTran)
                    End If
                End If
            End If

            ' These builders must run in this order. The header builder sets strIGrp; the detail
            ' builder fills TxnID, serial numbers and intFinVal; FnBuildHdrDS reads all three.
            FnInitializesDS()
            strMiscHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsMiscTran)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsMiscTran)
            strOwnHdr = FnBuildHdrDS(dsTranMst, dsMiscTran)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction begins only after all payloads are built, so the sequence draws
                ' made by the builders happen outside it.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                strArr = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                ' After a successful insert, the queue key and dsOM's FASTxnID are switched to the
                ' new instruction group, so the queue entry and the returned screen match the
                ' stored record.
                If strArr(0) = "-1" Then
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp

                    ' Marks every grid row "U". A later modify of the returned screen then treats
                    ' these rows as existing, since only MI and NI rows are treated as inserts.
                    FnAssignToDS(dsMiscTran, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsMiscTran)
                    StrErrMsg = strArr(1)
                    ' P023 is filled with the new instruction-group ID and appended after the
                    ' insert's own message.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Writes the ledger entries with no delete XML, using the FAS strings built
                    ' above; these are empty when the record is pending.
                    strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdr, , strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                    ' After a GC save, the draft the record came from is deleted. A "0" from that
                    ' deletion appends P027 and keeps the status "0", so the whole save rolls
                    ' back.
                    If (strOPRTN = "GC") And (strArr(0) = "-1") Then
                        strArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strArr(1) = StrErrMsg
                        End If
                    ElseIf Not (strArr(0) = "-1") Then
                        StrErrMsg = strArr(1)
                    End If
                Else
                    StrErrMsg = strArr(1)
                End If
            Else
                If strOPRTN = "MC" Then
                    ' TranDet_DelRows holds bare row elements. They are wrapped in NewDataSet
                    ' before parsing; for example, "<Table .../>" becomes "<NewDataSet><Table
                    ' .../></NewDataSet>". An empty value means no rows were removed.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                        strDelRows = ""
                        strDelXMl = ""
                    Else
                        strDelRows = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                        ' Runs after FnBuildHdrDS has emptied dsOwnHdr and dsOwnDet, so the
                        ' builder's row index 0 is the row it has just added for each deleted
                        ' line.
                        strDelXMl = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelRows))
                    End If
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    strTxnFlg = "Y"
                    ' The wrapped deleted-row XML goes to the DAL, and the "WH" ledger XML built
                    ' from it goes to the ledger call below.
                    strArr = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelRows, strMnuID, strOPRTN, strLang, Xmlstr)
                    If strArr(0) = "-1" Then
                        StrErrMsg = strArr(1)
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsMiscTran)
                        objILP.ScrXmlCaption = XMLCaption
                        strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdr, strDelXMl, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                        If Not (strArr(0) = "-1") Then
                            StrErrMsg = strArr(1)
                        End If
                    Else
                        StrErrMsg = strArr(1)
                    End If
                Else
                    ' Rejection first removes the queue entry through FnReject. If that does not
                    ' return "-1", strArr is still the empty array created at the top of this
                    ' method; Nothing is not equal to "-1", so the final check rolls back.
                    If strOPRTN = "R" Then
                        objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                        strTxnFlg = "Y"
                        strArrRtn = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strArrRtn(0) = "-1" Then
                            strArr = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, , strMnuID, strOPRTN, strLang, Xmlstr)
                            ' Only the status from rejecting the master record decides the commit.
                            StrErrMsg = strArr(1)
                        End If
                    Else
                        If strOPRTN = "A" Then
                            Dim strResult As String
                            strDelRows = ""
                            strMsgs = ""
                            ' FnApprove returns a numeric code. On "1" the master record is
                            ' approved and the ledger entries written, and after both return "-1"
                            ' the queue entry is deleted. Code "2" appends P014 and is forced to
                            ' "-1", so it commits. Codes "3", "4" and "5" append P007, V040 or
                            ' P008 and roll back.
                            With objUnAuth
                                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                                strTxnFlg = "Y"

                                strArr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                                If strArr(0) = "1" Then
                                    strArr = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelRows, strMnuID, strOPRTN, strLang, Xmlstr)
                                    If strArr(0) = "-1" Then
                                        StrErrMsg = strArr(1)
                                        objILP.ScrXmlCaption = XMLCaption
                                        strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdr, , strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                                    End If

                                    If strArr(0) = "-1" Then
                                        strMsgs = ""
                                        ' A non-"0" third element from the ledger call is inserted
                                        ' into the P042 message, which is appended after the
                                        ' result message.
                                        If Not (strArr(2) = "0") Then
                                            strMsgs = clsXMLMessage.FnAssgnMsgParam(strArr(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                                        End If
                                        ' The queue-deletion result replaces strArr. A failure
                                        ' there appends E002 and also leads to a rollback.
                                        strArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                                        If strArr(0) = "-1" Then
                                            strResult = "P003"
                                        Else
                                            strResult = "E002"
                                        End If
                                    Else
                                        StrErrMsg = strArr(1)
                                    End If
                                ElseIf strArr(0) = "2" Then
                                    strResult = "P014"
                                    strArr(0) = "-1"
                                ElseIf strArr(0) = "3" Then
                                    strResult = "P007"
                                ElseIf strArr(0) = "4" Then
                                    strResult = "V040"
                                ElseIf strArr(0) = "5" Then
                                    strResult = "P008"
                                End If
                            End With
                            ' A code outside those handled leaves strResult Nothing. Visual Basic
                            ' compares Nothing equal to "", so no message is added.
                            If Not (strResult = "") Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResult, "PROCESS", objTTDepr.FNReadResource(strResult, strLang, "MSG"), "")
                                If Not (strMsgs = "") Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                                End If
                            End If

                        End If
                    End If
                End If
            End If
            ' Maker saves are queued for approval only when FnChkApprv returns "-1"; otherwise
            ' "-1" is forced and the save commits without a queue entry. A modify is always
            ' queued, because it was saved awaiting edit. The queued XML is the whole dsOM,
            ' including the FASTxnID set above.
            If (strArr(0) = "-1") And ((strOPRTN = "NC") Or (strOPRTN = "GC") Or (strOPRTN = "MC")) Then
                strArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArr(0) = "-1" Or strOPRTN = "MC" Then
                    ' The queued XML is the serialised copy of dsOM. The log date-time and the
                    ' user are passed as the modification date and the modifier.
                    strArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' Only a "0" from queueing appends E002; any non-"-1" status still rolls back
                    ' below.
                    If strArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strArr(0) = "-1"
                End If


            End If

            ' Returns [status, screen XML, Nothing]. "-1" commits; any other value, including
            ' Nothing, rolls back.
            If strArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strArrRtn(0) = "-1"
                strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strArrRtn(0) = "0"
                strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strArrRtn
        Catch
            ' The rollback depends on strTxnFlg, which is set right before each transaction
            ' begins.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function

    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds the single-row header XML. For NC and GC it takes a new "IGRP" number for both
        ' InsGrpID and FASTxnID; for MC, A and R it reuses the incoming FASTxnID. It then copies
        ' the status columns that fit the operation, and for R only Reject is set, to "Y".
        Try
            Dim drMiscHdr As DataRow
            Dim dsGLHeads As New DataSet
            Dim dsTxnId As New DataSet
            Dim strXML As String

            ' The row is added to a table that FnInitMiscHdrDS has just created, which is why
            ' Rows(0) below is this row. The builder must run once after each FnInitializesDS.
            drMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscHdr)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                ' For the existing-record operations, strIGrp takes the current FASTxnID, so the
                ' ledger and queue entries keep the record's original group ID.
                dsTxnId = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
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

                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    ' GrdRecStatus is "I" for a new record and "U" for a modify; A and R leave it
                    ' unset (DBNull).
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


            ' Serialised in attribute format. The table name MiscTxnHdr and the dataset name
            ' NewDataSet set just above shape the XML the DAL receives.
            strXML = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)

            Return (strXML)

        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds one MiscTxnDet row per grid row. It numbers the rows that have no serial, gives a
        ' transaction ID to rows without one, and resolves operation and option details through
        ' DAL lookups. It writes serials and IDs back into the grid rows, so FnBuildHdrDS and the
        ' returned grid see the same values.
        Try
            Dim drMiscDet As DataRow
            Dim dsOprtnID As DataSet
            Dim dsLdgr As DataSet
            Dim LastSerial As Integer
            Dim cnt As Integer
            Dim strOprID As String
            Dim strPrdId As String
            Dim strPrdType As String
            Dim dsDelTran As New DataSet
            Dim strGLHeadId As String
            Dim strTxnType As String
            Dim strXML As String


            dsLdgr = New DataSet
            dsOprtnID = New DataSet


            'Get the Max Transaction SNo 
            LastSerial = 0
            ' Example: grid serials 1, 3 and blank, with a deleted row at 4, give LastSerial 4,
            ' and the blank row gets 5.
            For cnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(cnt)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(cnt)("TxnInsGrpSlNo")) > LastSerial Then
                        LastSerial = dsTranDet.Tables(0).Rows(cnt)("TxnInsGrpSlNo")
                    End If
                End If
            Next
            'Get the Max Txn SNo from Deleted Rows for insert Irrespective of DELETE/Update
            ' Bcoz. Trying to Use the Old Serial No. for New Transaction Also
            ' It is like ReActive Deleted Transaction

            'Collect the last Transaction Serial No Before deleting 
            cnt = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsDelTran = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows"))
                For cnt = 0 To dsDelTran.Tables(0).Rows.Count - 1
                    If CInt(dsDelTran.Tables(0).Rows(cnt)("TxnInsGrpSlNo")) > LastSerial Then
                        LastSerial = dsDelTran.Tables(0).Rows(cnt)("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' Saved before any new number is handed out, so FnBuildHdrDS counts from the same
            ' base.
            intFinVal = LastSerial

            For cnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drMiscDet = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drMiscDet)
                strPrdId = dsTranDet.Tables(0).Rows(cnt)("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(cnt)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(cnt)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(cnt)("OptnTypeID")
                ' On the first row a non-blank BOID is used as the operation ID, and the
                ' credit-side lookup still supplies the product type. Otherwise the lookup is
                ' MISCTRANCR for "Credit" and MISCTRANDR for anything else, and OprtnId comes from
                ' its first row.
                If cnt = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(cnt)("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(cnt)("BOID")
                        dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    Else
                        If dsTranDet.Tables(0).Rows(cnt)("TxnType") = "Credit" Then
                            dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        Else
                            dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        End If
                        strOprID = dsOprtnID.Tables(0).Rows(0)("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(cnt)("TxnType") = "Credit" Then
                        dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    Else
                        dsOprtnID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                    End If
                    strOprID = dsOprtnID.Tables(0).Rows(0)("OprtnId")
                End If
                ' The second table of the operation lookup gives the product type, which selects
                ' the transaction-ID sequence below.
                strPrdType = dsOprtnID.Tables(1).Rows(0)("PrdType")
                ' Called with "D" only for "Debit" and "C" otherwise. The first row of its first
                ' table supplies OptnType and OptnId for this row.
                dsLdgr = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(cnt)
                    If Trim(dsTranDet.Tables(0).Rows(cnt)("TxnInsGrpSlNo")) = "" Then
                        ' The new serial is written to both the output row and the grid row, and
                        ' the counter then advances.
                        .Item("TxnInsGrpSlNo") = LastSerial + 1
                        dsTranDet.Tables(0).Rows(cnt)("TxnInsGrpSlNo") = LastSerial + 1
                        LastSerial = LastSerial + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(cnt)("TxnInsGrpSlNo")
                    End If
                    If Trim(dsTranDet.Tables(0).Rows(cnt)("TxnIDHdr")) = "" Then
                        ' A row without a transaction ID gets one from the sequence named after
                        ' its product type; for example, type "BRS" uses purpose "BRSTXN". The ID
                        ' is written back to the grid row.
                        dsTranDet.Tables(0).Rows(cnt)("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(cnt)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(cnt)("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(cnt)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(cnt)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(cnt)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(cnt)("GlHeadID")
                    If dsTranDet.Tables(0).Rows(cnt)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = dsLdgr.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(cnt)("OptnTypeID")
                    .Item("OptnID") = dsLdgr.Tables(0).Rows(0)("OptnId")

                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(cnt)("TxnType") = "Debit", "D", "C")
                    ' The amount comes from DrAmt for "Debit" rows and from CrAmt for every other
                    ' row.
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(cnt)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(cnt)("DrAmt"), _
                                                          dsTranDet.Tables(0).Rows(cnt)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(cnt)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(cnt)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(cnt)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC marks every row "NI". Other operations keep the grid's own status, so new
                    ' lines arrive as MI or NI and existing ones as something else.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(cnt)("GrdRecStatus")
                    End If
                End With
            Next

            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"

            strXML = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)

            Return (strXML)

        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Writes one ledger pair per grid row. The header row carries account, operation and
        ' status stamps, and the detail row carries option, settlement, contra and serial values.
        ' Each pair becomes "<Ledger><NewDataSet>header detail</NewDataSet></Ledger>", and the
        ' pairs are concatenated, so two grid rows give two Ledger elements.
        Try
            Dim drOwnHdr As DataRow
            Dim drOwnDet As DataRow
            Dim cnt As Integer = 0
            Dim intRow As Integer
            Dim dsLdgr As New DataSet
            Dim dsContraRecty As New DataSet
            Dim dsOprtnIDRecty As New DataSet
            Dim dsOprtnIDPayty As New DataSet
            Dim strPrdId As String
            Dim strOprID As String
            Dim strPrdType As String
            Dim strXML As String
            Dim strGLHeadId As String
            Dim strTxnType As String

            Dim TxnCnt As Int32
            Dim dsContraPayty As New DataSet

            TxnCnt = intFinVal
            ' BRDID is not among the columns from FnInitOwnDetlDS. It is added here, once per
            ' save, because FnInitializesDS recreates dsOwnDet before each call.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drOwnHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drOwnHdr)
                ' Four lookups run for every row. The product type always comes from the
                ' credit-side lookup, whatever the row's direction.
                dsOprtnIDRecty = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRow)("PrdID"))
                dsOprtnIDPayty = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRow)("PrdID"))
                dsContraRecty = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")

                dsContraPayty = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strPrdType = dsOprtnIDRecty.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(cnt)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intRow)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRow)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID is taken from the dsMiscDet row at the same index, so
                    ' FnBuildMiscTxnDetDS must have run first.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRow)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intRow)("TTNDAcctlsas")

                    If dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Credit" Then

                        .Item("OprType") = "MISCTRANCR"
                        ' A non-blank BOID on the row becomes its operation ID. Otherwise the
                        ' lookup for the row's direction supplies OprtnId.
                        If Trim(dsTranDet.Tables(0).Rows(intRow)("BOID")) = "" Then
                            .Item("OprID") = dsOprtnIDRecty.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow)("BOID")
                        End If

                    Else

                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow)("BOID")) = "" Then
                            .Item("OprID") = dsOprtnIDPayty.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow)("BOID")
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
                        ' For MC, MI and NI rows become inserts ("I") and the rest updates ("U").
                        ' The assignments after this If give every row the modification stamp as
                        ' CrtdDt and CrtdBy.
                        If (dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "MI") _
                                Or (dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "NI") Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intRow)("TxnCyID")
                    ' Header and detail of one pair both get intRow + 1; for example, the third
                    ' grid row gives 3 to both.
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

                ' GetTagValue takes the inner content of NewDataSet, so the header and detail rows
                ' can sit together under one NewDataSet element.
                strXML = strXML & "<Ledger>" & "<NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                ' Details Opration

                drOwnDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drOwnDet)
                strPrdId = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(intRow)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intRow)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")
                ' Reads the operation ID back from the header row, so the detail lookup uses the
                ' same operation, BOID included.
                strOprID = dsOwnHdr.Tables(0).Rows(cnt)("OprID")

                dsLdgr = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(cnt)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsLdgr.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")
                    .Item("OptnName") = dsLdgr.Tables(0).Rows(0)("OptnName")
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intRow)("GLHeadID")
                    .Item("SetlmntID") = dsLdgr.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsLdgr.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow)("DrAmt"), dsTranDet.Tables(0).Rows(intRow)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intRow)("TxnID")
                    .Item("FASTxnID") = strIGrp

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If (dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "MI") _
                            Or (dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "NI") Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If

                    .Item("TokenNo") = 0
                    ' Only ledgers of product type "BRS" get a BRDID, and only for rows the grid
                    ' marks MI or NI, each number coming from the sequence named "BRS".
                    If strPrdType = "BRS" Then
                        If (dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "MI") _
                        Or (dsTranDet.Tables(0).Rows(intRow)("GrdRecStatus") = "NI") Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If


                    ' When the first grid row has a BOID, every later row uses it as its contra
                    ' operation. The first row, and every row when there is no BOID, uses the
                    ' opposite direction: a Credit row gets the MISCTRANDR contra, any other row
                    ' the MISCTRANCR contra.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intRow <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsContraPayty.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsContraRecty.Tables(0).Rows(0)("OprtnId")
                            End If

                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsContraPayty.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraRecty.Tables(0).Rows(0)("OprtnId")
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intRow)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow)("Narration")
                    .Item("HdrUnqID") = intRow + 1
                    ' Only a serial equal to a single space continues the count from intFinVal.
                    ' Any other value is copied as it is.
                    If dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = TxnCnt + 1
                        TxnCnt = TxnCnt + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strXML = strXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strXML = strXML & "</NewDataSet></Ledger>"

                ' Both rows are removed after serialising, so the next pass again works on index 0
                ' and the datasets end the loop empty.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))

                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next

            Return strXML


        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds Ledger pairs for the grid rows removed during a modify. It has the same shape as
        ' FnBuildHdrDS, but every row is "WH" and uses the row's own TxnIDHdr and the header
        ' FASTxnID. ValueDt and HdrUnqID are left empty, the option ID comes from the lookup, and
        ' no BRDID or TxnType is set.
        Try
            Dim drOwnHdr As DataRow
            Dim drOwnDet As DataRow
            Dim cnt As Integer = 0
            Dim intRow As Integer
            Dim dsLdgr As DataSet
            Dim dsOprtnID As DataSet
            Dim dsContraRecty As DataSet
            Dim dsOprtnIDRecty As DataSet
            Dim dsOprtnIDPayty As DataSet
            Dim dsContraPayty As DataSet
            Dim strPrdId As String
            Dim strOprID As String
            Dim strPrdType As String
            Dim strXML As String
            Dim strGLHeadId As String
            Dim strTxnType As String
            dsLdgr = New DataSet
            dsOprtnID = New DataSet
            dsContraRecty = New DataSet
            dsOprtnIDRecty = New DataSet
            dsOprtnIDPayty = New DataSet
            dsContraPayty = New DataSet

            For intRow = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drOwnHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drOwnHdr)
                ' The same four lookups as in FnBuildHdrDS, repeated for each removed row, with
                ' the product type again taken from the credit-side lookup.
                dsOprtnIDRecty = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intRow)("PrdID"))
                dsOprtnIDPayty = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intRow)("PrdID"))
                dsContraRecty = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraPayty = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsOprtnIDRecty.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(cnt)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intRow)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRow)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow)("BOID")) = "" Then
                            .Item("OprID") = dsOprtnIDRecty.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intRow)("BOID")) = "" Then
                            .Item("OprID") = dsOprtnIDPayty.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intRow)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intRow)("TxnCyID")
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
                strXML = strXML & "<Ledger>" & "<NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                ' Details Opration

                drOwnDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drOwnDet)

                strPrdId = dsTranDet.Tables(0).Rows(intRow)("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(intRow)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intRow)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(cnt)("OprID")

                dsLdgr = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(cnt)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsLdgr.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intRow)("OptnTypeID")
                    .Item("OptnName") = dsLdgr.Tables(0).Rows(0)("OptnName")
                    .Item("OptnID") = dsLdgr.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsLdgr.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsLdgr.Tables(1).Rows(0)("SetlmntName")

                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intRow)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intRow)("DrAmt"), _
                                         dsTranDet.Tables(0).Rows(intRow)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intRow)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    ' Contra selection follows FnBuildHdrDS, but tests row 0 of the deleted-row
                    ' set rather than of the grid.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intRow <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsContraPayty.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsContraRecty.Tables(0).Rows(0)("OprtnId")
                            End If

                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsContraPayty.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraRecty.Tables(0).Rows(0)("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRow)("Narration")
                    .Item("HdrUnqID") = ""
                    ' The removed row keeps its original serial, which FnBuildMiscTxnDetDS also
                    ' counted when it chose new numbers.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intRow)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strXML = strXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strXML = strXML & "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))

                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            Return strXML


        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns a dataset with the same schema that holds only the rows whose TxnType equals
    ''' strFilterTyp; for example, "Debit" keeps the debit rows. LoadDataRow with False leaves the
    ''' copied rows in the Added state.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dsFilteredDS As DataSet
        Dim dsTempDS As DataSet
        Dim dtTempTab As DataTable
        Dim drows As Object()
        Dim drow As Object()
        Dim intcnt As Integer
        Dim drTempRow As DataRow
        dsFilteredDS = New DataSet()
        dsTempDS = New DataSet
        dtTempTab = New DataTable
        drTempRow = dtTempTab.NewRow
        dsTempDS = dsTranDet.Copy
        'Now add the structure of ds into dsFiltered DS
        Dim tReader As Object = New System.IO.StringReader(dsTempDS.GetXmlSchema)
        dsFilteredDS.ReadXmlSchema(tReader)
        'now, get all the DR Txns Only with filteration.
        If dsTempDS.Tables(0).DefaultView.Count <> 0 Then
            dtTempTab = dsTempDS.Tables(0).Copy()
        End If
        drows = dsTempDS.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For intcnt = 0 To drows.Length - 1
            drow = drows(intcnt).ItemArray
            dsFilteredDS.Tables(0).LoadDataRow(drow, False)
        Next

        Return dsFilteredDS
    End Function

    Private Function FnInitializesDS()
        ' Must run before the three FnBuild calls in FnSetMiscTran. Each builder adds rows at
        ' fixed indexes and expects freshly created tables.
        Try

            FnInitMiscHdrDS()
            FnInitMiscDetDS()
            FnInitOwnHdrDS()
            FnInitOwnDetlDS()
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnInitOwnHdrDS()
        ' Every column is a string. FnBuildHdrDS and FnBuildDelXMl fill these columns, so a column
        ' they set must exist here.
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
    Private Function FnInitOwnDetlDS()
        Try
            ' TokenNo is the only non-string column, and BRDID is added later by FnBuildHdrDS.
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

    Private Function FnInitMiscHdrDS()
        Try
            ' Recreated for each save so that Rows(0) in FnBuildMiscTxnHdrDS is the one row it
            ' adds.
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
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnInitMiscDetDS()
        Try
            ' Recreated for each save, so row index cnt in FnBuildMiscTxnDetDS matches the grid
            ' row with the same index.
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
    Private Function FnInitFASDS()
        Try
            ' One-row table that FnBuildFASDet fills; it must be recreated before each build
            ' because the builder writes to Rows(0).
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

    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds the one-row FAS header: branch, business date, and user with strLogDt as creator
        ' and creation date. FASTxnID comes from the header copy, so it is the value the request
        ' carried.
        Try
            Dim drFASDet As DataRow
            Dim strHdrFAS As String

            drFASDet = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drFASDet)

            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With

            strHdrFAS = objTTDepr.FnXMLInAttrFrmt(dsFasDet)

            Return strHdrFAS
        Catch
            Throw
        End Try
    End Function

    '''''Function is called to fetch the record from the table for View,Modify,Gets the Draft,Gets the Unauthorize
    Private Function FnView(ByVal XMLStr As String) As String()
        ' View and modify validate the key fields first and fetch only when that returns "-1".
        ' Draft, unauthorised and H requests go to FnFetchHDU. Other tags return an array of
        ' Nothing.
        Try
            Dim strArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strArr(0) = "-1" Then
                        strArr = FnFetchDetls(XMLStr)
                    End If
                    '*************************Get the Draft Records for Modify, Delete and also View****************
                Case "G", "U", "H"
                    strArr = FnFetchHDU(XMLStr)
            End Select
            Return strArr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prints the voucher-list report for the current record. It does not recompute strUnqID, so it
    ''' relies on the caller's value for its connection calls. There is no Catch block; the Finally
    ''' block closes the connection.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strRepName As String
        Dim strArray(2) As String
        Dim strArray1(3) As String
        Dim strAray(2) As String
        Dim strURL As String = ""
        Dim dsGetQuery As New DataSet
        Dim dsRepParam As New DataSet
        Dim dsURL As New DataSet
        Dim ArrPrmName() As String
        Dim ArrPrmLField() As String
        Dim ArrPrmDTbl() As String
        Dim strBRDox As String
        Dim strHdrXml As String
        Dim strArr(2) As String
        Dim strRcptNo As String
        Dim strPrnBrId As String

        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' Replaces the shared language field, so later messages from this instance use the
            ' user's browser language.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strPrnBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strRepName = "VchrLst"
            strHdrXml = objTTDepr.FnDSToXML(dsOM)
            Dim dsVchLst As New DataSet
            ' Column 1 of TBLCONTROL holds XML that is parsed into the report's source table. Rows
            ' 0 and 1 are both filled below, so that XML must give at least two rows.
            dsVchLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(1))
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
            ' With AllowOverride set, business-rule validation is skipped and the status is forced
            ' to "-1".
            If Not AllowOverride = True Then
                strArray = objbr.FnBrValidation(strMnuID, strHdrXml, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strArray(0) = "-1"
            End If
            ' A validation status of 0 returns the validator's array unchanged; any other numeric
            ' status continues to the report.
            If CDbl(strArray(0)) = 0 Then
            Else
                strArray(0) = "-1"
                ' Loads the report's parameters in order. Each row names a parameter, its source
                ' table and field, and a section code; the section code is kept in strHdrXml.
                strArray = objReports.FnGetParamByOrder(strUnqID, strRepName)
                If strArray(0) = "-1" Then
                    dsRepParam = objTTDepr.FnXMLToDS(strArray(1))
                    ReDim ArrPrmName(dsRepParam.Tables(0).Rows.Count - 1)
                    ReDim ArrPrmLField(dsRepParam.Tables(0).Rows.Count - 1)
                    ReDim ArrPrmDTbl(dsRepParam.Tables(0).Rows.Count - 1)
                    Dim i As Integer
                    For i = 0 To dsRepParam.Tables(0).Rows.Count - 1
                        ArrPrmName(i) = dsRepParam.Tables(0).Rows(i)("ParameterName")
                        ArrPrmDTbl(i) = dsRepParam.Tables(0).Rows(i)("ParamTblName")
                        ArrPrmLField(i) = dsRepParam.Tables(0).Rows(i)("ParameterField")
                        strHdrXml = dsRepParam.Tables(0).Rows(i)("ParamSection")
                        ' Section D reads from dsVchLst, H from the entity values and V from
                        ' ParamValue. Each parameter reaches the report as Name=Value.
                        If strHdrXml = "D" Then
                            ArrPrmName(i) = ArrPrmName(i) & "=" & FnGetFldValues(dsVchLst, ArrPrmDTbl(i), ArrPrmLField(i))
                        ElseIf strHdrXml = "H" Then
                            ArrPrmName(i) = ArrPrmName(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ArrPrmLField(i))
                        ElseIf strHdrXml = "X" Then
                            ArrPrmName(i) = ArrPrmName(i) & "=" & strBRDox
                        ElseIf strHdrXml = "V" Then
                            ArrPrmName(i) = ArrPrmName(i) + "=" + dsRepParam.Tables(0).Rows(i)("ParamValue")
                        End If
                    Next i
                    objTxn.FuncCloseConnection(strUnqID)
                    ' The report URL is stored in TBLCONTROLDEF.URL. The FASTxnID is then appended
                    ' as the receipt number in message P010.
                    strURL = objViewReport.ViewReport(strUnqID, strRepName, strUsrID, ArrPrmName, Nothing, Nothing)
                    strArray(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strURL
                    strRcptNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strRcptNo)
                    strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' A failed parameter lookup returns "0" with message V002.
                    strArray(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If

            Return strArray
        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function
    '' To Fetch the Values from Dataset -Since Temp
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        ' Returns the named field from the first row of the first table with the given name. A
        ' blank value becomes the literal text "Null"; for example, "  " gives "Null". If no table
        ' matches, the function returns Nothing.
        Try
            Dim strFieldValue As Object
            Dim intcount As Integer
            For intcount = 0 To Ds.Tables.Count - 1
                If Ds.Tables(intcount).TableName = TableName Then
                    strFieldValue = Ds.Tables(intcount).Rows(0).Item(FieldName)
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

    '''''  Function is called to fetch Values From DB for View,Modify operation.
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        ' Fetches a stored record for view or modify. A view reloads the grid from the master
        ' tables and adds record status. A modify loads the pending copy from the unauthorised
        ' queue, whether or not the master select succeeded. The result codes are then turned into
        ' messages.
        Try
            Dim dsTran As DataSet
            Dim strArr(2) As String
            Dim strQ(2) As String
            Dim strIBTNO As String
            Dim strVchId As String
            Dim strBusnDt As String
            Dim strFASId As String

            dsTran = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            ' The IBT number, FASTxnID and business date make up the record key used below.
            strIBTNO = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")


            strFASId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")

            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")


            ' strBusnDt holds the business date.
            strQ = objDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASId, strVchId, strBusnDt, "0")


            If strQ(0) = "-1" Then
                ' For a view, the grid is rebuilt without FASTxnID and BusnDt, and
                ' FnReturnRecStatusEnt adds record-status entity values before serialising.
                If strOPRTN = "V" Then
                    dsTran = objTTDepr.FnXMLToDS(strQ(1))
                    dsTran.Tables(0).TableName = "ITEMDET"
                    dsTran.Tables(0).Columns.Remove("FASTxnID")
                    dsTran.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTran)
                    strScrMVal = strIBTNO & "|" & strFASId & "|" & strBusnDt
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strQ(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And strQ(0) = "-1" Then
                    strScrMVal = strIBTNO & "|" & strFASId & "|" & strBusnDt
                    ' Modify always works from the queue copy, with the key built from the same
                    ' three parts. FnChkRtnDS then turns that copy into the new dsOM.
                    strQ = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If (strQ(0) = "-1") Then
                        strQ = FnChkRtnDS(objTTDepr.FnXMLToDS(strQ(1)), XMLstr)
                    End If
                Else
                    ' Reached only when the select succeeded for a tag other than V or M; it
                    ' appends V038.
                    strQ(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                    strQ(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strQ(2) = "0"
                End If
            Else
                ' ****************************Get the Draft Records for Modify and also View***************
                If strOPRTN = "M" And strQ(0) = "0" Then
                    strScrMVal = strIBTNO & "|" & strFASId & "|" & strBusnDt
                    strQ = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If (strQ(0) = "-1") Then
                        strQ = FnChkRtnDS(objTTDepr.FnXMLToDS(strQ(1)), XMLstr)
                    End If
                End If

            End If
            If (strQ(0) = "-1") Then
                strArr(0) = "-1"
                strArr(1) = strQ(1)
            Else
                ' Mapping of results: "-1" passes the XML through, "6" appends P009, and a third
                ' element of "0" passes element 1 through unchanged. Anything else appends P019
                ' for a view or V017 otherwise.
                If strQ(0) = "6" Then
                    strArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Else
                    If strQ(2) = "0" Then
                        strArr(0) = "0"
                        strArr(1) = strQ(1)
                    Else
                        strArr(0) = "0"
                        If strOPRTN = "V" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                        End If
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If

            Return strArr
        Catch
            Throw
        End Try
    End Function

    '''''  Function is called to fetch Values From DB for getting Draft or Modify from Unauthorize.
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        ' Loads a saved draft (G) or an unauthorised queue entry (U) by the key in
        ' TBLCONTROLDEF.HDU_PK_ID. An empty key gives "0" straight away.
        Try
            Dim dtHdrHDU As DataTable
            Dim dtCntrlHDU As DataTable
            Dim dtCntrlDefHDU As DataTable
            Dim dtDayTran As DataTable
            Dim strArr(2) As String
            Dim strQHead(2) As String
            Dim strTranDs As DataSet


            dtHdrHDU = New DataTable(strTNameHdr)
            dtCntrlHDU = New DataTable("TBLCONTROL")
            dtCntrlDefHDU = New DataTable("TBLCONTROLDEF")
            dtDayTran = New DataTable("FAS_tDayTrans")
            strTranDs = New DataSet

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            If Not strKeyID = "" Then
                If strOPRTN = "G" Then
                    strQHead = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strQHead(0) = "-1" Then
                        strQHead = FnChkRtnDS(objTTDepr.FnXMLToDS(strQHead(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strQHead = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strQHead(0) = "-1" Then
                        strQHead = FnChkRtnDS(objTTDepr.FnXMLToDS(strQHead(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                End If
            Else
                strQHead(0) = "0"
                strQHead(1) = XMLstr
            End If
            ' Any status other than "-1" appends the message for the operation: Err012 for G,
            ' Err013 for H and Err011 for U. For example, a U request whose lookup returns "0"
            ' appends Err011.
            If Not strQHead(0) = "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If

                strQHead(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strQHead
        Catch
            Throw
        End Try
    End Function
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, _
                                        ByVal OprBrID As String, Optional ByVal ModDt As String = "", _
                                        Optional ByVal ModBy As String = "") As String()
        ' Puts a saved record in the unauthorised queue under strScrMVal, using strDispFld,
        ' strUsrID and strLogDtTime from the fields. For MC an existing entry is updated.
        ' Otherwise a new entry is inserted, after a parent-menu entry with _ParentXML when a
        ' parent menu is set and has none yet. Any insert result other than "-1" becomes "0".
        Try
            'First check whether it is Modify/New/Delete
            Dim strArr(2) As String
            Dim strRtnArr(2) As String
            With objUnAuth
                .FuncInitComp()

                If Oprtn = "MC" Then
                    ' Only a "0" from this lookup means no entry exists; any other result leads to
                    ' the update path.
                    strRtnArr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strRtnArr(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            strRtnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strRtnArr(0) = "0" Then
                                ' The parent entry is inserted first. For example, parent insert
                                ' "-1" then own insert "-1" returns "-1"; a parent failure returns
                                ' "0" without the own insert.
                                strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, _
                                           strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strRtnArr(0) = "-1" Then
                                    strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                          strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If Not strRtnArr(0) = "-1" Then
                                        strRtnArr(0) = "0"
                                    End If
                                Else
                                    strRtnArr(0) = "0"
                                End If
                            Else
                                strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                                        strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not strRtnArr(0) = "-1" Then
                                    strRtnArr(0) = "0"
                                End If
                            End If
                        Else
                            strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                                       strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not strRtnArr(0) = "-1" Then
                                strRtnArr(0) = "0"
                            End If
                        End If
                    Else
                        ' The update's result is returned as it is, without the "0" normalisation
                        ' used for inserts.
                        strRtnArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        strRtnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strRtnArr(0) = "0" Then
                            strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, _
                                      strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If strRtnArr(0) = "-1" Then
                                strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                          strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not strRtnArr(0) = "-1" Then
                                    strRtnArr(0) = "0"
                                End If
                            Else
                                strRtnArr(0) = "0"
                            End If
                        Else
                            strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                       strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not strRtnArr(0) = "-1" Then
                                strRtnArr(0) = "0"
                            End If
                        End If
                    Else
                        strRtnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, _
                                          strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not strRtnArr(0) = "-1" Then
                            strRtnArr(0) = "0"
                        End If

                    End If
                End If
            End With
            Return strRtnArr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the whole screen as a draft under the record key. An empty HDU_PK_ID inserts a new
    ''' draft; otherwise that draft is updated. It commits with P005 on "-1" or rolls back with
    ''' P026, then closes the connection.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strArr(2) As String
            Dim strKeyID As String
            Dim strXML As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' The draft is the serialised dsOM as parsed from Xmlstr, so reopening it restores the
            ' full screen.
            strXML = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strKeyID = "" Then
                    strArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXML, strUsrID, strLogDtTime)
                Else
                    strArr = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strXML, strUsrID, strLogDtTime)
                End If
            End With
            If strArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)

            Return strArr
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' DS is a stored record whose first row, first column holds saved screen XML. That XML becomes
    ''' the new dsOM, keeping the current HDU_PK_ID, so later draft updates and draft deletion refer
    ''' to the entry just loaded. For M, U and H it also adds record-status entity values, branching
    ''' on the strOPRTN field.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim ModTranDs As DataSet
            Dim strKeyID As String
            Dim strArr(2) As String
            ModTranDs = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' A DS without tables or rows leaves strArr with Nothing elements, which callers treat
            ' as not "-1".
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim strString As String = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strString)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                            strArr(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                ' For U and H the record key is rebuilt from the loaded record. M
                                ' keeps the key its caller set.
                                If strOPRTN = "U" Or strOPRTN = "H" Then
                                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                                End If
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strArr(0) = "0"
                            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strArr(0) = "0"
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recreated before each FnBuildFASRecs call, so row index cnt in that builder matches grid row
    ''' cnt.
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
    ''' Builds one FAS transaction row per grid row, with voucher type "CRV", initiator "FAS", the
    ''' business date as available date, the branch currency, and IsRvrsl from the header. Both
    ''' DrAmt and CrAmt are copied; TxnType is "D" only for "Debit".
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drTran As DataRow
            Dim cnt As Integer
            Dim strFASXML As String

            For cnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drTran = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drTran)
                With DsFas.Tables(0).Rows(cnt)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "CRV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(cnt)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(cnt)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(cnt)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(cnt)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(cnt)("ValueDt")
                    .Item("AvalDt") = strBusnsDt

                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(cnt)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(cnt)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(cnt)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(cnt)("Narration")


                    .Item("InitFrom") = "FAS"

                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")

                End With
            Next
            strFASXML = objTTDepr.FnXMLInAttrFrmt(DsFas)

            Return strFASXML

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the Value of the first row of the sequence's next-value result; a result without
    ''' rows returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsCSM As DataSet
            Dim dsDTRoot As DataSet
            Dim strSeedVal As String
            dsCSM = New DataSet
            dsDTRoot = New DataSet
            dsCSM = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID))


            If dsCSM.Tables.Count > 0 Then
                If dsCSM.Tables(0).Rows.Count > 0 Then
                    strSeedVal = dsCSM.Tables(0).Rows(0)("Value")
                    Return strSeedVal
                End If
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Calls SetNextValue with strCurVal. A Changed flag other than "0" returns the sequence's
    ''' Value; otherwise strCurVal is returned.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsCSM As DataSet
            Dim dsDTRoot As DataSet
            Dim strSeedVal As String
            dsCSM = New DataSet
            dsDTRoot = New DataSet
            dsDTRoot = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
            If dsDTRoot.Tables(0).Rows(0)("Changed") <> "0" Then
                strSeedVal = dsDTRoot.Tables(0).Rows(0)("Value")
            Else
                strSeedVal = strCurVal
            End If
            Return strSeedVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gets the next value for the purpose and branch, then calls SetNextValue with it. A Changed
    ''' flag of "1" returns the value the sequence reports; otherwise the drawn value is returned.
    ''' For example, draw "17" with Changed "0" returns "17". An empty first result returns Nothing,
    ''' which the builders then store.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsCSM As DataSet
            Dim dsDTRoot As DataSet
            dsCSM = New DataSet
            dsDTRoot = New DataSet
            dsCSM = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID))
            If dsCSM.Tables.Count > 0 Then
                If dsCSM.Tables(0).Rows.Count > 0 Then
                    Dim strseed As String = dsCSM.Tables(0).Rows(0)("Value")
                    dsDTRoot = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strseed, strPurpose, , strBrID))
                    If dsDTRoot.Tables(0).Rows(0)("Changed") = "1" Then
                        Return dsDTRoot.Tables(0).Rows(0)("Value")
                    Else
                        Return strseed
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''''Assign the Tran_Status value to Dataset based on the Input Condition
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds the column as a string if it is missing, then writes the value into every row of
        ' the first table. An empty value writes nothing, so it only creates the column.
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            Dim ind As Integer
            For ind = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(ind)(ItmName) = ItmVal
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    '''  Function to Generate the XML Needs to be passed for Approvals
    Private Function FnRtnXMLForApprvl() As String
        ' Builds a one-row HeaderDetail dataset from the menu, branch, instruction group, business
        ' date, log date and user. It serialises it under the name NewDataSet, which replaces the
        ' earlier name DETAIL.
        Try
            Dim drDtl As DataRow
            Dim strApprvlXML As String
            Dim strArr(2) As String
            dsApproval = New DataSet

            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
            End With
            With dsApproval.Tables(0).Columns
                dsApproval.Tables(0).TableName = "HeaderDetail"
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
            drDtl = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(drDtl)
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
            strApprvlXML = objTTDepr.FnDSToXML(dsApproval)
            Return strApprvlXML
        Catch
            Throw
        End Try
    End Function


    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        ' For "N" and "NC" it sets evTASKNAME. strTaskType is never assigned, so the concatenation
        ' gives just "HideKeyFlds". The dataset is returned unchanged.
        Try
            Dim strTaskType As String
            Dim strTName As String

            strTName = "INT_tMiscTxnDet"

            If (strOPRTN = "N") Or (strOPRTN = "NC") Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskType & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function
#End Region
End Class
