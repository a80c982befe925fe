' Backs a screen that turns a header plus a grid of debit and credit lines into a miscellaneous
' transaction, its per-line ledger entries and, once approved, FAS posting records. Every public
' entry point unpacks the screen XML through objXMLMsg.FuncGetXMLString into the shared fields
' ColnEntVar and dsOM, reads session values such as user, menu, branch and business date, and
' opens a connection keyed on strUnqID that its Finally block closes. The operation tag in
' evOprtnTag picks the path: fetch, draft, confirm, approve, reject, delete or print. Results come
' back as a string array whose element 0 is "-1" on success and "0" on failure, with element 1
' holding the rebuilt screen XML and accumulated messages. The private builders share module-level
' DataSets and counters, so they only work in the order FnSetMiscTran calls them.
Option Explicit On


Imports System
Imports TTDataAccess.FRW.TTDataAccess
Imports OM_Reports
Imports BL_FAS
Imports DAL_FAS
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONOFRW.FRW.TTDeveloper
''' <summary>
''' State lives in fields, not in locals: dsOM, ColnEntVar, strUnqID, strOPRTN, strScrMVal, strIGrp
''' and the builder DataSets are overwritten by each entry point, and the private helpers read the
''' values their caller set just before. Overlapping calls on one instance would therefore overwrite
''' each other's state.
''' </summary>
Public Class OM_MiscTrans_CRV_bulk
#Region "Data Members"
    ''' <summary>
    ''' Helper objects are created once per instance and reused by every call. All objTxn calls
    ''' (create, begin, commit, rollback, close) are addressed by the strUnqID key, so every one of
    ''' them must pass the same key the connection was opened with.
    ''' </summary>
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    ''' <summary>
    ''' objBL supplies key-field and record validation; the entry points copy the screen caption and
    ''' schema into it before each use.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_CRV_bulk
    ''' <summary>
    ''' objDAL carries the reads and writes for the transaction itself: insert, modify, approve,
    ''' reject, delete, status checks and the lookups of operation ids, option details and GL heads.
    ''' </summary>
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_CRV_bulk
    ''' <summary>
    ''' objILP receives the ledger XML built by FnBuildHdrDS and FnBuildDelXMl together with the FAS
    ''' records, and also deletes ledger entries when a record is deleted.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' objUnAuth keeps the queue of records waiting for a checker; entries are addressed by a menu
    ''' id plus the strScrMVal key.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    ''' <summary>
    ''' objDrafts stores screen XML saved as drafts; entries are addressed by the HDU_PK_ID value
    ''' carried in TBLCONTROLDEF.
    ''' </summary>
    Dim objDrafts As New DAL_Draft
    Dim objbr As New ClsBRValidation
    Dim objViewReport As New Report
    Dim objReports As New DAL_Report
    'Data Declaration
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" when a method begins a transaction or loads data; the Catch blocks of
    ''' FnSetMiscTran and FnSetDraft roll back only when it holds "Y".
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' Draft or queue key read from TBLCONTROLDEF.HDU_PK_ID; after a successful "GC" insert
    ''' FnSetMiscTran deletes the draft stored under it.
    ''' </summary>
    Dim strKeyID As String
    ''' <summary>
    ''' Connection string from objBConfg.GetCnStr, read again by each entry point before the
    ''' connection is opened.
    ''' </summary>
    Dim strConn As String
    ''' <summary>
    ''' StrErrMsg is the message block that FuncAppendMessage extends step by step and
    ''' FuncSetXMLString embeds in the returned XML; XMLSchema is the screen schema passed to every
    ''' parse.
    ''' </summary>
    Dim StrErrMsg, XMLSchema, strMsgs As String
    ''' <summary>
    ''' Session variables unpacked from the incoming XML; FnRtnEntColValue reads them and
    ''' FnChngEntColValues changes them before the XML is rebuilt, which is how values such as
    ''' evTASKNAME reach the screen.
    ''' </summary>
    Dim ColnEntVar(), ColnEntVar1() As Collection
    ''' <summary>
    ''' strUnqID is user id, menu id and evDateTime concatenated; user "ab", menu "m1" and time "t5"
    ''' give "abm1t5". It names the connection and transaction in objTxn and is passed to every data
    ''' call.
    ''' </summary>
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID, strLogDt, strLogDtTime, strUnqID As String
    ''' <summary>
    ''' strTNameHdr is set to "INT_tMiscTxnHdr" by each entry point before header rows are read.
    ''' strBrId and strOprBrID are read under the keys evBrId and evBrID and feed different calls:
    ''' builders use strBrId, queue and status calls use strOprBrID.
    ''' </summary>
    Dim strTNameHdr, strTNameDet, strBrId, strOprBrID, strDispFld, strCyId As String
    ''' <summary>
    ''' dsOM holds the screen's tables (INT_tMiscTxnHdr, INT_tMiscTxnDet, TBLCONTROL, TBLCONTROLDEF
    ''' and others) as last parsed; FnChkRtnDS replaces it wholesale with a stored copy.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' DsFas holds one TransactionDetails row per grid line for FAS; FnInitDSForFAS recreates it
    ''' before each build.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    ''' <summary>
    ''' strIGrp is the group number shared by the header, detail, ledger and FAS outputs:
    ''' FnBuildMiscTxnHdrDS draws a new one for "NC" and "GC" and otherwise copies the existing
    ''' FASTxnID.
    ''' </summary>
    Dim strTxnId, StrVchId, strIGrp, strBusnsDt As String
    ''' <summary>
    ''' Working DataSets for the builders; FnInitializesDS and FnInitFASDS recreate them, and
    ''' FnBuildHdrDS and FnBuildDelXMl empty their ledger rows again after each line.
    ''' </summary>
    Dim dsOwnHdr, dsOwnDet, dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS found before numbering new lines;
    ''' FnBuildHdrDS starts its own counter from it.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Key of the record in the draft and unauthorized stores, built as IBTNo|FASTxnID|BusnDt; with
    ''' IBTNo "0" and FASTxnID "57" it reads "0|57|" followed by the business date.
    ''' </summary>
    Dim strScrMVal As String = ""
#End Region
#Region "Properties"
    ''' <summary>
    ''' Screen schema handed to every FuncGetXMLString parse and copied into objBL.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Caption copied into objBL and, before each ledger write, into objILP.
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
            Return _ParentScrId
        End Get
        Set(value As String)
            _ParentScrId = value
        End Set
    End Property
    Private _ParentMnuId As String
    ''' <summary>
    ''' Parent menu id; when it is non-empty, FnSetUnAuthorize makes sure an entry is queued under
    ''' it for the same key before queuing this screen's entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property
    Private _ParentXML As String
    ''' <summary>
    ''' Screen XML stored with the parent queue entry when FnSetUnAuthorize has to create one.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property
