' Supports a screen for a miscellaneous transaction that carries service tax and TDS amounts. The
' code exchanges XML with the UI and writes to the transaction tables, the ledger, the FAS voucher
' routines, the draft store and the unauthorised (pending-approval) store. Each public entry point
' parses its XML into the shared dsOM dataset and the ColnEntVar entity collection, branches on
' the operation tag, and returns a string array: slot 0 is "-1" for success or "0" otherwise, and
' slot 1 holds the reply XML. A save runs FnSetToDB, then FnConfirm, then FnSetMiscTran.
' FnSetMiscTran rebuilds the working datasets, fills them with the FnBuild* routines in a fixed
' order, and runs one transaction keyed by strUnqID. Many fields are set by one routine and read
' by the next, so the private routines expect a public entry point to have run first.
Imports System.Xml
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft


Public Class OM_ServiceTaxTxn

    'BE Gobal variables
    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' Helper and data-access objects are created once per instance and shared by every method.
    ''' Each call to objTxn and to the data-access objects passes strUnqID, so every call in one
    ''' request must use the same key string.
    ''' </summary>
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    Dim objBL As New BL_ServiceTaxTxn
    Dim objDAL As New DAL_ServiceTaxTxn
    Dim objILP As New clsInstLdgrPosting
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New Report
    Dim objReports As New DAL_Report

    ''' <summary>
    ''' dsOM and ColnEntVar hold the screen data and entity variables from the latest
    ''' FuncGetXMLString call. Almost every method parses its XML argument into them again, and
    ''' several methods change dsOM in place before it is serialised back into the reply.
    ''' </summary>
    Dim dsOM As DataSet
    Dim ColnEntVar(), ColnEntVar1() As Collection
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' These request-scoped strings are filled at the start of each public entry point. strOPRTN
    ''' chooses the branch taken in nearly every private routine, strUnqID keys the connection, and
    ''' strTNameHdr names the header table that the private routines index into.
    ''' </summary>
    Dim strTxnFlg, strKeyID, strConn, StrErrMsg, XMLSchema, strMsgs, strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID As String
    Dim strLogDt, strLogDtTime, strUnqID, strTNameHdr, strTNameDet, strBrId, strOprBrID, strDispFld As String
    ''' <summary>
    ''' DsFas is the working dataset for FAS voucher rows. FnInitDSForFAS recreates it before
    ''' FnBuildFASRecs writes rows into it by index.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strCyId, strXML, XMLCaption As String
    Dim xmlDoc As New XmlDocument
    '

    'Transaction Variables
    Dim strTxnId, StrVchId, strIGrp, strBusnsDt As String
    ''' <summary>
    ''' FnInitializesDS and FnInitFASDS rebuild these working datasets on every save, so they only
    ''' ever hold rows from the current request. dsApproval is filled only by FnRtnXMLForApprvl.
    ''' </summary>
    Dim dsOwnHdr, dsOwnDet, dsMiscHdr, dsMiscDet, dsFasDet, dsApproval As DataSet
    ''' <summary>
    ''' intFinVal is the highest TxnInsGrpSlNo found among existing and deleted grid rows.
    ''' FnBuildMiscTxnDetDS sets it before new rows are numbered, and FnBuildHdrDS uses it as the
    ''' base for ledger serial numbers.
    ''' </summary>
    Dim intFinVal As Int32
    '
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' These fields are set through the Parent* properties. When _ParentMnuId is not empty,
    ''' FnSetUnAuthorize queues _ParentXML under the parent menu before it queues this screen's own
    ''' record.
    ''' </summary>
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String

    ''' <summary>
    ''' The schema string is passed to every FuncGetXMLString call and copied to objBL, so it has to
    ''' be assigned before any entry point is called.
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
    ''' The caption is copied to objBL and objILP right before they are used.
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

    '''*****************************************************''header level************************************************''
    'Calling Fn
    'Date:2-7-2012

    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Operation "N" calculates service tax and TDS for the header amount and builds the
        ' voucher grid. "V", "M", "H", "G" and "U" go to FnView instead. A "-1" result is parsed
        ' again so that record-status entity values can be added before returning. The connection
        ' opened below is closed in Finally on every exit, including a rethrown exception.
        Try
            Dim strReturn(2), strTempArr2(2), strTempArr(2), strTempArr1(2), strAppVal, strRejVal, strSndToEdVal As String
            Dim dsFasDetDS As DataSet
            Dim dt As DataTable
            Dim intMiscHdrRowcnt, intMiscDetRowCnt, intOwnHdrRowCnt, intOwnOwnerDetRowCnt, intOwnDflksDetRowCnt As Int32
            Dim dr, drFas As DataRow
            Dim ds As DataSet
            Dim OprType, OprID, BusnsDt, Prdid, acctid, Glheadid As String


            dsFasDetDS = New DataSet

            '******Fetching the Values from ColnEntVar()
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' These entity values go into class fields. FnView, FnFetchDetls and FnFetchHDU then
            ' read those fields without parsing them again.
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

            ' strUnqID joins user id, menu id and the request date-time, for example "U1" & "M7" &
            ' the time string. Every data-access call below passes it so that it finds the
            ' connection created on the next lines.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo is replaced by "0", so the IBTNo|FASTxnID|BusnDt keys built later
            ' never start with an empty part.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If


            Select Case strOPRTN
                Case "N"

                    ' A new record starts with FASTxnID "0". A real group id is drawn from the
                    ' IGRP sequence only when the record is saved.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"

                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")

                    'Calling Service Tax process procedure for fetching the service tax values bassed on input
                    Dim dsSt As DataSet
                    ' The first product, GL head, branch and account on the header, the GST value
                    ' and the cash amount are the inputs FnGetSTDET uses. The cash amount goes
                    ' through Convert.ToInt64 and back to a string, so it must convert to a whole
                    ' number.
                    Dim strPrdid As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("PrdID1")
                    Dim strAmt As String = System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashAmt"))
                    Dim strGLHeadId As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GlHeadID1")
                    Dim strBrid As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BrID1")
                    Dim strAcctid As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("AcctID1")

                    Dim strGST As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GST")
                    strTempArr1 = objDAL.FnGetSTDET(strUnqID, strMnuID, strBrid, strPrdid, strAcctid, strGLHeadId, strAmt, strGST)

                    'create the dataset
                    dsSt = objTTDepr.FnXMLToDS(strTempArr1(1))

                    'populate the grid
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STApp") = dsSt.Tables("Table").Rows(0)("STApp")
                    ' The calculated tax fields are copied from row 0 of the result's "Table" onto
                    ' the header, together with STApp above. This lets the screen show them and
                    ' lets FnBuildMiscTxnHdrDS save them. An empty result would fail at Rows(0).
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STRegNo") = dsSt.Tables("Table").Rows(0)("STRegNo")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STPercent") = dsSt.Tables("Table").Rows(0)("STPercent")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STGrossAmt") = dsSt.Tables("Table").Rows(0)("STGrossAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STEligiblePercentage") = dsSt.Tables("Table").Rows(0)("STEligiblePercentage")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STAmt") = dsSt.Tables("Table").Rows(0)("STAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSApp") = dsSt.Tables("Table").Rows(0)("TDSApp")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSPANNo") = dsSt.Tables("Table").Rows(0)("TDSPANNo")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSPercent") = dsSt.Tables("Table").Rows(0)("TDSPercent")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt") = dsSt.Tables("Table").Rows(0)("TDSAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TLimit") = dsSt.Tables("Table").Rows(0)("TLimit")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TCumAmt") = dsSt.Tables("Table").Rows(0)("TCumAmt")
                    dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GST") = dsSt.Tables("Table").Rows(0)("GST")
                    '
                    Dim strTDSAmt As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt")
                    ' These header values, which now hold the calculated tax, plus the first
                    ' detail row's value date, are passed to FnGetGLHead_BVP_ST, which returns the
                    ' voucher lines.
                    Dim strNnarration As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("Narration1")
                    Dim strValueDT As String = dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt")
                    Dim strSTAMt As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STAmt")
                    Dim strTaxGl As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTLtaxGL")
                    Dim strTaxGlAmt As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTLtaxGLamt")
                    '
                    Dim strAmount As String
                    ' The net amount is cash + STAmt − TDSAmt, and amount1 is cash − TDSAmt. For
                    ' example, cash 1000, STAmt 0 and TDSAmt 20 give 980 and 980; STAmt 100 raises
                    ' the net to 1080 and leaves amount1 at 980. strSTAMt is compared with the
                    ' number 0, so STAmt must hold a numeric value here.
                    If strSTAMt = 0 Then
                        strAmount = System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")) + System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STAmt")) - System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt"))
                        Dim strAmount1 As String
                        strAmount1 = System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")) - System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt"))
                        strGST = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GST")

                        strTempArr1 = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, strGLHeadId, strAmount, strTDSAmt, strBrid, strValueDT, strAcctid, strNnarration, strSTAMt, strAmount1, strTaxGl, strTaxGlAmt, strGST)

                    End If

                    If strSTAMt <> 0 Then
                        strAmount = System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")) + System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STAmt")) - System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt"))
                        Dim strAmount1 As String
                        strAmount1 = System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")) - System.Convert.ToInt64(dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt"))
                        Dim strAmount2 As String = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")
                        strGST = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GST")
                        strTempArr1 = objDAL.FnGetGLHead_BVP_ST(strUnqID, strMnuID, strGLHeadId, strAmount, strTDSAmt, strBrid, strValueDT, strAcctid, strNnarration, strSTAMt, strAmount1, strTaxGl, strTaxGlAmt, strGST)

                    End If

                    ' On success, the returned rows become the voucher grid. They are copied into
                    ' a table renamed ITEMDET inside a NewDataSet, serialised in attribute form,
                    ' and stored in TBLCONTROL together with their row count.
                    If strTempArr1(0) = "-1" Then
                        ds = objTTDepr.FnXMLToDS(strTempArr1(1))
                        dt = New DataTable
                        dt = New DataTable
                        ' A one-row, one-column holder table carries only the grid XML string
                        ' across into TBLCONTROL.
                        dt.Columns.Add("TranDet_GrdXml", System.Type.GetType("System.String"))
                        dr = dt.NewRow
                        dt.Rows.Add(dr)
                        Dim dt2 As New DataTable
                        Dim ds3 As New DataSet
                        ' Copy() gives a detached table. This is needed because a DataTable cannot
                        ' belong to two DataSets at the same time.
                        dt2 = ds.Tables(0).Copy
                        ds3.Tables.Add(dt2)


                        '*** rename the table
                        ds3.Tables(0).TableName = "ITEMDET"
                        ds3.DataSetName = "NewDataSet"
                        dt.Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(ds3)

                        ' The grid count is the number of rows returned.
                        ' FnBuildFASRecs assigns voucher types by row position on the basis of
                        ' the grid's row count.
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GridRecCnt") = ds3.Tables(0).Rows.Count
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = dt.Rows(0)("TranDet_GrdXml")
                        strReturn(0) = "-1"
                        strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' On failure, slot 1 of the data-access result holds the error text. It is
                        ' sent back inside the reply XML with code "0".
                        StrErrMsg = strTempArr1(1)
                        strReturn(0) = "0"
                        strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' View, modify, draft, unauthorised and H fetches all go through FnView. It relies
                ' on strOPRTN, strUnqID and strTNameHdr having been set above.
                Case "V", "M", "H", "G", "U"

                    strReturn = FnView(XMLStr)
            End Select

            ' A successful reply is parsed again so that dsOM matches the XML the branch returned,
            ' because FnView may have replaced the whole dataset with a stored one.
            If strReturn(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strReturn(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' For existing records, FnFetchRecStat supplies SendToEdit, LstModBy and LstModDt,
                ' which are stored as entity variables for the screen. A new record ("N") has no
                ' stored status to read.
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet

                    ' The lookup uses the FASTxnID now in the reply together with the login branch
                    ' and business date. If the lookup does not return "-1", the reply simply goes
                    ' out without status values.
                    strTempArr2 = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If strTempArr2(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strTempArr2(1))

                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))

                    End If
                End If
                strReturn(0) = "-1"
                strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strReturn
        Catch
            Throw
        Finally
            ' The connection keyed by strUnqID is closed on every exit, including when an
            ' exception is rethrown.
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    'SetToDB options
    'Date:3-7-2012

    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Saves according to the operation tag. Confirm of new, modify or draft ("NC", "MC",
        ' "GC"), approve ("A") and reject ("R") go to FnConfirm; "NF" and "GF" store a draft; "P"
        ' prints. The connection opened here is used by those routines and closed in Finally, and
        ' the fields set below are read by them.
        Try

            Dim strReturn(2), StrErrMsgID, ErrMsg As String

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
                    ' A new, modify or draft confirm with a blank GST is refused before any
                    ' database write. Message V002 is added and "0" is returned with the screen
                    ' data unchanged.
                    If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC") And dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GST") = "" Then
                        ErrMsg = "Enter the Debitamt"

                        StrErrMsgID = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(ErrMsg, objTTDepr.FNReadResource("V002", strLang, "MSG"))

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", ErrMsg, "")
                        strReturn(0) = "0"
                        strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        strReturn = FnConfirm(XMLStr, AllowOverride)
                    End If
                ' Both draft tags store the whole screen through FnSetDraft, which commits or
                ' rolls back its own transaction.
                Case "NF", "GF"
                    strReturn = FnSetDraft(XMLStr)

                Case "P"
                    ' AllowOverride is passed on so that Fnprint can skip business-rule
                    ' validation.
                    strReturn = Fnprint(XMLStr, AllowOverride)

            End Select

            Return strReturn

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Deletes a miscellaneous transaction for operation "D" inside one READ_COMMITTED transaction,
    ''' which is committed only when every step returns "-1". An approved record loses its
    ''' unauthorised entry, its master rows and its ledger entries, in that order. An unapproved
    ''' record accepted by FnMiscTxnSendToEditChk loses only the first two; any other record gets
    ''' message V099. Any exception rolls back before it is rethrown.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strReturn(2) As String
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

            ' The transaction begins before the operation tag is checked, so every step of the "D"
            ' path shares it.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.READ_COMMITTED)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' This key must be built the same way as in FnSetMiscTran and FnSetDraft so that it
            ' names the same unauthorised entry.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")

            strDispFld = ""


            Select Case strOPRTN

                Case "D"
                    ' When FnMiscTxnApprvdChk returns "-1", the approved path is taken; it is the
                    ' only path that also removes ledger entries.
                    strReturn(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If strReturn(0) = "-1" Then


                        strReturn = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strReturn(0) = "-1" Then
                            strReturn = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strReturn(0) = "-1" Then
                                strReturn = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), , "Y")
                                If strReturn(0) = "-1" Then
                                    ' Success message P002 is appended after any messages already
                                    ' collected in StrErrMsg.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    strReturn(1) = StrErrMsg
                                Else
                                    StrErrMsg = strReturn(1)
                                    strReturn(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' If the record is not approved, it can be deleted only when
                        ' FnMiscTxnSendToEditChk returns "-1". The ledger is left untouched on
                        ' this path.
                        strReturn(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If strReturn(0) = "-1" Then
                            strReturn = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strReturn(0) = "-1" Then
                                strReturn = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strReturn(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = strReturn(1)
                                    strReturn(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If

                    End If

                    ' Each step leaves its own code in slot 0, so any value other than "-1" rolls
                    ' back every change made in this request.
                    If strReturn(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If

            End Select

            ' Slot 1 is overwritten with the re-serialised screen data and the collected messages,
            ' so the reply carries them whether the delete succeeded or not.
            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strReturn

        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    '''*****************************************************''header level************************************************''

    'For List Fetching & Getting Data from DB
    'Date:2-7-2012

    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Handles a UI event by parsing the screen again, letting FnSetTaskGrp adjust the
        ' task-name entity value for new records, and returning the data with "-1". No connection
        ' is opened on this path.
        Try
            Dim strReturn(2), strTempArr(2) As String
            Dim dsTemp As DataSet
            Dim StrErrMsgID As String
            dsTemp = New DataSet
            strTempArr(0) = "-1"
            '******Fetching the Values from Concatenated XML string ColnEntVar()
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            dsOM = FnSetTaskGrp(dsOM)

            strTempArr(0) = "-1"
            strTempArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strTempArr

        Catch
            Throw
        Finally
        End Try

    End Function

    'For Loading the branch Region
    'Date:03-06-11

    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Prepares a blank screen. The login branch fills the header and detail branch fields and
        ' TBLCONTROL's OprBrID, the business date fills BusnDt and the detail value date, the
        ' branch currency becomes the detail currency, and PrdId1 gets the fixed text "1000". Only
        ' row 0 of each table is written, so the incoming XML must already contain those rows.
        Dim Purpose, StrErrMsgID As String
        Dim strTempArr(2) As String
        Try
            dsOM = New DataSet
            Purpose = ""
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BrId1") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("PrdId1") = "1000"
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strTempArr(0) = "-1"
            strTempArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strTempArr

        Catch
            Throw
        End Try

    End Function

    'For Loading the List Item
    'Date:02-07-12

    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        ' Returns list data as XML. purpose is passed unchanged to the shared list routine
        ' together with empty filter collections, and the resulting dataset replaces dsOM before
        ' it is serialised. Every purpose follows the same path.
        Dim strtempstr As String
        Dim ColValue As New Collection
        Dim Value As New Collection
        Dim StrErrMsgID As String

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


            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColValue, Value)


            strtempstr = objTTDepr.FnDSToXML(dsOM)

            Return strtempstr

        Catch
            Throw
        Finally
        End Try
    End Function

    '''*****************************************************''header level************************************************''
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Slot 0 starts at "-1", so approve and reject, which skip FnRecordValdtion, still reach
        ' FnSetMiscTran. For "NC", "MC" and "GC", a "0" from validation stops the save, and the
        ' validation result with its messages is returned as it is.
        Dim strReturn(2) As String
        Try
            strReturn(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strReturn = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If strReturn(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strReturn = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return strReturn
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Performs the save for new, draft, modify, approve and reject. It stamps audit and approval
    ''' columns onto a copy of the header, builds the header, detail and ledger XML (plus FAS
    ''' voucher XML when the record is approved), and then runs the writes for the operation inside
    ''' one transaction. The pending-approval copy is handled at the end, and the commit happens
    ''' only when the final slot 0 is "-1".
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim strMsgID As String
        Try

            Dim strMiscTxnHdr, MiscDetStr, strLdgrXML, strDelXML, strDelLdgrXML As String
            Dim Rslt(), strTempArr(), strReturn() As String
            Dim dsTranMst, dsTranDet As DataSet
            Dim strFASRecs As String = ""
            Dim strFASDet As String = ""

            dsTranMst = New DataSet
            dsTranDet = New DataSet
            strTempArr = New String(2) {}
            strReturn = New String(2) {}
            Rslt = New String(2) {}

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' HDU_PK_ID is the draft or queue key that came in with the screen. For "GC" it names
            ' the draft that is deleted after a successful post.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""


            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            ' dsTranMst is the screen with its detail and control tables removed, so Tables(0) in
            ' the builders means the first table left in that copy. dsTranDet is the voucher grid
            ' parsed from TranDet_GrdXml.
            dsTranMst = dsOM.Copy()
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"))

            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            ' For new records FnChkApprv decides maker-checker. "0" means the record is approved
            ' at once as "Auto" and the FAS voucher XML is built now. Any other result leaves it
            ' pending with SendToEdit "Y". In that case strFASRecs and strFASDet stay "" until
            ' approval (op "A") builds them.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                Rslt = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If Rslt(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    'Start of DS Definition
                    FnInitDSForFAS()
                    ' Each builder writes rows by index into a freshly created table. That is why
                    ' FnInitDSForFAS must come right before FnBuildFASRecs and FnInitFASDS right
                    ' before FnBuildFASDet.
                    strFASRecs = FnBuildFASRecs(dsTranMst, dsTranDet)

                    'End of DS Definition
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

                End If
                ' Created-by and created-date are stamped for both an auto-approved new record and
                ' a pending one.
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")


            ElseIf strOPRTN = "A" Then
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)

                'Start Of DS Definition
                FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(dsTranMst, dsTranDet)

                FnInitFASDS()
                strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)

                'End Of DS Defination
            End If


            ' The four working datasets are rebuilt empty. The builders must then run in the order
            ' header, detail, ledger: the header sets strIGrp, the detail assigns TxnIDs in
            ' dsMiscDet and sets intFinVal, and the ledger builder reads both.
            FnInitializesDS()

            strMiscTxnHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            MiscDetStr = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strLdgrXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            ' New and draft confirms insert the header and detail rows, then post to the ledger
            ' with the FAS XML, which is empty when the record is still pending.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.READ_COMMITTED)
                strTxnFlg = "Y"
                strTempArr = objDAL.FnInsertMiscTran(strUnqID, strMiscTxnHdr, MiscDetStr, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strTempArr(0) = "-1" Then
                    ' After the insert, the key uses the new group id, so the unauthorised entry
                    ' written below is stored under IBTNo|strIGrp|BusnDt.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    ' The grid rows are marked "U" and written back, so the returned screen treats
                    ' them as saved rows if the record is modified later.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strTempArr(1)
                    ' Message P023 takes the new group id as its parameter.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    objILP.ScrXmlCaption = XMLCaption
                    strTempArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, , strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "")
                    ' A draft confirm removes its draft only after the ledger post has succeeded.
                    ' If the removal returns "0", message P027 is added, and because slot 0 is no
                    ' longer "-1", everything is rolled back.
                    If strOPRTN = "GC" And strTempArr(0) = "-1" Then
                        strTempArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strTempArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                        Else
                            strTempArr(1) = StrErrMsg
                        End If
                    ElseIf strTempArr(0) <> "-1" Then
                        StrErrMsg = strTempArr(1)
                    End If
                Else
                    StrErrMsg = strTempArr(1)
                End If

            ElseIf strOPRTN = "MC" Then
                ' Deleted grid rows arrive as bare row XML in TranDet_DelRows; an empty value
                ' means nothing was deleted. Wrapping the rows in NewDataSet gives a document
                ' FnXMLToDS can read, and FnBuildDelXMl turns them into ledger blocks marked "WH".
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strDelLdgrXML = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>" : strDelLdgrXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML))
                End If

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.READ_COMMITTED)
                strTxnFlg = "Y"
                ' A modify passes the deleted-row XML to FnModifyMiscTran. The deleted ledger
                ' blocks are then posted alongside the rebuilt ones.
                strTempArr = objDAL.FnModifyMiscTran(strUnqID, strMiscTxnHdr, MiscDetStr, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If strTempArr(0) = "-1" Then
                    StrErrMsg = strTempArr(1)
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    strTempArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, strDelLdgrXML, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "")
                    If strTempArr(0) <> "-1" Then
                        StrErrMsg = strTempArr(1)
                    End If
                Else
                    StrErrMsg = strTempArr(1)
                End If

            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.READ_COMMITTED)
                strTxnFlg = "Y"
                ' Reject removes the queue entry first, and the transaction reject runs only if
                ' that succeeds. If FnReject fails, strTempArr keeps its unset slot 0, so the
                ' transaction is rolled back.
                strReturn = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strReturn(0) = "-1" Then
                    strTempArr = objDAL.FnRejectMiscTran(strUnqID, strMiscTxnHdr, MiscDetStr, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strTempArr(1)
                End If

            ElseIf strOPRTN = "A" Then
                strDelXML = ""
                strMsgs = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.READ_COMMITTED)
                    strTxnFlg = "Y"
                    ' FnApprove's code chooses the path. "1" approves the transaction, posts the
                    ' ledger and clears the queue entry. "2" sets P014 and forces "-1" so the
                    ' commit still happens. "3", "4" and "5" set P007, V040 and P008, leaving slot
                    ' 0 other than "-1", so the transaction is rolled back.
                    strTempArr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strTempArr(0) = "1" Then

                        strTempArr = objDAL.FnApproveMiscTran(strUnqID, strMiscTxnHdr, MiscDetStr, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)

                        If strTempArr(0) = "-1" Then
                            StrErrMsg = strTempArr(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strTempArr = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXML, , strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "")
                        End If

                        If strTempArr(0) = "-1" Then
                            strMsgs = ""
                            ' When slot 2 of the ledger result is not "0", it is reported through
                            ' message P042 with that value as the parameter.
                            If strTempArr(2) <> "0" Then
                                strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strTempArr(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))

                            End If
                            ' The queue entry is deleted last. Its result decides between success
                            ' message P003 and E002, and a failure here rolls back the whole
                            ' approval.
                            strTempArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                            If strTempArr(0) = "-1" Then
                                strMsgID = "P003"
                            Else
                                strMsgID = "E002"
                            End If
                        Else
                            StrErrMsg = strTempArr(1)
                        End If

                    ElseIf strTempArr(0) = "2" Then
                        strMsgID = "P014" : strTempArr(0) = "-1"
                    ElseIf strTempArr(0) = "3" Then
                        strMsgID = "P007"

                    ElseIf strTempArr(0) = "4" Then
                        strMsgID = "V040"

                    ElseIf strTempArr(0) = "5" Then
                        strMsgID = "P008"
                    End If
                End With
                ' When FnApprove returns none of the listed codes, strMsgID stays unset. VB
                ' compares an unset string as equal to "", so no message is added.
                If strMsgID <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTTDepr.FNReadResource(strMsgID, strLang, "MSG"))
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                    End If
                End If
            End If


            ' After new, draft or modify posts, a pending-approval copy is written when
            ' FnChkApprv returns "-1". A modify is always queued, because it was saved awaiting
            ' edit. Otherwise nothing is written and the result is forced to "-1" so the commit
            ' below still runs.
            If strTempArr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                'updating the unauth table
                strTempArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strTempArr(0) = "-1" Or strOPRTN = "MC" Then
                    strTempArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)

                    If strTempArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    strTempArr(0) = "-1" 'To maintain similar flow
                End If
            End If
            ' Slot 0 from the last step decides between commit and rollback. Either way, the reply
            ' XML carries the screen data and the messages, with "-1" or "0".
            If strTempArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strReturn(0) = "-1"
                strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strReturn(0) = "0"
                strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strReturn

        Catch
            ' strTxnFlg is set to "Y" right after each BeginTransaction, so a rollback is
            ' attempted only once a transaction has been started.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Fills the single MiscTxnHdr row from the screen header and the stamped copy, then returns it
    ''' as attribute-format XML. It also chooses strIGrp: a fresh "IGRP" sequence value for new and
    ''' draft confirms, or the existing FASTxnID for modify, approve and reject. GrdRecStatus is "I"
    ''' for new, "U" for modify, and left unset for approve and reject.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim NewRow As DataRow
            Dim StrXml As String
            Dim SelectDS, dsFasOpr As New DataSet

            NewRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(NewRow)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                SelectDS = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If

            ' InsGrpID and FASTxnID both receive strIGrp, while JVNo and TxnID are written as
            ' empty strings.
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTCHQNo")
                .Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TTDCHQDt")
                .Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTInFavour")
                .Item("cashamt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")
                .Item("BrID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BrID1")
                .Item("PrdID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("PrdID1")
                .Item("GLHeadID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GLHeadID1")
                .Item("AcctID1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("AcctID1")
                .Item("STApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STApp")
                .Item("STRegNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STRegNo")
                .Item("STPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STPercent")
                .Item("STAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STAmt")
                .Item("STEligiblePercentage") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STEligiblePercentage")
                .Item("STGrossAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("STGrossAmt")
                .Item("TDSApp") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSApp")
                .Item("TDSPanNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSPanNo")
                .Item("TDSPercent") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSPercent")
                .Item("TDSAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TDSAmt")
                .Item("Narration1") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("Narration1")
                .Item("TLimit") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TLimit")
                .Item("TCumAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TCumAmt")
                .Item("GST") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("GST")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""

                ' Which audit and status columns are copied depends on the operation. Columns not
                ' set for an operation stay unset in the row, so they carry no value into the XML.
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
                    ' A reject sets only the Reject flag on the row; it takes no other status
                    ' columns from the stamped copy.
                    .Item("Reject") = "Y"
                End If
            End With
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            StrXml = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return StrXml
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid row and returns them as XML. Blank serial numbers
    ''' continue after the highest TxnInsGrpSlNo among grid and deleted rows, and blank TxnIDHdr
    ''' values take a new id from the product-type sequence. Both are written back into dsTranDet,
    ''' so the ledger builder and the returned grid see the same ids.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim NewRow As DataRow
            Dim StrXml As String
            Dim DsPrd1, dsFasOpr, dsDRGridDet As New DataSet
            Dim ProdId, ProcessId, strProdId, strGlHeadID, dsGrid, strOprID, strCrDRLtr, strOptnType, OType As String
            Dim intMaxVal, intVal, intInFinVal, intTempMxValue As Int32

            ' Example: grid serials 1 and 2 plus a deleted row numbered 3 give a maximum of 3. Two
            ' new rows then become 4 and 5, and intFinVal is 3.
            intTempMxValue = 0
            For intVal = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intVal)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intVal)("TxnInsGrpSlNo")) > intTempMxValue Then
                        intTempMxValue = dsTranDet.Tables(0).Rows(intVal)("TxnInsGrpSlNo")
                    End If
                End If
            Next

            intVal = 0
            ' Deleted rows are counted as well, so a new row never takes a serial that belonged to
            ' a deleted one.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsDRGridDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows"))
                For intVal = 0 To dsDRGridDet.Tables(0).Rows.Count - 1
                    If CInt(dsDRGridDet.Tables(0).Rows(intVal)("TxnInsGrpSlNo")) > intTempMxValue Then
                        intTempMxValue = dsDRGridDet.Tables(0).Rows(intVal)("TxnInsGrpSlNo")
                    End If
                Next
            End If

            intFinVal = intTempMxValue

            For intVal = 0 To dsTranDet.Tables(0).Rows.Count - 1
                NewRow = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(NewRow)

                strProdId = dsTranDet.Tables(0).Rows(intVal)("PrdID")
                strGlHeadID = dsTranDet.Tables(0).Rows(intVal)("GLHeadID")
                strCrDRLtr = dsTranDet.Tables(0).Rows(intVal)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intVal)("OptnTypeID")

                ' The first row may carry a BOID, which is then used directly as the operation id.
                ' dsFasOpr is still fetched for the credit type in that case so its second table
                ' can supply the product type. Every other row looks up the operation by debit or
                ' credit.
                If intVal = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intVal)("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(intVal)("BOID") : dsFasOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strProdId)
                    ElseIf dsTranDet.Tables(0).Rows(intVal)("TxnType") = "Credit" Then
                        dsFasOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strProdId) : strOprID = dsFasOpr.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsFasOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strProdId) : strOprID = dsFasOpr.Tables(0).Rows(0)("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intVal)("TxnType") = "Credit" Then
                        dsFasOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strProdId) : strOprID = dsFasOpr.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsFasOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strProdId) : strOprID = dsFasOpr.Tables(0).Rows(0)("OprtnId")
                    End If
                End If
                ' OType, the product type, is the prefix of the sequence name for new transaction
                ' ids; for example, a type "X" draws from the "XTXN" sequence.
                OType = dsFasOpr.Tables(1).Rows(0)("PrdType")
                ' The row's option type and option id come from FnFetchBusnsOprtnDet, called with
                ' product, GL head, "D" or "C", operation id and option type id. An empty result
                ' fails at Rows(0).
                DsPrd1 = objDAL.FnFetchBusnsOprtnDet(strUnqID, strProdId, strGlHeadID, IIf(strCrDRLtr = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(intVal)
                    If Trim(dsTranDet.Tables(0).Rows(intVal)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intTempMxValue + 1
                        dsTranDet.Tables(0).Rows(intVal)("TxnInsGrpSlNo") = intTempMxValue + 1
                        intTempMxValue = intTempMxValue + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intVal)("TxnInsGrpSlNo")
                    End If
                    If Trim(dsTranDet.Tables(0).Rows(intVal)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intVal)("TxnIDHdr") = FnSetAutoNum(OType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intVal)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intVal)("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(intVal)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intVal)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intVal)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intVal)("GlHeadID")
                    If (dsTranDet.Tables(0).Rows(intVal)("TxnType") = "Credit") Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = DsPrd1.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intVal)("OptnTypeID")
                    .Item("OptnID") = DsPrd1.Tables(0).Rows(0)("OptnId")
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intVal)("TxnType") = "Debit", "D", "C")
                    ' TxnAmt takes DrAmt for debit rows and CrAmt for every other row, and TxnType
                    ' is shortened to "D" or "C".
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intVal)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intVal)("DrAmt"), dsTranDet.Tables(0).Rows(intVal)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intVal)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intVal)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intVal)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' A new confirm marks every row "NI". Other operations keep the grid's status,
                    ' which FnBuildHdrDS later maps to insert or update.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intVal)("GrdRecStatus")
                    End If

                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            StrXml = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return StrXml
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Builds the ledger XML. For each grid row it fills one HeaderLdgr row and one DetailLdgr row,
    ''' appends them as a &lt;Ledger&gt;&lt;NewDataSet&gt;…&lt;/NewDataSet&gt;&lt;/Ledger&gt; block,
    ''' and then removes both rows so index 0 can be reused. TxnID is read from dsMiscDet at the
    ''' same index, so FnBuildMiscTxnDetDS must already have run on the same grid.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim intVal, intVal1, intInsGrpSlNo As Int32
            Dim strPrdId, strProdId, strGlHeadID, strCrDRLtr, strOprID, strProd As String
            Dim StrXml As String
            Dim dsFasOprDr, dsFasOpr, dsContraCr, dsContraDr, dsOprDet As New DataSet
            Dim NewRow, NewRowDet As DataRow


            intVal = 0
            ' Ledger serials for rows that still lack one continue from intFinVal.
            intInsGrpSlNo = intFinVal
            ' BRDID is added here rather than in FnInitOwnDetlDS. This method can therefore run
            ' only once after each FnInitializesDS, because adding an existing column name throws.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))
            For intVal1 = 0 To dsTranDet.Tables(0).Rows.Count - 1
                NewRow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(NewRow)

                strPrdId = dsTranDet.Tables(0).Rows(intVal1)("PrdID")
                ' Credit and debit operation ids for the product, and both contra operation ids,
                ' are fetched for every row whatever its type. The product type from the credit
                ' lookup becomes the ledger name.
                dsFasOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                dsFasOprDr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                dsContraCr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraDr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strProd = dsFasOpr.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(intVal)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intVal1)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intVal1)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intVal1)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intVal1)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp

                    .Item("JVNo") = ""
                    ' A non-blank BOID on the row overrides the looked-up operation id for both
                    ' debit and credit rows.
                    If dsTranDet.Tables(0).Rows(intVal1)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intVal1)("BOID")) = "" Then
                            .Item("OprID") = dsFasOpr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intVal1)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intVal1)("BOID")) = "" Then
                            .Item("OprID") = dsFasOprDr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intVal1)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    ' Status columns depend on the operation. New confirms insert with the stamped
                    ' creation and approval values. Modify marks grid rows "MI" or "NI" as inserts
                    ' and the rest as updates. Approve copies the approver details into the
                    ' creation columns as well.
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
                        If dsTranDet.Tables(0).Rows(intVal1)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intVal1)("GrdRecStatus") = "NI" Then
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

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intVal1)("TxnCyID")
                    ' HdrUnqID links this header to its detail row in the same block, counting
                    ' from 1, so grid row 0 gets 1.
                    .Item("HdrUnqID") = intVal1 + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strProd
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' GetTagValue strips the outer NewDataSet element from each serialised table, so
                ' the header and the detail can sit together inside one shared NewDataSet per
                ' block.
                StrXml = StrXml & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                NewRowDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(NewRowDet)

                strProdId = dsTranDet.Tables(0).Rows(intVal1)("PrdID")
                strGlHeadID = dsTranDet.Tables(0).Rows(intVal1)("GLHeadID")
                strCrDRLtr = dsTranDet.Tables(0).Rows(intVal1)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intVal1)("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intVal)("OprID")
                dsOprDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strProdId, strGlHeadID, IIf(strCrDRLtr = "Debit", "D", "C"), strOprID, strOptnTypeID)


                With dsOwnDet.Tables(0).Rows(intVal)
                    ' Each grid row produces exactly one ledger detail, so TxnIDSubSlNo is always
                    ' 1.
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOprDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intVal1)("OptnTypeID")
                    .Item("OptnName") = dsOprDet.Tables(0).Rows(0)("OptnName")
                    ' OptnID on the ledger detail is the grid's GL head id. The settlement fields
                    ' come from the second table of the operation details, so that table must have
                    ' a row.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intVal1)("GLHeadID")
                    .Item("SetlmntID") = dsOprDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsOprDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intVal1)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intVal1)("DrAmt"), dsTranDet.Tables(0).Rows(intVal1)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intVal1)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then

                        If dsTranDet.Tables(0).Rows(intVal1)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intVal1)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If

                    .Item("TokenNo") = 0
                    ' For a "BRS" ledger, rows that are new in this save ("MI" or "NI") get a
                    ' BRDID from the BRS sequence; other rows leave it empty.
                    If strProd = "BRS" AndAlso (dsTranDet.Tables(0).Rows(intVal1)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intVal1)("GrdRecStatus") = "NI") Then
                        .Item("BRDID") = FnSetAutoNum(strProd, strBrId)
                    End If
                    ' The contra operation depends on the first grid row's BOID. When it is set,
                    ' rows after the first use that BOID and row 0 uses the opposite-side contra.
                    ' When it is blank, every row uses the opposite-side contra; for example, a
                    ' credit row gets the debit contra id.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intVal1 <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        ElseIf strCrDRLtr = "Credit" Then
                            .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraCr.Tables(0).Rows(0)("OprtnId")
                        End If
                    Else
                        If strCrDRLtr = "Credit" Then
                            .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraCr.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If

                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0)("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0)("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0)("TXTInFavour")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intVal1)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intVal1)("Narration")
                    .Item("HdrUnqID") = intVal1 + 1
                    ' InsGrpSlNo normally copies the grid serial that FnBuildMiscTxnDetDS has
                    ' already filled. Only a value consisting of a single space takes the next
                    ' number after intFinVal.
                    If dsTranDet.Tables(0).Rows(intVal1)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intInsGrpSlNo + 1
                        intInsGrpSlNo = intInsGrpSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intVal1)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strProd
                    .Item("TxnType") = IIf(strCrDRLtr = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                StrXml = StrXml & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                StrXml = StrXml & "</NewDataSet></Ledger>"
                ' Removing the rows keeps each table at one row, so the next pass can write at
                ' index 0 again and each block holds only its own row.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next intVal1



            FnBuildHdrDS = StrXml

            Return FnBuildHdrDS
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Builds ledger XML for grid rows deleted during a modify, in the same block format as
    ''' FnBuildHdrDS. Both rows are marked "WH" and carry the stored TxnIDHdr and the record's
    ''' FASTxnID, and value date and unique ids are left empty. It reuses dsOwnHdr and dsOwnDet,
    ''' which must exist and be empty at row 0; FnBuildHdrDS leaves them empty after its loop.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim intVal, intVal1 As Int32
            Dim strPrdId, strProdId, strGlHeadID, strCrDRLtr, strOprID, strProd As String
            Dim StrXml As String
            Dim dsFasOprDr, dsFasOpr, dsContraCr, dsContraDr, dsOprDet As New DataSet
            Dim dsreptode As New DataSet
            Dim NewRow, NewRowDet As DataRow


            intVal = 0
            For intVal1 = 0 To dsTranDet.Tables(0).Rows.Count - 1
                NewRow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(NewRow)

                strPrdId = dsTranDet.Tables(0).Rows(intVal1)("PrdID")
                dsFasOpr = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                dsFasOprDr = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)

                dsContraCr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsContraDr = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                ' As in FnBuildHdrDS, the product type from the credit lookup names the ledger,
                ' and both contra ids are read for every row.
                strProd = dsFasOpr.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(intVal)

                    .Item("BrID") = dsTranDet.Tables(0).Rows(intVal1)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intVal1)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intVal1)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intVal1)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp

                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(intVal1)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intVal1)("BOID")) = "" Then
                            .Item("OprID") = dsFasOpr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intVal1)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"

                        If Trim(dsTranDet.Tables(0).Rows(intVal1)("BOID")) = "" Then
                            .Item("OprID") = dsFasOprDr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intVal1)("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    ' "WH" is the status given to both the header and the detail row of every
                    ' block built here.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intVal1)("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strProd
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                StrXml = StrXml & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                NewRowDet = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(NewRowDet)

                strProdId = dsTranDet.Tables(0).Rows(intVal1)("PrdID")
                strGlHeadID = dsTranDet.Tables(0).Rows(intVal1)("GLHeadID")
                strCrDRLtr = dsTranDet.Tables(0).Rows(intVal1)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intVal1)("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intVal)("OprID")
                dsOprDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strProdId, strGlHeadID, IIf(strCrDRLtr = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intVal)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOprDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intVal1)("OptnTypeID")
                    .Item("OptnName") = dsOprDet.Tables(0).Rows(0)("OptnName")
                    ' OptnID here comes from the operation details rather than from the GL head,
                    ' which is where FnBuildHdrDS takes it from.
                    .Item("OptnID") = dsOprDet.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsOprDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsOprDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intVal1)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intVal1)("DrAmt"), dsTranDet.Tables(0).Rows(intVal1)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intVal1)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"

                    .Item("TokenNo") = 0
                    ' The contra rule is the same as in FnBuildHdrDS: the first row's BOID, when
                    ' set, is used for every later row.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intVal1 <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        ElseIf strCrDRLtr = "Credit" Then
                            .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraCr.Tables(0).Rows(0)("OprtnId")
                        End If
                    ElseIf strCrDRLtr = "Credit" Then
                        .Item("ContraOprtnID") = dsContraDr.Tables(0).Rows(0)("OprtnId")
                    Else
                        .Item("ContraOprtnID") = dsContraCr.Tables(0).Rows(0)("OprtnId")
                    End If

                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    ' These transfer and cheque fields are read from the header copy, so it must
                    ' contain TXTtrBrID, TXTTrnACNo and TXTCHQSlNo columns.
                    .Item("TXTtrBrID") = dsTranMst.Tables(0).Rows(0)("TXTtrBrID")
                    .Item("TXTTrnACNo") = dsTranMst.Tables(0).Rows(0)("TXTTrnACNo")
                    .Item("TXTCHQSlNo") = dsTranMst.Tables(0).Rows(0)("TXTCHQSlNo")
                    .Item("TXTCHQNo") = dsTranMst.Tables(0).Rows(0)("TXTCHQNo")
                    .Item("TTDCHQDt") = dsTranMst.Tables(0).Rows(0)("TTDCHQDt")
                    .Item("TXTInFavour") = dsTranMst.Tables(0).Rows(0)("TXTInFavour")
                    .Item("TxnChqNo") = ""
                    .Item("TxnChqDt") = ""
                    .Item("TxnDraweeBnk") = ""
                    .Item("TxnDraweeBrn") = ""
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intVal1)("Narration")
                    .Item("HdrUnqID") = ""
                    ' The serial is copied from the deleted row, so the removal lines up with the
                    ' ledger rows posted under that serial.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intVal1)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strProd
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                StrXml = StrXml & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                StrXml = StrXml & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next intVal1

            FnBuildDelXMl = StrXml

            Return FnBuildDelXMl
        Catch
            Throw
        End Try
    End Function

    'This function is used to build and return the dataset containing the filtered data based on the Filter Type from the 
    'grid used in txn screen
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        ' Returns a dataset with the grid's schema that holds only rows whose TxnType equals
        ' strFilterTyp. The schema is copied through its XML text, and each matching row is loaded
        ' with LoadDataRow. The value is placed between single quotes in the Select expression, so
        ' it must not contain a quote.
        Dim row() As Object
        Dim dsFiltered As New DataSet
        Dim dsGrd As New DataSet
        Dim copyDT1 As New DataTable
        Dim dr() As Object
        Dim i As Int32
        Dim NewRow As DataRow = copyDT1.NewRow()

        dsGrd = dsTranDet.Copy()
        Dim stringWriter As Object
        Dim schema As String = dsGrd.GetXmlSchema().ToString()
        stringWriter = New System.IO.StringReader(schema)
        dsFiltered.ReadXmlSchema(stringWriter)
        If (dsGrd.Tables(0).DefaultView.Count <> 0) Then
            copyDT1 = dsGrd.Tables(0).Copy()
        End If
        dr = dsGrd.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For i = 0 To (dr.Length - 1)

            row = dr(i).ItemArray
            dsFiltered.Tables(0).LoadDataRow(row, False)

        Next
        Return dsFiltered
    End Function


    ''' <summary>
    ''' Rebuilds the miscellaneous header, miscellaneous detail, ledger header and ledger detail
    ''' datasets empty. Rows and the BRDID column from an earlier save therefore do not carry over.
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
    ''' Defines the HeaderLdgr table, which FnBuildHdrDS and FnBuildDelXMl fill one row at a time.
    ''' Every column is a string, and this column set is what appears in each ledger block.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            Dim dtCol As DataColumnCollection

            '*** Instantiate the object

            dsOwnHdr = New DataSet

            '*** Add table

            dsOwnHdr.Tables.Add("Table")

            '*** TableName
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"

            '*** Create the required columns.
            dtCol = dsOwnHdr.Tables(0).Columns

            '*** Add Columns

            With dtCol
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("PrdID", System.Type.GetType("System.String"))
                .Add("AcctID", System.Type.GetType("System.String"))
                .Add("OprBrID", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))

                .Add("JVNo", System.Type.GetType("System.String"))

                .Add("TXTtrBrID", System.Type.GetType("System.String"))
                .Add("TXTTrnACNo", System.Type.GetType("System.String"))
                .Add("TXTCHQSlNo", System.Type.GetType("System.String"))
                .Add("TXTCHQNo", System.Type.GetType("System.String"))
                .Add("TTDCHQDt", System.Type.GetType("System.String"))
                .Add("TXTInFavour", System.Type.GetType("System.String"))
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


            End With
        Catch ex As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Defines the DetailLdgr table. TokenNo is the only Int32 column, and the builders always set
    ''' it to 0.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            Dim dtCol As DataColumnCollection

            '*** Instantiate the object

            dsOwnDet = New DataSet

            '*** Add table

            dsOwnDet.Tables.Add("DetailLdgr")

            '*** Create the required columns.
            dtCol = dsOwnDet.Tables(0).Columns

            '*** Add Columns

            With dtCol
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
                .Add("TXTtrBrID", System.Type.GetType("System.String"))
                .Add("TXTTrnACNo", System.Type.GetType("System.String"))
                .Add("TXTCHQSlNo", System.Type.GetType("System.String"))
                .Add("TXTCHQNo", System.Type.GetType("System.String"))
                .Add("TTDCHQDt", System.Type.GetType("System.String"))
                .Add("TXTInFavour", System.Type.GetType("System.String"))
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
    ''' Defines the MiscTxnHdr table written by FnBuildMiscTxnHdrDS. Columns the builder leaves
    ''' unset for an operation stay unset in its XML.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            Dim dtCol As DataColumnCollection

            '*** Instantiate the object

            dsMiscHdr = New DataSet

            '*** Add table

            dsMiscHdr.Tables.Add("Table")

            '*** TableName
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            '*** Create the required columns.
            dtCol = dsMiscHdr.Tables(0).Columns

            '*** Add Columns

            With dtCol
                .Add("OprBrID", System.Type.GetType("System.String"))
                .Add("IBTNo", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("TXTtrBrID", System.Type.GetType("System.String"))
                .Add("TXTTrnACNo", System.Type.GetType("System.String"))
                .Add("TXTCHQSlNo", System.Type.GetType("System.String"))
                .Add("TXTCHQNo", System.Type.GetType("System.String"))
                .Add("TTDCHQDt", System.Type.GetType("System.String"))
                .Add("TXTInFavour", System.Type.GetType("System.String"))
                .Add("cashamt", System.Type.GetType("System.String"))
                .Add("BrID1", System.Type.GetType("System.String"))
                .Add("PrdID1", System.Type.GetType("System.String"))
                .Add("AcctID1", System.Type.GetType("System.String"))
                .Add("GLHeadID1", System.Type.GetType("System.String"))
                .Add("DBrID1", System.Type.GetType("System.String"))
                .Add("DPrdID1", System.Type.GetType("System.String"))
                .Add("DAcctID1", System.Type.GetType("System.String"))
                .Add("DGLHeadID1", System.Type.GetType("System.String"))
                .Add("STApp", System.Type.GetType("System.String"))
                .Add("STRegNo", System.Type.GetType("System.String"))
                .Add("STPercent", System.Type.GetType("System.String"))
                .Add("STAmt", System.Type.GetType("System.String"))
                .Add("STEligiblePercentage", System.Type.GetType("System.String"))
                .Add("STGrossAmt", System.Type.GetType("System.String"))
                .Add("TDSApp", System.Type.GetType("System.String"))
                .Add("TDSPanNo", System.Type.GetType("System.String"))
                .Add("TDSPercent", System.Type.GetType("System.String"))
                .Add("TDSAmt", System.Type.GetType("System.String"))
                .Add("Narration1", System.Type.GetType("System.String"))
                .Add("TLimit", System.Type.GetType("System.String"))
                .Add("TCumAmt", System.Type.GetType("System.String"))
                .Add("GST", System.Type.GetType("System.String"))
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
    ''' Defines the MiscTxnDet table. FnBuildMiscTxnDetDS renames it to "MiscTxndet" just before
    ''' serialising.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            Dim dtCol As DataColumnCollection
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            dtCol = dsMiscDet.Tables(0).Columns
            With dtCol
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
        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Defines the one-row FASDet table. FnSetMiscTran calls this immediately before FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            Dim dtCol As DataColumnCollection
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            dtCol = dsFasDet.Tables(0).Columns
            With dtCol
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
            End With
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns FASDet XML holding the operating branch, the business date and FAS id from the
    ''' header copy, and the user and login date as creator. It writes row 0, so FnInitFASDS must
    ''' have created an empty table first.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim dtCol As DataColumnCollection
        Dim NewRow As DataRow
        Dim StrXml As String
        Dim intVal As Int32

        Try

            NewRow = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(NewRow)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")

            End With
            StrXml = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return StrXml
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' View and modify pass key validation in objBL and then load through FnFetchDetls. Draft,
    ''' unauthorised and H fetches go through FnFetchHDU. The branch comes from the strOPRTN field
    ''' set by FnFetchFrmDB, not from the XML passed in.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strReturn(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN

                Case "V", "M"
                    'strOPRTN V
                    strReturn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

                    If strReturn(0) = "-1" Then
                        strReturn = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    strReturn = FnFetchHDU(XMLStr)
            End Select
            Return strReturn

        Catch

            Throw
        End Try

    End Function

    ''' <summary>
    ''' Prints the voucher-list report for the current record. Unless override is requested,
    ''' business-rule validation runs first, and a "0" result is returned as it is. Otherwise the
    ''' report parameters are read in order and each gets a value by its section, the connection is
    ''' closed, and the report URL is put into TBLCONTROLDEF together with message P010. The method
    ''' relies on strUnqID and strTNameHdr left by FnSetToDB.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strRtnArr(2) As String
        Dim strReturn1(3), strTempArr(2) As String
        Dim StrReportUrl As String = ""
        Dim strVchNo, StrErrMsgID, strRepName, strBrchId As String
        Dim strTemp, strProd As String
        Dim dsFIN, dsBrch, dsRpt As DataSet
        Dim HDS, InstDet() As String
        Dim OMDS As String
        Dim Params() As String
        Dim ParamFields() As String
        Dim TblNames() As String
        Dim strRptOption As String
        Dim strCnt As String
        Dim strTmp, strField As String

        dsRpt = New DataSet
        dsFIN = New DataSet
        dsBrch = New DataSet
        Dim strTempArr1(2) As String
        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' strLang is replaced with the browser language. The class field keeps that value for
            ' any later call on this instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrchId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strRepName = "VchrLst"
            Dim omstr As String
            omstr = objTTDepr.FnDSToXML(dsOM)
            Dim dsVchLst As New DataSet
            ' The second column of TBLCONTROL holds XML for a control table. Rows 0 and 1 of that
            ' table are filled below, so it must contain at least two rows.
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


            ' With override, validation is skipped and slot 0 is set to "-1", so the report path
            ' runs.
            If AllowOverride <> "True" Then
                strRtnArr = objbr.FnBrValidation(strMnuID, omstr, strOPRTN, strUnqID, strLang, False)
            Else
                strRtnArr(0) = "-1"
            End If

            ' strRtnArr(0) is compared with the number 0, so a validation result of "0" matches
            ' and is returned. Any other result, including the forced "-1", goes on to the report.
            If strRtnArr(0) = 0 Then

            Else
                strRtnArr(0) = "-1"
                'call to get parametr


                strRtnArr = objReports.FnGetParamByOrder(strUnqID, strRepName)
                If strRtnArr(0) = "-1" Then

                    dsRpt = objTTDepr.FnXMLToDS(strRtnArr(1))

                    ' The three arrays are sized to the number of parameter rows, so index intRpt
                    ' lines up the name, table and field of each parameter.
                    ReDim Params(0 To dsRpt.Tables(0).Rows.Count - 1)
                    ReDim ParamFields(0 To dsRpt.Tables(0).Rows.Count - 1)
                    ReDim TblNames(0 To dsRpt.Tables(0).Rows.Count - 1)

                    'Loop to scope parameters
                    For intRpt As Integer = 0 To dsRpt.Tables(0).Rows.Count - 1
                        Params(intRpt) = dsRpt.Tables(0).Rows(intRpt)("ParameterName")

                        TblNames(intRpt) = dsRpt.Tables(0).Rows(intRpt)("ParamTblName")

                        ParamFields(intRpt) = dsRpt.Tables(0).Rows(intRpt)("ParameterField")

                        omstr = dsRpt.Tables(0).Rows(intRpt)("ParamSection")

                        ' ParamSection chooses the value source: "D" reads the voucher-list table
                        ' by table and field name, "H" reads an entity variable, and "V" uses the
                        ' stored ParamValue. For example, a "D" parameter named FromNo on field
                        ' FromNo becomes "FromNo=" followed by the FASTxnID written above.
                        If omstr = "D" Then
                            Params(intRpt) = Params(intRpt) & "=" & FnGetFldValues(dsVchLst, TblNames(intRpt), ParamFields(intRpt))
                        ElseIf omstr = "H" Then
                            Params(intRpt) = Params(intRpt) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, ParamFields(intRpt))
                        ElseIf omstr = "X" Then
                            Params(intRpt) = Params(intRpt) & "=" & strTmp
                        ElseIf omstr = "V" Then
                            Params(intRpt) = Params(intRpt) + "=" + dsRpt.Tables(0).Rows(intRpt)("ParamValue")
                        End If
                    Next
                    'Close Transaction for printing
                    objTxn.FuncCloseConnection(strUnqID)
                    'Call the module to view the report

                    StrReportUrl = objViewReport.ViewReport(strUnqID, strRepName, strUsrID, Params)

                    strRtnArr(0) = "-1"

                    ' The report URL goes back to the screen in TBLCONTROLDEF's URL field, and
                    ' message P010 names the FASTxnID as the receipt number.
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = StrReportUrl

                    Dim omstr1 As String
                    strVchNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strVchNo)


                    strRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Else
                    strRtnArr(0) = "0"

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    strRtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strRtnArr
        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function


    ''' <summary>
    ''' Returns the named field from row 0 of the first table whose name matches. A blank or
    ''' all-space value becomes the text "Null". When no table matches, nothing is assigned, so the
    ''' function returns Nothing.
    ''' </summary>
    Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String

        Try
            Dim RtdVal
            Dim intRow As Integer
            Dim _Counter As Integer

            For _Counter = 0 To Ds.Tables.Count - 1
                If Ds.Tables(_Counter).TableName = TableName Then
                    RtdVal = Ds.Tables(_Counter).Rows(0).Item(FieldName)
                    If Len(Trim(RtdVal)) = 0 Then
                        RtdVal = "Null"
                    End If
                    FnGetFldValues = RtdVal
                    Exit For
                End If

            Next
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Loads a saved record for view or modify. For view, the rows from FnMiscTran_Sel become the
    ''' ITEMDET grid. For modify, the pending copy in the unauthorised store replaces the screen
    ''' through FnChkRtnDS; this is also tried when the read returns "0". The final code maps to the
    ''' reply: "-1" passes through, "6" gives P009, slot 2 "0" returns slot 1 unchanged, and
    ''' anything else adds P019 for view or V017 otherwise.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim strReturn(2), strTempArr1(2), StrErrMsgID, strBusnDt, strVchNo, strIBTNo, strFID As String
            Dim dsDtls As New DataSet
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
                End If
                ' The key parts are taken after the blank-IBTNo fix, so the key matches the one
                ' used when the record was queued.
                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                strFID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                strTempArr1 = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strFID, strVchNo, strBusnDt, "0")
                If strTempArr1(0) = "-1" Then
                    If strOPRTN = "V" Then
                        dsDtls = objTTDepr.FnXMLToDS(strTempArr1(1))
                        dsDtls.Tables(0).TableName = "ITEMDET"
                        ' FASTxnID and BusnDt are removed from the grid table before it is stored,
                        ' because the header already holds them.
                        dsDtls.Tables(0).Columns.Remove("FASTxnID")
                        dsDtls.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDtls)
                        strScrMVal = strIBTNo & "|" & strFID & "|" & strBusnDt
                        ' FnReturnRecStatusEnt writes record-status entity values for the key
                        ' IBTNo|FASTxnID|BusnDt. View passes "Y" and "N", whereas FnChkRtnDS
                        ' passes "N" and "N".
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strTempArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And strTempArr1(0) = "-1" Then
                        strScrMVal = strIBTNo & "|" & strFID & "|" & strBusnDt
                        strTempArr1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strTempArr1(0) = "-1" Then
                            strTempArr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(strTempArr1(1)), XMLstr)
                        End If
                    Else
                        ' A found record with a tag other than "V" or "M" gets V038 and slot 2
                        ' "0", so it leaves through the slot-2 branch below.
                        strTempArr1(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                        strTempArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strTempArr1(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And strTempArr1(0) = "0" Then
                    strScrMVal = strIBTNo & "|" & strFID & "|" & strBusnDt
                    strTempArr1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strTempArr1(0) = "-1" Then
                        strTempArr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(strTempArr1(1)), XMLstr)
                    End If
                End If
                If strTempArr1(0) = "-1" Then
                    strReturn(0) = "-1"
                    strReturn(1) = strTempArr1(1)
                    Return strReturn
                ElseIf strTempArr1(0) = "6" Then
                    strReturn(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                    strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strReturn
                ElseIf strTempArr1(2) = "0" Then
                    strReturn(0) = "0"
                    strReturn(1) = strTempArr1(1)
                    Return strReturn
                Else
                    strReturn(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                    End If
                    strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strReturn
                End If
            End With

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a draft ("G") from the draft store, or a pending record ("U") from the unauthorised
    ''' store, by the HDU_PK_ID key, and restores it with FnChkRtnDS. A blank key, or any result
    ''' other than "-1", returns the screen with Err012, Err013 or Err011 according to the tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim strTempArr(2), strTempArr1(2) As String, StrErrMsgID, dtUsageDT, dtCrDT, strIBTNo, strFID As String
            Dim dt, dtReceipt, dtFASheaderTable, dtDayTrans As DataTable
            Dim dsStRatEqvBrLst, dsDrafts As New DataSet

            dt = New DataTable(strTNameHdr)
            dtReceipt = New DataTable("TBLCONTROL")
            dtFASheaderTable = New DataTable("TBLCONTROLDEF")
            dtDayTrans = New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"

            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strTempArr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strTempArr(0) = "-1" Then
                        strTempArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strTempArr(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strTempArr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strTempArr(0) = "-1" Then
                        strTempArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strTempArr(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                End If
            Else
                ' A blank key returns the incoming XML with "0", and the tag's error message is
                ' then added below.
                strTempArr(0) = "0"
                strTempArr(1) = XMLstr
            End If
            If strTempArr(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If
                strTempArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strTempArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes this screen's XML to the unauthorised store under strScrMVal and returns "-1" or "0".
    ''' A modify updates the existing entry when one is found for this menu; otherwise, and for new
    ''' records, a new entry is inserted. When a parent menu is set and has no entry yet, the
    ''' parent's XML is queued first, and this screen's entry only if that succeeded. Any insert
    ''' result other than "-1" is reported as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim dsTranDet As DataSet
        Dim strReturn(2), strTempArr1(2) As String
        Try
            With objUnAuth
                .FuncInitComp()

                If Oprtn = "MC" Then
                    ' A modify that already has an entry for this menu updates it with the
                    ' modifier and modify date instead of adding a second entry.
                    strTempArr1 = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strTempArr1(0) = "0" Then
                        'Insert new record
                        If _ParentMnuId <> "" Then
                            strTempArr1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strTempArr1(0) = "0" Then
                                strTempArr1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strTempArr1(0) = "-1" Then
                                    strTempArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If strTempArr1(0) <> "-1" Then
                                        strTempArr1(0) = "0"
                                    End If
                                Else
                                    strTempArr1(0) = "0"
                                End If
                            Else
                                'Insert new record
                                strTempArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strTempArr1(0) <> "-1" Then
                                    strTempArr1(0) = "0"
                                End If
                            End If
                        Else
                            'Insert new record
                            strTempArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strTempArr1(0) <> "-1" Then
                                strTempArr1(0) = "0"
                            End If
                        End If
                    Else
                        'Update unauthorize replacing the existing XML which is already modified
                        strTempArr1 = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    'To insert new record if it is modify new or new
                    'Will be executed only if user having new or modify new access directly creating the record
                    If _ParentMnuId <> "" Then
                        ' When the parent already has an entry, only this screen's record is
                        ' inserted.
                        strTempArr1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strTempArr1(0) = "0" Then
                            strTempArr1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If strTempArr1(0) = "-1" Then
                                strTempArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strTempArr1(0) <> "-1" Then
                                    strTempArr1(0) = "0"
                                End If
                            Else
                                strTempArr1(0) = "0"
                            End If
                        Else
                            'Insert new record
                            strTempArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strTempArr1(0) <> "-1" Then
                                strTempArr1(0) = "0"
                            End If
                        End If
                    Else
                        'Insert new record
                        strTempArr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If strTempArr1(0) <> "-1" Then
                            strTempArr1(0) = "0"
                        End If
                    End If
                End If
            End With
            Return strTempArr1
        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Stores the entire screen, as serialised dsOM, as a draft in its own transaction. A blank
    ''' HDU_PK_ID inserts a new draft under IBTNo|FASTxnID|BusnDt; otherwise that draft is updated.
    ''' "-1" commits with P005, and anything else rolls back with P026. The connection is closed
    ''' here and again in FnSetToDB's Finally.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim dsTranDet As DataSet
        Dim dsUnAuth, dsAuth, dsApp As DataSet
        Dim intTempMaxValue As Int32

        Try
            Dim strTempArr(2), strSendToEdit, strHDUStr, strKey As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The snapshot is taken right after parsing, before any field is changed, so the draft
            ' restores exactly what was submitted.
            Dim strDraftXML As String = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.READ_COMMITTED)
            strTxnFlg = "Y"
            strKey = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strKey = "" Then
                    strTempArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftXML, strUsrID, strLogDtTime)
                Else
                    strTempArr = .FnUpdateDraft(strUnqID, strKey, strDispFld, strDraftXML, strUsrID, strLogDtTime)
                End If

            End With

            If strTempArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                strTempArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                strTempArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return strTempArr
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Restores a stored screen. The first cell of the stored record's first table holds the
    ''' serialised screen, which is parsed and copied over dsOM. The HDU_PK_ID the caller sent is
    ''' kept, so later saves update the same draft or entry. For "M", "U" and "H", record-status
    ''' entity values are refreshed; for "U", strScrMVal is first rebuilt from the restored data.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()

        Try
            Dim dsTemp As New DataSet
            Dim KeyString, strHDUStr As String, strTempArr(2) As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            KeyString = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' When the stored data has no table or no row, the array comes back with nothing set,
            ' and callers treat that as a result other than "-1".
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strHDUStr = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet                                      'Reinitialize DataSet
                    DS = objTTDepr.FnXMLToDS(strHDUStr)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet                          'Reinitialize DataSet
                            dsOM = DS.Copy()
                            ' The stored copy carries the key it had when it was saved, so the
                            ' caller's key is written over it.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = KeyString 'Replace the original ID which is passed as key
                            strTempArr(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strTempArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strTempArr(0) = "0"
                            strTempArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strTempArr(0) = "0"
                        strTempArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strTempArr
        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Creates the TransactionDetails table in DsFas, with one string column per voucher field.
    ''' FnBuildFASRecs then fills it row by row.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            Dim dtCol As DataColumnCollection
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            dtCol = DsFas.Tables(0).Columns
            With dtCol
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
    ''' Turns each grid row into a voucher row and returns the table as attribute-format XML. Each
    ''' row gets the operating branch, product, GL head, account and account branch, value date, the
    ''' business date as available date, "D" or "C", both amounts, the branch currency, the
    ''' narration and InitFrom "STTDS". Rows are written by index, so DsFas must be empty at the
    ''' start.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim intVal As Int32
            Dim NewRow As DataRow
            Dim StrXml As String
            For intVal = 0 To dsTranDet.Tables(0).Rows.Count - 1
                NewRow = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(NewRow)
                With DsFas.Tables(0).Rows(intVal)
                    .Item("OprtngBrID") = strBrId
                    ' Example: a five-row grid gets BPV, BPV, BPV, JV, JV, and a four-row grid
                    ' gets BPV, BPV, JV, JV. In a grid of any size other than five, rows from
                    ' index 4 onward get no VchType.
                    If dsTranDet.Tables(0).Rows.Count = 5 Then
                        If intVal = 0 Or intVal = 1 Or intVal = 2 Then
                            .Item("VchType") = "BPV"
                        End If
                        If intVal = 3 Or intVal = 4 Then
                            .Item("VchType") = "JV"
                        End If
                    End If
                    If dsTranDet.Tables(0).Rows.Count <> 5 Then
                        If intVal = 0 Or intVal = 1 Then
                            .Item("VchType") = "BPV"
                        End If
                        If intVal = 2 Or intVal = 3 Then
                            .Item("VchType") = "JV"
                        End If
                    End If
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intVal)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intVal)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intVal)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intVal)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intVal)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intVal)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intVal)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intVal)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intVal)("Narration")
                    .Item("InitFrom") = "STTDS"
                End With
            Next intVal
            StrXml = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return StrXml
        Catch
            Throw
        End Try
    End Function

    'To Generate ID

    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Returns the Value column from the first row that GetNextValue yields for the named
        ' sequence and branch. When that result has no table or no row, nothing is assigned and
        ' Nothing is returned.
        Try
            Dim dsGenID As New DataSet
            Dim dsSetID As New DataSet
            Dim ID As String
            With objSeqGen
                dsGenID = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))
                If dsGenID.Tables.Count > 0 Then
                    If dsGenID.Tables(0).Rows.Count > 0 Then
                        ID = dsGenID.Tables(0).Rows(0)("Value")
                        Return ID
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    'To Set ID

    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Calls SetNextValue with the given current value. It returns the stored value when
        ' Changed is not "0", and the value passed in otherwise.
        Try
            Dim dsGenID As New DataSet
            Dim dsSetID As New DataSet
            Dim ID As String
            With objSeqGen
                dsSetID = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
                If dsSetID.Tables(0).Rows(0)("Changed") <> "0" Then
                    ID = dsSetID.Tables(0).Rows(0)("Value")
                Else
                    ID = strCurVal
                End If
                Return ID
            End With
        Catch
            Throw
        End Try
    End Function

    'To Generate Auto Number

    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        ' Reads the next value of the named sequence for the branch and records it with
        ' SetNextValue. It returns the value SetNextValue reports when Changed is "1", and
        ' otherwise the value read; for example, next value "41" with Changed "0" returns "41". It
        ' uses the strUnqID field, so the connection must already be open. An empty read returns
        ' Nothing.
        Dim dsGenID, dsSetID As DataSet
        Dim CurrVal As String
        Try
            dsGenID = New DataSet
            dsSetID = New DataSet
            With objSeqGen
                dsGenID = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsGenID.Tables.Count > 0 Then
                    If dsGenID.Tables(0).Rows.Count > 0 Then
                        CurrVal = dsGenID.Tables(0).Rows(0)("Value")
                        dsSetID = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, CurrVal, strPurpose, , strBrID))
                        If dsSetID.Tables(0).Rows(0)("Changed") = "1" Then
                            Return dsSetID.Tables(0).Rows(0)("Value")
                        Else
                            Return CurrVal
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function


    'To Assign In new Column or Change Existing Column

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Sets a column on every row of the first table, adding it as a string column when it is
        ' missing. An empty value leaves existing cells unchanged, so passing "" for LSTAPPRVDBY
        ' only ensures the column exists. For example, "APPROVE" with "Y" on a one-row header
        ' writes "Y" to that row.
        Dim intRow As Int32
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For intRow = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intRow)(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    'To Form XML String for Approval Purpose

    Private Function FnRtnXMLForApprvl() As String
        ' Builds a one-row HeaderDetail dataset for approval and returns it as XML. It holds the
        ' menu id as ScrID, the branch, the group id, the business date, the login date, the user,
        ' and TxnSrc "MISCELLANEOUS TRANSACTION". strIGrp must already have been set by
        ' FnBuildMiscTxnHdrDS.
        Try
            dsApproval = New DataSet
            Dim dtCol As DataColumnCollection
            Dim NewRow As DataRow
            Dim XMLStr As String
            Dim ReturnDS(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dtCol = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dtCol
                .Add("ScrID", System.Type.GetType("System.String"))
                .Add("OprtnID", System.Type.GetType("System.String"))
                .Add("SetlmntID", System.Type.GetType("System.String"))
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("UIMapID", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("TXTtrBrID", System.Type.GetType("System.String"))
                .Add("TXTTrnACNo", System.Type.GetType("System.String"))
                .Add("TXTCHQSlNo", System.Type.GetType("System.String"))
                .Add("TXTCHQNo", System.Type.GetType("System.String"))
                .Add("TTDCHQDt", System.Type.GetType("System.String"))
                .Add("TXTInFavour", System.Type.GetType("System.String"))
                .Add("TxnSrc", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
            End With
            NewRow = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(NewRow)
            ' The dataset name is changed here from "DETAIL" to "NewDataSet", so the XML root
            ' comes out as NewDataSet.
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
            XMLStr = objTTDepr.FnDSToXML(dsApproval)
            Return XMLStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For new records ("N" or "NC") this sets the evTASKNAME entity value. TaskGrp holds no value,
    ''' so concatenating it with "HideKeyFlds" writes just "HideKeyFlds". The dataset passed in is
    ''' returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim Detailstbl As String
        Dim TaskGrp As String
        Try
            Detailstbl = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", TaskGrp & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function

End Class
