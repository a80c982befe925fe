''' <summary>
''' Drives one screen's miscellaneous transaction with service-tax and TDS figures. Each request
''' arrives as an XML message that objXMLMsg unpacks into the shared ColnEntVar collection and the
''' dsOM dataset. Each answer is a string array whose slot 0 is "-1" on success and whose slot 1 is
''' dsOM and ColnEntVar serialized back, with any appended messages. FnFetchFrmDB prices a new entry
''' through the tax and posting lookups, or loads a saved record, draft or pending unauthorized
''' image; FnSetToDB routes confirm, approve, reject, draft and print operations; FnDeleteFrmDB
''' deletes inside one transaction. Confirmation builds header, detail, ledger and FAS XML from
''' class-level datasets that the init functions must reset first, and the builders must run in
''' order because FnBuildHdrDS reads the transaction IDs, group ID and serial baseline the others
''' leave behind. Request values live in fields keyed by strUnqID, so an instance carries its latest
''' call's state and calls on one instance must not overlap.
''' </summary>
Public Class OM_ServiceTaxTxnCPV
#Region "Variable & Object Declaration"

    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.FAS.BL.BL_ServiceTaxTxnCPV
    Dim objDAL As New WELNONO.FAS.DAL.DAL_ServiceTaxTxnCPV
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Holds connections and transactions by a string key. Every method here passes strUnqID, so
    ''' create, begin, commit, rollback and close calls made in different methods act on the same
    ''' connection as long as that key is unchanged.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' FuncGetXMLString fills ColnEntVar and dsOM from a request string, and FuncSetXMLString turns
    ''' them back into the response string. A method that changes dsOM must serialize through it for
    ''' the caller to see the change.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Converts between XML strings and DataSets through FnXMLToDS, FnDSToXML and FnXMLInAttrFrmt,
    ''' and reads message text by code and language through FNReadResource.
    ''' </summary>
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report

    ''' <summary>
    ''' Screen dataset of the current request. It is replaced whenever FuncGetXMLString runs. The
    ''' code reads the tables TBLCONTROL, TBLCONTROLDEF, INT_tMiscTxnHdr and INT_tMiscTxnDet from it
    ''' and takes row 0 of each as the single screen record.
    ''' </summary>
    Dim dsOM As System.Data.DataSet
    ''' <summary>
    ''' Request environment values such as evUsrId, evMnuId and evOprtnTag. They are read with
    ''' FnRtnEntColValue, changed with FnChngEntColValues and written back into each serialized
    ''' response.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Message language for FNReadResource. It starts as "en-US" and stays so unless Fnprint
    ''' replaces it with evUsrBrwLang; after that, later calls on the same instance use the replaced
    ''' value.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" when a method begins or expects a transaction. The catch blocks of FnSetMiscTran
    ''' and FnSetDraft roll back only when it is "Y".
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' The HDU_PK_ID value from TBLCONTROLDEF. It is the key for fetching a draft or an
    ''' unauthorized record and for deleting a draft after a GC confirm.
    ''' </summary>
    Dim strKeyID As String
    Dim strConn, StrErrMsg As String, XMLSchema As String, strMsgs As String
    Dim strScrID, strUsrID, strOPRTN, strMnuID As String
    Dim strOptnTypeID As String
    Dim strLogDt As String, strLogDtTime As String
    ''' <summary>
    ''' Built by joining user ID, menu ID and request date-time; for example "U1", "M7" and "T9"
    ''' give "U1M7T9". It names the objTxn connection and is passed to each data-layer call, so it
    ''' must be set before any of them.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB set this to "INT_tMiscTxnHdr". FnView,
    ''' FnFetchDetls, FnFetchHDU, FnSetDraft, FnChkRtnDS and Fnprint read it without setting it, so
    ''' they depend on one of those entry points having run first.
    ''' </summary>
    Dim strTNameHdr, strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    ''' <summary>
    ''' Passed as the display field to the unauthorized and draft calls. This class only ever sets
    ''' it to an empty string.
    ''' </summary>
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' FAS transaction rows, one per posting-grid row. FnInitDSForFAS recreates it and
    ''' FnBuildFASRecs fills it by row index, so it must be fresh before each build.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String, XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    ''' <summary>
    ''' Group ID of the transaction being saved. It is a new number from the "IGRP" sequence for NC
    ''' and GC, or the existing FASTxnID for MC, A and R. FnBuildMiscTxnHdrDS sets it, and the
    ''' ledger builders and the saved dsOM take their FASTxnID from it.
    ''' </summary>
    Dim strTxnId As String, StrVchId As String, strIGrp As String, strBusnsDt As String
    ''' <summary>
    ''' Ledger header and detail work sets. While FnBuildHdrDS or FnBuildDelXMl serialize a grid
    ''' row, each holds at most one row, and FnInitializesDS recreates both.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    ''' <summary>
    ''' Single-row header set and per-grid-row detail set for the misc transaction tables. dsMiscDet
    ''' rows are kept after serialization because FnBuildHdrDS reads their TxnID by the same row
    ''' index.
    ''' </summary>
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    ''' <summary>
    ''' Filled by FnRtnXMLForApprvl as one HeaderDetail row.
    ''' </summary>
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo that FnBuildMiscTxnDetDS finds across the grid and the deleted rows
    ''' before it numbers blank rows. FnBuildHdrDS starts its own counter from this value.
    ''' </summary>
    Dim intFinVal As Integer

    ''' <summary>
    ''' Key of the record in the unauthorized store, formed as IBTNo, FASTxnID and business date
    ''' joined by "|". For example "0", "25" and "D1" give "0|25|D1".
    ''' </summary>
    Dim strScrMVal As String = ""
#End Region

#Region "XML Property Declaration"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' XML Schema
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' XML Caption
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

#End Region

#Region "XmlHandling"

    Dim _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' When not empty, FnSetUnAuthorize also files an unauthorized record under this menu, carrying
    ''' ParentXML, before filing this screen's own record, unless the parent already has one under
    ''' the same key.
    ''' </summary>
    Dim _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' XML stored with the parent-menu unauthorized record that FnSetUnAuthorize may insert.
    ''' </summary>
    Dim _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Fetch entry point. For operation "N" it prices a new entry: the tax lookup fills the
    ''' service-tax and TDS fields of the header, the posting lookup returns the grid rows, and the
    ''' grid is stored as XML in TBLCONTROL. For "V", "M", "H", "G" and "U" it delegates to FnView.
    ''' Any "-1" result is then re-read and, for tags other than "N", given the record's modified
    ''' status before being serialized again. The connection opened here is closed in Finally
    ''' whatever happens.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' Slot 0 carries the status code and slot 1 the response XML.
            Dim ReturnStat(2) As String
            Dim RtnComp(2) As String, _RecStat() As String, _HdrInfo() As String
            _RecStat = New String(2) {}
            _HdrInfo = New String(2) {}
            Dim DsOprType As New DataSet 'contains Maker and checker system action for Current Operation
            ' Replaces ColnEntVar and dsOM with the request's contents; every value read below
            ' comes from this parse.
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
            ' Opens the connection under strUnqID. The Finally block closes it with the same key,
            ' so strUnqID must not change between here and there.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBTNo is stored as "0", so record keys built from it start with "0" rather
            ' than an empty part.
            If (Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "") Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            ' Only tags N, V, M, H, G and U are handled. For any other tag ReturnStat stays
            ' unfilled, the status block below is skipped and the unfilled array is returned.
            Select Case strOPRTN
                Case "N"
                    ' A new entry has no transaction yet, so FASTxnID is set to "0".
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    ' Sets evTASKNAME to "HideKeyFlds" in the environment returned to the screen.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    Dim dsTax As DataSet
                    Dim PrdId1, BrID1, GLHeadID1, AcctID1, cashamt, DBrID1 As String
                    Dim DPrdID1, DGLHeadID1, DAcctID1, GST As String
                    Dim TDSAmt, Narration1, TxnDt, STAmt As String
                    Dim TDPCP, TDPP As String
                    Dim TotAmt As String

                    'Call Service Tax FET Error Bunch
                    PrdId1 = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdID1")
                    ' The cash amount passes through Convert.ToInt64 before it reaches FnGetSTDET,
                    ' so it is sent as whole-number text. A value Convert.ToInt64 cannot read
                    ' throws, and the exception reaches the caller after the connection closes.
                    cashamt = Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashAmt"))
                    GLHeadID1 = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GlHeadID1")
                    BrID1 = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrID1")
                    AcctID1 = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("AcctID1")
                    GST = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GST")
                    ' FnGetSTDET is called with branch, product, account, GL head, amount and GST.
                    ' Slot 1 of its result is XML whose table "Table", row 0, carries the tax
                    ' figures copied below.
                    RtnComp = objDAL.FnGetSTDET(strUnqID, strMnuID, BrID1, PrdId1, AcctID1, GLHeadID1, cashamt, GST)
                    dsTax = objTTDepr.FnXMLToDS(RtnComp(1))
                    ' The lookup's figures replace what the screen sent, so the screen receives
                    ' the computed service-tax and TDS values and the posting lookup below uses
                    ' them.
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STApp") = dsTax.Tables("Table").Rows(0).Item("STApp")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STRegNo") = dsTax.Tables("Table").Rows(0).Item("STRegNo")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STPercent") = dsTax.Tables("Table").Rows(0).Item("STPercent")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STGrossAmt") = dsTax.Tables("Table").Rows(0).Item("STGrossAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STEligiblePercentage") = dsTax.Tables("Table").Rows(0).Item("STEligiblePercentage")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt") = dsTax.Tables("Table").Rows(0).Item("STAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSApp") = dsTax.Tables("Table").Rows(0).Item("TDSApp")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPANNo") = dsTax.Tables("Table").Rows(0).Item("TDSPANNo")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSPercent") = dsTax.Tables("Table").Rows(0).Item("TDSPercent")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt") = dsTax.Tables("Table").Rows(0).Item("TDSAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TLimit") = dsTax.Tables("Table").Rows(0).Item("TLimit")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TCumAmt") = dsTax.Tables("Table").Rows(0).Item("TCumAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GST") = dsTax.Tables("Table").Rows(0).Item("GST")
                    ' TDSAmt, Narration1 and STAmt are read back from the header after the copy,
                    ' so they hold the lookup's values. TxnDt comes from the first detail row's
                    ' ValueDt.
                    TDSAmt = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt")
                    Narration1 = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("Narration1")
                    TxnDt = dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt")
                    STAmt = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")
                    TDPCP = "" : TDPP = ""

                    ' Both branches compute the same amounts, and both re-read GST from the
                    ' header after the tax lookup overwrote it. Example: cashamt
                    ' 1000, STAmt 0, TDSAmt 20 gives TotAmt 980 and DBrID1 980.
                    If STAmt = 0 Then
                        TotAmt = Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) + Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")) - Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
                        DBrID1 = Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) - Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
                        GST = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GST")
                        ' The posting lookup is called with GL head, totals, TDS, branch, date,
                        ' account, narration, service tax, the net amount in DBrID1 and GST; TDPCP
                        ' and TDPP go as empty strings.
                        RtnComp = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, GLHeadID1, TotAmt, TDSAmt, BrID1, TxnDt, AcctID1, Narration1, STAmt, DBrID1, TDPCP, TDPP, GST)
                    End If

                    If STAmt <> 0 Then
                        TotAmt = Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) + Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("STAmt")) - Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
                        DBrID1 = Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")) - Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TDSAmt"))
                        GST = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("GST")
                        RtnComp = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, GLHeadID1, TotAmt, TDSAmt, BrID1, TxnDt, AcctID1, Narration1, STAmt, DBrID1, TDPCP, TDPP, GST)
                    End If

                    ' When the posting lookup fails, its message is returned with "0" and the
                    ' record-status block below is skipped.
                    If RtnComp(0) = "-1" Then
                        Dim ds As DataSet
                        ' On success, the first table of the returned XML is the set of posting
                        ' rows. It is repackaged below as the grid XML the screen displays.
                        ds = objTTDepr.FnXMLToDS(RtnComp(1))
                        ' dt is a one-row holder whose only column receives the serialized grid
                        ' before it is copied into TBLCONTROL.
                        Dim dt As New DataTable
                        dt = New DataTable
                        dt.Columns.Add("TranDet_GrdXml", Type.GetType("System.String"))
                        Dim dRow As DataRow = dt.NewRow
                        dt.Rows.Add(dRow)
                        Dim dt1 As New DataTable
                        Dim ds1 As New DataSet
                        ' The table is copied because a DataTable cannot belong to two DataSets.
                        ' The copy is renamed ITEMDET inside a set named NewDataSet, the shape
                        ' FnXMLInAttrFrmt then serializes.
                        dt1 = ds.Tables(0).Copy
                        ds1.Tables.Add(dt1)
                        ds1.Tables(0).TableName = "ITEMDET"
                        ds1.DataSetName = "NewDataSet"
                        dt.Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(ds1)
                        ' The grid count is the number of rows FnGetGLHead_BVP_ST returned.
                        ' FnBuildFASRecs later picks voucher types by row position according to
                        ' whether the grid holds exactly 5 rows.
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GridRecCnt") = ds1.Tables(0).Rows.Count
                        ' This serialized grid is what FnSetMiscTran later parses back from
                        ' TBLCONTROL as the posting grid that drives every builder.
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = dt.Rows(0).Item("TranDet_GrdXml")
                        ' Status "-1" here triggers the re-parse and serialization after the
                        ' Select.
                        ReturnStat(0) = "-1"
                        ReturnStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' StrErrMsg takes the lookup's message, so the screen receives it with
                        ' status "0".
                        StrErrMsg = RtnComp(1)
                        ReturnStat(0) = "0"
                        ReturnStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                Case "V", "M", "H", "G", "U"
                    ' View-type tags go through FnView, which may replace dsOM with a stored draft
                    ' or unauthorized image.
                    ReturnStat = FnView(XMLStr)
            End Select
            '------- Fetch Vouchers Record Status logs for display
            If ReturnStat(0) = "-1" Then
                ' Re-parsing the "-1" result makes dsOM hold the data just produced, so the
                ' FASTxnID read below is that of the loaded record rather than the request's.
                objXMLMsg.FuncGetXMLString(ReturnStat(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then 'If not New then only fetched Record stat will be saved
                    Dim dsTmp1 As New DataSet
                    ' FnFetchRecStat is called with FASTxnID, branch and business date. When it
                    ' returns "-1", the first row's SendToEdit, LstModBy and LstModDt go into
                    ' evRecModifiedStatus, evModifiedBy and evModifiedDate.
                    _RecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If _RecStat(0) = "-1" Then
                        dsTmp1 = objTTDepr.FnXMLToDS(_RecStat(1))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTmp1.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTmp1.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTmp1.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                ' Serialized again so the changed environment values reach the caller.
                ReturnStat(0) = "-1"
                ReturnStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ReturnStat
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Save entry point. It reads the same environment values as FnFetchFrmDB, opens the connection
    ''' under strUnqID and routes by tag: NC, MC, A, GC and R go to FnConfirm, NF and GF to
    ''' FnSetDraft, and P to Fnprint. Other tags return an unfilled array. The Finally block closes
    ''' the connection with the same key.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ReturnStat(2), RtnStat() As String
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
            ' Same blank-IBTNo rule as the fetch path, applied before any record key is built from
            ' it.
            If (Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "") Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                'confirm mode
                Case "NC", "MC", "A", "GC", "R"
                    ' AllowOverride is passed on to the ledger posting. For print it decides
                    ' whether business-rule validation runs.
                    ReturnStat = FnConfirm(XMLStr, AllowOverride)
                    'final mode
                Case "NF", "GF"
                    ReturnStat = FnSetDraft(XMLStr)
                Case "P"
                    ReturnStat = Me.Fnprint(XMLStr, AllowOverride)
            End Select
            Return ReturnStat
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Delete entry point, handling only tag "D" inside one read-committed transaction. An approved
    ''' record loses its unauthorized entry, master rows and ledger entries. An unapproved record
    ''' that passes the send-to-edit check loses its unauthorized entry and master rows; otherwise
    ''' V099 is returned. The inner catch rolls back and rethrows, and the outer Finally closes the
    ''' connection.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim RtnStat(2) As String, ds As DataSet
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
                ' The transaction starts before any check, so every delete below commits or rolls
                ' back together.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.DB_TRANS_READ_COMMITTED)

                objBL.ScrXmlCaption = XMLCaption
                objBL.ScrXmlSchema = XMLSchema

                ' Builds the "IBTNo|FASTxnID|BusnDt" key that is passed to FnDelUnAuthRecs.
                strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
                strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                strDispFld = ""
                ' For any tag other than "D", RtnStat(0) stays unset and only the message XML is
                ' returned.
                Select Case strOPRTN
                    Case "D"
                        ' FnMiscTxnApprvdChk returns only a status. "-1" takes the approved-record
                        ' path; any other value takes the send-to-edit path.
                        RtnStat(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If RtnStat(0) = "-1" Then
                            'Delete from unauthorized record
                            RtnStat = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If RtnStat(0) = "-1" Then
                                RtnStat = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If RtnStat(0) = "-1" Then
                                    'delete from instl posting
                                    RtnStat = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), "", "Y")
                                    If RtnStat(0) = "-1" Then
                                        ' On success P002 is appended to the response message.
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                        RtnStat(1) = StrErrMsg
                                    Else
                                        StrErrMsg = RtnStat(1)
                                        ' A failed ledger delete is normalized to "0" so the
                                        ' rollback below runs, and the ledger call's message
                                        ' becomes the response message.
                                        RtnStat(0) = "0"
                                    End If
                                End If
                            End If
                        Else
                            ' Only records that pass FnMiscTxnSendToEditChk are deleted on this
                            ' path, and no ledger entries are removed for them.
                            RtnStat(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                            If RtnStat(0) = "-1" Then
                                RtnStat = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If RtnStat(0) = "-1" Then
                                    RtnStat = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                    If RtnStat(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    Else
                                        StrErrMsg = RtnStat(1)
                                        RtnStat(0) = "0"
                                    End If
                                End If
                            Else
                                '*************Message is clashing with V040
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                            End If
                        End If
                        ' Commit happens only when every step of the chosen path returned "-1".
                        ' Any other value, including a V099 refusal whose status came from the
                        ' check, rolls back.
                        If RtnStat(0) = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If
                End Select
                ' The response is built from dsOM as parsed from the request, with any messages
                ' appended.
                RtnStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return RtnStat
            Catch ex As Exception
                objTxn.FuncRollbackTransaction(strUnqID)
                Throw
            End Try
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' UI-event hook. It re-parses the request, reads the operation tag, lets FnSetTaskGrp adjust
    ''' evTASKNAME, and returns "-1" with the re-serialized XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ReturnStat(2) As String
            Dim RtnComp(2) As String
            Dim dsTmp As New DataSet
            Dim TrnMonitorDS() As DataSet
            RtnComp(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' FnSetTaskGrp returns the same dataset it receives; only ColnEntVar may change, and
            ' only for tags N and NC.
            dsOM = FnSetTaskGrp(dsOM)

            RtnComp(0) = "-1"
            RtnComp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnComp
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Fills defaults for a blank screen: branch fields from evBrId, PrdId1 set to the fixed text
    ''' "1000", business and value dates from evBusnsDt, transaction currency from evBrCyId and the
    ''' operating branch from evBrID. It opens no connection and returns "-1" unless an exception is
    ''' thrown.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim ReturnStat(2) As String
        Try
            ' Row 0 of INT_tMiscTxnDet, INT_tMiscTxnHdr and TBLCONTROL must exist after parsing,
            ' or the assignments below throw.
            dsOM = New System.Data.DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BrId1") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("PrdId1") = "1000"
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ReturnStat(0) = "-1"
            ReturnStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ReturnStat
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function    ： FnRtnListItem
    ''' Description ： 
    ''' * Returns the List Items
    ''' </summary>
    ''' <param name="purpose">
    ''' * purpose is for what kind of listitems requested like module, subModule etc.
    ''' </param>
    ''' <param name="xmlstr">
    ''' * xmlstr string has the user XMl to select the list items
    ''' </param>
    ''' <returns>
    ''' * XML String
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        ' Returns list items for purpose by calling objDALBSy.FnRtnListItem with two empty
        ' collections and the key built from the request.
        Try
            Dim ColnList As Collection
            Dim ColnEntVarLocal As New Collection
            ColnList = New Collection
            dsOM = New System.Data.DataSet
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
                Case "TSKTY" '------------------Module of a screen
                Case "CY" '------------------Screen of a Module, Submodule 
            End Select
            ' dsOM is overwritten with the list dataset and returned as XML, so after this call
            ' dsOM no longer holds screen data.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColnList, ColnEntVarLocal)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Process Mode"

#Region "Confirm Mode Process"
    ''' <summary>
    ''' Runs record validation for NC, MC and GC through objBL.FnRecordValdtion; a "0" result stops
    ''' the save and is returned as is. A and R skip validation and start from "-1". Every tag that
    ''' reaches this method then goes to FnSetMiscTran, whose result is returned.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RtnComp(2) As String
            RtnComp(0) = "-1"
            '''''''''''''''Record Validation
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                RtnComp = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            ' Any code other than "0" counts as a pass, including codes other than "-1".
            If RtnComp(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    RtnComp = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If

            Return RtnComp

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Other"

    ''' -----------------------------------------------------------------------------
    ''' Function    ： FnSetMiscTran
    ''' Description ： 
    ''' Form B with Post 
    ''' Sets the Cash Withdrawal Details
    ''' * Gen FASTxnID
    ''' * Sets the FASTxnID into IntTrn Tables and Set the Inter Bank Transfer Data 
    ''' * Insert Txn into Business Operation and I-Posting
    ''' </summary>
    ''' <param name="Xmlstr">
    ''' * xmlstring with data collection
    ''' </param>
    ''' <returns>
    ''' * On Success returns the FAScustTxnID 
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        ' Confirms a transaction in one read-committed transaction. It builds misc header, misc
        ' detail and ledger XML from a stamped copy of the screen header and the posting grid. It
        ' then calls FnInsertMiscTran for NC and GC, FnModifyMiscTran for MC, FnRejectMiscTran for
        ' R or FnApproveMiscTran for A, posts ledger entries where the tag needs them, and for NC,
        ' GC and MC files an unauthorized record when approval is required. It commits on a final
        ' "-1", otherwise rolls back, and returns "-1" or "0" with serialized dsOM.
        Try
            Dim _FromAcct, _TotalCrAmt, _TotalDrAmt, _TruncNat, strUIMapID As String
            Dim _IsTDS, DrNarr, CrNarr, strVchNo As String
            Dim dsApproval As DataSet
            Dim dsTmp As New System.Data.DataSet
            Dim RtnInfo(2) As String
            Dim RtnChk(2) As String
            Dim _FASRecsSet As String = ""
            Dim _FASDetSet As String
            Dim strUnAuthActn As String
            Dim RtnComp(2) As String
            Dim strPrdType As String
            _FASDetSet = ""
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID identifies the draft to delete after a GC insert.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' strTxnId takes the screen's FASTxnID here and is cleared again by
            ' FnBuildMiscTxnHdrDS.
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""

            'Initialize UnAuth Details
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            '''''-------------------
            Dim dcTmp As New DataSet
            ' dcTmp is a full copy of the screen set minus four tables. The builders read header
            ' values from dcTmp.Tables(0), the first table that remains after the removals, and
            ' the status columns stamped below go only into this copy.
            dcTmp = dsOM.Copy
            ' dsTmp is the posting grid parsed from TBLCONTROL. Its rows drive every detail,
            ' ledger and FAS builder, and numbers assigned to them are written back into it.
            dsTmp = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"))
            dcTmp.Tables.Remove("INT_tMiscTxnDet")
            dcTmp.Tables.Remove("TBLCONTROLDEF")
            dcTmp.Tables.Remove("TBLCONTROL")
            dcTmp.Tables.Remove("TBLOMTASK")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' When FnChkApprv returns "0", the new entry is stamped as approved by "Auto" and
                ' FAS records are built now. Otherwise it is marked SendToEdit, no FAS records are
                ' built, and _FASRecsSet and _FASDetSet stay empty.
                RtnChk = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If RtnChk(0) = "0" Then
                    FnAssignToDS(dcTmp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dcTmp, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dcTmp, "APPROVE", "Y")
                    FnAssignToDS(dcTmp, "REJECT", "N")
                    FnAssignToDS(dcTmp, "SENDTOEDIT", "N")
                    ' Each FAS builder fills a class-level set by row index, so the matching init
                    ' call must come first; without it the rows would mix with a previous build.
                    FnInitDSForFAS()
                    _FASRecsSet = FnBuildFASRecs(dcTmp, dsTmp)
                    FnInitFASDS()
                    _FASDetSet = FnBuildFASDet(dcTmp, dsTmp)

                Else
                    ' FnAssignToDS ignores empty values, so these calls only add the approval
                    ' columns; their values stay unset for the header builders to copy.
                    FnAssignToDS(dcTmp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dcTmp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dcTmp, "APPROVE", "N")
                    FnAssignToDS(dcTmp, "REJECT", "N")
                    FnAssignToDS(dcTmp, "SENDTOEDIT", "Y")
                End If
                ' CRTDBY and CRTDDT are stamped for both outcomes.
                FnAssignToDS(dcTmp, "CRTDBY", strUsrID)
                FnAssignToDS(dcTmp, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then
                ' A modification is stamped with the user and time and marked SendToEdit. No FAS
                ' records are built on this path.
                FnAssignToDS(dcTmp, "LSTMODBY", strUsrID)
                FnAssignToDS(dcTmp, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dcTmp, "APPROVE", "N")
                FnAssignToDS(dcTmp, "REJECT", "N")
                FnAssignToDS(dcTmp, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' Approval stamps the approver and builds the FAS records that the ledger posting
                ' below carries.
                FnAssignToDS(dcTmp, "APPROVE", "Y")
                FnAssignToDS(dcTmp, "REJECT", "N")
                FnAssignToDS(dcTmp, "SENDTOEDIT", "N")
                FnAssignToDS(dcTmp, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dcTmp, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                _FASRecsSet = FnBuildFASRecs(dcTmp, dsTmp)
                FnInitFASDS()
                _FASDetSet = FnBuildFASDet(dcTmp, dsTmp)
            End If

            Dim _MiscHdrInfo As String
            Dim _MiscDetInfo As String
            Dim _OwnHdrInfo As String

            ' The builder sets are recreated, then built in this order: the header build fixes
            ' strIGrp, the detail build assigns TxnIDs and serial numbers, and the ledger build
            ' reads both.
            FnInitializesDS()
            _MiscHdrInfo = FnBuildMiscTxnHdrDS(dcTmp, dsTmp)
            _MiscDetInfo = FnBuildMiscTxnDetDS(dcTmp, dsTmp)
            ' _OwnHdrInfo is the concatenated Ledger XML, one Ledger element per grid row.
            _OwnHdrInfo = FnBuildHdrDS(dcTmp, dsTmp)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction starts only after all the XML is built.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.DB_TRANS_READ_COMMITTED)
                strTxnFlg = "Y"
                ' FnInsertMiscTran receives the header and detail XML, and the request XML as
                ' well.
                RtnComp = objDAL.FnInsertMiscTran(strUnqID, _MiscHdrInfo, _MiscDetInfo, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If RtnComp(0) = "-1" Then
                    ' The record key and FASTxnID are rebuilt with the new group ID, so the
                    ' unauthorized record filed below and the returned screen refer to the saved
                    ' transaction.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Marking every grid row "U" and saving the grid back lets a later edit treat
                    ' these rows as existing.
                    FnAssignToDS(dsTmp, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTmp)
                    StrErrMsg = RtnComp(1)

                    ' P023 carries the new group ID as its parameter.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs)
                    objILP.ScrXmlCaption = XMLCaption
                    ' Ledger posting with source "MT"; for NC and GC no deleted-row XML is passed.
                    ' Its result decides the commit unless a later step replaces it.
                    RtnComp = objILP.FnInsertInstLdgrEntry(strUnqID, _OwnHdrInfo, "", _FASRecsSet, _FASDetSet, "MT", strLang, StrErrMsg, AllowOverride)
                    If strOPRTN = "GC" And RtnComp(0) = "-1" Then
                        ' A confirmed draft is deleted by its key. If the delete returns "0", P027
                        ' is appended and that "0" later rolls back the whole save.
                        RtnComp = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If RtnComp(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                        Else
                            RtnComp(1) = StrErrMsg
                        End If
                    ElseIf RtnComp(0) <> "-1" Then
                        StrErrMsg = RtnComp(1)
                    End If
                Else
                    ' A failed insert skips the ledger, draft and unauthorized steps and rolls
                    ' back with the insert's message.
                    StrErrMsg = RtnComp(1)
                End If
            ElseIf strOPRTN = "MC" Then
                Dim strDelDet As String, _XMLDetDel As String
                Dim _XMLOwnDet As String
                ' TranDet_DelRows holds row fragments without a root, so they are wrapped in
                ' NewDataSet before parsing. When it is empty, no deleted-row XML is sent.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelDet = "" : _XMLDetDel = ""
                Else
                    strDelDet = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    ' FnBuildDelXMl runs after FnBuildHdrDS. It reuses dsOwnHdr and dsOwnDet,
                    ' which that build leaves with no rows, and strIGrp.
                    _XMLDetDel = FnBuildDelXMl(dcTmp, objTTDepr.FnXMLToDS(strDelDet))
                End If

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.DB_TRANS_READ_COMMITTED)
                strTxnFlg = "Y"
                ' The deleted rows go to FnModifyMiscTran as the wrapped raw XML, while the ledger
                ' posting gets the WH ledger XML built from them.
                RtnComp = objDAL.FnModifyMiscTran(strUnqID, _MiscHdrInfo, _MiscDetInfo, strDelDet, strMnuID, strOPRTN, strLang, Xmlstr)
                If RtnComp(0) = "-1" Then
                    StrErrMsg = RtnComp(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTmp)
                    objILP.ScrXmlCaption = XMLCaption
                    RtnComp = objILP.FnInsertInstLdgrEntry(strUnqID, _OwnHdrInfo, _XMLDetDel, _FASRecsSet, _FASDetSet, "MT", strLang, StrErrMsg, AllowOverride)
                    ' A ledger failure replaces the message and leaves a status other than "-1",
                    ' so the modification rolls back.
                    If RtnComp(0) <> "-1" Then StrErrMsg = RtnComp(1)
                Else
                    StrErrMsg = RtnComp(1)
                End If

            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.DB_TRANS_READ_COMMITTED)
                strTxnFlg = "Y"
                ' FnReject on the unauthorized store runs first, and the misc tables are updated
                ' only when it returns "-1". If FnReject fails, RtnComp is never filled, its first
                ' slot is not "-1", and the transaction rolls back.
                RtnInfo = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If RtnInfo(0) = "-1" Then
                    RtnComp = objDAL.FnRejectMiscTran(strUnqID, _MiscHdrInfo, _MiscDetInfo, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    ' The reject call's message becomes the response message whether or not it
                    ' succeeded.
                    StrErrMsg = RtnComp(1)
                End If
            ElseIf strOPRTN = "A" Then
                Dim _XmlOwnDet As String
                _XmlOwnDet = ""
                strMsgs = ""

                '==========================
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.DB_TRANS_READ_COMMITTED)
                    strTxnFlg = "Y"
                    ' FnApprove returns "1" to proceed. "2", "3", "4" and "5" select messages
                    ' P014, P007, V040 and P008 instead of approving.
                    RtnComp = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If RtnComp(0) = "1" Then
                        RtnComp = objDAL.FnApproveMiscTran(strUnqID, _MiscHdrInfo, _MiscDetInfo, _XmlOwnDet, strMnuID, strOPRTN, strLang, Xmlstr)
                        If RtnComp(0) = "-1" Then
                            StrErrMsg = RtnComp(1)

                            objILP.ScrXmlCaption = XMLCaption
                            ' The ledger posting for the approval carries the FAS records built
                            ' earlier; no deleted-row XML is sent.
                            RtnComp = objILP.FnInsertInstLdgrEntry(strUnqID, _OwnHdrInfo, "", _FASRecsSet, _FASDetSet, "MT", strLang, StrErrMsg, AllowOverride)
                        End If

                        If RtnComp(0) = "-1" Then
                            strMsgs = ""
                            ' When slot 2 of the ledger result is not "0", that value is placed
                            ' into message P042.
                            If RtnComp(2) <> "0" Then strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(RtnComp(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            ' After a successful approval the unauthorized record is removed. This
                            ' call's result picks the message, P003 or E002, and also decides the
                            ' commit.
                            RtnComp = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If RtnComp(0) = "-1" Then
                                strUnAuthActn = "P003"
                            Else
                                strUnAuthActn = "E002"
                            End If
                        Else
                            ' A failed approval or ledger posting keeps that step's message and
                            ' rolls back.
                            StrErrMsg = RtnComp(1)
                        End If
                    ElseIf RtnComp(0) = "2" Then
                        ' Version mismatch 
                        strUnAuthActn = "P014" : RtnComp(0) = "-1"
                    ElseIf RtnComp(0) = "3" Then
                        strUnAuthActn = "P007"
                    ElseIf RtnComp(0) = "4" Then
                        ' Record is modidied by other user
                        strUnAuthActn = "V040"
                    ElseIf RtnComp(0) = "5" Then
                        strUnAuthActn = "P008"
                    End If
                End With
                ' strUnAuthActn is never given a starting value. An unset String compares equal to
                ' "" in Visual Basic, so no message is added when approval or ledger posting
                ' failed.
                If strUnAuthActn <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strUnAuthActn, "PROCESS", objTTDepr.FNReadResource(strUnAuthActn, strLang, "MSG"))
                    If strMsgs <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                End If
            End If

            'set for unauthorize
            ' A modify is always queued, because it was saved awaiting edit.
            If RtnComp(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                ' Here an FnChkApprv result of "-1" means approval is required, so the
                ' unauthorized record is filed. Otherwise the entry was auto-approved and the
                ' status is reset to "-1" so it commits.
                RtnComp = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If RtnComp(0) = "-1" Or strOPRTN = "MC" Then
                    ' The whole current screen set, including the rebuilt FASTxnID and grid, is
                    ' stored as the unauthorized XML.
                    RtnComp = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If RtnComp(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    RtnComp(0) = "-1"
                End If
            End If
            ' One commit or rollback covers the insert, modification, approval or rejection and
            ' the ledger and unauthorized steps that followed it.
            If RtnComp(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                RtnInfo(0) = "-1"
                RtnInfo(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                RtnInfo(0) = "0"
                RtnInfo(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return RtnInfo
        Catch ex As Exception
            ' Rollback on an exception depends on strTxnFlg, which is set at each transaction
            ' start above.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function

#End Region

#End Region

#Region "DS BuildTran"
    ''' <summary>
    ''' Builds the single MiscTxnHdr row and returns it as attribute-format XML. It also sets
    ''' strIGrp, which becomes FASTxnID and InsGrpID here and in the ledger builders, so it must run
    ''' before FnBuildHdrDS. Amounts, cheque fields and tax fields come from the screen header in
    ''' dsOM. Business date and status columns come from the stamped copy in dsTranMst.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dRowOwnHdr As DataRow
            Dim _ResultStr As String
            Dim _InsDS As New DataSet
            Dim _ChkIsDS As New DataSet

            ' dsMiscHdr must be freshly initialized. The code writes into Rows(0), so a leftover
            ' row from an earlier build would be the one changed.
            dRowOwnHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(dRowOwnHdr)
            'Get FASTxnId For insert mode
            If (strOPRTN = "NC") Or (strOPRTN = "GC") Then
                strTxnId = ""
                ' Draws the next value from the "IGRP" sequence for the branch. FnSetAutoNum
                ' returns Nothing if the sequence yields no row.
                strIGrp = FnSetAutoNum("IGRP", strBrId)

                ' For Approve & Modify get FASTxnId from DS
            ElseIf (strOPRTN = "MC") Or (strOPRTN = "A") Or (strOPRTN = "R") Then
                _ChkIsDS = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                ' Modify, approve and reject keep the existing FASTxnID as the group ID.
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

                ' JVNo and TxnID are left empty in the header.
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""

                ' Status columns differ by tag: NC and GC copy creation and approval stamps and
                ' mark the row "I"; MC copies modification stamps and marks it "U"; A copies
                ' approval stamps; R only sets Reject to "Y". Columns not set stay empty.
                If (strOPRTN = "NC") Or (strOPRTN = "GC") Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                    .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    .Item("GrdRecStatus") = "I"
                ElseIf (strOPRTN = "MC") Then
                    .Item("LstModDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                    .Item("LstModBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("GrdRecStatus") = "U"
                ElseIf (strOPRTN = "A") Then
                    .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                    .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                    .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")
                    .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                    .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                ElseIf strOPRTN = "R" Then ' Reject Mode
                    .Item("Reject") = "Y"  'Fill for Reject Mode
                End If


            End With

            ' The set and table names are fixed before serializing, so the XML root is NewDataSet
            ' and the row element is MiscTxnHdr.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            _ResultStr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return _ResultStr
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Builds one MiscTxnDet row per posting-grid row and returns them as attribute-format XML.
    ''' Rows without a serial number or transaction ID get new ones, which are written back into the
    ''' grid rows, so the ledger builder and the saved grid use the same values. It also stores in
    ''' intFinVal the highest serial found before numbering.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dRowOwnHdr As DataRow
            Dim _ResultStr As String
            Dim _InsDS As New DataSet
            Dim dsChkTxnBOID As DataSet
            Dim i As Integer, j As Integer, _ChkIfDelOnNewSys As DataSet
            Dim strPrdId As String, strGLHeadID As String, strOperatnID As String, _TxnType As String
            Dim _PrdType As String
            Dim ChkIsTDS As String
            Dim _TxnInsGrpNo As String
            Dim _MiscTxnID, _ChrTxnId As String

            dsChkTxnBOID = New DataSet
            _ChkIfDelOnNewSys = New DataSet
            Dim _IntFinVal As Integer = 0
            ' First pass finds the highest existing TxnInsGrpSlNo among grid rows and ignores
            ' blanks; for example, serials 1, blank and 3 give 3.
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) <> "" Then
                    If CType(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"), Integer) > _IntFinVal Then
                        _IntFinVal = CType(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"), Integer)
                    End If
                End If
            Next
            i = 0
            ' Deleted rows also count, so a new serial does not reuse a removed row's number. With
            ' a deleted row numbered 4, the example baseline becomes 4 and the blank row gets 5.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                _ChkIfDelOnNewSys = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"))
                For i = 0 To _ChkIfDelOnNewSys.Tables(0).Rows.Count - 1
                    If CInt(_ChkIfDelOnNewSys.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > _IntFinVal Then
                        _IntFinVal = _ChkIfDelOnNewSys.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            intFinVal = _IntFinVal
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1

                dRowOwnHdr = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dRowOwnHdr)
                ' strPrdId holds the row's PrdID and strGLHeadID holds its GLHeadID. They are passed
                ' in this order to FnFetchOprId and FnFetchBusnsOprtnDet.
                strPrdId = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                _TxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")

                ' For the first grid row, a non-blank BOID is used as the operation ID, although
                ' the credit lookup still runs for the product type. Other rows, and a first row
                ' without BOID, take OprtnId from the credit or debit lookup according to TxnType.
                If i = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) <> "" Then
                        strOperatnID = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        dsChkTxnBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    ElseIf (dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit") Then
                        dsChkTxnBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOperatnID = dsChkTxnBOID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsChkTxnBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOperatnID = dsChkTxnBOID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                Else
                    'Changes Made Operation ID and glHead and proePrd passed fid DR/CR
                    If (dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit") Then
                        dsChkTxnBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOperatnID = dsChkTxnBOID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsChkTxnBOID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOperatnID = dsChkTxnBOID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If

                ' The product type comes from table 1 of the operation lookup and names the
                ' sequence for new transaction IDs.
                _PrdType = dsChkTxnBOID.Tables(1).Rows(0).Item("PrdType")
                ' FnFetchBusnsOprtnDet supplies OptnType and OptnId from its first row; if it
                ' returns no row, the Rows(0) access throws.
                _InsDS = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadID, IIf(_TxnType = "Debit", "D", "C"), strOperatnID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(i)
                    ' A blank serial gets baseline plus one and the baseline advances, so several
                    ' blank rows get consecutive numbers.
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = _IntFinVal + 1
                        dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = (_IntFinVal + 1)
                        _IntFinVal = _IntFinVal + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")) = "" Then
                        ' A new transaction ID is drawn from the sequence named by product type
                        ' plus "TXN"; for product type "BRS" the purpose is "BRSTXN".
                        dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr") = FnSetAutoNum(_PrdType + "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(i).Item("GlHeadID")
                    ' OprType tests for "Credit" while TxnType and TxnAmt test for "Debit", so
                    ' grid rows are expected to carry one of those two words.
                    If (dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit") Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If

                    .Item("OprID") = strOperatnID
                    .Item("OptnType") = _InsDS.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnID") = _InsDS.Tables(0).Rows(0).Item("OptnId")

                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC rows are marked "NI". Other tags keep the grid's own status, which the
                    ' ledger builder reads for MC.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus")
                    End If

                End With
            Next i

            ' The table is renamed "MiscTxndet" before serializing, and the element name in the
            ' XML follows it.
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            _ResultStr = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return _ResultStr
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds the ledger XML. For each grid row it fills one HeaderLdgr row and one DetailLdgr row,
    ''' serializes them together inside a Ledger element and then removes them, so index k stays 0
    ''' and each element holds one pair. It reads TxnID from dsMiscDet by row index and uses
    ''' strIGrp, so FnBuildMiscTxnDetDS and FnBuildMiscTxnHdrDS must run first. It also adds the
    ''' BRDID column, so dsOwnDet must be freshly initialized.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dRowOwnHdr, dRowOwnDet As DataRow
            Dim dtmp1 As New DataSet
            Dim dtmp2 As New DataSet
            Dim _ResultStr As String
            Dim _InsDS As New DataSet
            Dim i As Integer, j As Integer, k As Integer
            Dim strPrdId, strOperatnID, _TxnType, _OprID As String
            Dim _OptnId, strPrdType, strGLHeadID As String
            Dim _DelOprtnId As String
            Dim _ReversedOprID, _RevsdBRDID, strBRDId As String
            Dim dsChkTxnBOID As New DataSet
            Dim dsChkHdrBal As New DataSet
            Dim _OptnTypeID As String
            Dim _ChkIfDelOnNewSys, _DtmpHdr As DataSet
            Dim _BRDID As String
            Dim ChkIsTDS As String
            Dim _IntFinVal As Integer

            k = 0
            Dim _LdgrXML As String
            Dim strGlHeadBal As String
            Dim strOperatnIDBal As String

            _IntFinVal = intFinVal
            ' Adding a column whose name already exists throws, so this can run only once after
            ' each FnInitOwnDetlDS.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dRowOwnHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dRowOwnHdr)

                ' Four lookups per row: operation IDs for credit and debit of this product, and
                ' general credit and debit operation IDs used for the contra entry.
                dtmp1 = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsChkHdrBal = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))

                dtmp2 = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsChkTxnBOID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                ' The product type from the credit lookup fills Ldgr in both rows and decides the
                ' BRDID step.
                strPrdType = dtmp1.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(k)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID comes from dsMiscDet at the same index, so both builds must see the
                    ' grid rows in the same order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(i).Item("TxnID")

                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    ' The operation ID is the row's BOID when present, otherwise the product's
                    ' credit or debit operation.
                    If (dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit") Then
                        .Item("OprType") = "MISCTRANCR"
                        If (Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "") Then
                            .Item("OprID") = dtmp1.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If (Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "") Then
                            .Item("OprID") = dsChkHdrBal.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    End If
                    ' BusnsDt comes from the header copy, not from the grid row.
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")

                    If (strOPRTN = "NC") Or (strOPRTN = "GC") Then
                        .Item("GrdRecStatus") = "I"
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("CrtdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("CrtdBy")

                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")

                    ElseIf (strOPRTN = "MC") Then
                        'Fetch broken rec that has not been amended
                        If ((dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI") Or (dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI")) Then
                            ' Rows the grid marks "MI" or "NI" are new in this modification and go
                            ' in as "I"; all others go in as "U". CrtdDt and CrtdBy take the
                            ' modification stamps for every row.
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

                    ElseIf (strOPRTN = "A") Then
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0).Item("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0).Item("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0).Item("SendToEdit")

                        ' For approval, the approver and approval date also fill CrtdBy and
                        ' CrtdDt.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")

                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    ' HdrUnqID is the one-based row position and is set to the same value in the
                    ' detail row, so the pair can be matched; the third grid row gets 3.
                    .Item("HdrUnqID") = i + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    ' Fixed values on every ledger header row: FrmIDH "N", TxnSrc "M", SunRevTxnId
                    ' "0" and SunReversed "N".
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
                ' Output is a run of Ledger elements with no single root. Two grid rows give
                ' "<Ledger><NewDataSet>hdr det</NewDataSet></Ledger><Ledger>...</Ledger>".
                ' _LdgrXML starts as Nothing, which concatenates as "".
                _LdgrXML = _LdgrXML & "<Ledger><NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                dRowOwnDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dRowOwnDet)
                strPrdId = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                _TxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")

                ' The detail lookup uses the OprID just set on the header, so a BOID override
                ' carries through to the option lookup.
                _OprID = dsOwnHdr.Tables(0).Rows(k).Item("OprID")
                _InsDS = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadID, IIf(_TxnType = "Debit", "D", "C"), _OprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(k)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = _InsDS.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnName") = _InsDS.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID takes the row's GLHeadID here, while option type and name come from
                    ' the lookup. Settlement ID and name come from the lookup's second table.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                    .Item("SetlmntID") = _InsDS.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = _InsDS.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))

                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(i).Item("TxnID")
                    .Item("FASTxnID") = strIGrp

                    ' Same status rule as the header row: NC and GC give "I"; MC gives "I" for MI
                    ' or NI rows and "U" otherwise; A leaves it empty.
                    If (strOPRTN = "NC") Or (strOPRTN = "GC") Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf (strOPRTN = "MC") Then
                        If ((dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI") Or (dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI")) Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    ' TokenNo is 0 on every ledger detail row.
                    .Item("TokenNo") = 0

                    '''' Added for BRDID -------------------------------------------------------------------------
                    If (strPrdType = "BRS") Then
                        If ((dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI") Or (dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI")) Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ''''-----------------------------------------------------------------------------------------

                    If (Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "") Then
                        If (i <> 0) Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If (_TxnType = "Credit") Then
                                .Item("ContraOprtnID") = dsChkTxnBOID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dtmp2.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If (_TxnType = "Credit") Then
                            .Item("ContraOprtnID") = dsChkTxnBOID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dtmp2.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    ' Cheque number, cheque date and in-favour come from the stamped header copy;
                    ' ValueDt and Narration come from the grid row.
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0).Item("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0).Item("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0).Item("TXTInFavour")

                    'put it's system flag value from tbl header
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("HdrUnqID") = i + 1
                    'This will take care for RecOf BatchTxn
                    If dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = _IntFinVal + 1
                        _IntFinVal = _IntFinVal + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(_TxnType = "Debit", "D", "C")
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                _LdgrXML = _LdgrXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                _LdgrXML = _LdgrXML & "</NewDataSet></Ledger>"
                ' Removing the pair after serializing keeps each Ledger element to one header and
                ' one detail row and lets the next pass write into row 0 again.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next i
            Return _LdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Build for Delete"
    ''' <summary>
    ''' Builds Ledger XML for grid rows removed during a modification, in the same shape as
    ''' FnBuildHdrDS but with status "WH" in both rows. Transaction IDs come from each deleted row's
    ''' TxnIDHdr, FASTxnID comes from the header copy, and HdrUnqID is empty. It expects dsOwnHdr
    ''' and dsOwnDet to hold no rows, and the header copy to contain TXTtrBrID, TXTTrnACNo and
    ''' TXTCHQSlNo columns.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dRowOwnHdr, dRowOwnDet As DataRow
            Dim dtmp1 As New DataSet
            Dim dtmp2 As New DataSet
            Dim _ResultStr As String
            Dim _InsDS As New DataSet
            Dim i As Integer, j As Integer, k As Integer
            Dim strPrdId, strOperatnID, _TxnType, _OprID As String
            Dim _OptnId, strPrdType, strGLHeadID As String
            Dim _LdgrXML As String
            Dim dsChkTxnBOID As DataSet
            Dim dsChkHdrBal As DataSet
            Dim _OptnTypeID As String
            Dim _ChkIfDelOnNewSys As DataSet

            k = 0

            _ChkIfDelOnNewSys = New DataSet
            dsChkTxnBOID = New DataSet
            dsChkHdrBal = New DataSet

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dRowOwnHdr = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dRowOwnHdr)

                ' Same four operation lookups per row as in FnBuildHdrDS.
                dtmp1 = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsChkHdrBal = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))

                dtmp2 = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsChkTxnBOID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                ' Product type comes from the credit lookup, as in FnBuildHdrDS.
                strPrdType = dtmp1.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(k)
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

                        If (Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "") Then
                            .Item("OprID") = dtmp1.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"


                        If (Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "") Then
                            .Item("OprID") = dsChkHdrBal.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    'This is changed as handling for Delete is now changed with WH status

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
                _LdgrXML = _LdgrXML & "<Ledger><NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                dRowOwnDet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dRowOwnDet)
                strPrdId = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                _TxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")

                'Checking for Opertn ID that is already populated  
                _OprID = dsOwnHdr.Tables(0).Rows(k).Item("OprID")
                _InsDS = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadID, IIf(_TxnType = "Debit", "D", "C"), _OprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(k)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = _InsDS.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnName") = _InsDS.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike FnBuildHdrDS, OptnID here comes from the lookup rather than from the
                    ' GL head.
                    .Item("OptnID") = _InsDS.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = _InsDS.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = _InsDS.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")

                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    ' The contra operation follows the same first-row BOID rule as in
                    ' FnBuildHdrDS.
                    If (Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "") Then
                        If (i <> 0) Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If (_TxnType = "Credit") Then
                                .Item("ContraOprtnID") = dsChkTxnBOID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dtmp2.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If (_TxnType = "Credit") Then
                            .Item("ContraOprtnID") = dsChkTxnBOID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dtmp2.Tables(0).Rows(0).Item("OprtnId")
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
                    ' Value date and the cheque and realisation fields are sent empty for deleted
                    ' rows.
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' The deleted row keeps its original serial number.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                _LdgrXML = _LdgrXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                _LdgrXML = _LdgrXML & "</NewDataSet></Ledger>"
                ' Emptied after each pass for the same reason as in FnBuildHdrDS.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next i
            Return _LdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Other"

    ''' -----------------------------------------------------------------------------
    ''' Function    ： FnFilteredDS
    ''' Description ： 
    ''' Insert Row and building its DataSet for further use
    ''' </summary>
    ''' <param name="dsTranDet">
    ''' * Data Set with all rows 
    ''' </param>
    ''' <param name="strFilterTyp">
    ''' * FilterType strFilterType = Debit for Dr Filter 
    ''' </param> 
    ''' <returns>
    ''' * Data Set with Filtered rows
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        ' Returns a dataset with the input's schema that holds only those first-table rows whose
        ' TxnType equals strFilterTyp, for example "Debit". The filter text is placed between
        ' single quotes in a DataTable.Select expression, so it must not itself contain a quote.
        ' Rows are loaded without accepting changes.
        Dim drSelect As DataRow()
        Dim _DefFilter As String
        Dim _ResultStr As String
        Dim dtmp1 As New DataSet
        Dim dtmp2 As New DataSet
        Dim dtTmp As New DataTable
        Dim dRow1 As DataRow
        Dim intCnt As Integer

        dRow1 = dtTmp.NewRow
        dtmp2 = dsTranDet.Copy
        Dim xmlSR As System.IO.StringReader
        ' The schema is copied through its XML form, so the result has the same tables and columns
        ' but no rows.
        Dim xmlSc As String = dtmp2.GetXmlSchema.ToString
        xmlSR = New System.IO.StringReader(xmlSc)
        dtmp1.ReadXmlSchema(xmlSR)
        If dtmp2.Tables(0).DefaultView.Count <> 0 Then
            dtTmp = dtmp2.Tables(0).Copy
        End If
        drSelect = dtmp2.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For intCnt = 0 To drSelect.Length - 1
            dtmp1.Tables(0).LoadDataRow(drSelect(intCnt).ItemArray, False)
        Next
        Return dtmp1
    End Function

    ''' <summary>
    ''' Recreates the misc header, misc detail, ledger header and ledger detail sets. The builders
    ''' append rows and write by index, so this must run before each confirm build.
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
    ''' Defines the HeaderLdgr table with all-string columns; the builders address it by that name
    ''' and by index 0.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            With dsOwnHdr.Tables(0).Columns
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
    ''' Defines DetailLdgr. TokenNo is its one Int32 column, and BRDID is added later by
    ''' FnBuildHdrDS rather than here.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            With dsOwnDet.Tables(0).Columns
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
    ''' Defines the MiscTxnHdr table the header builder fills. All columns are strings, so amounts
    ''' travel as text.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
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
    ''' Defines MiscTxnDet, which gets one row per grid row.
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
    ''' Defines the single-row FASDet table that FnBuildFASDet fills.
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
    ''' Fills one FASDet row with branch, business date, user, login date and the header's FASTxnID,
    ''' and returns it as attribute-format XML. It writes into Rows(0), so FnInitFASDS must run
    ''' first.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drFasDet As DataRow
            Dim _ResultStr As String
            drFasDet = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drFasDet)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                ' CrtdDt uses the login date, not the date-time used for the other stamps.
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            _ResultStr = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return _ResultStr
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Print"
    ''' -----------------------------------------------------------------------------
    ''' Function    ： FnView
    ''' Description ： 
    ''' * call fetch detils in edit mode or fetch unauthorised data in Atuh mode
    ''' </summary>
    ''' <param name="XMLStr">
    ''' * returns XML 
    ''' </param>
    ''' <returns>
    ''' * On Success returns 
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function FnView(ByVal XMLStr As String) As String()
        ' Routes view tags. V and M run key-field validation and, on "-1", load the record through
        ' FnFetchDetls; G, U and H load a draft or unauthorized image through FnFetchHDU. Other
        ' tags return an unfilled array.
        Try
            Dim RtnComp(2) As String
            Dim RtnCause() As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    ' A validation result other than "-1" is returned unchanged to the caller.
                    RtnComp = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If RtnComp(0) = "-1" Then
                        RtnComp = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    RtnComp = FnFetchHDU(XMLStr)
            End Select
            Return RtnComp
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' *************************** This Function is written in refrence to Print in WD Screen
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        ' Builds a report URL for the report "VchrLst". It parses a parameter table from the
        ' second column of TBLCONTROL and sets its first two rows to the business date, type
        ' "JVP", option "ALL" and the FASTxnID as start number. It then runs business-rule
        ' validation unless AllowOverride is True, resolves each report parameter by its section
        ' code, and stores the URL in TBLCONTROLDEF with message P010.
        Try
            Dim RtnComGen(2), RtnComp(3) As String
            Dim dsRepParam, dsforui, dsReport As DataSet
            Dim _UIControlName, ReportName As String
            Dim ParameterArray() As String, ReportURL As String = ""
            Dim ParameterNameArray, ParameterFieldArray, ParamSecArray As String()
            Dim ParameterValueArray, RtnInfo() As String
            Dim ParamSection, ParamTblName As String
            Dim ParamTblNameArray() As String
            Dim RtnSt(2) As String
            Dim _ParamOrder(2), _ChrRtn() As String
            Dim strVchrNo As String
            dsRepParam = New DataSet
            dsforui = New DataSet
            Dim dsset As New DataSet

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' strLang is replaced here from evUsrBrwLang and keeps that value for later calls on
            ' the instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' strUnqID is not rebuilt here; the connection uses the key set by the entry point
            ' that called this method.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ReportName = "VchrLst"

            strXML = objTTDepr.FnDSToXML(dsOM)
            Dim dsVchLst As New DataSet
            ' TBLCONTROL column 1 must hold XML whose first table has at least two rows, since
            ' rows 0 and 1 are filled below.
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

            ' Validation runs only when AllowOverride is False.
            If AllowOverride <> True Then
                ' FnBrValidation gets the serialized screen set. With AllowOverride True the check
                ' is skipped and treated as passed.
                RtnComGen = objbr.FnBrValidation(strMnuID, strXML, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                RtnComGen(0) = "-1"
            End If

            ' The status is compared with the number 0, so a "0" from validation returns its array
            ' as is, while "-1" proceeds.
            If RtnComGen(0) = 0 Then
            Else
                RtnComGen(0) = "-1"
                RtnComGen = objReports.FnGetParamByOrder(strUnqID, ReportName)
                If RtnComGen(0) = "-1" Then
                    dsRepParam = objTTDepr.FnXMLToDS(RtnComGen(1))
                    ReDim ParameterNameArray(dsRepParam.Tables(0).Rows.Count - 1)
                    ReDim ParameterFieldArray(dsRepParam.Tables(0).Rows.Count - 1)
                    ReDim ParamTblNameArray(dsRepParam.Tables(0).Rows.Count - 1)
                    Dim m As Integer
                    ' Each parameter becomes "name=value": section D reads a field of the named
                    ' table in dsVchLst through FnGetFldValues, H reads an environment value, X
                    ' appends _UIControlName and V takes ParamValue. For example, name "P1" with
                    ' section D and FromNo 25 gives "P1=25". Other sections leave the bare name.
                    For m = 0 To dsRepParam.Tables(0).Rows.Count - 1
                        ParameterNameArray(m) = dsRepParam.Tables(0).Rows(m).Item("ParameterName")
                        ParamTblNameArray(m) = dsRepParam.Tables(0).Rows(m).Item("ParamTblName")
                        ParameterFieldArray(m) = dsRepParam.Tables(0).Rows(m).Item("ParameterField")
                        ParamSection = dsRepParam.Tables(0).Rows(m).Item("ParamSection")
                        If ParamSection = "D" Then
                            ParameterNameArray(m) = ParameterNameArray(m) & "=" & Me.FnGetFldValues(dsVchLst, ParamTblNameArray(m), ParameterFieldArray(m))
                        ElseIf ParamSection = "H" Then
                            ParameterNameArray(m) = ParameterNameArray(m) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ParameterFieldArray(m))
                        ElseIf ParamSection = "X" Then
                            ParameterNameArray(m) = ParameterNameArray(m) & "=" & _UIControlName
                        ElseIf ParamSection = "V" Then
                            ParameterNameArray(m) = ParameterNameArray(m) & "=" & dsRepParam.Tables(0).Rows(m).Item("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report call; the Finally block closes it
                    ' again with the same key.
                    objTxn.FuncCloseConnection(strUnqID)
                    ReportURL = objViewReport.ViewReport(strUnqID, ReportName, strUsrID, ParameterNameArray)
                    RtnComGen(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = ReportURL
                    strVchrNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                    ' P010 is appended with the text "Receipt Number" followed by the FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strVchrNo)
                    RtnComGen(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' When the report's parameter list cannot be fetched, V002 is returned with
                    ' status "0".
                    RtnComGen(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    RtnComGen(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If

            Return RtnComGen
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function    ： FnGetFldValues
    ''' Description ： 
    ''' Parameter Name along with its Value is fetched from Parameter's Table and Set to dataset for UI 
    ''' </summary>
    ''' <param name="Ds">First
    ''' * Data Set
    ''' </param>
    ''' <param name="TableName">
    ''' * Table Name
    ''' </param>
    ''' <param name="FieldName">
    ''' * Field Name
    ''' </param>
    ''' <returns>
    ''' * Individual Value against its parameter name
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        ' Returns FieldName from row 0 of the first table named TableName and turns a blank or
        ' whitespace value into the text "Null"; for example " " gives "Null" and "25" gives "25".
        ' If no table has that name, the function returns Nothing, and a missing row or column
        ' throws.
        Try
            Dim ParaValue As Object
            Dim i As Integer
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    ParaValue = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(CType(ParaValue, String))) = 0 Then ParaValue = "Null"
                    FnGetFldValues = CType(ParaValue, String)
                    Exit Function
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Fetch Detail Part"
    ''' -----------------------------------------------------------------------------
    ''' Function    ： FnFetchDetls
    ''' Description ： 
    ''' * Fetches the Details from Transaction tables for Edit, Delete and Veiw Mode
    ''' * Makes dataset format in XML String
    ''' </summary>
    ''' <param name="XMLstr">
    ''' * XMLstring with Key fields (IbtNo, Fasid, BusnDt)
    ''' </param>
    ''' <returns>
    ''' * Returns the Output XML in Capsule Format WIth Hdr, Det DataSets
    ''' </returns>
    ''' <remarks>
    ''' If HdrDSCnt = 0 then Record not Found Else Atleat record found
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        ' Loads a saved transaction for V and M. For V it puts the selected rows into the grid XML
        ' and adds record-status values. For M the screen is loaded from the pending unauthorized
        ' image through FnChkRtnDS whether or not the main select found the record; the main
        ' select only chooses the branch. The final mapping returns "-1" with the data, P009 for
        ' status "6", the lookup's own message when slot 2 is "0", and otherwise P019 for V or
        ' V017 for M.
        Try
            Dim _Result(2), _ResultDoc As String
            Dim RtnComp(2) As String
            Dim HDSPRow As DataRow
            Dim dsItemDet, dsRtn As DataSet
            Dim _DelRecImgDS, _StlRecImgDS, _DbHrd As DataSet
            Dim strTranID, _BusDt, strIBT As String
            Dim TDSAmt As String, printOnTDS As String
            Dim RtnInfo() As String
            Dim _DsTmp4RDL As DataSet
            Dim strMsg As String
            Dim _MiscHdrInfo, _MiscDetInfo As String
            Dim _FetFrmUnAuth As Boolean
            Dim _TaskNo, strFASTxnID As String
            dsItemDet = New DataSet

            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"
                If (Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "") Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                strIBT = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strFASTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                _BusDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                ' FnMiscTran_Sel is called with FASTxnID and business date; slot 1 holds the rows
                ' as XML.
                RtnComp = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFASTxnID, strTranID, _BusDt, "0")
                If RtnComp(0) = "-1" Then
                    If strOPRTN = "V" Then
                        dsItemDet = objTTDepr.FnXMLToDS(RtnComp(1))
                        dsItemDet.Tables(0).TableName = "ITEMDET"
                        ' FASTxnID and BusnDt are dropped from the grid rows; the header keeps
                        ' them.
                        dsItemDet.Tables(0).Columns.Remove("FASTxnID")
                        dsItemDet.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsItemDet)
                        'Temp substitute for ReturnRecStatEnt function call
                        strScrMVal = strIBT & "|" & strFASTxnID & "|" & _BusDt
                        ' Record-status values for the view are written into ColnEntVar under the
                        ' key IBTNo|FASTxnID|BusnDt.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        RtnComp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And RtnComp(0) = "-1" Then
                        'Check if record is not ALLOWED to send to Edit by system
                        'if ALLOWED then CHeck for ANY Pending UnAuth transaction for this Act No 

                        strScrMVal = strIBT & "|" & strFASTxnID & "|" & _BusDt
                        ' A modify reads the pending unauthorized image under the same key and,
                        ' when it is found, replaces dsOM with it.
                        RtnComp = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If RtnComp(0) = "-1" Then
                            RtnComp = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnComp(1)), XMLstr)
                        End If
                    Else
                        RtnComp(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                        RtnComp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        RtnComp(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And RtnComp(0) = "0" Then

                    strScrMVal = strIBT & "|" & strFASTxnID & "|" & _BusDt
                    RtnComp = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If RtnComp(0) = "-1" Then
                        RtnComp = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnComp(1)), XMLstr)
                    End If
                End If
                If RtnComp(0) = "-1" Then
                    _Result(0) = "-1"
                    _Result(1) = RtnComp(1)
                ElseIf RtnComp(0) = "6" Then
                    ' Status "6" from the select or the unauthorized lookup is answered with
                    ' message P009.
                    _Result(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                    _Result(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf RtnComp(2) = "0" Then
                    _Result(0) = "0"
                    _Result(1) = RtnComp(1)
                Else
                    _Result(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                    End If
                    _Result(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End With


            Return _Result
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Fetch Header Delete/Update Part"
    ''' -----------------------------------------------------------------------------
    ''' Function    ： FnFetchHDU
    ''' Description ： 
    ''' * Fetches the DraftXml/UnAuthorizeXml Data on the basis Fas or DLL TXN id into DS after that set into string
    ''' </summary>
    ''' <param name="XMLstr">
    ''' * Input Xml in String format
    ''' </param>
    ''' <returns>
    ''' * On Success Returns the DS string
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        ' Loads a draft (G) or an unauthorized image (U) by HDU_PK_ID and hands it to FnChkRtnDS,
        ' which replaces dsOM. H loads nothing. An empty key or any failure returns "0", with
        ' Err012 for G, Err013 for H or Err011 for U appended to the serialized dsOM.
        Try
            Dim RtnInfo() As String
            Dim dsTmp1 As New DataSet
            Dim dsTmp2 As New DataSet
            Dim dtHdr As New DataTable(strTNameHdr)
            Dim dtCntrl As New DataTable("TBLCONTROL")
            Dim dtDef As New DataTable("TBLCONTROLDEF")
            Dim dtFasDayTrans As New DataTable("FAS_tDayTrans")
            Dim _HDSPRow, _DetRow As DataRow
            Dim _PrimryKey As String
            Dim _RecImgDS As DataSet

            Dim RtnComp(2) As String
            Dim ReturnStat(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            'Fetch the XML into DS From DB 
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    'Fetch Object of DraftDL, GET Rec in Ds 
                    'call parent dll for DS return
                    ReturnStat = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If ReturnStat(0) = "-1" Then
                        ReturnStat = FnChkRtnDS(objTTDepr.FnXMLToDS(ReturnStat(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    'Fetch  UnAuthorizeDL, GET Rec in Ds 
                    'call parent dll for Ds return
                    ReturnStat = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If ReturnStat(0) = "-1" Then
                        ReturnStat = FnChkRtnDS(objTTDepr.FnXMLToDS(ReturnStat(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    'Fetch  FetchHistoryDL, GET Rec in Ds 
                    'call parent dll for Ds return
                End If
            Else
                'At this point Validation will go back
                'and Broker Page will appear.
                ReturnStat(0) = "0"
                ' This input XML is replaced below by the serialized dsOM with the error message,
                ' since the status is not "-1".
                ReturnStat(1) = XMLstr
            End If
            'Check RtnInfo(0) and then fetch from respective if only "-1"
            If ReturnStat(0) <> "-1" Then
                If strOPRTN = "G" Then
                    'Msg Cannot Delete, Active Draft Exists
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    'Msg Cannot Delete, Draft Copy Exists in top 
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    'Msg Already Unauthorised Data Exists
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If
                ReturnStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ReturnStat
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region


#Region "UnAuthorized Mode "
    ''' -----------------------------------------------------------------------------
    ''' Function    ： FnSetUnAuthorize
    ''' Description ： 
    ''' Send to Unauthorised DL for modify Data
    ''' </summary>
    ''' <param name="Xmlstr">
    ''' * xmlstring with DS in XMLstructure with Datareow Table names (Hdrs, det, dtl, DelDT)
    ''' </param>
    ''' <param name="UnqID">
    ''' * Unique Session Id
    ''' </param>
    ''' <param name="Oprtn">
    ''' * OPeration performing
    ''' </param>
    ''' <param name="OprBrID">
    ''' * Operation Branch Id
    ''' </param>
    ''' <param name="ModDt">
    ''' * Modification Date
    ''' </param>
    ''' <param name="ModBy">
    ''' * Operation id
    ''' </param>
    ''' <returns>
    ''' * On Success returns 1 else 0
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        ' Files the record in the unauthorized store under strMnuID and strScrMVal and returns
        ' "-1" or "0". For MC, an existing record under this menu is updated with the new XML,
        ' ModBy and ModDt; otherwise, and for other tags, a new record is inserted. When
        ' ParentMnuId is set and the parent menu has no record under the same key, a parent record
        ' carrying ParentXML is inserted first, and a failure there skips this screen's insert.
        ' Insert failures are normalized to "0".
        Try
            Dim tmpStr(2), RtnArray(2) As String
            With objUnAuth
                ' FuncInitComp is called before any lookup or insert on objUnAuth.
                .FuncInitComp()

                If Oprtn = "MC" Then
                    tmpStr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' A "0" from the lookup means no record exists yet for this menu and key.
                    If tmpStr(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            tmpStr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If tmpStr(0) = "0" Then
                                'Add New record
                                tmpStr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If tmpStr(0) = "-1" Then
                                    'Add New record
                                    tmpStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If tmpStr(0) <> "-1" Then
                                        tmpStr(0) = "0"
                                    End If
                                Else
                                    tmpStr(0) = "0"
                                End If
                            Else
                                'Add New record
                                tmpStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If tmpStr(0) <> "-1" Then
                                    tmpStr(0) = "0"
                                End If
                            End If
                        Else
                            'Add New record
                            tmpStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If tmpStr(0) <> "-1" Then
                                tmpStr(0) = "0"
                            End If
                        End If
                    Else
                        'Update the existing record
                        tmpStr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        tmpStr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If tmpStr(0) = "0" Then
                            'Add New record
                            tmpStr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If tmpStr(0) = "-1" Then
                                'Add New record
                                tmpStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If tmpStr(0) <> "-1" Then
                                    tmpStr(0) = "0"
                                End If
                            Else
                                tmpStr(0) = "0"
                            End If
                        Else
                            'Add New record
                            tmpStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If tmpStr(0) <> "-1" Then
                                tmpStr(0) = "0"
                            End If
                        End If
                    Else
                        'Add New record
                        tmpStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If tmpStr(0) <> "-1" Then
                            tmpStr(0) = "0"
                        End If
                    End If
                End If
            End With
            Return tmpStr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "SetDraft Part"
    ''' -----------------------------------------------------------------------------
    ''' Function    ： FnSetDraft
    ''' Description ： 
    ''' Send the Data to Draft DL for SetDraft Part 
    ''' </summary>
    ''' <param name="Xmlstr">
    ''' * Data in XMLString
    ''' </param>
    ''' <returns>
    ''' * On Success  Returns 1
    ''' On Failure  Returns 0 
    ''' Secondary DL inserted with All draft details.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        ' Saves the whole screen set as a draft in its own transaction. It is inserted when
        ' HDU_PK_ID is blank and otherwise updated under that key. The method commits with P005 on
        ' "-1", rolls back with P026 otherwise, and closes the connection before returning.
        Try
            Dim tmpKeyStr As String
            Dim RtnArray(2) As String
            Dim DraftStr As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'Build Draft Str For Xml Fetch from DS To Xml String function call
            DraftStr = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

            strDispFld = ""

            'Initialize Transaction To Handel Diff calls to Dl
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.DB_TRANS_READ_COMMITTED)
            strTxnFlg = "Y"
            ' HDU_PK_ID decides between insert and update.
            tmpKeyStr = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                'Based on UID Upate/Insert the Data into Draft
                If tmpKeyStr = "" Then 'Insert Draft
                    RtnArray = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, DraftStr, strUsrID, strLogDtTime)
                Else                 'Update Draft
                    RtnArray = .FnUpdateDraft(strUnqID, tmpKeyStr, strDispFld, DraftStr, strUsrID, strLogDtTime)
                End If
            End With
            'Depending upon Status Raise error or proceed
            If RtnArray(0) = "-1" Then
                ' Both outcomes return the serialized dsOM; only the status and the appended
                ' message differ.
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                RtnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                RtnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here and again by the Finally block of FnSetToDB, with the
            ' same key.
            objTxn.FuncCloseConnection(strUnqID)
            Return RtnArray
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
#End Region


#Region " Return Dataset "

    ''' <summary>
    ''' Unpacks a stored draft or unauthorized record: the first cell of the first row holds the
    ''' saved screen XML, which replaces dsOM. HDU_PK_ID from the request is written back into the
    ''' restored set, so a later save targets the same stored record. An empty stored set leaves the
    ''' result unfilled, and stored XML with no rows returns "0".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsTmp As New DataSet, DrftStr As String, tmpKeyStr As String
            Dim RtnArray(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            tmpKeyStr = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' Item(0) of row 0 is the stored XML text.
                    DrftStr = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(DrftStr)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = tmpKeyStr
                            RtnArray(0) = "-1"
                            ' For M, U and H the record status is written into ColnEntVar; for U,
                            ' strScrMVal is first rebuilt from the restored IBTNo, FASTxnID and
                            ' BusnDt.
                            If (strOPRTN = "M") Or (strOPRTN = "U") Or (strOPRTN = "H") Then
                                'Temporary Substitute for ReturnRecStatEnt function call
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            RtnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            'Msg No Record Found 
                            RtnArray(0) = "0"
                            RtnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        'Msgg No Record Found 
                        RtnArray(0) = "0"
                        RtnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return RtnArray
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Alter FAS Dsdesign"

    ''' <summary>
    ''' Recreates DsFas with a single TransactionDetails table of string columns, which
    ''' FnBuildFASRecs fills by row index.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New System.Data.DataSet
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
    ''' Adds one TransactionDetails row per grid row and returns them as attribute-format XML. The
    ''' voucher type depends only on row position: with exactly five rows, positions 0 to 2 get
    ''' "CPV" and positions 3 and 4 get "JV".
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim dRowFAS As DataRow, _TotRow As Integer, j As Integer

            For j = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dRowFAS = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(dRowFAS)
                With DsFas.Tables(0).Rows(j)
                    .Item("OprtngBrID") = strBrId
                    If dsTranDet.Tables(0).Rows.Count = 5 Then
                        If (j = 0 Or j = 1 Or j = 2) Then
                            .Item("VchType") = "CPV"
                        End If
                        If (j = 3 Or j = 4) Then
                            .Item("VchType") = "JV"
                        End If
                    End If
                    ' With any count other than five, positions 0 and 1 get "CPV", 2 and 3 get
                    ' "JV", and later rows get none; a six-row grid leaves rows 4 and 5 without
                    ' VchType.
                    If dsTranDet.Tables(0).Rows.Count <> 5 Then
                        If (j = 0 Or j = 1) Then
                            .Item("VchType") = "CPV"
                        End If
                        If (j = 2 Or j = 3) Then
                            .Item("VchType") = "JV"
                        End If
                    End If
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(j).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(j).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(j).Item("ValueDt")
                    ' AvalDt takes the business date while ValDt takes the row's value date; every
                    ' row is tagged InitFrom "STTDS" and takes the branch currency.
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(j).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(j).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(j).Item("Narration")
                    .Item("InitFrom") = "STTDS"
                End With
            Next
            Dim _ResultStr As String
            _ResultStr = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return _ResultStr
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "AutoNum Gen"
    ''' <summary>
    ''' Returns the Value of the first row that objSeqGen.GetNextValue reports for the purpose and
    ''' branch; with no table or no row it returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim _NxtSeq As New DataSet
            Dim _SeqNo As String
            Dim _SetNxtSeq As New DataSet

            _NxtSeq = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID))
            If _NxtSeq.Tables.Count > 0 Then
                If _NxtSeq.Tables(0).Rows.Count > 0 Then
                    _SeqNo = _NxtSeq.Tables(0).Rows(0).Item("Value")
                    Return _SeqNo
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Calls SetNextValue with strCurVal. When the result's Changed is not "0" its Value is
    ''' returned, otherwise strCurVal itself.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim _NxtSeqAuto As New DataSet
            Dim _SetOk As New DataSet
            Dim _SeqNo As String
            _SetOk = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            If _SetOk.Tables(0).Rows(0).Item("Changed") <> "0" Then
                _SeqNo = _SetOk.Tables(0).Rows(0).Item("Value")
            Else
                _SeqNo = strCurVal
            End If
            Return _SeqNo
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Draws a number for the purpose: GetNextValue proposes a value and SetNextValue records it.
    ''' The recorded Value is returned when Changed is "1", otherwise the proposed value. It is used
    ''' with "IGRP", product type plus "TXN" and "BRS", always keyed by strUnqID, and returns
    ''' Nothing when GetNextValue yields no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim _NxtSeqAuto As New DataSet
            Dim _NewSetNxtSeq As New DataSet
            Dim NxtVal As String
            _NxtSeqAuto = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID))
            If _NxtSeqAuto.Tables.Count > 0 Then
                If _NxtSeqAuto.Tables(0).Rows.Count > 0 Then
                    ' The proposed value is passed back to SetNextValue as the current value.
                    NxtVal = _NxtSeqAuto.Tables(0).Rows(0).Item("Value")
                    _NewSetNxtSeq = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, NxtVal, strPurpose, "", strBrID))
                    If _NewSetNxtSeq.Tables(0).Rows(0).Item("Changed") = "1" Then
                        Return _NewSetNxtSeq.Tables(0).Rows(0).Item("Value")
                    Else
                        Return NxtVal
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "AssignToDS"
    ''' <summary>
    ''' Sets ItmName to ItmVal on every row of the first table and adds the column as String if it
    ''' is missing. An empty ItmVal adds the column but writes nothing, so existing values stay. For
    ''' example ("APPROVE","Y") on a one-row header adds APPROVE and sets it to "Y".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next i
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Approval Process"
    ''' <summary>
    ''' Builds a one-row HeaderDetail set from the menu, branch, group, business date, login date
    ''' and user, and returns it through FnDSToXML. Operation, settlement and map IDs are empty, and
    ''' the cheque columns stay unset.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim dRow As DataRow
            Dim tmpStr As String
            Dim tblArr(2) As String
            ' Writes the class-level dsApproval; the set name is changed to NewDataSet before
            ' serializing.
            dsApproval = New DataSet
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                .Tables(0).TableName = "HeaderDetail"
                With .Tables(0).Columns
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
            End With
            dRow = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dRow)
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
            tmpStr = objTTDepr.FnDSToXML(dsApproval)
            Return tmpStr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Set Taskname for Operation wise"
    ''' <summary>
    ''' For tags N and NC, sets evTASKNAME to strTmp followed by "HideKeyFlds". strTmp is never
    ''' assigned, and an unassigned String joins as empty, giving "HideKeyFlds". The dataset passed
    ''' in is returned unchanged; the parameter hides the field of the same name.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Try
            Dim _TabName, strTmp As String

            _TabName = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTmp & "HideKeyFlds")
            End If

            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
