' Runs a miscellaneous-transaction screen on the server side. Each public entry point takes the
' screen state as an XML string, parses it into the shared dataset dsOM and the entity collection
' ColnEntVar, copies session values into class fields, and opens a connection keyed by strUnqID
' that its Finally block closes. It then routes on the operation tag to fetch, save, draft,
' delete, print or UI-event work, and returns a string array: slot 0 holds a status and slot 1 the
' re-serialised XML with any appended messages. Saving builds XML payloads from the grid lines
' (header and detail rows, per-line ledger fragments and, when the record is approved at once, FAS
' rows) and writes them in one transaction on the same key, committing only when slot 0 is "-1".
' The private builders share class-level DataSets and fields, so they must run in the order
' FnSetMiscTran calls them, and calls on one instance must not overlap.
Imports System.Data
Imports System.Resources
Imports BL_FAS = WELNONO.FAS.BL
Imports DAL_FAS = WELNONO.FAS.DAL
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTEmailer
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft


Public Class OM_MiscTrans_CRVSO
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' Business-layer object that runs the key-field and record validations. Its caption and schema
    ''' are copied from this class before each validation.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_CRVSO
    ''' <summary>
    ''' Data-access object for this screen: selects, inserts, updates, approvals, rejections and
    ''' deletions of the transaction, plus the operation and business-operation lookups the payload
    ''' builders use.
    ''' </summary>
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_CRVSO
    ''' <summary>
    ''' Posts and deletes the per-line ledger entries. FnSetMiscTran sends it the XML built by
    ''' FnBuildHdrDS and FnBuildDelXMl, and FnDeleteFrmDB removes entries by FASTxnID.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Holds connections and transactions keyed by the strUnqID string. Every Begin/Commit/Rollback
    ''' in this class passes that key, so each entry point must set strUnqID before calling it.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' Manages the queue of records awaiting authorisation: approval checks,
    ''' insert/update/fetch/delete of queued entries, approve and reject. Entries are keyed by menu
    ''' ID plus strScrMVal.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized
    ''' <summary>
    ''' Helper used throughout for DataSet/XML conversion (FnXMLToDS, FnDSToXML, FnXMLInAttrFrmt)
    ''' and for reading localised message text by code.
    ''' </summary>
    Dim objTTDepr As New StrManip
    ''' <summary>
    ''' Stores and retrieves drafts by HDU_PK_ID. FnSetDraft inserts or updates a draft, and a GC
    ''' save deletes the draft it was made from.
    ''' </summary>
    Dim objDrafts As New DAL_Draft
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    ''' <summary>
    ''' Produces the report URL that Fnprint stores back into TBLCONTROLDEF.
    ''' </summary>
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report

    ''' <summary>
    ''' Working dataset parsed from the incoming XML and serialised back into each reply. Tables
    ''' used here are TBLCONTROL, TBLCONTROLDEF, INT_tMiscTxnHdr, INT_tMiscTxnDet and TBLOMTASK.
    ''' Every method that calls FuncGetXMLString overwrites it, and FnChkRtnDS replaces it
    ''' wholesale.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity values carried in the XML envelope (user, menu, branch, dates, operation tag). They
    ''' are read with FnRtnEntColValue, changed with FnChngEntColValues, and written back by
    ''' FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar(), ColnEntVar1() As Collection
    ''' <summary>
    ''' Language used for every resource-message lookup. It defaults to en-US, and only Fnprint
    ''' replaces it, from evUsrBrwLang.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a method has begun a transaction. The Catch blocks of FnSetMiscTran and
    ''' FnSetDraft roll back only when it is "Y", so an exception thrown before Begin does not
    ''' trigger a rollback.
    ''' </summary>
    Dim strTxnFlg As String
    Dim strKeyID As String
    Dim strConn As String
    ''' <summary>
    ''' Message XML accumulated through FuncAppendMessage and embedded in the reply by
    ''' FuncSetXMLString. Some branches replace it outright with slot 1 of a callee's result rather
    ''' than appending to it.
    ''' </summary>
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
    ''' Concatenation of user ID, menu ID and log date-time. For example user "U1", menu "M9" and
    ''' time "T" give "U1M9T". It names the connection and transaction in objTxn and is passed to
    ''' every data call.
    ''' </summary>
    Dim strUnqID As String
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' TransactionDetails table for the FAS posting. FnInitDSForFAS recreates it and FnBuildFASRecs
    ''' fills it, one row per grid line.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Group ID shared by the header, detail and ledger rows of one save. FnBuildMiscTxnHdrDS sets
    ''' it: a new value from the "IGRP" sequence for NC/GC, otherwise the existing FASTxnID. It then
    ''' becomes the record's FASTxnID and InsGrpID.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' Single-row scratch tables for ledger fragments (HeaderLdgr and DetailLdgr). FnBuildHdrDS and
    ''' FnBuildDelXMl add a row, serialise it and remove it on each loop pass.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    ''' <summary>
    ''' Header and detail tables sent to objDAL. FnInitializesDS recreates them before each save.
    ''' </summary>
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    ''' <summary>
    ''' One-row FASDet table created by FnInitFASDS and filled by FnBuildFASDet.
    ''' </summary>
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet


    ''' <summary>
    ''' Highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS across the grid and deleted rows.
    ''' FnBuildHdrDS uses it as the base for any serial it has to assign.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Key of this record in the unauthorised queue and the drafts: IBTNo, FASTxnID and BusnDt
    ''' joined by "|". For example "0", "55" and "D" give "0|55|D". After a new insert it is rebuilt
    ''' with strIGrp.
    ''' </summary>
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' Parent-screen values supplied by the caller. FnSetUnAuthorize reads the menu ID and XML to
    ''' queue a matching parent entry before the screen's own entry.
    ''' </summary>
    Dim _ParentScrId, _ParentMnuId, _ParentXML As String

    ''' <summary>
    ''' Schema handed to every FuncGetXMLString call and copied into objBL before validation.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        '-----------------------------------------------
        ' Purpose: Get XML Schema
        ' Chg History: Created for Insert/Modify   
        '-----------------------------------------------
        Get
            ScrXmlSchema = XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Caption copied into objBL and objILP before they are called.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        '-----------------------------------------------
        ' Purpose: Get XML Caption
        ' Chg History: Created for Insert/Modify   
        '-----------------------------------------------
        Get
            ScrXmlCaption = XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize looks for and, if absent, inserts a queued entry under this
    ''' menu ID, using the same strScrMVal key.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' XML stored with the parent-menu queued entry when FnSetUnAuthorize inserts one.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads data for the screen. For "N" it prefills the GL head defaults and, when an IBT number
    ''' is given, the IBT lines. For V/M/H/G/U it delegates to FnView. On success it re-parses the
    ''' result and, for any tag other than "N", adds the record-status entities. The Finally block
    ''' closes the connection opened here.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strArrMsg() As String
        Dim oprAvailDat() As String
        Dim dsDraft As DataSet
        Dim IBTRecDet() As String
        Dim strArrRecStat() As String
        Dim IBTGeneralDet() As String
        Try
            ' ReDim (2) gives three slots, 0 to 2. Callers read slot 0 as status and slot 1 as
            ' XML.
            ReDim strArrMsg(2)
            ReDim oprAvailDat(2)
            ReDim IBTRecDet(2)
            ReDim strArrRecStat(2)
            ReDim IBTGeneralDet(2)
            dsDraft = New DataSet
            ' Fills ColnEntVar, dsOM and StrErrMsg from the incoming XML. Everything below reads
            ' these fields rather than the string.
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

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
            ' The unique ID must be built before FuncCreateConnection, because the connection,
            ' every data call and the Finally close all use this key.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            strConn = objBConfg.GetCnStr
            Call objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Header table name used for every dsOM lookup. FnView and the helpers it reaches rely
            ' on this field already being set here.
            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBT number becomes "0", so that the "0" comparison below and the strScrMVal
            ' key always see a value.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If


            Select Case strOPRTN
                Case "N"
                    '----------Added to fetch the fastxnid if it closed--------
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    ' Sets evTASKNAME to HideKeyFlds in the entity collection. The value reaches
                    ' the screen through the serialised envelope.
                    Call objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' Seeds TBLCONTROL.DrAmt from the header's cashamt column.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")

                    '----------START to Fetch Glhead and Opton Type-----------
                    Dim strArrGLHeadID() As String
                    Dim dsGLHead As DataSet

                    dsGLHead = New DataSet
                    ReDim strArrGLHeadID(2)
                    ' Looks up the default transaction type, product, GL head, option type and
                    ' account for this menu. A "-1" status means slot 1 holds the lookup's XML.
                    strArrGLHeadID = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strArrGLHeadID(0) = "-1" Then

                        ' Only the first returned row is used, and it fills the first detail row
                        ' of dsOM. An empty result table would fail on Rows(0).
                        dsGLHead = objTTDepr.FnXMLToDS(strArrGLHeadID(1), "")
                        dsGLHead.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsGLHead.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsGLHead.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsGLHead.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsGLHead.Tables("ITEMDET").Rows(0).Item("OptiontypeId")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsGLHead.Tables("ITEMDET").Rows(0).Item("AcctID")
                        strArrMsg(0) = "-1"
                        strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    Else
                        ' A failed lookup still returns the current screen XML, only with status
                        ' "0".
                        strArrMsg(0) = "0"
                        strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    '------------START to Fetch IBT Details-----------------------

                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then

                        ' When an IBT number is present, strArrMsg is replaced by the key-field
                        ' validation result, so the GL head status above no longer decides the
                        ' outcome. If validation fails, its own array is returned.
                        strArrMsg = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strArrMsg(0) = "-1" Then
                            Dim strArrTrnDet() As String
                            Dim strIBTNo, strBusnDt As String

                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                            With objDAL
                                ' Fetches the IBT lines for this IBT number and business date. On
                                ' "-1" they become the grid XML in TBLCONTROL.TranDet_GrdXml.
                                strArrTrnDet = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                                If strArrTrnDet(0) = "-1" Then

                                    dsGLHead = objTTDepr.FnXMLToDS(strArrTrnDet(1), "")
                                    dsGLHead.Tables(0).TableName = "ITEMDET"

                                    ' FASTxnID and BusnDt are dropped from the grid rows, so the
                                    ' grid carries only line-level columns. The header keeps those
                                    ' values in INT_tMiscTxnHdr.
                                    dsGLHead.Tables(0).Columns.Remove("FASTxnID")
                                    dsGLHead.Tables(0).Columns.Remove("BusnDt")
                                    ' The grid XML is stored in attribute form, which is the form
                                    ' FnSetMiscTran later parses back with FnXMLToDS.
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGLHead)

                                    strArrMsg(0) = "-1"
                                    strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Else
                                    strArrMsg(0) = "0"
                                    strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If
                    Else
                        ' With IBTNo "0" there is nothing more to fetch, and the prefilled screen
                        ' is returned as success.
                        strArrMsg(0) = "-1"
                        strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' FnView depends on strOPRTN, strUnqID and strTNameHdr having been set above.
                Case "V", "M", "H", "G", "U"
                    strArrMsg = FnView(XMLStr)
            End Select

            ' On success the returned XML is parsed again, so that dsOM and ColnEntVar reflect
            ' what the branch produced (FnChkRtnDS may have replaced dsOM) before the status
            ' entities are added.
            If strArrMsg(0) = "-1" Then

                Call objXMLMsg.FuncGetXMLString(strArrMsg(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                ' Tag "N" is skipped because a fresh record has no stored status to show.
                If Not strOPRTN = "N" Then

                    Dim dsRecStat As New DataSet
                    ' Fetches the stored SendToEdit, LstModBy and LstModDt for this FASTxnID,
                    ' branch and business date. They are copied into the evRecModifiedStatus,
                    ' evModifiedBy and evModifiedDate entities.
                    strArrRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If strArrRecStat(0) = "-1" Then

                        dsRecStat = objTTDepr.FnXMLToDS(strArrRecStat(1), "")

                        Call objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        Call objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        Call objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If

                ' The final reply is serialised after the status entities are set, so they reach
                ' the screen.
                strArrMsg(0) = "-1"
                strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchFrmDB = strArrMsg
        Catch
            Throw
        Finally
            ' Runs on success and on exception, which releases the connection keyed by strUnqID
            ' even when the rethrow above fires.
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Opens the connection keyed by strUnqID and dispatches on the tag. The callees begin and end
    ''' their own transactions on that same key, and the Finally block closes it afterwards.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        '------------------------------------------------------------------------------------------------------
        'Purpose    :   FnSetToDB function performs the Insert,Modify,Approve,Reject,Print
        '               and Draft functions.
        '
        ' Function calls the FnConfirm,Fnprint and FnSetDraft based on the 
        'XMLSTR values. It also performs the validation when user clicks in Print.
        '
        '-------------------------------------------------------------------------------------------------------

        Try
            Dim strArrMsg() As String
            Dim strTaskName As String
            ReDim strArrMsg(2)
            ' Parsing here fills the session fields that FnConfirm, FnSetMiscTran and FnSetDraft
            ' use without reading them again.
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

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
            ' The same key is reused by every transaction the callees begin, so it must be set
            ' before the dispatch.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            strConn = objBConfg.GetCnStr
            Call objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            ' A tag outside these cases leaves strArrMsg as ReDim left it, three unset entries.
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strArrMsg = FnConfirm(XMLStr, AllowOverride)

                ' NF and GF store the screen as a draft without validation.
                Case "NF", "GF"
                    strArrMsg = FnSetDraft(XMLStr)

                ' Print gets AllowOverride, which decides whether business-rule validation runs.
                Case "P"
                    strArrMsg = Fnprint(XMLStr, AllowOverride)

            End Select

            FnSetToDB = strArrMsg

        Catch
            Throw
        Finally
            ' Closes the connection after the callee has committed or rolled back.
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a record inside one transaction. If the approved check passes, the queued entries,
    ''' the master rows and the ledger entries are deleted. If it fails, the send-to-edit check
    ''' decides whether the queued entries and master rows are deleted, or V099 is reported instead.
    ''' It commits on "-1" and rolls back otherwise.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' Declaring the array with (2) gives slots 0 to 2. Slot 1 is always rewritten before
            ' returning.
            Dim strArrMsg(2) As String

            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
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
            Call objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Begun before any delete, so the queue, master and ledger deletions commit or roll
            ' back together.
            Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The key takes the IBT number, FASTxnID and business date from the screen, in the
            ' same form the save path uses, so FnDelUnAuthRecs finds the entries written at save
            ' time.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' Only tag D does any work. Other tags skip straight to serialising the reply.
            Select Case strOPRTN
                Case "D"
                    '------START FOR DELETE TXN FUNCTIONALITY-------------
                    strArrMsg(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    ' A "-1" from the approved check takes the full delete path, which also
                    ' removes the ledger entries. Any other value goes to the send-to-edit check.
                    If strArrMsg(0) = "-1" Then

                        ' Each later step runs only if the step before it returned "-1". The first
                        ' failure leaves its status in slot 0, and that status leads to the
                        ' rollback below.
                        strArrMsg = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strArrMsg(0) = "-1" Then

                            strArrMsg = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strArrMsg(0) = "-1" Then
                                ' Removes the ledger entries posted under this FASTxnID for the
                                ' operating branch and business date.
                                strArrMsg = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")

                                If strArrMsg(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strArrMsg(1) = StrErrMsg
                                Else
                                    ' On a ledger failure the callee's message replaces StrErrMsg,
                                    ' and the status is forced to "0" so the transaction rolls
                                    ' back.
                                    StrErrMsg = strArrMsg(1)
                                    strArrMsg(0) = "0"
                                End If

                            End If
                        End If
                    Else
                        ' Here the record failed the approved check. Deletion proceeds only if the
                        ' send-to-edit check returns "-1", and this path does not touch the
                        ' ledger.
                        strArrMsg(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If strArrMsg(0) = "-1" Then

                            strArrMsg = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strArrMsg(0) = "-1" Then

                                strArrMsg = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strArrMsg(0) = "-1" Then

                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strArrMsg(1)
                                    strArrMsg(0) = "0"
                                End If

                            End If
                        Else

                            ' When neither check passes, slot 0 keeps the check's non "-1" value,
                            ' so the transaction rolls back with V099 appended.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' The commit depends only on the final status of whichever path ran.
                    If strArrMsg(0) = "-1" Then
                        Call objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        Call objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                    '----END FOR DELETE TXN FUNCTIONALITY-------------
            End Select
            ' Serialises dsOM with the accumulated messages as slot 1 for every tag.
            strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnDeleteFrmDB = strArrMsg
        Catch Excep As Exception
            ' Any exception after Begin rolls the transaction back before rethrowing. The Finally
            ' block still closes the connection.
            Call objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    '-----------------------------------------------------------------------------------------
    'Function FnCallFrmUIEvent Added for Generic Method to call other User Defined function
    'When UI events occur
    '-----------------------------------------------------------------------------------------
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Handles a UI event by parsing the XML, applying FnSetTaskGrp and returning status "-1"
        ' with the re-serialised screen. The event and control arguments are not consulted.
        Dim strXMLStr(2) As String
        Dim DS As DataSet
        Dim strArrMsg(2) As String
        Try
            '-----------Initialising DataSets----------------------
            DS = New DataSet
            strArrMsg(0) = "-1"
            '----------------------------------------------------------
            ' Function Call for Retriving the Values from XML String
            '----------------------------------------------------------
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Only the operation tag is read, because FnSetTaskGrp decides on it alone.
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            '-----Added for Generic Method to call UserDefined Function When Event occurs---

            dsOM = FnSetTaskGrp(dsOM)
            ' The status is "-1" on every return that is not an exception.
            strArrMsg(0) = "-1"
            strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = strArrMsg
            Exit Function
        Catch Exc As Exception
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Seeds a blank screen from the session entities: detail branch, currency and value date,
    ''' header business date, and operating branch in TBLCONTROL. It returns the re-serialised XML
    ''' with status "-1". Each target table must already hold a first row in the incoming XML.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strArrMsg() As String
        Try
            ReDim strArrMsg(2)
            dsOM = New DataSet
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' The operating branch comes from the evBrID entity, while the detail branch above
            ' comes from evBrId. The two keys are read separately.
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strArrMsg(0) = "-1"
            strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = strArrMsg
        Catch Exc As Exception
            Throw
        End Try
    End Function

    '-------------------------------------------------------------------------------------------
    'Purpose            :   This Function is used for fetch the Product and GLHead Combo
    '                       based on the Textbox value[combo default item]
    '--------------------------------------------------------------------------------------------

    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        ' Fetches list items (for combos) through objDALBSy for the given purpose and returns the
        ' result as a plain XML string rather than a status array. No connection is opened or
        ' closed here.
        Try
            ' Both collections are created empty and passed as they are, so the lookup runs with
            ' no filter fields.
            Dim colFltrFlds, colFltrVals As New Collection

            Dim sFltrFlds As String
            Dim sFltrVals As String


            dsOM = New DataSet
            Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The unique ID passed to the lookup is built the same way as in the other entry
            ' points.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            Select Case purpose
                Case "TSKTY"
                Case "CY"
            End Select
            '-----------------------------------------------------------------------
            'This function call is used for getting the Product 
            'and GLHead for MiscTransaction 
            '-----------------------------------------------------------------------
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colFltrFlds, colFltrVals)
            ' The lookup's dataset replaces dsOM and is serialised directly. A failure surfaces
            ' only as an exception.
            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)

            Exit Function

        Catch objExp As Exception
            Throw
        End Try
    End Function

    '-----------------------------------------------------------------------------------------
    'Purpose            :   FnConfirm function is common for NC,MC, A and R
    'Function Calls     : FnSetMiscTran(XMLStr)
    'Date               :28/07/2009
    '-----------------------------------------------------------------------------------------
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Routes confirmation tags to FnSetMiscTran. NC, MC and GC first pass record validation in
        ' objBL. A and R skip validation and start with status "-1".
        Try
            Dim strArrMsg(2) As String

            ' Pre-setting "-1" lets A and R pass the gate below without validation.
            strArrMsg(0) = "-1"
            If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC") Then
                strArrMsg = objBL.FnRecordValdtion(strUnqID, XMLStr)
            Else

            End If
            ' Any status other than "0" counts as passed. A failed validation returns its own
            ' array, messages included.
            If strArrMsg(0) <> "0" Then


                ' Lists every tag FnSetToDB routes here. Any other tag would return the validation
                ' array unchanged.
                If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R") Then
                    strArrMsg = FnSetMiscTran(XMLStr, AllowOverride)
                    Return strArrMsg
                End If

            End If
            Return strArrMsg
        Catch
            Throw
        End Try

    End Function

    '-------------------------------------------------------------------------------------------
    'Purpose            : Add/Update the MiscTrans record. 
    '--------------------------------------------------------------------------------------------
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        ' Saves the record for NC/GC/MC/A/R. It copies the header tables, stamps the workflow
        ' columns for the tag, builds the header, detail, ledger and FAS payloads, and then
        ' performs the writes in one transaction: objDAL for the tables, objILP for the ledger,
        ' objUnAuth for the approval queue, and objDrafts for GC. It commits only when the final
        ' status is "-1" and returns "-1" or "0" with the serialised screen.
        Dim dsAuth As DataSet
        Dim dsAcctDet As DataSet
        Dim strArrAuthDet() As String
        Dim strOprDelXML As String
        Dim strJvNo As String
        Dim strInsGrpID As String
        Dim strMiscHdr, strMiscDet, strOwnHdr, strOwnDet As String
        Dim strFunAced As String
        Dim strArrFasTran(), strArrAcctLdgr() As String
        Dim strArrTmp(), strArrTmp1() As String
        Dim strArrFasDet() As String
        Dim strMiscDelUnqIDXML As String
        Dim strDelXML, strDelLdgrXML As String
        Dim strArrMsg() As String
        Dim strForceAuthMessageNo As String
        Try

            Dim dsFasMst As New DataSet
            Dim dsTransdet As New DataSet
            Dim strArrTmpTran() As String

            ReDim strArrFasDet(2)
            ReDim strArrAcctLdgr(2)
            ReDim strArrFasTran(2)
            ReDim strArrTmp(2)
            ReDim strArrMsg(2)
            ReDim strArrTmp1(2)
            ReDim strArrAuthDet(2)
            ReDim strArrTmpTran(2)

            Dim strFASRecs As String = ""
            Dim strFASDet As String = ""

            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Draft or queue ID carried by the screen. After a GC save it names the draft to
            ' delete.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            ' Key built with the current FASTxnID. An NC/GC insert rebuilds it once strIGrp is
            ' known.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' A copy is used so that the workflow columns added by FnAssignToDS never reach dsOM.
            ' After the four removals, the builders read dsTranMst.Tables(0) as the remaining
            ' header table.
            dsFasMst = dsOM.Copy()
            ' The grid lines come from TBLCONTROL.TranDet_GrdXml, one row per debit or credit
            ' line. FnBuildMiscTxnDetDS writes new serials and transaction IDs back into these
            ' rows.
            dsTransdet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            dsFasMst.Tables.Remove("INT_tMiscTxnDet")
            dsFasMst.Tables.Remove("TBLCONTROLDEF")
            dsFasMst.Tables.Remove("TBLCONTROL")
            dsFasMst.Tables.Remove("TBLOMTASK")

            If (strOPRTN = "NC" Or strOPRTN = "GC") Then

                ' A "0" from FnChkApprv takes the auto-approve path. The header is stamped
                ' approved by "Auto", and the FAS payloads are built now. Otherwise the record
                ' waits with SENDTOEDIT "Y", and strFASRecs and strFASDet stay "".
                strArrAuthDet = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArrAuthDet(0) = "0" Then
                    ' FnAssignToDS adds the column when it is missing and sets it on every header
                    ' row.
                    FnAssignToDS(dsFasMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsFasMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsFasMst, "APPROVE", "Y")
                    FnAssignToDS(dsFasMst, "REJECT", "N")
                    FnAssignToDS(dsFasMst, "SENDTOEDIT", "N")

                    ' Each init must run before its builder. FnInitDSForFAS recreates DsFas, whose
                    ' rows FnBuildFASRecs indexes from 0, and FnInitFASDS recreates the table
                    ' FnBuildFASDet fills.
                    FnInitDSForFAS()
                    strFASRecs = FnBuildFASRecs(dsFasMst, dsTransdet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsFasMst, dsTransdet)

                Else
                    ' FnAssignToDS skips empty values, so these two calls only ensure the approval
                    ' columns exist and leave whatever values they hold.
                    FnAssignToDS(dsFasMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsFasMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsFasMst, "APPROVE", "N")
                    FnAssignToDS(dsFasMst, "REJECT", "N")
                    FnAssignToDS(dsFasMst, "SENDTOEDIT", "Y")

                End If

                ' Creator and creation time are stamped for NC/GC whether or not the record was
                ' auto-approved.
                FnAssignToDS(dsFasMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsFasMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then
                '-----Start different workflow common part-----

                FnAssignToDS(dsFasMst, "LSTMODBY", strUsrID)
                ' MC stamps the modifier and resets the record to pending (APPROVE "N", SENDTOEDIT
                ' "Y"). No FAS payload is built on this path.
                FnAssignToDS(dsFasMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsFasMst, "APPROVE", "N")
                FnAssignToDS(dsFasMst, "REJECT", "N")
                FnAssignToDS(dsFasMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then

                ' A stamps the current user as approver and builds the FAS payloads, which objILP
                ' receives further down.
                FnAssignToDS(dsFasMst, "APPROVE", "Y")
                FnAssignToDS(dsFasMst, "REJECT", "N")
                FnAssignToDS(dsFasMst, "SENDTOEDIT", "N")

                FnAssignToDS(dsFasMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsFasMst, "LSTAPPRVDDT", strLogDtTime)

                FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(dsFasMst, dsTransdet)

                FnInitFASDS()
                strFASDet = FnBuildFASDet(dsFasMst, dsTransdet)
            End If
            ' Recreates the header, detail and both ledger tables so no rows from an earlier call
            ' remain. It must precede the three builders below.
            FnInitializesDS()
            ' The order matters. The header builder sets strIGrp. The detail builder sets
            ' intFinVal and fills in the transaction IDs. The ledger builder then reads strIGrp,
            ' intFinVal and dsMiscDet's TxnIDs row by row.
            strMiscHdr = FnBuildMiscTxnHdrDS(dsFasMst, dsTransdet)
            strMiscDet = FnBuildMiscTxnDetDS(dsFasMst, dsTransdet)
            ' Returns the concatenated Ledger fragments, one per grid line, that objILP posts.
            strOwnHdr = FnBuildHdrDS(dsFasMst, dsTransdet)

            ' Payloads are built before the transaction starts. From here on, every write shares
            ' one transaction on strUnqID.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Inserts the header and detail rows. A "-1" status carries the callee's messages
                ' in slot 1.
                strArrMsg = objDAL.FnInsertMiscTran(strUnqID, strMiscHdr, strMiscDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArrMsg(0) = "-1" Then

                    ' The key is rebuilt with the new group ID, so the queue entry written later
                    ' matches the stored record. For example IBTNo "0", strIGrp "77" and BusnDt
                    ' "D" give "0|77|D".
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp

                    ' Every grid row is marked "U" and the grid XML is rewritten with the
                    ' generated serials and TxnIDs, so the returned screen holds the lines as
                    ' saved rows.
                    Call FnAssignToDS(dsTransdet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTransdet)
                    StrErrMsg = strArrMsg(1)
                    ' The P023 text takes strIGrp as its parameter, so the message shows the new
                    ' ID.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the ledger lines, with no deleted rows. When the record was not
                    ' auto-approved, strFASRecs and strFASDet are "" here.
                    strArrMsg = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdr, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    ' For GC the source draft is deleted in the same transaction. If that fails,
                    ' P027 is appended and the "0" status leads to a rollback.
                    If strOPRTN = "GC" And strArrMsg(0) = "-1" Then
                        strArrMsg = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strArrMsg(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strArrMsg(1) = StrErrMsg
                        End If

                    ElseIf strArrMsg(0) <> "-1" Then
                        StrErrMsg = strArrMsg(1)
                    End If
                Else
                    StrErrMsg = strArrMsg(1)
                End If

            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds the screen's deleted grid rows. When it is empty, neither
                ' the table update nor the ledger gets deletion XML.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strDelLdgrXML = ""
                Else
                    ' The stored value is wrapped in a NewDataSet root element so that FnXMLToDS
                    ' receives a single-rooted document.
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    ' Builds the deletion ledger fragments. The scratch ledger tables are empty
                    ' again at this point, because FnBuildHdrDS removed each row after serialising
                    ' it.
                    strDelLdgrXML = FnBuildDelXMl(dsFasMst, objTTDepr.FnXMLToDS(strDelXML, ""))
                End If

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Updates the header and detail rows and applies the deletions.
                strArrMsg = objDAL.FnModifyMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArrMsg(0) = "-1" Then

                    StrErrMsg = strArrMsg(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTransdet)

                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the modified lines together with the deletion fragments.
                    strArrMsg = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdr, strDelLdgrXML, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strArrMsg(0) <> "-1" Then
                        StrErrMsg = strArrMsg(1)
                    End If
                Else
                    StrErrMsg = strArrMsg(1)
                End If
            ElseIf strOPRTN = "R" Then
                ' For R the queue entry is rejected first. Only if that returns "-1" is the
                ' transaction table updated, so a failed queue reject leaves strArrMsg unset and
                ' leads to a rollback.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strArrTmp1 = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strArrTmp1(0) = "-1" Then

                    strArrMsg = objDAL.FnRejectMiscTran(strUnqID, strMiscHdr, strMiscDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strArrMsg(1)
                End If
            ElseIf strOPRTN = "A" Then
                strDelXML = ""
                strMsgs = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' FnApprove's status decides the path. "1" proceeds with the table approval
                    ' and the ledger posting. "2" appends P014 and is treated as success. "3", "4"
                    ' and "5" append their message and leave a status that rolls back.
                    strArrMsg = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strArrMsg(0) = "1" Then
                        ' The table approval runs only after the queue approval. The ledger
                        ' posting runs only if the table approval returned "-1".
                        strArrMsg = objDAL.FnApproveMiscTran(strUnqID, strMiscHdr, strMiscDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strArrMsg(0) = "-1" Then

                            StrErrMsg = strArrMsg(1)

                            objILP.ScrXmlCaption = XMLCaption
                            strArrMsg = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdr, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                        End If
                        ' When slot 2 of the ledger result is not "0", it becomes the parameter of
                        ' the P042 message appended below.
                        If strArrMsg(0) = "-1" Then
                            strMsgs = ""
                            If strArrMsg(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(strArrMsg(2).ToString(), objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If

                            ' The queue entry is removed once the approval is posted. Its status
                            ' decides the commit, and the message becomes P003 on success or E002
                            ' on failure.
                            strArrMsg = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strArrMsg(0) = "-1" Then
                                strForceAuthMessageNo = "P003"

                            Else
                                strForceAuthMessageNo = "E002"
                            End If


                        Else
                            StrErrMsg = strArrMsg(1)

                        End If
                    ElseIf strArrMsg(0) = "2" Then
                        ' Status "2" is turned into "-1", so the transaction commits with only the
                        ' P014 message.
                        strForceAuthMessageNo = "P014"
                        strArrMsg(0) = "-1"
                    ElseIf strArrMsg(0) = "3" Then
                        strForceAuthMessageNo = "P007"
                    ElseIf strArrMsg(0) = "4" Then
                        strForceAuthMessageNo = "V040"
                    ElseIf strArrMsg(0) = "5" Then
                        strForceAuthMessageNo = "P008"
                    End If
                End With

                ' In Visual Basic a Nothing string compares equal to "", so when no case above set
                ' a code, no message is appended.
                If strForceAuthMessageNo <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strForceAuthMessageNo, "PROCESS", objTTDepr.FNReadResource(strForceAuthMessageNo, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' After a successful NC/GC/MC write, the approval setting is checked again to decide
            ' whether the record must be queued.
            If strArrMsg(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strArrMsg = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                ' MC always re-queues the record. NC/GC queue it only when FnChkApprv returns
                ' "-1".
                If strArrMsg(0) = "-1" Or strOPRTN = "MC" Then

                    ' The whole dsOM (with the new FASTxnID and the updated grid XML) is stored as
                    ' the queue entry. ModDt and ModBy receive strLogDtTime and strUsrID.
                    strArrMsg = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strArrMsg(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If

                Else
                    ' When no queue entry is needed (the auto-approve case), the status is reset
                    ' to "-1" so the writes commit.
                    strArrMsg(0) = "-1"

                End If
            End If
            ' Commit or rollback depends on the final status. Slot 1 carries dsOM and the
            ' accumulated messages either way.
            If strArrMsg(0) = "-1" Then
                Call objTxn.FuncCommitTransaction(strUnqID)
                strArrTmp1(0) = "-1"
                strArrTmp1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                Call objTxn.FuncRollbackTransaction(strUnqID)
                strArrTmp1(0) = "0"
                strArrTmp1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnSetMiscTran = strArrTmp1
        Catch Ex As Exception
            ' Rolls back only if a transaction was begun before the exception, then rethrows.
            If strTxnFlg = "Y" Then
                Call objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    '--------------------------------------------------------------------------------------------------------------
    'Purpose : This Funtcion Initialize Header DS 
    'Date    : 23/07/2009
    '--------------------------------------------------------------------------------------------------------------

    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds the one-row MiscTxnHdr XML and sets strIGrp, which the later builders rely on.
        ' The workflow columns copied from the header copy depend on the tag, and R sets Reject
        ' "Y" only.
        Try

            Dim dtmRow As DataRow
            Dim dsCaseList As DataSet
            Dim dsList As DataSet
            Dim dsRow As DataRow

            dsList = New DataSet
            dsCaseList = New DataSet
            ' dsMiscHdr must be freshly created by FnInitMiscHdrDS, because the values below are
            ' written to Rows(0).
            dtmRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(dtmRow)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' NC/GC draw a new group ID from the "IGRP" sequence for the session branch.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsCaseList = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                ' MC, A and R keep the record's existing FASTxnID as the group ID.
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If
            dsRow = dsMiscHdr.Tables(0).Rows(0)
            dsRow.Item("OprBrID") = strBrId
            ' The IBT number comes from dsOM, which was normalised to "0" when blank.
            dsRow.Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
            dsRow.Item("InsGrpID") = strIGrp
            dsRow.Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
            dsRow.Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
            dsRow.Item("JVNo") = ""

            ' FASTxnID and InsGrpID both hold strIGrp, so the stored record is identified by its
            ' group ID.
            dsRow.Item("FASTxnID") = strIGrp
            dsRow.Item("TxnID") = ""

            ' Only the workflow columns relevant to each tag are filled. The others stay unset in
            ' the row.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                dsRow.Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                dsRow.Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                dsRow.Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                dsRow.Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                dsRow.Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                dsRow.Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                dsRow.Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                dsRow.Item("GrdRecStatus") = "I"
            ElseIf strOPRTN = "MC" Then
                dsRow.Item("LstModDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                dsRow.Item("LstModBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                dsRow.Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                dsRow.Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                dsRow.Item("GrdRecStatus") = "U"
            ElseIf strOPRTN = "A" Then
                dsRow.Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                dsRow.Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                dsRow.Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                dsRow.Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                dsRow.Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
            ElseIf strOPRTN = "R" Then
                ' R sets only the reject flag. The remaining columns keep the values copied above.
                dsRow.Item("Reject") = "Y"
            End If
            dsRow = Nothing
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim strXML As String
            ' Attribute-format XML of the single header row, as objDAL expects it.
            strXML = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            FnBuildMiscTxnHdrDS = strXML
        Catch expErr As Exception
            Throw
        End Try

    End Function


    '--------------------------------------------------------------------------------------------------------------
    'Purpose : This Funtcion Initialize Detail DS 
    'Date    : 23/07/2009
    '--------------------------------------------------------------------------------------------------------------

    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds the MiscTxnDet XML, one row per grid line. It assigns serials and transaction IDs
        ' to new lines, looks up the operation ID and option details for each line, and writes the
        ' new serials and IDs back into dsTranDet so they return to the screen. It also sets
        ' intFinVal for FnBuildHdrDS.
        Try

            Dim dtmRow As DataRow
            Dim dsBusOprDet As DataSet
            Dim dsOprDet As DataSet
            Dim dsDel As DataSet
            Dim OprType, OprID, PrdTyp, strTxnType, GlHead As String
            Dim strPrdID As String


            Dim MaxInsGrpSlNo As Integer
            Dim FinVal As Integer
            Dim strContraID As String

            Dim i As Integer
            dsBusOprDet = New DataSet
            dsOprDet = New DataSet
            dsDel = New DataSet

            ' Starts at 0. A grid with no numbered lines and no deletions gives the first new line
            ' serial 1.
            MaxInsGrpSlNo = 0

            ' Scans the existing lines for the highest serial. Blank serials belong to new lines
            ' and are skipped.
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > MaxInsGrpSlNo Then
                        MaxInsGrpSlNo = CInt(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"))
                    End If
                End If
            Next
            i = 0
            ' Deleted rows count too, so a new line never reuses a serial that is being removed.
            ' For example, grid serials 1 and 2 plus a deleted 3 give a base of 3, and the next
            ' new line gets 4.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then

                dsDel = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"), "")
                For i = 0 To dsDel.Tables(0).Rows.Count - 1
                    If CInt(dsDel.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > MaxInsGrpSlNo Then
                        MaxInsGrpSlNo = CInt(dsDel.Tables(0).Rows(i).Item("TxnInsGrpSlNo"))
                    End If
                Next
            End If
            ' Saved before new lines raise MaxInsGrpSlNo, so intFinVal holds the highest serial
            ' already in use.
            intFinVal = MaxInsGrpSlNo

            For j As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                ' Row j of dsMiscDet pairs with grid row j. FnBuildHdrDS later reads the TxnID by
                ' that same index.
                dtmRow = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dtmRow)

                strPrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                GlHead = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(j).Item("TxnType")

                strOptnTypeID = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")

                ' Only the first line may carry a BOID. When it does, that value is the operation
                ' ID, and the lookup still runs to obtain the product type.
                If j = 0 Then

                    If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) <> "" Then

                        OprID = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        dsOprDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    Else
                        If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then

                            dsOprDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            OprID = dsOprDet.Tables(0).Rows(0).Item("OprtnId")
                        Else

                            dsOprDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            OprID = dsOprDet.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                Else
                    ' All later lines take the operation ID from the credit or debit lookup. Any
                    ' TxnType other than "Credit" is treated as debit.
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then

                        dsOprDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        OprID = dsOprDet.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        OprID = dsOprDet.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If

                ' The product type in the lookup's second table names the sequence used for new
                ' transaction IDs.
                PrdTyp = dsOprDet.Tables(1).Rows(0).Item("PrdType")

                ' The business-operation lookup supplies OptnType and OptnId. It takes the type as
                ' "D" or "C".
                dsBusOprDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, GlHead, IIf(strTxnType = "Debit", "D", "C"), OprID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(j)

                    ' New lines get the next serial, which is written to both the payload and the
                    ' grid row.
                    If Trim(dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = MaxInsGrpSlNo + 1
                        dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo") = MaxInsGrpSlNo + 1
                        MaxInsGrpSlNo = MaxInsGrpSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")
                    End If

                    '--------------------FOR TRANSACTIN ID---------------------------

                    If Trim(dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")) = "" Then
                        ' A line without an ID gets one from the sequence named by the product
                        ' type plus "TXN". For example, product type "X" uses the "XTXN" sequence
                        ' for the session branch.
                        dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr") = FnSetAutoNum(PrdTyp & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(j).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(j).Item("GlHeadID")
                    ' OprType records the credit or debit operation, independent of any BOID.
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = OprID

                    .Item("OptnType") = dsBusOprDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                    .Item("OptnID") = dsBusOprDet.Tables(0).Rows(0).Item("OptnId")
                    ' Amounts are taken per side. Debit lines send DrAmt, and every other line
                    ' sends CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(j).Item("DrAmt"), dsTranDet.Tables(0).Rows(j).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(j).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(j).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(j).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC marks lines "NI". Every other tag passes on the grid's own status, which
                    ' FnBuildHdrDS reads as "NI"/"MI" for inserts.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus")
                    End If

                End With

            Next


            dsMiscDet.DataSetName = "NewDataSet"
            ' Sets the element name the serialised detail rows carry.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            Dim strXML As String
            strXML = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strXML

        Catch Ex As Exception
            Throw

        End Try

    End Function

    '--------------------------------------------------------------------------------------------------------------
    'Purpose : This Funtcion Initialize Detail DS 
    'Date    : 23/07/2009
    '--------------------------------------------------------------------------------------------------------------

    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds the ledger XML for objILP. Each grid line yields one Ledger element wrapping a
        ' HeaderLdgr row and a DetailLdgr row linked by HdrUnqID, and the fragments are
        ' concatenated. It relies on strIGrp, intFinVal and dsMiscDet having been set by the two
        ' builders before it.
        Try
            Dim dtmRow, dtmRow1 As DataRow
            Dim OprType, OprID, PrdTyp, strTxnType, GlHead As String
            Dim strPrdID As String
            Dim i As Integer
            Dim FinVal As Integer
            Dim str As String
            Dim strContraID As String
            Dim strFasDetld As String
            Dim dsBusOprDet, dsOprDet, dsOpr, dsOprNo, dsFetch, dsFetchOpr As DataSet


            i = 0
            dsFetch = New DataSet
            dsOpr = New DataSet
            dsOprNo = New DataSet
            dsFetchOpr = New DataSet
            dsOprDet = New DataSet
            dsBusOprDet = New DataSet

            ' Serial base for lines whose serial holds a single space, taken from
            ' FnBuildMiscTxnDetDS.
            FinVal = intFinVal
            ' Adds BRDID to the detail scratch table. The column survives into FnBuildDelXMl, and
            ' a second call without FnInitOwnDetlDS in between would try to add it twice.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))
            ' Each pass writes to row index 0 of both scratch tables and removes that row at the
            ' end, so only the current line is serialised.
            For j As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                dtmRow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dtmRow)

                ' The product-specific credit and debit operations supply the line's default
                ' OprID. The two product-independent lookups below supply the contra operation.
                dsOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))
                dsFetchOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))
                dsOprNo = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsFetch = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' The product type comes from the credit lookup's second table. It names the
                ' ledger and triggers BRDID generation for "BRS".
                strFasDetld = dsOpr.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(i)

                    .Item("BrID") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(j).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Requires FnBuildMiscTxnDetDS to have run, because it reads the transaction
                    ' ID generated there for the same row index.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(j).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(j).Item("TTNDAcctlsas")


                    ' A line's own BOID overrides the looked-up operation ID for that side.
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then

                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsOpr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsFetchOpr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        End If


                    End If
                    ' The business date and reversal flag come from the header copy, so every line
                    ' shares them.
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
                        ' In MC, lines marked "NI" or "MI" are posted as inserts and all others as
                        ' updates. Created-by and created-at take the modifier's values in both
                        ' cases.
                        If (dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI") Then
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
                        ' For A, the created and approved columns both take the approver's values.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")

                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(j).Item("TxnCyID")
                    ' Numbers the lines from 1 and links this header to its detail row. For
                    ' example, the third grid line gets 3.
                    .Item("HdrUnqID") = j + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strFasDetld
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    ' The reversal-tracking columns start empty, with "0" and "N" as their
                    ' defaults.
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' GetTagValue strips the outer NewDataSet from the serialised header, so the
                ' header row and the detail row appended next share one NewDataSet inside the
                ' Ledger element.
                str = str & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                dtmRow1 = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dtmRow1)
                Dim FetchTmp As String

                strPrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                GlHead = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(j).Item("TxnType")

                strOptnTypeID = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")

                ' The detail lookup uses the OprID resolved for this line's header, including a
                ' BOID override.
                OprID = dsOwnHdr.Tables(0).Rows(i).Item("OprID")

                dsBusOprDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, GlHead, IIf(strTxnType = "Debit", "D", "C"), OprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(i)

                    ' Each ledger line has a single detail row, so the sub-serial is always 1.
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusOprDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                    .Item("OptnName") = dsBusOprDet.Tables(0).Rows(0).Item("OptnName")
                    ' The option ID here is the line's GL head, not the OptnId returned by the
                    ' lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                    .Item("SetlmntID") = dsBusOprDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusOprDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(j).Item("DrAmt"), dsTranDet.Tables(0).Rows(j).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(j).Item("TxnID")
                    .Item("FASTxnID") = strIGrp

                    '----------GrdRecStatus for ownDet-------------
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        ' NC/GC post every line as an insert. MC follows the same "NI"/"MI" rule
                        ' as the header.
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If (dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI") Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If

                    .Item("TokenNo") = 0

                    ' A BRS ledger line that is new ("NI" or "MI") gets a BRDID from the "BRS"
                    ' sequence for the session branch.
                    If (strFasDetld = "BRS") Then


                        If (dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI") Then
                            .Item("BRDID") = FnSetAutoNum(strFasDetld, strBrId)
                        End If
                    End If

                    ' Contra operation: if the first grid line has a BOID, every later line uses
                    ' it as contra. The first line, and every line when there is no BOID, takes
                    ' the opposite side's product-independent operation. For example, a debit line
                    ' gets the credit operation.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If j <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then

                                .Item("ContraOprtnID") = dsFetch.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprNo.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then

                            .Item("ContraOprtnID") = dsFetch.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprNo.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                    ' The instrument columns are sent empty because this screen has no cheque or
                    ' transfer details.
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(j).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(j).Item("Narration")
                    .Item("HdrUnqID") = j + 1
                    ' Only a serial that is exactly one space takes the counter path, which
                    ' advances FinVal by one. Other values are passed on as they are.
                    If dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = FinVal + 1
                        FinVal = FinVal + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strFasDetld
                    ' The side is sent as "D" for debit and "C" otherwise.
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")

                End With
                dsOwnDet.DataSetName = "NewDataSet"

                ' Closes the NewDataSet and Ledger elements opened for this line's header.
                str = str & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet") & "</NewDataSet></Ledger>"

                ' Clearing both scratch tables keeps index 0 free for the next line and keeps
                ' earlier rows out of its fragment.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next
            ' The concatenated fragments are returned without a root element, and FnSetMiscTran
            ' passes them to objILP as they are.
            Return str

        Catch Ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Builds ledger fragments for the deleted grid rows in the same layout as FnBuildHdrDS. Every
    ''' row is marked "WH" and keeps its stored transaction ID and serial under the header's
    ''' FASTxnID, with HdrUnqID and the value date left blank.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dtmRow, dtmRow1 As DataRow
            Dim OprType, OprID, PrdTyp, strTxnType, GlHead As String
            Dim strPrdID As String
            Dim i As Integer
            Dim str As String
            Dim strContraID As String
            Dim strFasDetld As String
            Dim dsBusOprDet, dsOprDet, dsOpr, dsOprNo, dsContra, dsFetch As DataSet

            i = 0
            dsFetch = New DataSet
            dsBusOprDet = New DataSet
            dsOpr = New DataSet
            dsOprNo = New DataSet
            dsContra = New DataSet
            dsOprDet = New DataSet

            ' The scratch tables start empty here, because FnBuildHdrDS removed its rows, and each
            ' pass again uses index 0.
            For j As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1


                '---------Preparing the OwnHdrDS

                dtmRow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dtmRow)

                ' Product-specific lookups give the default OprID. dsOprNo and dsContra hold the
                ' product-independent credit and debit operations used for contra.
                dsOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))
                dsFetch = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(j).Item("PrdID"))
                dsOprNo = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContra = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strFasDetld = dsOpr.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(i)

                    .Item("BrID") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(j).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Deleted lines keep the transaction ID they were saved with.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsOpr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsFetch.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' "WH" marks every header and detail row in these fragments.
                    .Item("GrdRecStatus") = "WH"

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(j).Item("TxnCyID")
                    ' HdrUnqID is left blank, unlike the insert/update fragments, which number
                    ' their lines.
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strFasDetld
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' Shares the NewDataSet-stripping pattern of FnBuildHdrDS, so each fragment holds
                ' one header and one detail row.
                str = str & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                '--------------------------------------------------------------------------------
                '------end preparing the Hdr Ds
                '--------------------------------------------------------------------------------


                '-------start preparing the DetDS

                dtmRow1 = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dtmRow1)
                Dim FetchTmp As String
                strPrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                GlHead = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(j).Item("TxnType")

                strOptnTypeID = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")

                ' Uses the OprID chosen for this header, including a BOID override.
                OprID = dsOwnHdr.Tables(0).Rows(i).Item("OprID")

                dsBusOprDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, GlHead, IIf(strTxnType = "Debit", "D", "C"), OprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(i)

                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusOprDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                    .Item("OptnName") = dsBusOprDet.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike FnBuildHdrDS, the option ID comes from the lookup rather than from
                    ' the GL head.
                    .Item("OptnID") = dsBusOprDet.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusOprDet.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusOprDet.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(j).Item("DrAmt"), dsTranDet.Tables(0).Rows(j).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")

                    .Item("GrdRecStatus") = "WH"

                    .Item("TokenNo") = 0
                    ' The contra rule matches FnBuildHdrDS: the first line's BOID serves later
                    ' lines, and otherwise a line takes the opposite side's product-independent
                    ' operation.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If j <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then

                                .Item("ContraOprtnID") = dsContra.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprNo.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then

                            .Item("ContraOprtnID") = dsContra.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprNo.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(j).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' The serial from the deleted row identifies which ledger line the entry
                    ' refers to.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strFasDetld
                End With
                dsOwnDet.DataSetName = "NewDataSet"

                str = str & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet") & "</NewDataSet></Ledger>"

                ' Clears the scratch rows so the next deleted line serialises alone.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next

            ' Returns the concatenated fragments with no root element.
            Return str

        Catch Ex As Exception
            Throw
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------------------
    'Purpose : This Funtcion gives the Filtered DS of the TranDet with the TxnType
    ' strTxnFilter can be "CREDIT" or "DEBIT" only
    'Date    : 28/07/2009
    '--------------------------------------------------------------------------------------------------------------
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        ' Returns a new DataSet with the schema of dsTranDet and only the rows whose TxnType
        ' equals strFilterTyp. DataSet string comparisons default to case-insensitive, so "CREDIT"
        ' matches "Credit".
        Dim dsFinalDet As New DataSet
        Dim dsFilterDet As New DataSet
        Dim dtbFilterDet As New DataTable
        Dim drow As DataRow = dtbFilterDet.NewRow()
        Dim drowArr, drowtemp As Object()
        Dim i As Integer
        ' Works on a copy so the caller's rows are untouched.
        dsFilterDet = dsTranDet.Copy()
        ' The filter string is built by quoting the argument, e.g. TxnType = 'Credit'.
        Dim RowFilter = "TxnType = '" & strFilterTyp & "'"
        Dim objStringReader As Object

        'for Getting the DSDet Schema

        Dim strXmlSchema As String = dsFilterDet.GetXmlSchema.ToString()
        objStringReader = New System.IO.StringReader(strXmlSchema)
        dsFinalDet.ReadXmlSchema(objStringReader)

        If dsFilterDet.Tables(0).DefaultView.Count <> 0 Then
            dtbFilterDet = dsFilterDet.Tables(0).Copy()
        End If
        ' Select returns the matching rows. Their values are loaded into the first table of the
        ' new set.
        drowArr = dsFilterDet.Tables(0).Select(RowFilter)
        For i = 0 To drowArr.Length - 1

            drowtemp = drowArr(i).ItemArray()
            ' LoadDataRow with False leaves the loaded rows unaccepted rather than marking them
            ' unchanged.
            dsFinalDet.Tables(0).LoadDataRow(drowtemp, False)
        Next

        Return dsFinalDet

    End Function


    'lIST OUT ALL THE NEW AND CHANGED DS
    Private Function FnInitializesDS()
        ' Recreates the four payload tables in the order the builders expect. Each call replaces
        ' the field, dropping rows and columns added by earlier saves.
        Try
            Call FnInitMiscHdrDS()
            Call FnInitMiscDetDS()

            Call FnInitOwnHdrDS()
            Call FnInitOwnDetlDS()
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates HeaderLdgr with every column typed String. The ledger builders write these columns
    ''' by name.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Dim dtmColColln As DataColumnCollection
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"

            dtmColColln = dsOwnHdr.Tables(0).Columns
            With dtmColColln
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("OprBrID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("JVNo", Type.GetType("System.String"))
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
                .Add("TTNDAcctlsas", Type.GetType("System.String"))
            End With

        Catch exc As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Creates DetailLdgr. TokenNo is the only Int32 column, and FnBuildHdrDS adds BRDID later.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Dim dtmColColln As DataColumnCollection
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            dtmColColln = dsOwnDet.Tables(0).Columns
            With dtmColColln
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
                .Add("TokenNo", Type.GetType("System.Int32"))
                .Add("ContraOprtnID", Type.GetType("System.String"))
                .Add("TxnBrID", Type.GetType("System.String"))
                .Add("TxnPrdID", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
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
        Catch exc As Exception
            Throw
        End Try
    End Function

    '-----------------------------------THIS FUNCTIONS HOLD DS STRUCTURE FOR FAS-----------------------

    Private Function FnInitMiscHdrDS()
        ' Creates the one-table MiscTxnHdr set that FnBuildMiscTxnHdrDS fills.
        Dim dtmColColln As DataColumnCollection
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            dtmColColln = dsMiscHdr.Tables(0).Columns
            With dtmColColln

                .Add("OprBrID", Type.GetType("System.String"))
                .Add("IBTNo", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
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
                ' These approval columns are part of the schema, but FnBuildMiscTxnHdrDS fills
                ' only the LstApprvd pair.
                .Add("ApprvdDt", Type.GetType("System.String"))
                .Add("ApprvdBy", Type.GetType("System.String"))
                .Add("LstApprvdDt", Type.GetType("System.String"))
                .Add("LstApprvdBy", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
            End With

        Catch exc As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Creates the MiscTxnDet set, one row per grid line, filled by FnBuildMiscTxnDetDS.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Dim dtmColColln As DataColumnCollection
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"

            dtmColColln = dsMiscDet.Tables(0).Columns
            With dtmColColln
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

        Catch exc As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Creates the one-row FASDet set that FnBuildFASDet fills.
    ''' </summary>
    Private Function FnInitFASDS()
        Dim dtmColColln As DataColumnCollection
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"

            dtmColColln = dsFasDet.Tables(0).Columns
            With dtmColColln
                .Add("BrID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
            End With

        Catch exc As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fills the single FASDet row with branch, business date, user, log date and FASTxnID, and
    ''' returns it as attribute XML. FnInitFASDS must run first, since the row is written at index
    ''' 0.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try

            Dim StrRslt As String
            Dim dtmRow = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(dtmRow)

            With dsFasDet.Tables(0).Rows(0)

                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                ' FASTxnID is read from the header copy as it stands. FnSetMiscTran calls this
                ' before FnBuildMiscTxnHdrDS, so for NC/GC it is the value the screen sent, which
                ' FnFetchFrmDB sets to "0" for tag "N".
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")

            End With
            ' Attribute-format XML, as objILP receives it.
            StrRslt = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return StrRslt

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes fetch tags after re-parsing the XML. V and M need the key-field validation first,
    ''' while G, U and H go to FnFetchHDU. Any other tag returns the array unset.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        '------------------------------------------------------------------------------------------------------
        'Purpose    : Fetches the record details based on the incoming parameters through
        '             FnFetchDetls() and FnFetchHDU()
        '
        '------------------------------------------------------------------------------------------------------
        Try
            Dim strArrMsg(2) As String

            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                ' Validation failure returns the validator's own array, so FnFetchDetls is not
                ' called.
                Case "V", "M"
                    strArrMsg = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strArrMsg(0) = "-1" Then
                        strArrMsg = FnFetchDetls(XMLStr)
                    End If
                ' These tags load from drafts or the queue by HDU_PK_ID rather than by key fields.
                Case "G", "U", "H"
                    strArrMsg = FnFetchHDU(XMLStr)
            End Select

            Return strArrMsg
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Prints the voucher list for this record. It fills two parameter rows in a control dataset,
    ''' runs business-rule validation unless AllowOverride is True, resolves each report parameter
    ''' into a name=value string, obtains the report URL, and returns it in TBLCONTROLDEF.URL with a
    ''' P010 message naming the FASTxnID.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim strReceiptNum As String
        Dim b As String
        Dim ReportName As DataSet
        Dim ds As DataSet
        Dim d1 As DataSet
        Dim URL As String
        Dim strValDt As String
        Dim strArrParam() As String
        Dim strDbfld() As String
        Dim strHDbName() As String
        Dim strArrTmp2() As String
        Dim strBankName As String
        Dim strArrTmp1() As String
        Dim strTablename() As String

        Dim MstGroup As String
        Dim strArrBrValid() As String

        ' ReDim (3) gives four slots. The other arrays get three.
        ReDim strArrParam(3)
        ReDim strDbfld(2)
        ReDim strHDbName(2)
        ReDim strArrTmp1(2)
        ReDim strTablename(2)
        ReDim strArrTmp2(2)
        ReDim strArrBrValid(2)

        URL = ""
        ReportName = New DataSet
        ds = New DataSet
        d1 = New DataSet

        Dim strErrMessage As String
        Dim strArrTmp(2) As String
        Try
            ' Parsed again because FnSetToDB's parse is not shared with this call path's locals.
            ' The session fields are then refreshed.
            Call objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' Only print reads the browser language, so messages appended here and later in this
            ' request use it.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            Dim dtDate As Date
            ' This local shadows the field of the same name, so the field keeps its earlier value.
            Dim strBrId As String

            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strConn = objBConfg.GetCnStr
            ' Uses the strUnqID set by FnSetToDB, because this method does not rebuild the key.
            Call objTxn.FuncCreateConnection(strUnqID, strConn)


            Dim ReportCode As String
            ' Report code whose parameter list is fetched below.
            ReportCode = "VchrLst"

            Dim Strxml1 As String
            Dim StrParam As String
            Dim dsRepParam As DataSet

            ' The whole screen is serialised as input for the business-rule validation.
            Strxml1 = objTTDepr.FnDSToXML(dsOM)

            Dim dsVchLst As New DataSet

            ' The XML held in TBLCONTROL's second column (index 1) becomes the control set. Rows 0
            ' and 1 must both exist, because both are written below.
            dsVchLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsVchLst.Tables(0).TableName = "TBLCONTROL"
            ' The added columns hold the voucher-list filter values that the "D" parameters read
            ' by name.
            dsVchLst.Tables(0).Columns.Add("VchrDt")
            dsVchLst.Tables(0).Columns.Add("VchrType")
            dsVchLst.Tables(0).Columns.Add("FromDate")
            dsVchLst.Tables(0).Columns.Add("OptionType")
            dsVchLst.Tables(0).Columns.Add("ToDate")
            dsVchLst.Tables(0).Columns.Add("FromNo")
            dsVchLst.Tables(0).Columns.Add("ToNo")

            ' Both rows get the same values: business date, type "JVP", option "ALL", and the
            ' FASTxnID as the from-number.
            dsVchLst.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsVchLst.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsVchLst.Tables(0).Rows(0).Item("FromDate") = ""
            dsVchLst.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsVchLst.Tables(0).Rows(0).Item("ToDate") = ""
            dsVchLst.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsVchLst.Tables(0).Rows(0).Item("ToNo") = ""

            dsVchLst.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsVchLst.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsVchLst.Tables(0).Rows(1).Item("FromDate") = ""
            dsVchLst.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsVchLst.Tables(0).Rows(1).Item("ToDate") = ""
            dsVchLst.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsVchLst.Tables(0).Rows(1).Item("ToNo") = ""

            ' The Boolean is compared with the string "True" by conversion, so validation runs
            ' only when AllowOverride is False.
            If Not AllowOverride = "True" Then
                strArrBrValid = objbr.FnBrValidation(strMnuID, Strxml1, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strArrBrValid(0) = "-1"
            End If

            ' A status of 0 from validation returns the validator's array at once, and no report
            ' is produced.
            If strArrBrValid(0) = 0 Then
                Return strArrBrValid
            End If

            ' Reset so that a status from the validator cannot leak into the reply.
            strArrBrValid(0) = "-1"

            ' Fetches the ordered parameter list for the report. A status other than "-1" ends
            ' with V002.
            strArrTmp2 = objReports.FnGetParamByOrder(strUnqID, ReportCode)

            If strArrTmp2(0) = "-1" Then

                dsRepParam = objTTDepr.FnXMLToDS(strArrTmp2(1), "")
                ' Three arrays, each sized to the number of parameters.
                Dim paramname(dsRepParam.Tables(0).Rows.Count - 1), strTblNm(dsRepParam.Tables(0).Rows.Count - 1), strFldNm(dsRepParam.Tables(0).Rows.Count - 1) As String

                For i As Integer = 0 To dsRepParam.Tables(0).Rows.Count - 1
                    paramname(i) = dsRepParam.Tables(0).Rows(i).Item("ParameterName")
                    strTblNm(i) = dsRepParam.Tables(0).Rows(i).Item("ParamTblName")
                    strFldNm(i) = dsRepParam.Tables(0).Rows(i).Item("ParameterField")
                    ' ParamSection is read into Strxml1, reusing the variable that held the screen
                    ' XML, and picks the source of the value.
                    Strxml1 = dsRepParam.Tables(0).Rows(i).Item("ParamSection")

                    ' "D" reads a field from the control set through FnGetFldValues. For example,
                    ' parameter "FromNo" on table TBLCONTROL, field FromNo, with FASTxnID "55"
                    ' becomes "FromNo=55".
                    If Strxml1 = "D" Then

                        paramname(i) = paramname(i) & "=" & FnGetFldValues(dsVchLst, strTblNm(i), strFldNm(i))

                    ElseIf Strxml1 = "H" Then

                        ' "H" takes the value of the named session entity.
                        paramname(i) = paramname(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strFldNm(i))

                    ElseIf Strxml1 = "X" Then

                        ' "X" appends strBankName.
                        paramname(i) = paramname(i) & "=" & strBankName

                    ElseIf Strxml1 = "V" Then

                        ' "V" uses the fixed value stored with the parameter definition.
                        paramname(i) = paramname(i) + "=" + dsRepParam.Tables(0).Rows(i).Item("ParamValue")
                    End If
                Next
                ' The connection is released before the report call, and the Finally block closes
                ' it again.
                Call objTxn.FuncCloseConnection(strUnqID)

                ' The report engine receives the name=value array and returns a URL.
                URL = objViewReport.ViewReport(strUnqID, ReportCode, strUsrID, paramname, Nothing, Nothing)
                strArrTmp2(0) = "-1"

                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = URL
                strReceiptNum = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                ' The P010 message carries the literal text "Receipt Number" followed by the
                ' FASTxnID.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNum, "")
                strArrTmp2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                ' With no parameters found, the reply is status "0" plus V002.
                strArrTmp2(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                strArrTmp2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strArrTmp2
        Finally
            ' There is no Catch, so exceptions propagate after the connection is closed.
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Returns row 0's value of FieldName from the first table named TableName. A blank value
    ''' becomes the literal "Null". When no table matches, the function returns Nothing.
    ''' </summary>
    Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim StrFldVal As Object
        Dim TblCount As Integer
        Try
            ' Tables are matched by exact name in order, and the first match wins.
            For TblCount = 0 To Ds.Tables.Count() - 1
                If Ds.Tables(TblCount).TableName = TableName Then
                    StrFldVal = Ds.Tables(TblCount).Rows(0).Item(FieldName)
                    ' Blank or whitespace-only values become "Null" so that the name=value pair is
                    ' never empty.
                    If Len(Trim(StrFldVal)) = 0 Then
                        StrFldVal = "Null"
                    End If
                    FnGetFldValues = StrFldVal
                    Exit Function
                End If
            Next
        Catch Expe As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads a stored record for V or M. V fills the grid from the transaction tables and sets the
    ''' record-status entities. M loads the queued version through FnChkRtnDS, both when the select
    ''' succeeds and when it returns "0". The callee's status is then mapped to the reply: "-1"
    ''' success, "6" P009, slot 2 "0" passed through, and anything else P019 (V) or V017.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        '-----------------------------------------------------------------------------------
        'Purpose    : Fetches the  IBT FAS and UnAtuh details when the Operation is : [View/Modify]
        '-----------------------------------------------------------------------------------
        Try

            Dim dsMiscTxn As DataSet
            Dim strIBTNo, strFasTxnID As String
            Dim strArrFaTran() As String
            Dim strArrTran() As String
            Dim strArrMsg(2) As String
            Dim strBusnDt As String

            ReDim strArrMsg(2)
            ReDim strArrTran(2)
            dsMiscTxn = New DataSet
            With objDAL

                Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' Marked here although this path begins no transaction.
                strTxnFlg = "Y"
                ' A blank IBT number is normalised to "0" so the key matches the one used when
                ' saving.
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If

                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strFasTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                ' Selects by FASTxnID and business date, with Nothing for the fourth key argument
                ' and "0" as the last.
                strArrTran = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFasTxnID, Nothing, strBusnDt, "0")
                If strArrTran(0) = "-1" Then

                    ' V shows the committed data.
                    If strOPRTN = "V" Then
                        dsMiscTxn = objTTDepr.FnXMLToDS(strArrTran(1), "")

                        dsMiscTxn.Tables(0).TableName = "ITEMDET"

                        ' The header-level columns are dropped before the rows become grid XML, as
                        ' in the IBT fetch.
                        dsMiscTxn.Tables(0).Columns.Remove("FASTxnID")
                        dsMiscTxn.Tables(0).Columns.Remove("BusnDt")

                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsMiscTxn)

                        ' Key used to read the record-status entities for view.
                        strScrMVal = strIBTNo & "|" & strFasTxnID & "|" & strBusnDt
                        ' Fills ColnEntVar with the record's status, passing "Y" and "N" flags.
                        ' The entities are serialised just below.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strArrTran(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    ElseIf strOPRTN = "M" And strArrTran(0) = "-1" Then
                        ' M edits the queued version, which holds the full screen XML stored at
                        ' save time.
                        strScrMVal = strIBTNo & "|" & strFasTxnID & "|" & strBusnDt
                        strArrTran = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strArrTran(0) = "-1" Then
                            ' Parses the queued entry and replaces dsOM with it, keeping the
                            ' current HDU_PK_ID.
                            strArrTran = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrTran(1), ""), XMLstr)

                        End If

                    Else
                        ' Other tags get V038, with slot 2 "0" so the mapping below passes the
                        ' failure through.
                        strArrTran(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        strArrTran(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strArrTran(2) = "0"

                    End If
                ElseIf strOPRTN = "M" And strArrTran(0) = "0" Then
                    ' When the select finds nothing, M still tries the queue under the same key.
                    strScrMVal = strIBTNo & "|" & strFasTxnID & "|" & strBusnDt
                    strArrTran = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strArrTran(0) = "-1" Then
                        strArrTran = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrTran(1), ""), XMLstr)
                    End If

                End If
            End With

            ' The callee's status is mapped into the reply as described for this method.
            If strArrTran(0) = "-1" Then
                strArrMsg(0) = "-1"
                strArrMsg(1) = strArrTran(1)
            ElseIf strArrTran(0) = "6" Then
                ' Status "6" is reported as P009.
                strArrMsg(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strArrTran(2) = "0" Then
                ' Slot 2 "0" means the callee already built its reply, which is passed on as a
                ' failure.
                strArrMsg(0) = "0"
                strArrMsg(1) = strArrTran(1)
            Else
                strArrMsg(0) = "0"

                ' V and M report "not found" with different messages.
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")

                End If
                strArrMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchDetls = strArrMsg
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads a screen from drafts (G) or the approval queue (U) by HDU_PK_ID and hands it to
    ''' FnChkRtnDS. An empty ID gives status "0" with the incoming XML. Any non "-1" result gets
    ''' Err012, Err013 or Err011 for G, H or U respectively.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()

        Try
            Dim dtbHdr, dtbCtrl, dtbCtrlDef, dtbFasTran As DataTable
            Dim strArrDraft() As String
            Dim dsMiscTxn As DataSet
            Dim dsUnAuth As DataSet
            Dim strArrTran() As String

            ReDim strArrDraft(2)
            ReDim strArrTran(2)

            dsMiscTxn = New DataSet
            dsUnAuth = New DataSet
            dtbHdr = New DataTable(strTNameHdr)
            dtbCtrl = New DataTable("TBLCONTROL")
            dtbCtrlDef = New DataTable("TBLCONTROLDEF")
            'FASDayTrans dt
            dtbFasTran = New DataTable("FAS_tDayTrans")

            Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The ID the screen sent decides which stored record is loaded.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"

            ' H has no load step, so its status stays unset and it always reaches the Err013
            ' branch.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ' The stored draft is parsed and then replaces dsOM.
                    strArrDraft = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strArrDraft(0) = "-1" Then
                        strArrDraft = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrDraft(1), ""), XMLstr, strOPRTN)

                    End If

                ElseIf strOPRTN = "U" Then

                    ' Reads the queue entry by its own ID rather than by strScrMVal.
                    strArrDraft = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)

                    If strArrDraft(0) = "-1" Then
                        strArrDraft = FnChkRtnDS(objTTDepr.FnXMLToDS(strArrDraft(1), ""), XMLstr, strOPRTN)

                    End If

                ElseIf strOPRTN = "H" Then

                End If
            Else
                ' Without an ID, the incoming XML is kept and the error below is appended.
                strArrDraft(0) = "0"
                strArrDraft(1) = XMLstr
            End If

            ' On success, slot 1 already holds the XML FnChkRtnDS produced.
            If strArrDraft(0) = "-1" Then


            Else
                If strOPRTN = "G" Then
                    ' The error is appended and the screen re-serialised in place of slot 1.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strArrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchHDU = strArrDraft
        Catch
            Throw
        End Try
    End Function


    '-----------------------------------------------------------------------------------
    'Purpose    : This function is called under ConfirmTrans/PrintTrans
    '             [ It just unauths the record in UnAuth_iTran.Fast txn
    '             gets inserted if it is not a case of Self Approval ie. 
    '             strChkApprv(0)<>"0"] But,the FASTxnID does not get updated
    '             in the table tMiscTxnHdr]
    '
    'Date       	: August 26 2008
    '-----------------------------------------------------------------------------------

    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, _
        ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        ' Writes or updates this record's entry in the approval queue under strMnuID and
        ' strScrMVal. MC updates an existing entry, and otherwise inserts. When a parent menu is
        ' set and it has no entry, the parent entry is inserted first, and the record's own entry
        ' is inserted only if that succeeds. Any failed insert sets status "0".
        Try
            Dim strArrTmp1() As String

            Dim strArrTmp() As String

            ReDim strArrTmp(2)
            ReDim strArrTmp1(2)
            With objUnAuth
                ' Initialises the queue component before any fetch or insert.
                .FuncInitComp()
                ' Only MC may update an existing entry. Every other tag always inserts.
                If Oprtn = "MC" Then
                    ' A "0" fetch means no entry exists yet, so one must be inserted.
                    strArrTmp1 = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strArrTmp1(0) = "0" Then
                        ' With a parent menu, the parent's entry is checked and created first
                        ' under the same key.
                        If _ParentMnuId <> "" Then
                            strArrTmp1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strArrTmp1(0) = "0" Then
                                ' The parent entry stores ParentXML, not this screen's XML.
                                strArrTmp1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld,
                                                                  strUsrID, strLogDtTime, _ParentXML)
                                If strArrTmp1(0) = "-1" Then

                                    ' The record's own entry is inserted only after the parent
                                    ' insert succeeds. A failure sets status "0" and the caller
                                    ' rolls back.
                                    strArrTmp1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID,
                                                                      strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If strArrTmp1(0) <> "-1" Then

                                        strArrTmp1(0) = "0"
                                    End If
                                Else
                                    ' A failed parent insert skips the record's own insert.
                                    strArrTmp1(0) = "0"
                                End If
                            Else
                                ' When the parent entry already exists, only the record's own
                                ' entry is inserted.
                                strArrTmp1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strArrTmp1(0) <> "-1" Then

                                    strArrTmp1(0) = "0"
                                End If
                            End If
                        Else
                            strArrTmp1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strArrTmp1(0) <> "-1" Then

                                strArrTmp1(0) = "0"
                            End If
                        End If
                    Else
                        ' An existing entry is updated in place with the new XML. ModBy and ModDt
                        ' carry the user and the log time from FnSetMiscTran.
                        strArrTmp1 = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' The non-MC path follows the same parent-first insert rule.
                    If _ParentMnuId <> "" Then
                        strArrTmp1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strArrTmp1(0) = "0" Then
                            strArrTmp1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld,
                                                              strUsrID, strLogDtTime, _ParentXML)
                            If strArrTmp1(0) = "-1" Then

                                strArrTmp1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strArrTmp1(0) <> "-1" Then

                                    strArrTmp1(0) = "0"
                                End If
                            Else
                                strArrTmp1(0) = "0"
                            End If
                        Else
                            strArrTmp1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strArrTmp1(0) <> "-1" Then

                                strArrTmp1(0) = "0"
                            End If
                        End If
                    Else
                        ' Without a parent menu, a single insert of the record's own entry is
                        ' made.
                        strArrTmp1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If strArrTmp1(0) <> "-1" Then

                            strArrTmp1(0) = "0"
                        End If
                    End If
                End If
            End With
            ' The caller appends E002 when slot 0 is "0".
            FnSetUnAuthorize = strArrTmp1
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction. It inserts when HDU_PK_ID is empty
    ''' and otherwise updates that draft, then commits with P005 or rolls back with P026. It closes
    ''' the connection itself, and FnSetToDB's Finally closes it again.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        '-----------------------------------------------------------------------------------
        'Purpose    : Inserts Or Updates the Draft record of new Misc trans .
        '
        'Date       : Mar 25,2009
        '-----------------------------------------------------------------------------------

        Try
            Dim strDrftID, strArrTmp(2), DftDet As String

            Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft body is the full dsOM, so loading it back through FnChkRtnDS restores
            ' every table.
            DftDet = objTTDepr.FnDSToXML(dsOM)
            ' Same key format as the save path, for the draft's screen key.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' Begun after the key is built and before the write. strTxnFlg lets the Catch roll
            ' back.
            Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            ' An empty ID means the draft has never been saved.
            strDrftID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            With objDrafts
                ' Insert records the menu, key and creator. Update changes only the body and the
                ' display value of the existing draft.
                If strDrftID = "" Then
                    strArrTmp = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, _
                    strDispFld, DftDet, strUsrID, strLogDtTime)
                Else
                    strArrTmp = .FnUpdateDraft(strUnqID, strDrftID, strDispFld, DftDet, strUsrID, strLogDtTime)
                End If
            End With

            ' Commit and rollback both re-serialise the screen with their message.
            If strArrTmp(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strArrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strArrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' Closed here after commit or rollback, so FnSetToDB's close runs on an already closed
            ' key.
            objTxn.FuncCloseConnection(strUnqID)
            Return strArrTmp
        Catch
            ' Rolls back only if the transaction was begun before the exception.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Replaces dsOM with the dataset stored inside a draft or queue row, whose XML sits in the
    ''' first cell. It keeps the HDU_PK_ID the screen sent, and for M, U and H loads the
    ''' record-status entities. An empty input DS leaves the array unset, which callers treat as
    ''' failure.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, _
        ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim dsTemp As New DataSet
        Dim strHDU_PK_ID As String
        Dim strArrTmp(2) As String
        Try
            'XML String Parsing
            Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Captured before dsOM is replaced, so the loaded screen keeps the ID the caller is
            ' working on.
            strHDU_PK_ID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Both a table and a row are required before the first cell is read.
            If (DS.Tables.Count > 0 AndAlso DS.Tables(0).Rows.Count > 0) Then

                Dim strDSXml As String

                ' The stored row's first column holds the saved screen XML.
                strDSXml = DS.Tables(0).Rows(0)(0)
                DS = New DataSet
                DS = objTTDepr.FnXMLToDS(strDSXml, "")

                ' An empty stored XML gives status "0" and the unchanged screen.
                If (DS.Tables.Count > 0) Then
                    If (DS.Tables(0).Rows.Count > 0) Then


                        dsOM = New DataSet
                        ' The copy becomes the working screen, and every table of the saved state
                        ' replaces the parsed request.
                        dsOM = DS.Copy()
                        ' For example, if the screen sent "K1", the loaded data carries "K1"
                        ' whatever ID it was stored with.
                        dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHDU_PK_ID
                        strArrTmp(0) = "-1"


                        'set the statin for the held items
                        If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                            ' For U the key is rebuilt from the loaded data. For M and H the
                            ' current strScrMVal is kept.
                            If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                        End If
                        strArrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' A stored document with no rows is reported as "0".
                        strArrTmp(0) = "0"
                        strArrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                Else
                    strArrTmp(0) = "0"
                    strArrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

            End If
            ' Returns the array as set above.
            Return strArrTmp
        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Creates the TransactionDetails table that FnBuildFASRecs fills. It must run before each
    ''' build, because rows are indexed from 0.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Dim dtmColColln As DataColumnCollection
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")


            dtmColColln = DsFas.Tables(0).Columns
            With dtmColColln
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

        Catch exc As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds one FAS row per grid line, with the voucher type and source "CRVSO", the session
    ''' business date as availability date and the branch currency. It returns the table as
    ''' attribute XML.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim strArrMessage() As String
            Dim dtmRow As DataRow

            For i As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                dtmRow = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(dtmRow)
                ' Rows(i) is the row just added only because FnInitDSForFAS started the table
                ' empty.
                With DsFas.Tables(0).Rows(i)

                    .Item("OprtngBrID") = strBrId
                    ' The voucher number is left empty, and "CRVSO" appears as both VchType and
                    ' InitFrom.
                    .Item("VchType") = "CRVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    ' The availability date is the session business date, while the value date
                    ' comes from the line.
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(i).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(i).Item("CrAmt")
                    ' Every line uses the branch currency from the session, not the line's
                    ' TxnCyID.
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("InitFrom") = "CRVSO"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With

            Next

            ' Both the debit and credit amounts are sent on each line, with TxnType telling the
            ' side.
            FnBuildFASRecs = objTTDepr.FnXMLInAttrFrmt(DsFas)

            Return FnBuildFASRecs
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the next value of a sequence without committing it through SetNextValue. When the
    ''' reply has no rows, the function returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, _
        ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsGen, dsSet As New DataSet
            Dim strGeneratedID As String
            With objSeqGen
                ' The sequence reply is XML, parsed to read the Value column.
                dsGen = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If (dsGen.Tables.Count > 0) _
                    AndAlso (dsGen.Tables(0).Rows.Count > 0) Then

                    strGeneratedID = dsGen.Tables(0).Rows(0).Item("Value")
                    FnGenID = strGeneratedID
                    Exit Function
                End If
            End With

        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Submits strCurVal to the sequence through SetNextValue. If the reply reports a change
    ''' ("Changed" not "0"), the returned value wins; otherwise strCurVal is kept.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, _
        ByVal strCurVal As String, ByVal strPurpose As String, _
        ByVal strBrID As String)
        Try
            Dim dsGen, dsSet As New DataSet
            Dim strGeneratedID As String
            With objSeqGen
                ' An empty string goes in the fourth argument, as in FnSetAutoNum.
                dsSet = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsSet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strGeneratedID = dsSet.Tables(0).Rows(0).Item("Value")
                Else
                    strGeneratedID = strCurVal
                End If

                FnSetID = strGeneratedID
            End With

        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Draws a number from a sequence in two steps: GetNextValue proposes a value, and SetNextValue
    ''' records it. For example, a proposal of "100" and a reply with Changed "1" and Value "101"
    ''' give "101". With Changed "0" the result is "100". When no value is proposed, the result is
    ''' Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsGen, dsSet As New DataSet
            Dim strGeneratedID As String

            With objSeqGen
                'Step I : Call GetNextValue to fetch the number
                dsGen = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                ' Both a table and a row must exist before the proposed value is read.
                If (dsGen.Tables.Count > 0) _
                    AndAlso (dsGen.Tables(0).Rows.Count > 0) Then

                    'Step II : Fetch returned value
                    strGeneratedID = dsGen.Tables(0).Rows(0).Item("Value")

                    'Step III : Call SetNextValue
                    dsSet = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strGeneratedID, strPurpose, "", strBrID), "")

                    'Step IV : Check result
                    If dsSet.Tables(0).Rows(0).Item("Changed") = "1" Then
                        ' Only "1" takes the value returned by SetNextValue. Any other flag keeps
                        ' the proposed value.
                        FnSetAutoNum = dsSet.Tables(0).Rows(0).Item("Value")
                        Exit Function
                    Else
                        FnSetAutoNum = strGeneratedID
                        Exit Function
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a String column to the first table when missing, then writes ItmVal to every
    ''' row. An empty ItmVal only ensures the column exists and leaves existing values alone.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, _
                                    ByVal ItmName As String, ByVal ItmVal As String)
        Dim intRcnt As Integer
        'Check if the column exists, if it doesn't, add the column
        Try
            ' The column is added before the loop so that writes by name cannot fail.
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            'Assign the values
            For intRcnt = 0 To DSet.Tables(0).Rows.Count - 1
                ' Empty values are skipped row by row.
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intRcnt).Item(ItmName) = ItmVal.ToString()
                End If

            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail set for an approval entry from the menu, branch, group ID,
    ''' business date, log date and user, and returns it as XML.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim dsRow As DataRow
            Dim ColColln As DataColumnCollection
            Dim strXMLStr As String
            Dim strArrTmp1(2) As String
            dsApproval = New DataSet

            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                ColColln = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With

            With ColColln
                .Add("ScrID", Type.GetType("System.String"))
                .Add("OprtnID", Type.GetType("System.String"))
                .Add("SetlmntID", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("UIMapID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
            End With

            Dim dsApvlRow As DataRow = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(dsApvlRow)
            ' The name set above as DETAIL is replaced here, so the XML root is NewDataSet.
            dsApproval.DataSetName = "NewDataSet"
            With dsApproval.Tables(0).Rows(0)
                ' The menu ID fills the ScrID column, and the group ID fills InsGrpID.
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

            strXMLStr = objTTDepr.FnDSToXML(dsApproval)

            FnRtnXMLForApprvl = strXMLStr
            Exit Function

        Catch Exc As Exception
            Throw
        End Try
    End Function


    '------------------------------------------------------------------------------------------------------------
    ' This function is calling by FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String,
    'This Function is use for make the invisible of Task name field.
    '--------------------------------------------------------------------------------------------

    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet

        ' For tags "N" and "NC", sets evTASKNAME to strTaskGrp followed by HideKeyFlds and returns
        ' the dataset unchanged. strTaskGrp is never assigned, and concatenating Nothing adds
        ' nothing, so the value is just HideKeyFlds.
        Dim strTaskGrp As String
        Try

            Dim Tname As String = "INT_tMiscTxnDet"
            ' The parameter dsOM shadows the field of the same name. Only the entity collection is
            ' changed.
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                Call objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskGrp & "HideKeyFlds")
            End If
            ' The same dataset object is returned, so the caller's assignment keeps dsOM as it
            ' was.
            FnSetTaskGrp = dsOM

            Exit Function

        Catch Exc As Exception
            Throw
        End Try
    End Function

End Class
