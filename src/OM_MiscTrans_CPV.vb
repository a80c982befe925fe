' Serves one transaction-entry screen whose state travels as XML. Each public entry point parses
' the request into dsOM and ColnEntVar, copies session values into fields, opens a connection
' keyed by strUnqID and dispatches on the operation tag. A save runs FnSetToDB, FnConfirm and
' FnSetMiscTran, whose FnBuild helpers turn the grid into header, detail and ledger XML; objDAL
' and objILP write that XML in one transaction, and the screen may then go to the unauthorised
' store. FnView, FnFetchHDU, FnSetDraft, FnDeleteFrmDB and Fnprint cover viewing, stored screens,
' drafts, deletion and printing. Private helpers read fields that the entry points set, so
' overlapping calls on one instance would clash.
Imports DL = TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW
Imports WELNONO
Imports WELNONO.FAS
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.BRValidation
Imports System.Data.OleDb


Public Class OM_MiscTrans_CPV
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' The business-layer object validates key fields and records. The fetch, reference, save and
    ''' delete entry points copy this class's caption and schema onto it before any validation runs.
    ''' </summary>
    Dim objBL As New BL.BL_MiscTrans_CPV
    Dim objDAL As New DAL.DAL_MiscTrans_CPV
    ''' <summary>
    ''' Posts and removes ledger entries. FnSetMiscTran hands it the ledger XML from FnBuildHdrDS
    ''' and the FAS XML from FnBuildFASRecs and FnBuildFASDet, and FnDeleteFrmDB asks it to remove a
    ''' group's entries.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Connection and transaction manager. Every call on it passes strUnqID as the key, so the
    ''' create, begin, commit, rollback and close calls made by different methods during one request
    ''' all act on the same connection.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Sequence generator behind FnGenID, FnSetID and FnSetAutoNum. Group IDs, transaction IDs and
    ''' BRDID values are drawn from it per purpose and branch.
    ''' </summary>
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Unauthorised-store access: fetch, insert, update, delete, approve, reject and approval
    ''' checks. Records are found by menu ID plus strScrMVal.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized
    ''' <summary>
    ''' Converts between DataSets and XML through FnXMLToDS, FnDSToXML and FnXMLInAttrFrmt. It also
    ''' reads localised message text by code through FNReadResource, using strLang.
    ''' </summary>
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft
    ''' <summary>
    ''' Business-rule validation, which Fnprint runs before building a report unless AllowOverride
    ''' is set.
    ''' </summary>
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report


    ''' <summary>
    ''' Screen dataset parsed from the latest XML. Most methods re-parse into it at their start, so
    ''' it reflects whichever XML was parsed last. FnChkRtnDS replaces it outright with a stored
    ''' copy of the screen.
    ''' </summary>
    Dim dsOM As System.Data.DataSet
    ''' <summary>
    ''' Entity variables, such as evUsrId or evOprtnTag, filled by FuncGetXMLString and written back
    ''' by FuncSetXMLString. Changes made through FnChngEntColValues therefore travel back to the
    ''' screen in the response XML.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Message language for FNReadResource. It starts as "en-US", and Fnprint replaces it with
    ''' evUsrBrwLang; later calls on the same instance then use that value.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a transaction has begun. The Catch blocks of FnSetMiscTran and FnSetDraft
    ''' roll back only when it holds "Y".
    ''' </summary>
    Dim strTxnFlg As String

    ''' <summary>
    ''' Draft key read from TBLCONTROLDEF.HDU_PK_ID. FnFetchHDU uses it to load drafts and
    ''' unauthorised entries, and FnSetMiscTran uses it to delete the draft after a draft confirm
    ''' ("GC") has posted.
    ''' </summary>
    Dim strKeyID As String
    Dim strConn As String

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
    ''' Connection key made of user ID, menu ID and log date-time joined together; for example "U1",
    ''' "M5" and "T9" give "U1M5T9". Data-access calls pass it so they share the connection the
    ''' entry point opened.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Header table name inside dsOM. The fetch, save, delete and reference entry points set it to
    ''' "INT_tMiscTxnHdr", and the private helpers index dsOM with it.
    ''' </summary>
    Private strTNameHdr As String
    Private strTNameDet As String

    Private strBrId As String
    Private strOprBrID As String
    Private strDispFld As String
    Private strCyId As String
    Dim DsFas As New System.Data.DataSet
    Dim strXML As String
    Private XMLCaption As String
    Dim xmlDoc As New System.Xml.XmlDocument
    ''' <summary>
    ''' strIGrp holds the group ID of the record being saved. FnBuildMiscTxnHdrDS sets it, from a
    ''' new IGRP sequence value for new records or from FASTxnID otherwise. FnBuildHdrDS,
    ''' FnBuildDelXMl, FnRtnXMLForApprvl and FnSetMiscTran read it afterwards.
    ''' </summary>
    Dim strTxnId, StrVchId, strIGrp, strBusnsDt As String
    ''' <summary>
    ''' Working datasets for one save. FnInitializesDS recreates the header, detail and ledger sets,
    ''' and FnInitFASDS recreates dsFasDet. The builders address rows by index from zero, so each
    ''' set must be freshly created before its builder runs.
    ''' </summary>
    Dim dsOwnHdr, dsOwnDet, dsMiscHdr, dsMiscDet, dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' The highest TxnInsGrpSlNo across grid rows and deleted rows before any new serials are
    ''' handed out. FnBuildMiscTxnDetDS sets it, and FnBuildHdrDS uses it as the base for further
    ''' serials.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Unauthorised and draft key in the form IBTNo|FASTxnID|BusnDt. For example, IBTNo "0" and
    ''' FASTxnID "45" give "0|45|" followed by the business date. Approve, reject, delete, draft and
    ''' unauthorised writes all find the record by it.
    ''' </summary>
    Dim strScrMVal As String = ""

    ''' <summary>
    ''' XML schema passed to every FuncGetXMLString parse in this class and copied onto objBL by the
    ''' entry points.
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
    ''' Caption handed to objBL by the entry points and to objILP before each ledger insert.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property

#Region " ParentMenu Declaration "
    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            Me._ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize first makes sure an unauthorised entry exists under this
    ''' parent menu, creating it if missing, before writing the screen's own entry.
    ''' </summary>
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            Me._ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Screen XML stored in the parent menu's unauthorised entry when FnSetUnAuthorize has to
    ''' create that entry.
    ''' </summary>
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            Me._ParentXML = value
        End Set
    End Property

#End Region

