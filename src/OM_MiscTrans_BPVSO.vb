' Drives a miscellaneous-transaction screen on the server. Each public entry point follows the
' same steps: it parses the client's XML message into the dsOM DataSet and the ColnEntVar entity
' collection, copies entity values (user, menu, branch, operation tag, dates) into class fields,
' opens a connection keyed by strUnqID, and closes it in Finally. FnFetchFrmDB, FnLSASMSG,
' FnSetToDB and FnDeleteFrmDB then branch on the operation tag into view, confirm, draft, print,
' approve, reject or delete paths. On confirm, FnSetMiscTran builds header, detail, ledger and FAS
' XML strings through builder methods that share DataSet fields. It then calls the data layer, the
' ledger poster and the unauthorised-record store inside one RepeatableRead transaction. Results
' come back as three-element string arrays: element 0 is "-1" on success, and element 1 is the
' re-serialised screen XML with any appended messages.
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports System.IO
Imports System.Xml

''' <summary>
''' Holds per-request state in instance fields that each entry point overwrites. Private methods
''' read those fields instead of parameters, so they are only valid after an entry point on the same
''' instance has populated them.
''' </summary>
Public Class OM_MiscTrans_BPVSO

    Dim objAdds As New DAL_Address()
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN()
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New BL_MiscTrans_BPVSO()
    Dim objDAL As New DAL_MiscTrans_BPVSO()
    Dim objILP As New clsInstLdgrPosting()
    ''' <summary>
    ''' Connection and transaction helper. Every call is keyed by strUnqID, so the key used to open,
    ''' begin, commit, roll back and close must be the same string within one request.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Converts between the XML message and the dsOM/ColnEntVar pair (FuncGetXMLString and
    ''' FuncSetXMLString), and appends coded messages to StrErrMsg. Most results in this class are
    ''' produced by its FuncSetXMLString.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Store for records waiting for approval. Records are looked up by menu id plus the strScrMVal
    ''' key string, or by the HDU_PK_ID key.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store. Drafts are saved by FnSetDraft, read back by FnFetchHDU for tag "G", and
    ''' deleted after a successful "GC" confirm.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New OM_Reports.Report
    Dim objReports As New DAL_Reports.DAL_Report

    Dim dsOM As DataSet                 'Holds Message xml from the client
    Dim ColnEntVar() As Collection      'Collection for Common Parameters

    Dim ColnEntVar1() As Collection     'Collection for Common Parameters

    ''' <summary>
    ''' Starts as "en-US" and selects message resources. Fnprint overwrites it from evUsrBrwLang,
    ''' and the new value stays for later calls on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" just before each transaction begins. The catch handlers in FnSetMiscTran and
    ''' FnSetDraft roll back only when it holds "Y".
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF, the key of a draft or unauthorised record. FnSetMiscTran
    ''' passes it to FnDeleteDraft on "GC", and FnFetchHDU uses it to load the stored screen.
    ''' </summary>
    Dim strKeyID As String
    Dim strConn As String               'Holds Connection String in Config File
    Dim StrErrMsg As String             'Holds Error Message
    Dim XMLSchema As String
    Dim strMsgs As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String              'Holds Operation Code
    Dim strMnuID As String
    Dim strOptnTypeID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' Concatenation of user id, menu id and evDateTime. It names the connection and transaction
    ''' for the whole request and is the first argument of nearly every data-layer call.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Set to "INT_tMiscTxnHdr" by FnFetchFrmDB, FnLSASMSG, FnSetToDB and FnDeleteFrmDB. Private
    ''' methods index dsOM with it, so they depend on one of those having run first.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' Rebuilt by FnInitDSForFAS and filled by FnBuildFASRecs, one TransactionDetails row per grid
    ''' row.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New System.Xml.XmlDocument

    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Set by FnBuildMiscTxnHdrDS: a new sequence value for "NC"/"GC", or the existing FASTxnID for
    ''' other tags. FnBuildHdrDS, FnBuildDelXMl and the insert path of FnSetMiscTran read it later,
    ''' so the header builder must run first.
    ''' </summary>
    Dim strIGrp As String   'Holds Group ID
    Dim strBusnsDt As String

    'DataSets used for XML transation
    Dim dsOwnHdr As DataSet 'Header Ledger
    ''' <summary>
    ''' dsOwnHdr and dsOwnDet are recreated by FnInitOwnHdrDS and FnInitOwnDetlDS. FnBuildHdrDS and
    ''' FnBuildDelXMl then use them as one-row scratch tables, adding and removing a row for each
    ''' grid line.
    ''' </summary>
    Dim dsOwnDet As DataSet 'Detail Ledger
    Dim dsMiscHdr As DataSet 'Header Ledger
    Dim dsMiscDet As DataSet 'Detail Ledger
    Dim dsFasDet As DataSet 'Detail Ledger
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS among current and deleted grid rows.
    ''' FnBuildHdrDS starts its serial counter from it.
    ''' </summary>
    Dim intFinVal As Integer

    ''' <summary>
    ''' Key of the record in the draft and unauthorised stores, always built as IBTNo, FASTxnID and
    ''' BusnDt joined by "|". For example, IBTNo "0", FASTxnID "57" and BusnDt "X" give "0|57|X".
    ''' </summary>
    Dim strScrMVal As String = "" 'Holds the Screen Main Key Value
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call in this class and forwarded to objBL before
    ''' each dispatch.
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
    ''' Caption forwarded to objBL at each entry point and to objILP before every ledger posting.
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
    ''' When non-empty, FnSetUnAuthorize also registers the record under this parent menu, using
    ''' ParentXML, before registering it under the screen's own menu.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' XML stored with the parent-menu unauthorised entry that FnSetUnAuthorize inserts when
    ''' ParentMnuId is set.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#Region "Common Methods called from everywhere"

    ''' <summary>
    ''' Loads data for the screen. Tag "N" prepares a new record, optionally preloads grid rows by
    ''' IBT number, and fills default GL head values. Tags "V", "M", "H", "G" and "U" go through
    ''' FnView. On success, record-status entity values are added for every tag except "N". The
    ''' returned array holds the status in element 0 and the screen XML in element 1.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim rarrRtnVal(2) As String
        Dim rarrGLBRSDtls(2) As String
        Dim rarrGLHOFData(2) As String
        Dim rarrVchrAprvl(2) As String
        Dim dsDemo As New DataSet
        Dim strPrdType As String

        Try
            ' Repopulates dsOM and ColnEntVar from the incoming message. The field assignments
            ' that follow all read from the refreshed ColnEntVar.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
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
            ' The connection opened here is closed in the Finally block, even when a nested call
            ' has already closed it.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo is normalised to "0". Later code compares it with "0" and uses it as
            ' the first segment of strScrMVal.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN
                ' New record: FASTxnID is reset to "0", the task name is set so the client hides
                ' key fields, and the header cashamt is copied into the control CrAmt.
                Case "N"
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("cashamt")

                    ' Default GL head lookup for the menu. Only on "-1" are its first row's values
                    ' copied into the first detail row. Either way the serialised dsOM is
                    ' returned, with status "-1" or "0".
                    rarrGLHOFData = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If rarrGLHOFData(0) = "-1" Then
                        dsDemo = objTTDepr.FnXMLToDS(rarrGLHOFData(1))
                        dsDemo.Tables(0).TableName = "ITEMDET"

                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsDemo.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsDemo.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsDemo.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsDemo.Tables("ITEMDET").Rows(0).Item("OptiontypeId")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsDemo.Tables("ITEMDET").Rows(0).Item("AcctID")

                        rarrRtnVal(0) = "-1"
                        rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        rarrRtnVal(0) = "0"
                        rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' A non-zero IBT number triggers key validation and then loads the detail rows
                    ' for that IBT and business date into TranDet_GrdXml. When validation does not
                    ' return "-1", its result replaces the default-head result and is returned
                    ' unchanged.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        rarrRtnVal = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If rarrRtnVal(0) = "-1" Then
                            Dim rstrIBTNo As String
                            Dim rstrBusnDt As String
                            rstrIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            rstrBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            rarrGLBRSDtls = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, rstrIBTNo, rstrBusnDt)

                            If rarrGLBRSDtls(0) = "-1" Then

                                dsDemo = objTTDepr.FnXMLToDS(rarrGLBRSDtls(1))
                                dsDemo.Tables(0).TableName = "ITEMDET"

                                ' FASTxnID and BusnDt are dropped from the loaded rows before they
                                ' are stored as attribute-format grid XML. The view path in
                                ' FnFetchDetls does the same.
                                dsDemo.Tables(0).Columns.Remove("FASTxnID")
                                dsDemo.Tables(0).Columns.Remove("BusnDt")

                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDemo)

                                rarrRtnVal(0) = "-1"
                                rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                rarrRtnVal(0) = "0"
                                rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        ' With no IBT number the fetch is still a success, returning the defaults
                        ' already placed in dsOM.
                        rarrRtnVal(0) = "-1"
                        rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "V", "M", "H", "G", "U"
                        rarrRtnVal = FnView(XMLStr)
                End Select

            ' The XML returned by the branch above is parsed again so dsOM matches it. For tags
            ' other than "N", FnFetchRecStat supplies SendToEdit, LstModBy and LstModDt, which are
            ' written into entity values before the final serialisation.
            If rarrRtnVal(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(rarrRtnVal(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStat As New DataSet
                    rarrVchrAprvl = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If rarrVchrAprvl(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(rarrVchrAprvl(1))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                rarrRtnVal(0) = "-1"
                rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchFrmDB = rarrRtnVal
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles the same save-type tags as FnSetToDB but without confirming. For "NC", "MC", "A",
    ''' "GC" and "R" it only returns FnFetchASLSRefNo's status in element 0 and the current FASTxnID
    ''' in element 1. Drafts and print go to the same helpers as FnSetToDB.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Dim rarrRtnVal(2) As String

        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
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
                    rarrRtnVal(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    rarrRtnVal(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    rarrRtnVal = FnSetDraft(XMLStr)
                Case "P"
                    rarrRtnVal = Fnprint(XMLStr, AllowOverride)
            End Select
            FnLSASMSG = rarrRtnVal
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Save entry point. Confirm-type tags go to FnConfirm, draft tags to FnSetDraft and "P" to
    ''' Fnprint. Any other tag returns an array whose elements are still Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Dim rarrRtnVal(2) As String

        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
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
                    rarrRtnVal = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    rarrRtnVal = FnSetDraft(XMLStr)
                Case "P"
                    rarrRtnVal = Fnprint(XMLStr, AllowOverride)
            End Select
            FnSetToDB = rarrRtnVal
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Delete entry point. Unlike the other entry points, it begins a RepeatableRead transaction
    ''' immediately. Every step inside tag "D" must return "-1" for the commit. Any other result, or
    ''' an exception, rolls everything back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim rarrRtnVal(2) As String

        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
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
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead) 'Begin Transaction
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' strScrMVal must match the key used when the record was placed in the unauthorised
            ' store, or FnDelUnAuthRecs will not find it.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' When FnMiscTxnApprvdChk returns "-1", the delete covers the unauthorised
                    ' entries, the master record and the ledger entry for the FASTxnID. Otherwise
                    ' FnMiscTxnSendToEditChk decides whether the unauthorised entries and master
                    ' may be removed, and no ledger deletion is attempted.
                    rarrRtnVal(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If rarrRtnVal(0) = "-1" Then
                        rarrRtnVal = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If rarrRtnVal(0) = "-1" Then
                            rarrRtnVal = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If rarrRtnVal(0) = "-1" Then
                                ' The empty string and "Y" are passed through unchanged to the
                                ' ledger poster's delete.
                                rarrRtnVal = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), "", "Y")
                                If rarrRtnVal(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    rarrRtnVal(1) = StrErrMsg
                                Else
                                    ' The ledger failure text becomes the message, and the status
                                    ' is forced to "0" so the check below rolls back the earlier
                                    ' deletions.
                                    StrErrMsg = rarrRtnVal(1)
                                    rarrRtnVal(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        rarrRtnVal(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If rarrRtnVal(0) = "-1" Then
                            rarrRtnVal = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If rarrRtnVal(0) = "-1" Then
                                rarrRtnVal = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If rarrRtnVal(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = rarrRtnVal(1)
                                    rarrRtnVal(0) = "0"
                                End If
                            End If
                        Else
                            ' When the send-to-edit check fails, V099 is appended. rarrRtnVal(0)
                            ' keeps the check's non-"-1" value, which leads to the rollback below.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If
                    If rarrRtnVal(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Element 1 is rebuilt from dsOM and the accumulated messages on every path. For a tag
            ' other than "D", element 0 stays Nothing.
            rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnDeleteFrmDB = rarrRtnVal
        Catch ex As Exception
            ' An exception rolls back the transaction begun above before it is rethrown. Finally
            ' still closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles a client-side UI event without opening a connection. It parses the message, stores
    ''' the operation tag, lets FnSetTaskGrp adjust entity values, and always reports "-1" with the
    ''' re-serialised message.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim rarrRtnVal(2) As String
        Dim rarrDtlInDS(2) As String
        Dim dsDemo As DataSet

        Try
            dsDemo = New DataSet
            rarrDtlInDS(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            rarrDtlInDS(0) = "-1"
            rarrDtlInDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = rarrDtlInDS
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Fills default values for a fresh screen from the entity collection: branch, business date
    ''' (used for both header BusnDt and detail ValueDt), branch currency and operating branch. The
    ''' first rows of the detail, header and control tables must already exist in the message.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim rarrTxnDt(2) As String
        Try

            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet

            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            rarrTxnDt(0) = "-1"
            rarrTxnDt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = rarrTxnDt
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for the given purpose as XML from objDALBSy.FnRtnListItem. Only strUnqID
    ''' and the purpose are passed through. No connection is opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim arrListItems As New Collection
        Dim arrListItemsdescr As New Collection
        Try
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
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
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, arrListItemsdescr, arrListItems)
            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Confirm Functionality"

    ''' <summary>
    ''' For "NC", "MC" and "GC", record validation runs first, and a "0" result is returned as is.
    ''' "A" and "R" skip validation because the status starts as "-1". Every tag except
    ''' "0"-validated ones then goes on to FnSetMiscTran.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim rarrRtnVal(2) As String
            rarrRtnVal(0) = "-1"


            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                rarrRtnVal = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If rarrRtnVal(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    rarrRtnVal = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            FnConfirm = rarrRtnVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Core of every confirm. It splits the screen into a header copy and grid rows, sets audit and
    ''' approval flags for the tag, and builds the header, detail and ledger XML. Inside one
    ''' transaction it then inserts, modifies, rejects or approves. It registers the record for
    ''' approval where required, and finally commits or rolls back. It returns "-1" or "0" with the
    ''' serialised screen.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim rstrFASRecsXML As String = ""
        Dim rstrFASDetXML As String = ""
        Dim rarrRtnVal(2) As String
        Dim rarrRtnVl(2) As String
        Dim rarrIsApprvd(2) As String
        Dim strMiscTxnHdr As String
        Dim strMiscTxnDet As String
        Dim strSrcDelXML As String
        Dim rdsTranMst As New DataSet
        Dim rdsTranDet As New DataSet
        Dim strOwnHdrGrdData As String
        Dim rstrResIdent As String  'Holds Resource Identifier

        Try

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet


            ' strKeyID is kept for the draft deletion after a successful "GC".
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            StrVchId = ""
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' rdsTranMst starts as a full copy of the screen data. After the detail, control and
            ' task tables are removed, its Tables(0) is read everywhere below as the header row.
            rdsTranMst = dsOM.Copy
            ' The grid rows come from the XML string held in TBLCONTROL. The builders below modify
            ' this DataSet in place, and it is sent back to the client afterwards.
            rdsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"))

            rdsTranMst.Tables.Remove("INT_tMiscTxnDet")
            rdsTranMst.Tables.Remove("TBLCONTROLDEF")
            rdsTranMst.Tables.Remove("TBLCONTROL")
            rdsTranMst.Tables.Remove("TBLOMTASK")

            ' New records ask the approval service whether this menu needs approval. A result of
            ' "0" marks the record approved by "Auto" and builds the FAS XML immediately. Any
            ' other result leaves it pending with SENDTOEDIT "Y" and empty FAS strings.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                'code to find whether it is approved or unapproved
                rarrIsApprvd = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If rarrIsApprvd(0) = "0" Then
                    FnAssignToDS(rdsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(rdsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(rdsTranMst, "APPROVE", "Y")
                    FnAssignToDS(rdsTranMst, "REJECT", "N")
                    FnAssignToDS(rdsTranMst, "SENDTOEDIT", "N")

                    ' FnInitDSForFAS and FnInitFASDS must run before their builders.
                    ' FnBuildFASRecs and FnBuildFASDet only append rows to DsFas and dsFasDet.
                    FnInitDSForFAS()

                    rstrFASRecsXML = FnBuildFASRecs(rdsTranMst, rdsTranDet)

                    FnInitFASDS()

                    rstrFASDetXML = FnBuildFASDet(rdsTranMst, rdsTranDet)

                Else
                    ' FnAssignToDS skips empty values, so these empty assignments only add the
                    ' columns the header builder will read.
                    FnAssignToDS(rdsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(rdsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(rdsTranMst, "APPROVE", "N")
                    FnAssignToDS(rdsTranMst, "REJECT", "N")
                    FnAssignToDS(rdsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(rdsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(rdsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                    FnAssignToDS(rdsTranMst, "LSTMODBY", strUsrID)
                    FnAssignToDS(rdsTranMst, "LSTMODDT", strLogDtTime)
                    FnAssignToDS(rdsTranMst, "APPROVE", "N")
                    FnAssignToDS(rdsTranMst, "REJECT", "N")
                    FnAssignToDS(rdsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                    FnAssignToDS(rdsTranMst, "APPROVE", "Y")
                    FnAssignToDS(rdsTranMst, "REJECT", "N")
                    FnAssignToDS(rdsTranMst, "SENDTOEDIT", "N")
                    FnAssignToDS(rdsTranMst, "LSTAPPRVDBY", strUsrID)
                    FnAssignToDS(rdsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnInitDSForFAS()

                    rstrFASRecsXML = FnBuildFASRecs(rdsTranMst, rdsTranDet)

                    FnInitFASDS()

                    rstrFASDetXML = FnBuildFASDet(rdsTranMst, rdsTranDet)
            End If

            ' All four builder DataSets are recreated here. The three builders that follow append
            ' to them, and FnBuildHdrDS adds a column that would clash on a second run without
            ' this reset.
            FnInitializesDS() 'Initialization of DS


            ' Order matters. The header builder sets strIGrp. The detail builder sets intFinVal,
            ' fills TxnID in dsMiscDet, and writes serials and TxnIDHdr back into rdsTranDet.
            ' FnBuildHdrDS then reads all of these.
            strMiscTxnHdr = FnBuildMiscTxnHdrDS(rdsTranMst, rdsTranDet)
            strMiscTxnDet = FnBuildMiscTxnDetDS(rdsTranMst, rdsTranDet)
            strOwnHdrGrdData = FnBuildHdrDS(rdsTranMst, rdsTranDet)

            ' Insert path for "NC"/"GC": the transaction starts only after all XML has been built,
            ' so the builders' sequence calls are not part of it.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead) 'Begin Transaction
                strTxnFlg = "Y"
                rarrRtnVal = objDAL.FnInsertMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If rarrRtnVal(0) = "-1" Then
                    ' After a successful insert, the key string, the screen's FASTxnID and the
                    ' message parameter switch to the new group id. Every grid row in the returned
                    ' grid XML is marked "U".
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|"
                    strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    FnAssignToDS(rdsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(rdsTranDet)
                    StrErrMsg = rarrRtnVal(1)
                    strMsgs = objXMLMsg.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs)
                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the ledger entries with no delete XML and source "MT". The FAS strings
                    ' are empty unless the record was auto-approved above.
                    rarrRtnVal = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdrGrdData, "", rstrFASRecsXML, rstrFASDetXML, "MT", strLang, StrErrMsg, AllowOverride)
                    ' For "GC" the draft is deleted once posting succeeds. A "0" from
                    ' FnDeleteDraft appends P027 and leaves the status at "0", so the transaction
                    ' rolls back.
                    If strOPRTN = "GC" And rarrRtnVal(0) = "-1" Then
                        rarrRtnVal = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If rarrRtnVal(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                        Else
                            rarrRtnVal(1) = StrErrMsg
                        End If
                    ElseIf rarrRtnVal(0) <> "-1" Then
                        StrErrMsg = rarrRtnVal(1)
                    End If
                Else
                    StrErrMsg = rarrRtnVal(1)
                End If
            ElseIf strOPRTN = "MC" Then
                Dim rstrDelXML As String
                Dim rstrDelSelectXML As String
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    rstrDelXML = ""
                    rstrDelSelectXML = ""
                Else
                    rstrDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    rstrDelSelectXML = FnBuildDelXMl(rdsTranMst, objTTDepr.FnXMLToDS(rstrDelXML))
                End If
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead) 'Begin Transaction
                strTxnFlg = "Y"

                ' The raw delete XML goes to the data layer, while the built ledger delete XML
                ' goes to the ledger poster. FAS strings are empty on this path.
                rarrRtnVal = objDAL.FnModifyMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, rstrDelXML, strMnuID, strOPRTN, strLang, Xmlstr)

                If rarrRtnVal(0) = "-1" Then
                    StrErrMsg = rarrRtnVal(1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(rdsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    rarrRtnVal = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdrGrdData, rstrDelSelectXML, rstrFASRecsXML, rstrFASDetXML, "MT", strLang, StrErrMsg, AllowOverride)

                    If rarrRtnVal(0) <> "-1" Then
                        StrErrMsg = rarrRtnVal(1)
                    End If
                Else
                    StrErrMsg = rarrRtnVal(1)
                End If
            ElseIf strOPRTN = "R" Then
                '=============================================================================
                '                Reject Process
                '=============================================================================
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead) 'Begin Transaction
                strTxnFlg = "Y"

                ' Reject first updates the unauthorised store, then the data layer. When FnReject
                ' fails, rarrRtnVal is never assigned, so the final check rolls back.
                rarrRtnVl = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If rarrRtnVl(0) = "-1" Then
                    rarrRtnVal = objDAL.FnRejectMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = rarrRtnVal(1)
                End If
            ElseIf strOPRTN = "A" Then 'Approve mode
                '=============================================================================
                '                Approve Process
                '=============================================================================
                strSrcDelXML = ""
                strMsgs = ""
                  With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead) 'Begin Transaction
                    strTxnFlg = "Y"
                    ' FnApprove returns a code. "1" continues with the data-layer approval and
                    ' ledger posting. "2" maps to P014 and counts as success. "3", "4" and "5" map
                    ' to P007, V040 and P008 and keep a non-"-1" status, so the work rolls back.
                    rarrRtnVal = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If rarrRtnVal(0) = "1" Then
                        rarrRtnVal = objDAL.FnApproveMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, strSrcDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If rarrRtnVal(0) = "-1" Then
                            StrErrMsg = rarrRtnVal(1)
                            objILP.ScrXmlCaption = XMLCaption
                            rarrRtnVal = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdrGrdData, "", rstrFASRecsXML, rstrFASDetXML, "MT", strLang, StrErrMsg, AllowOverride)
                        End If

                        If rarrRtnVal(0) = "-1" Then
                            strMsgs = ""
                            ' A third element other than "0" from the ledger poster becomes the
                            ' parameter of an extra P042 message.
                            If rarrRtnVal(2) <> "0" Then
                                strMsgs = objXMLMsg.FnAssgnMsgParam(rarrRtnVal(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' After posting, the unauthorised entry is removed. Its status becomes
                            ' the final status, with P003 on success or E002 on failure.
                            rarrRtnVal = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If rarrRtnVal(0) = "-1" Then
                                rstrResIdent = "P003"
                            Else
                                rstrResIdent = "E002"
                            End If
                        Else
                            StrErrMsg = rarrRtnVal(1)
                        End If
                    ElseIf rarrRtnVal(0) = "2" Then
                        rstrResIdent = "P014"
                        rarrRtnVal(0) = "-1"
                    ElseIf rarrRtnVal(0) = "3" Then
                        rstrResIdent = "P007"
                    ElseIf rarrRtnVal(0) = "4" Then
                        rstrResIdent = "V040"
                    ElseIf rarrRtnVal(0) = "5" Then
                        rstrResIdent = "P008"
                    End If
                End With

                ' rstrResIdent is Nothing when no branch assigned it. VB compares Nothing equal to
                ' "", so no message is appended in that case.
                If rstrResIdent <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, rstrResIdent, "PROCESS", objTTDepr.FNReadResource(rstrResIdent, strLang, "MSG"))
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                    End If
                End If
            End If

            ' After a successful "NC"/"GC"/"MC", the full screen XML goes to the unauthorised
            ' store. This happens when FnChkApprv returns "-1", or always for "MC". Otherwise the
            ' status is reset to "-1" so the commit proceeds.
            If rarrRtnVal(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                rarrRtnVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If rarrRtnVal(0) = "-1" Or strOPRTN = "MC" Then
                    rarrRtnVal = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If rarrRtnVal(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    rarrRtnVal(0) = "-1"
                End If
            End If

            ' rarrRtnVl is reused as the output array. The commit or rollback decision rests only
            ' on rarrRtnVal(0) being exactly "-1".
            If rarrRtnVal(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID) 'Commit Transaction
                rarrRtnVl(0) = "-1"
                rarrRtnVl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)   '  RollBack when the Transaction fails
                rarrRtnVl(0) = "0"
                rarrRtnVl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            FnSetMiscTran = rarrRtnVl

        Catch ex As Exception
            ' Exceptions roll back only when a transaction has been flagged as started. Builder
            ' failures before any begin skip the rollback.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)   '  RollBack when the Transaction fails
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the single MiscTxnHdr row and returns it as attribute-format XML. It also chooses the
    ''' group id: a fresh "IGRP" sequence value for the branch on "NC"/"GC", or the existing
    ''' FASTxnID for "MC", "A" and "R".
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim r As DataRow
        Dim dsTranMstGrdXml As String
        Try
            Dim dsPperties As DataSet
            Dim dsTDepDtls As DataSet
            dsPperties = New DataSet
            dsTDepDtls = New DataSet
            r = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(r)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsTDepDtls = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If
            ' Cheque, transfer and payee fields come from the live dsOM header table. Business
            ' date and reversal flag come from the trimmed copy, so both sources must agree.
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

                ' Audit and approval columns depend on the tag. "R" only sets Reject to "Y", and
                ' "MC" leaves Approve and the creation columns empty.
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
            ' The DataSet and table names are fixed before serialisation so the data layer
            ' receives a NewDataSet/MiscTxnHdr document.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            dsTranMstGrdXml = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            FnBuildMiscTxnHdrDS = dsTranMstGrdXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid row and writes new serial numbers and transaction ids
    ''' back into the grid rows. It also records the highest serial in intFinVal. Rows in dsMiscDet
    ''' keep the same index as grid rows, and FnBuildHdrDS relies on that.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim r As DataRow
        Dim dsTranDetGrdXml As String
        Dim dsPrdDets As DataSet
        Dim dsDet As DataSet
        Dim dsOprId As DataSet
        Dim strPrdId As String
        Dim strTxnType As String
        Dim strGLHeadID As String
        Try
            dsPrdDets = New DataSet
            dsOprId = New DataSet
            dsDet = New DataSet

            Dim intMaxNo As Integer
            Dim i As Integer

            'SeqNo
            intMaxNo = 0
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > intMaxNo Then
                        intMaxNo = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next
            i = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"))
                For i = 0 To dsDet.Tables(0).Rows.Count - 1
                    If CInt(dsDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > intMaxNo Then
                        intMaxNo = dsDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            intFinVal = intMaxNo

            For z As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                r = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(r)

                'PrdId
                strPrdId = dsTranDet.Tables(0).Rows(z).Item("PrdID")
                'GetGlHead
                strGLHeadID = dsTranDet.Tables(0).Rows(z).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(z).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(z).Item("OptnTypeID")
                Dim strTxnId As String
                'txnId
                If z = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(z).Item("BOID")) <> "" Then
                        strTxnId = dsTranDet.Tables(0).Rows(z).Item("BOID")
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    ElseIf dsTranDet.Tables(0).Rows(z).Item("TxnType") = "Credit" Then
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strTxnId = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strTxnId = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(z).Item("TxnType") = "Credit" Then
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strTxnId = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strTxnId = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If
                Dim strPrdType As String
                ' PrdType from the lookup's second table prefixes the sequence purpose for new
                ' transaction ids. For example, "BRS" requests the "BRSTXN" sequence for the
                ' branch.
                strPrdType = dsOprId.Tables(1).Rows(0).Item("PrdType")
                ' The business-operation lookup supplies OptnType and OptnId for the row, keyed by
                ' product, GL head, "D"/"C", operation id and option type.
                dsPrdDets = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strTxnId, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(z)
                    ' A blank serial takes the next number after intMaxNo. Because the DataSet is
                    ' passed by reference, the write-back reaches rdsTranDet in FnSetMiscTran and
                    ' the grid XML returned to the client.
                    If Trim(dsTranDet.Tables(0).Rows(z).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intMaxNo + 1
                        dsTranDet.Tables(0).Rows(z).Item("TxnInsGrpSlNo") = intMaxNo + 1
                        intMaxNo = intMaxNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(z).Item("TxnInsGrpSlNo")
                    End If
                    ' A blank TxnIDHdr gets a new sequence value. This too is written back, so a
                    ' later save of the same grid reuses the id.
                    If Trim(dsTranDet.Tables(0).Rows(z).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(z).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(z).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(z).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(z).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(z).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(z).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(z).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(z).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strTxnId
                    .Item("OptnType") = dsPrdDets.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(z).Item("OptnTypeID")
                    .Item("OptnID") = dsPrdDets.Tables(0).Rows(0).Item("OptnId")
                    ' Grid types "Debit"/"Credit" are stored as "D"/"C". The amount comes from
                    ' DrAmt for debits and from CrAmt otherwise.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(z).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(z).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(z).Item("DrAmt"), dsTranDet.Tables(0).Rows(z).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(z).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(z).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(z).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' Only "NC" forces every row to "NI". All other tags, including "GC", keep the
                    ' status the client sent for each row.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(z).Item("GrdRecStatus")
                    End If

                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            dsTranDetGrdXml = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            FnBuildMiscTxnDetDS = dsTranDetGrdXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger XML for all grid rows. Each row produces one HeaderLdgr and one DetailLdgr
    ''' record, joined by HdrUnqID and wrapped as "&lt;Ledger&gt;&lt;NewDataSet&gt;header
    ''' detail&lt;/NewDataSet&gt;&lt;/Ledger&gt;". The blocks are concatenated in grid order. TxnID
    ''' is read from dsMiscDet at the same index, so FnBuildMiscTxnDetDS must run first.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim r As DataRow
        Dim k As DataRow
        Dim rintCount As Integer = 0
        Dim strPrdId As String
        Dim dsPrdDets As DataSet
        Dim intSlNo As Integer
        Dim strTxnType As String
        Dim strGLHeadID As String
        Dim stroprId As String
        Dim strPrdType As String
        Try
            rintCount = 0
            Dim dsOprCrdt As DataSet
            Dim dsOprnCrdt As DataSet
            Dim dsOprnDbt As New DataSet
            Dim dsOprDbt As New DataSet

            dsOprCrdt = New DataSet
            dsOprnCrdt = New DataSet
            dsPrdDets = New DataSet

            intSlNo = intFinVal
            ' Adding BRDID throws if the column already exists, so dsOwnDet must come fresh from
            ' FnInitOwnDetlDS before each call. FnBuildDelXMl, which runs afterwards on the same
            ' table, also serialises this column.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))

            For intHIGSlNo As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1
                r = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(r)
                ' Four lookups per row: the product's credit and debit operation ids, and the
                ' plain credit and debit operation ids used for contra entries. PrdType is taken
                ' from the credit lookup.
                dsOprCrdt = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intHIGSlNo).Item("PrdID"))
                dsOprDbt = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intHIGSlNo).Item("PrdID"))
                dsOprnCrdt = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprnDbt = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsOprCrdt.Tables(1).Rows(0).Item("PrdType")
                ' rintCount stays 0. The previous row is removed at the end of each pass, so row 0
                ' is always the row being built.
                With dsOwnHdr.Tables(0).Rows(rintCount)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intHIGSlNo).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TTNDAcctlsas")
                    If dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprCrdt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprDbt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                    ' For "MC", rows the client marked "MI" or "NI" become inserts "I" and the
                    ' rest become updates "U". In both cases CrtdDt and CrtdBy end up holding the
                    ' modifier and modification time.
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
                        If dsTranDet.Tables(0).Rows(intHIGSlNo).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intHIGSlNo).Item("GrdRecStatus") = "NI" Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnCyID")
                    ' HdrUnqID is the 1-based grid position. The matching DetailLdgr row gets the
                    ' same value, which pairs them.
                    .Item("HdrUnqID") = intHIGSlNo + 1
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
                ' GetTagValue keeps only what is inside NewDataSet, so the header row and the
                ' detail row appended next share one NewDataSet wrapper inside each Ledger block.
                FnBuildHdrDS = FnBuildHdrDS & "<Ledger><NewDataSet>" & objXMLMsg.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                k = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(k)
                strPrdId = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("OptnTypeID")
                stroprId = dsOwnHdr.Tables(0).Rows(rintCount).Item("OprID")
                ' The operation id just chosen for the header row is used to fetch option details.
                ' Table 0 gives OptnType and OptnName, and table 1 gives the settlement id and
                ' name.
                dsPrdDets = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), stroprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(rintCount)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsPrdDets.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("OptnTypeID")
                    .Item("OptnName") = dsPrdDets.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID here carries the GL head id from the grid. FnBuildDelXMl uses the
                    ' looked-up OptnId instead.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("GLHeadID")
                    .Item("SetlmntID") = dsPrdDets.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsPrdDets.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intHIGSlNo).Item("DrAmt"), dsTranDet.Tables(0).Rows(intHIGSlNo).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intHIGSlNo).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intHIGSlNo).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intHIGSlNo).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' For ledger type "BRS", only new rows ("MI"/"NI") draw a BRDID from the "BRS"
                    ' sequence. Other rows leave BRDID empty.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intHIGSlNo).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intHIGSlNo).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' When the first grid row carries a BOID, every later row uses that BOID as
                    ' its contra operation. The first row, and every row when there is no BOID,
                    ' gets the opposite direction's operation id: MISCTRANDR for credits and
                    ' MISCTRANCR for debits.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intHIGSlNo <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprnDbt.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprnCrdt.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnDbt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnCrdt.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("Narration")
                    .Item("HdrUnqID") = intHIGSlNo + 1
                    ' Only a serial equal to a single space takes the next number from intSlNo.
                    ' Blank serials were already filled by FnBuildMiscTxnDetDS, so normally the
                    ' grid value is copied.
                    If dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intSlNo + 1
                        intSlNo = intSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                FnBuildHdrDS = FnBuildHdrDS & objXMLMsg.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                FnBuildHdrDS = FnBuildHdrDS & "</NewDataSet></Ledger>"

                ' Removing the rows after serialising keeps the next block free of earlier rows.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next
            Return FnBuildHdrDS
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds ledger blocks for rows deleted in a modification, in the same header-plus-detail
    ''' shape as FnBuildHdrDS. Both records are marked "WH", and HdrUnqID and ValueDt are left
    ''' empty. TxnID comes from the row's TxnIDHdr, and FASTxnID comes from the header copy.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim r As DataRow
        Dim k As DataRow
        Dim rintCount As Integer = 0
        Dim dsDetSeqID As DataSet
        Dim dsOprnCrdt As New DataSet
        Dim dsOprnDbt As New DataSet
        Dim strPrdId As String
        Dim dsPrdDets As DataSet
        Dim strTxnType As String
        Dim strGLHeadID As String
        Dim stroprId As String
        Dim strPRdType As String
        Try
            rintCount = 0
            Dim dsOprCrdt As DataSet
            Dim dsOprDbt As New DataSet

            dsOprCrdt = New DataSet
            dsPrdDets = New DataSet

            dsDetSeqID = New DataSet


            For intHIGSlNo As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                'code for getting Oprnid No
                r = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(r)
                dsOprCrdt = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intHIGSlNo).Item("PrdID"))
                dsOprDbt = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intHIGSlNo).Item("PrdID"))
                dsOprnCrdt = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprnDbt = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPRdType = dsOprCrdt.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(rintCount)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprCrdt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprDbt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPRdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                FnBuildDelXMl = FnBuildDelXMl & "<Ledger><NewDataSet>" & objXMLMsg.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                k = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(k)
                strPrdId = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("OptnTypeID")
                stroprId = dsOwnHdr.Tables(0).Rows(rintCount).Item("OprID")
                dsPrdDets = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), stroprId, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(rintCount)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsPrdDets.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("OptnTypeID")
                    .Item("OptnName") = dsPrdDets.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsPrdDets.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsPrdDets.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsPrdDets.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intHIGSlNo).Item("DrAmt"), dsTranDet.Tables(0).Rows(intHIGSlNo).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    ' Contra operation ids follow the same rule as in FnBuildHdrDS, keyed on
                    ' whether the first deleted row carries a BOID.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If intHIGSlNo <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprnDbt.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprnCrdt.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnDbt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnCrdt.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intHIGSlNo).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPRdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                FnBuildDelXMl = FnBuildDelXMl & objXMLMsg.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                FnBuildDelXMl = FnBuildDelXMl & "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return FnBuildDelXMl
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet with the same schema as the input, holding only the rows of its first
    ''' table whose TxnType equals the given text. For example, "Debit" keeps only the debit rows.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dsSeparated As New DataSet
        Dim dsDetail As New DataSet
        Dim dstblDetail As New DataTable
        Dim rowDetail As DataRow = dstblDetail.NewRow()

        dsDetail = dsTranDet.Copy()

        'Gets the Schema of table1
        Dim objStringReader As Object
        Dim strSchema As String = dsDetail.GetXmlSchema().ToString()
        objStringReader = New StringReader(strSchema)

        ' Reading the copied schema gives an empty table with identical columns, and LoadDataRow
        ' can then fill it from each matching row's ItemArray.
        dsSeparated.ReadXmlSchema(objStringReader)
        If dsDetail.Tables(0).DefaultView.Count <> 0 Then
            dstblDetail = dsDetail.Tables(0).Copy
        End If

        Dim rowsDetails As Object()
        rowsDetails = dsDetail.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        For intCount As Integer = 0 To rowsDetails.Length - 1

            Dim row As Object()
            row = rowsDetails(intCount).ItemArray
            dsSeparated.Tables(0).LoadDataRow(row, False)
        Next
        Return dsSeparated

    End Function

    ''' <summary>
    ''' Recreates the header, detail and ledger scratch DataSets that the confirm builders append
    ''' to. It must run before FnBuildMiscTxnHdrDS on every confirm.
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
    ''' Defines the HeaderLdgr columns filled by FnBuildHdrDS and FnBuildDelXMl. Every column is a
    ''' string, so the ledger XML carries text values only.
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
                .Add("TTNDAcctlsas", Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Defines the DetailLdgr columns. TokenNo is the only integer column, and the builders always
    ''' set it to 0.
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
    ''' Defines the single-row MiscTxnHdr table that FnBuildMiscTxnHdrDS fills for the data layer.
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
    ''' Defines the MiscTxnDet table that receives one row per grid row in FnBuildMiscTxnDetDS.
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
    ''' Defines the one-row FASDet table filled by FnBuildFASDet.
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
    ''' Returns one FASDet row as attribute-format XML. FASTxnID is read from the header copy before
    ''' FnBuildMiscTxnHdrDS assigns strIGrp, so on "NC"/"GC" it carries the value the client sent.
    ''' CrtdDt uses the log date rather than the date-time.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim r As DataRow

            r = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(r)

            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            Return objTTDepr.FnXMLInAttrFrmt(dsFasDet)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "View Functionality"

    ''' <summary>
    ''' Routes view tags. "V" and "M" pass key validation before FnFetchDetls loads the record,
    ''' while "G", "U" and "H" load stored screens through FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()

        Dim rarrRtnVal(2) As String 'Holds Function Return Value
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet

            Select Case strOPRTN
                Case "V", "M"
                    rarrRtnVal = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If rarrRtnVal(0) = "-1" Then
                        rarrRtnVal = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    rarrRtnVal = FnFetchHDU(XMLStr)
            End Select
            FnView = rarrRtnVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Produces the voucher-list report for the current FASTxnID. It runs business-rule validation
    ''' unless overridden, fills report parameters in their configured order, and returns the report
    ''' URL in TBLCONTROLDEF with a P010 message. strUnqID is not recomputed here, so it relies on
    ''' the calling entry point having set it.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim dsDtls As DataSet
        Dim dsMstrData As DataSet
        Dim dsVchrOrd As DataSet
        Dim strReceiptNum As String
        Dim strURL As String = ""
        Dim arrRtnVal(2) As String
        Dim strValue As String
        Dim arrParamNms() As String
        Dim arrParamFldNm() As String
        Dim arrParamTblNm() As String
        Dim strParamSec As String

        Try
            dsDtls = New DataSet
            dsMstrData = New DataSet
            dsVchrOrd = New DataSet

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strPrnBrId As String
            strPrnBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strRptName As String
            strRptName = "VchrLst"

            strXML = objTTDepr.FnDSToXML(dsOM)
            Dim dsPrvData As New DataSet

            ' The second column of TBLCONTROL holds XML that becomes the parameter source table.
            ' It must contain at least two rows, because both rows 0 and 1 receive identical
            ' voucher filter values.
            dsPrvData = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1))
            dsPrvData.Tables(0).TableName = "TBLCONTROL"

            dsPrvData.Tables(0).Columns.Add("VchrDt")
            dsPrvData.Tables(0).Columns.Add("VchrType")

            dsPrvData.Tables(0).Columns.Add("FromDate")
            dsPrvData.Tables(0).Columns.Add("OptionType")
            dsPrvData.Tables(0).Columns.Add("ToDate")
            dsPrvData.Tables(0).Columns.Add("FromNo")
            dsPrvData.Tables(0).Columns.Add("ToNo")

            dsPrvData.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsPrvData.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsPrvData.Tables(0).Rows(0).Item("FromDate") = ""
            dsPrvData.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsPrvData.Tables(0).Rows(0).Item("ToDate") = ""
            dsPrvData.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsPrvData.Tables(0).Rows(0).Item("ToNo") = ""
            dsPrvData.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsPrvData.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsPrvData.Tables(0).Rows(1).Item("FromDate") = ""
            dsPrvData.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsPrvData.Tables(0).Rows(1).Item("ToDate") = ""
            dsPrvData.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsPrvData.Tables(0).Rows(1).Item("ToNo") = ""


            'Overriding code starts here
            If AllowOverride <> True Then
                ' Business-rule validation is skipped when AllowOverride is True. A failing result
                ' with element 0 equal to 0 is returned to the caller unchanged.
                arrRtnVal = objbr.FnBrValidation(strMnuID, strXML, strOPRTN, strUnqID, strLang)
            Else
                arrRtnVal(0) = "-1"
            End If

            If arrRtnVal(0) = 0 Then
                Return arrRtnVal
            Else
                arrRtnVal(0) = "-1"
                arrRtnVal = objReports.FnGetParamByOrder(strUnqID, strRptName)

                If arrRtnVal(0) = "-1" Then
                    dsDtls = objTTDepr.FnXMLToDS(arrRtnVal(1))

                    ReDim arrParamNms(dsDtls.Tables(0).Rows.Count - 1)
                    ReDim arrParamFldNm(dsDtls.Tables(0).Rows.Count - 1)
                    ReDim arrParamTblNm(dsDtls.Tables(0).Rows.Count - 1)
                    For intParam As Integer = 0 To dsDtls.Tables(0).Rows.Count - 1
                        arrParamNms(intParam) = dsDtls.Tables(0).Rows(intParam).Item("ParameterName")
                        arrParamTblNm(intParam) = dsDtls.Tables(0).Rows(intParam).Item("ParamTblName")
                        arrParamFldNm(intParam) = dsDtls.Tables(0).Rows(intParam).Item("ParameterField")
                        strParamSec = dsDtls.Tables(0).Rows(intParam).Item("ParamSection")

                        ' Parameter sections choose the value source. "D" reads a field from the
                        ' prepared table, "H" reads an entity value, "X" uses strValue, and "V"
                        ' uses the configured ParamValue. For example, name "FromNo" with section
                        ' "D" and field "FromNo" becomes "FromNo=57" when FASTxnID is "57".
                        If strParamSec = "D" Then
                            arrParamNms(intParam) = arrParamNms(intParam) & "=" & FnGetFldValues(dsPrvData, arrParamTblNm(intParam), arrParamFldNm(intParam))
                        ElseIf strParamSec = "H" Then
                            arrParamNms(intParam) = arrParamNms(intParam) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, arrParamFldNm(intParam))
                        ElseIf strParamSec = "X" Then
                            arrParamNms(intParam) = arrParamNms(intParam) & "=" & strValue
                        ElseIf strParamSec = "V" Then
                            arrParamNms(intParam) = arrParamNms(intParam) + "=" + dsDtls.Tables(0).Rows(intParam).Item("ParamValue")
                        End If
                    Next

                    ' The connection is closed before the report is rendered. The Finally block
                    ' and the calling entry point close the same key again afterwards.
                    objTxn.FuncCloseConnection(strUnqID)
                    strURL = objViewReport.ViewReport(strUnqID, strRptName, strUsrID, arrParamNms, Nothing, Nothing)
                    arrRtnVal(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL
                    strReceiptNum = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strReceiptNum)
                    arrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    arrRtnVal(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    arrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return arrRtnVal
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Returns the row-0 value of a field from the first table with the given name. A blank value
    ''' becomes the text "Null", and when no table matches, the result is Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim FldValue As String
        Dim FldData
        Dim i As Integer
        Try
            For i = 0 To Ds.Tables.Count - 1
                If (Ds.Tables(i).TableName = TableName) Then

                    FldData = Ds.Tables(i).Rows(0).Item(FieldName)
                    If (Len(Trim(FldData)) = 0) Then
                        FldData = "Null"
                    End If
                    FldValue = FldData
                    Exit For
                End If
            Next


            Return FldValue
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads an existing record for "V" or "M". "V" reads the transaction rows into the grid and
    ''' adds record-status entity values. "M" reloads the full screen from the unauthorised store,
    ''' both when the fetch succeeds and when it returns "0". The final status maps to "-1" or "0"
    ''' with a matching message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()

        Dim rarrRtnVal() As String 'Holds Return value
        Dim dsRes As DataSet
        Dim strIBTNo As String
        Dim arrChkDS() As String
        Dim strVchNo As String

        Try
            rarrRtnVal = New String(2) {}
            arrChkDS = New String(2) {}
            dsRes = New DataSet

            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
                strTxnFlg = "Y"

                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                Dim strTxnId As String = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")

                Dim strBusnDt As String = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                ' The select receives the header FASTxnID and business date. The trailing "0" is
                ' passed through unchanged.
                rarrRtnVal = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strTxnId, strVchNo, strBusnDt, "0")
                If rarrRtnVal(0) = "-1" Then
                    If strOPRTN = "V" Then
                        dsRes = objTTDepr.FnXMLToDS(rarrRtnVal(1))
                        dsRes.Tables(0).TableName = "ITEMDET"
                        dsRes.Tables(0).Columns.Remove("FASTxnID")
                        dsRes.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt((dsRes))
                        strScrMVal = strIBTNo & "|" & strTxnId & "|" & strBusnDt
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And rarrRtnVal(0) = "-1" Then
                        strScrMVal = strIBTNo & "|" & strTxnId & "|" & strBusnDt
                        rarrRtnVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If rarrRtnVal(0) = "-1" Then
                            rarrRtnVal = FnChkRtnDS(objTTDepr.FnXMLToDS(rarrRtnVal(1)), XMLstr)
                        End If
                    Else
                        rarrRtnVal(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                        rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        rarrRtnVal(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And rarrRtnVal(0) = "0" Then
                    strScrMVal = strIBTNo & "|" & strTxnId & "|" & strBusnDt
                    rarrRtnVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If rarrRtnVal(0) = "-1" Then
                        rarrRtnVal = FnChkRtnDS(objTTDepr.FnXMLToDS(rarrRtnVal(1)), XMLstr)
                    End If
                End If

                ' "-1" passes the XML through. Code "6" appends P009. A third element of "0"
                ' returns element 1 as produced. Any other failure appends P019 for "V" or V017
                ' otherwise.
                If rarrRtnVal(0) = "-1" Then
                    arrChkDS(0) = "-1"
                    arrChkDS(1) = rarrRtnVal(1)
                ElseIf rarrRtnVal(0) = "6" Then
                    arrChkDS(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                    arrChkDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf rarrRtnVal(2) = "0" Then
                    arrChkDS(0) = "0"
                    arrChkDS(1) = rarrRtnVal(1)
                Else
                    arrChkDS(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                    End If
                    arrChkDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

            End With
            Return arrChkDS

        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Loads a stored screen by HDU_PK_ID. "G" reads a draft and "U" reads an unauthorised entry,
    ''' and both are rebuilt through FnChkRtnDS. "H" and an empty key produce no data and fall
    ''' through to the error message for the tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim dtTbl As DataTable
            Dim dtTblCntrl As DataTable
            Dim dtTblCntrlDef As DataTable
            Dim dtIbtTrn As DataTable
            Dim dsRes As DataSet
            Dim dsSerialUnique As DataSet
            Dim arrChkDS(2) As String
            Dim rarrRtnVal1() As String

            rarrRtnVal1 = New String(2) {}
            dsRes = New DataSet
            dsSerialUnique = New DataSet

            dtTbl = New DataTable(strTNameHdr)
            dtTblCntrl = New DataTable("TBLCONTROL")
            dtTblCntrlDef = New DataTable("TBLCONTROLDEF")
            dtIbtTrn = New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"

            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    arrChkDS = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If arrChkDS(0) = "-1" Then
                        arrChkDS = FnChkRtnDS(objTTDepr.FnXMLToDS(arrChkDS(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    arrChkDS = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If arrChkDS(0) = "-1" Then
                        arrChkDS = FnChkRtnDS(objTTDepr.FnXMLToDS(arrChkDS(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If
            Else
                arrChkDS(0) = "0"
                arrChkDS(1) = XMLstr
            End If

            If arrChkDS(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If
                arrChkDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrChkDS
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Common Sub-Routines"

    ''' <summary>
    ''' Registers the current screen XML in the unauthorised store. For "MC" it updates an existing
    ''' entry, or inserts when none exists. Other tags insert. When ParentMnuId is set and the
    ''' parent entry is missing, the parent entry is inserted first with ParentXML. Any failed
    ''' insert is normalised to status "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim rarrRtnVal1(2) As String
            Dim rarrRtnVal(2) As String  'Holds the Return Values
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    ' The lookup uses the strScrMVal field, not a parameter, so it must already
                    ' hold the key of the record being saved.
                    rarrRtnVal = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If rarrRtnVal(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            rarrRtnVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If rarrRtnVal(0) = "0" Then
                                rarrRtnVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If rarrRtnVal(0) = "-1" Then
                                    rarrRtnVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If rarrRtnVal(0) <> "-1" Then rarrRtnVal(0) = "0"
                                Else
                                    rarrRtnVal(0) = "0"
                                End If
                            Else
                                rarrRtnVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If rarrRtnVal(0) <> "-1" Then rarrRtnVal(0) = "0"
                            End If
                        Else
                            rarrRtnVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If rarrRtnVal(0) <> "-1" Then rarrRtnVal(0) = "0"
                        End If
                    Else
                        rarrRtnVal = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        rarrRtnVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If rarrRtnVal(0) = "0" Then
                            rarrRtnVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If rarrRtnVal(0) = "-1" Then
                                rarrRtnVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If rarrRtnVal(0) <> "-1" Then rarrRtnVal(0) = "0"
                            Else
                                rarrRtnVal(0) = "0"
                            End If
                        Else
                            rarrRtnVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If rarrRtnVal(0) <> "-1" Then rarrRtnVal(0) = "0"
                        End If
                    Else
                        rarrRtnVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If rarrRtnVal(0) <> "-1" Then rarrRtnVal(0) = "0"
                    End If
                End If
            End With
            FnSetUnAuthorize = rarrRtnVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the full screen as a draft in its own transaction. With no HDU_PK_ID it inserts a new
    ''' draft under strScrMVal, and otherwise it updates that draft. It appends P005 or P026 and
    ''' closes the connection itself before returning.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim rstrKeyID As String
            Dim rarrRtnVal(2) As String
            Dim strDraftString As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
            strDraftString = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            rstrKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If rstrKeyID = "" Then
                    rarrRtnVal = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDraftString, strUsrID, strLogDtTime)
                Else
                    rarrRtnVal = .FnUpdateDraft(strUnqID, rstrKeyID, strDispFld, strDraftString, strUsrID, strLogDtTime)
                End If
            End With
            If rarrRtnVal(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            objTxn.FuncCloseConnection(strUnqID)
            Return rarrRtnVal
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)   '  RollBack when the Transaction fails
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds dsOM from a stored screen. The first cell of DS holds the complete screen XML,
    ''' which replaces dsOM, and the current HDU_PK_ID is written back so later saves still address
    ''' the same stored record. When DS has no tables or rows, every element of the result stays
    ''' Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsTxnDtls As New DataSet
            Dim rstrKeyID As String
            Dim rarrRtnVal(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) 'Convert XML to DataSet
            rstrKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim rstrXML As String = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(rstrXML)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = rstrKeyID
                            rarrRtnVal(0) = "-1"
                            ' For "M", "U" and "H", record-status entity values are loaded. "U"
                            ' first rebuilds strScrMVal from the loaded data, because it was
                            ' reached by key rather than by screen values.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            rarrRtnVal(0) = "0"
                            rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        rarrRtnVal(0) = "0"
                        rarrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return rarrRtnVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Defines the TransactionDetails table that FnBuildFASRecs fills with one row per grid line.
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
    ''' Returns one TransactionDetails row per grid row as attribute-format XML. Each row carries
    ''' voucher type "BPVSO", the branch currency from the entity values rather than the row's
    ''' currency, the business date as availability date, and both debit and credit amounts as
    ''' entered.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try

            Dim xmlFAS As String
            Dim k As DataRow

            For intRowIndex As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                k = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(k)

                With DsFas.Tables(0).Rows(intRowIndex)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BPVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intRowIndex).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intRowIndex).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intRowIndex).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intRowIndex).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intRowIndex).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intRowIndex).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intRowIndex).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intRowIndex).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intRowIndex).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next
            xmlFAS = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return xmlFAS

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the next sequence value for a purpose and branch without confirming it. When the
    ''' sequence result has no rows, the result is Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsGenID As New DataSet
            Dim dsGenIDXML As New DataSet
            Dim strID As String

            With objSeqGen
                dsGenID = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))
                If dsGenID.Tables.Count > 0 Then
                    If dsGenID.Tables(0).Rows.Count > 0 Then
                        strID = dsGenID.Tables(0).Rows(0).Item("Value")
                        Return strID
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Confirms a sequence value. When the service reports Changed other than "0", its returned
    ''' value replaces the one passed in.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsGenID As New DataSet
            Dim dsGenIDXML As New DataSet
            Dim strID As String
            With objSeqGen
                dsGenIDXML = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                If dsGenIDXML.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strID = dsGenIDXML.Tables(0).Rows(0).Item("Value")
                Else
                    strID = strCurVal
                End If
                Return strID
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reserves the next number for a purpose and branch by getting the next value and then setting
    ''' it. For example, a next value of "105" with Changed "0" returns "105", while Changed "1"
    ''' returns the value the set call reports.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsGetnextval As New DataSet
            Dim dsSetnextval As New DataSet
            Dim strVar As String

            With objSeqGen
                dsGetnextval = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsGetnextval.Tables.Count > 0 Then
                    If dsGetnextval.Tables(0).Rows.Count > 0 Then
                        strVar = dsGetnextval.Tables(0).Rows(0).Item("Value")
                        dsSetnextval = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strVar, strPurpose, "", strBrID))
                        If dsSetnextval.Tables(0).Rows(0).Item("Changed") = "1" Then
                            Return dsSetnextval.Tables(0).Rows(0).Item("Value")
                        Else
                            Return strVar
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Ensures a string column exists in the first table and writes the value into every row. An
    ''' empty value leaves existing cells untouched, so the call then only adds the column.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim intCount As Integer
            If DSet.Tables(0).Columns.Contains(ItmName) = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For intCount = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intCount).Item(ItmName) = ItmVal
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail document with menu, branch, group id, business date and
    ''' creator. The cheque and transfer columns are added but left unset.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim st1 As String
            Dim arrRes(2) As String
            Dim dr As DataRow
            Dim dt As DataColumnCollection

            dsApproval = New DataSet()
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dt = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With

            With dt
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

            dr = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dr)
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

            st1 = objTTDepr.FnDSToXML(dsApproval)

            Return st1
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' For "N" or "NC", sets evTASKNAME in the entity collection and returns dsOM unchanged.
    ''' rstrTaskPrefix holds Nothing here, which VB concatenates as an empty string, so the value
    ''' written is "HideKeyFlds".
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim rstrTaskPrefix As String
        Try
            Dim rstrTAbDet As String = "INT_tMiscTxnDet"

            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", rstrTaskPrefix & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function
#End Region

End Class
