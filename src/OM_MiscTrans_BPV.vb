' Serves a miscellaneous-transaction screen. Each public entry point parses the incoming XML into
' the shared dataset dsOM and the entity collection ColnEntVar, then opens a connection keyed by
' user, menu and timestamp. It then acts on the operation tag and returns a string array: "-1" in
' the first slot means success, "0" means failure, and the reply XML sits in the second slot. A
' save turns dsOM and the grid XML into header, detail and ledger XML. It writes them through the
' data layer, the ledger poster and the unauthorised-record store inside one transaction. The
' private helpers read class fields that earlier steps of the same call set, so an instance must
' handle one request at a time and keep the call order the entry points use.
Imports System.Xml
Imports ttdal
Imports ttexception

Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports

Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.BRValidation

Imports WELNONO.FAS

Public Class OM_MiscTrans_BPV
    Private objAdds As New DAL_Address
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objBL As New WELNONO.FAS.BL.BL_MiscTrans_BPV
    Private objDAL As New WELNONO.FAS.DAL.DAL_MiscTrans_BPV
    Private objILP As New clsInstLdgrPosting
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objbr As New BRValidation.ClsBRValidation
    Private objViewReport As New WELNONO.OM_Reports.Report
    Private objReports As New WELNONO.DAL_Reports.DAL_Report
    ''' <summary>
    ''' Working copy of the screen data. Every FuncGetXMLString call replaces it. The code reads the
    ''' tables TBLCONTROL, TBLCONTROLDEF, INT_tMiscTxnHdr and INT_tMiscTxnDet from it, and
    ''' FuncSetXMLString serialises it back as the reply.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' Entity values that travel with the screen XML. FnRtnEntColValue reads keys such as evUsrId
    ''' from it, and FnChngEntColValues changes them. Changes only reach the screen when
    ''' FuncSetXMLString rebuilds the reply from it.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private ColnEntVar1() As Collection
    ''' <summary>
    ''' Message language for FNReadResource lookups. Fnprint overwrites it from evUsrBrwLang, and
    ''' the new value then stays for any later call on the same instance.
    ''' </summary>
    Private strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" as soon as a transaction is begun. The catch blocks in FnSetMiscTran and
    ''' FnSetDraft roll back only when it holds "Y".
    ''' </summary>
    Private strTxnFlg As String
    ''' <summary>
    ''' The HDU_PK_ID taken from TBLCONTROLDEF by FnSetMiscTran and FnFetchHDU. A GC save uses it to
    ''' delete the draft it came from.
    ''' </summary>
    Private strKeyID As String
    Private strConn As String
    Private StrErrMsg As String
    Private XMLSchema As String
    Private strMsgs As String
    Private strScrID, strUsrID, strOPRTN, strMnuID As String
    Private strOptnTypeID As String
    Private strLogDt, strLogDtTime As String
    ''' <summary>
    ''' strUnqID keys both the connection and the transaction in DAComCon. It is the plain
    ''' concatenation of user, menu and timestamp, so user "U1", menu "M9" and time "T" give
    ''' "U1M9T". Every call that begins, commits or closes must pass the same value.
    ''' </summary>
    Private strUnqID, strTNameHdr, strTNameDet As String
    Private strBrId, strOprBrID As String
    ''' <summary>
    ''' Display text passed to the draft and unauthorised-record calls. Every path in this class
    ''' sets it to an empty string first.
    ''' </summary>
    Private strDispFld As String
    Private strCyId As String
    Private DsFas As New DataSet

    ''' <summary>
    ''' Schema handed to FuncGetXMLString on every parse. The entry points also copy it to the
    ''' business-layer object before validation.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    Dim strXML As String
    Private XMLCaption As String
    Private xmlDoc As New XmlDocument
    Private strTxnId As String
    ''' <summary>
    ''' strIGrp is the group identifier shared by the header, every ledger row and the reply. For NC
    ''' and GC, FnBuildMiscTxnHdrDS draws a new one from the IGRP sequence. For MC, A and R it
    ''' reuses the existing FASTxnID.
    ''' </summary>
    Private StrVchId, strIGrp, strBusnsDt As String
    ''' <summary>
    ''' One-row scratch tables. FnBuildHdrDS and FnBuildDelXMl fill a row, serialise it and remove
    ''' it again for each grid line, so each table holds at most one row at a time.
    ''' </summary>
    Private dsOwnHdr, dsOwnDet As DataSet
    Private dsMiscHdr, dsMiscDet As DataSet
    Private dsFasDet As DataSet
    Private dsApproval As DataSet
    ''' <summary>
    ''' The highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS before it numbered any new rows.
    ''' FnBuildHdrDS starts its own counter from this value.
    ''' </summary>
    Private intFinVal As Integer
    ''' <summary>
    ''' Record key used by the unauthorised-record and draft calls. It is built as
    ''' IBTNo|FASTxnID|BusnDt, so IBTNo 0 and FASTxnID 57 give "0|57|" followed by the business
    ''' date.
    ''' </summary>
    Private strScrMVal As String = ""

