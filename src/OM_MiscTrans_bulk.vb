' Handles a miscellaneous ledger entry screen that is exchanged as XML. Each public entry point
' unpacks the XML into dsOM and ColnEntVar, copies session values into fields, and opens a
' connection keyed by user, menu and timestamp. It then dispatches on the operation tag and
' returns an array whose slot 0 is "-1" on success and whose slot 1 is the repacked screen XML.
' Saving runs FnSetToDB, FnConfirm and FnSetMiscTran, whose builders turn the header and grid XML
' into header, detail, ledger and FAS XML written in one transaction. The builders share
' class-level datasets and fields, so their call order matters and calls on one instance must not
' overlap.
Imports WELNONO.FAS.BL.BL_MiscTrans_bulk
Imports WELNONO.FAS.DAL.DAL_MiscTrans_bulk
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONO.DAL_Address
Imports WELNONO.OM_GenParam
Imports WELNONOFRW.FRW.TTDBConf
Imports WELNONO.OM_Account
Partial Public Class OM_MiscTrans_bulk

    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' objBL receives this screen's schema and caption at the start of each entry point, before
    ''' FnKeyFiledValdtion or FnRecordValdtion is called on it.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_bulk
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_bulk
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Connections and transactions are opened, committed and closed through this object by the
    ''' strUnqID key. Every method that touches the database needs the same key that its entry point
    ''' computed.
    ''' </summary>
    Dim objTxn As New DAComCon

    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Sequence source behind FnSetAutoNum, FnGenID and FnSetID; every new group number,
    ''' transaction ID and BRDID drawn during a save comes from here.
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft
    Dim objbr As New ClsBRValidation
    Dim objViewReport As New Report
    Dim objReports As New DAL_Report

    ''' <summary>
    ''' Screen dataset, rebuilt from the incoming XML by almost every method. Code here reads its
    ''' tables INT_tMiscTxnHdr, INT_tMiscTxnDet, TBLCONTROL, TBLCONTROLDEF and TBLOMTASK. Each
    ''' method's output XML is serialized from it, so edits made to it are what the caller gets
    ''' back.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables parsed together with dsOM. Session values are read from them by name, such
    ''' as evUsrId and evMnuId, and status values written into them travel back in the output XML.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Default language for resource messages. Fnprint replaces it with evUsrBrwLang, and that
    ''' value then stays in force for later calls on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" when a transaction is begun; the catch blocks of FnSetMiscTran and FnSetDraft
    ''' roll back only when it is "Y". Nothing in the class sets it back to another value.
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' Key of the draft or queued record, taken from TBLCONTROLDEF.HDU_PK_ID. FnFetchHDU loads by
    ''' it, and a successful "GC" save deletes the draft by it.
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
    ''' Connection key made by joining user, menu and timestamp; for example "U7", "MT" and "T9"
    ''' give "U7MTT9". Fnprint and the private helpers do not recompute it, so they depend on the
    ''' entry point that called them having set it.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Each entry point that works on a record sets this to "INT_tMiscTxnHdr". The private helpers
    ''' index dsOM by it, so they depend on that assignment having happened first.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    ''' <summary>
    ''' Read from "evBrId". The builders use it as the operating branch and as the branch for
    ''' sequence numbers, while the delete, queue and draft calls use strOprBrID, which is read from
    ''' "evBrID".
    ''' </summary>
    Dim strBrId As String
    Dim strOprBrID As String
    ''' <summary>
    ''' Display text for draft and queue records; every path that builds strScrMVal resets it to "".
    ''' </summary>
    Dim strDispFld As String
    Dim strCyId As String

    ''' <summary>
    ''' FAS voucher rows. FnInitDSForFAS replaces this with an empty TransactionDetails table before
    ''' FnBuildFASRecs fills it by row index.
    ''' </summary>
    Dim DsFas As DataSet = New DataSet
    Dim strXML As String

    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument

    Dim strTxnId, StrVchId As String
    ''' <summary>
    ''' strIGrp is the group number written as InsGrpID and FASTxnID. FnBuildMiscTxnHdrDS draws a
    ''' new one for "NC" and "GC" and reuses the header's FASTxnID for other tags. The ledger
    ''' builders and FnRtnXMLForApprvl read it afterwards.
    ''' </summary>
    Dim strIGrp, strBusnsDt As String
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS finds across grid and deleted rows before it
    ''' numbers new rows; FnBuildHdrDS counts up from it.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Record key "IBTNo|FASTxnID|BusnDt" used for drafts, the approval queue and delete checks;
    ''' for IBTNo "0", FASTxnID "55" and BusnDt "B" it is "0|55|B". Every path rebuilds it from dsOM
    ''' before use, and "NC" and "GC" saves rebuild it again once the new group number exists.
    ''' </summary>
    Dim strScrMVal As String = ""

    ''' <summary>
    ''' Parent screen context, read only by FnSetUnAuthorize. When ParentMnuId is not blank, a
    ''' record is also queued under that menu, with ParentXML as its content.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

