' Handles a screen that records a batch of miscellaneous ledger entries as one instrument group.
' Each public entry point unpacks the incoming screen XML into dsOM and the entity-variable
' collection ColnEntVar, rebuilds the connection key strUnqID, and dispatches on the operation tag
' read from evOprtnTag. Saves go from FnSetToDB through FnConfirm to FnSetMiscTran. FnSetMiscTran
' resets the working datasets, calls the FnBuild helpers to turn the header and grid rows into
' header, detail, ledger and FAS XML, and passes them to the data layer and the ledger posting in
' one repeatable-read transaction, then writes pending-approval entries. All methods share
' class-level fields (strOPRTN, strUnqID, strIGrp, intFinVal, dsOM and the working datasets), so
' an instance serves one request at a time and the Init helpers must run before their matching
' Build helpers. Results are string arrays: element 0 is "-1" on success, and element 1 is the
' re-serialised screen XML with any appended messages.
Imports WELNONO
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Xml
Imports System.IO
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.FAS.BL.BL_MiscTrans_BRV_bulk
Imports WELNONO.FAS.DAL.DAL_MiscTrans_BRV_bulk

Public Class OM_MiscTrans_BRV_bulk

#Region "REGION DECLARATION"

    'Objects Creation
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_BRV_bulk
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_BRV_bulk
    Dim objILP As New clsInstLdgrPosting
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report
    ''' <summary>
    ''' Working copy of the screen's tables (INT_tMiscTxnHdr, INT_tMiscTxnDet, TBLCONTROL,
    ''' TBLCONTROLDEF and others). Almost every method reloads it from the XML it receives, edits
    ''' rows in place and serialises it back with FuncSetXMLString, so it always holds the most
    ''' recently parsed message.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity-variable collection filled by FuncGetXMLString. FnRtnEntColValue reads request
    ''' context from it (user, menu, branch, dates), FnChngEntColValues writes status values back,
    ''' and FuncSetXMLString serialises it with dsOM.
    ''' </summary>
    Dim ColnEntVar(), ColnEntVar1() As Collection
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg becomes "Y" once a method starts a transaction or a fetch. Catch blocks in
    ''' FnSetMiscTran and FnSetDraft check it before calling rollback. No code here sets it to
    ''' anything else, so after the first such call it stays "Y" for the life of the instance.
    ''' </summary>
    Dim strTxnFlg, strKeyID, strConn, StrErrMsg, XMLSchema, strMsgs As String
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID, strLogDt, strLogDtTime As String
    ''' <summary>
    ''' strUnqID is user id + menu id + request timestamp. objTxn keys connections and transactions
    ''' by this string, and every data-layer call receives it so all calls in one request share one
    ''' connection.
    ''' </summary>
    Dim strUnqID, strTNameHdr, strTNameDet, strBrId, strOprBrID, strDispFld, strCyId As String
    Dim DsFas As New DataSet, strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New XmlDocument
    ''' <summary>
    ''' strIGrp is the instrument-group id for the record being saved. FnBuildMiscTxnHdrDS sets it;
    ''' FnBuildHdrDS, FnBuildDelXMl, FnSetMiscTran and FnRtnXMLForApprvl read it afterwards, so the
    ''' header builder must run first.
    ''' </summary>
    Dim strTxnId, StrVchId, strIGrp, strBusnsDt As String
    ''' <summary>
    ''' Templates for the ledger header and detail rows, created by FnInitOwnHdrDS and
    ''' FnInitOwnDetlDS. The ledger builders add one row at a time, serialise it and remove it, so
    ''' the tables are empty between iterations.
    ''' </summary>
    Dim dsOwnHdr, dsOwnDet As DataSet
    Dim dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS before it numbers new rows. FnBuildHdrDS
    ''' starts its own counter from this value, so the detail builder must run before it.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Composite record key "IBTNo|FASTxnID|BusnDt", used for unauthorised-queue and draft entries.
    ''' For example, IBTNo "0" and FASTxnID "123" produce "0|123|" followed by the business date.
    ''' </summary>
    Dim strScrMVal As String = ""

    ''' <summary>
    ''' Schema passed to FuncGetXMLString each time a message is parsed, and copied to the
    ''' business-logic object before validation.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption text copied to objBL and objILP before they run validation or ledger posting.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property
    ''' <summary>
    ''' When set, FnSetUnAuthorize also creates an unauthorised-queue entry under this parent menu
    ''' if none exists yet.
    ''' </summary>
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
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' Screen XML stored with the parent-menu queue entry that FnSetUnAuthorize inserts.
    ''' </summary>
    Dim _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region

#Region "BRV GEN FNs"

    ''' <summary>
    ''' Loads data for the screen. Tag "N" prepares a new record with default GL values and, if an
    ''' IBT number was given, loads its detail grid. Tags V, M, H, G and U go to FnView. After a
    ''' successful load of an existing record, the record's modification status is copied into the
    ''' entity variables.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strResult(2), StrDBData(2), DetGridData() As String
            Dim strChkRecStat(2) As String, StrCompDR(2) As String
            Dim strIBTNo, strBusnDt As String
            Dim dsFASData As New DataSet

            ' Parsing fills ColnEntVar and dsOM, which every later line in this method reads.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, Me.XMLSchema)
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
            ' Using the same key to open the connection here and to close it in Finally keeps them
            ' paired even when an exception is thrown.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBT number is stored as "0", so the "<> "0"" test further down means an IBT
            ' number was actually supplied.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "N"
                    ' A new record starts with FASTxnID "0". The instrument amount is copied into
                    ' TBLCONTROL's DrAmt before defaults are fetched.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("InstrAmt")
                    ' If the GL-head lookup returns "-1", element 1 holds XML whose first row
                    ' supplies TxnType, PrdID, GlHeadID, AcctID and OptnTypeID for the first
                    ' detail row. On any other result the record is returned without defaults and
                    ' marked "0".
                    StrCompDR = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If StrCompDR(0) = "-1" Then
                        dsFASData = objTTDepr.FnXMLToDS(StrCompDR(1), "")
                        dsFASData.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsFASData.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsFASData.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsFASData.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsFASData.Tables("ITEMDET").Rows(0).Item("AcctID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsFASData.Tables("ITEMDET").Rows(0).Item("OptiontypeId")
                        strResult(0) = "-1"
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        strResult(0) = "0"
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' Once an IBT number is present, strResult is replaced by the key-field
                    ' validation result. If validation fails, that failure is returned unchanged
                    ' and the record-status block below is skipped.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        strResult = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

                        If strResult(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            Dim objDAL1 As WELNONO.FAS.DAL.DAL_MiscTrans_BRV_bulk = objDAL
                            ' The IBT lookup is keyed on the IBT number and the header business
                            ' date. When it succeeds, its rows become the detail grid.
                            DetGridData = objDAL1.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)

                            If DetGridData(0) = "-1" Then
                                dsFASData = objTTDepr.FnXMLToDS(DetGridData(1), "")
                                dsFASData.Tables(0).TableName = "ITEMDET"
                                ' FASTxnID and BusnDt are removed so the grid XML holds only
                                ' per-row fields; the header row already carries both values.
                                dsFASData.Tables(0).Columns.Remove("FASTxnID")
                                dsFASData.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsFASData)
                                strResult(0) = "-1"
                                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                strResult(0) = "0"
                                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                            objDAL1 = Nothing
                        End If
                    Else
                        strResult(0) = "-1"
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "V", "M", "H", "G", "U"
                    strResult = FnView(XMLStr)

            End Select

            ' The result XML is parsed again so dsOM matches what is sent back before the status
            ' fields are added.
            If strResult(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strResult(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    ' The status lookup uses the header's FASTxnID. When it returns "-1", the
                    ' SendToEdit, LstModBy and LstModDt values of its first row are written into
                    ' the entity variables that the screen reads.
                    strChkRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)

                    If strChkRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strChkRecStat(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                strResult(0) = "-1"
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strResult
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Handles the same save, draft and print tags as FnSetToDB. For the save tags it does not save
    ''' anything: element 0 is whatever FnFetchASLSRefNo returns for the header's FASTxnID, and
    ''' element 1 is that FASTxnID.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, Me.XMLSchema)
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

            ' The IBT number is normalised the same way as in FnFetchFrmDB, because FnSetMiscTran
            ' and FnSetDraft build strScrMVal from it.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"

                    strResult(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    strResult(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString

                Case "NF", "GF"
                    strResult = FnSetDraft(XMLStr)
                Case "P"
                    strResult = Fnprint(XMLStr, AllowOverride)

            End Select

            Return strResult

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Entry point for saving. The five save tags go to FnConfirm, NF and GF store a draft, and P
    ''' prints. Any other tag returns the empty three-element array without touching the database.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, Me.XMLSchema)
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
                    strResult = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strResult = FnSetDraft(XMLStr)
                Case "P"
                    strResult = Fnprint(XMLStr, AllowOverride)

            End Select

            Return strResult

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a saved record for tag "D" inside a single repeatable-read transaction. It commits
    ''' only when every step returns "-1"; otherwise it rolls back. Element 1 is always replaced by
    ''' the screen XML carrying the accumulated messages.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim strResult(2) As String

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
            ' The transaction begins before any checks, so the approval check and every delete
            ' below are read and written under the same transaction.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)


            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The key must match the one used when the record was queued, so the
            ' unauthorised-queue delete finds the same entry.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal &= dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""


            Select Case strOPRTN

                Case "D"

                    ' If FnMiscTxnApprvdChk returns "-1", the queue entry, the master rows and the
                    ' ledger entries are all deleted. Otherwise the send-to-edit check decides
                    ' whether only the queue entry and the master rows are deleted.
                    strResult(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If strResult(0) = "-1" Then

                        strResult = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strResult(0) = "-1" Then

                            strResult = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strResult(0) = "-1" Then

                                ' The ledger delete uses the header's FASTxnID and leaves the
                                ' fifth argument to its default. If it fails, its message replaces
                                ' StrErrMsg and the result becomes "0", which causes the rollback
                                ' below.
                                strResult = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), , "Y")
                                If strResult(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    strResult(1) = StrErrMsg
                                Else
                                    StrErrMsg = strResult(1)
                                    strResult(0) = "0"
                                End If

                            End If
                        End If
                    Else
                        strResult(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If strResult(0) = "-1" Then

                            strResult = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strResult(0) = "-1" Then

                                strResult = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strResult(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = strResult(1)
                                    strResult(0) = "0"
                                End If

                            End If
                        Else
                            ' When neither check passes, strResult(0) still holds the failed
                            ' send-to-edit result. Only the V099 message is added, and the
                            ' transaction rolls back below.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If
                    ' Commit or rollback happens only inside the "D" branch; no commit or rollback
                    ' is issued for any other tag.
                    If strResult(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If


            End Select

            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strResult

        Catch ex As Exception
            ' Rolls back before rethrowing, so a failure partway through the delete chain leaves
            ' no partial deletes.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles UI events by re-reading the operation tag and passing dsOM through FnSetTaskGrp. It
    ''' always reports "-1" with the re-serialised XML, and it opens no database connection.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim strResult(2), strTmpResult(2) As String
        Dim dsTemp As New DataSet

        Try

            strTmpResult(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            dsOM = FnSetTaskGrp(dsOM)

            strTmpResult(0) = "-1"
            strTmpResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strTmpResult

        Catch
            Throw

        Finally


        End Try

    End Function

    ''' <summary>
    ''' Seeds a blank screen. The branch, business date, branch currency and operating branch are
    ''' copied from the entity variables into the first detail, header and control rows. The
    ''' business date is also used as the detail's value date.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrResult(2) As String
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")


            StrResult(0) = "-1"
            StrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrResult


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a lookup list as XML. Whatever the purpose value is, it goes straight to
    ''' objDALBSy.FnRtnListItem with two empty collections, and the returned dataset is serialised
    ''' back to XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try

            Dim AssCol1 As New Collection
            Dim AssCol2 As New Collection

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
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, AssCol1, AssCol2)
            Return objTTDepr.FnDSToXML(dsOM)


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Validates before saving. strResult(0) starts at "-1", so tags A and R skip record
    ''' validation. For NC, MC and GC only a result of exactly "0" stops the save; any other value
    ''' moves on to FnSetMiscTran.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2) As String
            strResult(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strResult = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            If strResult(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or _
                strOPRTN = "A" Or strOPRTN = "R" Then

                    strResult = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If

            Return strResult
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Performs the save for NC, GC, MC, A and R. It stamps approval and audit fields on a header
    ''' copy, builds every XML payload, and then, within one transaction, writes the record, posts
    ''' ledger entries and updates the unauthorised queue and drafts. The single commit or rollback
    ''' is at the end, and element 0 of the result is "-1" or "0" to match.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            Dim dsTrnMst As New DataSet
            Dim dsTrnDet As New DataSet
            Dim strResult(2) As String
            Dim ArrRtn(2) As String
            Dim ArrChkApprv(2) As String
            Dim strFASRecsXML As String = ""
            Dim strFASDetXML As String = ""
            Dim strMiscTxnHdrXML, strMiscTxnDetXML As String
            Dim strDelRowsXML, strDelLdgrXML As String
            Dim strLdgrXML As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID is the draft or queue key the screen was loaded with. After a successful
            ' GC save it is used to delete that draft.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal &= dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' The header copy keeps only the header-side tables, and the builders read
            ' dsTranMst.Tables(0).Rows(0) as the header. The grid rows come from the XML held in
            ' TranDet_GrdXml.
            dsTrnMst = dsOM.Copy
            dsTrnDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            dsTrnMst.Tables.Remove("INT_tMiscTxnDet")
            dsTrnMst.Tables.Remove("TBLCONTROLDEF")
            dsTrnMst.Tables.Remove("TBLCONTROL")
            dsTrnMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                'Checking for the approval
                ArrChkApprv = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                ' A FnChkApprv result of "0" stamps the record as approved automatically and
                ' builds the FAS payloads now. Any other result leaves it waiting with SendToEdit
                ' "Y". In that case strFASRecsXML and strFASDetXML stay empty when they reach
                ' ledger posting.
                If ArrChkApprv(0) = "0" Then

                    FnAssignToDS(dsTrnMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTrnMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTrnMst, "APPROVE", "Y")
                    FnAssignToDS(dsTrnMst, "REJECT", "N")
                    FnAssignToDS(dsTrnMst, "SENDTOEDIT", "N")

                    ' Each FAS builder adds rows to a dataset that its Init call has just created,
                    ' so every Init must immediately precede its Build.
                    FnInitDSForFAS()
                    strFASRecsXML = FnBuildFASRecs(dsTrnMst, dsTrnDet)

                    'Build Det
                    FnInitFASDS()
                    strFASDetXML = FnBuildFASDet(dsTrnMst, dsTrnDet)

                Else
                    ' FnAssignToDS ignores empty values, so these two calls only make sure the
                    ' LSTAPPRVDBY and LSTAPPRVDDT columns exist for the header builders to read.
                    FnAssignToDS(dsTrnMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTrnMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTrnMst, "APPROVE", "N")
                    FnAssignToDS(dsTrnMst, "REJECT", "N")
                    FnAssignToDS(dsTrnMst, "SENDTOEDIT", "Y")
                End If


                FnAssignToDS(dsTrnMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTrnMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then

                FnAssignToDS(dsTrnMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTrnMst, "LSTMODDT", strLogDtTime)

                FnAssignToDS(dsTrnMst, "APPROVE", "N")
                FnAssignToDS(dsTrnMst, "REJECT", "N")
                FnAssignToDS(dsTrnMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then
                FnAssignToDS(dsTrnMst, "APPROVE", "Y")
                FnAssignToDS(dsTrnMst, "REJECT", "N")
                FnAssignToDS(dsTrnMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTrnMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTrnMst, "LSTAPPRVDDT", strLogDtTime)

                FnInitDSForFAS()
                strFASRecsXML = FnBuildFASRecs(dsTrnMst, dsTrnDet)

                'Build Det
                FnInitFASDS()
                strFASDetXML = FnBuildFASDet(dsTrnMst, dsTrnDet)

            End If

            ' Builder order matters here. The header builder sets strIGrp; the detail builder sets
            ' intFinVal and fills dsMiscDet with TxnIDs; the ledger builder then reads all three.
            FnInitializesDS()
            strMiscTxnHdrXML = FnBuildMiscTxnHdrDS(dsTrnMst, dsTrnDet)
            strMiscTxnDetXML = FnBuildMiscTxnDetDS(dsTrnMst, dsTrnDet)

            strLdgrXML = FnBuildHdrDS(dsTrnMst, dsTrnDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction begins only after the payloads are built, so the lookups and
                ' sequence calls made while building run before it starts.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)

                strTxnFlg = "Y"

                strResult = objDAL.FnInsertMiscTran(strUnqID, strMiscTxnHdrXML, strMiscTxnDetXML, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strResult(0) = "-1" Then

                    ' The key is rebuilt with the new group id so the queue entry and draft
                    ' deletion below refer to the record just inserted.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                    ' The new group id is written back into the screen, and every grid row is
                    ' marked "U", so a reloaded screen treats the rows as existing ones.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    FnAssignToDS(dsTrnDet, "GrdRecStatus", "U")

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTrnDet)

                    StrErrMsg = strResult(1)
                    'Approved and written into the DB

                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    ' The P023 message text has the new group id inserted as its parameter.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs)


                    'Create Lsas Msg
                    objILP.ScrXmlCaption = XMLCaption
                    ' New records post ledger entries with an empty delete payload and source
                    ' "MT". For entries that were not approved automatically, the FAS payloads are
                    ' empty.
                    strResult = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecsXML, strFASDetXML, "MT", strLang, StrErrMsg, AllowOverride)

                    ' After a GC save posts successfully, its draft is deleted. If that delete
                    ' returns "0", the P027 message is added and the "0" result causes a rollback
                    ' at the end.
                    If strOPRTN = "GC" And strResult(0) = "-1" Then
                        strResult = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strResult(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                        Else
                            strResult(1) = StrErrMsg
                        End If

                    ElseIf strResult(0) <> "-1" Then
                        StrErrMsg = strResult(1)
                    End If

                Else
                    StrErrMsg = strResult(1)
                End If


            ElseIf strOPRTN = "MC" Then


                ' Rows deleted on the screen arrive as a bare row fragment. The fragment is
                ' wrapped in NewDataSet so it can be parsed, and it is turned into ledger entries
                ' with status "WH".
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelRowsXML = ""
                    strDelLdgrXML = ""
                Else
                    strDelRowsXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    ' This reuses dsOwnHdr and dsOwnDet after FnBuildHdrDS has emptied them row by
                    ' row, so the delete builder also starts from empty tables.
                    strDelLdgrXML = FnBuildDelXMl(dsTrnMst, objTTDepr.FnXMLToDS(strDelRowsXML, ""))
                End If

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)

                strTxnFlg = "Y"

                strResult = objDAL.FnModifyMiscTran(strUnqID, strMiscTxnHdrXML, strMiscTxnDetXML, strDelRowsXML, _
                                                     strMnuID, strOPRTN, strLang, Xmlstr)

                If strResult(0) = "-1" Then

                    StrErrMsg = strResult(1)

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTrnDet)

                    objILP.ScrXmlCaption = XMLCaption
                    strResult = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strDelLdgrXML, strFASRecsXML, strFASDetXML, "MT", strLang, StrErrMsg, AllowOverride)
                    If strResult(0) <> "-1" Then
                        StrErrMsg = strResult(1)
                    End If

                Else
                    StrErrMsg = strResult(1)
                End If

            ElseIf strOPRTN = "R" Then
                ' The record is rejected in the unauthorised queue first. If that fails,
                ' strResult(0) is still unset, so it is not "-1" and the transaction rolls back at
                ' the end.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"

                ArrRtn = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If ArrRtn(0) = "-1" Then

                    strResult = objDAL.FnRejectMiscTran(strUnqID, strMiscTxnHdrXML, strMiscTxnDetXML, "", strMnuID, strOPRTN, strLang, Xmlstr)

                    StrErrMsg = strResult(1)

                End If
            ElseIf strOPRTN = "A" Then

                strDelRowsXML = ""
                strMsgs = ""
                Dim strPreAdvPayAmt As String
                Dim objUnAuth1 As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = objUnAuth
                Dim MsgID As String

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)

                strTxnFlg = "Y"
                ' FnApprove returning "1" continues with approval and posting. "2" adds P014 and
                ' is turned into "-1" so the transaction commits. "3", "4" and "5" add P007, V040
                ' or P008 and roll back.
                strResult = objUnAuth1.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                If strResult(0) = "1" Then

                    strResult = objDAL.FnApproveMiscTran(strUnqID, strMiscTxnHdrXML, strMiscTxnDetXML, strDelRowsXML, _
                                                            strMnuID, strOPRTN, strLang, Xmlstr)

                    If strResult(0) = "-1" Then
                        StrErrMsg = strResult(1)
                        'Create Lsas Msg
                        objILP.ScrXmlCaption = XMLCaption
                        strResult = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, "", strFASRecsXML, strFASDetXML, "MT", strLang, StrErrMsg, AllowOverride)

                    End If

                    ' The pre-advance payment check runs only after posting succeeds. When it
                    ' returns a non-"0" value in element 2, that value becomes the parameter of
                    ' the P042 message added below.
                    If strOPRTN = "A" AndAlso strResult(0) = "-1" Then
                        strPreAdvPayAmt = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("preadvpay")
                        strResult = objDAL.FnPreAdvancePayement(strUnqID, strMiscTxnHdrXML, strMiscTxnDetXML, strOPRTN, strPreAdvPayAmt) 'pre advance payment check

                    End If

                    If strResult(0) = "-1" Then

                        strMsgs = ""
                        If strResult(2) <> "0" Then
                            strMsgs = clsXMLMessage.FnAssgnMsgParam(strResult(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG")) 'pass parameter
                        End If

                        ' A successful approval removes the queue entry. If the removal fails,
                        ' E002 is shown and that result causes a rollback.
                        strResult = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strResult(0) = "-1" Then
                            MsgID = "P003"
                        Else
                            MsgID = "E002"
                        End If

                    Else
                        StrErrMsg = strResult(1)
                    End If

                ElseIf strResult(0) = "2" Then
                    MsgID = "P014"
                    strResult(0) = "-1"
                ElseIf strResult(0) = "3" Then
                    MsgID = "P007"
                ElseIf strResult(0) = "4" Then
                    MsgID = "V040"
                ElseIf strResult(0) = "5" Then
                    MsgID = "P008"
                End If
                objUnAuth1 = Nothing

                If MsgID <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, MsgID, "PROCESS", objTTDepr.FNReadResource(MsgID, strLang, "MSG"))
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                    End If
                End If

            End If

            ' After a successful insert or modify, the queue is updated. The FnChkApprv answer
            ' "0", which earlier stamped automatic approval, skips queueing here. MC always
            ' queues, and the full screen XML is stored.
            If (strResult(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC")) Then
                'Write Into Approval
                strResult = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strResult(0) = "-1" Or strOPRTN = "MC" Then
                    strResult = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' A queue write that returns "0" adds E002, and that "0" makes the transaction
                    ' roll back below.
                    If strResult(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    strResult(0) = "-1"
                End If

            End If


            ' This is the single commit or rollback point for every save path. Either way the
            ' caller receives the screen XML with all messages gathered so far.
            If strResult(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                ArrRtn(0) = "-1"
                ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                ArrRtn(0) = "0"
                ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ArrRtn

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Builds the one-row MiscTxnHdr XML. NC and GC get a new group id from the "IGRP" sequence of
    ''' strBrId. MC, A and R reuse the header's FASTxnID. The group id fills both InsGrpID and
    ''' FASTxnID, and each tag copies its own set of approval and audit fields.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim row As DataRow
            Dim DsAuthQ As New DataSet
            Dim dsLienID As New DataSet
            Dim strHdrDS As String


            'HdrDS
            row = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            ' The header template is emptied by FnInitMiscHdrDS, so this added row is Rows(0), the
            ' row the With block fills.
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(row)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                DsAuthQ = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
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

            ' Naming the dataset and table fixes the element names in the attribute-format XML
            ' that the data layer receives.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            strHdrDS = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)

            FnBuildMiscTxnHdrDS = strHdrDS
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Builds one MiscTxnDet row per grid row, in grid order. Along the way it numbers rows that
    ''' have no TxnInsGrpSlNo, creates missing TxnIDs, and writes both back into the grid rows.
    ''' FnBuildHdrDS and the screen then see the same values.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim dr As DataRow
            Dim dsOprnPrdType As DataSet
            Dim dsDebitDet As DataSet
            Dim delrows As DataSet
            Dim sRealiseBoId As String
            Dim sPrdtyp As String
            Dim intTxnInsGrpSlNo As Integer = 0
            Dim idx As Integer
            Dim i As Integer
            Dim strTxnType, strPrdID, strGLHeadid As String
            Dim strDetDS As String

            dsOprnPrdType = New DataSet
            dsDebitDet = New DataSet
            delrows = New DataSet

            intTxnInsGrpSlNo = 0 'to get the max insgrpslno inorder to continue from that no
            ' Finds the highest serial number among the current grid rows and the rows deleted on
            ' the screen. New rows then continue after numbers that deleted rows used.
            For idx = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(idx).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(idx).Item("TxnInsGrpSlNo")) > intTxnInsGrpSlNo Then
                        intTxnInsGrpSlNo = dsTranDet.Tables(0).Rows(idx).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next

            idx = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                delrows = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"))
                ' Worked example: grid rows numbered 1, 2 and blank, plus a deleted row numbered
                ' 3, give a maximum of 3. The blank row then receives 4, and intFinVal is 3.
                For idx = 0 To delrows.Tables(0).Rows.Count - 1
                    If CInt(delrows.Tables(0).Rows(idx).Item("TxnInsGrpSlNo")) > intTxnInsGrpSlNo Then
                        intTxnInsGrpSlNo = delrows.Tables(0).Rows(idx).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            intFinVal = intTxnInsGrpSlNo

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1

                dr = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dr)

                strPrdID = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHeadid = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")


                ' Only the first row uses its own BOID as the operation id. The product type for
                ' that case comes from the credit lookup. Every other row, and a first row without
                ' a BOID, takes the operation id from the credit or debit lookup that matches its
                ' TxnType.
                If i = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) <> "" Then
                        sRealiseBoId = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        dsDebitDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    Else
                        If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                            dsDebitDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            sRealiseBoId = dsDebitDet.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsDebitDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            sRealiseBoId = dsDebitDet.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        dsDebitDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        sRealiseBoId = dsDebitDet.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsDebitDet = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        sRealiseBoId = dsDebitDet.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If 'end of if i = 0

                ' The lookup's second table supplies the product type. That type prefixes the
                ' sequence name used to generate the TxnID below.
                sPrdtyp = dsDebitDet.Tables(1).Rows(0).Item("PrdType")
                ' Option type and option id come from this lookup, keyed by product, GL head, a
                ' D/C flag, the chosen operation id and the row's option type.
                dsOprnPrdType = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadid, _
                                                                    IIf(strTxnType = "Debit", "D", "C"), sRealiseBoId, strOptnTypeID)


                With dsMiscDet.Tables(0).Rows(i)
                    'for InsGroup


                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) = "" Then
                        ' The assigned number is also written back into the grid row, so
                        ' FnBuildHdrDS finds it already filled.
                        .Item("TxnInsGrpSlNo") = intTxnInsGrpSlNo + 1
                        dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = intTxnInsGrpSlNo + 1
                        intTxnInsGrpSlNo = intTxnInsGrpSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If

                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")) = "" Then
                        ' The sequence purpose is the product type followed by "TXN". The
                        ' generated id is stored on the grid row so later saves and FnBuildHdrDS
                        ' reuse it.
                        dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr") = FnSetAutoNum(sPrdtyp & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(i).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If

                    .Item("OprID") = sRealiseBoId
                    .Item("OptnType") = dsOprnPrdType.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnID") = dsOprnPrdType.Tables(0).Rows(0).Item("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    ' Debit rows take DrAmt and all other rows take CrAmt. IIf evaluates both
                    ' arguments, so both columns must exist.
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("EMICHG") = dsTranDet.Tables(0).Rows(i).Item("CBOEMI")

                    ' NC marks every detail row "NI". The other tags keep the status each grid row
                    ' carries.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus")
                    End If

                End With


            Next i

            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strDetDS = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            FnBuildMiscTxnDetDS = strDetDS

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the ledger posting XML. Each grid row becomes a HeaderLdgr row and a DetailLdgr row,
    ''' which are serialised together as one
    ''' &lt;Ledger&gt;&lt;NewDataSet&gt;…&lt;/NewDataSet&gt;&lt;/Ledger&gt; block and appended in
    ''' grid order. Both rows are then removed, so intRowNo stays 0 throughout.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim rowIBT As DataRow
            Dim row As DataRow
            Dim idx As Integer
            Dim dsContraBoId, dsDrContraBoId, dsTranDetBO As DataSet
            Dim strPrdID, strGLHeadid, strTxnType, strOprID As String
            Dim DbDs, CrDs, dsFinancial As DataSet
            Dim intRowNo As Integer
            Dim sLdgr As String
            Dim intInsGrpSlNo As Integer
            Dim strFirstHdrSet As String

            ''''FOR FINANCIAL DETAILS
            intRowNo = 0
            DbDs = New DataSet
            CrDs = New DataSet
            dsContraBoId = New DataSet
            dsDrContraBoId = New DataSet
            dsFinancial = New DataSet
            ' This counter is used only for grid rows whose TxnInsGrpSlNo is a single space.
            intInsGrpSlNo = intFinVal

            'Sls for Credit leg details;; 
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))

            ' BRDID is added here rather than in FnInitOwnDetlDS. Calling this builder twice on
            ' the same dsOwnDet would try to add the column again, which is why FnSetMiscTran
            ' recreates the templates through FnInitializesDS first.
            For idx = 0 To dsTranDet.Tables(0).Rows.Count - 1
                rowIBT = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(rowIBT)
                CrDs = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(idx).Item("PrdID"))
                DbDs = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(idx).Item("PrdID"))
                ' ..For Credit Financial Dets..
                dsContraBoId = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                ' The credit and debit operation ids fetched here are used only to fill
                ' ContraOprtnID on the opposite-side leg.
                dsDrContraBoId = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                sLdgr = CrDs.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intRowNo)

                    .Item("BrID") = dsTranDet.Tables(0).Rows(idx).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(idx).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(idx).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The TxnID is read from the dsMiscDet row at the same index. This relies on
                    ' FnBuildMiscTxnDetDS having filled that dataset from the same grid, in the
                    ' same order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(idx).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(idx).Item("TTNDAcctlsas")

                    ' In this builder, a BOID on any row overrides the looked-up operation id for
                    ' that row. The detail builder applies BOID only to the first row.
                    If dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(idx).Item("BOID")) = "" Then
                            .Item("OprID") = CrDs.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(idx).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(idx).Item("BOID")) = "" Then
                            .Item("OprID") = DbDs.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(idx).Item("BOID")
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
                        ' In a modification, rows with status "MI" or "NI" are posted as inserts
                        ' ("I") and all other rows as updates ("U"). Creation and modification
                        ' stamps both take the modifier and time.
                        If dsTranDet.Tables(0).Rows(idx).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(idx).Item("GrdRecStatus") = "NI" Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(idx).Item("TxnCyID")
                    ' HdrUnqID pairs this header row with the detail row built next. Both get idx
                    ' + 1, so the first grid row is 1.
                    .Item("HdrUnqID") = idx + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = sLdgr
                    .Item("TxnSrc") = "M"

                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' GetTagValue strips the NewDataSet wrapper, and only the inner row XML is
                ' appended. The detail XML and the closing tags are added after the detail row is
                ' built.
                strFirstHdrSet = strFirstHdrSet & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                row = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(row)

                strPrdID = dsTranDet.Tables(0).Rows(idx).Item("PrdID")
                strGLHeadid = dsTranDet.Tables(0).Rows(idx).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(idx).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(idx).Item("OptnTypeID")
                ' The detail lookup uses the operation id just chosen for the header row, so the
                ' BOID overrides above carry through to the option and settlement details.
                strOprID = dsOwnHdr.Tables(0).Rows(intRowNo).Item("OprID")
                dsTranDetBO = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadid, _
                                                                    IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intRowNo)

                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTranDetBO.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(idx).Item("OptnTypeID")
                    .Item("OptnName") = dsTranDetBO.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID is filled from the row's GL head id, while OptnType and OptnName come
                    ' from the lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(idx).Item("GLHeadID")
                    .Item("SetlmntID") = dsTranDetBO.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsTranDetBO.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(idx).Item("DrAmt"), dsTranDet.Tables(0).Rows(idx).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(idx).Item("TxnID")
                    .Item("FASTxnID") = strIGrp

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"

                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(idx).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(idx).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    
                    .Item("TokenNo") = 0
                    ' For the BRS ledger, rows with status "MI" or "NI" get a BRDID from the "BRS"
                    ' sequence of the branch. Rows with any other status leave BRDID empty.
                    If sLdgr = "BRS" Then
                        If dsTranDet.Tables(0).Rows(idx).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(idx).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(sLdgr, strBrId)
                        End If

                    End If

                    ' ContraOprtnID: when the first grid row has a BOID, every later row uses that
                    ' BOID. The first row, and every row when there is no BOID, uses the
                    ' opposite-side operation id: credit legs take the debit id and debit legs
                    ' take the credit id.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If idx <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Credit" Then
                            .Item("ContraOprtnID") = dsDrContraBoId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraBoId.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    Else
                        If dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Credit" Then
                            .Item("ContraOprtnID") = dsDrContraBoId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraBoId.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""

                    ' Instrument and cheque details from the header go only on debit legs; credit
                    ' legs get empty strings.
                    .Item("InstrTyp") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")

                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(idx).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(idx).Item("Narration")
                    .Item("HdrUnqID") = idx + 1

                    ' Only a value of exactly one space counts as missing here. Rows numbered by
                    ' FnBuildMiscTxnDetDS keep their own number.
                    If dsTranDet.Tables(0).Rows(idx).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intInsGrpSlNo + 1
                        intInsGrpSlNo = intInsGrpSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(idx).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = sLdgr
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", "D", "C")
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strFirstHdrSet += clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strFirstHdrSet += "</NewDataSet></Ledger>"

                ' Removing the rows keeps Rows(0) as the only row for the next iteration and
                ' leaves both tables empty for FnBuildDelXMl.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next

            FnBuildHdrDS = strFirstHdrSet

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the ledger XML for rows deleted on the screen, in the same &lt;Ledger&gt; block
    ''' format as FnBuildHdrDS. Rows are marked "WH", keep their stored TxnIDHdr and TxnInsGrpSlNo,
    ''' take FASTxnID from the header, and leave HdrUnqID and ValueDt empty.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim rowIBT As DataRow
            Dim row As DataRow
            Dim idx As Integer
            Dim dsContraBoId, dsDrContraBoId, dsTranDetBO As DataSet
            Dim strPrdID, strGLHeadid, strTxnType, strOprID As String
            Dim DbDs, CrDs, dsFinancial As DataSet
            Dim intRowNo As Integer
            Dim sLdgr As String
            Dim strFirstHdrSet As String

            ''''FOR FINANCIAL DETAILS
            intRowNo = 0
            DbDs = New DataSet
            CrDs = New DataSet
            dsContraBoId = New DataSet
            dsDrContraBoId = New DataSet
            dsFinancial = New DataSet


            'Sls for Credit leg details;; 

            For idx = 0 To dsTranDet.Tables(0).Rows.Count - 1
                ' This runs after FnBuildHdrDS and reuses its emptied templates, so the BRDID
                ' column it added is present but left unset here.
                rowIBT = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(rowIBT)
                CrDs = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(idx).Item("PrdID"))
                DbDs = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(idx).Item("PrdID"))
                ' ..For Credit Financial Dets..
                dsContraBoId = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDrContraBoId = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                sLdgr = CrDs.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intRowNo)

                    .Item("BrID") = dsTranDet.Tables(0).Rows(idx).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(idx).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(idx).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(idx).Item("TxnIDHdr")
                    ' Deleted rows take FASTxnID from the saved header rather than from strIGrp.
                    ' InsGrpID still comes from strIGrp, which the header builder set to that same
                    ' FASTxnID for MC.
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(idx).Item("BOID")) = "" Then
                            .Item("OprID") = CrDs.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(idx).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(idx).Item("BOID")) = "" Then
                            .Item("OprID") = DbDs.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(idx).Item("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(idx).Item("TxnCyID")
                    .Item("HdrUnqID") = ""

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = sLdgr

                    .Item("TxnSrc") = "M"

                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                strFirstHdrSet = strFirstHdrSet & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                row = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(row)

                strPrdID = dsTranDet.Tables(0).Rows(idx).Item("PrdID")
                strGLHeadid = dsTranDet.Tables(0).Rows(idx).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(idx).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(idx).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intRowNo).Item("OprID")
                dsTranDetBO = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadid, _
                                                                    IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)


                With dsOwnDet.Tables(0).Rows(intRowNo)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTranDetBO.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(idx).Item("OptnTypeID")
                    .Item("OptnName") = dsTranDetBO.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike FnBuildHdrDS, OptnID here comes from the business-operation lookup.
                    .Item("OptnID") = dsTranDetBO.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsTranDetBO.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsTranDetBO.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(idx).Item("DrAmt"), dsTranDet.Tables(0).Rows(idx).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(idx).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    ' ContraOprtnID follows the same BOID and opposite-side rule as FnBuildHdrDS,
                    ' judged by the first row of the deleted set.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If idx <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Credit" Then
                            .Item("ContraOprtnID") = dsDrContraBoId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraBoId.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    Else
                        If dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Credit" Then
                            .Item("ContraOprtnID") = dsDrContraBoId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraBoId.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("InstrTyp") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TxnChqNo") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TXTMICRNO") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")

                    .Item("TxnChqDt") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(dsTranDet.Tables(0).Rows(idx).Item("TxnType") = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(idx).Item("Narration")
                    .Item("HdrUnqID") = ""


                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(idx).Item("TxnInsGrpSlNo")

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""

                    .Item("Ldgr") = sLdgr

                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strFirstHdrSet += clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strFirstHdrSet += "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next

            FnBuildDelXMl = strFirstHdrSet

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet that holds only rows whose TxnType
    ''' equals strFilterTyp. Matching rows are copied by value through LoadDataRow.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet

        Dim dstemp As New DataSet
        Dim dstemp1 As New DataSet
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim values As Object()
        Dim drArr() As Object
        Dim idx1 As Integer

        dr = dt.NewRow()
        dstemp1 = dsTranDet.Copy
        ' Reading the copied schema into dstemp gives it the same table and columns before rows
        ' are loaded.
        Dim reader As Object = New System.IO.StringReader(dstemp1.GetXmlSchema().ToString())
        dstemp.ReadXmlSchema(reader)
        If Not dstemp1.Tables(0).DefaultView.Count = 0 Then
            dt = dstemp1.Tables(0).Copy
        End If
        ' The filter value goes straight into the Select expression, so a TxnType value containing
        ' a single quote would break the expression.
        drArr = dstemp1.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For idx1 = 0 To drArr.Length - 1
            values = drArr(idx1).ItemArray
            dstemp.Tables(0).LoadDataRow(values, False)
        Next
        Return dstemp

    End Function
    ''' <summary>
    ''' Recreates the header, detail and both ledger templates. This clears rows and extra columns
    ''' left by an earlier save on the same instance.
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
    ''' Ledger header template, with every column typed as a string. FnBuildHdrDS and FnBuildDelXMl
    ''' fill its columns by name.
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
    ''' Ledger detail template. TokenNo is the only Int32 column, and BRDID is added later by
    ''' FnBuildHdrDS.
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
                .Add("TokenNo", System.Type.GetType("System.Int32"))

                .Add("ContraOprtnID", System.Type.GetType("System.String"))
                .Add("TxnBrID", System.Type.GetType("System.String"))
                .Add("TxnPrdID", System.Type.GetType("System.String"))
                .Add("TxnACNo", System.Type.GetType("System.String"))
                .Add("TxnJVNo", System.Type.GetType("System.String"))
                .Add("InstrTyp", System.Type.GetType("System.String"))
                .Add("TxnChqNo", System.Type.GetType("System.String"))
                .Add("TXTMICRNO", System.Type.GetType("System.String"))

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
    ''' Header template for the one-row MiscTxnHdr payload written by FnBuildMiscTxnHdrDS.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Dim dcColl As System.Data.DataColumnCollection
        Try

            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            dcColl = dsMiscHdr.Tables(0).Columns
            With dcColl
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
    ''' Detail template for the MiscTxnDet payload, with one row per grid row.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Dim dcColl As System.Data.DataColumnCollection
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"

            dcColl = dsMiscDet.Tables(0).Columns
            With dcColl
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
    ''' One-row template for the FAS detail payload. FnBuildFASDet assumes it is empty, because it
    ''' fills Rows(0).
    ''' </summary>
    Private Function FnInitFASDS()
        Dim dcColl As System.Data.DataColumnCollection
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            dcColl = dsFasDet.Tables(0).Columns

            With dcColl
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
    ''' Builds the single FASDet row from the branch, user and login date, plus the header's
    ''' business date and FASTxnID. For NC and GC this runs before FnBuildMiscTxnHdrDS creates the
    ''' group id, so FASTxnID is whatever the screen sent.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dr As DataRow
            Dim strDS As String

            dr = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(dr)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            strDS = objTTDepr.FnXMLInAttrFrmt(dsFasDet)

            FnBuildFASDet = strDS

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Chooses how to load existing data. V and M pass key validation and then read the saved
    ''' record. G, U and H read from drafts or the unauthorised queue. Any other tag returns an
    ''' empty array.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim arrRslt(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, Me.XMLSchema)

            Select Case strOPRTN

                Case "V", "M"
                    arrRslt = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If arrRslt(0) = "-1" Then
                        arrRslt = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    arrRslt = FnFetchHDU(XMLStr)

            End Select

            FnView = arrRslt


        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Produces the voucher-list report for the current record and returns its URL in
    ''' TBLCONTROLDEF. It relies on strUnqID and strTNameHdr already being set by the calling entry
    ''' point. It also replaces strLang with the browser language for the rest of the instance's
    ''' life.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim dsTemp, DS1, dsReport As DataSet
        Dim rcptno As String

        Dim arrResult(2), arrParam(3), arrTemp(2) As String
        Dim TmpstrData As String
        Dim arrParamName As String()
        Dim arrParamField() As String
        Dim arrParamTable() As String
        Dim strBoId As String
        Dim strTmpstrBrId As String
        Dim strUrl As String = ""
        Dim objResult(2) As String
        dsTemp = New DataSet
        DS1 = New DataSet
        dsReport = New DataSet

        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, Me.XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strTmpstrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)


            Dim strReportName As String
            strReportName = "VchrLst"
            TmpstrData = objTTDepr.FnDSToXML(dsOM)
            Dim dsVchLst As New DataSet

            ' The report input comes from the XML held in TBLCONTROL's second column. Rows 0 and 1
            ' are both filled with the same values, so that XML must contain at least two rows.
            dsVchLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1))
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

            dsVchLst.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsVchLst.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsVchLst.Tables(0).Rows(1).Item("FromDate") = ""
            dsVchLst.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsVchLst.Tables(0).Rows(1).Item("ToDate") = ""
            dsVchLst.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsVchLst.Tables(0).Rows(1).Item("ToNo") = ""

            ' When override is not allowed, business-rule validation runs; otherwise validation is
            ' treated as passed.
            If AllowOverride <> "True" Then
                objResult = objbr.FnBrValidation(strMnuID, TmpstrData, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")

            Else
                objResult(0) = "-1"
            End If

            ' A validation result of "0" skips report generation, and the validator's array is
            ' returned unchanged.
            If objResult(0) <> 0 Then
                objResult(0) = "-1"

                objResult = objReports.FnGetParamByOrder(strUnqID, strReportName)

                If objResult(0) = "-1" Then
                    dsReport = objTTDepr.FnXMLToDS(objResult(1))
                    ReDim arrParamName(dsReport.Tables(0).Rows.Count - 1)
                    ReDim arrParamField(dsReport.Tables(0).Rows.Count - 1)
                    ReDim arrParamTable(dsReport.Tables(0).Rows.Count - 1)
                    ' Each report parameter becomes "Name=value". Section D reads a field from
                    ' dsVchLst, H reads an entity variable, X uses strBoId, and V uses the stored
                    ' value. Example: a D parameter named FromNo on table TBLCONTROL yields
                    ' "FromNo=" plus the header's FASTxnID.
                    For idx As Integer = 0 To dsReport.Tables(0).Rows.Count - 1
                        arrParamName(idx) = dsReport.Tables(0).Rows(idx).Item("ParameterName")
                        arrParamTable(idx) = dsReport.Tables(0).Rows(idx).Item("ParamTblName")
                        arrParamField(idx) = dsReport.Tables(0).Rows(idx).Item("ParameterField")
                        TmpstrData = dsReport.Tables(0).Rows(idx).Item("ParamSection")

                        If TmpstrData = "D" Then
                            arrParamName(idx) = arrParamName(idx) & "=" & FnGetFldValues(dsVchLst, arrParamTable(idx), arrParamField(idx))
                        ElseIf TmpstrData = "H" Then
                            arrParamName(idx) = arrParamName(idx) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, arrParamField(idx))
                        ElseIf TmpstrData = "X" Then
                            arrParamName(idx) = arrParamName(idx) & "=" & strBoId

                        ElseIf TmpstrData = "V" Then 'get value from suffix section
                            arrParamName(idx) = arrParamName(idx) + "=" + dsReport.Tables(0).Rows(idx).Item("ParamValue")
                        End If

                    Next idx

                    ' The connection is closed before the report is rendered. Finally closes it
                    ' again with the same key.
                    objTxn.FuncCloseConnection(strUnqID)
                    strUrl = objViewReport.ViewReport(strUnqID, strReportName, strUsrID, arrParamName, Nothing, Nothing)
                    objResult(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strUrl
                    rcptno = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & rcptno)
                    objResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    objResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If


        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

        Return objResult

    End Function

    ''' <summary>
    ''' Returns the named field from row 0 of the first table whose name matches. A blank value is
    ''' returned as the literal text "Null". If no table matches, the function returns Nothing.
    ''' </summary>
    Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim TmpVal As Object
            Dim i As Integer
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    TmpVal = Ds.Tables(i).Rows(0)(FieldName)
                    If Len(Trim(TmpVal)) = 0 Then TmpVal = "Null"
                    Return TmpVal
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads a saved record for V or M. V fills the detail grid and the record-status entities. M
    ''' loads the pending copy from the unauthorised queue, both when the record exists and when it
    ''' does not. The final block turns the result codes into messages.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim DetGridData, ArrRtn(2), strIBTNo, ArrResult(2) As String
            Dim dsFASData As New DataSet
            Dim objDAL1 As WELNONO.FAS.DAL.DAL_MiscTrans_BRV_bulk = objDAL
            Dim strFastTxnID, strVchNo As String
            Dim strBusnDt, strToDate As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, Me.XMLSchema)
            strTxnFlg = "Y"

            'don't delete
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
            strFastTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

            ' The lookup is keyed by tag, menu, FASTxnID and business date, and returns "-1" when
            ' the record exists.
            ArrResult = objDAL1.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFastTxnID, strVchNo, strBusnDt, )
            If ArrResult(0) = "-1" Then
                If strOPRTN = "V" Then

                    dsFASData = objTTDepr.FnXMLToDS(ArrResult(1), "")
                    dsFASData.Tables(0).TableName = "ITEMDET"
                    ' As in FnFetchFrmDB, FASTxnID and BusnDt are removed before the rows become
                    ' the grid XML.
                    dsFASData.Tables(0).Columns.Remove("FASTxnID")
                    dsFASData.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsFASData)

                    strScrMVal = strIBTNo & "|" & strFastTxnID & "|" & strBusnDt
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    ArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And ArrResult(0) = "-1" Then
                    strScrMVal = strIBTNo & "|" & strFastTxnID & "|" & strBusnDt
                    ArrResult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If ArrResult(0) = "-1" Then
                        ' The queue entry holds a full screen XML, which FnChkRtnDS loads into
                        ' dsOM in place of the current screen.
                        ArrResult = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrResult(1), ""), XMLstr)
                    End If
                Else
                    ArrResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                    ArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ArrResult(2) = "0"

                End If
            ElseIf strOPRTN = "M" And ArrResult(0) = "0" Then
                strScrMVal = strIBTNo & "|" & strFastTxnID & "|" & strBusnDt
                ArrResult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If ArrResult(0) = "-1" Then
                    ArrResult = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrResult(1), ""), XMLstr)
                End If
            End If

            ' Result mapping: "-1" passes the XML through; "6" adds P009; element 2 equal to "0"
            ' passes element 1 unchanged. Anything else adds P019 for V or V017 otherwise, and
            ' fails.
            If ArrResult(0) = "-1" Then
                ArrRtn(0) = "-1"
                ArrRtn(1) = ArrResult(1)
            ElseIf ArrResult(0) = "6" Then
                ArrRtn(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf ArrResult(2) = "0" Then
                ArrRtn(0) = "0"
                ArrRtn(1) = ArrResult(1)
            Else
                ArrRtn(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                Else

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                End If
                ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ArrRtn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a record saved outside the main tables, keyed by HDU_PK_ID: G reads a draft and U
    ''' reads an unauthorised entry. H makes no lookup. A blank key, or any lookup that does not
    ''' return "-1", fails with a per-tag error message.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim tblHdr, tblCntrl, tblCntrlDef, tblDayTran As DataTable
            Dim ArrResult, ArrChkRslt As String()
            Dim dsRcptPayMst, dsTempMst As New DataSet

            ArrResult = New String(2) {}
            ArrChkRslt = New String(2) {}
            tblHdr = New DataTable(strTNameHdr)
            tblCntrl = New DataTable("TBLCONTROL")
            tblCntrlDef = New DataTable("TBLCONTROLDEF")
            tblDayTran = New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, Me.XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            strTxnFlg = "Y"

            ' With a blank key, no lookup is made; the incoming XML is kept, and the failure block
            ' below adds the error for the tag.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ArrResult = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If ArrResult(0) = "-1" Then
                        ArrResult = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrResult(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    ArrResult = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If ArrResult(0) = "-1" Then
                        ArrResult = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrResult(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then 'get EOD details 

                End If
            Else
                ArrResult(0) = "0"
                ArrResult(1) = XMLstr
            End If

            ' This also covers H, whose result array stays unset and so ends with Err013.
            If ArrResult(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If
                ArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If

            FnFetchHDU = ArrResult

        Catch
            Throw
        End Try
    End Function
#End Region

#Region "APPROVE/DRAFT/UNAUTHORIZED/CHKRTN FNs"

    ''' <summary>
    ''' Writes the screen XML to the unauthorised queue under strScrMVal. If the entry does not
    ''' exist, it is inserted, first under the parent menu when one is set and has no entry, then
    ''' under this menu. For MC an existing entry is updated instead. Insert results other than "-1"
    ''' are returned as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, _
        Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try


            Dim objUnAuth1 As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = objUnAuth
            Dim ArrResult, arrTemp As String()
            ArrResult = New String(2) {}
            arrTemp = New String(2) {}


            objUnAuth1.FuncInitComp()

            If Oprtn = "MC" Then
                ' A "0" result means no queue entry exists yet for this menu and key, so an insert
                ' is needed rather than an update.
                arrTemp = objUnAuth1.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                If arrTemp(0) = "0" Then
                    If _ParentMnuId <> "" Then
                        arrTemp = objUnAuth.FnFetchFrmUnAuth(UnqID, Me._ParentMnuId, strScrMVal, OprBrID)
                        If arrTemp(0) = "0" Then
                            ' The parent entry stores _ParentXML. Only if that insert succeeds is
                            ' the child entry inserted; otherwise the whole call reports "0".
                            arrTemp = objUnAuth.FnInsertUnAuth(UnqID, Me._ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If arrTemp(0) = "-1" Then
                                arrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If arrTemp(0) <> "-1" Then
                                    arrTemp(0) = "0"
                                End If
                            Else
                                arrTemp(0) = "0"
                            End If
                        Else
                            arrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrTemp(0) <> "-1" Then
                                arrTemp(0) = "0"
                            End If
                        End If

                    Else
                        arrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If arrTemp(0) <> "-1" Then
                            arrTemp(0) = "0"
                        End If
                    End If

                Else
                    ' The update passes ModBy and ModDt through. FnSetMiscTran supplies the
                    ' current user and timestamp for them.
                    arrTemp = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            Else
                ' Tags other than MC never update an entry; they follow the same parent-then-child
                ' insert path as above.
                If _ParentMnuId <> "" Then
                    arrTemp = objUnAuth.FnFetchFrmUnAuth(UnqID, Me._ParentMnuId, strScrMVal, OprBrID)
                    If arrTemp(0) = "0" Then
                        arrTemp = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                        If arrTemp(0) = "-1" Then
                            arrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrTemp(0) <> "-1" Then
                                arrTemp(0) = "0"
                            End If
                        Else
                            arrTemp(0) = "0"
                        End If
                    Else
                        arrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If arrTemp(0) <> "-1" Then
                            arrTemp(0) = "0"
                        End If
                    End If

                Else
                    arrTemp = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                    If arrTemp(0) <> "-1" Then
                        arrTemp(0) = "0"
                    End If
                End If

            End If


            objUnAuth1 = Nothing


            Return arrTemp

        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction. A blank HDU_PK_ID inserts a new
    ''' draft; any other value updates that draft. The outcome adds P005 or P026, and the method
    ''' closes the connection itself before returning.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()

        Try
            Dim ArrResult(2) As String
            Dim strDraftId, strDSMisc As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, Me.XMLSchema)
            ' The full dataset is serialised here, so reloading the draft through FnChkRtnDS
            ' restores every table exactly as saved.
            strDSMisc = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal &= dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)

            strTxnFlg = "Y"

            strDraftId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")


            With objDrafts
                If strDraftId = "" Then
                    ArrResult = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDSMisc, strUsrID, strLogDtTime)
                Else
                    ArrResult = .FnUpdateDraft(strUnqID, strDraftId, strDispFld, strDSMisc, strUsrID, strLogDtTime)
                End If

            End With

            If ArrResult(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                ArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                ArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            objTxn.FuncCloseConnection(strUnqID)

            Return ArrResult


        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes a stored screen XML from the first cell of DS, replaces dsOM with it and keeps the
    ''' current request's HDU_PK_ID. For M, U and H it refreshes the record-status entities. If DS
    ''' has no rows, both elements of the returned array are unset.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim DSCopy As New DataSet
            Dim strXML, strTmpNo As String
            Dim ArrChkRslt(2) As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, Me.XMLSchema)
            strTmpNo = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then

                    strXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXML)

                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy

                            ' The stored XML may carry a different key, so the key this request
                            ' used is put back; later saves or deletes then target the same draft
                            ' or queue entry.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strTmpNo
                            ArrChkRslt(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                ' For U, strScrMVal is rebuilt from the restored record, so the
                                ' status lookup uses that record's own key.
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")

                            End If
                            ArrChkRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ArrChkRslt(0) = "0"
                            ArrChkRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        ArrChkRslt(0) = "0"
                        ArrChkRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                End If

            End If
            Return ArrChkRslt
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "BREAK-UP FNs"


    ''' <summary>
    ''' Creates the empty TransactionDetails table used by FnBuildFASRecs. It must be called right
    ''' before each build, because the builder fills rows by grid index.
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
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds one TransactionDetails row per grid row, with voucher type "BRV", the branch currency
    ''' and InitFrom "FAS". Both amounts are copied as they are, and TxnType is reduced to "D" or
    ''' "C".
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try

            Dim rsHdr As DataRow
            Dim strTemp As String

            For idxG As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1


                rsHdr = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(rsHdr)
                With DsFas.Tables(0).Rows(idxG)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BRV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(idxG).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(idxG).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(idxG).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(idxG).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(idxG).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(idxG).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(idxG).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(idxG).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(idxG).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")

                End With
            Next
            strTemp = objTTDepr.FnXMLInAttrFrmt(DsFas)
            FnBuildFASRecs = strTemp


        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Returns the next value of the purpose's sequence for the branch, or Nothing when the
    ''' sequence returns no rows. The value is read but not reserved.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim DsId, DsAuthQ As New DataSet
            Dim strNextVal As String

            With objSeqGen

                DsId = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))


                If DsId.Tables.Count > 0 Then

                    If DsId.Tables(0).Rows.Count > 0 Then
                        strNextVal = DsId.Tables(0).Rows(0).Item("Value")
                        Return strNextVal
                    End If
                End If

            End With

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks the sequence to record strCurVal. If the sequence reports a change other than "0", its
    ''' returned value is used; otherwise strCurVal is returned.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim DsId, DsAuthQ As New DataSet
            Dim strNextVal As String

            With objSeqGen

                DsId = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                If DsId.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strNextVal = DsId.Tables(0).Rows(0).Item("Value")
                Else
                    strNextVal = strCurVal
                End If
                Return strNextVal
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value and then sets it. If the set reports Changed "1", the value it
    ''' returns wins; otherwise the read value is used. Example: a read of "105" followed by Changed
    ''' "1" with Value "106" returns "106". It keys the sequence calls by the class strUnqID.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim DsId, dsTemp As New DataSet
            Dim strNextVal As String

            With objSeqGen

                DsId = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If DsId.Tables.Count > 0 Then
                    If DsId.Tables(0).Rows.Count > 0 Then
                        strNextVal = DsId.Tables(0).Rows(0).Item("Value")
                        dsTemp = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strNextVal, strPurpose, "", strBrID))
                        If dsTemp.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsTemp.Tables(0).Rows(0).Item("Value")
                        Else
                            Return strNextVal
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Ensures the column exists and writes the value to every row. An empty value only ensures the
    ''' column exists, which FnSetMiscTran relies on when blanking approval stamps.
    ''' DataColumnCollection lookups fall back to case-insensitive matching, so names like "APPROVE"
    ''' reach the "Approve" column the builders read.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim ind As Integer
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For ind = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(ind).Item(ItmName) = ItmVal
                End If
            Next

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail XML from the menu, branch, group id, business date and user.
    ''' It reads strIGrp, so it only carries a group id after FnBuildMiscTxnHdrDS has run.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String

        'Prepare a dataset with values 

        Try
            dsApproval = New DataSet

            Dim dcColl As System.Data.DataColumnCollection
            Dim dr As DataRow
            Dim sPrevXML As String
            Dim ArrResult(2) As String


            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dcColl = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With

            With dcColl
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

            dr = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(dr)

            ' This DataSetName replaces the "DETAIL" name set above, so the XML is produced under
            ' NewDataSet.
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
            sPrevXML = objTTDepr.FnDSToXML(dsApproval)

            FnRtnXMLForApprvl = sPrevXML
        Catch
            Throw
        End Try

    End Function


#End Region


    ''' <summary>
    ''' For tags N and NC, sets evTASKNAME, which FnFetchFrmDB also sets for N. TmpStr is never
    ''' assigned, so VB concatenation treats it as empty and the value is exactly "HideKeyFlds". The
    ''' dataset is returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim TmpStr As String

        Try
            Dim strMiscTxnDetTblName As String = "INT_tMiscTxnDet"

            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", TmpStr & "HideKeyFlds")
            End If

            Return dsOM
        Catch
            Throw
        End Try
    End Function

End Class