#Region "XMLCaptionDeclaration"
    ''' <summary>
    ''' Caption copied to the business-layer object and to the ledger poster before they are called,
    ''' so their messages carry the screen's caption.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property

    Private _ParentScrId As String
    ''' <summary>
    ''' When this is non-empty, FnSetUnAuthorize also makes sure an unauthorised record exists under
    ''' this parent menu, holding ParentXML, before it stores the child record.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return Me._ParentScrId
        End Get
        Set(value As String)
            _ParentScrId = value
        End Set
    End Property

    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return Me._ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property

    Private _ParentXML As String
    ''' <summary>
    ''' XML stored with the parent-menu unauthorised record. It is only used when ParentMnuId is set
    ''' and no parent record exists yet.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return Me._ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property

#End Region
#Region ".Net Function"

    ''' <summary>
    ''' Returns Data as XML to MiscTrans_BPV screen
    ''' </summary>
    ''' <param name="XMLStr">XML which contains Filter/Key Condition for the screen to generate records.</param>
    ''' <returns>XML String to UI</returns>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsIBT As New DataSet
        Dim IBTNo As String
        Dim strBusnDt As String
        ' Result arrays are declared with upper bound 2, so they have three slots: status, XML and
        ' an extra value that some callees fill.
        Dim arrVal(2), arrRecStat(2), arrResult(2) As String
        Try
            ' Parses the request and refreshes the per-call fields below. Every entry point
            ' repeats this step, because the private helpers read these fields rather than taking
            ' parameters.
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
            ' Connection key for this request. The Finally block closes the connection under the
            ' same key.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo becomes "0", so the check further down can treat "0" as "no IBT
            ' number" without a separate blank test.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case Is = "N"
                    ' Tag N prepares a new entry. The transaction id is reset to "0", the key
                    ' fields are hidden through evTASKNAME, and the control credit amount is
                    ' seeded from the header's cash amount.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    dsOM.Tables("TBLCONTROL").Rows(0)("CrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("cashamt")
                    ' When the GL-head lookup succeeds, its first row supplies the defaults for
                    ' the first detail row. The option type is read from the lookup column
                    ' OptiontypeId and stored as OptnTypeID.
                    Dim arrGLHead() As String = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If arrGLHead(0) = "-1" Then
                        dsIBT = objTTDepr.FnXMLToDS(arrGLHead(1))
                        dsIBT.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = dsIBT.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = dsIBT.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = dsIBT.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = dsIBT.Tables("ITEMDET").Rows(0)("OptiontypeId")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = dsIBT.Tables("ITEMDET").Rows(0)("AcctID")
                        arrResult(0) = "-1"
                        arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        arrResult(0) = "0"
                        arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' With a non-zero IBT number the key fields are validated first. A validation
                    ' result other than "-1" is returned as it stands. On success the IBT rows are
                    ' loaded into the grid XML without their FASTxnID and BusnDt columns.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        arrResult = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If arrResult(0) = "-1" Then
                            IBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            With objDAL
                                arrVal = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, IBTNo, strBusnDt)
                                If arrVal(0) = "-1" Then
                                    dsIBT = objTTDepr.FnXMLToDS(arrVal(1))
                                    dsIBT.Tables(0).TableName = "ITEMDET"
                                    dsIBT.Tables(0).Columns.Remove("FASTxnID")
                                    dsIBT.Tables(0).Columns.Remove("BusnDt")
                                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsIBT)
                                    arrResult(0) = "-1"
                                    arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Else
                                    arrResult(0) = "0"
                                    arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If
                    Else
                        ' Without an IBT number the defaulted screen is simply returned as a
                        ' success.
                        arrResult(0) = "-1"
                        arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' View, modify and the draft and unauthorised fetches all go through FnView. For
                ' any tag not listed here, the array comes back with its slots unset.
                Case Is = "V", "M", "H", "G", "U"
                    arrResult = FnView(XMLStr)
            End Select
            ' On success the reply is parsed again so dsOM matches what will be sent. For every
            ' tag except N, the record's SendToEdit, LstModBy and LstModDt values are then copied
            ' into the status entity values.
            If arrResult(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(arrResult(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If Not strOPRTN = "N" Then
                    Dim dsRecStat As New DataSet
                    arrRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If arrRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(arrRecStat(1))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                arrResult(0) = "-1"
                arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchFrmDB = arrResult
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same prologue as FnSetToDB. For the save tags it does not write anything: it
    ''' returns the reference number from FnFetchASLSRefNo in the first slot and the FASTxnID in the
    ''' second. Draft and print tags go to the same helpers that FnSetToDB uses.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim arrResult(2) As String
        Try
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
                Case Is = "NC", "MC", "A", "GC", "R"
                    ' The first slot here holds whatever FnFetchASLSRefNo returns, not the usual
                    ' "-1" or "0" status.
                    arrResult(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    arrResult(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                Case Is = "NF", "GF"
                    arrResult = FnSetDraft(XMLStr)
                Case Is = "P"
                    arrResult = Fnprint(XMLStr, AllowOverride)
            End Select
            FnLSASMSG = arrResult
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Save entry point. After the common prologue, the tags NC, MC, A, GC and R go to FnConfirm,
    ''' NF and GF save a draft, and P prints. Each helper manages its own transaction on the
    ''' connection opened here.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim arrResult(2) As String
        Try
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
                Case Is = "NC", "MC", "A", "GC", "R"
                    arrResult = FnConfirm(XMLStr, AllowOverride)
                Case Is = "NF", "GF"
                    arrResult = FnSetDraft(XMLStr)
                Case Is = "P"
                    arrResult = Fnprint(XMLStr, AllowOverride)
            End Select
            FnSetToDB = arrResult
        Catch
            Throw
        Finally
            ' This closes the connection even on paths where FnSetDraft or Fnprint have already
            ' closed it under the same key.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' It Delet the Table  Level Data From the table
    ''' </summary>
    ''' <param name="XMLStr">Contains Unique Record Details</param>
    ''' <returns>Xml String Having details of Deleted Record</returns>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Deletes a transaction for tag D inside one transaction begun up front. Every step runs
        ' only if the previous one returned "-1", and a single commit-or-rollback decision follows
        ' at the end.
        Dim arrResult(2) As String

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
            ' The transaction starts before any check, so the approval check and all deletes below
            ' share it and roll back together.
            objTxn.FuncBeginTransaction(strUnqID)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The key must match the one used when the unauthorised record was stored:
            ' IBTNo|FASTxnID|BusnDt.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & _
            dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            Select Case strOPRTN
                Case Is = "D"
                    ' When the approved check returns "-1", the unauthorised record, the master
                    ' rows and the ledger entries are all deleted. A failed ledger delete puts its
                    ' message into StrErrMsg and forces the status to "0", so the whole delete
                    ' rolls back.
                    arrResult(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If arrResult(0) = "-1" Then
                        arrResult = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If arrResult(0) = "-1" Then
                            arrResult = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If arrResult(0) = "-1" Then
                                arrResult = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), "", "Y")
                                If arrResult(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    arrResult(1) = StrErrMsg
                                Else
                                    StrErrMsg = arrResult(1)
                                    arrResult(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' Otherwise the record may only be deleted if the send-to-edit check
                        ' passes. This path removes the unauthorised record and the master rows
                        ' but makes no ledger-delete call. A failed check appends V099 and returns
                        ' its result as the status.
                        arrResult(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If arrResult(0) = "-1" Then
                            arrResult = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If arrResult(0) = "-1" Then
                                arrResult = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If arrResult(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = arrResult(1)
                                    arrResult(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' "-1" commits. Any other status, including the "0" forced above, rolls back
                    ' every delete in the transaction.
                    If arrResult(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The reply XML is rebuilt from dsOM and the accumulated messages for every tag, so
            ' the second slot of the array always becomes screen XML.
            arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnDeleteFrmDB = arrResult
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' It Executes the business logics executed in Various Events
    ''' </summary>
    ''' <param name="XMLStr">Data XML String .</param>
    ''' <param name="Ctrl">Button Name</param>
    ''' <param name="EventName">Event Name on UI</param>
    ''' <returns>Xml String  to UI Screen</returns>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsHdl As New DataSet
        Dim arrErr(2) As String
        Dim arrFinalVal(2) As String

        Try
            ' The status is "-1" on every normal return. Failures only surface as exceptions. The
            ' Ctrl and EventName arguments do not take part in the result.
            arrFinalVal(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")


            ' The only event processing is FnSetTaskGrp, which may change evTASKNAME before the
            ' reply is serialised.
            dsOM = FnSetTaskGrp(dsOM)

            arrFinalVal(0) = "-1"
            arrFinalVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = arrFinalVal

        Catch
            Throw
        Finally
        End Try

    End Function

    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim arrResult(2) As String
        Try
            ' A new dataset is created before parsing, so nothing from an earlier request on this
            ' instance carries into the initial page.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Fills the page defaults from the entity values. The business date seeds both the
            ' header BusnDt and the detail ValueDt, and the branch currency seeds TxnCyID. OprBrID
            ' is read with the key spelled evBrID, as written.
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            arrResult(0) = "-1"
            arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = arrResult
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns Sub Tran Types XML to the calling UI.
    ''' </summary>
    ''' <param name="purpose">Determines the operation to be performed</param>
    ''' <param name="xmlstr">Contains Parameters needed for the business logic</param>
    ''' <returns>Returns XML String containing sub tran type record.</returns>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim ocol As New Microsoft.VisualBasic.Collection
        Dim oSubcol As New Microsoft.VisualBasic.Collection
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
            ' Both branches are empty, so every purpose, including TSKTY and CY, passes straight
            ' to the data layer with empty collections.
            Select Case purpose
                Case "TSKTY"
                Case "CY"
            End Select
            ' No connection is opened in this method. The list call gets only the unique key, and
            ' the dataset it returns is converted to XML as the result.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, oSubcol, ocol)
            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try
        Return FnRtnListItem
    End Function

#End Region
#Region "Private Declarations"
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim arrResult(2) As String

        Try
            ' The status is preset to "-1" so that A and R, which skip record validation, still
            ' reach FnSetMiscTran.
            arrResult(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                ' Only NC, MC and GC are validated. A validation status of "0" returns the
                ' validation array unchanged. Any other status goes on to the save.
                arrResult = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If arrResult(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    arrResult = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            FnConfirm = arrResult
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Core save. It splits dsOM into a header copy and the grid rows and stamps the approval
    ''' fields for the tag. It builds every XML payload while no transaction is open, then writes
    ''' them in one transaction, committing only when the final status is "-1".
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim arrResult(2), arrMngrAuthStat(2), arrMsg(2) As String
        Dim strDelDetl, strDelXML, strMiscTxnDet, strMiscTxnHdr, strHdr As String

        Dim dsTranMst, dsTranDet As DataSet
        Try
            dsTranMst = New DataSet
            dsTranDet = New DataSet
            Dim strFASAttchDet As String = ""
            Dim strSTDet As String = ""

            ' Reparses the request, because FnConfirm's validation may have run after the last
            ' parse and the builders read dsOM directly.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            ' Initial record key. For NC and GC it is rebuilt with the new group id after a
            ' successful insert.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""

            ' The header copy keeps only the tables not removed below. Every builder reads
            ' dsTranMst.Tables(0) as the header, so the header table must be the first one left.
            dsTranMst = dsOM.Copy
            ' Grid rows arrive as XML in TranDet_GrdXml. The detail builder writes new serial
            ' numbers and transaction ids back into this dataset.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"))
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' A status of "0" from the approval check means no approval is needed. The record
                ' is then stamped as approved by "Auto" and the FAS payloads are built at once;
                ' otherwise it is stored as pending with SendToEdit "Y".
                arrMngrAuthStat = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrMngrAuthStat(0) = "0" Then
                    FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    FnAssignToDS(dsTranMst, "REJECT", "N")
                    FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")

                    FnInitDSForFAS()
                    ' The FAS builders run before FnBuildMiscTxnHdrDS assigns strIGrp, so they
                    ' carry the FASTxnID as it stands in the header at this point.
                    strFASAttchDet = FnBuildFASRecs(dsTranMst, dsTranDet)

                    FnInitFASDS()
                    strSTDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these lines only make sure the columns
                    ' exist. Any values already present in the header stay as they were.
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
                FnAssignToDS(dsTranMst, "APPROVE", "Y")
                FnAssignToDS(dsTranMst, "REJECT", "N")
                FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFASAttchDet = FnBuildFASRecs(dsTranMst, dsTranDet)

                FnInitFASDS()
                strSTDet = FnBuildFASDet(dsTranMst, dsTranDet)
            End If

            ' Recreates the four scratch datasets. The builders only add rows, so skipping this
            ' would carry rows over from a previous save.
            FnInitializesDS()

            ' Order matters. The header builder sets strIGrp. The detail builder assigns TxnIDs
            ' and sets intFinVal. The ledger builder reads all three and matches dsMiscDet rows to
            ' grid rows by index.
            strMiscTxnHdr = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strMiscTxnDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)

            strHdr = FnBuildHdrDS(dsTranMst, dsTranDet)


            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' Only the database writes run inside the transaction, but sequence numbers drawn
                ' by the builders above are taken outside it.
                objTxn.FuncBeginTransaction(strUnqID)
                strTxnFlg = "Y"
                arrMsg = objDAL.FnInsertMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If arrMsg(0) = "-1" Then
                    ' After the insert, the new group id replaces FASTxnID in the key and the
                    ' header. Every grid row is marked "U" so that the screen treats the rows as
                    ' existing.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)

                    StrErrMsg = arrMsg(1)
                    ' P023 is filled with the new group id, so the user sees the number assigned
                    ' to the transaction.
                    strMsgs = objXMLMsg.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    arrMsg = objILP.FnInsertInstLdgrEntry(strUnqID, strHdr, "", strFASAttchDet, strSTDet, "MT", strLang, StrErrMsg, AllowOverride)
                    ' For a GC save, the draft that was loaded is deleted once posting succeeds. A
                    ' failed delete returns "0", appends P027 and causes the whole save to roll
                    ' back.
                    If strOPRTN = "GC" And arrMsg(0) = "-1" Then
                        arrMsg = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If arrMsg(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            arrMsg(1) = StrErrMsg
                        End If
                    ElseIf Not arrMsg(0) = "-1" Then
                        StrErrMsg = arrMsg(1)
                    End If
                Else
                    StrErrMsg = arrMsg(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' With no deleted grid rows, no deletion XML or ledger rows are sent. Otherwise
                ' the stored fragment is wrapped, so "<Table .../>" becomes "<NewDataSet><Table
                ' .../></NewDataSet>" before it is parsed.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelXML = ""
                    strDelDetl = ""
                Else
                    strDelXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    ' Deleted rows are turned into ledger rows with status "WH" and posted
                    ' alongside the changed rows.
                    strDelDetl = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelXML))
                End If

                objTxn.FuncBeginTransaction(strUnqID)
                strTxnFlg = "Y"
                arrMsg = objDAL.FnModifyMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If arrMsg(0) = "-1" Then
                    StrErrMsg = arrMsg(1)
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    arrMsg = objILP.FnInsertInstLdgrEntry(strUnqID, strHdr, strDelDetl, strFASAttchDet, strSTDet, "MT", strLang, StrErrMsg, AllowOverride)
                    If Not arrMsg(0) = "-1" Then
                        StrErrMsg = arrMsg(1)
                    End If
                Else
                    StrErrMsg = arrMsg(1)
                End If
            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID)
                strTxnFlg = "Y"
                ' The unauthorised record is rejected first. If that fails, arrMsg keeps its unset
                ' first slot and the final check rolls the transaction back.
                arrResult = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrResult(0) = "-1" Then
                    arrMsg = objDAL.FnRejectMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = arrMsg(1)
                End If
            ElseIf strOPRTN = "A" Then
                Dim strMsg1 As String
                strDelXML = ""
                strMsgs = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID)
                    strTxnFlg = "Y"
                    ' FnApprove answers with a code. "1" goes on to store and post. "2" is treated
                    ' as success with message P014. "3", "4" and "5" only pick a message, so their
                    ' status rolls the transaction back.
                    arrMsg = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If arrMsg(0) = "1" Then
                        arrMsg = objDAL.FnApproveMiscTran(strUnqID, strMiscTxnHdr, strMiscTxnDet, strDelXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If arrMsg(0) = "-1" Then
                            StrErrMsg = arrMsg(1)
                            objILP.ScrXmlCaption = XMLCaption
                            arrMsg = objILP.FnInsertInstLdgrEntry(strUnqID, strHdr, "", strFASAttchDet, strSTDet, "MT", strLang, StrErrMsg, AllowOverride)
                        End If
                        If arrMsg(0) = "-1" Then
                            strMsgs = ""
                            ' A third slot other than "0" from the ledger poster is reported
                            ' through message P042 with that value filled in.
                            If arrMsg(2) <> "0" Then
                                strMsgs = objXMLMsg.FnAssgnMsgParam(arrMsg(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' Approval removes the pending record. When that removal fails, E002
                            ' is shown and the non "-1" status rolls the approval back.
                            arrMsg = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If arrMsg(0) = "-1" Then
                                strMsg1 = "P003"
                            Else
                                strMsg1 = "E002"
                            End If
                        Else
                            StrErrMsg = arrMsg(1)
                        End If
                    ElseIf arrMsg(0) = "2" Then
                        strMsg1 = "P014"
                        arrMsg(0) = "-1"
                    ElseIf arrMsg(0) = "3" Then
                        strMsg1 = "P007"
                    ElseIf arrMsg(0) = "4" Then
                        strMsg1 = "V040"
                    ElseIf arrMsg(0) = "5" Then
                        strMsg1 = "P008"
                    End If
                End With
                ' When no code was chosen, strMsg1 is still unset. It compares equal to an empty
                ' string, so no message is appended.
                If Not strMsg1 = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsg1, "PROCESS", objTTDepr.FNReadResource(strMsg1, strLang, "MSG"), "")
                    If Not strMsgs = "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If

            If arrMsg(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                ' After a successful NC, GC or MC write, the whole dsOM is stored as an
                ' unauthorised record when approval is required, and always for MC. An
                ' auto-approved insert has its status forced to "-1" so that it commits.
                arrMsg = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrMsg(0) = "-1" Or strOPRTN = "MC" Then
                    arrMsg = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If arrMsg(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    arrMsg(0) = "-1"
                End If
            End If
            ' One decision covers all writes. For example, an NC whose ledger post returns "0"
            ' rolls back the master insert as well.
            If arrMsg(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrResult(0) = "-1"
                arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrResult(0) = "0"
                arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            FnSetMiscTran = arrResult

        Catch
            ' Rolls back only when a transaction was begun. Exceptions raised while the payloads
            ' were being built leave nothing open.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row MiscTxnHdr payload. It sets strIGrp, which the detail and ledger builders
    ''' then reuse. Which stamp fields are copied depends on the tag.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Dim drMiscHdr As DataRow
        Dim strMTDXML As String
        Dim dsResult, dsKeyDet As DataSet

        Try
            dsResult = New DataSet
            dsKeyDet = New DataSet

            ' The row is added before it is filled, so row 0 of the scratch table is the row
            ' written below.
            drMiscHdr = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drMiscHdr)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' A new group id comes from the IGRP sequence of the operating branch. For MC, A
                ' and R the existing FASTxnID is kept instead.
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsKeyDet = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0)("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End If

            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("TXTtrBrID") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTtrBrID")
                .Item("TXTTrnACNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTTrnACNo")
                .Item("TXTCHQSlNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTCHQSlNo")
                .Item("TXTCHQNo") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTCHQNo")
                .Item("TTDCHQDt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TTDCHQDt")
                .Item("TXTInFavour") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("TXTInFavour")
                ' IsRvrsl is copied from the stored header unchanged. The cheque and transfer
                ' fields come from dsOM rather than the header copy, but they hold the same
                ' values.
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' Each tag copies only its own stamps. R just sets Reject to "Y". Columns left
                ' unset remain null in the XML.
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
            strMTDXML = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            FnBuildMiscTxnHdrDS = strMTDXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid line. It works out each line's operation ids through
    ''' lookups, numbers new lines, and draws transaction ids for lines that lack one, writing both
    ''' back into the grid dataset.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drTranDet As DataRow
        Dim dsResult, dsOprId, dsTmp As DataSet
        Try
            Dim intCount, intCt, intdtl As Integer
            Dim strGlhdId, strPrdId, strBoId As String
            Dim strPrdType, strTxnType As String
            dsResult = New DataSet
            dsOprId = New DataSet
            dsTmp = New DataSet
            intCount = 0
            ' Finds the highest existing serial among the grid rows. Blank serials are skipped,
            ' and non-blank ones must convert with CInt.
            For intCt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intCt)("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intCt)("TxnInsGrpSlNo")) > intCount Then
                        intCount = dsTranDet.Tables(0).Rows(intCt)("TxnInsGrpSlNo")
                    End If
                End If
            Next

            intCt = 0
            ' Deleted rows count too, so a new line never reuses a deleted line's serial. With
            ' grid serials 1 and 3, a deleted serial 4 and two blank lines, the new lines get 5
            ' and 6.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) <> "" Then
                dsTmp = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows"))
                For intCt = 0 To dsTmp.Tables(0).Rows.Count - 1
                    If CInt(dsTmp.Tables(0).Rows(intCt)("TxnInsGrpSlNo")) > intCount Then
                        intCount = dsTmp.Tables(0).Rows(intCt)("TxnInsGrpSlNo")
                    End If
                Next
            End If

            ' Stored before new numbering starts, so FnBuildHdrDS begins from the same base. In
            ' the example above that base is 4.
            intFinVal = intCount

            For intdtl = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drTranDet = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drTranDet)
                strPrdId = dsTranDet.Tables(0).Rows(intdtl)("PrdID")
                strGlhdId = dsTranDet.Tables(0).Rows(intdtl)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intdtl)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intdtl)("OptnTypeID")
                ' Only the first line honours a BOID. When present, it becomes the operation id
                ' for that line, and the credit lookup is still made because its second table
                ' supplies the product type.
                If intdtl = 0 Then
                    If Not Trim(dsTranDet.Tables(0).Rows(intdtl)("BOID")) = "" Then
                        strBoId = dsTranDet.Tables(0).Rows(intdtl)("BOID")
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    ElseIf dsTranDet.Tables(0).Rows(intdtl)("TxnType") = "Credit" Then
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strBoId = dsOprId.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strBoId = dsOprId.Tables(0).Rows(0)("OprtnId")
                    End If
                Else
                    ' Later lines always take the operation id from the credit or debit lookup for
                    ' their product, whichever matches their TxnType.
                    If dsTranDet.Tables(0).Rows(intdtl)("TxnType") = "Credit" Then
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strBoId = dsOprId.Tables(0).Rows(0)("OprtnId")
                    Else
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strBoId = dsOprId.Tables(0).Rows(0)("OprtnId")
                    End If
                End If

                ' The product type comes from the lookup's second table. It selects the
                ' transaction-id sequence and the ledger name.
                strPrdType = dsOprId.Tables(1).Rows(0)("PrdType")
                dsResult = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGlhdId, IIf(strTxnType = "Debit", "D", "C"), strBoId, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(intdtl)
                    ' The serial is written back to the grid row as well as the payload, so the
                    ' reply grid and the ledger builder see the same number.
                    If Trim(dsTranDet.Tables(0).Rows(intdtl)("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intCount + 1
                        dsTranDet.Tables(0).Rows(intdtl)("TxnInsGrpSlNo") = intCount + 1
                        intCount = intCount + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intdtl)("TxnInsGrpSlNo")
                    End If
                    ' A missing TxnIDHdr is drawn from the sequence named by the product type plus
                    ' "TXN". Type X uses "XTXN". It is stored on the grid row so that later saves
                    ' keep it.
                    If Trim(dsTranDet.Tables(0).Rows(intdtl)("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intdtl)("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intdtl)("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intdtl)("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intdtl)("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intdtl)("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intdtl)("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intdtl)("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intdtl)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strBoId
                    .Item("OptnType") = dsResult.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intdtl)("OptnTypeID")
                    .Item("OptnID") = dsResult.Tables(0).Rows(0)("OptnId")
                    ' "Debit" maps to D, and anything else counts as credit. The amount follows
                    ' the same choice, taking DrAmt for debits and CrAmt otherwise.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intdtl)("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intdtl)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intdtl)("DrAmt"), dsTranDet.Tables(0).Rows(intdtl)("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intdtl)("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intdtl)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intdtl)("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' On NC every line is sent as "NI". For other tags the grid's own status per
                    ' line is sent.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intdtl)("GrdRecStatus")
                    End If
                End With
            Next

            dsMiscDet.DataSetName = "NewDataSet"
            ' The table is renamed MiscTxndet, with a lower-case d, before serialisation, so the
            ' payload carries that element name.
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            Dim strMTDXML As String
            strMTDXML = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            FnBuildMiscTxnDetDS = strMTDXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Produces the ledger payload. For each grid line it emits one Ledger element holding a single
    ''' HeaderLdgr row and a single DetailLdgr row, linked by HdrUnqID. The elements are
    ''' concatenated in grid order.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drTran As DataRow
        Dim drTranDtls As DataRow
        Dim strTranHdlrDtlsXml As String
        Dim dsOprLVT, dsOprLVD, dsOprBVT, dsOprBVD, dsOprtnDet As DataSet
        Try
            Dim intCntr, intCount As Integer
            Dim strGlhdId, strPrdId, strPrdType, strOprID, strTxnType As String
            intCntr = 0
            dsOprBVT = New DataSet
            dsOprLVD = New DataSet
            dsOprLVT = New DataSet
            dsOprBVD = New DataSet
            dsOprtnDet = New DataSet
            ' Continues serial numbering from the base that FnBuildMiscTxnDetDS recorded.
            intCount = intFinVal
            ' BRDID is added here rather than in FnInitOwnDetlDS, so a second call without
            ' FnInitializesDS in between would fail on the duplicate column.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))


            ' Index 0 of each scratch table always addresses the current line, because the
            ' previous line's rows are removed at the end of each pass.
            For intdtl = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drTran = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drTran)
                ' Four lookups per line. The product-level credit and debit ids supply OprID when
                ' there is no BOID. The general credit and debit ids supply the contra operation.
                dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intdtl)("PrdID"))
                dsOprBVD = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intdtl)("PrdID"))
                dsOprLVT = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprLVD = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strPrdType = dsOprBVT.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(intCntr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intdtl)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intdtl)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intdtl)("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The transaction id is taken from the MiscTxnDet row with the same index, so
                    ' this relies on FnBuildMiscTxnDetDS having run first on the same grid.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intdtl)("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(intdtl)("TTNDAcctlsas")
                    ' A non-blank BOID on the line overrides the looked-up operation id for that
                    ' line's direction.
                    If dsTranDet.Tables(0).Rows(intdtl)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intdtl)("BOID")) = "" Then
                            .Item("OprID") = dsOprBVT.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intdtl)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intdtl)("BOID")) = "" Then
                            .Item("OprID") = dsOprBVD.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intdtl)("BOID")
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
                        ' In a modification, lines with grid status MI or NI are sent as inserts
                        ' and all others as updates. Every line then gets the modification stamp
                        ' as its created date and user.
                        If dsTranDet.Tables(0).Rows(intdtl)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intdtl)("GrdRecStatus") = "NI" Then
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
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intdtl)("TxnCyID")
                    ' The one-based line position links the header and detail rows. The third grid
                    ' line gets HdrUnqID 3 on both rows.
                    .Item("HdrUnqID") = intdtl + 1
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
                ' The header row's inner XML opens the Ledger element. The detail row and the
                ' closing tags are appended further down the same pass.
                strTranHdlrDtlsXml = strTranHdlrDtlsXml & "<Ledger>" & "<NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                drTranDtls = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drTranDtls)
                strPrdId = dsTranDet.Tables(0).Rows(intdtl)("PrdID")
                strGlhdId = dsTranDet.Tables(0).Rows(intdtl)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intdtl)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intdtl)("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intCntr)("OprID")
                ' Option and settlement details depend on product, GL head, direction, operation
                ' id and option type. The operation id is the one just chosen for the header row.
                dsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGlhdId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intCntr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intdtl)("OptnTypeID")
                    .Item("OptnName") = dsOprtnDet.Tables(0).Rows(0)("OptnName")
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intdtl)("GLHeadID")
                    .Item("SetlmntID") = dsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intdtl)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intdtl)("DrAmt"), dsTranDet.Tables(0).Rows(intdtl)("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intdtl)("TxnID")
                    .Item("FASTxnID") = strIGrp

                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intdtl)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intdtl)("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If

                    .Item("TokenNo") = 0
                    ' Lines of product type BRS that are new (MI or NI) get a BRDID drawn from the
                    ' BRS sequence. Other lines leave it empty.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(intdtl)("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intdtl)("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If
                    ' The contra operation depends on the first grid line. If it has a BOID, every
                    ' later line uses that BOID as contra, while the first line uses the general
                    ' id of the opposite direction. Without a BOID, every line uses the opposite
                    ' direction: credit maps to the general debit id.
                    If Not Trim(dsTranDet.Tables(0).Rows(0)("BOID")) = "" Then
                        If Not intdtl = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intdtl)("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intdtl)("Narration")
                    .Item("HdrUnqID") = intdtl + 1
                    ' FnBuildMiscTxnDetDS has already filled every blank serial, so the grid value
                    ' is normally used. The counter only advances when the stored value is exactly
                    ' one space.
                    If dsTranDet.Tables(0).Rows(intdtl)("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intCount + 1
                        intCount = intCount + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intdtl)("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strTranHdlrDtlsXml &= WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strTranHdlrDtlsXml &= "</NewDataSet></Ledger>"
                ' Removing both rows resets the scratch tables, so the next line's rows land at
                ' index 0 again.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildHdrDS = strTranHdlrDtlsXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds Ledger elements for grid rows deleted during a modification, in the same shape as
    ''' FnBuildHdrDS. Every row carries status "WH", its own stored TxnIDHdr and serial, the
    ''' header's FASTxnID, and empty HdrUnqID and ValueDt.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drTran As DataRow
        Dim drTranDtls As DataRow
        Dim strTranHdlrDtlsXml As String
        Dim dsOprLVT, dsOprLVD, dsOprBVT, dsOprBVD, dsOprtnDet As DataSet
        Try
            Dim intCntr As Integer
            Dim strGlhdId, strPrdId, strPrdType, strOprID, strTxnType As String
            intCntr = 0
            dsOprBVT = New DataSet
            dsOprLVD = New DataSet
            dsOprLVT = New DataSet
            dsOprBVD = New DataSet
            dsOprtnDet = New DataSet
            For intdtl = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drTran = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drTran)
                dsOprBVT = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intdtl)("PrdID"))
                dsOprBVD = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intdtl)("PrdID"))
                dsOprLVT = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprLVD = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' The product type comes from the credit lookup's second table, as in
                ' FnBuildHdrDS.
                strPrdType = dsOprBVT.Tables(1).Rows(0)("PrdType")
                With dsOwnHdr.Tables(0).Rows(intCntr)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intdtl)("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intdtl)("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intdtl)("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intdtl)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(intdtl)("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intdtl)("BOID")) = "" Then
                            .Item("OprID") = dsOprBVT.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intdtl)("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intdtl)("BOID")) = "" Then
                            .Item("OprID") = dsOprBVD.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intdtl)("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intdtl)("TxnCyID")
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
                strTranHdlrDtlsXml = strTranHdlrDtlsXml & "<Ledger>" & "<NewDataSet>" & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                drTranDtls = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drTranDtls)
                strPrdId = dsTranDet.Tables(0).Rows(intdtl)("PrdID")
                strGlhdId = dsTranDet.Tables(0).Rows(intdtl)("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intdtl)("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intdtl)("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intCntr)("OprID")
                dsOprtnDet = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGlhdId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intCntr)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsOprtnDet.Tables(0).Rows(0)("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intdtl)("OptnTypeID")
                    .Item("OptnName") = dsOprtnDet.Tables(0).Rows(0)("OptnName")
                    .Item("OptnID") = dsOprtnDet.Tables(0).Rows(0)("OptnId")
                    .Item("SetlmntID") = dsOprtnDet.Tables(1).Rows(0)("SetlmntId")
                    .Item("SetlmntOptnName") = dsOprtnDet.Tables(1).Rows(0)("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intdtl)("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intdtl)("DrAmt"), dsTranDet.Tables(0).Rows(intdtl)("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intdtl)("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    ' The contra rule matches FnBuildHdrDS but looks at the first deleted row's
                    ' BOID, not the first grid line's.
                    If Not Trim(dsTranDet.Tables(0).Rows(0)("BOID")) = "" Then
                        If Not intdtl = 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0)("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0)("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0)("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprLVD.Tables(0).Rows(0)("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprLVT.Tables(0).Rows(0)("OprtnId")
                        End If
                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intdtl)("Narration")
                    .Item("HdrUnqID") = ""
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intdtl)("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strTranHdlrDtlsXml &= WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strTranHdlrDtlsXml &= "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            FnBuildDelXMl = strTranHdlrDtlsXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a dataset with the grid's schema that holds only the rows whose TxnType equals
    ''' strFilterTyp, such as "Debit". The schema is copied as XML so that the new table has the
    ''' same columns before rows are loaded.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim itemArray() As Object
        Dim drNew As New DataSet
        Dim xmlCopy As New DataSet
        Dim dtInner As New DataTable
        Dim drInner() As Object
        Dim intrindex As Integer
        Dim thisRow As DataRow = dtInner.NewRow
        xmlCopy = dsTranDet.Copy
        Dim sr As Object
        Dim Xmls As String
        'Don't modify the below lines 
        Xmls = xmlCopy.GetXmlSchema.ToString
        sr = New System.IO.StringReader(Xmls)
        drNew.ReadXmlSchema(sr)
        '-----------------------------
        If xmlCopy.Tables(0).DefaultView.Count <> 0 Then
            dtInner = xmlCopy.Tables(0).Copy
        End If
        ' The filter value is placed inside single quotes in a DataTable.Select expression, so it
        ' is matched as a string literal.
        drInner = xmlCopy.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        For intrindex = 0 To drInner.Length - 1
            itemArray = drInner(intrindex).ItemArray
            ' LoadDataRow with False leaves the loaded rows in the Added state instead of
            ' accepting them.
            drNew.Tables(0).LoadDataRow(itemArray, False)
        Next
        FnFilteredDS = drNew
    End Function

    ''' <summary>
    ''' Rebuilds the four scratch datasets used by the save builders. It must run before each save
    ''' so that row index 0 in each is the row the builder adds.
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
    ''' Schema for the HeaderLdgr rows that FnBuildHdrDS and FnBuildDelXMl fill one at a time. Every
    ''' column is a string, so numeric values are stored as text.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Dim dcColl As DataColumnCollection

        Try
            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            dcColl = dsOwnHdr.Tables(0).Columns
            With dcColl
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
    ''' Schema for the DetailLdgr rows. TokenNo is the only column that is not a string. BRDID is
    ''' added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()
        Dim dcColl As DataColumnCollection
        Try
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            dcColl = dsOwnDet.Tables(0).Columns

            With dcColl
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
    ''' Schema of the single MiscTxnHdr row built for each save. ApprvdDt and ApprvdBy are defined,
    ''' but the header builder does not set them.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Dim dcColl As DataColumnCollection
        Try
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            dcColl = dsMiscHdr.Tables(0).Columns

            With dcColl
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
    ''' Schema of the MiscTxnDet rows, one per grid line, all stored as strings.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Dim dcColl As DataColumnCollection
        Try
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            dcColl = dsMiscDet.Tables(0).Columns

            With dcColl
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
    ''' One-row FASDet schema. FnBuildFASDet writes into row 0, so this must run before each build.
    ''' </summary>
    Private Function FnInitFASDS()
        Dim dcColl As DataColumnCollection
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"

            dcColl = dsFasDet.Tables(0).Columns
            With dcColl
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
        Dim drFASDet As DataRow
        Dim strFasDet As String
        Try

            drFASDet = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drFASDet)

            ' CrtdDt takes the login date, not the date-time stamp that the other builders use.
            ' FASTxnID is the header's value before any new group id is assigned.
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0)("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0)("FASTxnID")
            End With
            strFasDet = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strFasDet
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes view and modify through key validation and FnFetchDetls. Draft, unauthorised and H
    ''' fetches go through FnFetchHDU. It reparses the request first, so dsOM reflects the XML
    ''' passed in.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Dim arrResult(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case Is = "V", "M"
                    arrResult = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If arrResult(0) = "-1" Then
                        arrResult = FnFetchDetls(XMLStr)
                    End If
                Case Is = "G", "U", "H"
                    arrResult = FnFetchHDU(XMLStr)
            End Select
            FnView = arrResult
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher list report. It builds a two-row filter from an XML field in TBLCONTROL
    ''' and resolves each report parameter by its section. It stores the report URL in TBLCONTROLDEF
    ''' and adds a message naming the voucher number.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean) As Object
        Dim arrResult(2), arrParam(3), arrVal(2) As String
        Dim strURL As String
        Dim arrParamName(), arrParamField(), arrParamTblName() As String
        Dim dsParams As DataSet
        Dim strParamSec, VchrNo, strBrnchId As String
        Dim Cnt As Integer
        VchrNo = ""
        dsParams = New DataSet
        Dim DsLdgr As New DataSet
        Dim dsLdgrDtls As New DataSet
        Dim arrTmp(2) As String
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrnchId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' strUnqID is not recomputed here. It relies on the value the calling entry point just
            ' set.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Dim strReportName As String
            strReportName = "VchrLst"

            Dim strChkrXml As String
            strChkrXml = objTTDepr.FnDSToXML(dsOM)
            Dim dsFilter As New DataSet

            ' The filter table is parsed from the second column of TBLCONTROL. The code writes
            ' both row 0 and row 1, so that XML must yield at least two rows.
            dsFilter = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(1))
            dsFilter.Tables(0).TableName = "TBLCONTROL"
            dsFilter.Tables(0).Columns.Add("VchrDt")
            dsFilter.Tables(0).Columns.Add("VchrType")
            dsFilter.Tables(0).Columns.Add("FromDate")
            dsFilter.Tables(0).Columns.Add("OptionType")
            dsFilter.Tables(0).Columns.Add("ToDate")
            dsFilter.Tables(0).Columns.Add("FromNo")
            dsFilter.Tables(0).Columns.Add("ToNo")

            dsFilter.Tables(0).Rows(0)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsFilter.Tables(0).Rows(0)("VchrType") = "JVP"
            dsFilter.Tables(0).Rows(0)("FromDate") = ""
            dsFilter.Tables(0).Rows(0)("OptionType") = "ALL"
            dsFilter.Tables(0).Rows(0)("ToDate") = ""
            dsFilter.Tables(0).Rows(0)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsFilter.Tables(0).Rows(0)("ToNo") = ""

            dsFilter.Tables(0).Rows(1)("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            dsFilter.Tables(0).Rows(1)("VchrType") = "JVP"
            dsFilter.Tables(0).Rows(1)("FromDate") = ""
            dsFilter.Tables(0).Rows(1)("OptionType") = "ALL"
            dsFilter.Tables(0).Rows(1)("ToDate") = ""
            dsFilter.Tables(0).Rows(1)("FromNo") = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            dsFilter.Tables(0).Rows(1)("ToNo") = ""


            ' When AllowOverride is True, business-rule validation is skipped and printing
            ' proceeds as if validation had passed.
            If AllowOverride <> "True" Then
                arrResult = objbr.FnBrValidation(strMnuID, _
                  strChkrXml, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                arrResult(0) = "-1"
            End If

            ' A validation status of 0 returns the validation array as it stands and no report is
            ' produced.
            If arrResult(0) = 0 Then

            Else

                arrResult(0) = "-1"
                arrResult = objReports.FnGetParamByOrder(strUnqID, strReportName)

                Dim xmlVar As String

                If arrResult(0) = "-1" Then
                    dsParams = objTTDepr.FnXMLToDS(arrResult(1))

                    ReDim arrParamName(dsParams.Tables(0).Rows.Count - 1)
                    ReDim arrParamField(dsParams.Tables(0).Rows.Count - 1)
                    ReDim arrParamTblName(dsParams.Tables(0).Rows.Count - 1)

                    ' Each parameter becomes "Name=value". D reads a filter field through
                    ' FnGetFldValues, H reads an entity value, X uses xmlVar, and V uses the
                    ' stored literal. A D parameter on field FromNo of TBLCONTROL yields the
                    ' FASTxnID.
                    For Cnt = 0 To dsParams.Tables(0).Rows.Count - 1
                        arrParamName(Cnt) = dsParams.Tables(0).Rows(Cnt)("ParameterName")
                        arrParamTblName(Cnt) = dsParams.Tables(0).Rows(Cnt)("ParamTblName")
                        arrParamField(Cnt) = dsParams.Tables(0).Rows(Cnt)("ParameterField")
                        strParamSec = dsParams.Tables(0).Rows(Cnt)("ParamSection")
                        If strParamSec = "D" Then
                            arrParamName(Cnt) = arrParamName(Cnt) & "=" & FnGetFldValues(dsFilter, arrParamTblName(Cnt), arrParamField(Cnt))
                        ElseIf strParamSec = "H" Then
                            arrParamName(Cnt) = arrParamName(Cnt) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, arrParamField(Cnt))
                        ElseIf strParamSec = "X" Then
                            arrParamName(Cnt) = arrParamName(Cnt) & "=" & xmlVar
                        ElseIf strParamSec = "V" Then
                            arrParamName(Cnt) = arrParamName(Cnt) + "=" + dsParams.Tables(0).Rows(Cnt)("ParamValue")
                        End If
                    Next

                    ' The connection is closed before the report is produced. The Finally block
                    ' closes it again under the same key.
                    objTxn.FuncCloseConnection(strUnqID)
                    strURL = objViewReport.ViewReport(strUnqID, strReportName, strUsrID, arrParamName)
                    arrResult(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strURL
                    VchrNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                    ' The message text joins "Receipt Number " with the FASTxnID and is not read
                    ' from the resource file.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & VchrNo, "")
                    arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    arrResult(0) = "0"
                    ' When the report parameters cannot be read, V002 is reported and nothing is
                    ' printed.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return arrResult
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the named field from row 0 of the first table with the given name. A value that is
    ''' blank after trimming becomes the literal text "Null". When no table has that name, the
    ''' function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim Cnt As Integer
        Dim strvalue As Object
        Try
            For Cnt = 0 To Ds.Tables.Count - 1
                If Ds.Tables(Cnt).TableName = TableName Then
                    strvalue = Ds.Tables(Cnt).Rows(0).Item(FieldName)
                    If Len(Trim(strvalue)) = 0 Then strvalue = "Null"
                    Return strvalue
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a stored transaction for view or modify. View fills the grid from the master rows.
    ''' Modify prefers the pending unauthorised copy, which FnChkRtnDS uses to replace dsOM.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim arrVal(2), arrResult(2) As String
        Dim dsIBT As New DataSet
        Dim IBTNo As String
        Dim strBusnDt As String
        Dim strVchNo As String
        Dim TxnId As String
        Try
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"
                ' A blank IBTNo is normalised to "0" so that the record key matches the one used
                ' when the record was stored.
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
                End If
                IBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                TxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                arrVal = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, TxnId, strVchNo, strBusnDt, "0")
                If arrVal(0) = "-1" Then
                    ' For V the grid XML drops FASTxnID and BusnDt. The record-status entity
                    ' values are then filled for the key IBTNo|TxnId|BusnDt.
                    If strOPRTN = "V" Then
                        dsIBT = objTTDepr.FnXMLToDS(arrVal(1))
                        dsIBT.Tables(0).TableName = "ITEMDET"
                        dsIBT.Tables(0).Columns.Remove("FASTxnID")
                        dsIBT.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsIBT)
                        strScrMVal = IBTNo & "|" & TxnId & "|" & strBusnDt
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        arrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And arrVal(0) = "-1" Then
                        strScrMVal = IBTNo & "|" & TxnId & "|" & strBusnDt
                        arrVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If arrVal(0) = "-1" Then
                            arrVal = FnChkRtnDS(objTTDepr.FnXMLToDS(arrVal(1)), XMLstr)
                        End If
                    Else
                        ' Tags other than V and M are refused with V038, and the third slot is set
                        ' to "0" so that the message is passed through unchanged below.
                        arrVal(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        arrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        arrVal(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And arrVal(0) = "0" Then
                    strScrMVal = IBTNo & "|" & TxnId & "|" & strBusnDt
                    arrVal = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If arrVal(0) = "-1" Then
                        arrVal = FnChkRtnDS(objTTDepr.FnXMLToDS(arrVal(1)), XMLstr)
                    End If
                End If
                If arrVal(0) = "-1" Then
                    arrResult(0) = "-1"
                    arrResult(1) = arrVal(1)
                ElseIf arrVal(0) = "6" Then
                    arrResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf arrVal(2) = "0" Then
                    arrResult(0) = "0"
                    arrResult(1) = arrVal(1)
                Else
                    arrResult(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                FnFetchDetls = arrResult
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reloads a saved draft (G) or unauthorised record (U) by the HDU_PK_ID from TBLCONTROLDEF. An
    ''' empty key fails immediately, and each tag adds its own error message on failure.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim arrResult(2), arrVal(2) As String
        Dim dtTranDet, dtTranMaster, dtControl, dtControlDef As DataTable
        Dim dsTranDet, dsTranMaster As DataSet
        Try
            dsTranDet = New DataSet
            dsTranMaster = New DataSet
            dtTranMaster = New DataTable(strTNameHdr)
            dtControl = New DataTable("TBLCONTROL")
            dtControlDef = New DataTable("TBLCONTROLDEF")
            dtTranDet = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            ' An empty key skips the lookup, so the status is "0" and the tag's error message is
            ' appended below.
            If Not strKeyID = "" Then
                If strOPRTN = "G" Then
                    arrVal = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If arrVal(0) = "-1" Then
                        ' The stored copy replaces dsOM through FnChkRtnDS, which keeps the
                        ' incoming HDU_PK_ID.
                        arrVal = FnChkRtnDS(objTTDepr.FnXMLToDS(arrVal(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    arrVal = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If arrVal(0) = "-1" Then
                        arrVal = FnChkRtnDS(objTTDepr.FnXMLToDS(arrVal(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                End If
            Else
                arrVal(0) = "0"
                arrVal(1) = XMLstr
            End If
            ' On failure the reply is rebuilt from dsOM with Err012 for G, Err013 for H or Err011
            ' for U appended.
            If Not arrVal(0) = "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                arrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchHDU = arrVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the pending unauthorised copy of the record. For MC an existing copy is updated;
    ''' otherwise a new copy is inserted. Any insert whose result is not "-1" is normalised to "0",
    ''' so FnSetMiscTran can detect failure with a single comparison.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, _
      ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim arrresult(2), ArrResult1(2) As String
        Try
            With objUnAuth
                .FuncInitComp()
                ' For MC a fetch result of "0" means no pending copy exists yet, so a new one is
                ' inserted. Any other result leads to an update with the modifier and date.
                If Oprtn = "MC" Then
                    ArrResult1 = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If ArrResult1(0) = "0" Then
                        ' When a parent menu is set and has no record, the parent record with
                        ' ParentXML is inserted first. If that insert fails, the child is not
                        ' inserted and "0" is returned.
                        If _ParentMnuId <> "" Then
                            ArrResult1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If ArrResult1(0) = "0" Then
                                ArrResult1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, _
                                OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If ArrResult1(0) = "-1" Then
                                    ArrResult1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, _
                                       OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If Not ArrResult1(0) = "-1" Then
                                        ArrResult1(0) = "0"
                                    End If
                                Else
                                    ArrResult1(0) = "0"
                                End If
                            Else
                                ArrResult1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, _
                                   OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not ArrResult1(0) = "-1" Then
                                    ArrResult1(0) = "0"
                                End If
                            End If
                        Else
                            ArrResult1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, _
                               OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not ArrResult1(0) = "-1" Then
                                ArrResult1(0) = "0"
                            End If
                        End If
                    Else
                        ' The update passes ModBy and ModDt. FnSetMiscTran supplies the current
                        ' user and timestamp for these.
                        ArrResult1 = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' For new records the same parent-then-child order applies. A parent record
                    ' that already exists leads straight to the child insert.
                    If _ParentMnuId <> "" Then
                        ArrResult1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If ArrResult1(0) = "0" Then
                            ArrResult1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, _
                            OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If ArrResult1(0) = "-1" Then
                                ArrResult1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, _
                                   OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not ArrResult1(0) = "-1" Then
                                    ArrResult1(0) = "0"
                                End If
                            Else
                                ArrResult1(0) = "0"
                            End If
                        Else
                            ArrResult1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, _
                               OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not ArrResult1(0) = "-1" Then
                                ArrResult1(0) = "0"
                            End If
                        End If
                    Else
                        ArrResult1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, _
                           OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not ArrResult1(0) = "-1" Then
                            ArrResult1(0) = "0"
                        End If
                    End If
                End If
                FnSetUnAuthorize = ArrResult1
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole dsOM as a draft in its own transaction. With no HDU_PK_ID a new draft is
    ''' inserted; otherwise the existing one is updated. P005 reports success and P026 reports
    ''' failure.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim arrResult(2) As String
        ' This local strKeyID hides the class field of the same name, so a draft save does not
        ' change the key a later save would read.
        Dim strKeyID As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim strDraftString As String
            strDraftString = objTTDepr.FnDSToXML(dsOM)
            ' The draft key uses the same IBTNo|FASTxnID|BusnDt form as the unauthorised records.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID)
            strTxnFlg = "Y"
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If strKeyID = "" Then
                    arrResult = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, _
                      strDraftString, strUsrID, strLogDtTime)
                Else
                    arrResult = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strDraftString, strUsrID, strLogDtTime)
                End If
            End With
            If arrResult(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here on success and failure alike. FnSetToDB and FnLSASMSG
            ' close it again in their Finally blocks.
            objTxn.FuncCloseConnection(strUnqID)
            FnSetDraft = arrResult
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces dsOM with a stored copy. The first cell of the given dataset holds the stored
    ''' screen XML, which is parsed and copied in. The incoming HDU_PK_ID is written back so that a
    ''' later save targets the same draft or record.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim arrResult(2) As String
        Dim dstemp As New DataSet
        Dim xmlVar, strDraftkey As String
        Try
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strDraftkey = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' Only row 0, column 0 is read. Any further rows in the stored result are
                    ' ignored.
                    xmlVar = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(xmlVar)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strDraftkey
                            arrResult(0) = "-1"
                            ' For M, U and H the record-status entity values are refreshed. For U
                            ' the key is first rebuilt from the stored record, because strScrMVal
                            ' was not set on that path.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            arrResult(0) = "0"
                            arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        arrResult(0) = "0"
                        arrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            ' When the given dataset has no table or no rows, the array is returned with its slots
            ' unset.
            FnChkRtnDS = arrResult
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema for the TransactionDetails rows that FnBuildFASRecs builds, one per grid line. The
    ''' table name is also the element name in the FAS payload.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Dim dcColl As DataColumnCollection
        Try
            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            dcColl = DsFas.Tables(0).Columns

            With dcColl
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

        Dim drFASVar As DataRow
        Dim FASVar As String
        Try

            ' Grid row N fills table row N, so DsFas must be freshly built by FnInitDSForFAS
            ' before each call.
            For intFASCntr = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drFASVar = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drFASVar)
                With DsFas.Tables(0).Rows(intFASCntr)
                    .Item("OprtngBrID") = strBrId
                    ' Every row is marked with voucher type BPV and an empty voucher number.
                    .Item("VchType") = "BPV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intFASCntr)("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intFASCntr)("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intFASCntr)("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intFASCntr)("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intFASCntr)("ValueDt")
                    ' The available date is the business date, and the currency is the branch
                    ' currency from evBrCyId rather than each line's TxnCyID.
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intFASCntr)("TxnType") = "Debit", "D", "C")
                    ' Both amounts are copied as they stand. TxnType is D only for "Debit" and C
                    ' for anything else.
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intFASCntr)("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intFASCntr)("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intFASCntr)("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0)("IsRvrsl")
                End With
            Next
            FASVar = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return FASVar
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the next sequence value for the purpose and branch without reserving it. It returns
    ''' Nothing when the sequence reply has no rows.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsTmp, dsSeq As New DataSet
            Dim strNewID As String
            With objSeqGen
                dsTmp = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strNewID = dsTmp.Tables(0).Rows(0)("Value")
                        Return strNewID
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence to accept strCurVal. A Changed flag other than "0" means the sequence
    ''' returned a different value, which is used instead; otherwise the proposed value is kept.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsTmp, dsSeq As New DataSet
            Dim strVal As String
            With objSeqGen
                dsTmp = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, _
                  "", strBrID))
                If dsTmp.Tables(0).Rows(0)("Changed") <> "0" Then
                    strVal = dsTmp.Tables(0).Rows(0)("Value")
                Else
                    strVal = strCurVal
                End If
                Return strVal
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Draws an id in two steps. It reads the next value, then commits it through SetNextValue. For
    ''' example, a proposal of "41" with Changed "0" returns "41", while Changed "1" with Value "42"
    ''' returns "42". It reads the class field strUnqID, so a prologue must have set it.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsTmp, dsSeq As DataSet
        Dim strNewID As String
        Try
            dsTmp = New DataSet
            dsSeq = New DataSet
            With objSeqGen
                dsTmp = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strNewID = dsTmp.Tables(0).Rows(0)("Value")
                        dsSeq = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strNewID, strPurpose, "", strBrID))
                        If dsSeq.Tables(0).Rows(0)("Changed") = "1" Then
                            ' Returns only when the sequence reply has rows. An empty reply makes
                            ' the function return Nothing, and callers store that as the id.
                            Return (dsSeq.Tables(0).Rows(0)("Value"))
                        Else
                            Return (strNewID)
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets a column on every row of the first table. Missing columns are added as strings. An
    ''' empty value writes nothing, so existing values survive. ADO.NET name lookup falls back to
    ''' case-insensitive matching, so LSTAPPRVDBY here sets the column later read as LstApprvdBy.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            For intCnt = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(intCnt)(ItmName) = ItmVal
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail XML from the current menu, branch, group id, business date and
    ''' user. The cheque and transfer columns are defined but left unset. The dataset is renamed to
    ''' NewDataSet before serialisation.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            dsApproval = New DataSet
            Dim arrResult(2) As String
            Dim strXML As String
            Dim dcColl As DataColumnCollection
            Dim drTran As DataRow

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

            drTran = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(drTran)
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
        Catch
            Throw
        End Try
    End Function

#End Region


    ''' <summary>
    ''' For N and NC only, it sets evTASKNAME. TaskGrp is never assigned, so the concatenation
    ''' yields just "HideKeyFlds". The dataset passed in is returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim TaskGrp As String
        Try
            Dim TxnDetTbl As String
            TxnDetTbl = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", TaskGrp & "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function
End Class