#End Region
#Region "Fetching Records from BackEnd"
    ''' <summary>
    ''' Loads the screen before editing. Tag "N" prepares a new record, "V", "M", "G", "U" and "H"
    ''' go through FnView, and any other tag leaves StrArr unset. On success the returned XML is
    ''' parsed again so that, for existing records, status values can be added to the session
    ''' variables before the final XML is built.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DS As DataSet
            Dim StrArr(), FetchRecList(), strArrIBT(), strArrGLHd(), IBTNo, strIBTBusnDt As String
            ReDim StrArr(2)
            ReDim FetchRecList(2)
            ReDim strArrIBT(2)
            ReDim strArrGLHd(2)
            DS = New DataSet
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
            ' The connection opened here is the one FnView and its helpers use through strUnqID;
            ' the Finally block closes it on success and on exception.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBTNo is turned into "0" so the tests below and the strScrMVal key see a
            ' fixed value instead of an empty one.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    ' New record: FASTxnID stays "0" until a number is drawn at confirmation, the
                    ' task name "HideKeyFlds" is put into the session, and the header's cash
                    ' amount is mirrored into TBLCONTROL.DrAmt.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    dsOM.Tables("TBLCONTROL").Rows(0)("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")
                    ' Looks up a default line for this menu; when it answers "-1" the first result
                    ' row prefills TxnType, PrdID, GlHeadID, OptnTypeID and AcctID of the first
                    ' detail row, otherwise the screen goes back unchanged with status "0".
                    strArrGLHd = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strArrGLHd(0) = "-1" Then
                        DS = objTTDepr.FnXMLToDS(strArrGLHd(1), "")
                        ' The result table is renamed so its columns are reached as ITEMDET
                        ' whatever name the XML carried.
                        DS.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = DS.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = DS.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = DS.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = DS.Tables("ITEMDET").Rows(0)("OptiontypeId")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = DS.Tables("ITEMDET").Rows(0)("AcctID")
                        StrArr(0) = "-1"
                        StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        StrArr(0) = "0"
                        StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With an IBT number the GL lookup result is replaced: key fields are
                    ' validated and, if they pass, that IBT's lines are loaded into the grid.
                    ' Without one the status becomes "-1" even when the GL lookup found nothing.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        StrArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If StrArr(0) = "-1" Then
                            IBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strIBTBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            strArrIBT = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, IBTNo, strIBTBusnDt)
                            If strArrIBT(0) = "-1" Then
                                DS = objTTDepr.FnXMLToDS(strArrIBT(1), "")
                                DS.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are dropped so the grid XML holds only line
                                ' columns; the header already carries those two values.
                                DS.Tables(0).Columns.Remove("FASTxnID")
                                DS.Tables(0).Columns.Remove("BusnDt")
                                ' The grid travels in TBLCONTROL.TranDet_GrdXml as
                                ' attribute-format XML, the same cell FnSetMiscTran reads the
                                ' lines from on save.
                                dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DS)
                                StrArr(0) = "-1"
                                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                StrArr(0) = "0"
                                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        StrArr(0) = "-1"
                        StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' These tags load an existing record, a draft or a queued copy through FnView,
                ' which picks the source by tag.
                Case "V", "M", "G", "U", "H"
                    StrArr = FnView(XMLStr)
            End Select
            If StrArr(0) = "-1" Then
                ' The helper's XML is parsed back into ColnEntVar and dsOM so that the status
                ' values below are added to what the helper returned rather than to the original
                ' request.
                objXMLMsg.FuncGetXMLString(StrArr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    ' For existing records the stored SendToEdit, LstModBy and LstModDt go into
                    ' evRecModifiedStatus, evModifiedBy and evModifiedDate; when the lookup does
                    ' not answer "-1" those variables keep their earlier values.
                    FetchRecList = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If FetchRecList(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(FetchRecList(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                StrArr(0) = "-1"
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return StrArr
        Catch Ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "LSAS Message"
    ''' <summary>
    ''' Performs the same setup as FnSetToDB. For the confirm tags it returns a value from
    ''' FnFetchASLSRefNo in element 0 and FASTxnID in element 1 instead of a status pair; draft and
    ''' print tags go to FnSetDraft and Fnprint as in FnSetToDB.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrArr(2) As String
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
                    ' Element 0 holds whatever FnFetchASLSRefNo returns for this FASTxnID, branch
                    ' and business date, so callers of this path must not read it as the "-1"/"0"
                    ' status.
                    StrArr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    StrArr(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString

                Case "NF", "GF"
                    StrArr = FnSetDraft(XMLStr)
                Case "P"
                    StrArr = Fnprint(XMLStr, AllowOverride)

            End Select
            Return StrArr
        Catch Ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "Setting Records into Backend"
    ''' <summary>
    ''' Dispatches saves: "NC", "MC", "A", "GC" and "R" go to FnConfirm, "NF" and "GF" to
    ''' FnSetDraft, "P" to Fnprint. The fields set here (strUnqID, strOPRTN, branch ids, business
    ''' date, currency) are what FnConfirm and FnSetMiscTran work with, since they do not read them
    ''' from the session again.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrArr(2) As String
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
                    StrArr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    StrArr = FnSetDraft(XMLStr)
                Case "P"
                    StrArr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return StrArr
        Catch Ex As Exception
            Throw
        Finally
            ' Closes the connection even though FnSetMiscTran and FnSetDraft have already
            ' committed or rolled back their own transactions inside it.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "Deleting Records from BackEnd"
    ''' <summary>
    ''' Deletes a record under one ReadCommitted transaction; only tag "D" does any work, and the
    ''' connection is closed in the outer Finally after the inner Catch has rolled back on an
    ''' exception.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Try
                Dim StrArr(2) As String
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
                ' The whole delete chain runs in this transaction, so the approval check, queue
                ' removal, master delete and ledger delete are committed or undone together.
                objTxn.FuncBeginTransaction(strUnqID, System.Data.IsolationLevel.ReadCommitted)
                objBL.ScrXmlCaption = XMLCaption
                objBL.ScrXmlSchema = XMLSchema

                ' Same IBTNo|FASTxnID|BusnDt key that was used when the record was queued, so
                ' FnDelUnAuthRecs finds the pending entries for this record.
                strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
                strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                strDispFld = ""
                Select Case strOPRTN
                    Case "D"
                        ' Approved record: pending entries, the master record and the ledger
                        ' entries are removed in that order, each step only after the previous
                        ' returned "-1". CInt needs FASTxnID to be numeric for the ledger step.
                        StrArr(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If StrArr(0) = "-1" Then
                            StrArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrArr(0) = "-1" Then
                                StrArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If StrArr(0) = "-1" Then
                                    ' A ledger delete failure copies the callee's message into
                                    ' StrErrMsg and forces status "0", which makes the block below
                                    ' roll back the earlier deletes.
                                    StrArr = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")), "", "Y")
                                    If StrArr(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                        StrArr(1) = StrErrMsg
                                    Else
                                        StrErrMsg = StrArr(1)
                                        StrArr(0) = "0"
                                    End If
                                End If
                            End If
                        Else
                            ' Unapproved record: deletion goes ahead only when
                            ' FnMiscTxnSendToEditChk answers "-1", and then only pending entries
                            ' and the master record are deleted, with no ledger call. Any other
                            ' answer appends V099 and its non-"-1" status causes a rollback.
                            StrArr(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                            If StrArr(0) = "-1" Then
                                StrArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If StrArr(0) = "-1" Then
                                    StrArr = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                    If StrArr(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    Else
                                        StrErrMsg = StrArr(1)
                                        StrArr(0) = "0"
                                    End If
                                End If
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                            End If
                        End If
                        ' Commit only when every step of the chain answered "-1"; any other status
                        ' rolls back, so a delete that stops halfway leaves nothing changed.
                        If StrArr(0) = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If

                End Select
                ' Element 1 is replaced by the screen XML with StrErrMsg, so any message text a
                ' callee left there reaches the caller only where it was copied into StrErrMsg
                ' above.
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return StrArr
            Catch ex As Exception
                objTxn.FuncRollbackTransaction(strUnqID)
                Throw
            End Try
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "UI Events"
    ''' <summary>
    ''' Neither the control nor the event name is inspected: every event parses the XML, runs
    ''' FnSetTaskGrp and returns "-1" with rebuilt XML. No connection is opened.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DS As DataSet
            Dim StrArr(2), strResult(2) As String
            DS = New DataSet
            strResult(0) = "-1"

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            dsOM = Me.FnSetTaskGrp(dsOM)

            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strResult

        Catch Ex As Exception
            Throw
        Finally

        End Try

    End Function
#End Region
#Region "Initialisation of Page"
    ''' <summary>
    ''' Seeds a new screen from the session: detail branch, currency and value date, header business
    ''' date and TBLCONTROL.OprBrID. dsOM is replaced by a fresh DataSet first, and each of those
    ''' tables must arrive with at least one row.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrArr(2) As String
            dsOM = New DataSet()
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            ' The value date defaults to the business date.
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            StrArr(0) = "-1"
            StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrArr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Get ListItems"
    'To get the list item in Xml format
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        ' Returns list items as XML text, not as a status array. The Select Case has empty
        ' branches, so every purpose is passed through unchanged with two empty parameter
        ' collections; no connection is opened here.
        Try
            Dim objNvars1, objNvars2 As New Collection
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
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, objNvars1, objNvars2)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Confirming Record in BackEnd"

    ''' <summary>
    ''' Record validation runs only for "NC", "MC" and "GC"; "A" and "R" skip it because StrArr
    ''' starts as "-1". A validation answer of "0" is returned unchanged, and anything else lets
    ''' FnSetMiscTran run.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrArr(2) As String
            StrArr(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                StrArr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            If StrArr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    StrArr = FnSetMiscTran(XMLStr, AllowOverride)
                End If

            End If
            Return StrArr
        Catch ex As Exception
            Throw
        End Try

    End Function

#Region "Inserting Record in BackEnd"
    ''' <summary>
    ''' Writes the record for the confirm tags. It splits dsOM into a header set and the grid lines,
    ''' stamps approval fields, builds FAS, header, detail and ledger XML, runs the tag's data calls
    ''' under one transaction, queues the record for a checker where needed, then commits or rolls
    ''' back. The untyped Function returns the status array as Object.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            Dim dsTranMst = New DataSet
            Dim dsTranDet = New DataSet
            Dim StrArr(2), strArrRtn(2), StrArr1(2) As String
            Dim strFASRecs As String = ""
            Dim strFasDet As String = ""
            Dim strMiscHd As String
            Dim strMiscDet As String
            Dim strLdgrXML As String
            Dim strDelRowsXML, strDelLdgrXML As String
            Dim StrErr As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Draft key kept in the field so a successful "GC" insert can delete the draft it came
            ' from.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            ' Key built from the incoming FASTxnID; on insert it is rebuilt once the new group
            ' number exists, so the queue entry matches the stored record.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            ' dsTranMst keeps the tables left after these four removals, and the builders read
            ' dsTranMst.Tables(0).Rows(0) as the header, so INT_tMiscTxnHdr has to be the first
            ' table remaining. Tables.Remove throws if any of the four names is not present.
            dsTranMst = dsOM.Copy
            ' Lines are taken from TranDet_GrdXml, not from INT_tMiscTxnDet; each grid row becomes
            ' one detail row, one ledger entry and, when approved, one FAS row.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            Select Case strOPRTN
                Case "NC", "GC"
                    ' FnChkApprv answering "0" stamps the record approved by "Auto" at log time;
                    ' any other answer leaves it unapproved with SendToEdit "Y".
                    StrArr1 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If StrArr1(0) = "0" Then
                        ' Column names are written in upper case here; DataTable column lookups
                        ' ignore case when names are unique, so the builders read these back as
                        ' LstApprvdBy, Approve and so on.
                        FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                        FnAssignToDS(dsTranMst, "APPROVE", "Y")
                        FnAssignToDS(dsTranMst, "REJECT", "N")
                        FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")

                        ' FAS postings are prepared only when the record is approved in this call.
                        ' On the queued path strFASRecs and strFasDet stay "".
                        FnInitDSForFAS()
                        strFASRecs = FnBuildFASRecs(dsTranMst, dsTranDet)

                        FnInitFASDS()
                        strFasDet = FnBuildFASDet(dsTranMst, dsTranDet)
                    Else
                        ' FnAssignToDS writes nothing for an empty value, so these calls only add
                        ' the columns if missing and LSTAPPRVDBY and LSTAPPRVDDT keep whatever the
                        ' header held.
                        FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsTranMst, "APPROVE", "N")
                        FnAssignToDS(dsTranMst, "REJECT", "N")
                        FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

                    End If
                    FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                    FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

                ' Modify: the modifier is stamped and the record is put back to unapproved with
                ' SendToEdit "Y"; no FAS rows are built on this path, so strFASRecs and strFasDet
                ' stay "".
                Case "MC"
                    FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                    FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

                ' Checker approval: approver and time are stamped and FAS rows are built from the
                ' grid. Tag "R" stamps nothing here; FnBuildMiscTxnHdrDS sets its Reject flag.
                Case "A"
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnInitDSForFAS()
                    strFASRecs = FnBuildFASRecs(dsTranMst, dsTranDet)

                    FnInitFASDS()
                    strFasDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End Select
            ' The four builder DataSets are recreated before the builders run, because the
            ' builders add rows at fixed indexes. Order matters: the header builder sets strIGrp,
            ' the detail builder writes transaction ids into dsMiscDet and sets intFinVal, and the
            ' ledger builder reads all of these.
            FnInitializesDS()
            strMiscHd = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            ' Each tag begins its transaction only now, after the builders have run, and sets
            ' strTxnFlg so the Catch block knows a rollback is due.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                objTxn.FuncBeginTransaction(strUnqID, System.Data.IsolationLevel.ReadCommitted) ''Begining Transaction
                strTxnFlg = "Y"
                StrArr = objDAL.FnInsertMiscTran(strUnqID, strMiscHd, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If StrArr(0) = "-1" Then
                    ' After the insert the key and header FASTxnID switch to the new strIGrp, grid
                    ' rows are marked "U" so a later save of the returned screen treats them as
                    ' stored lines, and the grid XML is refreshed with the numbers the detail
                    ' builder wrote back.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = StrArr(1)
                    ' The new group number is placed into the P023 text so the user sees it in the
                    ' returned message.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' strLdgrXML holds the per-row ledger XML from FnBuildHdrDS. The third argument
                    ' carries rows to remove and is empty on insert. strFASRecs and strFasDet stay
                    ' "" unless the record was approved in this call.
                    StrArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecs, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    ' For "GC" the draft stored under strKeyID is deleted inside the same
                    ' transaction; if that answers "0", P027 is appended and the non-"-1" status
                    ' rolls the insert back.
                    If strOPRTN = "GC" And StrArr(0) = "-1" Then
                        StrArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If StrArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            ' On success element 1 takes the accumulated messages, including P023.
                            StrArr(1) = StrErrMsg
                        End If
                    ElseIf StrArr(0) <> "-1" Then
                        StrErrMsg = StrArr(1)
                    End If

                Else
                    StrErrMsg = StrArr(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds row fragments without a root element; they are wrapped in
                ' NewDataSet so they can be parsed, and an empty cell means no lines were removed.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelRowsXML = ""
                    strDelLdgrXML = ""
                Else
                    strDelRowsXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    ' Removed lines produce "WH" ledger entries that go to FnInsertInstLdgrEntry
                    ' alongside the current lines.
                    strDelLdgrXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelRowsXML, ""))
                End If
                objTxn.FuncBeginTransaction(strUnqID, System.Data.IsolationLevel.ReadCommitted) ''Begining Transaction
                strTxnFlg = "Y"
                ' The wrapped deleted rows go to FnModifyMiscTran together with the rebuilt header
                ' and detail XML.
                StrArr = objDAL.FnModifyMiscTran(strUnqID, strMiscHd, strMiscDet, strDelRowsXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If StrArr(0) = "-1" Then
                    StrErrMsg = StrArr(1)
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    StrArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strDelLdgrXML, strFASRecs, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If StrArr(0) <> "-1" Then
                        StrErrMsg = StrArr(1)
                    End If
                Else
                    StrErrMsg = StrArr(1)
                End If
            ElseIf strOPRTN = "R" Then
                ' Reject: the queue entry is rejected first and the stored record is flagged only
                ' when that answers "-1". Otherwise StrArr keeps its unset entries, which do not
                ' equal "-1", so the transaction rolls back.
                objTxn.FuncBeginTransaction(strUnqID, System.Data.IsolationLevel.ReadCommitted) ''Begining Transaction
                strTxnFlg = "Y"
                strArrRtn = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strArrRtn(0) = "-1" Then
                    StrArr = objDAL.FnRejectMiscTran(strUnqID, strMiscHd, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = StrArr(1)
                End If

            ElseIf strOPRTN = "A" Then

                ' Approve: strDelRowsXML and strMsgs start empty so no deleted rows are passed and
                ' no P042 text is carried over.
                strDelRowsXML = ""
                strMsgs = ""
                objTxn.FuncBeginTransaction(strUnqID, System.Data.IsolationLevel.ReadCommitted) ''Begining Transaction
                strTxnFlg = "Y"
                ' FnApprove answer codes: "1" continues with the approval writes; "2" appends P014
                ' and counts as success; "3", "4" and "5" append P007, V040 and P008 and, not
                ' being "-1", roll back. Any other code rolls back with no message.
                StrArr = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                If StrArr(0) = "1" Then
                    StrArr = objDAL.FnApproveMiscTran(strUnqID, strMiscHd, strMiscDet, strDelRowsXML, strMnuID, strOPRTN, strLang, Xmlstr)
                    If StrArr(0) = "-1" Then
                        StrErrMsg = StrArr(1)
                        objILP.ScrXmlCaption = XMLCaption
                        StrArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecs, strFasDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    End If
                    ' After the approval and ledger writes, FnPreAdvancePayement runs with the
                    ' header's preadvpay value; strOPRTN is "A" on this path, so only the status
                    ' decides.
                    If strOPRTN = "A" And StrArr(0) = "-1" Then
                        Dim Preadv As String
                        Preadv = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("preadvpay")
                        StrArr = objDAL.FnPreAdvancePayement(strUnqID, strMiscHd, strMiscDet, strOPRTN, Preadv)
                    End If
                    If StrArr(0) = "-1" Then
                        strMsgs = ""
                        ' A non-"0" element 2 from the pre-advance call becomes the parameter of a
                        ' P042 message appended after the main one.
                        If StrArr(2) <> "0" Then
                            strMsgs = clsXMLMessage.FnAssgnMsgParam(StrArr(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                        End If
                        ' The queue entry is removed last; its answer decides the outcome: "-1"
                        ' gives P003 and a commit, anything else E002 and a rollback.
                        StrArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If StrArr(0) = "-1" Then
                            StrErr = "P003"
                        Else
                            StrErr = "E002"
                        End If
                    Else
                        StrErrMsg = StrArr(1)
                    End If
                ElseIf StrArr(0) = "2" Then
                    StrErr = "P014"
                    StrArr(0) = "-1"
                ElseIf StrArr(0) = "3" Then
                    StrErr = "P007"
                ElseIf StrArr(0) = "4" Then
                    StrErr = "V040"
                ElseIf StrArr(0) = "5" Then
                    StrErr = "P008"
                End If
                ' StrErr starts as Nothing, which VB compares equal to "", so no message is added
                ' when none of the branches set a code.
                If StrErr <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrErr, "PROCESS", objTTDepr.FNReadResource(StrErr, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' After a successful create or modify, FnChkApprv returning "-1" means the record must
            ' wait for a checker. The current dsOM is then queued, and it already carries the new
            ' FASTxnID. A modify is always queued, because it was saved awaiting edit. Any other
            ' answer, including the "0" that auto-approved the record above, counts as success.
            If StrArr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                StrArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrArr(0) = "-1" Or strOPRTN = "MC" Then
                    StrArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If StrArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    StrArr(0) = "-1"
                End If
            End If
            ' Single commit point for every tag; on failure the same screen XML is returned with
            ' status "0" so the user's input and messages come back intact.
            If StrArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strArrRtn(0) = "-1"
                strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strArrRtn(0) = "0"
                strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strArrRtn
        Catch ex As Exception
            ' Rolls back only when a transaction was begun; exceptions from the builders happen
            ' before any begin.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the one-row header XML (NewDataSet/MiscTxnHdr) and sets strIGrp. FnInitMiscHdrDS must
    ''' have run first. InsGrpID and FASTxnID both take strIGrp, while JVNo and TxnID are blank.
    ''' GrdRecStatus is "I" for new records and "U" for modify; "A" and "R" leave it empty, and "R"
    ''' sets only Reject "Y".
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim MiscTxnHdrDR As DataRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            Dim dsTxnParam = New DataSet
            Dim dsTranParam = New DataSet
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(MiscTxnHdrDR)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' "NC" and "GC" draw a fresh number from the "IGRP" sequence of the branch; the
                ' other builders and the insert path read it from strIGrp.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                ' Modify, approve and reject keep the existing number, so the rewritten header,
                ' lines and ledger entries stay under the same FASTxnID.
                dsTxnParam = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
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
            Dim strHdr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strHdr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds one MiscTxnDet row per grid line, numbering new lines and drawing transaction ids,
    ''' and writes those numbers back into the grid rows so the ledger builder and the returned grid
    ''' XML carry them. It also sets intFinVal.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim MiscTxnDetDR As DataRow
            Dim dsTxnParam, dsTranParam, dsDRBRS As New DataSet
            Dim dsParam As DataSet
            Dim iCount, insGrpNo, delCnt As Integer
            Dim strPrdId, strGLHeadID, strTxnType, strOPID As String
            insGrpNo = 0
            ' The highest slot number is taken across grid and deleted rows, so a new line never
            ' reuses a number held by a removed one. Grid 1, 3 and blank with a deleted row 4 give
            ' a maximum of 4, and the blank line gets 5.
            For iCount = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(iCount)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(iCount)("TxnInsGrpSlNo")) > insGrpNo Then
                        insGrpNo = dsTranDet.Tables(0).Rows(iCount)("TxnInsGrpSlNo")
                    End If
                End If
            Next
            delCnt = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsDRBRS = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows"), "")
                For delCnt = 0 To dsDRBRS.Tables(0).Rows.Count - 1
                    If CInt(dsDRBRS.Tables(0).Rows(delCnt)("TxnInsGrpSlNo")) > insGrpNo Then
                        insGrpNo = dsDRBRS.Tables(0).Rows(delCnt)("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' intFinVal keeps the maximum found before numbering, which FnBuildHdrDS uses as its
            ' own starting point.
            intFinVal = insGrpNo

            For iCount = 0 To dsTranDet.Tables(0).Rows.Count - 1
                MiscTxnDetDR = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(MiscTxnDetDR)
                strPrdId = dsTranDet.Tables(0).Rows(iCount)("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(iCount)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(iCount)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(iCount)("OptnTypeID")
                ' Only the first line may use its BOID as operation id; dsParam is still fetched
                ' with "MISCTRANCR" so the product type can be read from its second table. Other
                ' lines, and a first line without BOID, take OprtnId from MISCTRANCR for "Credit"
                ' and MISCTRANDR otherwise.
                If iCount = 0 Then

                    If Trim(dsTranDet.Tables(0).Rows(iCount)("BOID")) <> "" Then
                        strOPID = dsTranDet.Tables(0).Rows(iCount)("BOID")
                        dsParam = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    Else
                        If dsTranDet.Tables(0).Rows(iCount)("TxnType") = "Credit" Then
                            dsParam = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                            strOPID = dsParam.Tables(0).Rows(0)("OprtnId")
                        Else
                            dsParam = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                            strOPID = dsParam.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                Else

                    If dsTranDet.Tables(0).Rows(iCount)("TxnType") = "Credit" Then
                        dsParam = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOPID = dsParam.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsParam = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOPID = dsParam.Tables(0).Rows(0)("OprtnId")
                    End If
                End If
                Dim strPRDTy As String
                ' The product type names the transaction-number sequence below: a type "P1" draws
                ' from "P1TXN".
                strPRDTy = dsParam.Tables(1).Rows(0)("PrdType")
                ' Option details for the product, GL head, D/C side, operation and option type;
                ' the first row supplies OptnType and OptnId.
                dsTranParam = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOPID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(iCount)
                    ' A blank slot number gets the next number, written to the output row and back
                    ' into the grid row so FnBuildHdrDS and the returned grid see it.
                    If Trim(dsTranDet.Tables(0).Rows(iCount)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = insGrpNo + 1
                        dsTranDet.Tables(0).Rows(iCount)("TxnInsGrpSlNo") = insGrpNo + 1
                        insGrpNo = insGrpNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(iCount)("TxnInsGrpSlNo")
                    End If
                    ' A blank TxnIDHdr gets a new id from the product-type sequence, stored back
                    ' in the grid so a later modify sends the same id.
                    If Trim(dsTranDet.Tables(0).Rows(iCount)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(iCount)("TxnIDHdr") = FnSetAutoNum(strPRDTy & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(iCount)("TxnIDHdr")

                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(iCount)("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(iCount)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(iCount)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(iCount)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(iCount)("GlHeadID")
                    ' Any TxnType other than "Credit" gets the debit operation type, while the D/C
                    ' flag and amount treat anything other than "Debit" as credit and take CrAmt.
                    If dsTranDet.Tables(0).Rows(iCount)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"

                    Else
                        .Item("OprType") = "MISCTRANDR"

                    End If
                    .Item("OprID") = strOPID
                    .Item("OptnType") = dsTranParam.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(iCount)("OptnTypeID")
                    .Item("OptnID") = dsTranParam.Tables(0).Rows(0)("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(iCount)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(iCount)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(iCount)("DrAmt"), dsTranDet.Tables(0).Rows(iCount)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(iCount)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(iCount)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(iCount)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("EMICHG") = dsTranDet.Tables(0).Rows(iCount)("CBOEMI")
                    ' "NC" lines are marked "NI"; other tags keep the grid's status, which
                    ' FnBuildHdrDS maps to "I" or "U".
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(iCount)("GrdRecStatus")
                    End If

                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            ' The table is renamed "MiscTxndet" before serialization, so that is the element name
            ' in the XML sent to the DAL.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            Dim Mischdet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return Mischdet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the ledger XML: one &lt;Ledger&gt;&lt;NewDataSet&gt; block per grid line holding a
    ''' HeaderLdgr row and a DetailLdgr row, blocks concatenated, so two lines give two blocks. Each
    ''' line reuses row 0 of dsOwnHdr and dsOwnDet and removes it afterwards, leaving both tables
    ''' empty on return.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim OwnHdrDR, OwnDetDR As DataRow
            Dim dsHdrLdgrParam = New DataSet
            Dim dsTranParam, dsBRS As New DataSet
            Dim dsDtlLdgr As New DataSet
            Dim dsParam As DataSet
            Dim iCount, iCount1, intSlNo As Integer
            Dim strCashPrdTy, strPrdId, strGLHeadID, strTxnType As String
            Dim strOprID, strXML As String
            iCount = 0
            dsParam = New DataSet
            dsTranParam = New DataSet
            dsBRS = New DataSet
            dsDtlLdgr = New DataSet
            intSlNo = intFinVal
            ' BRDID is added on every call, and Columns.Add throws on a duplicate name, so
            ' FnInitOwnDetlDS must run before each call; FnBuildDelXMl later uses the same table
            ' with this column.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            For iCount1 = 0 To dsTranDet.Tables(0).Rows.Count - 1
                OwnHdrDR = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(OwnHdrDR)
                ' Both credit and debit operation ids are looked up for the line's product, plus
                ' the ids by operation type alone for the contra field; the product type from the
                ' credit lookup becomes the ledger type.
                dsParam = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(iCount1)("PrdID"))
                dsBRS = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(iCount1)("PrdID"))
                dsHdrLdgrParam = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDtlLdgr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strCashPrdTy = dsParam.Tables(1).Rows(0)("PrdType")
                ' iCount stays 0: the row just added is the only one, because the previous pass
                ' removed its row.
                With dsOwnHdr.Tables(0).Rows(iCount)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(iCount1)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(iCount1)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(iCount1)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID comes from dsMiscDet at the same index, so FnBuildMiscTxnDetDS must
                    ' already have run and assigned new ids there.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(iCount1)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(iCount1)("TTNDAcctlsas")
                    ' OprID is the line's BOID when given, otherwise the credit or debit operation
                    ' id looked up for the product.
                    If dsTranDet.Tables(0).Rows(iCount1)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(iCount1)("BOID")) = "" Then
                            .Item("OprID") = dsParam.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(iCount1)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(iCount1)("BOID")) = "" Then
                            .Item("OprID") = dsBRS.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(iCount1)("BOID")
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
                        ' On modify, lines marked "MI" or "NI" are new ("I") and the rest are
                        ' updates ("U"); in both cases the created fields take the modifier's
                        ' values.
                        If dsTranDet.Tables(0).Rows(iCount1)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(iCount1)("GrdRecStatus") = "NI" Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(iCount1)("TxnCyID")
                    ' HdrUnqID is the 1-based position of the line, written on both the header and
                    ' detail row so each pair matches within its block.
                    .Item("HdrUnqID") = iCount1 + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strCashPrdTy
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With

                dsOwnHdr.DataSetName = "NewDataSet"
                ' GetTagValue returns the content of the NewDataSet element, so the header row and
                ' the detail row can be placed under one NewDataSet wrapper.
                strXML = strXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                OwnDetDR = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(OwnDetDR)
                strPrdId = dsTranDet.Tables(0).Rows(iCount1)("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(iCount1)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(iCount1)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(iCount1)("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(iCount)("OprID")
                dsTranParam = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(iCount)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTranParam.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(iCount1)("OptnTypeID")
                    .Item("OptnName") = dsTranParam.Tables(0).Rows(0)("OptnName")
                    ' OptnID here is the line's GL head id, while OptnType and OptnName come from
                    ' the option lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(iCount1)("GLHeadID")
                    .Item("SetlmntID") = dsTranParam.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsTranParam.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(iCount1)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(iCount1)("DrAmt"), dsTranDet.Tables(0).Rows(iCount1)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(iCount1)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(iCount1)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(iCount1)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' A BRDID number is drawn only when the ledger type is "BRS" and the line is
                    ' new ("MI" or "NI").
                    If strCashPrdTy = "BRS" Then
                        If dsTranDet.Tables(0).Rows(iCount1)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(iCount1)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strCashPrdTy, strBrId)
                        End If
                    End If
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If iCount1 <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDtlLdgr.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsHdrLdgrParam.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDtlLdgr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsHdrLdgrParam.Tables(0).Rows(0)("OprtnId")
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(iCount1)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(iCount1)("Narration")
                    .Item("HdrUnqID") = iCount1 + 1
                    ' The slot number is normally the grid value written back by
                    ' FnBuildMiscTxnDetDS; the counter from intFinVal is used only when the cell
                    ' holds exactly one space.
                    If dsTranDet.Tables(0).Rows(iCount1)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intSlNo + 1
                        intSlNo = intSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(iCount1)("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strCashPrdTy
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strXML = strXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strXML = strXML & "</NewDataSet></Ledger>"
                ' Rows are removed so the next line's rows are again at index 0 and each block
                ' holds exactly one line.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next iCount1
            Return strXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds ledger blocks in the same format for lines removed on modify, marked "WH". TxnID
    ''' comes from TxnIDHdr, FASTxnID from the header, OptnID from the option lookup; ValueDt and
    ''' HdrUnqID are blank and no TxnType is written. It relies on dsOwnHdr and dsOwnDet having been
    ''' emptied by FnBuildHdrDS.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim OwnHdrDR, OwnDetDR As DataRow
            Dim dsHdrLdgrParam = New DataSet
            Dim dsTranParam, dsON, dsBRS As New DataSet
            Dim dsDtlLdgr As New DataSet
            Dim dsParam As DataSet
            Dim iCount, iCount1 As Integer
            Dim strCashPrdTy, strPrdId, strGLHeadID, strTxnType As String
            Dim strOprID, strXML As String
            iCount = 0
            dsParam = New DataSet
            dsTranParam = New DataSet
            For iCount1 = 0 To dsTranDet.Tables(0).Rows.Count - 1
                OwnHdrDR = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(OwnHdrDR)
                dsParam = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(iCount1)("PrdID"))
                dsBRS = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(iCount1)("PrdID"))
                dsHdrLdgrParam = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDtlLdgr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strCashPrdTy = dsParam.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(iCount)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(iCount1)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(iCount1)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(iCount1)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(iCount1)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(iCount1)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(iCount1)("BOID")) = "" Then
                            .Item("OprID") = dsParam.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(iCount1)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(iCount1)("BOID")) = "" Then
                            .Item("OprID") = dsBRS.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(iCount1)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(iCount1)("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strCashPrdTy
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With

                dsOwnHdr.DataSetName = "NewDataSet"
                strXML = strXML & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                OwnDetDR = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(OwnDetDR)
                strPrdId = dsTranDet.Tables(0).Rows(iCount1)("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(iCount1)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(iCount1)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(iCount1)("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(iCount)("OprID")
                dsTranParam = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(iCount)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTranParam.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(iCount1)("OptnTypeID")
                    .Item("OptnName") = dsTranParam.Tables(0).Rows(0)("OptnName")
                    .Item("OptnID") = dsTranParam.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsTranParam.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsTranParam.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(iCount1)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(iCount1)("DrAmt"), dsTranDet.Tables(0).Rows(iCount1)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(iCount1)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If iCount1 <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDtlLdgr.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsHdrLdgrParam.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDtlLdgr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsHdrLdgrParam.Tables(0).Rows(0)("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(iCount1)("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(iCount1)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strCashPrdTy
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strXML = strXML & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strXML = strXML & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next iCount1
            Return strXML
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
#End Region
#Region "Approving Record in BackEnd"
    ''' <summary>
    ''' Returns a DataSet with the same schema as dsTranDet, holding only the rows whose TxnType
    ''' equals strFilterTyp. The schema is copied by writing it as XML and reading it into the new
    ''' DataSet.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dsFlteredDS As New DataSet
        Dim dsTempDS As New DataSet
        Dim dtTempDT As New DataTable
        Dim drDR As DataRow = dtTempDT.NewRow()
        Dim drRows() As Object
        Dim row As Integer
        Dim drNewDR() As Object
        dsTempDS = dsTranDet.Copy
        Dim sXmlSchema As String
        Dim oTextReader As Object
        sXmlSchema = dsTempDS.GetXmlSchema.ToString()
        oTextReader = New System.IO.StringReader(sXmlSchema)
        dsFlteredDS.ReadXmlSchema(oTextReader)
        If dsTempDS.Tables(0).DefaultView.Count <> 0 Then
            dtTempDT = dsTempDS.Tables(0).Copy
        End If
        ' strFilterTyp is placed between single quotes in the filter expression, so it must not
        ' contain a quote; "Debit" selects the debit lines.
        drRows = dsTempDS.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For row = 0 To drRows.Length - 1
            drNewDR = drRows(row).ItemArray
            ' LoadDataRow with False adds each copied row in the Added state, without accepting
            ' changes.
            dsFlteredDS.Tables(0).LoadDataRow(drNewDR, False)
        Next
        Return dsFlteredDS
    End Function
    ''' <summary>
    ''' Recreates the four DataSets the header, detail and ledger builders fill; FnSetMiscTran calls
    ''' it once before those builders.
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
    ''' Every HeaderLdgr column is a String, and the column order here is the order the values
    ''' appear in the serialized ledger XML.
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
                ' TokenNo is the only Int32 column; the builders write 0 into it.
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
    ''' One-row header table that FnBuildMiscTxnHdrDS fills at row 0; all columns are Strings.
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
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Detail table that FnBuildMiscTxnDetDS fills one row per grid line; all columns are Strings.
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
                .Add("EMICHG", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' One-row FAS summary table; it must be recreated before FnBuildFASDet, which writes into row
    ''' 0.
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
    ''' Writes one FASDet row with branch, header business date, user, log date and the header's
    ''' FASTxnID, and returns it as attribute-format XML for FnInsertInstLdgrEntry.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim DR As DataRow = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(DR)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With
            Dim strTranDet As String
            strTranDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strTranDet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "View the Record based on the Operation Selected"
    ''' <summary>
    ''' Routes load tags: "V" and "M" validate key fields and then read the stored record through
    ''' FnFetchDetls; "G", "U" and "H" load by HDU_PK_ID through FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim StrArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    ' Key fields are checked before anything is read, and a failed check is
                    ' returned unchanged to the caller.
                    StrArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If StrArr(0) = "-1" Then
                        StrArr = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    StrArr = FnFetchHDU(XMLStr)
            End Select
            Return StrArr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Produces a voucher report for the header's FASTxnID and puts its URL into TBLCONTROLDEF.URL.
    ''' It reads session values again but not strUnqID, so it needs the key set by the entry point
    ''' that called it.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim StrArr(2), StrArr1(3), VchId As String
        Dim DSMemo, dsLeaf, dsResult As New DataSet
        Dim strSeqArr(2) As String
        Dim ReportUrl As String = ""
        Dim DSParam As DataSet
        Dim strArrParam(), strArrField(), strParamSec As String
        Dim strArrTbl(), strArrDet(2), strLanguage As String
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' strLang is overwritten from evUsrBrwLang; as a field, the new language stays in
            ' effect for later calls on the same instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strBrnchID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' Opens under the strUnqID the calling entry point built.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strReportName As String
            strReportName = "VchrLst"

            Dim strScrXML As String
            strScrXML = objTTDepr.FnDSToXML(dsOM)
            Dim dsRPT = New DataSet
            ' The second column of TBLCONTROL holds an XML table for the report; it needs at least
            ' two rows, since rows 0 and 1 both receive the voucher date, type "JVP" and FASTxnID
            ' as FromNo.
            dsRPT = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(1), "")
            dsRPT.Tables(0).TableName = "TBLCONTROL"
            dsRPT.Tables(0).Columns.Add("VchrDt")
            dsRPT.Tables(0).Columns.Add("VchrType")
            dsRPT.Tables(0).Columns.Add("FromDate")
            dsRPT.Tables(0).Columns.Add("OptionType")
            dsRPT.Tables(0).Columns.Add("ToDate")
            dsRPT.Tables(0).Columns.Add("FromNo")
            dsRPT.Tables(0).Columns.Add("ToNo")
            dsRPT.Tables(0).Rows(0)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsRPT.Tables(0).Rows(0)("VchrType") = "JVP"
            dsRPT.Tables(0).Rows(0)("FromDate") = ""
            dsRPT.Tables(0).Rows(0)("OptionType") = "ALL"
            dsRPT.Tables(0).Rows(0)("ToDate") = ""
            dsRPT.Tables(0).Rows(0)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsRPT.Tables(0).Rows(0)("ToNo") = ""
            dsRPT.Tables(0).Rows(1)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsRPT.Tables(0).Rows(1)("VchrType") = "JVP"
            dsRPT.Tables(0).Rows(1)("FromDate") = ""
            dsRPT.Tables(0).Rows(1)("OptionType") = "ALL"
            dsRPT.Tables(0).Rows(1)("ToDate") = ""
            dsRPT.Tables(0).Rows(1)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsRPT.Tables(0).Rows(1)("ToNo") = ""
            ' Business rules are checked unless AllowOverride is set; a "0" answer returns the
            ' validation result unchanged and no report is built.
            If AllowOverride <> "True" Then
                StrArr = objbr.FnBrValidation(strMnuID, strScrXML, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                StrArr(0) = "-1"
            End If
            If StrArr(0) = 0 Then
            Else
                StrArr(0) = "-1"
                ' Each ordered parameter row becomes "Name=value": section D reads dsRPT through
                ' FnGetFldValues, H a session variable, X strLanguage, V the fixed ParamValue;
                ' other sections leave the bare name. A D parameter on field FromNo with FASTxnID
                ' 57 gives "Name=57".
                StrArr = objReports.FnGetParamByOrder(strUnqID, strReportName)
                If StrArr(0) = "-1" Then
                    DSParam = objTTDepr.FnXMLToDS(StrArr(1), "")
                    ReDim strArrParam(DSParam.Tables(0).Rows.Count - 1)
                    ReDim strArrField(DSParam.Tables(0).Rows.Count - 1)
                    ReDim strArrTbl(DSParam.Tables(0).Rows.Count - 1)
                    For row As Integer = 0 To DSParam.Tables(0).Rows.Count - 1
                        strArrParam(row) = DSParam.Tables(0).Rows(row)("ParameterName")
                        strArrTbl(row) = DSParam.Tables(0).Rows(row)("ParamTblName")
                        strArrField(row) = DSParam.Tables(0).Rows(row)("ParameterField")
                        strParamSec = DSParam.Tables(0).Rows(row)("ParamSection")
                        If strParamSec = "D" Then
                            strArrParam(row) = strArrParam(row) & "=" & FnGetFldValues(dsRPT, strArrTbl(row), strArrField(row))
                        ElseIf strParamSec = "H" Then
                            strArrParam(row) = strArrParam(row) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strArrField(row))
                        ElseIf strParamSec = "X" Then
                            strArrParam(row) = strArrParam(row) & "=" & strLanguage
                        ElseIf strParamSec = "V" Then
                            strArrParam(row) = strArrParam(row) + "=" + DSParam.Tables(0).Rows(row)("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report viewer runs; the Finally block
                    ' closes it again under the same key.
                    objTxn.FuncCloseConnection(strUnqID)
                    ReportUrl = objViewReport.ViewReport(strUnqID, strReportName, strUsrID, strArrParam, Nothing, Nothing)
                    StrArr(0) = "-1"
                    ' The URL is returned in TBLCONTROLDEF.URL for the screen to open, together
                    ' with a P010 message naming the voucher number.
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = ReportUrl
                    VchId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & VchId, "")
                    StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    StrArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return StrArr
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns the named field from row 0 of the first table called TableName. If no table has that
    ''' name, the loop ends without a Return and the function yields Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim strFldVal As Object
        Try
            Dim Cnt As Integer
            For Cnt = 0 To Ds.Tables.Count - 1
                If Ds.Tables(Cnt).TableName = TableName Then
                    strFldVal = Ds.Tables(Cnt).Rows(0).Item(FieldName)
                    ' A blank value (after Trim) is sent as the literal text "Null".
                    If Len(Trim(strFldVal)) = 0 Then strFldVal = "Null"
                    Return strFldVal
                End If
            Next
        Catch Ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a stored record for "V" or "M". "V" fills the grid from the stored lines and adds
    ''' record status; "M" replaces the screen with the pending copy from the unauthorized store
    ''' through FnChkRtnDS. Results map to "-1" on success or "0" with a P009, P019, V017 or callee
    ''' message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim strArr(2), StrArrchk(2) As String
            Dim IBTNo, strFASTxnId, strBusnDt, strSubXML As String
            Dim DS As DataSet
            DS = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            IBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
            strFASTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            ' Reads by FASTxnID and business date of the header; IBTNo is only used to build the
            ' queue key below.
            StrArrchk = objDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnId, strSubXML, strBusnDt, "0")
            If StrArrchk(0) = "-1" Then
                ' "V": stored lines go into the grid without FASTxnID and BusnDt, and record
                ' status is put into the session with the flags "Y" and "N".
                If strOPRTN = "V" Then
                    DS = objTTDepr.FnXMLToDS(StrArrchk(1), "")
                    DS.Tables(0).TableName = "ITEMDET"
                    DS.Tables(0).Columns.Remove("FASTxnID")
                    DS.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DS)
                    strScrMVal = IBTNo & "|" & strFASTxnId & "|" & strBusnDt
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    StrArrchk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And StrArrchk(0) = "-1" Then
                    ' "M": the last queued copy, not the stored record, becomes the screen, so the
                    ' user continues from the pending version.
                    strScrMVal = IBTNo & "|" & strFASTxnId & "|" & strBusnDt
                    StrArrchk = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If StrArrchk(0) = "-1" Then
                        StrArrchk = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrchk(1), ""), XMLstr, "")
                    End If
                Else
                    StrArrchk(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    StrArrchk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    StrArrchk(2) = "0"
                End If
            ElseIf strOPRTN = "M" And StrArrchk(0) = "0" Then
                ' "M" still tries the unauthorized store when the stored lookup answers "0".
                strScrMVal = IBTNo & "|" & strFASTxnId & "|" & strBusnDt
                StrArrchk = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If StrArrchk(0) = "-1" Then
                    StrArrchk = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrchk(1), ""), XMLstr, "")
                End If
            End If
            ' Status "6" from a callee appends P009; a failure with element 2 "0" passes the
            ' callee's XML back; any other failure appends P019 for "V" or V017 otherwise.
            If StrArrchk(0) = "-1" Then
                strArr(0) = "-1"
                strArr(1) = StrArrchk(1)
            ElseIf (StrArrchk(0) = "6") Then
                strArr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf StrArrchk(2) = "0" Then
                strArr(0) = "0"
                strArr(1) = StrArrchk(1)
            Else
                strArr(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strArr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the screen by HDU_PK_ID: "G" from the draft store, "U" from the unauthorized store,
    ''' each through FnChkRtnDS. An empty key or a failed load returns status "0" with an error
    ''' message chosen by tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim StrArr1(2), StrArrchk(2) As String
            Dim DSHdr, DSTBLCONTROL, DSTBLCONTROLDEF, DS_FAS_tDayTrans As DataTable
            Dim DS, dsHdrel, dsDef, dsHdu As DataSet
            DS = New DataSet
            dsHdrel = New DataSet
            DSHdr = New DataTable(strTNameHdr)
            DSTBLCONTROL = New DataTable("TBLCONTROL")
            DSTBLCONTROLDEF = New DataTable("TBLCONTROLDEF")
            DS_FAS_tDayTrans = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            ' With no key there is nothing to load, so the original XML goes back with status "0".
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    StrArr1 = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If StrArr1(0) = "-1" Then
                        StrArr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArr1(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    StrArr1 = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If StrArr1(0) = "-1" Then
                        StrArr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArr1(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If

            Else
                StrArr1(0) = "0"
                StrArr1(1) = XMLstr
            End If
            ' "H" makes no call, so StrArr1(0) stays unset and Err013 is appended; "G" failures
            ' get Err012 and "U" failures Err011.
            If StrArr1(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                StrArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return StrArr1
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "UnApproved Transactions"
    ''' <summary>
    ''' Queues screen XML for a checker under strMnuID and strScrMVal. Each insert answer other than
    ''' "-1" is reported as "0". FuncInitComp is called on objUnAuth before any queue call.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim StrArr(2), StrArrRtn(2) As String
            objUnAuth.FuncInitComp()
            ' "MC": an entry already queued under this menu and key is updated in place with ModBy
            ' and ModDt (the caller passes user and log time); only when none exists is a new one
            ' inserted.
            If Oprtn = "MC" Then
                StrArrRtn = objUnAuth.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                If StrArrRtn(0) = "0" Then
                    ' Parent first: when ParentMnuId is set and no parent entry exists for the
                    ' key, one is inserted with ParentXML, then this screen's entry. A failed
                    ' parent insert skips the child and returns "0".
                    If (_ParentMnuId <> "") Then
                        StrArrRtn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If StrArrRtn(0) = "0" Then
                            StrArrRtn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If StrArrRtn(0) = "-1" Then
                                StrArrRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If StrArrRtn(0) <> "-1" Then
                                    StrArrRtn(0) = "0"
                                End If
                            Else
                                StrArrRtn(0) = "0"
                            End If
                        Else
                            StrArrRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If StrArrRtn(0) <> "-1" Then
                                StrArrRtn(0) = "0"
                            End If
                        End If
                    Else
                        StrArrRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If StrArrRtn(0) <> "-1" Then
                            StrArrRtn(0) = "0"
                        End If
                    End If
                Else
                    ' The update answer is returned as FnUpdateUnAuth gives it, without the "0"
                    ' mapping applied to inserts.
                    StrArrRtn = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            ElseIf (_ParentMnuId <> "") Then
                ' Other tags follow the same parent-first order, without looking for an existing
                ' entry of their own.
                StrArrRtn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                If StrArrRtn(0) = "0" Then
                    StrArrRtn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                    If StrArrRtn(0) = "-1" Then
                        StrArrRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If StrArrRtn(0) <> "-1" Then
                            StrArrRtn(0) = "0"
                        End If
                    Else
                        StrArrRtn(0) = "0"
                    End If
                Else
                    StrArrRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                    If StrArrRtn(0) <> "-1" Then
                        StrArrRtn(0) = "0"
                    End If
                End If
            Else
                StrArrRtn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                If StrArrRtn(0) <> "-1" Then
                    StrArrRtn(0) = "0"
                End If
            End If
            Return StrArrRtn
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the current screen as a draft in its own transaction: inserted when HDU_PK_ID is
    ''' empty, otherwise updated under that key. Success commits and appends P005; failure rolls
    ''' back and appends P026.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim StrArr(2), strXML, DrafKeyID As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strXML = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, System.Data.IsolationLevel.ReadCommitted) ''Begining Transaction
            strTxnFlg = "Y"
            ' A non-empty HDU_PK_ID means the screen was loaded from a draft, so saving again
            ' overwrites that draft instead of creating another.
            DrafKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If DrafKeyID = "" Then
                    StrArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXML, strUsrID, strLogDtTime)
                Else
                    StrArr = .FnUpdateDraft(strUnqID, DrafKeyID, strDispFld, strXML, strUsrID, strLogDtTime)
                End If
            End With
            If StrArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' Closes the connection itself; the calling entry point's Finally closes it again
            ' under the same key.
            objTxn.FuncCloseConnection(strUnqID)
            Return StrArr
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Replaces dsOM with screen data stored in a draft or queue row. DS must hold the stored XML
    ''' in the first cell of its first table. When DS has no rows, the result array stays unset,
    ''' which callers treat as not found.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim DS1 As New DataSet
            ' This local strKeyID hides the field of the same name, so the field set by FnFetchHDU
            ' is not changed here.
            Dim strKeyID As String
            Dim strArrRtn(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 AndAlso DS.Tables(0).Rows.Count > 0 Then
                ' The first cell holds the stored screen XML, which is parsed into a new DataSet.
                Dim strXML As String = DS.Tables(0).Rows(0)(0)
                DS = New DataSet
                DS = objTTDepr.FnXMLToDS(strXML, "")
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        dsOM = New DataSet
                        dsOM = DS.Copy
                        ' The current request's HDU_PK_ID is written into the loaded copy so the
                        ' key points at the entry just read, not at the value saved inside it.
                        dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                        strArrRtn(0) = "-1"
                        If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                            ' For "U", strScrMVal is rebuilt from the loaded data because
                            ' FnFetchHDU did not set it; status values are then written into the
                            ' session with flags "N" and "N".
                            If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                        End If
                        strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        strArrRtn(0) = "0"
                        strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Else
                    strArrRtn(0) = "0"
                    strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strArrRtn
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Insert Record Existing functions"
#Region "Insert Record Existing Functions"
    ''' <summary>
    ''' Recreates the TransactionDetails table that FnBuildFASRecs fills; it must run before each
    ''' build, because rows are written at their loop index.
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
    ''' Builds one FAS row per grid line with voucher type "CRV", blank voucher number, availability
    ''' date from strBusnsDt, currency from strCyId and InitFrom "FAS"; both DrAmt and CrAmt are
    ''' copied as given. A "Debit" line gets "D" and any other TxnType "C".
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim DR As DataRow
            Dim iCount As Integer
            Dim strTranDet As String
            For iCount = 0 To dsTranDet.Tables(0).Rows.Count - 1
                DR = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(DR)
                With DsFas.Tables(0).Rows(iCount)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "CRV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(iCount)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(iCount)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(iCount)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(iCount)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(iCount)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(iCount)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(iCount)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(iCount)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(iCount)("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                End With
            Next
            strTranDet = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strTranDet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the next value of a sequence for a purpose and branch without storing it; when the
    ''' sequence returns no rows, the function yields Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsTxnParam, dsTranParam As New DataSet
            Dim strPrtlTxnId As String
            With objSeqGen
                dsTxnParam = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsTxnParam.Tables.Count > 0 AndAlso dsTxnParam.Tables(0).Rows.Count > 0 Then
                    strPrtlTxnId = dsTxnParam.Tables(0).Rows(0)("Value")
                    Return strPrtlTxnId
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Stores strCurVal as the sequence's next value. If the answer's Changed is not "0", the
    ''' stored Value is returned, otherwise strCurVal.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsTxnParam, dsTranParam As New DataSet
            Dim strPrtlTxnId As String
            With objSeqGen
                dsTranParam = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsTranParam.Tables(0).Rows(0)("Changed") <> "0" Then
                    strPrtlTxnId = dsTranParam.Tables(0).Rows(0)("Value")
                Else
                    strPrtlTxnId = strCurVal
                End If
                Return strPrtlTxnId
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Draws a number and confirms it in two steps. GetNextValue giving "105", followed by
    ''' SetNextValue answering Changed "1" with Value "106", returns "106"; Changed of any other
    ''' value returns "105". When GetNextValue returns no rows, the function yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strCurVal As String
            Dim dsTxnParam, dsTranParam As New DataSet
            With objSeqGen
                dsTxnParam = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsTxnParam.Tables.Count > 0 AndAlso dsTxnParam.Tables(0).Rows.Count > 0 Then
                    strCurVal = dsTxnParam.Tables(0).Rows(0)("Value")
                    dsTranParam = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBrID), "")
                    ' Only Changed exactly "1" takes the returned Value here, while FnSetID takes
                    ' it for anything other than "0".
                    If dsTranParam.Tables(0).Rows(0)("Changed") = "1" Then
                        Return dsTranParam.Tables(0).Rows(0)("Value")
                    Else
                        Return strCurVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a String column when missing and writes ItmVal into every row of the first
    ''' table. An empty ItmVal only makes sure the column exists, leaving existing cells (or DBNull
    ''' in a new column) as they were.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            If DSet.Tables(0).Columns.Contains(ItmName) = False Then DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row HeaderDetail table with menu id, branch, group number, business date, a
    ''' fixed source text, log date and user, and returns it through FnDSToXML.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            dsApproval = New DataSet
            Dim dsColumns As DataColumnCollection
            Dim dsRow As DataRow
            Dim strXML As String
            Dim strResult(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dsColumns = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dsColumns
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
            dsRow = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(dsRow)
            ' The DataSetName set above is replaced here, so the XML root is NewDataSet.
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
            strXML = objTTDepr.FnDSToXML(dsApproval)
            Return strXML
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#End Region
#Region "Initialisation of page with task group"
    ''' <summary>
    ''' Puts the task name "HideKeyFlds" into the session for tags "N" and "NC"; strFilterTyp is
    ''' never assigned, and concatenating a Nothing string adds nothing. The DataSet comes back
    ''' unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Try
            Dim strFilterTyp As String
            ' This local hides the field strTNameDet.
            Dim strTNameDet As String = "INT_tMiscTxnDet"

            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strFilterTyp & "HideKeyFlds")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
End Class