#Region " Property Procedures "

    ''' <summary>
    ''' Schema handed to every FuncGetXMLString parse and copied onto objBL. It must hold the screen
    ''' schema before any entry point runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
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
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Loads data for the screen according to the operation tag. "N" prepares a new entry: it
    ''' clears FASTxnID, takes the default transaction type, product and GL head from
    ''' FnGetGLHead_BVP and, when an IBTNo is given, pulls that number's lines into the grid. "V",
    ''' "M", "H", "G" and "U" go through FnView. On success the result XML is parsed back and, for
    ''' tags other than "N", the record's SendToEdit and last-modified values are copied into entity
    ''' variables. Finally closes the connection even when an exception escapes.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strVchId As String
            Dim arrStrBRValidateRes(2) As String
            Dim strRes() As String
            Dim Vchcount() As String
            Dim dsTrnHdr, dsTrnDtls As DataSet
            Dim strFASTxnID As String
            Dim strIBTNo As String
            Dim chkstatus() As String = New String(2) {}
            Dim GenParams() As String = New String(2) {}
            Dim strBusnDt As String
            dsTrnDtls = New DataSet
            ' Parsing comes first because every session value below is read out of ColnEntVar, and
            ' dsOM must hold the screen tables before anything indexes them.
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
            ' All later DAL calls, including those made inside FnView and its helpers, run on the
            ' connection opened here under strUnqID.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = Me.XMLCaption
            objBL.ScrXmlSchema = Me.XMLSchema
            Dim arrignRes() As String = New String(2) {}
            Dim ds As DataSet
            ' A blank IBTNo is normalised to "0" so that the tests against "0" below, and the
            ' strScrMVal key built later, always see a value.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")

                    ' Defaults for a new entry. On "-1", the first row of the returned XML
                    ' supplies TxnType, PrdID and GlHeadID for the first grid line only; a column
                    ' missing from that XML throws. Otherwise the screen stays as parsed.
                    GenParams = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If GenParams(0) = "-1" Then
                        ds = objTTDepr.FnXMLToDS(GenParams(1))
                        ds.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = ds.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = ds.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = ds.Tables("ITEMDET").Rows(0).Item("GlHeadID")

                        arrStrBRValidateRes(0) = "-1"
                        arrStrBRValidateRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        arrStrBRValidateRes(0) = "0"
                        arrStrBRValidateRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' Whatever the defaults lookup returned, its status is replaced here. With
                    ' IBTNo "0" the screen is returned as a success. Otherwise the key fields are
                    ' validated and, if valid, the lines stored for that IBTNo and business date
                    ' are fetched, and their FASTxnID and BusnDt columns are dropped before the
                    ' rows become the grid XML. A failed key validation returns the validator's
                    ' array as it is.
                    If Not (dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0") Then
                        arrStrBRValidateRes = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If arrStrBRValidateRes(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            chkstatus = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            If chkstatus(0) = "-1" Then

                                ds = objTTDepr.FnXMLToDS(chkstatus(1))
                                ds.Tables(0).TableName = "ITEMDET"
                                ds.Tables(0).Columns.Remove("FASTxnID")
                                ds.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(ds)


                                arrStrBRValidateRes(0) = "-1"
                                arrStrBRValidateRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                arrStrBRValidateRes(0) = "0"
                                arrStrBRValidateRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        arrStrBRValidateRes(0) = "-1"
                        arrStrBRValidateRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' These tags rely on strOPRTN and strUnqID set above, because FnView and its
                ' helpers read the fields instead of parsing them again. For any tag not listed,
                ' the result array stays empty and the block after this one does not run.
                Case "V", "M", "H", "G", "U"
                    arrStrBRValidateRes = FnView(XMLStr)
            End Select
            ' The successful XML is parsed again so that dsOM and ColnEntVar reflect what the
            ' branch produced before the status values are added and the screen is serialized once
            ' more.
            If arrStrBRValidateRes(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(arrStrBRValidateRes(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If Not (strOPRTN = "N") Then
                    Dim dsRecStat As New DataSet
                    ' Record status is looked up by the header's FASTxnID with strBrId and the
                    ' business date. When the lookup fails, the entity variables keep their
                    ' previous values and the call still returns "-1".
                    arrignRes = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If arrignRes(0) = "-1" Then

                        dsRecStat = objTTDepr.FnXMLToDS(arrignRes(1))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If

                arrStrBRValidateRes(0) = "-1"
                arrStrBRValidateRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchFrmDB = arrStrBRValidateRes
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Same prelude as FnSetToDB, but for "NC", "MC", "A", "GC" and "R" it does not save. Slot 0
    ''' receives whatever FnFetchASLSRefNo returns for the header's FASTxnID, and slot 1 receives
    ''' that FASTxnID. Draft tags and "P" behave as in FnSetToDB, and any other tag returns an empty
    ''' array.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim AcctLdgrInsGrpID As String
            Dim arrStrBRValidateRes(2) As String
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
            objBL.ScrXmlCaption = Me.XMLCaption
            objBL.ScrXmlSchema = Me.XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Dim strArrRes(1) As String
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' The reference-number lookup result goes straight into slot 0, so callers
                    ' read it where other entry points put the "-1" or "0" status.
                    arrStrBRValidateRes(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    arrStrBRValidateRes(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    arrStrBRValidateRes = FnSetDraft(XMLStr)
                Case "P"
                    arrStrBRValidateRes = Fnprint(XMLStr, AllowOverride)
            End Select
            FnLSASMSG = arrStrBRValidateRes

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Entry point for saving. It parses the screen, sets the session fields and opens the
    ''' connection. It then routes "NC", "MC", "GC", "R" and "A" to FnConfirm, "NF" and "GF" to
    ''' FnSetDraft, and "P" to Fnprint. Transactions are begun inside those helpers, not here, and
    ''' Finally closes the connection whatever happens.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrStrBRValidateRes(2) As String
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
            objBL.ScrXmlCaption = Me.XMLCaption
            objBL.ScrXmlSchema = Me.XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Dim strArrRes(1) As String
            Select Case strOPRTN
                Case "NC", "MC", "GC", "R"

                    arrStrBRValidateRes = FnConfirm(XMLStr, AllowOverride)

                ' "A" is routed on its own but ends in the same FnConfirm call, which skips record
                ' validation for it.
                Case "A"

                    arrStrBRValidateRes = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    arrStrBRValidateRes = FnSetDraft(XMLStr)
                Case "P"
                    arrStrBRValidateRes = Fnprint(XMLStr, AllowOverride)
            End Select
            Return arrStrBRValidateRes

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes an entry for tag "D" inside a ReadCommitted transaction begun before dispatch. If
    ''' FnMiscTxnApprvdChk returns "-1", the queued records, the master rows and the ledger entries
    ''' are removed in that order. Otherwise removal goes ahead only when FnMiscTxnSendToEditChk
    ''' returns "-1", and ledger entries are then not touched. Each step runs only if the previous
    ''' one returned "-1", and the commit happens only when the final status is "-1". Any exception
    ''' rolls back and is rethrown.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim arrStrBRValidateRes(2) As String


        Dim ds As DataSet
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
            ' The transaction starts before the checks, so the queue delete, master delete and
            ' ledger delete either all commit or all roll back together.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

            objBL.ScrXmlCaption = Me.XMLCaption
            objBL.ScrXmlSchema = Me.XMLSchema
            ' FnDelUnAuthRecs finds the queued record by this key, so it must be built the same
            ' way FnSetMiscTran and FnSetDraft build it.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            Dim ds1 As DataSet

            Select Case strOPRTN
                Case "D"
                    ' Only the approved-check answer is stored here. Slot 1 is filled further down
                    ' by the repacked screen.
                    arrStrBRValidateRes(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If arrStrBRValidateRes(0) = "-1" Then
                        arrStrBRValidateRes = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If arrStrBRValidateRes(0) = "-1" Then
                            arrStrBRValidateRes = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If arrStrBRValidateRes(0) = "-1" Then
                                ' On failure the ledger call's message becomes StrErrMsg and the
                                ' status is forced to "0", which rolls back the two deletes
                                ' already done.
                                arrStrBRValidateRes = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                If arrStrBRValidateRes(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    arrStrBRValidateRes(1) = StrErrMsg
                                Else
                                    StrErrMsg = arrStrBRValidateRes(1)
                                    arrStrBRValidateRes(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        arrStrBRValidateRes(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If arrStrBRValidateRes(0) = "-1" Then
                            arrStrBRValidateRes = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If arrStrBRValidateRes(0) = "-1" Then
                                arrStrBRValidateRes = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If arrStrBRValidateRes(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = arrStrBRValidateRes(1)
                                    arrStrBRValidateRes(0) = "0"
                                End If
                            End If
                        Else
                            'If It is Approved then we r Sending Err Msg.--not allowing to send for edit to ur desired level
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' In the V099 case, slot 0 still holds the failed SendToEdit check result, so
                    ' that path rolls back.
                    If arrStrBRValidateRes(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If

            End Select
            ' Slot 1 is always replaced by the repacked screen XML, and StrErrMsg carries
            ' whichever message was set above.
            arrStrBRValidateRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return arrStrBRValidateRes
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Answers a UI event by reparsing the screen, applying FnSetTaskGrp and returning the repacked
    ''' XML with slot 0 set to "-1". Ctrl and EventName do not change the result, and no connection
    ''' is opened.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strErrReturn() As String = New String(2) {}

        Dim strReturn() As String = New String(2) {}
        Dim ds As New DataSet
        Try
            strReturn(0) = "-1"

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)

            strReturn(0) = "-1"
            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strReturn
        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Seeds a blank screen with session defaults. The first grid line gets the branch and
    ''' currency, the business date becomes the header date and the value date, and TBLCONTROL gets
    ''' the operating branch. Nothing is read from the database, and the result is "-1" unless an
    ''' exception escapes.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim ReturnValue(2) As String


        Try
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            ' These rows must already exist in the parsed XML, because the code writes Rows(0)
            ' directly and adds no rows.
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            ReturnValue(0) = "-1"

            ReturnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            FnInitPage = ReturnValue
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the list items for purpose as XML from objDALBSy.FnRtnListItem. The two named
    ''' purposes get no special handling, so every purpose takes the same path, and the control ID
    ''' and value collections passed are empty. dsOM is overwritten with the list data, so the
    ''' screen dataset from an earlier call is gone afterwards.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim TTLSTR As String
        Dim strCtrlID1 As New Collection
        Dim strCtrlVal1 As New Collection
        Dim dsFetchRtn As New DataSet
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
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, strCtrlVal1, strCtrlID1)
            TTLSTR = objTTDepr.FnDSToXML(dsOM)
            FnRtnListItem = TTLSTR
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region
#Region " Private Functions "


    ''' <summary>
    ''' Validates and then saves. Only "NC", "MC" and "GC" go through FnRecordValdtion; an explicit
    ''' "0" from it stops the save, and its array is returned as the result. "A" and "R" skip
    ''' validation because arrRes starts at "-1".
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrRes(2) As String
            arrRes(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then


                arrRes = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            ' Any validator answer other than "0", including "-1", lets the save go ahead.
            If Not (arrRes(0) = "0") Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    arrRes = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            FnConfirm = arrRes
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Performs the save for "NC", "GC", "MC", "A" and "R". It reloads the screen, splits it into a
    ''' header copy and grid lines, and sets approval and audit columns by tag. It then builds
    ''' header, detail and ledger XML, plus FAS XML when posting, and writes them, with ledger
    ''' posting and queueing, inside one ReadCommitted transaction. Slot 0 of the result is "-1"
    ''' after commit and "0" after rollback; slot 1 is the repacked screen XML in both cases. Every
    ''' builder runs before the transaction begins.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            Dim dsTranDet As New DataSet
            Dim dsTranMst As New DataSet
            Dim arrRes(2) As String
            Dim arrRet() As String = New String(2) {}
            Dim arrApprv(2) As String
            Dim HdrXML As String
            Dim DelRowsXML As String
            Dim DelLdgrXml As String
            Dim DetXML As String
            Dim ErrCode As String
            Dim LdgrXml As String
            Dim FASRecsXML As String = ""
            Dim strFasTxnXML As String = ""
            Dim BusnsDt As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID is kept in strKeyID because a successful "GC" save deletes the draft by
            ' it.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            ' This key uses the FASTxnID the screen sent; "NC" and "GC" rebuild it after the
            ' insert, using the new group number.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' This copy becomes the header set. The builders read dsTranMst.Tables(0).Rows(0) as
            ' the header, so every other table in front of it must be removed here. dsTranDet
            ' holds the grid lines instead.
            dsTranMst = dsOM.Copy
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"))
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            ' FnChkApprv answers for this menu. On "0" the entry is stamped approved by "Auto" at
            ' once. On any other answer it gets APPROVE "N" and SENDTOEDIT "Y"; FnAssignToDS
            ' ignores blank values, so the two "" calls in that branch only make sure the columns
            ' exist.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                arrApprv = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrApprv(0) = "0" Then
                    'to build dataset dsTranMst to build Ldgrs
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    FnInitDSForFAS()
                    ' FAS voucher XML is built only for entries posted now: auto-approved new
                    ' entries and approvals. For other operations FASRecsXML and strFasTxnXML stay
                    ' empty when passed to ledger posting.
                    FASRecsXML = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFasTxnXML = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    'if not approved
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                ' The creation stamp is applied after both approval branches, so
                ' FnBuildMiscTxnHdrDS and FnBuildHdrDS can read CrtdBy and CrtdDt for every "NC"
                ' or "GC" save.
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                'to build dataset dsTranMst to build Ldgrs
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' For "A", the approving user and time become LstApprvdBy and LstApprvdDt;
                ' FnBuildHdrDS also uses them as the creation stamp of the ledger header rows.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                FASRecsXML = FnBuildFASRecs(dsTranMst, dsTranDet)
                FnInitFASDS()
                strFasTxnXML = FnBuildFASDet(dsTranMst, dsTranDet)

            End If
            ' Rebuilds the four builder datasets empty. The builders write fixed row indexes, so
            ' rows left over from an earlier save would misalign them.
            FnInitializesDS()

            ' Order matters here. The header builder sets strIGrp. The detail builder then sets
            ' intFinVal, fills missing TxnInsGrpSlNo and TxnIDHdr in dsTranDet, and fills
            ' dsMiscDet. FnBuildHdrDS reads all of these, including dsMiscDet rows by the same
            ' index.
            HdrXML = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            DetXML = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)

            LdgrXml = FnBuildHdrDS(dsTranMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction starts only here. The insert, office note, ledger posting, draft
                ' delete and queue insert below all commit or roll back together at the end.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                arrRes = objDAL.FnInsertMiscTran(strUnqID, HdrXML, DetXML, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If arrRes(0) = "-1" Then
                    'Note INsert 

                    If strOPRTN = "NC" Then
                        ' Only "NC" calls FnInsertOffiNoteAttch at this point; a "GC" save skips
                        ' it.
                        FnInsertOffiNoteAttch(HdrXML, strMnuID, AllowOverride)
                    End If

                    ' The new group number replaces FASTxnID in both the key and the header row,
                    ' so the queued copy and the XML returned to the screen both carry it.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp

                    ' Grid rows are marked "U" and written back together with the numbers the
                    ' detail builder filled in. A later "MC" builds any row not marked "MI" or
                    ' "NI" as an update.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = arrRes(1)

                    ' The P023 text takes the group number as its parameter and is appended after
                    ' the insert's own message.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    objILP.ScrXmlCaption = Me.XMLCaption
                    ' Ledger posting gets the ledger XML, an empty deleted-rows XML, and the FAS
                    ' XML, which is empty unless the entry was auto-approved.
                    arrRes = objILP.FnInsertInstLdgrEntry(strUnqID, LdgrXml, "", FASRecsXML, strFasTxnXML, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    ' For "GC", the source draft is deleted only after posting succeeds. A failed
                    ' delete sets slot 0 to "0" and appends P027, so the whole save rolls back.
                    ' For "NC", the posting result decides directly.
                    If strOPRTN = "GC" And arrRes(0) = "-1" Then
                        arrRes = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If arrRes(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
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
                ' Rows deleted from the grid arrive as bare row XML in TranDet_DelRows. Wrapping
                ' them in NewDataSet lets FnXMLToDS parse them, and FnBuildDelXMl turns them into
                ' "WH" ledger rows. The value is compared without trimming, and an empty value
                ' means no rows are passed.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    DelRowsXML = ""
                    DelLdgrXml = ""
                Else
                    DelRowsXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    DelLdgrXml = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(DelRowsXML))
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The deleted rows go to the modify call as XML, and their ledger rows go to
                ' posting separately as DelLdgrXml.
                arrRes = objDAL.FnModifyMiscTran(strUnqID, HdrXML, DetXML, DelRowsXML, strMnuID, strOPRTN, strLang, Xmlstr)

                If arrRes(0) = "-1" Then
                    StrErrMsg = arrRes(1)
                    If strOPRTN = "MC" Then
                        FnInsertOffiNoteAttch(HdrXML, strMnuID, AllowOverride)
                    End If
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    objILP.ScrXmlCaption = Me.XMLCaption
                    arrRes = objILP.FnInsertInstLdgrEntry(strUnqID, LdgrXml, DelLdgrXml, FASRecsXML, strFasTxnXML, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If Not arrRes(0) = "-1" Then
                        StrErrMsg = arrRes(1)
                    End If
                Else
                    StrErrMsg = arrRes(1)
                End If

            ElseIf strOPRTN = "R" Then
                ' A reject first calls FnReject and only then FnRejectMiscTran; nothing is posted.
                ' If FnReject fails, arrRes keeps its empty initial slots, so the final check
                ' rolls back.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                arrRet = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrRet(0) = "-1" Then
                    arrRes = objDAL.FnRejectMiscTran(strUnqID, HdrXML, DetXML, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = arrRes(1)
                End If

            ElseIf strOPRTN = "A" Then


                DelRowsXML = ""
                strMsgs = ""
                ' FnApprove uses its own status codes: "1" means go ahead, and "2" to "5" map to
                ' the message keys below. "2" is turned into "-1", so that case commits without
                ' the approve and posting calls.
                Dim objInitPage As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = objUnAuth

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' FnApprove works on the queued record under strScrMVal, which here still holds
                ' the FASTxnID the screen sent.
                arrRes = objInitPage.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                If arrRes(0) = "1" Then
                    If strOPRTN = "A" Then
                        FnInsertOffiNoteAttch(HdrXML, strMnuID, AllowOverride)
                    End If
                    arrRes = objDAL.FnApproveMiscTran(strUnqID, HdrXML, DetXML, DelRowsXML, strMnuID, strOPRTN, strLang, Xmlstr)

                    If arrRes(0) = "-1" Then
                        StrErrMsg = arrRes(1)
                        objILP.ScrXmlCaption = Me.XMLCaption
                        arrRes = objILP.FnInsertInstLdgrEntry(strUnqID, LdgrXml, "", FASRecsXML, strFasTxnXML, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        If strOPRTN = "A" And arrRes(0) = "-1" Then
                            ' preadvpay from the screen header is passed on only after ledger
                            ' posting has succeeded.
                            Dim strPreadvtxn As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("preadvpay")
                            arrRes = objDAL.FnPreAdvancePayement(strUnqID, HdrXML, DetXML, strOPRTN, strPreadvtxn)
                        End If
                    End If
                    If arrRes(0) = "-1" Then
                        strMsgs = ""
                        ' If slot 2 of the last call is not "0", it becomes the parameter of the
                        ' P042 message, which is appended after the main message.
                        If Not arrRes(2) = "0" Then
                            strMsgs = clsXMLMessage.FnAssgnMsgParam(arrRes(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                        End If
                        ' The approved record is removed from the queue under strScrMVal. A
                        ' failure there selects E002 and rolls the approval back.
                        arrRes = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                        If arrRes(0) = "-1" Then
                            ErrCode = "P003"
                        Else
                            ErrCode = "E002"
                        End If

                    Else
                        StrErrMsg = arrRes(1)
                    End If
                Else
                    If arrRes(0) = "2" Then
                        ErrCode = "P014"
                        arrRes(0) = "-1"
                    ElseIf arrRes(0) = "3" Then
                        ErrCode = "P007"
                    ElseIf arrRes(0) = "4" Then
                        ErrCode = "V040"
                    ElseIf arrRes(0) = "5" Then
                        ErrCode = "P008"
                    End If
                End If

                objInitPage = Nothing
                ' ErrCode stays unset when approval, posting or the pre-advance call failed; in
                ' that case only the message already in StrErrMsg is returned.
                If Not ErrCode = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ErrCode, "PROCESS", objTTDepr.FNReadResource(ErrCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If

            ' The same FnChkApprv check decides the queue. "-1" means approval is required, so the
            ' saved entry is copied into the unauthorized store under strScrMVal. A modify is
            ' always queued, because it was saved awaiting edit. Any other answer counts as
            ' success with nothing queued.
            If arrRes(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then

                arrRes = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrRes(0) = "-1" Or strOPRTN = "MC" Then
                    ' The whole screen dataset is queued, including the new group number and the
                    ' refreshed grid XML. A "0" from FnSetUnAuthorize appends E002 and causes a
                    ' rollback.
                    arrRes = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If arrRes(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    arrRes(0) = "-1"
                End If
            End If
            ' Slot 1 carries the screen XML either way, so the caller sees the messages; only slot
            ' 0 tells a commit from a rollback.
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
        Catch
            ' Exceptions roll back only when a transaction was begun, and are then rethrown.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the one-row MiscTxnHdr XML in attribute form. "NC" and "GC" draw a new group number
    ''' from the "IGRP" sequence for strBrId, while "MC", "A" and "R" reuse the header's FASTxnID;
    ''' the number goes into both InsGrpID and FASTxnID. The columns copied depend on the tag:
    ''' creation and approval values with status "I" for new entries, modification values with "U"
    ''' for "MC", approval values for "A", and only Reject "Y" for "R".
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim newrow As DataRow
            Dim strRetXml As String
            Dim dsKeyDet, dsOffNum As New DataSet
            newrow = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(newrow)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then

                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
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
                .Item("Attach") = dsTranMst.Tables(0).Rows(0).Item("Attach")
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    .Item("GrdRecStatus") = "I"
                Else
                    If strOPRTN = "MC" Then
                        .Item("LstModDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                        .Item("LstModBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                        .Item("GrdRecStatus") = "U"
                    Else
                        If strOPRTN = "A" Then
                            .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                            .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                            .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                            .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                            .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        Else
                            If strOPRTN = "R" Then
                                .Item("Reject") = "Y"
                            End If
                        End If
                    End If
                End If
            End With

            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            strRetXml = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            FnBuildMiscTxnHdrDS = strRetXml
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the MiscTxnDet XML in attribute form. Each row gets its operation type and ID from
    ''' the line's debit or credit side, option values from FnFetchBusnsOprtnDet, and its amount
    ''' from DrAmt or CrAmt. Its status is "NI" for "NC" and the grid's own status otherwise.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim newrow As DataRow
            Dim strRetXml As String
            Dim dsBusOprDet, dsOprnId, dsDef As New DataSet
            Dim i, j, intchk As Integer
            Dim strPrd, strOprId, strGlhead As String
            Dim strTxnType, strPrdType, strOptnType As String

            j = 0
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1

                If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) <> "" Then
                    If dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") > j Then
                        j = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next
            i = 0
            If Not Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) = "" Then
                dsDef = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"))
                For i = 0 To dsDef.Tables(0).Rows.Count - 1
                    If dsDef.Tables(0).Rows(i).Item("TxnInsGrpSlNo") > j Then
                        j = dsDef.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            intFinVal = j

            intchk = 0
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                newrow = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(newrow)
                strPrd = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGlhead = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                ' For the first line, a non-blank BOID is used as the operation ID; the credit
                ' lookup still runs because its second table supplies PrdType. Later lines, and a
                ' first line without BOID, take OprtnId from the credit or debit lookup according
                ' to TxnType.
                If i = 0 Then
                    'To pass the Deatils of Acct/Boid for the category selection in txn condn setup
                    If Not Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                        strOprId = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrd)
                    Else
                        If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                            dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrd)
                            strOprId = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrd)
                            strOprId = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrd)
                        strOprId = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrd)
                        strOprId = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If

                ' PrdType selects the sequence for new transaction IDs: a PrdType of "X" draws
                ' from purpose "XTXN" for strBrId.
                strPrdType = dsOprnId.Tables(1).Rows(0).Item("PrdType")
                ' Option details are looked up with "D" or "C" and the chosen operation ID; row 0
                ' of the first table supplies OptnType and OptnId.
                dsBusOprDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGlhead, IIf(strTxnType = "Debit", "D", "C"), strOprId, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(i)

                    ' Blank serial numbers continue from j, and filled ones are kept, so existing
                    ' lines keep their numbers on a modify.
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = j + 1
                        dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = j + 1
                        j = j + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") 'To differenitate the existing and new rows
                    End If

                    ' Only lines without a TxnIDHdr get a new ID; lines that already have one keep
                    ' it, so a modify does not renumber saved lines.
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")) = "" Then

                        dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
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
                    .Item("OprID") = strOprId

                    .Item("OptnType") = dsBusOprDet.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnID") = dsBusOprDet.Tables(0).Rows(0).Item("OptnId")
                    ' Any TxnType other than "Debit" is treated as a credit, which gives "C" and
                    ' CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""

                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""

                    ' EMICHG is copied from the grid's CBOEMI column.
                    .Item("EMICHG") = dsTranDet.Tables(0).Rows(i).Item("CBOEMI")

                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus")
                    End If
                End With

            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strRetXml = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            FnBuildMiscTxnDetDS = strRetXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger XML. For every grid line it fills one header row and one detail row,
    ''' serializes them in attribute form inside a Ledger and NewDataSet block, then removes both
    ''' rows so the next line again uses row 0; two lines give two consecutive Ledger blocks. It
    ''' adds a BRDID column to DetailLdgr on every call, and adding an existing column throws, so
    ''' FnInitializesDS must recreate dsOwnDet before each call.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim newrow As DataRow
            Dim newrow1 As DataRow
            Dim i, j, mnInsSno As Integer
            Dim StrDetXml As String
            Dim strPrd, strOprId, strGlhead As String
            Dim strTxnType, strOptnType As String
            Dim Ldgr As String
            Dim dsLdgr, dsOprnId, dsOprnId2, dsOprnId3, dsContraDr, dsDef As New DataSet
            Dim strRetXml As String
            j = 0
            dsLdgr = New DataSet
            dsOprnId = New DataSet
            dsOprnId2 = New DataSet
            dsContraDr = New DataSet

            mnInsSno = intFinVal
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                newrow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(newrow)
                ' The credit and debit lookups by product give the line's own operation ID when no
                ' BOID is set, and the two generic lookups give the contra IDs below. The credit
                ' lookup's second table also names the ledger.
                dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsOprnId2 = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsOprnId3 = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraDr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                Ldgr = dsOprnId.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(j)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(i).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(i).Item("TTNDAcctlsas")
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprnId2.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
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

                        ' For "MC", lines marked "MI" or "NI" are inserted and all others updated.
                        ' After this test every line gets the modification user and time as CrtdBy
                        ' and CrtdDt, whichever branch ran.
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
                    ' HdrUnqID is the line's 1-based position, and the detail row below carries
                    ' the same value so the two rows pair up.
                    .Item("HdrUnqID") = i + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = Ldgr


                    .Item("TxnSrc") = "M"

                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With

                dsOwnHdr.DataSetName = "NewDataSet"
                ' Only the content inside NewDataSet is taken from the serialized header, so the
                ' header and detail rows sit together inside one NewDataSet in each Ledger block.
                StrDetXml = StrDetXml & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                newrow1 = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(newrow1)
                strPrd = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGlhead = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                ' The option lookup uses the OprID just chosen for the header row, so a BOID also
                ' drives the option details.
                strOprId = dsOwnHdr.Tables(0).Rows(j).Item("OprID")
                dsDef = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGlhead, IIf(strTxnType = "Debit", "D", "C"), strOprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(j)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsDef.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnName") = dsDef.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID here is the line's GL head. The option type and names come from
                    ' FnFetchBusnsOprtnDet, and the settlement values come from its second table.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                    .Item("SetlmntID") = dsDef.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsDef.Tables(1).Rows(0).Item("SetlmntName")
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
                    ' For a "BRS" ledger, only lines marked "MI" or "NI" in the grid draw a BRDID
                    ' from the sequence named after the ledger; other lines leave it empty.
                    If Ldgr = "BRS" Then
                        If dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(Ldgr, strBrId)
                        End If
                    End If
                    ' Contra rule: when the first line has a BOID, every later line uses that BOID
                    ' as its contra. The first line, and every line when the first has no BOID,
                    ' use the generic opposite operation. For example, a credit line with no BOID
                    ' gets the generic MISCTRANDR OprtnId.
                    If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                        If Not i = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprnId3.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnId3.Tables(0).Rows(0).Item("OprtnId")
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

                    ' Only a single-space serial gets a new number counting up from intFinVal; any
                    ' other value, including one just filled in by FnBuildMiscTxnDetDS, is copied.
                    If dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = mnInsSno + 1
                        mnInsSno = mnInsSno + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = Ldgr
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strRetXml = objTTDepr.FnXMLInAttrFrmt(dsOwnDet)
                StrDetXml = StrDetXml & clsXMLMessage.GetTagValue(strRetXml, "NewDataSet")

                StrDetXml = StrDetXml & "</NewDataSet></Ledger>"

                ' Removing row 0 after each block keeps index j at 0, which the With blocks above
                ' rely on.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildHdrDS = StrDetXml
            FnBuildHdrDS = FnBuildHdrDS
        Catch ex As Exception
            Throw
        End Try

    End Function

    'Actions Done When Send For Edit Need to Done for Totals 
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim newrow As DataRow
            Dim newrow1 As DataRow
            Dim i, j, mnInsSno As Integer
            Dim StrDetXml As String
            Dim strPrd, strOprId, strGlhead As String
            Dim strTxnType As String
            Dim Ldgr As String
            Dim dsLdgr, dsOprnId, dsOprnId2, dsOprnId3, dsContraDr, dsDef As New DataSet
            Dim strRetXml As String
            j = 0

            dsLdgr = New DataSet
            dsOprnId = New DataSet
            dsOprnId2 = New DataSet
            dsContraDr = New DataSet

            mnInsSno = 0
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                newrow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(newrow)
                dsOprnId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsOprnId2 = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsOprnId3 = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraDr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                Ldgr = dsOprnId.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(j)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("OprBrID") = strBrId

                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprnId2.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    End If


                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("GrdRecStatus") = "WH"

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = Ldgr
                    .Item("TxnSrc") = "M"

                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With

                dsOwnHdr.DataSetName = "NewDataSet"
                StrDetXml = StrDetXml & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                newrow1 = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(newrow1)
                strPrd = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGlhead = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                strOprId = dsOwnHdr.Tables(0).Rows(j).Item("OprID")
                dsDef = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGlhead, IIf(strTxnType = "Debit", "D", "C"), strOprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(j)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsDef.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnName") = dsDef.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsDef.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsDef.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsDef.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0


                    ' Contra IDs follow the same rule as in FnBuildHdrDS, keyed on the BOID of the
                    ' first deleted row.
                    If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                        If Not i = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprnId3.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnId3.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = Ldgr
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strRetXml = objTTDepr.FnXMLInAttrFrmt(dsOwnDet)
                StrDetXml = StrDetXml & clsXMLMessage.GetTagValue(strRetXml, "NewDataSet")

                StrDetXml = StrDetXml & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildDelXMl = StrDetXml
            FnBuildDelXMl = FnBuildDelXMl
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns a dataset with the same schema as dsTranDet that holds only the rows whose TxnType
    ''' equals strFilterTyp, for example "Debit". The schema is copied through XML, so the result
    ''' starts empty, and rows are loaded with LoadDataRow without accepting changes. The filter
    ''' value is placed between single quotes in a Select expression, so it must not itself contain
    ''' a quote.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim arrRows() As Object
        Dim dsFiltered, CloneDs As New DataSet
        Dim TestTable As New DataTable
        Dim rw As DataRow
        Dim ndx As Integer
        TestTable.NewRow()
        CloneDs = dsTranDet.Copy
        Dim strSchema As String
        Dim oStringReader As Object
        strSchema = CloneDs.GetXmlSchema.ToString

        oStringReader = New System.IO.StringReader(strSchema)

        dsFiltered.ReadXmlSchema(oStringReader)
        If CloneDs.Tables(0).DefaultView.Count <> 0 Then
            TestTable = CloneDs.Tables(0).Copy()
        End If
        arrRows = CloneDs.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        Dim NewRow() As Object

        For ndx = 0 To arrRows.Length - 1
            NewRow = arrRows(ndx).ItemArray
            dsFiltered.Tables(0).LoadDataRow(NewRow, False)
        Next ndx

        FnFilteredDS = dsFiltered

    End Function

    ''' <summary>
    ''' The order among these four does not matter, but all four must run before the header, detail
    ''' and ledger builders of each save.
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
    ''' Every header ledger column is a string, so numbers such as HdrUnqID are stored as text.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try

            Dim objColumn As DataColumnCollection
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            objColumn = dsOwnHdr.Tables(0).Columns
            With objColumn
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
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' TokenNo is the only column typed as Int32; BRDID is added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            Dim objColumn As DataColumnCollection

            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            objColumn = dsOwnDet.Tables(0).Columns
            With objColumn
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
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' ApprvdDt and ApprvdBy are part of this schema, but no builder here fills them.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try

            Dim objColumn As DataColumnCollection
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            objColumn = dsMiscHdr.Tables(0).Columns
            With objColumn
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
    ''' Column set of the detail XML built by FnBuildMiscTxnDetDS; the table is renamed MiscTxndet
    ''' before it is serialized.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            Dim objColumn As DataColumnCollection
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            objColumn = dsMiscDet.Tables(0).Columns
            With objColumn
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
                .Add("EMICHG", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Holds the single row built by FnBuildFASDet. It must be recreated right before that call,
    ''' because FnBuildFASDet writes row 0.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            Dim objColumn As DataColumnCollection
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            objColumn = dsFasDet.Tables(0).Columns
            With objColumn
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
    ''' Builds one row from the operating branch, the header business date, the user, the log date
    ''' (not the timestamp) and the header's FASTxnID as it stands at build time. In FnSetMiscTran
    ''' this runs before the header builder, so for "NC" and "GC" it carries the FASTxnID the screen
    ''' sent, not the new group number.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim newrow As DataRow
            Dim strRetXml As String
            newrow = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(newrow)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            strRetXml = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            FnBuildFASDet = strRetXml
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Called by FnFetchFrmDB after the session fields are set. "V" and "M" validate the key fields
    ''' and then load through FnFetchDetls, and a failed validation is returned as it is. "G", "U"
    ''' and "H" load a stored copy through FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim arrStrBRValidateRes(2) As String
            Dim strRes() As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    arrStrBRValidateRes = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If arrStrBRValidateRes(0) = "-1" Then
                        arrStrBRValidateRes = FnFetchDetls(XMLStr)
                    End If
                ' if user press U = do the fetch from Unauth
                Case "G", "U", "H"
                    arrStrBRValidateRes = FnFetchHDU(XMLStr)
            End Select
            FnView = arrStrBRValidateRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher list report for the current entry. It reads the report's parameter list,
    ''' resolves each parameter by its section code, asks objViewReport for a URL, stores the URL in
    ''' TBLCONTROLDEF.URL and appends a message naming the FASTxnID. Business-rule validation runs
    ''' first unless AllowOverride is True, and a "0" from it is returned unchanged. There is no
    ''' Catch, so exceptions propagate once Finally has closed the connection.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim dsTrnHdr, dsTrnDtls, DS1 As DataSet
        Dim Vchcount() As String = New String(2) {}
        Dim strVchId As String
        Dim strURL As String = ""
        Dim strReceiptNum As String
        Dim strPrnBrId As String
        Try
            Dim arrStrBRValidateRes() As String = New String(2) {}
            Dim Vchrcount() As String = New String(3) {}
            Dim IBTNo As String
            Dim GetVchNo() As String
            Dim ConvrtXml As String
            Dim strDate As String
            Dim strTxnxml As String

            dsTrnDtls = New DataSet
            dsTrnHdr = New DataSet
            DS1 = New DataSet
            Dim ArrTblName() As String = New String(2) {}
            Dim arrVal, arrReportDet(), arrReportName(), ArrFldName(), ArrUsrOpVal, arrAcctType() As String
            Dim x As Integer
            Dim modNm As String
            Dim arrPOparam As String
            Dim Drow As DataRow
            Dim morPchrge As Double
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strPrnBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' strUnqID is not recomputed here; the connection uses the key left by the entry point
            ' that called Fnprint.
            objTxn.FuncCreateConnection(strUnqID, strConn)


            Const strRptID As String = "VchrLst"
            Dim strParamXML As String
            strParamXML = objTTDepr.FnDSToXML(dsOM)

            Dim dsReportCtrl As New DataSet
            ' The second column of TBLCONTROL must hold XML whose first table has at least two
            ' rows. Rows(0) and Rows(1) are both written below with the same voucher filters: the
            ' business date, type "JVP", option "ALL" and FASTxnID as the starting number.
            dsReportCtrl = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1))
            dsReportCtrl.Tables(0).TableName = "TBLCONTROL"
            dsReportCtrl.Tables(0).Columns.Add("VchrDt")
            dsReportCtrl.Tables(0).Columns.Add("VchrType")
            dsReportCtrl.Tables(0).Columns.Add("FromDate")
            dsReportCtrl.Tables(0).Columns.Add("OptionType")
            dsReportCtrl.Tables(0).Columns.Add("ToDate")
            dsReportCtrl.Tables(0).Columns.Add("FromNo")
            dsReportCtrl.Tables(0).Columns.Add("ToNo")

            dsReportCtrl.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsReportCtrl.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsReportCtrl.Tables(0).Rows(0).Item("FromDate") = ""
            dsReportCtrl.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsReportCtrl.Tables(0).Rows(0).Item("ToDate") = ""
            dsReportCtrl.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsReportCtrl.Tables(0).Rows(0).Item("ToNo") = ""

            dsReportCtrl.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsReportCtrl.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsReportCtrl.Tables(0).Rows(1).Item("FromDate") = ""
            dsReportCtrl.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsReportCtrl.Tables(0).Rows(1).Item("ToDate") = ""
            dsReportCtrl.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsReportCtrl.Tables(0).Rows(1).Item("ToNo") = ""
            ' AllowOverride is compared with the string "True", so True skips FnBrValidation and
            ' counts as passed.
            If Not AllowOverride = "True" Then
                arrStrBRValidateRes = objbr.FnBrValidation(strMnuID, strParamXML, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                arrStrBRValidateRes(0) = "-1"
            End If

            ' Only a validator status equal to 0 stops printing; any other status continues with
            ' the report.
            If arrStrBRValidateRes(0) = 0 Then

            Else

                arrStrBRValidateRes(0) = "-1"
                arrStrBRValidateRes = objReports.FnGetParamByOrder(strUnqID, strRptID)

                If arrStrBRValidateRes(0) = "-1" Then
                    dsTrnDtls = objTTDepr.FnXMLToDS(arrStrBRValidateRes(1))
                    ReDim arrReportDet(dsTrnDtls.Tables(0).Rows.Count - 1)
                    ReDim ArrFldName(dsTrnDtls.Tables(0).Rows.Count - 1)
                    ReDim arrReportName(dsTrnDtls.Tables(0).Rows.Count - 1)
                    ' Each parameter becomes "name=value". Section "D" looks the field up in
                    ' dsReportCtrl, "H" reads an entity variable, "X" appends arrPOparam, and "V"
                    ' uses ParamValue from the parameter row. Any other section leaves only the
                    ' name.
                    For x = 0 To dsTrnDtls.Tables(0).Rows.Count - 1
                        arrReportDet(x) = dsTrnDtls.Tables(0).Rows(x)("ParameterName")
                        arrReportName(x) = dsTrnDtls.Tables(0).Rows(x)("ParamTblName")
                        ArrFldName(x) = dsTrnDtls.Tables(0).Rows(x)("ParameterField")
                        modNm = dsTrnDtls.Tables(0).Rows(x)("ParamSection")
                        If modNm = "D" Then
                            arrReportDet(x) = arrReportDet(x) + "=" + FnGetFldValues(dsReportCtrl, arrReportName(x), ArrFldName(x))
                        ElseIf modNm = "H" Then
                            arrReportDet(x) = arrReportDet(x) + "=" + objBSyGen.FnRtnEntColValue(ColnEntVar, ArrFldName(x))
                        ElseIf modNm = "X" Then
                            arrReportDet(x) = arrReportDet(x) + "=" + arrPOparam
                        ElseIf modNm = "V" Then
                            arrReportDet(x) = arrReportDet(x) + "=" + dsTrnDtls.Tables(0).Rows(x)("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report call, and again in Finally.
                    objTxn.FuncCloseConnection(strUnqID)
                    ' ViewReport receives the parameter strings in the order FnGetParamByOrder
                    ' returned them.
                    strURL = objViewReport.ViewReport(strUnqID, strRptID, strUsrID, arrReportDet, Nothing, Nothing)
                    arrStrBRValidateRes(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL

                    strReceiptNum = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                    ' This message text is built in place with the FASTxnID, not read from the
                    ' resources.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNum, "")

                    arrStrBRValidateRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    arrStrBRValidateRes(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    arrStrBRValidateRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If

            Return arrStrBRValidateRes
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Returns the FieldName value from row 0 of the first table named TableName. A blank or
    ''' whitespace value becomes the text "Null", so "  " gives "Null". When no table has that name,
    ''' the function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim value As Object
        Dim dsrw As Integer
        Try
            For dsrw = 0 To Ds.Tables.Count - 1
                If Ds.Tables(dsrw).TableName = TableName Then
                    value = Ds.Tables(dsrw).Rows(0).Item(FieldName)
                    If Len(Trim(value)) = 0 Then
                        value = "Null"
                    End If
                    Return value
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads an existing entry for "V" or "M". FnMiscTran_Sel fetches the lines. "V" puts them in
    ''' the grid and loads record status into the entity variables, while "M" loads the queued copy
    ''' of the record through FnFetchFrmUnAuth and FnChkRtnDS, and tries the queue even when the
    ''' select returns "0". The final block maps statuses to messages: "-1" passes through, "6"
    ''' gives P009, and other failures give P019 for "V" or V017 for "M", unless slot 2 is "0".
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim brF, BusnsDt As String
        Dim arrRes(2), arrChk(2) As String
        Dim ds As DataSet
        Dim ibno As String
        Dim strFASTxnID As String
        Dim strTempStr As String
        Dim arrMisc(2) As String


        Try
            arrChk = New String(2) {}
            arrMisc = New String(2) {}
            ds = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strTxnFlg = "Y"

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If


            ibno = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
            strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            BusnsDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

            ' Lines are selected by the header's FASTxnID and business date; IBTNo is used only in
            ' the key built below.
            arrMisc = objDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strTempStr, BusnsDt, "0")

            If arrMisc(0) = "-1" Then
                If strOPRTN = "V" Then
                    ds = objTTDepr.FnXMLToDS(arrMisc(1))
                    ds.Tables(0).TableName = "ITEMDET"
                    ds.Tables(0).Columns.Remove("FASTxnID")
                    ds.Tables(0).Columns.Remove("BusnDt")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(ds)
                    strScrMVal = ibno & "|" & strFASTxnID & "|" & BusnsDt
                    ' Record status for the key ibno|FASTxnID|BusnDt is loaded into the entity
                    ' variables before the screen is repacked.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    arrMisc(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And arrMisc(0) = "-1" Then

                    strScrMVal = ibno & "|" & strFASTxnID & "|" & BusnsDt

                    arrMisc = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If arrMisc(0) = "-1" Then
                        arrMisc = FnChkRtnDS(objTTDepr.FnXMLToDS(arrMisc(1)), XMLstr)
                    End If
                Else
                    'If unauthorized. No further editing without auth'ing
                    arrMisc(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    arrMisc(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    arrMisc(2) = "0"
                End If
            ElseIf strOPRTN = "M" And arrMisc(0) = "0" Then


                strScrMVal = ibno & "|" & strFASTxnID & "|" & BusnsDt

                arrMisc = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrMisc(0) = "-1" Then
                    arrMisc = FnChkRtnDS(objTTDepr.FnXMLToDS(arrMisc(1)), XMLstr)
                End If
            End If

            If arrMisc(0) = "-1" Then
                arrRes(0) = "-1"
                arrRes(1) = arrMisc(1)
            ElseIf arrMisc(0) = "6" Then
                arrRes(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                arrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                ' Slot 2 "0" marks a result whose slot 1 already holds the repacked screen with
                ' its message, as the V038 branch sets it; such a result is passed through without
                ' a further message.
                If arrMisc(2) = "0" Then
                    arrRes(0) = "0"
                    arrRes(1) = arrMisc(1)
                Else
                    arrRes(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If


                    arrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            FnFetchDetls = arrRes
        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Loads a stored copy by HDU_PK_ID: "G" from drafts and "U" from the queue. "H" makes no call,
    ''' so arrChk stays empty and the Err013 message is returned. With a blank key, slot 0 becomes
    ''' "0", so the tag's error message is appended as well. Any result other than "-1" appends that
    ''' message and returns the repacked screen.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim Tbl_MiscTxnHdr_DEF, Tbl_MiscTxnDet_DEF, tbl_Control_DEF, defTblCtrl As DataTable
            Dim ds, dsTranDet As DataSet
            Dim HDU As String
            Dim arrChk(2), arrMisc(2), real() As String
            Dim ibno As String
            Dim TRX As String
            Dim dsTranHdr_DEF1 As New DataTable("FAS_tDayTrans")
            Dim BusnsDt As String
            Dim realBrID As String
            Dim arrRes(2) As String
            arrChk = New String(2) {}
            arrMisc = New String(2) {}
            real = New String(2) {}
            ds = New DataSet
            dsTranDet = New DataSet
            Tbl_MiscTxnHdr_DEF = New DataTable(strTNameHdr)
            tbl_Control_DEF = New DataTable("TBLCONTROL")
            defTblCtrl = New DataTable("TBLCONTROLDEF")


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"

            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    arrChk = objDrafts.FnGetDraft(strUnqID, strKeyID)
                ElseIf strOPRTN = "U" Then
                    arrChk = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                ElseIf strOPRTN = "H" Then
                End If

                If arrChk(0) = "-1" Then
                    ' FnChkRtnDS replaces dsOM with the stored screen when the stored record holds
                    ' data.
                    arrChk = FnChkRtnDS(objTTDepr.FnXMLToDS(arrChk(1)), XMLstr, strOPRTN)
                End If
            Else
                'No need to call the DB here. All required info available in XML
                arrChk(0) = "0"
                arrChk(1) = XMLstr
            End If

            If arrChk(0) <> "-1" Then

                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If

                arrChk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchHDU = arrChk
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Queues the saved screen for approval under strScrMVal. For "MC", an existing queued record
    ''' under strMnuID is updated with ModBy and ModDt; otherwise a new record is inserted. When
    ''' ParentMnuId is set and FnFetchFrmUnAuth answers "0" for it, a parent record with ParentXML
    ''' is inserted first, and the screen's own record only if that succeeds. Every insert failure
    ''' is normalised to "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim arrRes(2) As String
            Dim arrUnAuth(2) As String

            Dim objUnAuthCur As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = objUnAuth
            ' FuncInitComp runs before any queue call. objUnAuthCur refers to the same object as
            ' objUnAuth, so the later calls made through objUnAuth see that initialisation.
            objUnAuthCur.FuncInitComp()
            If Oprtn = "MC" Then
                arrUnAuth = objUnAuthCur.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                ' Example: "MC" with no queued answer under its own menu and ParentMnuId "P1",
                ' whose lookup also answers "0", inserts the "P1" record and then its own. If the
                ' parent lookup answers anything else, only the own record is inserted.
                If arrUnAuth(0) = "0" Then


                    If Not Me.ParentMnuId = "" Then
                        arrUnAuth = objUnAuth.FnFetchFrmUnAuth(UnqID, Me.ParentMnuId, strScrMVal, OprBrID)
                        If arrUnAuth(0) = "0" Then
                            arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, Me.ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Me.ParentXML)

                            If arrUnAuth(0) = "-1" Then
                                arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If arrUnAuth(0) <> "-1" Then
                                    arrUnAuth(0) = "0"
                                End If
                            Else
                                arrUnAuth(0) = "0"
                            End If
                        Else
                            arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrUnAuth(0) <> "-1" Then
                                arrUnAuth(0) = "0"
                            End If
                        End If
                    Else
                        arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If arrUnAuth(0) <> "-1" Then
                            arrUnAuth(0) = "0"
                        End If
                    End If
                Else
                    arrUnAuth = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            Else
                If Not Me.ParentMnuId = "" Then
                    arrUnAuth = objUnAuth.FnFetchFrmUnAuth(UnqID, Me.ParentMnuId, strScrMVal, OprBrID)
                    If arrUnAuth(0) = "0" Then
                        arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, Me.ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Me.ParentXML)

                        If arrUnAuth(0) = "-1" Then
                            arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arrUnAuth(0) <> "-1" Then
                                arrUnAuth(0) = "0"
                            End If
                        Else
                            arrUnAuth(0) = "0"
                        End If
                    Else
                        arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If arrUnAuth(0) <> "-1" Then
                            arrUnAuth(0) = "0"
                        End If
                    End If
                Else
                    arrUnAuth = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                    If arrUnAuth(0) <> "-1" Then
                        arrUnAuth(0) = "0"
                    End If
                End If
            End If

            objUnAuthCur = Nothing

            FnSetUnAuthorize = arrUnAuth

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen as a draft under strScrMVal in its own transaction: it inserts when
    ''' HDU_PK_ID is blank and updates that draft otherwise. A commit appends P005 and a rollback
    ''' appends P026; slot 1 is the repacked screen either way. The connection is closed here before
    ''' returning, in addition to the caller's own close.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim DraftPk As String
            Dim arrDraft(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim strXml As String = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            DraftPk = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If DraftPk = "" Then
                    arrDraft = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXml, strUsrID, strLogDtTime)
                Else
                    arrDraft = .FnUpdateDraft(strUnqID, DraftPk, strDispFld, strXml, strUsrID, strLogDtTime)
                End If
            End With
            If arrDraft(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                arrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                arrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return arrDraft
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces dsOM with the screen stored in the first cell of DS, and keeps the current
    ''' HDU_PK_ID so the request's key survives the swap. For "M", "U" and "H", record status is
    ''' then loaded into the entity variables; "U" and "H" first rebuild strScrMVal from the stored
    ''' data, while "M" uses the key set by FnFetchDetls. The decisions use the field strOPRTN, not
    ''' Oprtn. If DS has no table or no row, the returned array stays empty.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsTranDet As New DataSet
            Dim HDD As String
            Dim ArrDraft(2) As String
            Dim data As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            HDD = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    data = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(data)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = HDD
                            ArrDraft(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                If strOPRTN = "U" Or strOPRTN = "H" Then
                                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                                End If
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            ArrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ArrDraft(0) = "0"
                            ArrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        ArrDraft(0) = "0"
                        ArrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            FnChkRtnDS = ArrDraft
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces DsFas with one empty TransactionDetails table. It must run right before
    ''' FnBuildFASRecs, which adds rows and fills them by index.
    ''' </summary>
    Private Function FnInitDSForFAS() As Object
        Try
            Dim objColumn As DataColumnCollection
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            objColumn = DsFas.Tables(0).Columns
            With objColumn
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
    ''' Builds one "JV" row per grid line, in grid order. Both DrAmt and CrAmt are copied, and
    ''' TxnType becomes "D" for "Debit" and "C" otherwise. AvalDt is the session business date, CyID
    ''' is the branch currency from the session rather than the line's currency, and IsRvrsl comes
    ''' from the header copy.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim newrow As DataRow
            Dim i As Integer
            Dim strRetXml As String
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                newrow = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(newrow)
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
            strRetXml = objTTDepr.FnXMLInAttrFrmt(DsFas)
            FnBuildFASRecs = strRetXml
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next value for strPurpose without calling SetNextValue, and returns Nothing when
    ''' the sequence answer has no rows.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim ds1, ds2 As New DataSet
            With objSeqGen
                ds1 = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))

                If ds1.Tables.Count > 0 AndAlso ds1.Tables(0).Rows.Count > 0 Then
                    Dim strCurVal As String = ds1.Tables(0).Rows(0).Item("Value")

                    FnGenID = strCurVal
                    Exit Function

                End If
            End With
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Advances the sequence from strCurVal and returns the new Value when Changed is not "0", or
    ''' strCurVal itself otherwise. It expects at least one row in the answer.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsGet As New DataSet
        Dim dsSet As New DataSet
        Dim strNextVal As String
        Try

            With objSeqGen
                dsSet = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))

                If Not dsSet.Tables(0).Rows(0).Item("Changed") = "0" Then
                    strNextVal = dsSet.Tables(0).Rows(0).Item("Value")
                Else
                    strNextVal = strCurVal
                End If
            End With

            FnSetID = strNextVal

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Draws and reserves a number. GetNextValue supplies the current value and SetNextValue
    ''' advances it; the result is the advanced Value when Changed is "1" and the current value
    ''' otherwise. Example: current "41" with an answer of Changed "1" and Value "42" returns "42",
    ''' and with Changed "0" it returns "41". It uses the field strUnqID and returns Nothing when
    ''' GetNextValue yields no rows.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim ds1, ds2 As New DataSet
        Try

            With objSeqGen
                ds1 = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If ds1.Tables.Count > 0 AndAlso ds1.Tables(0).Rows.Count > 0 Then
                    Dim strCurVal As String = ds1.Tables(0).Rows(0).Item("Value")
                    ds2 = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBrID))
                    If ds2.Tables(0).Rows(0).Item("Changed") = "1" Then
                        FnSetAutoNum = ds2.Tables(0).Rows(0).Item("Value")
                        Exit Function
                    Else
                        FnSetAutoNum = strCurVal
                        Exit Function
                    End If
                End If
            End With

        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Makes sure the first table has a string column named ItmName and writes ItmVal to every row.
    ''' A blank ItmVal leaves existing cells untouched, so such calls only create the column.
    ''' ADO.NET matches column names regardless of case when no exact match exists, which is how
    ''' names such as "LSTAPPRVDBY" written here are read back as "LstApprvdBy" by the builders.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            Dim i As Integer
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Builds a one-row HeaderDetail XML with the menu, branch, strIGrp, business date, a fixed
    ''' TxnSrc text and the creator. The dataset is renamed "NewDataSet" before FnDSToXML serializes
    ''' it.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String

        Dim strRestult() As String = New String(2) {}
        Dim strRetXml As String
        Dim dataColumn As DataColumnCollection
        Dim newrow As DataRow
        Try
            dsApproval = New DataSet
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dataColumn = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            'Import details and populate the dataset
            With dataColumn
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
            newrow = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(newrow)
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
            strRetXml = objTTDepr.FnDSToXML(dsApproval)
            FnRtnXMLForApprvl = strRetXml
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' For "N" and "NC", sets evTASKNAME. strTaskGrp is never assigned a value here, so the name
    ''' written is "HideKeyFlds", the same task name FnFetchFrmDB sets for "N". The dataset is
    ''' returned as it was passed in.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTaskGrp As String
        Try
            Dim tasknm As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskGrp & "HideKeyFlds")
            End If

            FnSetTaskGrp = dsOM
        Catch
            Throw
        End Try
    End Function

#End Region

End Class
