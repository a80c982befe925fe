' Serves a miscellaneous transaction screen whose whole state travels as one XML document. Every
' public entry point parses that XML into dsOM and the environment collection ColnEntVar, builds a
' connection key from user, menu and date-time, opens a connection under that key and closes it in
' Finally. FnFetchFrmDB loads data for new, view, modify, draft and pending-approval modes.
' FnSetToDB and FnLSASMSG send confirm, approve and reject to FnSetMiscTran, drafts to FnSetDraft
' and print to Fnprint, and FnDeleteFrmDB removes a record. FnSetMiscTran stamps audit columns on
' a copy of the screen data, then runs the header, detail and ledger builders in a fixed order,
' because each builder reads identifiers and serial numbers left in instance fields by the one
' before it. Each save ends at a single commit or rollback.
Option Explicit On
Imports System.IO
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports

''' <summary>
''' Request state lives in instance fields that each public method overwrites from its incoming XML.
''' The private helpers read strOPRTN, strUnqID, strBrId, strMnuID and dsOM as they were left, so
''' they give correct results only when called after an entry point has filled those fields for the
''' current request.
''' </summary>
Public Class OM_MiscTrans_BRV

#Region "NameSpace Objects,Strings,Integers etc...."
    Dim objAdds As DAL_Address = New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objBL runs key-field and record validation and receives the screen captions and schema
    ''' before each use. objDAL runs this screen's selects and writes. Both receive strUnqID, the
    ''' key under which the entry point registered the open connection.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans_BRV
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_BRV
    ''' <summary>
    ''' Posts the ledger XML produced by FnBuildHdrDS and FnBuildDelXMl, together with the FAS XML
    ''' from FnBuildFASRecs and FnBuildFASDet. It also deletes ledger entries when a record is
    ''' deleted.
    ''' </summary>
    Dim objILP As New WELNONO.FAS.OM.clsInstLdgrPosting
    ''' <summary>
    ''' Opens, begins, commits, rolls back and closes database work by the string key passed in.
    ''' Every method here that touches the database passes the same strUnqID so that all calls share
    ''' one connection and transaction.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Number generator used by FnSetAutoNum, FnGenID and FnSetID. Each call is keyed by a purpose
    ''' string and a branch id.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Pending-approval store. It checks whether a menu needs approval and inserts, updates,
    ''' fetches, approves, rejects and deletes queued entries. Entries are identified by menu id
    ''' plus the key string held in strScrMVal.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store used by FnSetDraft to save drafts, by FnFetchHDU to read them back and by the GC
    ''' save path to delete them after posting.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim objReports As New WELNONO.DAL_Reports.DAL_Report
    ''' <summary>
    ''' Screen dataset filled by FuncGetXMLString. The code reads the tables INT_tMiscTxnHdr,
    ''' INT_tMiscTxnDet, TBLCONTROL, TBLCONTROLDEF and TBLOMTASK from it, each through row 0.
    ''' FnChkRtnDS replaces it wholesale with a stored copy. FuncSetXMLString serializes it back,
    ''' together with ColnEntVar, for every returned screen XML.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Environment variables parsed from the screen XML. FnRtnEntColValue reads them and
    ''' FnChngEntColValues writes them. Changes reach the client only because FuncSetXMLString
    ''' serializes this collection alongside dsOM.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Starts as en-US. Only Fnprint replaces it, with the browser language from the XML. The new
    ''' value then stays in place for every later call on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to Y whenever a method has begun, or treats itself as inside, a transaction. The Catch
    ''' blocks of FnSetMiscTran and FnSetDraft roll back only when it holds Y.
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
    ''' Connection and transaction key built by concatenation, with no separator, of user id, menu
    ''' id and log date-time. For example, user U1, menu M5 and date-time T9 give U1M5T9.
    ''' </summary>
    Dim strUnqID As String
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' TransactionDetails dataset, rebuilt by FnInitDSForFAS and filled by FnBuildFASRecs with one
    ''' row per grid line. It is only filled for auto-approved saves and for approvals.
    ''' </summary>
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim strTxnId As String
    Dim strFASDetXML As String
    ''' <summary>
    ''' Group id shared by all rows of one save. FnBuildMiscTxnHdrDS sets it, to a new number for NC
    ''' and GC or to the existing FASTxnID otherwise. The ledger builders and the NC/GC success path
    ''' read it afterwards.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' Header and detail ledger datasets. FnInitOwnHdrDS and FnInitOwnDetlDS recreate them.
    ''' FnBuildHdrDS, and after it FnBuildDelXMl, reuse them one row at a time.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    ''' <summary>
    ''' Output datasets for the transaction header and detail XML. FnInitializesDS recreates them
    ''' before each build, so rows from an earlier save on the same instance are not carried over.
    ''' </summary>
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    ''' <summary>
    ''' Single-row FASDet dataset, recreated by FnInitFASDS before each FnBuildFASDet call.
    ''' </summary>
    Dim dsFasDet As DataSet
    ''' <summary>
    ''' Built only by FnRtnXMLForApprvl.
    ''' </summary>
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS before any new numbers are assigned.
    ''' FnBuildHdrDS counts on from it.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Key of the record in the pending-approval and unauthorized stores, in the form
    ''' IBTNo|FASTxnID|BusnDt. For example, IBTNo 0 and FASTxnID 57 give 0|57| followed by the
    ''' business date.
    ''' </summary>
    Dim strScrMVal As String = ""

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied to objBL before validation. The
    ''' caller must set it before any entry point is used.
    ''' </summary>
    Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Captions copied to objBL and objILP before they validate or post. Messages they build read
    ''' them.
    ''' </summary>
    Property ScrXmlCaption() As String
        Get

            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

