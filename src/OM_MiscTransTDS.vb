' Handles the miscellaneous TDS transaction screen. Each public entry point unpacks the screen XML
' into dsOM and the entity collection, reads the session values, opens a connection under a
' per-request key, and then branches on the operation tag to fetch, confirm, save a draft, print
' or delete. Confirmation fills in-memory DataSets that this class defines. It turns them into
' header, detail, ledger and FAS XML and passes that XML to the data-access, ledger-posting and
' pending-approval objects inside one transaction. The builders share class fields (strIGrp,
' dsMiscDet, intFinVal, dsOwnHdr, dsOwnDet), so they must run in the order FnSetMiscTran calls
' them. Results come back as string arrays: element 0 is "-1" when the step succeeded, and element
' 1 carries the re-serialized screen XML with any appended messages.
#Region "Imports"
Imports System
Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Resources
Imports WELNONO.BL_FAS
Imports WELNONO.DAL_FAS
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
#End Region

#Region " Purpose :  User Interface Object Model Class for Miscellaneous TDS Transaction"
Partial Public Class OM_MiscTransTDS

#Region "Declaration"
    ''' <summary>
    ''' The collaborators are created once per instance and reused by every call. objTxn keeps
    ''' connections and transactions under the string key strUnqID, so the methods here pass that
    ''' key around instead of a connection object, and every begin, commit, rollback and close must
    ''' use the same key.
    ''' </summary>
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Business-rule validator. Each entry point copies ScrXmlCaption and ScrXmlSchema into it
    ''' before FnKeyFiledValdtion or FnRecordValdtion is called, because it parses the same screen
    ''' XML.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_MiscTrans
    Dim objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans
    ''' <summary>
    ''' Instrument ledger posting object. FnSetMiscTran passes it the ledger XML from FnBuildHdrDS
    ''' and FnBuildDelXMl plus the FAS XML. FnDeleteFrmDB asks it to remove the entry for an
    ''' approved transaction.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence source used by FnSetAutoNum, FnGenID and FnSetID. It returns XML text that is
    ''' parsed with FnXMLToDS before the Value and Changed columns are read.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Pending-approval store keyed by menu ID and strScrMVal. It is also used to check whether
    ''' approval is needed (FnChkApprv), to approve or reject, and to fetch stored records for
    ''' viewing.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store keyed by the HDU_PK_ID value carried in TBLCONTROLDEF. FnSetDraft inserts or
    ''' updates a draft, FnFetchHDU reads one, and FnSetMiscTran deletes it after a draft is
    ''' confirmed.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New OM_Reports.Report
    Dim objReports As New DAL_Reports.DAL_Report
    ''' <summary>
    ''' Working copy of the screen tables (TBLCONTROL, TBLCONTROLDEF, TBLOMTASK, INT_tMiscTxnHdr,
    ''' INT_tMiscTxnDet). Most methods reload it from their XML argument, so its contents reflect
    ''' the last parse rather than anything kept between calls.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity-variable collection filled by FuncGetXMLString. It carries the session values read
    ''' with FnRtnEntColValue, and the status values written back with FnChngEntColValues are
    ''' serialized into the reply.
    ''' </summary>
    Dim ColnEntVar(), ColnEntVar1() As Collection
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' The catch blocks of FnSetMiscTran and FnSetDraft roll back only when this is "Y". It is only
    ''' ever assigned "Y" in this class, so once a transactional path has run on an instance it
    ''' stays "Y".
    ''' </summary>
    Dim strTxnFlg As String   ' Always should be assign "Y" when the transaction getting started
    Dim strKeyID As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim strMsgs As String       ' ACTUAL MESSAGE TO BE DISPLAYED (PARAMETER REPLACED
    Dim strScrID As String                    ' UIID
    Dim strUsrID As String                    ' USERID
    Dim strOPRTN As String                    ' OPERATION
    Dim strMnuID As String                    ' MENUID THROUGH WHICH WE ENTER THIS SCREEN
    Dim strOptnTypeID As String
    Dim strLogDt As String                    ' LOGGED IN DATE
    Dim strLogDtTime As String                ' CURRENT DATE AND TIME
    ''' <summary>
    ''' Built by concatenating user, menu and timestamp; for example user "u7", menu "m3" and
    ''' timestamp "t1" give "u7m3t1". The same key must reach FuncCreateConnection and every later
    ''' transaction and close call within a request.
    ''' </summary>
    Dim strUnqID As String                    ' UNIQUE ID FOR DB TRANCATION
    ''' <summary>
    ''' Each entry point sets strTNameHdr to "INT_tMiscTxnHdr". The private helpers index dsOM with
    ''' it, so they depend on an entry point having run first on this instance.
    ''' </summary>
    Dim strTNameHdr, strTNameDet As String          'TRANSACTION NAME
    Dim strBrId As String
    ''' <summary>
    ''' Operating branch read from the entity key spelled "evBrID". It is passed to the approval,
    ''' draft, delete and unauthorized-record calls, while strBrId feeds the built datasets and the
    ''' sequence calls.
    ''' </summary>
    Dim strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    ''' <summary>
    ''' FAS transaction rows. FnInitDSForFAS replaces this dataset and FnBuildFASRecs fills it by
    ''' row index, so the initializer must run immediately before each build.
    ''' </summary>
    Dim DsFas As New DataSet  ' FAS INTEGRATION
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Instrument group ID. FnBuildMiscTxnHdrDS sets it from the "IGRP" sequence for NC and GC, or
    ''' from the header FASTxnID for MC, A and R. It is then reused as FASTxnID and InsGrpID by the
    ''' later builders and written back to dsOM after an insert.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String               ' TRANSACTION BUSINESS DATE
    Dim dsOwnHdr As DataSet       ' FOR LEDGERPOSTING DS FOR OWN DETAILS
    Dim dsOwnDet As DataSet       ' FOR LEDGERPOSTING DS FOR OWN DETAILS
    Dim dsMiscHdr As DataSet       ' MISC TRAN HDR DS
    ''' <summary>
    ''' Filled by FnBuildMiscTxnDetDS with one row per grid row, in grid order. FnBuildHdrDS reads
    ''' TxnID from it by the same row index, so the two row sets must stay aligned.
    ''' </summary>
    Dim dsMiscDet As DataSet      ' MISC TRAN DET DS
    Dim dsFasDet As DataSet      ' FAS_DET DS
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo found among grid and deleted rows by FnBuildMiscTxnDetDS, taken before
    ''' it numbers new rows. FnBuildHdrDS starts its own serial counter from this value.
    ''' </summary>
    Dim intFinVal As Integer           ' for checking the txngroupslno.
    ''' <summary>
    ''' Composite key "IBTNo|FASTxnID|BusnDt" used for pending-approval, draft, approve, reject and
    ''' delete calls. For example IBTNo "0", FASTxnID "15" and BusnDt "BD" give "0|15|BD".
    ''' </summary>
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize makes sure a pending record exists under this parent menu
    ''' before it records one under the screen's own menu.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
#End Region