#Region "Item interface"
    ''' <summary>
    ''' Loads the screen for display. For a new entry ("N") it seeds detail row 0 from the default
    ''' GL head and, when an IBTNo is given, fills the grid from FnIBTMiscTran_Sel. View, modify,
    ''' draft and unauthorised tags go through FnView instead. After a successful load of an
    ''' existing record it adds the edit status, last modifier and modified date as entity
    ''' variables. (0) is "-1" on success and (1) holds the response XML.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim arrStrOP(2) As String
            Dim strIBTNo, strBusnDt As String
            Dim StrArrTmp(2) As String
            Dim StrArrRecSts(2) As String
            Dim dsTmp As New DataSet
            Dim dsFlxGridDet As New DataSet
            ' Parse first: every value read below comes from dsOM or ColnEntVar as filled by this
            ' call.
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
            ' The connection opened here is closed in the Finally block whatever the outcome, and
            ' the helpers called below reuse it through strUnqID.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo is stored as "0", so the checks below, and keys built later from it,
            ' compare against "0" rather than an empty string.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "N"
                    ' A new record has no group ID yet. FASTxnID "0" stands for it until
                    ' FnBuildMiscTxnHdrDS assigns a real one during the save.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"

                    ' evTASKNAME "HideKeyFlds" goes back to the screen through the entity
                    ' variables. FnSetTaskGrp sets the same value for "N" and "NC".
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    dsOM.Tables("TBLCONTROL").Rows(0)("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")

                    ' FnGetGLHead_BVP returns (0) "-1" together with an XML row of defaults, and
                    ' that row's type, product, GL head, account and option type go into detail
                    ' row 0. Any other code leaves the row as sent and yields "0", though the
                    ' IBTNo branch below can still replace this result.
                    StrArrTmp = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If StrArrTmp(0) = "-1" Then
                        dsTmp = objTTDepr.FnXMLToDS(StrArrTmp(1), "")
                        dsTmp.Tables(0).TableName = "ITEMDET"

                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = dsTmp.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = dsTmp.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = dsTmp.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = dsTmp.Tables("ITEMDET").Rows(0)("AcctID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = dsTmp.Tables("ITEMDET").Rows(0)("OptiontypeId")

                        arrStrOP(0) = "-1"
                        arrStrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        arrStrOP(0) = "0"
                        arrStrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' A non-zero IBTNo replaces the result above. Key validation runs first, and
                    ' only on success is the grid XML TranDet_GrdXml filled from
                    ' FnIBTMiscTran_Sel. FASTxnID and BusnDt are removed because they are header
                    ' columns, not grid columns. A failed validation is returned with its own
                    ' array unchanged.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        arrStrOP = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If arrStrOP(0) = "-1" Then
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            StrArrRecSts = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)

                            If StrArrRecSts(0) = "-1" Then
                                dsTmp = objTTDepr.FnXMLToDS(StrArrRecSts(1), "")
                                dsTmp.Tables(0).TableName = "ITEMDET"
                                dsTmp.Tables(0).Columns.Remove("FASTxnID")
                                dsTmp.Tables(0).Columns.Remove("BusnDt")

                                dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTmp)
                                arrStrOP(0) = "-1"
                                arrStrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                arrStrOP(0) = "0"
                                arrStrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        arrStrOP(0) = "-1"
                        arrStrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' Existing-record tags all route through FnView. That path validates and reads
                ' from the live tables, drafts or the unauthorised store, depending on the tag.
                Case "V", "M", "H", "G", "U"
                    arrStrOP = FnView(XMLStr)
            End Select


            'Flex details fill
            If arrStrOP(0) = "-1" Then
                ' The result XML is parsed back into dsOM, so FASTxnID matches the loaded record
                ' before the status lookup. The response is then rebuilt, so that the new entity
                ' variables are included.
                objXMLMsg.FuncGetXMLString(arrStrOP(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsTmp1 As New DataSet()

                    'The following function decides and returns whether record is editable/delete/unauth

                    StrArrRecSts = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    ' FnFetchRecStat returns one row whose SendToEdit, LstModBy and LstModDt
                    ' become evRecModifiedStatus, evModifiedBy and evModifiedDate. On any other
                    ' result these entity variables keep whatever the parsed XML carried.
                    If StrArrRecSts(0) = "-1" Then
                        dsTmp1 = objTTDepr.FnXMLToDS(StrArrRecSts(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTmp1.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTmp1.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTmp1.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                arrStrOP(0) = "-1"
                arrStrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return arrStrOP

        Catch Excep As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Returns a reference without saving anything. For confirm, approve and reject tags, (0) holds
    ''' the value from FnFetchASLSRefNo for the current FASTxnID and (1) holds the FASTxnID itself.
    ''' Draft and print tags do the same work as in FnSetToDB. For any other tag, every slot of the
    ''' returned array is Nothing.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrArrSP(2) As String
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

                    ' ToString turns a DBNull FASTxnID into "" so it can be passed as a string
                    ' argument.
                    StrArrSP(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString(), strOprBrID, strBusnsDt)
                    StrArrSP(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString()

                Case "NF", "GF"
                    StrArrSP = FnSetDraft(XMLStr)

                Case "P"

                    StrArrSP = Fnprint(XMLStr, AllowOverride)

            End Select

            Return StrArrSP

        Catch Excep As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Save entry point: confirm, approve and reject tags go to FnConfirm, draft tags to FnSetDraft
    ''' and "P" to Fnprint. Transactions begin and end inside those helpers. This method only opens
    ''' the connection and closes it in Finally, including after an exception.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrArrSP(2) As String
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
                    StrArrSP = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    StrArrSP = FnSetDraft(XMLStr)
                Case "P"
                    StrArrSP = Fnprint(XMLStr, AllowOverride)
            End Select

            Return StrArrSP

        Catch Excep As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record for tag "D" inside a transaction begun here. In one branch the record
    ''' loses its unauthorised entries, its master rows and its ledger entries. In the other it
    ''' loses only the first two, and only when FnMiscTxnSendToEditChk returns "-1"; otherwise
    ''' message V099 is added. (0) "-1" commits, anything else rolls back, and an exception rolls
    ''' back before rethrowing.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrArrDP(2) As String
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
            ' The transaction starts before any check, so every delete below commits or rolls back
            ' together.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' strScrMVal must be built before the Select, because FnDelUnAuthRecs finds the
            ' unauthorised rows by this key.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case "D"
                    ' When FnMiscTxnApprvdChk returns "-1", the ledger entries are also removed
                    ' through FnDeleteInstLdgrEntry. Any other result leads to the send-to-edit
                    ' check instead.
                    StrArrDP(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If StrArrDP(0) = "-1" Then
                        ' Each step runs only if the previous one returned "-1". A failing step
                        ' leaves its own array in StrArrDP, so that step's (0) decides commit or
                        ' rollback below.
                        StrArrDP = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If StrArrDP(0) = "-1" Then
                            StrArrDP = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If StrArrDP(0) = "-1" Then

                                StrArrDP = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), "", "Y")
                                If StrArrDP(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", _
                                                                            objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    StrArrDP(1) = StrErrMsg
                                Else
                                    ' A failed ledger delete keeps the message it returned and
                                    ' forces (0) to "0", so the delete rolls back.
                                    StrErrMsg = StrArrDP(1)
                                    StrArrDP(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        StrArrDP(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If StrArrDP(0) = "-1" Then
                            StrArrDP = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrArrDP(0) = "-1" Then
                                StrArrDP = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If StrArrDP(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", _
                                                                            objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = StrArrDP(1)
                                    StrArrDP(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", _
                                            objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If

                    If StrArrDP(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If

            End Select

            ' On a normal return, (1) ends up as the response XML with the collected messages,
            ' replacing whatever the steps above stored there.
            StrArrDP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrArrDP
        Catch Excep As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles a UI event by re-applying the task name through FnSetTaskGrp and sending the screen
    ''' back. No database work happens, and (0) is "-1" whenever no exception is raised.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrArrCP(2) As String
            Dim StrArrTmpFA(2) As String
            Dim DsTmp As New DataSet
            StrArrTmpFA(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            'Set the task group according to the operation
            dsOM = FnSetTaskGrp(dsOM)
            StrArrTmpFA(0) = "-1"
            StrArrTmpFA(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrArrTmpFA
        Catch Excep As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Prepares a blank entry screen. Detail row 0 gets the branch, currency and value date, the
    ''' header gets the business date, and TBLCONTROL gets the operating branch, all from the
    ''' session entity variables. No connection is opened.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim arrStrOP(2) As String
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId") 'from user property
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt") 'from user property
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId") 'from user property
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt") 'from user property

            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            arrStrOP(0) = "-1"
            arrStrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrStrOP

        Catch Excep As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the lookup items for purpose as XML, taken from objDALBSy.FnRtnListItem. The session
    ''' fields and strUnqID are refreshed from the request before the lookup, but no connection is
    ''' opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, _
                           ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String

        Try
            Dim colTmp As New Collection()
            Dim colTmpOnlyValues As New Collection()

            dsOM = New DataSet()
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

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colTmpOnlyValues, colTmp)
            Return objTTDepr.FnDSToXML(dsOM)

        Catch excp As Exception
            Throw
        End Try

    End Function
#End Region
#Region " Private methods "
    ''' <summary>
    ''' Runs record validation for the insert, modify and draft-confirm tags, then FnSetMiscTran for
    ''' those tags plus approve "A" and reject "R". For "A" and "R", StrArr(0) stays "-1", so they
    ''' skip validation and go straight to saving. A validation result of "0" is returned as it is,
    ''' with the validator's XML in (1).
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
        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Core of a save. It builds header, detail and ledger XML from the screen, then, by tag,
    ''' inserts ("NC"/"GC"), modifies ("MC"), rejects ("R") or approves ("A") inside one
    ''' transaction. New and modified records may also be written to the unauthorised store. A final
    ''' (0) of "-1" commits and anything else rolls back; (1) is the response XML carrying the
    ''' messages gathered along the way.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Try
            Dim IsApproved, strDelLdgrXML As String
            Dim DsTmp As New DataSet
            Dim DsTmp1 As New DataSet
            Dim tmp As String
            Dim StrArr1(2), StrArrUA(2) As String
            Dim strMiscTxnHdr, strMiscTxnDet As String
            Dim strFASRecs As String = ""
            Dim StrArrTmpMT(2) As String
            Dim strDelDTlXML As String
            Dim strFASDet As String = ""
            Dim strMsgCode As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""


            ' DsTmp is a copy of the screen with the detail, control and task tables removed. The
            ' builders read dsTranMst.Tables(0) as the header, so the header table must be the
            ' first table left. DsTmp1 is the grid parsed from TranDet_GrdXml, with one row per
            ' transaction line.
            DsTmp = dsOM.Copy
            DsTmp1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")


            DsTmp.Tables.Remove("INT_tMiscTxnDet")
            DsTmp.Tables.Remove("TBLCONTROLDEF")
            DsTmp.Tables.Remove("TBLCONTROL")
            DsTmp.Tables.Remove("TBLOMTASK")

            ' When FnChkApprv returns "0", the record is stamped as approved by "Auto" and the FAS
            ' records are built now. Otherwise it is stamped as awaiting approval, and FAS records
            ' are built only when approval "A" runs later.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                StrArr1 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrArr1(0) = "0" Then

                    FnAssignToDS(DsTmp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(DsTmp, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(DsTmp, "APPROVE", "Y")
                    FnAssignToDS(DsTmp, "REJECT", "N")
                    FnAssignToDS(DsTmp, "SENDTOEDIT", "N")

                    ' FnInitDSForFAS must run directly before FnBuildFASRecs, and FnInitFASDS
                    ' directly before FnBuildFASDet. Each builder appends to its freshly
                    ' created dataset and indexes rows from 0. When the record is not approved
                    ' here, strFASRecs and strFASDet stay empty for the ledger insert.
                    FnInitDSForFAS()
                    strFASRecs = FnBuildFASRecs(DsTmp, DsTmp1)
                    FnInitFASDS()

                    strFASDet = FnBuildFASDet(DsTmp, DsTmp1)
                Else
                    ' FnAssignToDS ignores empty values. These "" calls therefore only make sure
                    ' the columns exist for the builders, and any value already present stays.
                    FnAssignToDS(DsTmp, "LSTAPPRVDBY", "")
                    FnAssignToDS(DsTmp, "LSTAPPRVDDT", "")
                    FnAssignToDS(DsTmp, "APPROVE", "N")
                    FnAssignToDS(DsTmp, "REJECT", "N")
                    FnAssignToDS(DsTmp, "SENDTOEDIT", "Y")
                End If

                ' Creator fields are stamped in both branches, so FnBuildMiscTxnHdrDS and
                ' FnBuildHdrDS can copy CrtdBy and CrtdDt for "NC" and "GC".
                FnAssignToDS(DsTmp, "CRTDBY", strUsrID)
                FnAssignToDS(DsTmp, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then


                ' A modify sends the record back to awaiting approval (Approve "N", SendToEdit
                ' "Y") and records the modifier.
                FnAssignToDS(DsTmp, "LSTMODBY", strUsrID)
                FnAssignToDS(DsTmp, "LSTMODDT", strLogDtTime)
                FnAssignToDS(DsTmp, "APPROVE", "N")
                FnAssignToDS(DsTmp, "REJECT", "N")
                FnAssignToDS(DsTmp, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then
                ' Approval stamps the approver and builds the FAS records, just as the
                ' auto-approved insert path does.
                FnAssignToDS(DsTmp, "APPROVE", "Y")
                FnAssignToDS(DsTmp, "REJECT", "N")
                FnAssignToDS(DsTmp, "SENDTOEDIT", "N")
                FnAssignToDS(DsTmp, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(DsTmp, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(DsTmp, DsTmp1)
                FnInitFASDS()

                strFASDet = FnBuildFASDet(DsTmp, DsTmp1)

            End If

            ' Builder order matters. FnBuildMiscTxnHdrDS sets strIGrp. FnBuildMiscTxnDetDS sets
            ' intFinVal and writes new serials and TxnIDHdr values back into DsTmp1. FnBuildHdrDS
            ' then reads all of these, plus dsMiscDet's TxnID by row index.
            FnInitializesDS()
            strMiscTxnHdr = FnBuildMiscTxnHdrDS(DsTmp, DsTmp1)
            strMiscTxnDet = FnBuildMiscTxnDetDS(DsTmp, DsTmp1)
            tmp = FnBuildHdrDS(DsTmp, DsTmp1)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
                strTxnFlg = "Y"
                ' On success the insert returns (0) "-1" and a message in (1).
                StrArrTmpMT = objDAL.FnInsertMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If StrArrTmpMT(0) = "-1" Then

                    ' The key is rebuilt with the new group ID, so the unauthorised entry written
                    ' below is stored under the saved record's ID. The screen's FASTxnID takes the
                    ' same value, and every grid row is marked "U" so a later modify treats it as
                    ' an existing row.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    FnAssignToDS(DsTmp1, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(DsTmp1)

                    StrErrMsg = StrArrTmpMT(1)
                    ' Message P023 is filled with the new group ID through FnAssgnMsgParam.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, _
                                                            "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", _
                                                          strMsgs, "")

                    objILP.ScrXmlCaption = XMLCaption
                    ' The ledger insert takes the ledger XML in tmp, no delete XML, and the FAS
                    ' XML built above. The FAS XML is an empty string when the record was not
                    ' auto-approved.
                    StrArrTmpMT = objILP.FnInsertInstLdgrEntry(strUnqID, tmp, "", strFASRecs, _
                                                               strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strOPRTN = "GC" And StrArrTmpMT(0) = "-1" Then

                        ' After a confirmed draft has posted, its draft row is deleted in the same
                        ' transaction. If that fails, P027 is added and (0) stays "0", so the
                        ' whole save rolls back.
                        StrArrTmpMT = objDrafts.FnDeleteDraft(strUnqID, strKeyID)

                        If StrArrTmpMT(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", _
                                                                      objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            StrArrTmpMT(1) = StrErrMsg
                        End If
                    ElseIf StrArrTmpMT(0) <> "-1" Then

                        StrErrMsg = StrArrTmpMT(1)
                    End If

                Else
                    StrErrMsg = StrArrTmpMT(1)


                End If

            ElseIf strOPRTN = "MC" Then

                ' TranDet_DelRows holds XML fragments for rows removed from the grid, and wrapping
                ' them in NewDataSet makes a parsable document. Both the modify call and
                ' FnBuildDelXMl receive it. An empty value means no rows were removed.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelDTlXML = ""
                    strDelLdgrXML = ""
                Else
                    strDelDTlXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"

                    ' FnBuildDelXMl turns the removed rows into ledger rows marked "WH".
                    strDelLdgrXML = FnBuildDelXMl(DsTmp, objTTDepr.FnXMLToDS(strDelDTlXML, ""))
                End If

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
                strTxnFlg = "Y"
                StrArrTmpMT = objDAL.FnModifyMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, strDelDTlXML, strMnuID, strOPRTN, strLang, Xmlstr)

                If StrArrTmpMT(0) = "-1" Then

                    StrErrMsg = StrArrTmpMT(1)
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(DsTmp1)
                    objILP.ScrXmlCaption = XMLCaption
                    ' For a modify, the ledger insert also receives strDelLdgrXML for the removed
                    ' rows. strFASRecs and strFASDet are empty here because the "MC" branch above
                    ' builds none.
                    StrArrTmpMT = objILP.FnInsertInstLdgrEntry(strUnqID, tmp, strDelLdgrXML, strFASRecs, _
                                                              strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If StrArrTmpMT(0) <> "-1" Then
                        StrErrMsg = StrArrTmpMT(1)
                    End If
                Else

                    StrErrMsg = StrArrTmpMT(1)
                End If

            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
                strTxnFlg = "Y"
                ' FnRejectMiscTran runs only when FnReject returns "-1". If FnReject fails,
                ' StrArrTmpMT(0) is still Nothing, which does not equal "-1", so the transaction
                ' rolls back.
                StrArrUA = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)

                If StrArrUA(0) = "-1" Then

                    ' The reject call receives no delete XML. Its result alone decides the commit.
                    StrArrTmpMT = objDAL.FnRejectMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = StrArrTmpMT(1)

                End If

            ElseIf strOPRTN = "A" Then
                strDelLdgrXML = ""
                strMsgs = ""


                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
                    strTxnFlg = "Y"

                    'The whole operation is encapsulated in a transaction. NOW, the order of which applicable
                    'table gets updated/inserted first SHOULD be decided by what gets updated during complete
                    'rejection. So if the table that gets updated/inserted during complete rejection, gets
                    'updated first then the record will become unavailable so no updation can happen. It therefore
                    'boils down to deciding which IS AFFECTED during rejection and update that table later.

                    'To approve first call function to check whether record is modified after MC
                    StrArrUA = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

                    'result 1 indicates success in getting a lock and everything seems fine.

                    If StrArrUA(0) = "1" Then

                        'then update the tables so that in the next step delete from unauth can be done.

                        StrArrTmpMT = objDAL.FnApproveMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, strDelLdgrXML, strMnuID, strOPRTN, strLang, Xmlstr)

                        ' Ledger entries are posted only after FnApproveMiscTran returns "-1".
                        ' Otherwise its failure stays in StrArrTmpMT, and its message is taken
                        ' below.
                        If StrArrTmpMT(0) = "-1" Then
                            StrErrMsg = StrArrTmpMT(1)
                            objILP.ScrXmlCaption = XMLCaption
                            StrArrTmpMT = objILP.FnInsertInstLdgrEntry(strUnqID, tmp, "", strFASRecs, _
                                                                       strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If

                        'if update succeeds then delete from unauth.

                        If StrArrTmpMT(0) = "-1" Then
                            strMsgs = ""
                            ' A value other than "0" in (2) of the ledger result is put into
                            ' message P042, which is shown after the main message.
                            If StrArrTmpMT(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(StrArrTmpMT(2).ToString(), _
                                                                           objTTDepr.FNReadResource("P042", strLang, _
                                                                                                    "MSG"))
                            End If
                            ' Removing the unauthorised entry is the last step, as the comments
                            ' above require. Its outcome picks P003 or E002, and its (0) decides
                            ' commit or rollback.
                            StrArrTmpMT = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                            If StrArrTmpMT(0) = "-1" Then
                                strMsgCode = "P003"
                            Else
                                strMsgCode = "E002"
                            End If

                            'if delete succeeds then show successful 
                        Else
                            StrErrMsg = StrArrTmpMT(1)
                        End If

                        'else if unauth record is already locked
                    ElseIf StrArrUA(0) = "2" Then

                        strMsgCode = "P014"
                        ' Code 2 counts as success, so the transaction commits with only message
                        ' P014. Codes 3, 4 and 5 leave StrArrTmpMT(0) as Nothing, so they roll
                        ' back after adding their message.
                        StrArrTmpMT(0) = "-1"

                        'else if unauth/live record doesn't exist (this can occur in two cases 
                        '#delete with one scr #approve with other #modify with other) in these cases also
                        'data has to be reloaded
                    ElseIf StrArrUA(0) = "3" Then

                        strMsgCode = "P007"

                        'else if unauth is modified after being locked indicates there is a possibility of 
                        'complete rejection.
                    ElseIf StrArrUA(0) = "4" Then

                        strMsgCode = "V040"

                        'else if lock is of older date indicating a case of incomplete rejection then unlock
                        'and show  rejection cause as incomplete rejection.
                    ElseIf StrArrUA(0) = "5" Then

                        strMsgCode = "P008"

                    End If
                End With

                ' If FnApprove returns a code not handled above, strMsgCode stays Nothing.
                ' VB compares Nothing equal to "", so no message is added.
                If strMsgCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", _
                        objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"), "")

                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", _
                        strMsgs, "")
                    End If
                End If

            End If

            ' This check is the inverse of the auto-approval check above: "-1" from FnChkApprv
            ' means approval is needed, so the whole screen XML is stored in the unauthorised
            ' store under strScrMVal. A modify is always stored, because it was saved awaiting
            ' edit. When no approval is needed, the status is forced to "-1" so the save commits.
            If StrArrTmpMT(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                StrArrTmpMT = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrArrTmpMT(0) = "-1" Or strOPRTN = "MC" Then
                    StrArrTmpMT = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), _
                                                    strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' A failed unauthorised write adds E002 and leaves (0) at "0", so the rows
                    ' posted above are rolled back as well.
                    If StrArrTmpMT(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", _
                                                                objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    StrArrTmpMT(0) = "-1"
                End If
            End If

            ' The final (0) comes from the last step that ran, so a failure anywhere in the chain
            ' rolls back everything written since FuncBeginTransaction.
            If StrArrTmpMT(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrArr1(0) = "-1"
                StrArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrArr1(0) = "0"
                StrArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return StrArr1
        Catch Excep As Exception
            ' Roll back only when a transaction was begun. An exception while building XML comes
            ' before any FuncBeginTransaction.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row MiscTxnHdr XML. For "NC" and "GC" it draws a new group ID from the IGRP
    ''' sequence for the session branch; for "MC", "A" and "R" it reuses the header's FASTxnID. That
    ''' ID goes into InsGrpID, FASTxnID and the strIGrp field. Which audit and status columns are
    ''' copied depends on the tag, and for "R" only Reject is set, to "Y".
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewrowH As DataRow

            Dim dsMiscTxnDetAutoNum As New DataSet
            Dim dsMiscTxnDetMaxCode As New DataSet

            drNewrowH = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drNewrowH)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' FnSetAutoNum reads and advances the IGRP sequence for the branch.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsMiscTxnDetMaxCode = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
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

            Dim StrXML As String = ""

            StrXML = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)

            Return StrXML



        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds MiscTxnDet XML with one row per grid row. It first finds the highest TxnInsGrpSlNo
    ''' across grid rows and deleted rows, and blank serials then get the next numbers in order.
    ''' Each row also gets an operation ID from FnFetchOprId, option details from
    ''' FnFetchBusnsOprtnDet and, when missing, a transaction ID from the product-type sequence. New
    ''' serials and IDs are written back into the grid for FnBuildHdrDS.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewrow As DataRow
            Dim StrXML As String
            Dim tmp As String
            Dim dsTranDetCopy As New DataSet
            Dim dsMiscTxnDetMaxCode As New DataSet
            Dim dsDelDs As New DataSet
            Dim intCnt, n, intMaxVal As Integer
            Dim tmpProdID, tmpGLHeadID, TmpbusoprtnID, Tmpbusoprtn, strFAMLTxnType, TmpBusoprType As String

            intMaxVal = 0

            ' Example: grid serials "1", "3" and "" plus a deleted row "4" give intMaxVal 4. The
            ' blank row then gets 5 and intMaxVal becomes 5, while intFinVal keeps 4. Counting
            ' deleted rows means a new row never receives a removed row's serial.
            For intCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intCnt)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intCnt)("TxnInsGrpSlNo")) > intMaxVal Then
                        intMaxVal = CInt(dsTranDet.Tables(0).Rows(intCnt)("TxnInsGrpSlNo"))
                    End If
                End If
            Next


            intCnt = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsDelDs = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows"), "")
                For n = 0 To dsDelDs.Tables(0).Rows.Count - 1
                    If CInt(dsDelDs.Tables(0).Rows(n)("TxnInsGrpSlNo")) > intMaxVal Then
                        intMaxVal = CInt(dsDelDs.Tables(0).Rows(n)("TxnInsGrpSlNo"))
                    End If
                Next
            End If

            intFinVal = intMaxVal
            For intCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drNewrow = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drNewrow)

                tmpProdID = dsTranDet.Tables(0).Rows(intCnt)("PrdID")
                tmpGLHeadID = dsTranDet.Tables(0).Rows(intCnt)("GLHeadID")
                strFAMLTxnType = dsTranDet.Tables(0).Rows(intCnt)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCnt)("OptnTypeID")

                ' On the first row, a BOID when present is used directly as the operation ID. The
                ' credit lookup still runs, because Tables(1) of its result supplies the product
                ' type. Otherwise the ID comes from the credit or debit lookup for the row's
                ' product.
                If intCnt = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intCnt)("BOID")) <> "" Then
                        TmpbusoprtnID = dsTranDet.Tables(0).Rows(intCnt)("BOID")
                        dsMiscTxnDetMaxCode = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", tmpProdID)
                    Else
                        If dsTranDet.Tables(0).Rows(intCnt)("TxnType") = "Credit" Then
                            dsMiscTxnDetMaxCode = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", tmpProdID)
                            TmpbusoprtnID = dsMiscTxnDetMaxCode.Tables(0).Rows(0)("OprtnId")
                        Else
                            dsMiscTxnDetMaxCode = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", tmpProdID)
                            TmpbusoprtnID = dsMiscTxnDetMaxCode.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intCnt)("TxnType") = "Credit" Then
                        dsMiscTxnDetMaxCode = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", tmpProdID)
                        TmpbusoprtnID = dsMiscTxnDetMaxCode.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsMiscTxnDetMaxCode = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", tmpProdID)
                        TmpbusoprtnID = dsMiscTxnDetMaxCode.Tables(0).Rows(0)("OprtnId")
                    End If
                End If

                ' PrdType names the sequence for a missing transaction ID: product type "X" uses
                ' purpose "XTXN".
                TmpBusoprType = dsMiscTxnDetMaxCode.Tables(1).Rows(0)("PrdType")
                ' The D/C flag, operation ID and option type select the option row whose OptnType
                ' and OptnId fill this detail row.
                dsTranDetCopy = objDAL.FnFetchBusnsOprtnDet(strUnqID, tmpProdID, tmpGLHeadID, _
                IIf(strFAMLTxnType = "Debit", "D", "C"), TmpbusoprtnID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(intCnt)

                    ' A blank serial takes the next number after intMaxVal and is also written
                    ' back into the grid row. FnBuildHdrDS and the grid XML saved in
                    ' TranDet_GrdXml then carry the same serial.
                    If Trim(dsTranDet.Tables(0).Rows(intCnt)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intMaxVal + 1
                        dsTranDet.Tables(0).Rows(intCnt)("TxnInsGrpSlNo") = intMaxVal + 1
                        intMaxVal = intMaxVal + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intCnt)("TxnInsGrpSlNo")
                    End If

                    ' A missing transaction ID is drawn from the sequence and stored back in
                    ' TxnIDHdr. FnBuildHdrDS reads it through dsMiscDet, and the grid XML keeps it
                    ' for later saves.
                    If Trim(dsTranDet.Tables(0).Rows(intCnt)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intCnt)("TxnIDHdr") = FnSetAutoNum(TmpBusoprType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCnt)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intCnt)("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(intCnt)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intCnt)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intCnt)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intCnt)("GlHeadID")

                    If dsTranDet.Tables(0).Rows(intCnt)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If

                    .Item("OprID") = TmpbusoprtnID

                    .Item("OptnType") = dsTranDetCopy.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCnt)("OptnTypeID")
                    .Item("OptnID") = dsTranDetCopy.Tables(0).Rows(0)("OptnId")
                    ' Grid TxnType is tested only for "Debit". Any other value is treated as
                    ' credit, giving TxnType "C" and the CrAmt amount.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCnt)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intCnt)("TxnType") = "Debit", _
                                        dsTranDet.Tables(0).Rows(intCnt)("DrAmt"), _
                                           dsTranDet.Tables(0).Rows(intCnt)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intCnt)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCnt)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCnt)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' New records mark every row "NI". Other tags keep the grid's own status,
                    ' which FnBuildHdrDS uses to tell new rows ("MI" or "NI") from updated ones.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intCnt)("GrdRecStatus")
                    End If

                End With
            Next

            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"

            StrXML = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)

            Return StrXML



        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger XML passed to FnInsertInstLdgrEntry. Each grid row yields one Ledger
    ''' element wrapping a NewDataSet with one HeaderLdgr row and one DetailLdgr row, and the blocks
    ''' are joined in grid order. Both rows are removed at the end of each pass, so index 0 is
    ''' reused and no row repeats in a later block. TxnID is read from dsMiscDet by row index, so
    ''' FnBuildMiscTxnDetDS must have run on the same grid first.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewrow, drNewrowD As DataRow

            Dim StrXML As String
            Dim tmp As String
            Dim dsTranDetCopy As New DataSet
            Dim dsOprID As New DataSet
            Dim dsOprnID As New DataSet
            Dim dsOprnIDDR As New DataSet
            Dim dsOprIDDR As New DataSet


            Dim intCnt, intHdrCnt, m, n As Integer
            Dim strProdType, strTmpOprnID, strValueDt, strTmpVal As String
            Dim tmpProdID, tmpGLHeadID, strFamlTxnType, tmpOpn As String
            m = 0

            ' intHdrCnt starts from the maximum serial recorded before FnBuildMiscTxnDetDS handed
            ' out new ones.
            intHdrCnt = intFinVal

            ' BRDID is added here rather than in FnInitOwnDetlDS. A second Add of the same column
            ' name throws, so this method can run only once per FnInitOwnDetlDS call.
            ' FnBuildDelXMl, which runs later on the same dataset, also gets the column.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))
            For intCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drNewrow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drNewrow)

                ' Each row needs four lookups: the product's credit and debit operation IDs from
                ' FnFetchOprId, and the generic credit and debit operation IDs from FnFetchOprnId.
                ' Tables(1) of the credit product lookup gives PrdType, which becomes Ldgr.
                dsOprIDDR = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCnt)("PrdID"))
                dsOprnIDDR = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCnt)("PrdID"))
                dsOprID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strProdType = dsOprIDDR.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(m)

                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCnt)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCnt)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCnt)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCnt)("TxnID")
                    .Item("FASTxnID") = strIGrp

                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intCnt)("TTNDAcctlsas")

                    ' A row's own BOID, when set, is its operation ID. Otherwise the
                    ' product-specific credit or debit ID is used.
                    If dsTranDet.Tables(0).Rows(intCnt)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCnt)("BOID")) = "" Then
                            .Item("OprID") = dsOprIDDR.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCnt)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCnt)("BOID")) = "" Then
                            .Item("OprID") = dsOprnIDDR.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCnt)("BOID")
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
                        ' For a modify, rows marked "MI" or "NI" in the grid are new and go to the
                        ' ledger as inserts "I"; all others go as updates "U".
                        If dsTranDet.Tables(0).Rows(intCnt)("GrdRecStatus") = "MI" Or _
                        dsTranDet.Tables(0).Rows(intCnt)("GrdRecStatus") = "NI" Then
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


                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCnt)("TxnCyID")
                    ' HdrUnqID pairs the header row with its detail row in the same block. Both
                    ' get the grid position plus one, for example 1 for the first row.
                    .Item("HdrUnqID") = intCnt + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strProdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' GetTagValue keeps only the content inside NewDataSet from the serialised header.
                ' The header and the detail appended next therefore share one NewDataSet wrapper.
                tmp = tmp & "<Ledger>" & "<NewDataSet>" & _
                     clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                drNewrowD = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drNewrowD)
                tmpProdID = dsTranDet.Tables(0).Rows(intCnt)("PrdID")
                tmpGLHeadID = dsTranDet.Tables(0).Rows(intCnt)("GLHeadID")
                strFamlTxnType = dsTranDet.Tables(0).Rows(intCnt)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCnt)("OptnTypeID")
                ' The operation ID just chosen for the header is reused to fetch the matching
                ' option and settlement details.
                tmpOpn = dsOwnHdr.Tables(0).Rows(m)("OprID")

                dsTranDetCopy = objDAL.FnFetchBusnsOprtnDet(strUnqID, tmpProdID, tmpGLHeadID, _
                IIf(strFamlTxnType = "Debit", "D", "C"), tmpOpn, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(m)

                    ' Each ledger header has one detail line, so TxnIDSubSlNo is always 1.
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTranDetCopy.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCnt)("OptnTypeID")
                    .Item("OptnName") = dsTranDetCopy.Tables(0).Rows(0)("OptnName")
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intCnt)("GLHeadID")
                    .Item("SetlmntID") = dsTranDetCopy.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsTranDetCopy.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCnt)("TxnType") = "Debit", _
                    dsTranDet.Tables(0).Rows(intCnt)("DrAmt"), _
                    dsTranDet.Tables(0).Rows(intCnt)("CrAmt"))

                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intCnt)("TxnID")
                    .Item("FASTxnID") = strIGrp

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intCnt)("GrdRecStatus") = "MI" Or _
                        dsTranDet.Tables(0).Rows(intCnt)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If

                    .Item("TokenNo") = 0

                    ' For product type "BRS", newly added rows ("MI" or "NI") get a BRDID from the
                    ' sequence named by the product type; other rows leave it empty.
                    If strProdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intCnt)("GrdRecStatus") = "MI" Or _
                      dsTranDet.Tables(0).Rows(intCnt)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strProdType, strBrId)
                        End If
                    End If
                    ' Contra operation: when the first grid row carries a BOID, every later row
                    ' uses that BOID as its contra, and the first row gets the generic operation
                    ' of the opposite direction. Without a BOID, each row takes the opposite
                    ' direction's generic ID. So a credit row gets the MISCTRANDR operation and a
                    ' debit row the MISCTRANCR one.
                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intCnt <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strFamlTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprnID.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprID.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strFamlTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprID.Tables(0).Rows(0)("OprtnId")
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

                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intCnt)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCnt)("Narration")
                    .Item("HdrUnqID") = intCnt + 1
                    ' Only a serial equal to a single space gets a fresh number counted up from
                    ' intFinVal. Any other value, including serials FnBuildMiscTxnDetDS filled in,
                    ' is copied.
                    If dsTranDet.Tables(0).Rows(intCnt)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intHdrCnt + 1
                        intHdrCnt = intHdrCnt + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCnt)("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strProdType
                    .Item("TxnType") = IIf(strFamlTxnType = "Debit", "D", "C")

                End With
                dsOwnDet.DataSetName = "NewDataSet"
                tmp = tmp & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")

                tmp = tmp & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            Return tmp

        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds ledger XML for grid rows deleted during a modify. It uses the same block layout as
    ''' FnBuildHdrDS and marks every header and detail row "WH". TxnID and serial come from the
    ''' deleted rows themselves, and FASTxnID comes from the header. It reuses dsOwnHdr and
    ''' dsOwnDet, which are empty again after FnBuildHdrDS removed its rows.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewrow, drNewrowD As DataRow

            Dim StrXML As String
            Dim tmp As String
            Dim dsTranDetCopy As New DataSet
            Dim dsOprID As New DataSet
            Dim dsOprnID As New DataSet
            Dim dsOprnIDDR As New DataSet
            Dim dsOprIDDR As New DataSet
            Dim dsMiscTxnDetDR As New DataSet

            Dim intCnt, m, n As Integer
            Dim strProdType, strTmpOprnID, strValueDt, strTmpVal As String
            Dim tmpProdID, tmpGLHeadID, strFamlTxnType, tmpOpn As String
            m = 0

            For intCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drNewrow = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drNewrow)

                dsOprIDDR = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intCnt)("PrdID"))
                dsOprnIDDR = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intCnt)("PrdID"))
                dsOprID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprnID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strProdType = dsOprIDDR.Tables(1).Rows(0)("PrdType")

                With dsOwnHdr.Tables(0).Rows(m)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intCnt)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCnt)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCnt)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCnt)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(intCnt)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intCnt)("BOID")) = "" Then
                            .Item("OprID") = dsOprIDDR.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCnt)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intCnt)("BOID")) = "" Then
                            .Item("OprID") = dsOprnIDDR.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intCnt)("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intCnt)("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strProdType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"

                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                tmp = tmp & "<Ledger>" & "<NewDataSet>" & _
                     clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")


                drNewrowD = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drNewrowD)
                tmpProdID = dsTranDet.Tables(0).Rows(intCnt)("PrdID")
                tmpGLHeadID = dsTranDet.Tables(0).Rows(intCnt)("GLHeadID")
                strFamlTxnType = dsTranDet.Tables(0).Rows(intCnt)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intCnt)("OptnTypeID")
                tmpOpn = dsOwnHdr.Tables(0).Rows(m)("OprID")
                dsTranDetCopy = objDAL.FnFetchBusnsOprtnDet(strUnqID, tmpProdID, tmpGLHeadID, _
                IIf(strFamlTxnType = "Debit", "D", "C"), tmpOpn, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(m)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTranDetCopy.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intCnt)("OptnTypeID")
                    .Item("OptnName") = dsTranDetCopy.Tables(0).Rows(0)("OptnName")
                    .Item("OptnID") = dsTranDetCopy.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsTranDetCopy.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsTranDetCopy.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intCnt)("TxnType") = "Debit", _
                    dsTranDet.Tables(0).Rows(intCnt)("DrAmt"), _
                    dsTranDet.Tables(0).Rows(intCnt)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intCnt)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    If Trim(dsTranDet.Tables(0).Rows(0)("BOID")) <> "" Then
                        If intCnt <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strFamlTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprnID.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprID.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strFamlTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnID.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprID.Tables(0).Rows(0)("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCnt)("Narration")
                    .Item("HdrUnqID") = ""
                    ' InsGrpSlNo keeps the deleted row's serial, the same number
                    ' FnBuildMiscTxnDetDS counted so that no new row reuses it.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intCnt)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strProdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                tmp = tmp & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")

                tmp = tmp & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            Return tmp

        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a new DataSet with dsTranDet's schema that holds only rows whose TxnType equals
    ''' strFilterTyp. The schema is copied by writing it as XML and reading it back, which gives
    ''' empty tables, and matching rows are then added with LoadDataRow. With no match, the empty
    ''' copy is returned.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet

        Dim DRowChrgDet() As DataRow
        Dim dtChrgDet As New DataTable
        Dim DRNewRow As DataRow
        Dim rowfilter As String
        Dim dsnew As New DataSet
        Dim dsnew1 As New DataSet
        Dim i As Integer
        Dim strXml As String
        Dim tmpRow() As Object

        DRNewRow = dtChrgDet.NewRow()

        dsnew1 = dsTranDet.Copy
        strXml = dsnew1.GetXmlSchema()

        Dim ioReader

        ioReader = New System.IO.StringReader(strXml)
        dsnew.ReadXmlSchema(ioReader)

        If dsnew1.Tables(0).DefaultView.Count <> 0 Then
            dtChrgDet = dsnew1.Tables(0).Copy
        End If

        ' strFilterTyp is placed inside single quotes in the Select expression, so "Debit" gives
        ' TxnType = 'Debit' and is compared as text.
        DRowChrgDet = dsnew1.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        For i = 0 To DRowChrgDet.Length - 1
            tmpRow = DRowChrgDet(i).ItemArray
            dsnew.Tables(0).LoadDataRow(tmpRow, False)
        Next

        Return dsnew

    End Function


    ''' <summary>
    ''' Recreates the four datasets used by the header, detail and ledger builders. Rows and the
    ''' BRDID column from an earlier save on this instance therefore do not carry over.
    ''' </summary>
    Private Function FnInitializesDS()

        Dim strHdrXML As String
        Try
            FnInitMiscHdrDS()
            FnInitMiscDetDS()
            FnInitOwnHdrDS()
            FnInitOwnDetlDS()
        Catch excp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' HeaderLdgr schema with string columns only. FnBuildHdrDS and FnBuildDelXMl look the table up
    ''' by this name.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try

            dsOwnHdr = New DataSet()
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

        Catch Excep As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' DetailLdgr schema. TokenNo is its only Int32 column, which is why the builders assign it the
    ''' number 0 rather than text.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet()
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

        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' MiscTxnHdr schema filled by FnBuildMiscTxnHdrDS, which adds exactly one row per save.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet()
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

        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' MiscTxnDet schema. FnBuildMiscTxnDetDS adds one row per grid row, and FnBuildHdrDS later
    ''' reads TxnID from it by the same index.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet()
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

        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' FASDet schema. FnBuildFASDet writes row 0, so this must run right before it.
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet()
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            With dsFasDet.Tables(0).Columns
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))

            End With

        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row FAS detail, whose XML becomes strFASDet for the ledger insert. It
    ''' expects dsFasDet to be freshly created.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, _
        ByVal dsTranDet As DataSet) As String

        Try
            Dim drDNewrow As DataRow
            drDNewrow = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(drDNewrow)

            ' CrtdDt takes the log date strLogDt, not the date-time strLogDtTime used for the
            ' other audit stamps.
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")

            End With

            Dim strxml As String
            strxml = objTTDepr.FnXMLInAttrFrmt(dsFasDet)

            Return strxml

        Catch excp As Exception
            Throw
        End Try
    End Function

    'Code to view a record to be modified
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim arrStrOP(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' "V" and "M" need the key fields validated before FnFetchDetls reads live or
            ' unauthorised data. "G", "U" and "H" look up a stored screen by the draft or
            ' unauthorised key instead. Any other tag returns an array of Nothing.
            Select Case strOPRTN
                Case "V", "M"
                    arrStrOP = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If arrStrOP(0) = "-1" Then
                        arrStrOP = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    'Populate the grid with draft records for the given Process date
                    arrStrOP = FnFetchHDU(XMLStr)
            End Select
            Return arrStrOP
        Catch Excep As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Produces a report URL for the current record. It builds the criteria rows, runs
    ''' business-rule validation unless AllowOverride is set, resolves each report parameter and
    ''' calls ViewReport. The URL goes into TBLCONTROLDEF.URL, along with message P010 naming the
    ''' FASTxnID. A validation result of 0 is returned unchanged, and a failed parameter lookup
    ''' returns "0" with V002.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim strRepSRNo As String

        Dim strURL As String = ""
        Dim strVchNo As String
        Dim strDate As String
        Dim dsTmp As New DataSet
        Dim dsTmp1 As New DataSet

        Dim strBrCode As String
        Dim StrArrTmpBR(2), strOPArray(3), StrArrFetch(2), strArrVchr(2) As String
        Dim strArrRecSts(2), StrArrOP(2)
        Dim strRepName As String
        Dim strOPTyp As String
        Dim strCmpName As String
        Dim arrFetchRepParam(), arrFetchValue(), arrFetchTable(), arrFetchField() As String
        Dim arrStrOP(2), strSymbol, strParamVal As String
        Dim strResTable, strResField, strParamSection As String
        Dim dsResValues As System.Data.DataSet
        Dim indCtr As Integer
        Dim dsVchrLstFldValues As DataSet
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' strLang is a field, so the browser language read here stays in force for later
            ' messages on this instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrCode = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' strUnqID is not rebuilt here, so the connection key from the calling entry point is
            ' used again.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Dim strRepName1 As String = "VchrLst"

            Dim strOPParameter As String
            strOPParameter = objTTDepr.FnDSToXML(dsOM)
            Dim dsVchLst As New DataSet


            dsVchLst = New DataSet

            ' Column 1 of TBLCONTROL holds XML for a table that becomes TBLCONTROL in dsVchLst.
            ' Rows 0 and 1 both get the same criteria: type "JVP", option "ALL", and FromNo set to
            ' the record's FASTxnID.
            dsVchLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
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

            ' An allowed override skips FnBrValidation and carries on as if it had passed.
            If AllowOverride <> "True" Then
                StrArrOP = objbr.FnBrValidation(strMnuID, strOPParameter, strOPRTN, strUnqID, _
                                 strLang, False, "", "", "", "", "")
            Else
                StrArrOP(0) = "-1"
            End If

            ' Validation reporting 0 ends the print here, and the validator's array goes back to
            ' the caller as it is.
            If StrArrOP(0) = 0 Then
                Return StrArrOP
            End If

            StrArrOP(0) = "-1"
            ' Each report parameter becomes name=value. D reads a field from dsVchLst, H reads a
            ' session value, X uses strParamVal, and V uses the value stored with the
            ' parameter.
            StrArrOP = objReports.FnGetParamByOrder(strUnqID, strRepName1)
            If StrArrOP(0) = "-1" Then
                dsTmp = objTTDepr.FnXMLToDS(StrArrOP(1), "")
                ' The arrays are sized to the parameter count, and arrFetchRepParam ends up
                ' holding name=value strings in the returned order. For example, parameter "P1"
                ' with section "D", table "TBLCONTROL" and field "FromNo" gives "P1=" followed by
                ' the record's FASTxnID.
                ReDim arrFetchRepParam(dsTmp.Tables(0).Rows.Count - 1)
                ReDim arrFetchTable(dsTmp.Tables(0).Rows.Count - 1)
                ReDim arrFetchField(dsTmp.Tables(0).Rows.Count - 1)
                For indCtr = 0 To dsTmp.Tables(0).Rows.Count - 1
                    arrFetchRepParam(indCtr) = dsTmp.Tables(0).Rows(indCtr)("ParameterName")
                    arrFetchTable(indCtr) = dsTmp.Tables(0).Rows(indCtr)("ParamTblName")
                    arrFetchField(indCtr) = dsTmp.Tables(0).Rows(indCtr)("ParameterField")
                    strOPParameter = dsTmp.Tables(0).Rows(indCtr)("ParamSection")
                    If strOPParameter = "D" Then
                        arrFetchRepParam(indCtr) = arrFetchRepParam(indCtr) & "=" & _
                                            FnGetFldValues(dsVchLst, arrFetchTable(indCtr), _
                                                           arrFetchField(indCtr))
                    ElseIf strOPParameter = "H" Then
                        arrFetchRepParam(indCtr) = arrFetchRepParam(indCtr) & "=" & _
                                              objBSyGen.FnRtnEntColValue(ColnEntVar, arrFetchField(indCtr))
                    ElseIf strOPParameter = "X" Then
                        arrFetchRepParam(indCtr) = arrFetchRepParam(indCtr) & "=" & strParamVal
                    ElseIf strOPParameter = "V" Then
                        arrFetchRepParam(indCtr) = arrFetchRepParam(indCtr) & "=" & _
                                                    dsTmp.Tables(0).Rows(indCtr)("ParamValue")
                    End If
                Next
                ' The connection is closed before the report is rendered, and Finally closes it
                ' again on every path.
                objTxn.FuncCloseConnection(strUnqID)

                strURL = objViewReport.ViewReport(strUnqID, strRepName1, strUsrID, arrFetchRepParam, Nothing, Nothing)
                StrArrOP(0) = "-1"
                dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strURL
                strVchNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", _
                                                        "Receipt Number " & strVchNo, "")
                StrArrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                StrArrOP(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", _
                                                   objTTDepr.FNReadResource("V002", _
                                                                            strLang, "MSG"), "")
                StrArrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return StrArrOP
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns row 0's FieldName from the first table named TableName. A blank or whitespace value
    ''' comes back as the text "Null", and if no table has that name the loop ends and the function
    ''' returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As System.Data.DataSet, _
                                   ByVal TableName As String, _
                                   ByVal FieldName As String) As String
        Dim tblCnt As Integer
        Dim _Value As Object

        Try

            For tblCnt = 0 To Ds.Tables.Count - 1
                If Ds.Tables(tblCnt).TableName = TableName Then
                    _Value = Ds.Tables(tblCnt).Rows(0).Item(FieldName)

                    If Len(Trim(_Value)) = 0 Then
                        _Value = "Null"
                    End If

                    Return _Value
                End If
            Next ''tblCnt

        Catch Excep As Exception
            Throw
        End Try

    End Function
    'Function to fetch details of a record to be modified

    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim dsDtls As New DataSet
        Dim strIBTNo As String
        Dim arrStrMT(2), arrStrOP(2) As String
        Dim strBusnDt As String
        Dim strVchNo As String
        Dim strTxnNo As String
        Try
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            ' A blank IBTNo becomes "0", so strScrMVal matches the keys built when the record was
            ' saved.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
            strTxnNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            ' FnMiscTran_Sel reads the live record by FASTxnID and business date. For "V", a hit
            ' fills the grid and records the view in the record-status tables. For "M", the screen
            ' comes from the unauthorised store whether or not the live read succeeded. Any other
            ' tag with a live hit adds V038 and sets (2) to "0", so the mapping below returns its
            ' XML untouched.
            arrStrOP = objDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strTxnNo, strVchNo, strBusnDt, "0")

            If arrStrOP(0) = "-1" Then
                If strOPRTN = "V" Then
                    dsDtls = objTTDepr.FnXMLToDS(arrStrOP(1), "")
                    dsDtls.Tables(0).TableName = "ITEMDET"
                    dsDtls.Tables(0).Columns.Remove("FASTxnID")
                    dsDtls.Tables(0).Columns.Remove("BusnDt")
                    ' Header-only columns FASTxnID and BusnDt are dropped before the rows go into
                    ' TranDet_GrdXml, just as in FnFetchFrmDB.
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDtls)

                    'Update the Rec_Stat tables with record stautus
                    strScrMVal = strIBTNo & "|" & strTxnNo & "|" & strBusnDt
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    arrStrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And arrStrOP(0) = "-1" Then

                    strScrMVal = strIBTNo & "|" & strTxnNo & "|" & strBusnDt
                    arrStrOP = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                    If arrStrOP(0) = "-1" Then
                        arrStrOP = FnChkRtnDS(objTTDepr.FnXMLToDS(arrStrOP(1), ""), XMLstr)
                    End If
                Else
                    arrStrOP(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", _
                        objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                    arrStrOP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    arrStrOP(2) = "0"
                End If

            ElseIf strOPRTN = "M" And arrStrOP(0) = "0" Then

                strScrMVal = strIBTNo & "|" & strTxnNo & "|" & strBusnDt

                arrStrOP = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                If arrStrOP(0) = "-1" Then
                    arrStrOP = FnChkRtnDS(objTTDepr.FnXMLToDS(arrStrOP(1), ""), XMLstr)
                End If

            End If

            ' Result mapping: "-1" passes the XML through, "6" becomes P009, and a (2) of "0"
            ' passes the failure XML through. Anything else adds P019 for a view or V017 for a
            ' modify, with the rebuilt screen in (1).
            If arrStrOP(0) = "-1" Then
                arrStrMT(0) = "-1"
                arrStrMT(1) = arrStrOP(1)
            ElseIf arrStrOP(0) = "6" Then
                arrStrMT(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", _
                        objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                arrStrMT(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf arrStrOP(2) = "0" Then
                arrStrMT(0) = "0"
                arrStrMT(1) = arrStrOP(1)
            Else
                arrStrMT(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", _
                       objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", _
                       objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                arrStrMT(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            Return arrStrMT

        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a stored screen by the key HDU_PK_ID: "G" reads from drafts, "U" from the unauthorised
    ''' store, and "H" from the same store with the extra "*" argument. Successful loads go through
    ''' FnChkRtnDS, which replaces dsOM with the stored screen. A blank key or any failed load
    ''' returns a non-"-1" result with Err012, Err011 or Err013 for "G", "U" or "H".
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim dtTDtlTXML As System.Data.DataTable
            Dim dtTmTxn As System.Data.DataTable
            Dim StrArrHD(2) As String
            Dim StrArrOP(2) As String
            Dim dsTDtl As New DataSet
            Dim dsTmTxn As New DataSet
            Dim dtTCont As System.Data.DataTable
            Dim dtTContDef As System.Data.DataTable
            Dim strBusnDt As String
            Dim dtTRvrsingCust As System.Data.DataTable

            dtTmTxn = New DataTable(strTNameHdr)
            dtTCont = New DataTable("TBLCONTROL")
            dtTContDef = New DataTable("TBLCONTROLDEF")
            dtTDtlTXML = New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"

            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    StrArrHD = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If StrArrHD(0) = "-1" Then
                        StrArrHD = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrHD(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    StrArrHD = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If StrArrHD(0) = "-1" Then
                        StrArrHD = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrHD(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    StrArrHD = objUnAuth.FnGETUnAuth(strUnqID, strKeyID, "*")
                    If StrArrHD(0) = "-1" Then
                        StrArrHD = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrHD(1), ""), XMLstr, strOPRTN)
                    End If
                End If
            Else
                ' With no key, (1) is first set to the request XML, then replaced below by the
                ' rebuilt response carrying the error message.
                StrArrHD(0) = "0"
                StrArrHD(1) = XMLstr
            End If


            If StrArrHD(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", _
                                    objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", _
                                          objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", _
                                objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                StrArrHD(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return StrArrHD
        Catch Excep As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Writes the screen XML to the unauthorised store under strScrMVal and returns (0) "-1" on
    ''' success. A modify ("MC") updates an existing entry with ModBy and ModDt. When no entry
    ''' exists, and for every other tag, a new entry is inserted. If ParentMnuId is set, a parent
    ''' entry holding ParentXML is inserted first when missing, and the child is inserted only after
    ''' that insert succeeds.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, _
                                      ByVal Oprtn As String, ByVal OprBrID As String, _
                                      Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim StrArrUA(2) As String
            Dim StrArrUAChk(2) As String
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    'Code to check if the insert record is locked under unauth
                    StrArrUAChk = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' FnFetchFrmUnAuth "0" means no entry exists for this key. Any other result is
                    ' treated as an existing entry to update, and FnUpdateUnAuth's own result is
                    ' returned without normalising.
                    If StrArrUAChk(0) = "0" Then
                        'Code to check if the parent menu is there
                        'If Yes, then the same method has to be used with the parent menu
                        If _ParentMnuId <> "" Then
                            StrArrUAChk = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If StrArrUAChk(0) = "0" Then
                                'insert parent menu record in unauth
                                StrArrUAChk = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                'Insert record in unauth only if parent record is inserted successfully
                                If StrArrUAChk(0) = "-1" Then
                                    StrArrUAChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    ' Any insert result other than "-1" is normalised to "0", so
                                    ' FnSetMiscTran's check for "0" catches it.
                                    If StrArrUAChk(0) <> "-1" Then
                                        StrArrUAChk(0) = "0"
                                    End If
                                Else
                                    StrArrUAChk(0) = "0"
                                End If
                            Else
                                'insert record in unauth if parent menu is already available in unauth
                                StrArrUAChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If StrArrUAChk(0) <> "-1" Then
                                    StrArrUAChk(0) = "0"
                                End If
                            End If
                        Else
                            StrArrUAChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If StrArrUAChk(0) <> "-1" Then
                                StrArrUAChk(0) = "0"
                            End If
                        End If
                    Else
                        StrArrUAChk = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        StrArrUAChk = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If StrArrUAChk(0) = "0" Then
                            'insert parent menu record in unauth
                            StrArrUAChk = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            'Insert record in unauth only if parent record is inserted successfully
                            If StrArrUAChk(0) = "-1" Then
                                StrArrUAChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If StrArrUAChk(0) <> "-1" Then
                                    StrArrUAChk(0) = "0"
                                End If
                            Else
                                StrArrUAChk(0) = "0"
                            End If
                        Else
                            'insert record in unauth if parent menu is already available in unauth
                            StrArrUAChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If StrArrUAChk(0) <> "-1" Then
                                StrArrUAChk(0) = "0"
                            End If
                        End If
                    Else
                        'insert record in unauth
                        StrArrUAChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If StrArrUAChk(0) <> "-1" Then
                            StrArrUAChk(0) = "0"
                        End If
                    End If

                End If
            End With
            Return StrArrUAChk

        Catch Excep As Exception
            Throw
        End Try
    End Function

    'Function called to insert an Earlier modification as a Draft for a particular date
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            'Insert the XML into Draft and then returned the KeyID Generated
            Dim StrArrDR(2) As String
            Dim strXMlstr As String
            ' This local strKeyID hides the field of the same name, so saving a draft here leaves
            ' the field that FnSetMiscTran reads untouched.
            Dim strKeyID As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strXMlstr = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
            strTxnFlg = "Y"

            'strKeyID is stored from the SetDraft case. If it has a value, it means this is a modification 
            'of a Draft which needs to be handled
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts

                ' A blank HDU_PK_ID inserts a new draft keyed by strScrMVal. Otherwise the draft
                ' with that key is overwritten with the current screen.
                If strKeyID = "" Then
                    StrArrDR = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXMlstr, strUsrID, strLogDtTime)
                Else
                    StrArrDR = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strXMlstr, strUsrID, strLogDtTime)
                End If
            End With

            ' This method commits or rolls back its own transaction and closes the connection, and
            ' the caller's Finally then closes it again.
            If StrArrDR(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", _
                                 objTTDepr.FNReadResource("P005", strLang, "MSG"), "")

                StrArrDR(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", _
                                   objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                StrArrDR(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return StrArrDR
        Catch Excep As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes a stored record whose first cell holds a screen's XML, parses it and makes it the new
    ''' dsOM. The HDU_PK_ID from the request is kept, so later saves still know the draft or
    ''' unauthorised key. For "M", "U" and "H" the record status is written, with strScrMVal rebuilt
    ''' from the loaded screen for "U" and "H" and already set by FnFetchDetls for "M". An outer DS
    ''' with no tables or rows returns an array of Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim DsTmp As New DataSet
            Dim StrArrTmp(2) As String
            Dim strTmpKeyID As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTmpKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' Only the first column of the first row is read; any other stored columns are
                    ' ignored.
                    Dim strScrXML As String = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strScrXML, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet()
                            dsOM = DS.Copy()
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strTmpKeyID
                            StrArrTmp(0) = "-1"

                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                If strOPRTN = "U" Or strOPRTN = "H" Then
                                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                                End If
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")

                            End If

                            StrArrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            StrArrTmp(0) = "0"
                            StrArrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        StrArrTmp(0) = "0"
                        StrArrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return StrArrTmp
        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' TransactionDetails schema for the FAS records. It must be recreated before each
    ''' FnBuildFASRecs, because rows are written by index.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New DataSet()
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
        Catch Excep As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Builds one TransactionDetails row per grid row, with voucher type "CPV", an empty VchNo,
    ''' InitFrom "FAS", the session business date as AvalDt and the session currency as CyID.
    ''' TxnType is D for "Debit" and C otherwise, and both DrAmt and CrAmt are copied. The XML
    ''' becomes strFASRecs for the ledger insert.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try
            Dim drNewrow As DataRow
            Dim StrXML As String
            Dim n As Integer
            For n = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drNewrow = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(drNewrow)

                With DsFas.Tables(0).Rows(n)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "CPV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(n)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(n)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(n)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(n)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(n)("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(n)("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(n)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(n)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(n)("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                End With

            Next
            StrXML = objTTDepr.FnXMLInAttrFrmt(DsFas)

            Return StrXML
        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the Value from GetNextValue for strPurpose and branch, or Nothing when the reply has
    ''' no row. Unlike FnSetAutoNum, it makes no SetNextValue call.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsSeqLock, dsSeqLock1 As New DataSet
            Dim StrCrrVal As String

            With objSeqGen
                dsSeqLock = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsSeqLock.Tables.Count > 0 Then
                    If dsSeqLock.Tables(0).Rows.Count > 0 Then
                        StrCrrVal = dsSeqLock.Tables(0).Rows(0)("Value")
                        Return StrCrrVal
                    End If
                End If
            End With
        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Calls SetNextValue with strCurVal. It returns the reported Value when Changed is anything
    ''' but "0", and strCurVal itself otherwise.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsSeqLock, dsSeqLock1 As New DataSet
            Dim RtnVal As String

            With objSeqGen
                dsSeqLock1 = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsSeqLock1.Tables(0).Rows(0)("Changed") <> "0" Then
                    RtnVal = dsSeqLock1.Tables(0).Rows(0)("Value")
                    Return RtnVal
                Else
                    Return strCurVal
                End If
            End With

        Catch Excep As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Gets the next sequence value for strPurpose and branch, then calls SetNextValue with it. If
    ''' that reply has Changed "1", its Value is returned; otherwise the value first read is
    ''' returned, and an empty first reply gives Nothing. Group IDs, transaction IDs and BRDID
    ''' values all come from here.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)

        Try
            Dim dsSeqLock, dsSeqLock1 As New DataSet
            Dim StrCrrVal As String

            With objSeqGen
                dsSeqLock = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsSeqLock.Tables.Count > 0 Then
                    If dsSeqLock.Tables(0).Rows.Count > 0 Then
                        StrCrrVal = dsSeqLock.Tables(0).Rows(0)("Value")
                        dsSeqLock1 = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, StrCrrVal, strPurpose, "", strBrID), "")
                        If dsSeqLock1.Tables(0).Rows(0)("Changed") = "1" Then
                            Return dsSeqLock1.Tables(0).Rows(0)("Value")
                        Else
                            Return StrCrrVal
                        End If
                    End If
                End If
            End With
        Catch Excep As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Makes sure Tables(0) has a string column ItmName and writes ItmVal into every row. An empty
    ''' ItmVal leaves existing values alone and only adds the column if missing. DSet is ByRef, but
    ''' only its contents change.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            Dim n As Integer
            For n = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(n)(ItmName) = ItmVal
                End If
            Next
        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one HeaderDetail row describing the group for approval: menu ID as ScrID, branch,
    ''' strIGrp, business date, TxnSrc "MISCELLANEOUS TRANSACTION" and the creator. OprtnID,
    ''' SetlmntID and UIMapID are left empty. It reads strIGrp, so it needs FnBuildMiscTxnHdrDS to
    ''' have run first.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            dsApproval = New DataSet()
            Dim strXML As String
            Dim drNewrow As DataRow

            Dim arrStrOP(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dsApproval.Tables(0).Columns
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
            drNewrow = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(drNewrow)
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
        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For "N" and "NC" this sets evTASKNAME to "HideKeyFlds". strTaskName is Nothing, and Nothing
    ''' + "HideKeyFlds" gives "HideKeyFlds". The dataset passed in is returned unchanged, and inside
    ''' this method the parameter hides the dsOM field.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTaskName As String
        Try
            Dim strTaskNameDet As String
            strTaskNameDet = "INT_tMiscTxnDet"

            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskName + _
                                                                                    "HideKeyFlds")
            End If
            Return dsOM
        Catch excp As Exception
            Throw
        End Try
    End Function
#End Region


    Public Sub New()
        MyBase.new()
    End Sub
End Class