#End Region

    Private _ParentScrId As String
    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Private _ParentMnuId As String
    ''' <summary>
    ''' When not empty, FnSetUnAuthorize first queues an entry under this menu, using ParentXML as
    ''' its content, whenever no pending entry exists there yet, and only then queues the screen's
    ''' own entry.
    ''' </summary>
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Private _ParentXML As String
    ''' <summary>
    ''' XML stored for the parent menu entry that FnSetUnAuthorize creates when ParentMnuId is set.
    ''' </summary>
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    '' ''FnFetchFrmDB fetches the record pertaining to the txnid captured in the ScrXmlStr parameter.
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        ' Returns a three-slot array: slot 0 is -1 when the load succeeded and 0 otherwise, and
        ' slot 1 is the screen XML. The connection opened here is closed in Finally whichever path
        ' is taken, including a rethrown exception.
        Try

            Dim dsFAS As DataSet
            Dim dsData As DataSet
            Dim dsRecStat As DataSet
            Dim strRecStat() As String
            Dim strFASTxnID As String
            Dim strBusnDt As String
            Dim strIBTNo As String
            Dim RtnVal As String()
            Dim RtnFASVal() As String
            Dim TblValRtn() As String
            Dim OutputStr() As String
            OutputStr = New String(2) {}
            TblValRtn = New String(2) {}
            RtnFASVal = New String(2) {}
            RtnVal = New String(2) {}
            dsData = New DataSet
            ' Fills dsOM and ColnEntVar from the request. Everything below reads them, including
            ' FnView, which parses the same XML again.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")       ''Screen ID from XML
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")         'User ID from XML
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")   ''Operation Tag from XML
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")         'Menu id from XML
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")          'Log Date from XML
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCyId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")   ''Date Time from XML
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' The same key is rebuilt identically in every entry point, so a helper that receives
            ' strUnqID reaches the connection created just below.
            strUnqID = strUsrID & strMnuID & strLogDtTime                     'Unique id CREATED for connection 
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            ' Captions and schema must reach the BL layer before FnKeyFiledValdtion runs in either
            ' branch below.
            objBL.ScrXmlCaption = XMLCaption '' ''Setting captions to BL layer
            objBL.ScrXmlSchema = XMLSchema '' ''Setting captions to BL layer
            ' A blank IBTNo becomes 0. The N branch tests for 0 and every strScrMVal key embeds
            ' this value, so later lookups see 0 rather than an empty segment.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            ' N prepares a blank new record. V, M, G, U and H load an existing one through FnView.
            ' Any other code leaves OutputStr with empty slots, so the block after the Select is
            ' skipped.
            Select Case strOPRTN
                Case "N"
                    ' A new record carries FASTxnID 0 until FnSetMiscTran assigns the real group
                    ' id. The control's DrAmt starts equal to the header's instrument amount.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")     ''Hiding Key Field task 
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("InstrAmt")
                    ' Looks up the default GL head for this menu. On -1, the first grid template
                    ' row gets its transaction type, product, GL head, account and option type
                    ' from the first returned row. On any other result the screen goes back
                    ' unchanged with 0.
                    TblValRtn = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If TblValRtn(0) = "-1" Then
                        dsData = objTTDepr.FnXMLToDS(TblValRtn(1), "")
                        dsData.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsData.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsData.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsData.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsData.Tables("ITEMDET").Rows(0).Item("AcctID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("OptnTypeID") = dsData.Tables("ITEMDET").Rows(0).Item("OptiontypeId")
                        OutputStr(0) = "-1"
                        OutputStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        OutputStr(0) = "0"
                        OutputStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' When an IBT number is present, the result of the default lookup is replaced
                    ' by the key-field validation result. Only on -1 from that validation are the
                    ' IBT lines loaded.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        OutputStr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If OutputStr(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            ' Loads the IBT lines for this number and business date. The FASTxnID
                            ' and BusnDt columns are dropped before the rows are written into
                            ' TranDet_GrdXml in attribute format, so the grid receives only
                            ' line-level columns.
                            TblValRtn = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)
                            If TblValRtn(0) = "-1" Then
                                dsData = objTTDepr.FnXMLToDS(TblValRtn(1), "")
                                dsData.Tables(0).TableName = "ITEMDET"
                                dsData.Tables(0).Columns.Remove("FASTxnID")
                                dsData.Tables(0).Columns.Remove("BusnDt")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsData)
                                OutputStr(0) = "-1"
                                OutputStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                OutputStr(0) = "0"
                                OutputStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    Else
                        OutputStr(0) = "-1"
                        OutputStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' View, modify, draft, pending-approval and used-record modes all pass through
                ' FnView, which picks the source for each mode.
                Case "V", "M", "G", "U", "H"
                    OutputStr = FnView(XMLStr)
            End Select

            ' On success the output XML is parsed back into dsOM and ColnEntVar, because FnView
            ' can replace dsOM with a stored copy. FASTxnID is then read from the loaded record,
            ' not from the request.
            If OutputStr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(OutputStr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    dsRecStat = New DataSet
                    ' For every mode except N, the record's send-to-edit flag, last modifier and
                    ' last modified date are copied into the environment variables returned to the
                    ' screen. If this lookup does not return -1, those variables keep their
                    ' incoming values.
                    strRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If strRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strRecStat(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                OutputStr(0) = "-1"
                OutputStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return OutputStr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    '' ''FnLSASMSG is called in the page before saving the record into the database.
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Called before saving. For confirm, approve and reject codes it returns the
        ' FnFetchASLSRefNo result in slot 0 and the FASTxnID in slot 1 instead of screen XML.
        ' Draft and print codes behave as they do in FnSetToDB. Any other code returns three empty
        ' slots.
        Try

            Dim OutputStr As String()
            OutputStr = New String(2) {}
            Dim DBOutput() As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")       ''Screen ID from XML
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")         'User ID from XML
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")   ''Operation Tag from XML
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")         'Menu id from XML
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")          'Log Date from XML
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCyId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")   ''Date Time from XML
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID & strMnuID & strLogDtTime                     'Unique id CREATED for connection 
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption '' ''Setting captions to BL layer
            objBL.ScrXmlSchema = XMLSchema '' ''Setting captions to BL layer
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            Select Case strOPRTN

                Case "NC", "MC", "A", "GC", "R"
                    ' FASTxnID is passed as text, with the operating branch and the business date
                    ' from the environment.
                    OutputStr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    OutputStr(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    OutputStr = FnSetDraft(XMLStr)
                Case "P"
                    OutputStr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return OutputStr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "FnSetToDB function confirms,approve,rejects and saves the record"

    ''' <summary>
    ''' Set To DB 
    ''' </summary>
    public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Main save entry point. It parses the request, opens the keyed connection and dispatches
        ' on the operation code. The connection is closed in Finally even though FnSetDraft and
        ' Fnprint also close it themselves.
        Try

            Dim OutputStr As String()
            Dim DBOutPut As String()
            Dim DSERR As DataSet
            Dim DSERRDET As DataSet
            OutputStr = New String(2) {}
            DBOutPut = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")       ''Screen ID from XML
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")         'User ID from XML
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")   ''Operation Tag from XML
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")         'Menu id from XML
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")          'Log Date from XML
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCyId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")   ''Date Time from XML
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID & strMnuID & strLogDtTime  'Unique id CREATED for connection 
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption '' ''Setting captions to BL layer
            objBL.ScrXmlSchema = XMLSchema '' ''Setting captions to BL layer
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            ' NC, MC, A, GC and R go through FnConfirm to FnSetMiscTran. NF and GF save a draft. P
            ' prints. Any other code returns an array whose three slots are empty.
            Select Case strOPRTN

                Case "NC", "MC", "A", "GC", "R"
                    OutputStr = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    OutputStr = FnSetDraft(XMLStr)

                Case "P"
                    OutputStr = Fnprint(XMLStr, AllowOverride)
            End Select
            Return OutputStr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Deletes a record inside a single transaction. An exception rolls back in Catch before it
        ' is rethrown. Slot 1 of the result is always rebuilt screen XML carrying the accumulated
        ' messages.
        Try
            Dim DBOutPut() As String
            DBOutPut = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")       ''Screen ID from XML
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")         'User ID from XML
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")   ''Operation Tag from XML
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")         'Menu id from XML
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")          'Log Date from XML
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")   ''Date Time from XML
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTNameHdr = "INT_tMiscTxnHdr"
            strUnqID = strUsrID & strMnuID & strLogDtTime  'Unique id CREATED for connection 
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction starts before the operation code is checked. For D every path ends
            ' in the commit or rollback below.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.REPEATABLEREAD)
            objBL.ScrXmlCaption = XMLCaption '' ''Setting captions to BL layer
            objBL.ScrXmlSchema = XMLSchema '' ''Setting captions to BL layer

            ' Same IBTNo|FASTxnID|BusnDt key that FnSetMiscTran used when it queued the record, so
            ' FnDelUnAuthRecs finds that queued entry.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' When the approved check returns -1, the record is removed from the pending
                    ' store, then from the master tables, then from the ledger. Each step runs
                    ' only if the step before returned -1, so an early failure leaves DBOutPut(0)
                    ' at that step's result and the transaction rolls back.
                    DBOutPut(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If DBOutPut(0) = "-1" Then
                        DBOutPut = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If DBOutPut(0) = "-1" Then
                            DBOutPut = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If DBOutPut(0) = "-1" Then
                                ' CInt needs a numeric FASTxnID. A non-numeric value throws, and
                                ' Catch then rolls back the deletes already made.
                                DBOutPut = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), "", "Y")
                                If DBOutPut(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    DBOutPut(1) = StrErrMsg
                                Else
                                    StrErrMsg = DBOutPut(1)
                                    DBOutPut(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' If the approved check does not return -1, the record may still be
                        ' deleted when the send-to-edit check returns -1. This path removes the
                        ' pending entry and the master record but makes no ledger deletion.
                        DBOutPut(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If DBOutPut(0) = "-1" Then
                            DBOutPut = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If DBOutPut(0) = "-1" Then
                                DBOutPut = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If DBOutPut(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = DBOutPut(1)
                                    DBOutPut(0) = "0"
                                End If
                            End If
                        Else
                            ' Neither check passed, so V099 is added. DBOutPut(0) holds the
                            ' send-to-edit check result, which is not -1, so the rollback below
                            ' runs.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' Commit only when the last step of the chain returned -1. Any other value
                    ' rolls back the whole chain.
                    If DBOutPut(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            DBOutPut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return DBOutPut
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Slot 0 starts at -1, so A and R skip validation and go straight to FnSetMiscTran. NC, MC
        ' and GC first run record validation, and a 0 from it returns the validation output
        ' without saving.
        Try
            Dim OutputStr As String()
            OutputStr = New String(2) {}
            OutputStr(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                OutputStr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If OutputStr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    OutputStr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return OutputStr

        Catch
            Throw
        End Try
    End Function

    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)   ''''' Save (NC , GC , MC) Reject(R) Approval(A)
        ' Builds and writes the transaction for NC, GC, MC, A or R. It ends in a single commit or
        ' rollback and returns slot 0 as -1 or 0 with slot 1 as the screen XML. When Catch rolls
        ' back, it relies on strTxnFlg having been set as each branch began its transaction.
        Try
            Dim dsCrGls As DataSet
            Dim dsTranDet As DataSet
            Dim DBOutPut() As String
            Dim dsTranMst As DataSet
            Dim strGLHead2DeleteXML As String
            Dim strGLHEAD2AddXML As String
            Dim StrMiscTxnHdrXML As String
            Dim StrMiscTxnDetXML As String
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            DBOutPut = New String(2) {}
            Dim objRetVal() As String
            objRetVal = New String(2) {}
            Dim strApprvChk() As String
            strApprvChk = New String(2) {}
            Dim strOutFAS() As String
            Dim strVchType As String = ""
            Dim strMsgCode As String = ""
            Dim strFasXML As String = ""
            Dim strTmp As String
            Dim StrCrGrdDet As String
            Dim StrDrGrdDet As String
            Dim StrCrGrdHdr As String
            Dim StrDrGrdHdr As String
            ' Parsed again from the original request, so dsOM reflects the screen as submitted,
            ' not any state left by FnConfirm's validation.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Draft or pending-entry key from the screen. The GC path passes it to FnDeleteDraft
            ' after a successful posting.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            strFASDetXML = ""
            ' Key built from the incoming FASTxnID. NC and GC rebuild it after the insert, once
            ' strIGrp holds the new id.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' A copy, so the audit stamping and table removals below leave dsOM, which is returned
            ' to the screen, untouched.
            dsTranMst = dsOM.Copy()
            ' The grid lines travel as XML text in TBLCONTROL.TranDet_GrdXml. Every builder below
            ' takes its lines from dsTranDet.Tables(0).
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")

            ' FnAssignToDS and every builder read Tables(0) of dsTranMst. After these four removals
            ' the first remaining table must be the header table, so this depends on the table
            ' order in the screen XML.
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            ' New saves (NC and GC) ask whether the menu is in an approval cycle. With no cycle, 0
            ' comes back and the record is stamped approved by Auto and FAS postings are built at
            ' once. Otherwise it is stamped as awaiting edit, with no FAS XML.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strApprvChk = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                '' Checking Menu is in Approval cycle
                If strApprvChk(0) = "0" Then

                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)

                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")

                    ' FnBuildFASDet below takes FASTxnID from dsTranMst. That still holds the incoming
                    ' value, because strIGrp is only generated later by FnBuildMiscTxnHdrDS.
                    FnInitDSForFAS()
                    strFasXML = FnBuildFASRecs(dsTranMst, dsTranDet)

                    FnInitFASDS()
                    strFASDetXML = FnBuildFASDet(dsTranMst, dsTranDet)

                Else

                    ' FnAssignToDS skips empty values. These two calls only make sure the columns
                    ' exist: a value already sent in the header stays, and a newly added column
                    ' stays DBNull. For example, a header arriving with LSTAPPRVDBY X keeps X.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")

                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

                End If
                ' Creator columns are set for both NC and GC paths, whatever the approval outcome.
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then

                ' A modify records its modifier and date and is always left awaiting edit, so it
                ' goes back into the approval queue below.
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then

                ' Approval stamps the approver and date, then builds the FAS records, because only
                ' approved records are posted with FAS details here.
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)

                FnInitDSForFAS()
                strFasXML = FnBuildFASRecs(dsTranMst, dsTranDet)

                FnInitFASDS()
                strFASDetXML = FnBuildFASDet(dsTranMst, dsTranDet)

            End If


            ' Recreates the header, detail and both ledger datasets. FnBuildHdrDS adds a BRDID
            ' column that would clash on a second call without this reset.
            FnInitializesDS()
            ' Order matters. The header builder sets strIGrp. The detail builder fills dsMiscDet
            ' TxnIDs, writes serials back into dsTranDet and sets intFinVal. FnBuildHdrDS then
            ' reads all of these.
            StrMiscTxnHdrXML = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)

            StrMiscTxnDetXML = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)

            strGLHEAD2AddXML = FnBuildHdrDS(dsTranMst, dsTranDet)

            ' NC and GC insert a new record. The transaction begins only after every XML piece has
            ' been built.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then   ''For Saving

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                strTxnFlg = "Y"

                Dim strDraftNo As String = ""
                ' Passes the header and detail XML and the original request XML. Slot 1 of the
                ' result carries its messages.
                DBOutPut = objDAL.FnInsertMiscTran(strUnqID, StrMiscTxnHdrXML, StrMiscTxnDetXML, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)

                If DBOutPut(0) = "-1" Then
                    ' Rebuilt with the new group id, so the pending entry queued below and any
                    ' later lookup use the stored id, not the 0 placeholder.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                    ' The new id goes back into dsOM, so both the returned screen and the XML
                    ' queued for approval show the stored record.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Every grid line is marked U, so that if the returned screen is saved again
                    ' as a modify, these lines count as existing ones.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")

                    ' dsTranDet now holds the TxnInsGrpSlNo and TxnIDHdr values written by
                    ' FnBuildMiscTxnDetDS. Those values go back to the screen.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    StrErrMsg = DBOutPut(1)
                    ' P023 is added with strIGrp inserted as its parameter.
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")

                    objILP.ScrXmlCaption = XMLCaption

                    ' Ledger posting for the new record. The delete XML is empty. The FAS XML
                    ' strings are empty when the menu is in an approval cycle, because they were
                    ' built only on the auto-approve path.
                    DBOutPut = objILP.FnInsertInstLdgrEntry(strUnqID, strGLHEAD2AddXML, "", strFasXML, strFASDetXML, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    ' The draft is deleted only for GC and only after the ledger posting returned
                    ' -1. A 0 from the delete leaves DBOutPut(0) at 0, so the whole save rolls back.
                    If strOPRTN = "GC" And DBOutPut(0) = "-1" Then
                        DBOutPut = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If DBOutPut(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            DBOutPut(1) = StrErrMsg
                        End If
                    ElseIf DBOutPut(0) <> "-1" Then
                        StrErrMsg = DBOutPut(1)
                    End If
                Else
                    ' Insert failed. Its message is kept and the rollback below runs because
                    ' DBOutPut(0) is not -1.
                    StrErrMsg = DBOutPut(1)
                End If


            ElseIf strOPRTN = "MC" Then   ''''' For Modify and Update Records 

                Dim strGrdVal As String
                Dim strDelLdgrXML As String
                ' TranDet_DelRows holds bare row elements. Wrapping gives FnXMLToDS one root: a
                ' value such as <r .../> becomes <NewDataSet><r .../></NewDataSet>. FnBuildDelXMl
                ' then reuses the ledger datasets that FnBuildHdrDS left empty.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strGrdVal = ""
                    strDelLdgrXML = ""
                Else
                    strGrdVal = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strDelLdgrXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strGrdVal, ""))
                End If

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                strTxnFlg = "Y"

                ' The wrapped deleted-row XML is passed alongside the new header and detail XML,
                ' so the DAL sees both kept and removed lines.
                DBOutPut = objDAL.FnModifyMiscTran(strUnqID, StrMiscTxnHdrXML, StrMiscTxnDetXML, strGrdVal, strMnuID, strOPRTN, strLang, Xmlstr)
                If DBOutPut(0) = "-1" Then
                    StrErrMsg = DBOutPut(1)

                    ' The returned grid carries the serials and transaction ids assigned during
                    ' the build.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    ' strDelLdgrXML carries the WH entries for grid rows deleted during the modify. It is
                    ' empty when no rows were deleted.
                    DBOutPut = objILP.FnInsertInstLdgrEntry(strUnqID, strGLHEAD2AddXML, strDelLdgrXML, strFasXML, strFASDetXML, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' A posting failure leaves DBOutPut(0) other than -1, which makes the commit
                    ' check below roll back the modify.
                    If DBOutPut(0) <> "-1" Then
                        StrErrMsg = DBOutPut(1)
                    End If

                Else
                    StrErrMsg = DBOutPut(1)
                End If

            ElseIf strOPRTN = "R" Then  ''''' For Reject Records Through UnAuthorized

                ' Reject starts its transaction, then asks the pending store to reject the entry
                ' keyed by strScrMVal before the record itself is updated.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                strTxnFlg = "Y"
                objRetVal = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                ' When FnReject does not return -1, DBOutPut still holds its initial empty slots. The
                ' commit check below then sees no -1 and rolls back.
                If objRetVal(0) = "-1" Then

                    ' Writes the header and detail with Reject set to Y. The result decides the
                    ' commit.
                    DBOutPut = objDAL.FnRejectMiscTran(strUnqID, StrMiscTxnHdrXML, StrMiscTxnDetXML, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = DBOutPut(1)

                End If

            ElseIf strOPRTN = "A" Then    ''''' For Approve Records

                Dim strGrdVal As String
                strGrdVal = ""
                strMsgs = ""
                Dim objClsApprvl As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                objClsApprvl = objUnAuth
                ' Approval runs in its own transaction. FnApprove returns a status code, not just
                ' -1 or 0.
                strVchType = "BRV"
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                strTxnFlg = "Y"

                DBOutPut = objClsApprvl.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)

                ' Only code 1 posts the approval. Code 2 is turned into -1 so it commits with
                ' message P014. Codes 3, 4 and 5 leave DBOutPut(0) unchanged, so they roll back with
                ' their messages.
                If DBOutPut(0) = "1" Then

                    ' The approve write and the ledger posting run in sequence, and posting
                    ' happens only if the write returned -1.
                    DBOutPut = objDAL.FnApproveMiscTran(strUnqID, StrMiscTxnHdrXML, StrMiscTxnDetXML, strGrdVal, strMnuID, strOPRTN, strLang, Xmlstr)
                    If DBOutPut(0) = "-1" Then
                        StrErrMsg = DBOutPut(1)
                        objILP.ScrXmlCaption = XMLCaption
                        DBOutPut = objILP.FnInsertInstLdgrEntry(strUnqID, strGLHEAD2AddXML, "", strFasXML, strFASDetXML, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)  ''InstLdgrPosting
                    End If
                    If DBOutPut(0) = "-1" Then
                        strMsgs = ""
                        ' A third slot other than 0 from the posting is inserted as the parameter
                        ' of message P042, which is appended after the main message.
                        If DBOutPut(2) <> "0" Then
                            strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DBOutPut(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                        End If
                        ' The pending entry is removed last. DBOutPut(0) then holds the delete's
                        ' result, so P003 pairs with a commit and E002 with a rollback.
                        DBOutPut = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                        If DBOutPut(0) = "-1" Then
                            strMsgCode = "P003"
                        Else
                            strMsgCode = "E002"
                        End If

                    Else
                        StrErrMsg = DBOutPut(1)
                    End If
                ElseIf DBOutPut(0) = "2" Then
                    strMsgCode = "P014"
                    DBOutPut(0) = "-1"
                ElseIf DBOutPut(0) = "3" Then
                    strMsgCode = "P007"
                ElseIf DBOutPut(0) = "4" Then
                    strMsgCode = "V040"
                ElseIf DBOutPut(0) = "5" Then
                    strMsgCode = "P008"
                End If
                ' Appends the code chosen above, then the P042 message if one was prepared. With
                ' no code chosen, for example after a failed approve write, only the message
                ' already in StrErrMsg is kept.
                If Not strMsgCode = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' After a successful NC, GC or MC, the full dsOM XML is queued for approval. It
            ' includes the new FASTxnID and the updated grid. FnChkApprv returns -1 only when the
            ' menu needs approval. A modify is always queued, because it was saved awaiting edit.
            If DBOutPut(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                ' FnChkApprv overwrites DBOutPut. When the menu needs no approval and the
                ' operation is not MC, slot 0 is forced back to -1 so the save still commits.
                DBOutPut = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If DBOutPut(0) = "-1" Or strOPRTN = "MC" Then
                    ' The whole dsOM is queued, with the log date-time and user passed as the
                    ' modify date and modifier for an update of an existing entry.
                    DBOutPut = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' A 0 from queuing adds E002 and leaves DBOutPut(0) at 0, so the data written
                    ' above is rolled back with it.
                    If DBOutPut(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    DBOutPut(0) = "-1"
                End If
            End If
            ' This is the single commit point for every operation in this method. Any earlier
            ' failure only sets DBOutPut(0) and falls through to the rollback.
            If DBOutPut(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                ' objRetVal is reused here. For R it may still hold FnReject's values, but both
                ' slots are overwritten before return.
                objRetVal(0) = "-1"
                objRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                objRetVal(0) = "0"
                objRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return objRetVal   ''returning array of strings containing flag,XML and error message

        Catch
            ' Rolls back only when a transaction was begun. An exception before any Begin is
            ' rethrown without a rollback call.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    '' ''Build MiscTxnHdr data set 

    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Produces the one-row MiscTxnHdr XML in attribute format and sets strIGrp, which every
        ' later builder and the success path read.
        Try
            Dim dRow As DataRow
            Dim CrtdRecord As DataSet
            Dim dsGetID As DataSet
            dsGetID = New DataSet
            CrtdRecord = New DataSet
            ' Relies on FnInitMiscHdrDS having just created an empty table, so Rows(0) below is
            ' this new row.
            dRow = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(dRow)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' NC and GC draw a new group id from the IGRP sequence for this branch. MC, A and
                ' R reuse the FASTxnID already on the header, so approvals and rejects address the
                ' stored record.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                CrtdRecord = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If
            ' FASTxnID and InsGrpID both take strIGrp. JVNo and TxnID are written empty, and
            ' OprBrID is the branch from the environment.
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
            ' The dataset and table names are set just before serialization because they become
            ' the element names in the XML passed to the DAL.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim StrXml As String
            StrXml = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return StrXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    '' ''Build MiscTxnDet data set

    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Produces the MiscTxnDet XML, one row per grid line. It also writes the new serials and
        ' transaction ids back into dsTranDet, which is how they reach the screen and
        ' FnBuildHdrDS.
        Try

            Dim dRow As DataRow
            Dim dsoprid As DataSet
            Dim dsBusnfl As DataSet
            Dim dsDelDet As DataSet
            Dim DsMaster As DataSet
            Dim i As Integer
            Dim n As Integer
            Dim p As Integer
            Dim intIGSlNo As Integer
            Dim strGLHeadID As String
            Dim strOprID As String
            Dim strTxnType As String
            Dim strClntID As String
            Dim strPrdID As String
            Dim dsKeyDet As DataSet
            Dim strPrdType As String
            Dim strOprtnID As String
            Dim strXml As String
            dsDelDet = New DataSet
            dsBusnfl = New DataSet
            dsoprid = New DataSet
            intIGSlNo = 0
            Dim intInsGrpSlNo As Integer = 0
            ' Finds the highest serial already used among grid lines. Blank serials are skipped,
            ' and a non-blank, non-numeric one makes CType throw.
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) <> "" Then
                    If CType(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"), Int32) > intInsGrpSlNo Then
                        intInsGrpSlNo = CType(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"), Int32)
                    End If
                End If
            Next
            i = 0
            ' Deleted lines count too, so a new line never reuses a removed line's serial. For
            ' example, kept serials 1 and 3 and a deleted 4 give a maximum of 4.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDelDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"), "")
                For i = 0 To dsDelDet.Tables(0).Rows.Count - 1
                    If CType(dsDelDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"), Int32) > intInsGrpSlNo Then
                        intInsGrpSlNo = CType(dsDelDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"), Int32)
                    End If
                Next
            End If
            ' intFinVal keeps the maximum from before any assignment. FnBuildHdrDS counts on from
            ' it.
            intFinVal = intInsGrpSlNo
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dRow = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dRow)
                strPrdID = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                ' On the first line only, a non-empty BOID supplies the operation id directly. The
                ' credit lookup still runs so that its second table can give the product type.
                If i = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        dsoprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    Else
                        If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                            dsoprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                            strOprID = dsoprid.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsoprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            strOprID = dsoprid.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        dsoprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsoprid.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsoprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsoprid.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If
                ' The product type comes from the second table of the operation lookup. It decides
                ' the sequence purpose for new transaction ids.
                strPrdType = dsoprid.Tables(1).Rows(0).Item("PrdType")
                ' Looks up the operation detail for this product, GL head, direction (D or C),
                ' operation and option type. Row 0 of its first table supplies OptnType and OptnId
                ' below.
                dsBusnfl = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(i)
                    ' Blank serials are numbered on from the maximum. With a maximum of 4, two
                    ' blank lines get 5 and then 6, and each number is also written into the grid
                    ' row.
                    If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intInsGrpSlNo + 1
                        dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = intInsGrpSlNo + 1
                        intInsGrpSlNo = intInsGrpSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")
                    End If
                    ' A line without a transaction id gets a new one from the sequence named by
                    ' the product type followed by TXN for this branch. The id is stored in the
                    ' grid, so a later modify keeps it.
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

                    .Item("OprID") = strOprID
                    .Item("OptnType") = dsBusnfl.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnfl.Tables(0).Rows(0).Item("OptnId")
                    ' Debit lines store D and their DrAmt, and every other line stores C and its
                    ' CrAmt. For example, a Debit line with DrAmt 100 and CrAmt 0 gives TxnAmt
                    ' 100.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC marks every line NI. Other operations pass on the grid's own status, for
                    ' example U set after a first save, or MI or NI on lines added later.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus")
                    End If
                End With
            Next
            dsMiscDet.DataSetName = "NewDataSet"
            ' Serialized under the table name MiscTxndet, with a lowercase d, which is the element
            ' name the DAL receives.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strXml = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    '' ''Build header data set(dsownhdr)

    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds the ledger XML: for each grid line one Ledger element holding a HeaderLdgr row
        ' and its DetailLdgr row. It reads strIGrp, intFinVal and dsMiscDet TxnIDs left by the two
        ' builders before it, so it must run after them.
        Dim dRow As DataRow
        Dim CrtdRecord As DataSet
        Dim strCridtsaccount As String
        Dim dsoprid As DataSet
        Dim dsOprnId As DataSet
        Dim dsacctfl As DataSet
        Dim dsDroprid As DataSet
        Dim dsDroprnId As DataSet
        Dim dsBusnfl As DataSet
        Dim dsacctType As DataSet
        Dim dsKeyDet As DataSet
        Dim dsDelDet As DataSet
        Dim i As Integer
        Dim numGrpsLno As Integer
        Dim n As Integer
        Dim strClntId As String
        Dim strClntType As String
        Dim strOptnType As String
        Dim strName As String
        Dim strPrdID As String
        Dim struserid As String
        Dim strTxnType As String
        Dim m As Integer
        Dim strGLHeadID As String
        Dim strOprID As String
        Dim j As Integer
        Dim PrdID As String
        Dim j1 As Integer
        Dim strXml As String
        Dim strPrdType As String
        Dim DsAcctDet As DataSet
        Dim strAcctId As String
        Try
            i = 0
            DsAcctDet = New DataSet
            dsoprid = New DataSet
            dsOprnId = New DataSet
            dsacctfl = New DataSet
            dsDroprid = New DataSet
            dsDroprnId = New DataSet
            dsBusnfl = New DataSet
            dsacctType = New DataSet
            CrtdRecord = New DataSet
            dsKeyDet = New DataSet
            dsDelDet = New DataSet
            ' New ledger serials count on from the maximum found by FnBuildMiscTxnDetDS.
            numGrpsLno = intFinVal
            ' Adding BRDID needs the fresh dsOwnDet from FnInitOwnDetlDS. Adding it a second time
            ' to the same table throws a duplicate-name exception.
            dsownDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))

            ' Each pass adds one header row and one detail row at index i, which stays 0,
            ' serializes them, then removes both rows. The datasets are therefore empty between
            ' passes, and again after the loop.
            For j = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dRow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dRow)
                strPrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                ' Credit and debit operation lookups for the product, then the operation-id
                ' lookups by type. The credit product lookup also supplies the product type
                ' through its second table.
                dsoprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                dsDroprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                dsOprnId = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDroprnId = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsoprid.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(i)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(j).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Row j of dsMiscDet must be the line built from the same grid row j, so the
                    ' two builders have to iterate over dsTranDet in the same order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(j).Item("TxnID")
                    .Item("FASTxnID") = strIGrp

                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(j).Item("TTNDAcctlsas")
                    ' A credit line gets the credit operation type and a debit line the debit
                    ' type. A non-empty BOID on the line overrides the looked-up operation id.
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsoprid.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsDroprid.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")

                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")

                    ' NC and GC copy creation and approval columns. MC maps lines marked MI or NI
                    ' to inserts and others to updates. A uses the approver and approval date as
                    ' creation values.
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
                        If dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI" Then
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
                    ' HdrUnqID pairs a header row with its detail row inside the Ledger element.
                    ' The first line gets 1, the second 2.
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(j).Item("TxnCyID")
                    .Item("HdrUnqID") = j + 1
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
                ' strXml starts as Nothing, which & treats as empty. Each Ledger element opens
                ' here and closes after its detail row is appended.
                strXml = strXml & "<Ledger>" & "<NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                Dim drow1 As DataRow
                drow1 = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drow1)
                PrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(j).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                ' The operation id just written to the header row, looked-up or BOID, drives the
                ' option and settlement lookup for the detail row.
                strOprID = dsownHdr.Tables(0).Rows(i).Item("OprID")
                dsBusnfl = objDAL.FnFetchBusnsOprtnDet(strUnqID, PrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(i)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnfl.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnfl.Tables(0).Rows(0).Item("OptnName")
                    ' Here OptnID takes the line's GL head id, while FnBuildDelXMl uses the option
                    ' id returned by the lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                    .Item("SetlmntID") = dsBusnfl.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnfl.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(j).Item("DrAmt"), dsTranDet.Tables(0).Rows(j).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(j).Item("TxnID")
                    .Item("FASTxnID") = strIGrp

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' Only lines whose product type is BRS and which are new (MI or NI) receive a
                    ' BRDID from the BRS sequence for this branch.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(j).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' If the first grid line has a BOID, every later line uses that BOID as its
                    ' contra operation. The first line, and all lines when there is no BOID, use
                    ' the opposite direction's operation id: a credit line gets the debit id.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If j <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDroprnId.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                            End If

                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDroprnId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                        End If

                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    ' Instrument type, number, cheque number, date and drawee details come from
                    ' the header and go only on debit lines. Credit lines get empty strings.
                    .Item("InstrTyp") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(j).Item("ValueDt")
                    .Item("AvailDt") = ""

                    .Item("Narration") = dsTranDet.Tables(0).Rows(j).Item("Narration")

                    .Item("HdrUnqID") = j + 1
                    ' A serial that is exactly one space is numbered from intFinVal upwards. Any
                    ' other value, including an empty one, is copied as it is.
                    If dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = numGrpsLno + 1
                        numGrpsLno = numGrpsLno + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strXml = strXml & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strXml = strXml & "</NewDataSet></Ledger>"
                ' Removing the rows keeps each pass's XML to one header and one detail row, and
                ' leaves the datasets empty for FnBuildDelXMl.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            ' With no grid lines the loop never runs and Nothing is returned.
            Return strXml

        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Builds Ledger elements with status WH for grid lines deleted during a modify, in the
        ' same shape as FnBuildHdrDS. It reuses dsOwnHdr and dsOwnDet, which must already exist,
        ' including the BRDID column, and be empty.
        Try
            Dim dRow As DataRow
            Dim CrtdRecord As DataSet
            Dim strCridtsaccount As String
            Dim dsoprid As DataSet
            Dim dsOprnId As DataSet
            Dim dsacctfl As DataSet
            Dim dsDeldet As DataSet
            Dim dsEmpIDdet As DataSet
            Dim dsDroprid As DataSet
            Dim dsDroprnId As DataSet
            Dim dsBusnfl As DataSet
            Dim dsKeyDet As DataSet
            Dim i As Integer
            Dim numGrpsLno As Integer
            Dim n As Integer
            Dim strClntId As String
            Dim strName As String
            Dim strPrdID As String
            Dim struserid As String
            Dim strTxnType As String
            Dim j As Integer
            Dim PrdID As String
            Dim strGLHeadID As String
            Dim strOprID As String
            Dim intbrdid As String
            Dim strXml As String
            i = 0
            dsoprid = New DataSet
            dsOprnId = New DataSet
            dsacctfl = New DataSet
            dsEmpIDdet = New DataSet
            dsDroprid = New DataSet
            dsDroprnId = New DataSet
            dsBusnfl = New DataSet
            dsKeyDet = New DataSet
            dsDeldet = New DataSet
            Dim strPrdType As String

            ' One pass per deleted line. Each pass serializes one header and one detail row, then
            ' removes them, keeping index i at 0.
            For j = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dRow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dRow)
                strPrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                dsoprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                dsDroprid = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                dsOprnId = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsDroprnId = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsoprid.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(i)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(j).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(j).Item("AcctID")

                    .Item("OprBrID") = strBrId
                    ' Deleted lines keep their stored ids: TxnID from the line's TxnIDHdr and
                    ' FASTxnID from the header. InsGrpID still uses strIGrp set by the header
                    ' builder.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp

                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsoprid.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(j).Item("BOID")) = "" Then
                            .Item("OprID") = dsDroprid.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(j).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")

                    ' WH is the status posted for removed lines. HdrUnqID is left empty here,
                    ' unlike the 1-based pairing used in FnBuildHdrDS.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(j).Item("TxnCyID")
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
                strXml = strXml & "<Ledger>" & "<NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                Dim drow1 As DataRow
                drow1 = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drow1)
                PrdID = dsTranDet.Tables(0).Rows(j).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(j).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(j).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(i).Item("OprID")

                dsBusnfl = objDAL.FnFetchBusnsOprtnDet(strUnqID, PrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(i)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnfl.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(j).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnfl.Tables(0).Rows(0).Item("OptnName")

                    ' OptnID comes from the option lookup rather than from the GL head id.
                    .Item("OptnID") = dsBusnfl.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnfl.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnfl.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(j).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(j).Item("DrAmt"), dsTranDet.Tables(0).Rows(j).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(j).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"

                    .Item("TokenNo") = 0
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If j <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsDroprnId.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                            End If

                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsDroprnId.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnId.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    .Item("InstrTyp") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = ""
                    .Item("AvailDt") = ""

                    .Item("Narration") = dsTranDet.Tables(0).Rows(j).Item("Narration")
                    .Item("HdrUnqID") = ""

                    ' The ledger serial is the deleted line's own TxnInsGrpSlNo, so no new numbers
                    ' are drawn.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(j).Item("TxnInsGrpSlNo")

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType

                End With
                dsOwnDet.DataSetName = "NewDataSet"

                strXml = strXml & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strXml = strXml & "</NewDataSet></Ledger>"

                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next

            Return strXml
        Catch
            Throw
        End Try
    End Function


    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        ' Returns a new dataset with the same schema as dsTranDet, holding only the rows of its
        ' first table whose TxnType equals the given value.
        Dim dsLNewDS As New DataSet
        Dim dsoutputXML As New DataSet
        Dim LtblNames As New DataTable
        Dim drnewrow As DataRow
        Dim Obj As Object
        Dim drArrayFiltered() As Object

        Dim item() As Object
        Dim LJ As Integer
        Dim strdsssss As String

        drnewrow = LtblNames.NewRow

        ' The schema is copied by serializing it and reading it into an empty dataset, so the
        ' result has the columns but none of the rows.
        dsoutputXML = dsTranDet.Copy

        strdsssss = dsoutputXML.GetXmlSchema.ToString
        Obj = New System.IO.StringReader(strdsssss)

        dsLNewDS.ReadXmlSchema(Obj)

        If dsoutputXML.Tables(0).DefaultView.Count <> 0 Then

            LtblNames = dsoutputXML.Tables(0).Copy
        End If

        ' The filter value goes inside single quotes in the Select expression. For example, Debit
        ' selects rows with TxnType = 'Debit'.
        drArrayFiltered = dsoutputXML.Tables(0).Select("TxnType = '" & strFilterTyp & "'")


        For LJ = 0 To drArrayFiltered.Length - 1 Step 1


            item = drArrayFiltered(LJ).ItemArray
            ' LoadDataRow with False adds each matching row's values without accepting changes.
            dsLNewDS.Tables(0).LoadDataRow(item, False)


        Next

        Return dsLNewDS
    End Function

    Private Function FnInitializesDS()
        ' Resets the four datasets used by the header, detail and ledger builders. It must run
        ' before FnBuildMiscTxnHdrDS in each save.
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
        ' Defines the HeaderLdgr columns, all of them strings. The builders fill them by name, and
        ' the column set becomes the attribute set of each header element in the ledger XML.
        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            Dim dcColNames As DataColumnCollection
            dcColNames = dsOwnHdr.Tables(0).Columns
            With dcColNames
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

    Private Function FnInitOwnDetlDS()
        ' Defines the DetailLdgr columns. TokenNo is the only non-string column, Int32, which is
        ' why the builders assign it the number 0. BRDID is not here and is added later by
        ' FnBuildHdrDS.
        Try

            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            Dim dcColNames As DataColumnCollection
            dcColNames = dsOwnDet.Tables(0).Columns
            With dcColNames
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
                .Add("InstrTyp", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TXTMICRNO", Type.GetType("System.String"))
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

    Private Function FnInitMiscHdrDS()
        ' Defines the MiscTxnHdr columns. The ApprvdDt and ApprvdBy columns are declared but never
        ' filled by FnBuildMiscTxnHdrDS, so they serialize as null.
        Try

            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim dcColNames As DataColumnCollection
            dcColNames = dsMiscHdr.Tables(0).Columns
            With dcColNames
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
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnInitMiscDetDS()
        Try
            ' Defines the MiscTxnDet columns, all strings, including the numeric serial and amount
            ' that FnBuildMiscTxnDetDS assigns.
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            Dim dcColNames As DataColumnCollection
            dcColNames = dsMiscDet.Tables(0).Columns
            With dcColNames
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

    Private Function FnInitFASDS()
        ' Defines the single-table FASDet layout that FnBuildFASDet fills with one row.
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            Dim dcColNames As DataColumnCollection
            dcColNames = dsFasDet.Tables(0).Columns
            With dcColNames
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

    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Returns one FASDet row in attribute format: branch, business date, user, log date (not
        ' date-time) and the FASTxnID currently on dsTranMst.
        Try
            Dim des As DataSet
            Dim dr As DataRow
            Dim strSrl As String
            dr = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(dr)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            strSrl = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strSrl
        Catch
            Throw
        End Try
    End Function

    '' ''FnView is called in ScrXML and it is used to retrieve the values based on the Txnid selected in the list page.
    Private Function FnView(ByVal XMLStr As String) As String()
        ' strOPRTN was set by the calling entry point. V and M pass key-field validation before
        ' details are loaded, while G, U and H read from the draft, pending or used-record stores.
        Try
            Dim str_dbret() As String
            str_dbret = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    str_dbret = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If str_dbret(0) = "-1" Then
                        str_dbret = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H" '' For edit mode and Used Rec 
                    str_dbret = FnFetchHDU(XMLStr)
            End Select
            Return str_dbret
        Catch
            Throw
        End Try
    End Function

    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        ' Prints a voucher list report. It validates the screen unless AllowOverride is set, fills
        ' report parameters from the report definition, stores the report URL in TBLCONTROLDEF.URL
        ' and adds P010 with the record number. With no Catch, exceptions propagate after Finally.
        Dim dsRptParam As DataSet
        Dim dsGLParam As DataSet
        Dim dsDBase As DataSet
        Dim strQry As String
        Dim varRef As String
        Dim strField As String
        Dim strTblName As String
        Dim tmpSplit() As String
        Dim CoreAcctNo() As String
        Dim strURL As String
        Dim ValRet() As String
        ValRet = New String(2) {}
        CoreAcctNo = New String(2) {}
        Dim strSecName As String
        Dim SecValType As String
        Dim DBOutput() As String
        tmpSplit = New String(3) {}
        Dim strParamTblNm() As String
        Dim VRef As String
        Dim TblValRtn() As String
        Dim ReportId As String
        Dim dsRepLst As DataSet
        VRef = ""
        Dim Prmval() As String
        Dim strOprBrID As String
        dsDBase = New DataSet
        dsGLParam = New DataSet
        dsRepLst = New DataSet
        TblValRtn = New String(2) {}
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")       ''Screen ID from XML
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")         'User ID from XML
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")   ''Operation Tag from XML
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")         'Menu id from XML
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")          'Log Date from XML
            ' Replaces strLang with the browser language, which then holds for the rest of this
            ' instance's life.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")      'Users Browser Language 
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' strUnqID is not rebuilt here. The value set by the calling entry point is reused.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ReportId = "VchrLst"
            Dim strOMXml As String
            ' Serialized screen passed to the rule validation below.
            strOMXml = objTTDepr.FnDSToXML(dsOM)

            Dim dsR As New DataSet
            ' The second column of the TBLCONTROL row holds XML that is parsed into a table. That
            ' table must have at least two rows, because both row 0 and row 1 are filled
            ' identically below.
            dsR = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(1), "")
            dsR.Tables(0).TableName = "TBLCONTROL"
            dsR.Tables(0).Columns.Add("VchrDt")
            dsR.Tables(0).Columns.Add("VchrType")
            dsR.Tables(0).Columns.Add("FromDate")
            dsR.Tables(0).Columns.Add("OptionType")
            dsR.Tables(0).Columns.Add("ToDate")
            dsR.Tables(0).Columns.Add("FromNo")
            dsR.Tables(0).Columns.Add("ToNo")

            dsR.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsR.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsR.Tables(0).Rows(0).Item("FromDate") = ""
            dsR.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsR.Tables(0).Rows(0).Item("ToDate") = ""
            dsR.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsR.Tables(0).Rows(0).Item("ToNo") = ""

            dsR.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsR.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsR.Tables(0).Rows(1).Item("FromDate") = ""
            dsR.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsR.Tables(0).Rows(1).Item("ToDate") = ""
            dsR.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsR.Tables(0).Rows(1).Item("ToNo") = ""

            ' With AllowOverride set, validation is skipped by assuming -1.
            If AllowOverride <> True Then
                ValRet = objbr.FnBrValidation(strMnuID, strOMXml, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                ValRet(0) = "-1"
            End If

            ' CDbl needs a numeric code. A 0 returns the validation result as it is, and any other
            ' value carries on to report generation.
            If (CDbl(ValRet(0)) = 0) Then

            Else
                ValRet(0) = "-1"
                ValRet = objReports.FnGetParamByOrder(strUnqID, ReportId)

                If ValRet(0) = "-1" Then
                    dsRptParam = objTTDepr.FnXMLToDS(ValRet(1), "")
                    Dim strParamNms() As String
                    ' Three arrays sized to the number of report parameters, one entry per
                    ' parameter row, in the order FnGetParamByOrder returns them.
                    ReDim strParamNms(dsRptParam.Tables(0).Rows.Count - 1)
                    Dim strfldLoc() As String
                    ReDim strfldLoc(dsRptParam.Tables(0).Rows.Count - 1)
                    ReDim strParamTblNm(dsRptParam.Tables(0).Rows.Count - 1)
                    Dim i As Integer
                    For i = 0 To dsRptParam.Tables(0).Rows.Count - 1
                        strParamNms(i) = dsRptParam.Tables(0).Rows(i).Item("ParameterName")
                        strParamTblNm(i) = dsRptParam.Tables(0).Rows(i).Item("ParamTblName")
                        strfldLoc(i) = dsRptParam.Tables(0).Rows(i).Item("ParameterField")
                        strSecName = dsRptParam.Tables(0).Rows(i).Item("ParamSection")

                        ' Each parameter becomes Name=Value. Section D reads a field from the
                        ' built table, H an environment variable, X the empty VRef and V the
                        ' stored ParamValue. For example, D on field FromDate gives Name=Null,
                        ' because FromDate was set empty.
                        If strSecName = "D" Then

                            strParamNms(i) = strParamNms(i) & "=" & FnGetFldValues(dsR, strParamTblNm(i), strfldLoc(i))
                        ElseIf strSecName = "H" Then
                            strParamNms(i) = strParamNms(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strfldLoc(i))
                        ElseIf strSecName = "X" Then
                            strParamNms(i) = strParamNms(i) & "=" & VRef
                        ElseIf strSecName = "V" Then
                            strParamNms(i) = strParamNms(i) + "=" + dsRptParam.Tables(0).Rows(i).Item("ParamValue")
                        End If
                    Next

                    ' The connection is closed before the report is generated. ViewReport gets the
                    ' key, the report id, the user and the parameter list.
                    objTxn.FuncCloseConnection(strUnqID)
                    strURL = objViewReport.ViewReport(strUnqID, ReportId, strUsrID, strParamNms, Nothing, Nothing)

                    ValRet(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL

                    varRef = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & varRef, "")

                    ValRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' When the parameter list cannot be read, V002 is returned with slot 0 set to
                    ' 0.
                    ValRet(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    ValRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return ValRet
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        ' Returns the named field from row 0 of the first table whose name matches. A blank value
        ' becomes the text Null, and when no table matches, the function returns Nothing.
        Dim strFldval As Object
        Dim TblInd As Integer
        Try
            For TblInd = 0 To Ds.Tables.Count - 1
                If Ds.Tables(TblInd).TableName = TableName Then
                    strFldval = Ds.Tables(TblInd).Rows(0).Item(FieldName)
                    If Len(Trim(strFldval)) = 0 Then
                        strFldval = "Null"
                    End If
                    Return strFldval
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    '' ''FnFetchDetls is called in ScrXML and it is used to retrieve the values based on the Txnid selected in the list page.
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        ' Loads a record for V or M. View reads it from the database into the grid. Modify loads
        ' the pending copy from the unauthorized store. The status codes are then mapped to a
        ' two-slot result with messages.
        Try
            Dim OutputStr() As String
            Dim dsViewData As DataSet
            Dim strVchNo As String
            Dim strIBTNO As String
            Dim strTxnID As String
            Dim strBusnDt As String
            OutputStr = New String(2) {}
            dsViewData = New DataSet
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' Set to Y even though no transaction is begun in this method.
                strTxnFlg = "Y"
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If
                ' IBTNo, FASTxnID and BusnDt form the key used both for the select and for
                ' strScrMVal.
                strIBTNO = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                strTxnID = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                ' strVchNo is passed without a value, together with a fixed 0 as the last
                ' argument.
                OutputStr = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strTxnID, strVchNo, strBusnDt, "0")

                If OutputStr(0) = "-1" Then
                    ' The view path formats the rows for the grid, dropping FASTxnID and BusnDt.
                    ' It then refreshes the record-status environment variables with flags Y and N
                    ' before serializing.
                    If strOPRTN = "V" Then
                        dsViewData = objTTDepr.FnXMLToDS(OutputStr(1), "")
                        dsViewData.Tables(0).TableName = "ITEMDET"
                        dsViewData.Tables(0).Columns.Remove("FASTxnID")
                        dsViewData.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsViewData)
                        strScrMVal = strIBTNO & "|" & strTxnID & "|" & strBusnDt
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        OutputStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And OutputStr(0) = "-1" Then
                        strScrMVal = strIBTNO & "|" & strTxnID & "|" & strBusnDt
                        OutputStr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If OutputStr(0) = "-1" Then
                            OutputStr = FnChkRtnDS(objTTDepr.FnXMLToDS(OutputStr(1), ""), XMLstr, "")
                        End If
                    Else
                        ' For an operation other than V or M, slot 2 is set to 0, so the mapping
                        ' below returns the V038 message as it is.
                        OutputStr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        OutputStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        OutputStr(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And OutputStr(0) = "0" Then
                    strScrMVal = strIBTNO & "|" & strTxnID & "|" & strBusnDt
                    OutputStr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If OutputStr(0) = "-1" Then
                        OutputStr = FnChkRtnDS(objTTDepr.FnXMLToDS(OutputStr(1), ""), XMLstr, "")
                    End If
                End If
                Dim str_RetVal() As String
                str_RetVal = New String(2) {}
                ' -1 passes through. Code 6 gives P009. A third slot of 0 passes the existing
                ' message through. Anything else gives P019 for view or V017 for modify.
                If OutputStr(0) = "-1" Then
                    str_RetVal(0) = "-1"
                    str_RetVal(1) = OutputStr(1)
                ElseIf OutputStr(0) = "6" Then
                    str_RetVal(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    str_RetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf OutputStr(2) = "0" Then
                    str_RetVal(0) = "0"
                    str_RetVal(1) = OutputStr(1)
                Else
                    str_RetVal(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    str_RetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return str_RetVal
            End With
        Catch
            Throw
        End Try
    End Function

    '' ''FnFetchHDU fetches form unauthorize or from draft or from Used tables based the strkeyid and strtxnid.
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        ' Loads a screen saved as a draft (G) or pending approval (U). It returns the stored
        ' screen through FnChkRtnDS, or slot 0 other than -1 with an error message chosen by
        ' operation.
        Try
            With objXMLMsg
                Dim strstatus() As String
                Dim strOprtnArr() As String
                strstatus = New String(2) {}
                strOprtnArr = New String(2) {}
                Dim dsBh As New DataSet
                Dim dsData As New DataSet
                Dim thdr As New DataTable(strTNameHdr)
                Dim tctrol As New DataTable("TBLCONTROL")
                Dim dtOMtask As New DataTable("TBLCONTROLDEF")
                Dim StrTxndet As New DataTable("FAS_tDayTrans")
                Dim strPostDate As String
                Dim strBrNo As String
                Dim VTable() As DataRow
                Dim VTable_BR() As DataRow
                .FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' HDU_PK_ID identifies the stored draft or pending entry. When it is empty, the
                ' request XML is returned with slot 0 set to 0.
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strTxnFlg = "Y"
                If strKeyID <> "" Then
                    If strOPRTN = "G" Then
                        ' A draft is parsed and, through FnChkRtnDS, becomes dsOM while keeping
                        ' the current HDU_PK_ID.
                        strstatus = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If strstatus(0) = "-1" Then
                            strstatus = FnChkRtnDS(objTTDepr.FnXMLToDS(strstatus(1), ""), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "U" Then
                        ' A pending entry is loaded the same way. FnChkRtnDS then rebuilds
                        ' strScrMVal from the loaded record for U.
                        strstatus = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If strstatus(0) = "-1" Then
                            strstatus = FnChkRtnDS(objTTDepr.FnXMLToDS(strstatus(1), ""), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "H" Then          ''For Used Tables
                    End If
                Else
                    strstatus(0) = "0"
                    strstatus(1) = XMLstr
                End If
                ' H does no lookup, so its status stays empty and it takes the Err013 path. Any
                ' non -1 result gets Err012, Err013 or Err011 for G, H or U.
                If strstatus(0) <> "-1" Then
                    If strOPRTN = "G" Then
                        StrErrMsg = .FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                    ElseIf strOPRTN = "H" Then
                        StrErrMsg = .FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                    ElseIf strOPRTN = "U" Then
                        StrErrMsg = .FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                    End If
                    strstatus(1) = .FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strstatus
            End With
        Catch
            Throw
        End Try
    End Function

    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        ' Queues the serialized screen in the pending-approval store. Any insert result other than
        ' -1 is returned as 0. The caller then rolls back the save, because it commits only on -1.
        Try
            Dim UnAuthorized As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            Dim UnAuthorizeRetVal() As String
            Dim UnauthSearchval() As String
            UnAuthorizeRetVal = New String(2) {}
            UnauthSearchval = New String(2) {}
            UnAuthorized = objUnAuth

            Dim DSERR As DataSet
            Dim DSERRDET As DataSet
            With UnAuthorized
                ' FuncInitComp is called on the shared objUnAuth before any lookup or write.
                .FuncInitComp()
                ' For a modify, an existing pending entry is updated with ModBy and ModDt. A new
                ' entry is inserted only when the lookup returns 0.
                If Oprtn = "MC" Then
                    UnauthSearchval = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If UnauthSearchval(0) = "0" Then
                        ' With a parent menu set, the parent's entry is created first when
                        ' missing, using ParentXML. The screen's own entry is inserted only if
                        ' that parent insert returned -1.
                        If _ParentMnuId <> "" Then
                            UnauthSearchval = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If UnauthSearchval(0) = "0" Then
                                UnAuthorizeRetVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If UnAuthorizeRetVal(0) = "-1" Then
                                    UnAuthorizeRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If UnAuthorizeRetVal(0) <> "-1" Then
                                        UnAuthorizeRetVal(0) = "0"
                                    End If
                                Else
                                    UnAuthorizeRetVal(0) = "0"
                                End If
                            Else
                                UnAuthorizeRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If UnAuthorizeRetVal(0) <> "-1" Then
                                    UnAuthorizeRetVal(0) = "0"
                                End If
                            End If
                        Else

                            UnAuthorizeRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If UnAuthorizeRetVal(0) <> "-1" Then
                                UnAuthorizeRetVal(0) = "0"
                            End If
                        End If
                    Else
                        ' The update result is returned as it is, without being reduced to -1 or
                        ' 0.
                        UnAuthorizeRetVal = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else

                    ' For new saves the same parent-then-child insert order applies, and no update
                    ' path exists.
                    If _ParentMnuId <> "" Then
                        UnauthSearchval = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If UnauthSearchval(0) = "0" Then
                            UnAuthorizeRetVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If UnAuthorizeRetVal(0) = "-1" Then
                                UnAuthorizeRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If UnAuthorizeRetVal(0) <> "-1" Then
                                    UnAuthorizeRetVal(0) = "0"
                                End If
                            Else
                                UnAuthorizeRetVal(0) = "0"
                            End If
                        Else
                            UnAuthorizeRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If UnAuthorizeRetVal(0) <> "-1" Then
                                UnAuthorizeRetVal(0) = "0"
                            End If
                        End If
                    Else
                        UnAuthorizeRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If UnAuthorizeRetVal(0) <> "-1" Then
                            UnAuthorizeRetVal(0) = "0"
                        End If
                    End If
                End If

            End With
            Return UnAuthorizeRetVal
        Catch
            Throw
        End Try
    End Function

    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        ' Saves the whole screen as a draft in its own transaction. It inserts when HDU_PK_ID is
        ' empty and updates that draft otherwise. It commits on -1 with P005 and rolls back with
        ' P026.
        Try
            Dim strDraftID As String
            Dim strRetVal() As String
            strRetVal = New String(2) {}
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim strXmlAll As String
            ' The entire dsOM, not only the header, is stored, so FnFetchHDU can later restore the
            ' full screen.
            strXmlAll = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

            strDispFld = ""

            ' The transaction begins on the connection opened by the calling entry point.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.REPEATABLEREAD)
            strTxnFlg = "Y"

            strDraftID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strDraftID = "" Then
                    strRetVal = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXmlAll, strUsrID, strLogDtTime)
                Else
                    strRetVal = .FnUpdateDraft(strUnqID, strDraftID, strDispFld, strXmlAll, strUsrID, strLogDtTime)
                End If
            End With
            If strRetVal(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' Closes the connection before returning. The caller's Finally then closes the same
            ' key again.
            objTxn.FuncCloseConnection(strUnqID)
            Return strRetVal
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        ' Takes a dataset whose first cell holds a stored screen XML and parses that XML into
        ' dsOM, keeping the current HDU_PK_ID. It returns -1 with the new screen, 0 when the
        ' stored XML has no rows, or empty slots when the input has no rows.
        Try
            Dim DSACC As DataSet
            Dim strDraftID As String
            DSACC = New DataSet
            Dim Retval() As String
            Retval = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key is read before dsOM is replaced so that it can be written back into the
            ' loaded copy.
            strDraftID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 And DS.Tables(0).Rows.Count > 0 Then
                Dim strXMl As String
                ' Only the first column of the first row is read. Other columns and rows of DS are
                ' ignored.
                strXMl = DS.Tables(0).Rows(0).Item(0)
                DS = New DataSet
                DS = objTTDepr.FnXMLToDS(strXMl, "")
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        dsOM = New DataSet
                        dsOM = DS.Copy()
                        dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strDraftID
                        Retval(0) = "-1"

                        ' For M, U and H the record-status variables are refreshed with flags N
                        ' and N. For U, strScrMVal is first rebuilt from the loaded IBTNo,
                        ' FASTxnID and BusnDt.
                        If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                            If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                        End If
                        Retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        Retval(0) = "0"
                        Retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Else
                    Retval(0) = "0"
                    Retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return Retval
        Catch
            Throw
        End Try
    End Function

    Private Function FnInitDSForFAS()
        ' Defines the TransactionDetails columns, all strings, that FnBuildFASRecs fills.
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            Dim dcColNames As DataColumnCollection

            dcColNames = DsFas.Tables(0).Columns
            With dcColNames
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


    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        ' Returns one FAS row per grid line, with voucher type BRV, the business date as
        ' availability date, the branch currency and the header's reversal flag. Both DrAmt and
        ' CrAmt are copied as they are, for example D with 100 and 0 for a debit line.
        Try
            Dim drnew As DataRow
            Dim strXml As String
            Dim cnt As Integer
            Dim strPrdType As String
            Dim strOpID As String
            Dim dsget As DataSet
            For cnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drnew = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drnew)
                With DsFas.Tables(0).Rows(cnt)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BRV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(cnt).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(cnt).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(cnt).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(cnt).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(cnt).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(cnt).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = (dsTranDet.Tables(0).Rows(cnt).Item("DrAmt"))
                    .Item("CrAmt") = (dsTranDet.Tables(0).Rows(cnt).Item("CrAmt"))
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(cnt).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next

            strXml = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strXml
        Catch
            Throw
        End Try
    End Function

    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Returns the next value for the purpose and branch without setting it. When the generator
        ' returns no row, the function returns Nothing.
        Try
            Dim dsNextVal As New DataSet
            Dim dsSetNextVal As New DataSet
            Dim strVal As String
            With objSeqGen
                dsNextVal = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsNextVal.Tables.Count > 0 AndAlso dsNextVal.Tables(0).Rows.Count > 0 Then
                    strVal = dsNextVal.Tables(0).Rows(0).Item("Value")
                    Return strVal
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Sets the sequence from strCurVal and returns the generator's value when Changed is not
        ' 0, or strCurVal otherwise.
        Try
            Dim dsNextVal As New DataSet
            Dim dsSetNextVal As New DataSet
            Dim strVal As String
            With objSeqGen
                dsSetNextVal = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsSetNextVal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strVal = dsSetNextVal.Tables(0).Rows(0).Item("Value")
                Else
                    strVal = strCurVal
                End If
                Return strVal
            End With
        Catch
            Throw
        End Try
    End Function

    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        ' Reads the next value, then sets it. If the set reports Changed as 1, its Value is
        ' returned instead. For example, a read of 105 and a set returning Changed 1 with Value
        ' 106 give 106. No row from the read returns Nothing.
        Try
            Dim dsNextVal As New DataSet
            Dim dsSetNextVal As New DataSet
            Dim strVal As String
            With objSeqGen
                dsNextVal = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsNextVal.Tables.Count > 0 AndAlso dsNextVal.Tables(0).Rows.Count > 0 Then
                    strVal = dsNextVal.Tables(0).Rows(0).Item("Value")
                    dsSetNextVal = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID), "")
                    If dsSetNextVal.Tables(0).Rows(0).Item("Changed") = "1" Then
                        Return dsSetNextVal.Tables(0).Rows(0).Item("Value")
                    Else
                        Return strVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds the column as a string when missing, then writes the value to every row of the
        ' first table. An empty value leaves each row unchanged, so an added column stays DBNull.
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            Dim i As Integer
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    Private Function FnRtnXMLForApprvl() As String
        ' Builds a one-row HeaderDetail dataset holding menu, branch, strIGrp, business date,
        ' creator and a fixed source text, and returns it as XML. strIGrp must already be set.
        Try
            dsApproval = New DataSet
            Dim dcColNames As DataColumnCollection
            Dim dRow As DataRow
            Dim CardXml As String
            Dim RtnVal(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dcColNames = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dcColNames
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
            CardXml = objTTDepr.FnDSToXML(dsApproval)
            Return CardXml
        Catch
            Throw
        End Try
    End Function


    '' ''FnCallFrmUIEvent is called when OnChange and onclick method is called in Events.xml
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Parses the event request, applies FnSetTaskGrp and returns the screen with slot 0 set to
        ' -1. No connection is opened.
        Try
            Dim dsOut() As String
            Dim dsAcct As DataSet
            Dim BrNo As String
            Dim strControl As String
            Dim strColNames() As String
            Dim dsRet() As String
            dsOut = New String(2) {}
            dsRet = New String(2) {}
            dsAcct = New DataSet
            dsRet(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")   ''Operation Tag from XML
            dsOM = FnSetTaskGrp(dsOM)
            dsRet(0) = "-1"
            dsRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return dsRet
        Catch
            Throw
        Finally

        End Try
    End Function

    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Fills defaults for a new screen: the first grid template row gets branch, branch
        ' currency and business date as value date, the header gets the business date and the
        ' control row the operating branch. No connection is opened.
        Try
            Dim RetVal() As String
            RetVal = New String(2) {}
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            RetVal(0) = "-1"
            RetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetVal
        Catch
            Throw
        End Try
    End Function

    '' ''FnRtnListItem is called from InitPage.xml
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        ' Returns list items for the given purpose as dataset XML. dsOM is replaced by the DAL
        ' result and empty collections are passed. strUnqID is built here, but no connection is
        ' opened in this method.
        Try
            Dim outxml As String
            Dim strrhs As Collection
            Dim strlhs As Collection

            strrhs = New Collection
            strlhs = New Collection
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")       ''Screen ID from XML
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")         'User ID from XML
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")   ''Operation Tag from XML
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")         'Menu id from XML
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")          'Log Date from XML
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")   ''Date Time from XML
            strUnqID = strUsrID & strMnuID & strLogDtTime                     'Unique id CREATED for connection 

            Select Case purpose
                Case "TSKTY"
                Case "CY"
            End Select

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, strlhs, strrhs)

            outxml = objTTDepr.FnDSToXML(dsOM)
            Return outxml

        Catch
            Throw
        End Try
    End Function

    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        ' For N and NC, sets the environment task name so that the key fields are hidden. The
        ' dataset passed in is returned unchanged.
        Try
            Dim strGridName As String = "INT_tMiscTxnDet"
            Dim varGridView As String
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", varGridView & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function

End Class