#Region "Property Procedure"

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied to objBL. It must be set before any
    ''' public method is called, because each one starts by parsing XMLStr with it.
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
    ''' Caption copied into objBL and objILP before they are called, so their messages are built
    ''' with the screen's caption.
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
        Set(ByVal strPScrID As String)
            _ParentScrId = strPScrID
        End Set
    End Property

    ''' <summary>
    ''' Parent menu used by FnSetUnAuthorize. An empty string or Nothing both make it skip the
    ''' parent branch, because VB string comparison treats Nothing as equal to "".
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal strPMnuId As String)
            _ParentMnuId = strPMnuId
        End Set
    End Property

    ''' <summary>
    ''' XML stored with the parent pending record when FnSetUnAuthorize has to create one under
    ''' ParentMnuId.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal strPXML As String)
            _ParentXML = strPXML
        End Set
    End Property
#End Region

#Region "INT_tMiscTxnHdr : FOR STAGE E TO SATGE --FN FETCH FROM DB"

    ''' <summary>
    ''' Loads the screen for the fetch-type tags. For "N" it prepares a new record with default GL
    ''' head values and, when an IBT number is given, loads that IBT's detail grid. For "V", "M",
    ''' "H", "G" and "U" it delegates to FnView. After a successful fetch it re-parses the returned
    ''' XML and, except for "N", copies the record's edit status and last-modifier details into the
    ''' entity variables. The connection opened here is closed in Finally even when a called method
    ''' throws.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try


            Dim strBusnDt, strIBTNo As String
            Dim ArrStr(2), ArrDetl(2), ArrMstr(2), arrRes(2) As String
            Dim dsDetl1 As New DataSet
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

            ' The key must be formed before FuncCreateConnection, since the connection is
            ' registered under it and closed under it in Finally.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBT number is normalised to "0". The later "<> "0"" test and the composite
            ' key both rely on a value being present, and a trimmed-empty value would otherwise be
            ' treated as a real IBT number.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "N"
                    ' A new record starts with FASTxnID "0". A real group ID is only produced at
                    ' confirmation, by FnBuildMiscTxnHdrDS.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' Default GL head lookup for the menu. On "-1" the first returned row supplies
                    ' TxnType, PrdID and GlHeadID for the first detail row of the screen.
                    arrRes = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)

                    If arrRes(0) = "-1" Then
                        dsDetl1 = objTTDepr.FnXMLToDS(arrRes(1), "")
                        dsDetl1.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsDetl1.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsDetl1.Tables("ITEMDET").Rows(0).Item("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsDetl1.Tables("ITEMDET").Rows(0).Item("GlHeadID")
                        ArrStr(0) = "-1"
                        ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ArrStr(0) = "0"
                        ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' With an IBT number the key fields are validated first. A failed validation
                    ' leaves ArrStr as returned by FnKeyFiledValdtion, so its status flows to the
                    ' final check below unchanged.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then
                        ArrStr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If ArrStr(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            With objDAL
                                ArrMstr = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)

                                If ArrMstr(0) = "-1" Then
                                    dsDetl1 = objTTDepr.FnXMLToDS(ArrMstr(1), "")
                                    dsDetl1.Tables(0).TableName = "ITEMDET"
                                    ' FASTxnID and BusnDt are dropped from the IBT rows before
                                    ' they become the detail grid XML, so the grid carries only
                                    ' detail columns while the header keeps those values.
                                    dsDetl1.Tables(0).Columns.Remove("FASTxnID")
                                    dsDetl1.Tables(0).Columns.Remove("BusnDt")
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDetl1)
                                    ArrStr(0) = "-1"
                                    ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Else
                                    ArrStr(0) = "0"
                                    ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If

                    Else
                        ' Without an IBT number the result is set to success. This replaces the
                        ' status set after the GL head lookup above.
                        ArrStr(0) = "-1"
                        ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                Case "V", "M", "H", "G", "U"
                    ArrStr = FnView(XMLStr)
            End Select
            ' On success the reply XML is parsed back into dsOM and ColnEntVar, so the
            ' record-status lookup reads the FASTxnID of the record that was just fetched rather
            ' than the one in the request.
            If ArrStr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(ArrStr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsDetl As New DataSet
                    ' Reads SendToEdit, LstModBy and LstModDt for the fetched transaction and
                    ' exposes them as entity variables. If this lookup fails, the reply is still
                    ' marked successful, just without those values.
                    ArrDetl = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)

                    If ArrDetl(0) = "-1" Then
                        dsDetl = objTTDepr.FnXMLToDS(ArrDetl(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDetl.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDetl.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDetl.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                ArrStr(0) = "-1"
                ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ArrStr

        Catch
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "INT_tMiscTxnHdr: For Stage E Only"

    ''' <summary>
    ''' For the confirm-type tags, element 0 of the result is not a status. It holds the reference
    ''' number returned by FnFetchASLSRefNo, and element 1 holds the header FASTxnID. Draft and
    ''' print tags are routed as in FnSetToDB. Other tags return the array with its elements unset.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try


            Dim ArrStrConf(2) As String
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

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' The same session setup as FnSetToDB is needed here, because FnFetchASLSRefNo
                    ' uses strUnqID's connection and the operating branch and business date read
                    ' above.
                    ArrStrConf(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    ArrStrConf(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                Case "NF", "GF"
                    ArrStrConf = FnSetDraft(XMLStr)
                Case "P"
                    ArrStrConf = Fnprint(XMLStr, AllowOverride)
            End Select
            Return ArrStrConf

        Catch
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "INT_tMiscTxnDet: FOR STAGE E TO SATGE --FN SET TO DB"

    ''' <summary>
    ''' Save entry point. It parses the request, sets the shared fields the private helpers rely on,
    ''' opens the connection, and routes confirm-type tags to FnConfirm, draft tags to FnSetDraft
    ''' and "P" to Fnprint. Transactions are begun and ended inside those helpers; this method only
    ''' closes the connection in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try


            Dim ArrStrConf(2) As String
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

            ' The same blank-to-"0" normalisation as in FnFetchFrmDB. FnSetMiscTran builds
            ' strScrMVal from IBTNo, and that key must match the one stored when the record was
            ' fetched or drafted.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ArrStrConf = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    ArrStrConf = FnSetDraft(XMLStr)

                Case "P"
                    ArrStrConf = Fnprint(XMLStr, AllowOverride)
            End Select
            Return ArrStrConf

        Catch
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes a transaction inside one ReadCommitted transaction begun right after the connection
    ''' opens. If the transaction is approved, its pending record, master record and instrument
    ''' ledger entry are removed. If it is not approved, it is deleted only when
    ''' FnMiscTxnSendToEditChk returns "-1", and no ledger entry is removed; otherwise message V099
    ''' is added. The transaction is committed only when the whole chain returned "-1", and it is
    ''' rolled back on any exception.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrDel(2) As String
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
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Composite key of the pending record, in the same IBTNo|FASTxnID|BusnDt layout used
            ' when the record was saved. Without a matching key FnDelUnAuthRecs would not find the
            ' row to remove.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' The approval check decides the path. "-1" leads to the approved-record
                    ' delete, which also removes the ledger entry; any other result leads to the
                    ' send-to-edit check.
                    ArrDel(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If ArrDel(0) = "-1" Then
                        ArrDel = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If ArrDel(0) = "-1" Then
                            ArrDel = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If ArrDel(0) = "-1" Then
                                ' CInt makes FASTxnID an integer for the ledger call. A
                                ' non-numeric FASTxnID throws here, and the catch block rolls back
                                ' the deletes already done.
                                ArrDel = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")), "", "Y")
                                If ArrDel(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    ArrDel(1) = StrErrMsg
                                Else
                                    ' A ledger-delete failure copies its message and forces status
                                    ' "0", so the commit test below rolls back the master and
                                    ' pending-record deletes.
                                    StrErrMsg = ArrDel(1)
                                    ArrDel(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ArrDel(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If ArrDel(0) = "-1" Then
                            ArrDel = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If ArrDel(0) = "-1" Then
                                ArrDel = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If ArrDel(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = ArrDel(1)
                                    ArrDel(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If

                    ' Commit or rollback depends solely on element 0 left by the last step of the
                    ' chain. An early failure leaves that step's own "0" or other status in place.
                    If ArrDel(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Element 1 is overwritten with the serialized screen and messages whichever branch
            ' ran, so the message text set in the branches reaches the caller only through
            ' StrErrMsg.
            ArrDel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrDel

        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "UI Events"

    ''' <summary>
    ''' UI-event hook. It re-parses the screen, lets FnSetTaskGrp adjust the task-name entity
    ''' variable for the current tag, and returns the re-serialized screen with status "-1". It
    ''' opens no connection and does not touch the database.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrRes(2), ArrStr(2) As String
            Dim dsDetl As New DataSet
            ArrStr(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            ArrStr(0) = "-1"
            ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrStr

        Catch
            Throw

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Fills defaults for a blank screen from the session: branch, currency and value date on the
    ''' first detail row, business date on the header, and operating branch on TBLCONTROL. Only row
    ''' 0 of each table is set, so the incoming XML must contain at least one row in each of those
    ''' tables.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrStr(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            ' Value date defaults to the business date, the same value written to the header
            ' BusnDt two lines above.
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ArrStr(0) = "-1"
            ArrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrStr

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list-box data as XML for the given purpose code. Both parameter collections are
    ''' passed empty, so the lookup receives only the purpose and the request key.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim colParamValue As New Collection
            Dim colParamName As New Collection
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

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colParamName, colParamValue)
            ' The lookup result replaces dsOM. A later call on this instance that does not
            ' re-parse its own XML would see the list data instead of the screen.
            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Confirmation: For Stage E Only"

    ''' <summary>
    ''' Confirmation gate. Status starts as "-1" so that "A" and "R", which skip FnRecordValdtion,
    ''' go straight on to FnSetMiscTran. For "NC", "MC" and "GC" the validator's result decides:
    ''' only an exact "0" stops processing. For example, tag "A" skips validation and goes to
    ''' FnSetMiscTran, while tag "NC" with a validator result of "0" returns that result unchanged.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim ArrConfirm(2) As String

        Try
            ArrConfirm(0) = "-1"

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                ArrConfirm = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            If ArrConfirm(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    ArrConfirm = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return ArrConfirm

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Performs the database work for NC, GC, MC, A and R. It stamps audit and approval columns on
    ''' a copy of the header, builds the FAS, header, detail and ledger XML, runs the tag's insert,
    ''' modify, approve or reject calls in one transaction, records a pending-approval entry where
    ''' needed, and commits only when the final status is "-1". The return value is the string array
    ''' held in ArrDetl.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim ErrStr As String

        Try
            Dim dsTranMst, dsTranDet As New DataSet
            Dim ArrDetls(2), ArrDetl(2), ArrTxnBasedLimitCheckAllow(2) As String
            Dim strHdrTblXML, strDetlTblXML, strHdrTblOwnReqXML As String
            Dim strDelSubXML, strDelDtls As String
            Dim strFASRecsXML As String = ""
            Dim strFASDetXML As String = ""
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Draft or pending-record key carried with the screen. After a GC insert succeeds it
            ' identifies the draft to delete.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            ' Key of the pending record for this transaction. It is rebuilt after an insert
            ' because the new group ID replaces the FASTxnID used here.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            ' dsTranMst is a full copy of dsOM, so the status columns stamped on it below do not
            ' change dsOM, which is what gets serialized back to the screen.
            dsTranMst = dsOM.Copy
            ' The detail grid travels as XML inside TBLCONTROL.TranDet_GrdXml. FnBuildMiscTxnDetDS
            ' later writes generated IDs and serial numbers into these rows, and the updated grid
            ' is stored back into dsOM after a successful NC, GC or MC.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            ' The builders below read dsTranMst.Tables(0) as the header row. Removing these four
            ' tables is what leaves the header table in that first position, so adding a table
            ' to the screen schema ahead of the header would feed the wrong table to every
            ' builder.
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            'check User Role Approve Flag
            ' Fetch User Role Based Functional ID Assigned
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' FnChkApprv returning "0" means the transaction is approved at once as "Auto",
                ' and the FAS XML is built now. Any other result leaves the FAS strings empty and
                ' marks the record for editing, pending approval.
                ArrTxnBasedLimitCheckAllow = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If ArrTxnBasedLimitCheckAllow(0) = "0" Then
                    'Set Current Login Id Values In Approve Transaction(A)
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' DsFas is replaced just before FnBuildFASRecs fills it by row index, and
                    ' dsFasDet is replaced before FnBuildFASDet writes row 0. Without these
                    ' resets, rows from an earlier call on the same instance would be posted
                    ' again.
                    FnInitDSForFAS()
                    'BUILD_FAS-FILL THE RECORDS IN THE FAS TABLE
                    strFASRecsXML = FnBuildFASRecs(dsTranMst, dsTranDet)
                    FnInitFASDS()
                    strFASDetXML = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these calls only make sure the approval
                    ' columns exist. Any LstApprvdBy or LstApprvdDt values already in the screen
                    ' header are left as they were.
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTranMst, "APPROVE", "N")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTranMst, "APPROVE", "N")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' Set The Current Login Values And Set The Current DateTime
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                'BUILD_FAS-FILL THE RECORDS IN THE FAS TABLE
                strFASRecsXML = FnBuildFASRecs(dsTranMst, dsTranDet)
                FnInitFASDS()
                strFASDetXML = FnBuildFASDet(dsTranMst, dsTranDet)

            End If
            ' The four builder datasets are recreated before building. The call order below
            ' matters: the header builder sets strIGrp, the detail builder fills dsMiscDet and
            ' intFinVal and writes IDs into dsTranDet, and FnBuildHdrDS reads all of these.
            FnInitializesDS()
            strHdrTblXML = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strDetlTblXML = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strHdrTblOwnReqXML = FnBuildHdrDS(dsTranMst, dsTranDet)


            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction begins only after the XML is built, so the sequence numbers
                ' drawn by the builders are requested before it starts.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ArrDetls = objDAL.FnInsertMiscTran(strUnqID, strHdrTblXML, strDetlTblXML, StrErrMsg, strMnuID, strOPRTN,
                                            strLang, Xmlstr)
                If ArrDetls(0) = "-1" Then
                    If strOPRTN = "NC" Then
                        ' Office-note attachments are saved only for NC, not for GC, even though
                        ' both take this insert path.
                        FnInsertOffiNoteAttch(strHdrTblXML, strMnuID, AllowOverride)
                    End If
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    ' The new group ID is written into the screen header, so the reply shows the
                    ' saved transaction's ID.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    ' Grid rows are marked "U" after insert, so if the same grid is submitted
                    ' again they are treated as existing rows rather than new ones.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = ArrDetls(1)
                    ' Message P023 is filled in with the group ID, so the user sees the number
                    ' assigned to the transaction.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption

                    ' Ledger posting receives the per-row ledger XML and the FAS XML. The deletion
                    ' XML is empty on insert. When FnChkApprv did not return "0", both FAS strings
                    ' are still "".
                    ArrDetls = objILP.FnInsertInstLdgrEntry(strUnqID, strHdrTblOwnReqXML, "", strFASRecsXML, strFASDetXML,
                                                        "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    ' For GC the draft is removed only after the ledger post succeeds. A failed
                    ' draft delete adds P027 and leaves status "0", which rolls back the whole
                    ' insert.
                    If strOPRTN = "GC" And ArrDetls(0) = "-1" Then
                        ArrDetls = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If ArrDetls(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            ArrDetls(1) = StrErrMsg
                        End If
                    ElseIf ArrDetls(0) <> "-1" Then
                        StrErrMsg = ArrDetls(1)
                    End If
                Else
                    StrErrMsg = ArrDetls(1)
                End If

            ElseIf strOPRTN = "MC" Then
                ' Rows deleted from the grid arrive as bare row XML in TranDet_DelRows and are
                ' wrapped in a NewDataSet element so FnXMLToDS can parse them. FnBuildDelXMl then
                ' turns them into ledger entries marked "WH".
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelDtls = ""
                    strDelSubXML = ""
                Else
                    strDelDtls = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strDelSubXML = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelDtls, ""))
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The modify call receives the wrapped deleted-row XML in strDelDtls alongside the
                ' rebuilt header and detail XML.
                ArrDetls = objDAL.FnModifyMiscTran(strUnqID, strHdrTblXML, strDetlTblXML, strDelDtls, strMnuID, strOPRTN, strLang, Xmlstr)
                If ArrDetls(0) = "-1" Then
                    StrErrMsg = ArrDetls(1)
                    If strOPRTN = "MC" Then
                        FnInsertOffiNoteAttch(strHdrTblXML, strMnuID, AllowOverride)
                    End If
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    ArrDetls = objILP.FnInsertInstLdgrEntry(strUnqID, strHdrTblOwnReqXML, strDelSubXML, strFASRecsXML,
                                                        strFASDetXML, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If ArrDetls(0) <> "-1" Then
                        StrErrMsg = ArrDetls(1)
                    End If
                Else
                    StrErrMsg = ArrDetls(1)
                End If


            ElseIf strOPRTN = "R" Then
                'Setting Transaction Begin To Avoid Deadlock
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The pending record is rejected before the transaction itself. If FnReject does
                ' not return "-1", ArrDetls keeps its unset elements; Nothing compares unequal to
                ' "-1", so the transaction is rolled back below.
                ArrDetl = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)

                If ArrDetl(0) = "-1" Then
                    ArrDetls = objDAL.FnRejectMiscTran(strUnqID, strHdrTblXML, strDetlTblXML, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = ArrDetls(1)
                End If
            ElseIf strOPRTN = "A" Then 'case A Approve
                strDelDtls = ""
                strMsgs = ""
                With objUnAuth
                    'Setting Transaction Begin To Avoid Deadlock
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' FnApprove reports its outcome as a code. "1" goes on to approve and post.
                    ' "2" adds P014 and is turned into "-1" so the transaction commits. "3", "4"
                    ' and "5" add P007, V040 and P008 and keep their code, which leads to
                    ' rollback.
                    ArrDetls = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If ArrDetls(0) = "1" Then
                        If strOPRTN = "A" Then
                            FnInsertOffiNoteAttch(strHdrTblXML, strMnuID, AllowOverride)
                        End If
                        ArrDetls = objDAL.FnApproveMiscTran(strUnqID, strHdrTblXML, strDetlTblXML, strDelDtls, strMnuID, strOPRTN, strLang, Xmlstr)

                        If ArrDetls(0) = "-1" Then
                            StrErrMsg = ArrDetls(1)
                            objILP.ScrXmlCaption = XMLCaption
                            ArrDetls = objILP.FnInsertInstLdgrEntry(strUnqID, strHdrTblOwnReqXML, "", strFASRecsXML,
                                                                strFASDetXML, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If ArrDetls(0) = "-1" Then
                            strMsgs = ""
                            ' When the ledger post reports a non-"0" value in element 2, that
                            ' value is filled into message P042 and appended after the main
                            ' message below.
                            If ArrDetls(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(ArrDetls(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' The pending record is removed only after approval and posting
                            ' succeeded. Its result picks P003 or E002 and, through element 0,
                            ' decides commit or rollback.
                            ArrDetls = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                            If ArrDetls(0) = "-1" Then
                                ErrStr = "P003"
                            Else
                                ErrStr = "E002"
                            End If
                        Else
                            StrErrMsg = ArrDetls(1)
                        End If
                    ElseIf ArrDetls(0) = "2" Then
                        ErrStr = "P014"
                        ArrDetls(0) = "-1"
                    ElseIf ArrDetls(0) = "3" Then
                        ErrStr = "P007"
                    ElseIf ArrDetls(0) = "4" Then
                        ErrStr = "V040"
                    ElseIf ArrDetls(0) = "5" Then
                        ErrStr = "P008"
                    End If
                End With
                ' ErrStr stays Nothing when no branch set it. VB string comparison treats Nothing
                ' as equal to "", so nothing is appended in that case.
                If ErrStr <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ErrStr, "PROCESS", objTTDepr.FNReadResource(ErrStr, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If

            'For Pending Approvals
            If ArrDetls(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                ' Here FnChkApprv returning "-1" means approval is still required, so the screen
                ' is stored as a pending record. MC always stores one. When no approval is needed
                ' (the auto-approved insert), status is forced to "-1" so the transaction still
                ' commits.
                ArrDetls = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ArrDetls(0) = "-1" Or strOPRTN = "MC" Then
                    ' The whole current dsOM, including the updated grid and new group ID, is what
                    ' gets stored for the approver.
                    ArrDetls = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If ArrDetls(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    ArrDetls(0) = "-1"
                End If
            End If

            ' ArrDetl is reused as the return value. Commit and rollback act on the transaction
            ' begun in the tag's branch, under strUnqID.
            If ArrDetls(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                ArrDetl(0) = "-1"
                ArrDetl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                ArrDetl(0) = "0"
                ArrDetl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return ArrDetl

        Catch ex As Exception
            ' Rollback is attempted only when a transaction was begun. A failure while building
            ' the XML, before any begin, just rethrows.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

#Region "INT_tMiscTxnHdr : STMTNIS USING DATASET  --- FN BUILD MISC TXN HDR DS "

    ''' <summary>
    ''' Builds the single MiscTxnHdr row as attribute-format XML. The group ID comes from a new
    ''' "IGRP" sequence value for NC and GC, or from the existing FASTxnID for MC, A and R. The
    ''' status and audit columns copied depend on the tag. FASTxnID and InsGrpID both receive
    ''' strIGrp, and TxnID and JVNo are left empty.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim dsRows As DataRow
        Dim dsTot, dsDetld As DataSet
        Dim strDSXml As String
        Try
            dsTot = New DataSet
            dsDetld = New DataSet

            dsRows = dsMiscHdr.Tables("MiscTxnHdr").NewRow()
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(dsRows)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' Consumes a sequence value on every NC or GC build, before the insert runs.
                strIGrp = FnSetAutoNum("IGRP", strBrId)

            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                ' The key-detail lookup runs against the same connection. Its result is held in
                ' dsDetld.
                dsDetld = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If

            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                .Item("Attach") = dsTranMst.Tables(0).Rows(0)("Attach")

                ' Each tag copies only the columns it stamped in FnSetMiscTran. GrdRecStatus "I"
                ' marks a new header for NC and GC and "U" an update for MC. For "R" only Reject
                ' is set.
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

                ElseIf strOPRTN = "A" Then 'case A Approve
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
            strDSXml = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            FnBuildMiscTxnHdrDS = strDSXml

        Catch ex As Exception

            Throw

        End Try

    End Function

#End Region

#Region "MiscTxnDet: FOR STAGE E TO SATGE --FN BUILD MISC TRAN DET DS "

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid row. It looks up the operation for each row, assigns
    ''' missing serial numbers and transaction IDs, and writes those generated values back into
    ''' dsTranDet so the updated grid can be stored. Each row's amount is chosen by debit or credit.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dsRows As DataRow
        Dim dsBusnsOprtn, dsDeltd, dsOprID As DataSet
        Dim strDSXml, strPrdType, strTxnType, strGLHead As String
        Dim i, k, intTxnGrp As Integer
        Dim strPrdID, strOprID As String
        Try
            dsBusnsOprtn = New DataSet
            dsOprID = New DataSet
            dsDeltd = New DataSet
            intTxnGrp = 0
            ' Finds the highest serial already in the grid, skipping blank ones. For example,
            ' serials "1", "3" and "" give 3.
            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > intTxnGrp Then
                        intTxnGrp = CInt(dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo"))
                    End If
                End If
            Next
            i = 0
            ' Deleted rows count too, so a new row never reuses a deleted row's serial. Continuing
            ' the example, a deleted row with serial "4" raises the maximum to 4, and the blank
            ' grid row will get 5.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDeltd = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"), "")

                For i = 0 To dsDeltd.Tables(0).Rows.Count - 1
                    If CInt(dsDeltd.Tables(0).Rows(i).Item("TxnInsGrpSlNo")) > intTxnGrp Then
                        intTxnGrp = CInt(dsDeltd.Tables(0).Rows(i).Item("TxnInsGrpSlNo"))
                    End If
                Next
            End If
            ' Saved before new numbers are handed out, so FnBuildHdrDS starts from the same base
            ' value.
            intFinVal = intTxnGrp

            For k = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dsRows = dsMiscDet.Tables("MiscTxnDet").NewRow()
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dsRows)

                strPrdID = dsTranDet.Tables(0).Rows(k).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(k).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(k).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(k).Item("OptnTypeID")
                ' On the first row a non-blank BOID is used as the operation ID directly. The "TDS
                ' Credit" lookup still runs, because its second table supplies PrdType below.
                If k = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(k).Item("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(k).Item("BOID")
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "TDS Credit", strPrdID)
                    Else
                        If dsTranDet.Tables(0).Rows(k).Item("TxnType") = "Credit" Then
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "TDS Credit", strPrdID)
                            strOprID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                            strOprID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                Else
                    ' Rows after the first ignore BOID here: credit rows use the "TDS Credit"
                    ' operation and all others "MISCTRANDR". A lookup that returns no rows throws
                    ' when row 0 is read.
                    If dsTranDet.Tables(0).Rows(k).Item("TxnType") = "Credit" Then
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "TDS Credit", strPrdID)
                        strOprID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If

                ' PrdType from the lookup's second table forms the transaction-ID sequence
                ' purpose. For example, PrdType "X" makes the purpose "XTXN".
                strPrdType = dsOprID.Tables(1).Rows(0)("PrdType")
                dsBusnsOprtn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(k)
                    If Trim(dsTranDet.Tables(0).Rows(k).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intTxnGrp + 1
                        dsTranDet.Tables(0).Rows(k).Item("TxnInsGrpSlNo") = intTxnGrp + 1
                        intTxnGrp = intTxnGrp + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(k).Item("TxnInsGrpSlNo")
                    End If

                    ' A blank transaction ID gets a new sequence value, which is also written back
                    ' to dsTranDet so later submissions of the same grid keep it.
                    If Trim(dsTranDet.Tables(0).Rows(k).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(k).Item("TxnIDHdr") = FnSetAutoNum(strPrdType + "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(k).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(k).Item("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(k).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(k).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(k).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(k).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(k).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "TDS Credit"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = dsBusnsOprtn.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(k).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtn.Tables(0).Rows(0)("OptnId")
                    ' Type and amount follow the grid's TxnType. A "Debit" row with DrAmt 500 and
                    ' CrAmt 0 becomes "D" with 500; any other TxnType becomes "C" and takes CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(k).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(k).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(k).Item("DrAmt"), dsTranDet.Tables(0).Rows(k).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(k).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(k).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(k).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' New inserts mark every detail row "NI". Other tags pass through the grid's
                    ' own status, which FnBuildHdrDS reads ("MI" or "NI" meaning new).
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(k).Item("GrdRecStatus")
                    End If

                End With

            Next

            dsMiscDet.DataSetName = "NewDataSet"
            ' The table is renamed "MiscTxndet" before serialization, and that name is what
            ' appears in the XML sent to the data layer.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strDSXml = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            FnBuildMiscTxnDetDS = strDSXml
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "HDRUNQ ID IS GETTING FROM GRID COL"

    ''' <summary>
    ''' Builds the instrument-ledger XML, one Ledger element per grid row. Each element holds a
    ''' single HeaderLdgr row and a single DetailLdgr row, serialized separately and joined. For two
    ''' grid rows the result has the form &lt;Ledger&gt;&lt;NewDataSet&gt;H1
    ''' D1&lt;/NewDataSet&gt;&lt;/Ledger&gt;&lt;Ledger&gt;&lt;NewDataSet&gt;H2
    ''' D2&lt;/NewDataSet&gt;&lt;/Ledger&gt;. TxnID comes from dsMiscDet by row index, so
    ''' FnBuildMiscTxnDetDS must have run first.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String


        Dim dsRows, dsOwnRows As DataRow
        Dim dsOprID, dsOprn, dsDrOprID, dsContraID, dsCrOprID As DataSet
        Dim i, intRowNo, intOwnGTIDSlNo As Integer
        Dim strxmllnk, strGLHead, strTxnType, strOprnID, strPrd As String
        Dim strPrdType As String
        Try

            intRowNo = 0
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsContraID = New DataSet
            dsOprID = New DataSet
            dsOprn = New DataSet
            ' The serial counter continues from the highest existing serial found by the detail
            ' builder.
            intOwnGTIDSlNo = intFinVal
            ' BRDID is added here rather than in FnInitOwnDetlDS, so it exists only after this
            ' call. FnBuildDelXMl, which runs later on the same table, also carries it.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1

                dsOwnRows = dsOwnHdr.Tables("HeaderLdgr").NewRow()

                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dsOwnRows)

                ' Fetching OPERATION
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "TDS Credit", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))

                dsContraID = objDAL.FnFetchOprnId(strUnqID, "TDS Credit")
                dsOprID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                'Finding Ldgr Field Value
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intRowNo)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID") 'Branch Id
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID") 'Product Id
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID") 'Account Id
                    .Item("OprBrID") = strBrId 'Operative Branch Id//session
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(i).Item("TxnID") 'Transaction Id
                    .Item("FASTxnID") = strIGrp ' Transaction Key
                    .Item("InsGrpID") = strIGrp ' Transaction Key
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(i).Item("TTNDAcctlsas")

                    ' OprID is BOID when given; otherwise it is the product's credit or debit
                    ' operation, chosen by the row's TxnType.
                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "TDS Credit"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt") 'Business date
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I" 'Grid Rec Status
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("CrtdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("CrtdBy")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    ElseIf strOPRTN = "MC" Then
                        ' For MC, rows whose grid status is "MI" or "NI" become ledger inserts and
                        ' all others updates. The creation fields set afterwards apply to every MC
                        ' row, so both kinds end up with the modifier and modification time.
                        If dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"   ''Grid Rec Status '' For newly added records
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                        Else
                            .Item("GrdRecStatus") = "U"   ''Grid Rec Status ''For Previously Added
                        End If
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")

                        .Item("LstModDt") = dsTranMst.Tables(0).Rows(0)("LstModDt")
                        .Item("LstModBy") = dsTranMst.Tables(0).Rows(0)("LstModBy")
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                    ElseIf strOPRTN = "A" Then 'case A Approve
                        .Item("Approve") = dsTranMst.Tables(0).Rows(0)("Approve")
                        .Item("Reject") = dsTranMst.Tables(0).Rows(0)("Reject")
                        .Item("SendToEdit") = dsTranMst.Tables(0).Rows(0)("SendToEdit")
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0)("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0)("LstApprvdBy")
                    End If

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID") 'Currency Id
                    ' HdrUnqID is the 1-based grid position and is given to the header and detail
                    ' rows alike; for example, grid row 0 gets 1 in both.
                    .Item("HdrUnqID") = i + 1 'Hdr Unique Id
                    .Item("MnLdgrInsGrpID") = "" 'MAIN LEDGER INSGRPID
                    .Item("MnLdgrInsGrpSlNo") = ""   'MAIN LEDGER INSGRP SR NO
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strPrdType
                    .Item("TxnSrc") = "M" ' Transaction Source
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"


                'SETTING THE MISCTRANDR
                strxmllnk = strxmllnk + "<Ledger>" + "<NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                dsOwnRows = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dsOwnRows)
                strPrd = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                strOprnID = dsOwnHdr.Tables(0).Rows(intRowNo).Item("OprID")
                dsOprn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprnID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intRowNo)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOprn.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnName") = dsOprn.Tables(0).Rows(0)("OptnName")
                    ' OptnID on the detail row is the grid's GL head, while OptnType and OptnName
                    ' come from the business-operation lookup.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                    .Item("SetlmntID") = dsOprn.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsOprn.Tables(1).Rows(0)("SetlmntName") 'Settlement Name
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
                    '' check for category and assign id
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' When the first grid row has a BOID, rows after the first use it as contra.
                    ' Otherwise, including on the first row, a credit row gets the MISCTRANDR
                    ' operation and a debit row the TDS Credit operation; for example, a debit row
                    ' without BOID gets dsContraID's OprtnId.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If i <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsContraID.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraID.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(i).Item("ValueDt") 'Value Date
                    .Item("AvailDt") = "" 'Available Date
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration") 'Narration
                    .Item("HdrUnqID") = i + 1
                    ' A serial is numbered here only when it is exactly one space. By this point
                    ' FnBuildMiscTxnDetDS has already written numbers into blank serials of
                    ' dsTranDet.
                    If dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intOwnGTIDSlNo + 1
                        intOwnGTIDSlNo = intOwnGTIDSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo") 'Ins Group Sl No
                    End If
                    .Item("MnLdgrInsGrpID") = "" 'MAIN LEDGER INSGRPID
                    .Item("MnLdgrInsGrpSlNo") = "" 'MAIN LEDGER INSGRP SR NO
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C") ' Transaction Type


                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strxmllnk = strxmllnk + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strxmllnk = strxmllnk + "</NewDataSet></Ledger>"
                ' Both rows are removed after serialization, so each iteration adds at index 0
                ' (intRowNo) and each Ledger element contains exactly one header and one detail
                ' row.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildHdrDS = strxmllnk

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "This Function will packages the DS and return the resultant XML String"

    ''' <summary>
    ''' Builds ledger XML for rows deleted from the grid during MC, with the same Ledger element
    ''' layout as FnBuildHdrDS. Both header and detail rows are marked "WH". They carry the header's
    ''' FASTxnID and the row's own TxnIDHdr and serial, with empty HdrUnqID and ValueDt and no audit
    ''' fields. It reuses dsOwnHdr and dsOwnDet after FnBuildHdrDS has emptied them.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String


        Dim dsRows, dsOwnRows As DataRow
        Dim dsTot, dsOprID, dsOprn, dsDrOprID, dsContraID, dsCrOprID As DataSet
        Dim i, intRowNo As Integer
        Dim strxmllnk, strGLHead, strTxnType, strOprnID, strPrd As String
        Dim strPrdType As String
        Try

            intRowNo = 0
            dsTot = New DataSet
            dsDrOprID = New DataSet
            dsCrOprID = New DataSet
            dsContraID = New DataSet
            dsOprID = New DataSet
            dsOprn = New DataSet

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dsOwnRows = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dsOwnRows)

                ' Fetching OPERATION
                dsCrOprID = objDAL.FnFetchOprId(strUnqID, "TDS Credit", dsTranDet.Tables(0).Rows(i).Item("PrdID"))
                dsDrOprID = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(i).Item("PrdID"))

                dsContraID = objDAL.FnFetchOprnId(strUnqID, "TDS Credit")
                dsOprID = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                'Finding Ldgr Field Value
                strPrdType = dsCrOprID.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intRowNo)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(i).Item("BrID") 'Branch Id
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(i).Item("PrdID") 'Product Id
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(i).Item("AcctID") 'Account Id
                    .Item("OprBrID") = strBrId 'Operative Branch Id//session
                    ' Deleted rows already have transaction IDs from when they were saved, so
                    ' TxnIDHdr is used instead of a dsMiscDet row.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr") 'Transaction Id
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID") ' Transaction Key
                    .Item("InsGrpID") = strIGrp ' Transaction Key
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "TDS Credit"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsCrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(i).Item("BOID")) = "" Then
                            .Item("OprID") = dsDrOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(i).Item("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt") 'Business date
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(i).Item("TxnCyID") 'Currency Id
                    .Item("HdrUnqID") = ""  'Hdr Unique Id
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnSrc") = "M" ' Transaction Source
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"

                'SETTING THE MISCTRANDR
                strxmllnk = strxmllnk + "<Ledger>" + "<NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                dsOwnRows = dsOwnDet.Tables("DetailLdgr").NewRow()
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dsOwnRows)
                strPrd = dsTranDet.Tables(0).Rows(i).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(i).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(i).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                strOprnID = dsOwnHdr.Tables(0).Rows(intRowNo).Item("OprID")
                dsOprn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrd, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprnID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intRowNo)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOprn.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(i).Item("OptnTypeID")
                    .Item("OptnName") = dsOprn.Tables(0).Rows(0)("OptnName")
                    ' Unlike FnBuildHdrDS, OptnID here comes from the business-operation lookup
                    ' rather than the grid's GL head.
                    .Item("OptnID") = dsOprn.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsOprn.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsOprn.Tables(1).Rows(0)("SetlmntName") 'Settlement Name
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(i).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(i).Item("DrAmt"), dsTranDet.Tables(0).Rows(i).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(i).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    ' The same contra rule as FnBuildHdrDS, evaluated against the first deleted
                    ' row's BOID.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If i <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsContraID.Tables(0).Rows(0).Item("OprtnId")

                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprID.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsContraID.Tables(0).Rows(0).Item("OprtnId")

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
                    .Item("ValueDt") = "" 'Value Date
                    .Item("AvailDt") = "" 'Available Date
                    .Item("Narration") = dsTranDet.Tables(0).Rows(i).Item("Narration") 'Narration
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(i).Item("TxnInsGrpSlNo")  'Ins Group Sl No

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType


                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strxmllnk = strxmllnk + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strxmllnk = strxmllnk + "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildDelXMl = strxmllnk

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Funtion For Filtered DS on DSt.Select"

    ''' <summary>
    ''' Returns a new dataset with dsTranDet's schema holding only the first table's rows whose
    ''' TxnType equals strFilterTyp; for example "Credit" keeps credit rows. LoadDataRow with False
    ''' leaves the loaded rows not accepted, so they keep a changed row state.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet


        Dim ArrItem()
        Dim dsTots As New DataSet
        Dim dssch As New DataSet
        Dim objDrSchema As Object
        Dim dtResults As New DataTable
        Dim ArrObjMyObject()
        Dim intRowCounter As Integer
        Dim dsrow As DataRow = dtResults.NewRow()

        'FETCH XML PK SCHEMA FROM THE DATASET
        dssch = dsTranDet.Copy()
        ' Copying the schema alone gives an empty table with the same columns, into which only the
        ' selected rows are loaded.
        objDrSchema = New System.IO.StringReader(dssch.GetXmlSchema().ToString())
        'READ XML SCHEMA
        dsTots.ReadXmlSchema(objDrSchema)

        'LOAD TABLE TO BE FILTERS
        If dssch.Tables(0).DefaultView.Count <> 0 Then
            dtResults = dssch.Tables(0).Copy()
        End If
        'SELECT THE RECORDS  TO BE FILTERED UNDER AN ARRAY OF DSTABLE AND USING LOAD TEE
        ArrObjMyObject = dssch.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        'LOAD DATA ROW
        For intRowCounter = 0 To ArrObjMyObject.Length - 1
            ArrItem = ArrObjMyObject(intRowCounter).ItemArray
            dsTots.Tables(0).LoadDataRow(ArrItem, False)
        Next

        Return dsTots

    End Function

#End Region

#End Region

#Region "InitializesDS: FOR STAGE E TO SATGE --FN INITIALIZEDS "

    ''' <summary>
    ''' Recreates the two MiscTxn datasets and the two ledger datasets. The builders add rows by
    ''' index and rely on these tables starting empty on every confirmation.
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

#Region "InitOwnHdrDS"

    ''' <summary>
    ''' Defines HeaderLdgr with string columns. Each column name the ledger builders assign must be
    ''' defined here, since setting an item on a missing column throws.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Dim myDrColl As System.Data.DataColumnCollection
        Try

            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            myDrColl = dsOwnHdr.Tables(0).Columns

            With myDrColl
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

#End Region

#Region "InitOwnDetlDS"

    ''' <summary>
    ''' Defines DetailLdgr. TokenNo is the only Int32 column, which is why the builders assign it
    ''' the number 0 rather than a string.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Dim myDrColl As System.Data.DataColumnCollection
        Try

            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")

            myDrColl = dsOwnDet.Tables(0).Columns

            With myDrColl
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

#End Region

#Region "InitMiscTranHdrDS"

    ''' <summary>
    ''' Defines MiscTxnHdr. FnBuildMiscTxnHdrDS fills its single row and renames the table again
    ''' before serialization.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Dim myDrColl As System.Data.DataColumnCollection
        Try

            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            myDrColl = dsMiscHdr.Tables(0).Columns

            With myDrColl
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
#End Region

#Region "InitMiscDetDS"

    ''' <summary>
    ''' Defines MiscTxnDet, with one row added per grid row by FnBuildMiscTxnDetDS.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Dim myDrColl As System.Data.DataColumnCollection
        Try

            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            myDrColl = dsMiscDet.Tables(0).Columns

            With myDrColl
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

#End Region

#Region "InitFASDS"

    ''' <summary>
    ''' Defines the one-row FASDet table read by FnBuildFASDet.
    ''' </summary>
    Private Function FnInitFASDS()
        Dim myDrColl As System.Data.DataColumnCollection
        Try

            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            myDrColl = dsFasDet.Tables(0).Columns

            With myDrColl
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
#End Region

#Region "This Function will packages the DS and return the resultant XML String for FASDET"

    ''' <summary>
    ''' Writes one FASDet row with branch, business date, user, login date and FASTxnID. It runs
    ''' before FnBuildMiscTxnHdrDS, so FASTxnID is the header value as received from the screen, not
    ''' strIGrp.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String


        Try
            Dim dsRows As DataRow
            dsRows = dsFasDet.Tables("FASDet").NewRow()
            dsFasDet.Tables("FASDet").Rows.Add(dsRows)
            Dim strDSXml As String

            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                ' The login date (strLogDt) is used as the creation date, not the date-time value
                ' used for the other audit columns.
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With

            strDSXml = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return (strDSXml)
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#End Region

#Region "UNAUTHORIZED TABLE UPDATE  : FOR STAGE E TO SATGE --FN SETUNAUTHORIZE"

    ''' <summary>
    ''' Records the screen XML as a pending approval. For MC an existing pending record is updated;
    ''' if none is found, one is inserted. For other tags a record is always inserted. When a parent
    ''' menu is set and no parent record exists yet, the parent record with _ParentXML is inserted
    ''' first, and a failure there stops the own insert. Any insert result other than "-1" becomes
    ''' "0", which FnSetMiscTran turns into message E002 and a rollback.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String,
                           ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()

        Dim arRes As String()
        ReDim arRes(2)

        Try

            With objUnAuth

                ' FuncInitComp runs before the fetches and inserts so that objUnAuth starts from
                ' its initial state on each call.
                .FuncInitComp()

                ' If Editing Pending Records..
                If Oprtn = "MC" Then
                    ' A fetch result of "0" is handled as "no pending record yet" and leads to an
                    ' insert; any other result leads to FnUpdateUnAuth on the existing record.
                    arRes = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If arRes(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            arRes = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If arRes(0) = "0" Then
                                arRes = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If arRes(0) = "-1" Then
                                    arRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If arRes(0) <> "-1" Then
                                        arRes(0) = "0"
                                    End If
                                Else
                                    arRes(0) = "0"
                                End If
                            Else
                                arRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If arRes(0) <> "-1" Then
                                    arRes(0) = "0"
                                End If
                            End If
                        Else
                            arRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arRes(0) <> "-1" Then
                                arRes(0) = "0"
                            End If
                        End If
                    Else
                        arRes = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        arRes = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If arRes(0) = "0" Then
                            arRes = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If arRes(0) = "-1" Then
                                arRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If arRes(0) <> "-1" Then
                                    arRes(0) = "0"
                                End If
                            Else
                                arRes(0) = "0"
                            End If
                        Else
                            arRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If arRes(0) <> "-1" Then
                                arRes(0) = "0"
                            End If
                        End If
                    Else
                        arRes = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If arRes(0) <> "-1" Then
                            arRes(0) = "0"
                        End If
                    End If
                End If

            End With
            Return arRes

        Catch
            Throw
        End Try

    End Function

#End Region

#Region "INT_tMiscTxnDet:  Draft "

    ''' <summary>
    ''' Saves the whole screen as a draft in its own transaction. It inserts under strScrMVal when
    ''' HDU_PK_ID is empty and updates the draft with that key otherwise, then appends P005 on
    ''' success or P026 on failure.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()


        Dim ArrDraft(2) As String


        Try

            Dim strXml, strHduKey As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strXml = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            ' The connection must already be open under strUnqID; FnSetToDB and FnLSASMSG open it
            ' before calling here.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            strHduKey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strHduKey = "" Then
                    ArrDraft = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXml, strUsrID, strLogDtTime)
                Else
                    ArrDraft = .FnUpdateDraft(strUnqID, strHduKey, strDispFld, strXml, strUsrID, strLogDtTime)
                End If
            End With

            If ArrDraft(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                ArrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                ArrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here on the normal path. The caller's Finally block closes
            ' it again under the same key.
            objTxn.FuncCloseConnection(strUnqID)
            Return ArrDraft

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            Throw
        End Try
    End Function
#End Region

#Region "Unauthorized Records -- View Function"

    ''' <summary>
    ''' Routes view-type tags. "V" and "M" validate the key fields and then load the record with
    ''' FnFetchDetls. "G", "U" and "H" load a stored draft or pending record with FnFetchHDU. Other
    ''' tags return an array with unset elements.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Dim ArrVal() As String
        Try
            ReDim ArrVal(2)

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V", "M"
                    ArrVal = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If ArrVal(0) = "-1" Then
                        ArrVal = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    ArrVal = FnFetchHDU(XMLStr)
            End Select

            Return ArrVal
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Print"
    ''' <summary>
    ''' Builds the voucher-list report URL for the current transaction. It fills a parameter dataset
    ''' from TBLCONTROL, runs branch validation unless overridden, and reads the report's parameter
    ''' list for view "VchrLst". Each parameter is turned into a "name=value" string that ViewReport
    ''' uses to produce the URL stored in TBLCONTROLDEF. The result array carries "-1" with the
    ''' serialized screen on success, or the validation or V002 outcome otherwise.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim ArrRes(2) As String
        Dim arrResView(3) As String
        Dim ArrPM(2) As String
        Dim URL As String = ""
        Dim dsRpt, dsRes, dsPrm As New DataSet
        Dim ArrResOnclck(2) As String
        Dim strViewID As String
        Dim StrDetls As String
        Dim strBrnID As String
        Dim arrRptParID() As String
        Dim arrRptParTblName() As String
        Dim arrRptParFldName() As String
        Dim StrSSRSPstVal As String
        Dim strParamSec As String
        Dim strRVchNo As String
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrnID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strViewID = "VchrLst"
            StrSSRSPstVal = objTTDepr.FnDSToXML(dsOM)
            Dim dsVchLst As New DataSet
            ' The parameter data comes from the XML held in TBLCONTROL's second column (index 1).
            ' Both row 0 and row 1 are filled below, so that XML must produce at least two rows or
            ' an index error is thrown.
            dsVchLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1), "")
            dsVchLst.Tables(0).TableName = "TBLCONTROL"
            dsVchLst.Tables(0).Columns.Add("VchrDt")
            dsVchLst.Tables(0).Columns.Add("VchrType")
            dsVchLst.Tables(0).Columns.Add("FromDate")
            dsVchLst.Tables(0).Columns.Add("OptionType")
            dsVchLst.Tables(0).Columns.Add("ToDate")
            dsVchLst.Tables(0).Columns.Add("FromNo")
            dsVchLst.Tables(0).Columns.Add("ToNo")

            dsVchLst.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsVchLst.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsVchLst.Tables(0).Rows(0).Item("FromDate") = ""
            dsVchLst.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsVchLst.Tables(0).Rows(0).Item("ToDate") = ""
            dsVchLst.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsVchLst.Tables(0).Rows(0).Item("ToNo") = ""
            dsVchLst.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsVchLst.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsVchLst.Tables(0).Rows(1).Item("FromDate") = ""
            dsVchLst.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsVchLst.Tables(0).Rows(1).Item("ToDate") = ""
            dsVchLst.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsVchLst.Tables(0).Rows(1).Item("ToNo") = ""

            'Checking Branch Validations
            If AllowOverride <> "True" Then
                ArrRes = objbr.FnBrValidation(strMnuID, StrSSRSPstVal, strOPRTN,
                                              strUnqID, strLang, False, "", "", "", "", "")
            Else
                ArrRes(0) = "-1"
            End If
            ' Element 0 is compared with the number 0, so VB converts the string. A validation
            ' result of "0" returns that result as is, and any other value goes on to the report.
            If ArrRes(0) = 0 Then
            Else
                ArrRes(0) = "-1"
                'Calls at A Stage
                ArrRes = objReports.FnGetParamByOrder(strUnqID, strViewID)

                If ArrRes(0) = "-1" Then
                    dsRpt = objTTDepr.FnXMLToDS(ArrRes(1), "")

                    ReDim arrRptParID(dsRpt.Tables(0).Rows.Count - 1)
                    ReDim arrRptParFldName(dsRpt.Tables(0).Rows.Count - 1)
                    ReDim arrRptParTblName(dsRpt.Tables(0).Rows.Count - 1)

                    For i As Integer = 0 To dsRpt.Tables(0).Rows.Count - 1
                        arrRptParID(i) = dsRpt.Tables(0).Rows(i).Item("ParameterName")
                        arrRptParTblName(i) = dsRpt.Tables(0).Rows(i).Item("ParamTblName")
                        arrRptParFldName(i) = dsRpt.Tables(0).Rows(i).Item("ParameterField")
                        strParamSec = dsRpt.Tables(0).Rows(i).Item("ParamSection")

                        ' A parameter's section decides where its value comes from. "D" reads a
                        ' field of dsVchLst, "H" an entity variable and "V" the stored ParamValue.
                        ' For example, name "FromNo" in section "D" with FASTxnID 15 becomes
                        ' "FromNo=15".
                        If strParamSec = "D" Then
                            arrRptParID(i) = arrRptParID(i) + "=" + FnGetFldValues(dsVchLst, arrRptParTblName(i),
                                                                              arrRptParFldName(i))
                        ElseIf strParamSec = "H" Then
                            arrRptParID(i) = arrRptParID(i) + "=" + objBSyGen.FnRtnEntColValue(ColnEntVar, arrRptParFldName(i))
                        ElseIf strParamSec = "X" Then
                            arrRptParID(i) = arrRptParID(i) + "=" + StrDetls
                        ElseIf strParamSec = "V" Then
                            arrRptParID(i) = arrRptParID(i) + "=" + dsRpt.Tables(0).Rows(i).Item("ParamValue")
                        End If
                    Next

                    ' The connection is closed before ViewReport is called, and the Finally block
                    ' closes it again.
                    objTxn.FuncCloseConnection(strUnqID)
                    URL = objViewReport.ViewReport(strUnqID, strViewID, strUsrID, arrRptParID, Nothing, Nothing)
                    ArrRes(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = URL
                    strRVchNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                    ' The success message states the transaction's FASTxnID as the receipt number.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strRVchNo, "")
                    ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Else
                    ArrRes(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                End If
            End If

            Return (ArrRes)
        Finally

            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "To Get the Values of The Required Fields"

    ''' <summary>
    ''' Returns the named field of the first row of the first table with the given name. A blank or
    ''' all-space value becomes the literal string "Null"; for example "  " returns "Null". When no
    ''' table matches, the function reaches its end and returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim obj As Object
        Dim i As Integer
        Try
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    obj = Ds.Tables(i).Rows(0)(FieldName)
                    If Len(Trim(CStr(obj))) = 0 Then
                        obj = "Null"
                    End If
                    Return (obj)
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#End Region

#Region "SUB FUNCTIONS TO BE USED BY THE MAIN FUNCTIONS"

    ''' <summary>
    ''' Loads a saved transaction for "V" or "M". For "V" the database rows become the detail grid
    ''' and the record-status entity values are filled. For "M" the pending record is loaded through
    ''' FnChkRtnDS, whether or not the database select found the record. Non-success results are
    ''' then turned into messages: "6" gives P009, and a result whose element 2 is not "0" gives
    ''' P019 for "V" and V017 otherwise.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim ArrDetls(), ArrRes() As String
        Dim strIBTNo, strTxnID, strBusnDt, strVchNo As String
        Try

            ReDim ArrDetls(2), ArrRes(2)
            Dim dsDetl As New DataSet
            With objDAL

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"

                If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
                End If

                strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                strTxnID = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                ' The select uses the current tag, menu, FASTxnID and business date. A status of
                ' "-1" means rows were found.
                ArrRes = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strTxnID, strVchNo, strBusnDt, "0")

                If ArrRes(0) = "-1" Then

                    If strOPRTN = "V" Then
                        dsDetl = objTTDepr.FnXMLToDS(ArrRes(1), "")
                        dsDetl.Tables(0).TableName = "ITEMDET"
                        ' As in FnFetchFrmDB, FASTxnID and BusnDt are removed from the rows so the
                        ' grid XML holds only detail columns.
                        dsDetl.Tables(0).Columns.Remove("FASTxnID")
                        dsDetl.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDetl)
                        strScrMVal = strIBTNo & "|" & strTxnID & "|" & strBusnDt
                        ' Record-status entity values are looked up under the same
                        ' IBTNo|FASTxnID|BusnDt key that was used when the record was saved.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And ArrRes(0) = "-1" Then
                        strScrMVal = strIBTNo & "|" & strTxnID & "|" & strBusnDt
                        ArrRes = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                        If ArrRes(0) = "-1" Then
                            ArrRes = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrRes(1), ""), XMLstr)
                        End If
                    Else
                        ' A found record with any other tag is reported as V038, with element 2
                        ' set to "0" so the mapping below passes this message through unchanged.
                        ArrRes(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        ArrRes(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And ArrRes(0) = "0" Then
                    strScrMVal = strIBTNo & "|" & strTxnID & "|" & strBusnDt
                    ArrRes = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                    If ArrRes(0) = "-1" Then
                        ArrRes = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrRes(1), ""), XMLstr)
                    End If
                End If


                If ArrRes(0) = "-1" Then
                    ArrDetls(0) = "-1"
                    ArrDetls(1) = ArrRes(1)
                ElseIf ArrRes(0) = "6" Then
                    ArrDetls(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations",
                                                        objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    ArrDetls(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' A result whose element 2 is "0" passes its element 1 through, keeping a
                    ' message that was already serialized.
                    If ArrRes(2) = "0" Then
                        ArrDetls(0) = "0"
                        ArrDetls(1) = ArrRes(1)
                    Else
                        ArrDetls(0) = "0"
                        If strOPRTN = "V" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process",
                                                                    objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations",
                                                        objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        End If
                        ArrDetls(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If


                Return ArrDetls
            End With

        Catch
            Throw

        End Try
    End Function
#Region "Function to Fetch HDU Deatils while u In "


    ''' <summary>
    ''' Loads a stored screen by the HDU_PK_ID key. "G" loads a draft and "U" a pending record, each
    ''' passed to FnChkRtnDS to become the new dsOM; "H" makes no lookup. An empty key returns "0"
    ''' with the request XML. Any result other than "-1" then gets Err012, Err011 or Err013 by tag,
    ''' and element 1 is replaced with the re-serialized screen.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim dtTxnAcct, dtTotalAcctNew, dtmstr, dtdetl As DataTable
        Try

            Dim ArrDetl(2), ArrRes(2) As String
            Dim dsDraft, dsunth As New DataSet
            dtmstr = New DataTable(strTNameHdr)
            dtdetl = New DataTable("TBLCONTROL")
            dtTxnAcct = New DataTable("TBLCONTROLDEF")
            dtTotalAcctNew = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ArrDetl = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If ArrDetl(0) = "-1" Then
                        ArrDetl = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrDetl(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    ArrDetl = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If ArrDetl(0) = "-1" Then
                        ArrDetl = FnChkRtnDS(objTTDepr.FnXMLToDS(ArrDetl(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                End If
            Else
                ArrDetl(0) = "0"
                ArrDetl(1) = XMLstr
            End If

            If ArrDetl(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error",
                                                                objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error",
                                                                objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error",
                                                                objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                ArrDetl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return (ArrDetl)


        Catch
            Throw

        End Try
    End Function
#End Region

    ''' <summary>
    ''' Replaces dsOM with the screen stored inside a draft or pending record. The stored XML is
    ''' read from the first column of the first row and parsed, and the incoming HDU_PK_ID is kept
    ''' so the next save refers to the same draft or record. When the outer dataset has no tables or
    ''' rows, the returned array keeps unset elements, which callers treat as not "-1".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsTmp As New DataSet
            Dim strHduKey As String
            Dim ArrRtn(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strHduKey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim strDSXml As String = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strDSXml, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            ' The key taken from the request overrides the one inside the stored
                            ' XML, so the next save updates or deletes the record that was just
                            ' opened.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHduKey
                            ArrRtn(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                ' For "U" the composite key is rebuilt from the loaded screen,
                                ' because the request did not carry the IBT number, transaction ID
                                ' and date of the stored record.
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ArrRtn(0) = "0"
                            ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        ArrRtn(0) = "0"
                        ArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If

            Return ArrRtn

        Catch
            Throw
        End Try
    End Function
#End Region

#Region "DS TO BE FILLED IN ITS PARENT FORM"

#Region "FAS DS: Initializes The DS Which Will Give FAS A DS   "

    ''' <summary>
    ''' Recreates DsFas with its TransactionDetails table. It must run right before FnBuildFASRecs,
    ''' which adds rows and addresses them by the grid's row index.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Dim myDrColl As System.Data.DataColumnCollection
        Try

            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")

            'Code to define DataTable columns.
            myDrColl = DsFas.Tables(0).Columns

            'Code for Adding Field Names for the Above DataTable.
            With myDrColl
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
    ''' Turns each grid row into a FAS JV row. Both DrAmt and CrAmt are copied as they are, the type
    ''' becomes "D" or "C", the currency is the session's branch currency (strCyId) rather than the
    ''' row's TxnCyID, and the available date is the session business date. IsRvrsl comes from the
    ''' header.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dsrows As DataRow
        Dim i As Integer
        Dim strDSXml As String


        Try

            For i = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dsrows = DsFas.Tables("TransactionDetails").NewRow()
                DsFas.Tables("TransactionDetails").Rows.Add(dsrows)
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
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                End With
            Next
            strDSXml = objTTDepr.FnXMLInAttrFrmt(DsFas)

            Return (strDSXml)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region


#End Region

#Region "TOOLS"

#Region "Auto Number"

    ''' <summary>
    ''' Returns the next sequence value for the purpose and branch, without advancing it. When the
    ''' XML yields no table or no row, the function reaches its end and returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsSeqCreatorXML, dsSeqCreator As New DataSet
            Dim strCurVal As String

            dsSeqCreatorXML = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID), "")

            If dsSeqCreatorXML.Tables.Count > 0 Then

                If dsSeqCreatorXML.Tables(0).Rows.Count > 0 Then
                    strCurVal = dsSeqCreatorXML.Tables(0).Rows(0).Item("Value")

                    Return (strCurVal)

                End If
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Advances the sequence past strCurVal. When the result's Changed column is not "0", the
    ''' sequence's new Value is returned; otherwise strCurVal is returned unchanged.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)

        Try

            Dim dsSeqCreatorXML, dsSeqCreator As New DataSet
            Dim strNextID As String

            dsSeqCreator = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsSeqCreator.Tables(0).Rows(0).Item("Changed") <> "0" Then

                strNextID = dsSeqCreator.Tables(0).Rows(0).Item("Value")
            Else
                strNextID = strCurVal

            End If
            Return (strNextID)

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value and then advances the sequence under the request key. For example, if
    ''' GetNextValue gives "101" and SetNextValue reports Changed "1" with Value "102", the result
    ''' is "102"; with Changed "0" it is "101". Without a returned row the result is Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)

        Dim dsSeqCreatorXML, dsSeqCreator As DataSet
        Dim strCurVal As String

        Try

            dsSeqCreatorXML = New DataSet
            dsSeqCreator = New DataSet
            dsSeqCreatorXML = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If dsSeqCreatorXML.Tables.Count > 0 Then
                If dsSeqCreatorXML.Tables(0).Rows.Count > 0 Then
                    strCurVal = dsSeqCreatorXML.Tables(0).Rows(0).Item("Value")
                    dsSeqCreator = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBrID), "")
                    ' Only an exact "1" selects the advanced value, while FnSetID accepts any
                    ' value other than "0".
                    If dsSeqCreator.Tables(0).Rows(0).Item("Changed") = "1" Then
                        Return (dsSeqCreator.Tables(0).Rows(0).Item("Value"))

                    Else
                        Return (strCurVal)
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Makes sure the string column exists on the first table and sets it on every row, but skips
    ''' empty values. The call then only creates the column and leaves existing values in place.
    ''' Column lookup in a DataColumnCollection ignores case, so "LSTAPPRVDBY" set here is the
    ''' column that builders read as "LstApprvdBy".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim intCnt As Integer
            If DSet.Tables(0).Columns.Contains(ItmName) = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            For intCnt = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intCnt).Item(ItmName) = ItmVal
                End If
            Next
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row HeaderDetail dataset from session and group values and returns it as XML.
    ''' The dataset name set later ("NewDataSet") replaces "DETAIL" before serialization, and
    ''' InsGrpID reflects the strIGrp of the last build on this instance.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim dsrowh As DataRow
        Dim arrStrApp(2) As String
        Dim strDSH As String
        Try

            dsApproval = New DataSet
            Dim myDrColl As System.Data.DataColumnCollection
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                myDrColl = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With

            With myDrColl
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

            dsrowh = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(dsrowh)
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

            strDSH = objTTDepr.FnDSToXML(dsApproval)

            Return (strDSH)

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The local strTaskGrp is never assigned, so the value written for N and NC is just
    ''' "HideKeyFlds".
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet


        Dim strTable As String
        Dim strTaskGrp As String
        Try
            strTable = "INT_tMiscTxnDet"
            ' Only "N" and "NC" change the task-name entity variable; for other tags it keeps
            ' whatever value the request carried, and the dataset is returned unchanged in every
            ' case.
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskGrp & "HideKeyFlds")
            End If
            Return (dsOM)
        Catch
            Throw
        End Try

    End Function
#End Region

End Class
#End Region
