' Serves a miscellaneous-transaction screen. Each public entry point unpacks an XML message into
' dsOM and the entity variables ColnEntVar, copies session values into instance fields, opens a
' connection keyed by strUnqID and dispatches on the operation tag. Fetches read a record from
' objDAL, the unauthorized queue or drafts. Saves go through FnSetToDB, FnConfirm and
' FnSetMiscTran, which build header, detail, ledger and FAS XML in instance DataSets and write
' them in one transaction before queueing for approval. Results are string arrays: element 0 is
' "-1" for success or "0" for failure, and element 1 is the reply XML. Private helpers rely on
' fields that an entry point has just set.
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports DAL_FAS
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports System.Xml



''' <summary>
''' Every public method overwrites the same instance fields, such as dsOM, ColnEntVar, strOPRTN,
''' strUnqID and the build DataSets. One instance can therefore serve only one request at a time,
''' because a second call running alongside would read the first call's values.
''' </summary>
Public Class OM_MiscTrans_BRVSO
    ''' <summary>
    ''' Helper objects are created once per instance and shared by all methods below. objBL and
    ''' objILP also receive per-request settings, such as the caption and schema, before they are
    ''' used.
    ''' </summary>
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New BL_MiscTrans_BRVSO
    Dim objDAL As New DAL_MiscTrans_BRVSO
    Dim objILP As New clsInstLdgrPosting

    ''' <summary>
    ''' objTxn tracks connections and transactions by the string key passed to it, and every method
    ''' here uses strUnqID as that key. Begin, commit, rollback and close must all be called with
    ''' the same value that FuncCreateConnection received.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objbr As New BRValidation.ClsBRValidation
    Dim objViewReport As New OM_Reports.Report
    Dim objReports As New DAL_Reports.DAL_Report

    ''' <summary>
    ''' Request DataSet, refilled by FuncGetXMLString when nearly every method starts. The code
    ''' expects the tables TBLCONTROL, TBLCONTROLDEF, INT_tMiscTxnHdr and INT_tMiscTxnDet, and reads
    ''' only row 0 of each. A missing table or row raises an exception, which the callers rethrow.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables of the request. Values are read with FnRtnEntColValue by names such as
    ''' evUsrId and changed with FnChngEntColValues. FuncSetXMLString writes them back into the
    ''' reply, so a change reaches the client only if it happens before the reply XML is built.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Language for resource messages. It starts as en-US and is replaced by Fnprint with the
    ''' browser language; the new value stays for later calls on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to Y when a method begins a transaction. The Catch blocks of FnSetMiscTran and
    ''' FnSetDraft roll back only when it is Y, so any new path that begins a transaction must set
    ''' it first.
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
    ''' Connection key made by concatenating user ID, menu ID and the request date-time; for
    ''' example, U1, M5 and T9 give U1M5T9. It is also passed to every data-access call, so those
    ''' calls run on the connection and transaction opened under it.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Set to INT_tMiscTxnHdr by the entry points. FnView, FnFetchDetls, FnFetchHDU, FnSetDraft,
    ''' FnChkRtnDS and Fnprint read it without setting it, so they depend on an entry point having
    ''' run first on this instance.
    ''' </summary>
    Dim strTNameHdr As String
    Dim strTNameDet As String
    Dim strBrId As String
    Dim strOprBrID As String
    ''' <summary>
    ''' Display text passed with queue and draft entries. Each write path resets it to an empty
    ''' string before use.
    ''' </summary>
    Dim strDispFld As String
    Dim strCyId As String
    Dim DsFas As New DataSet
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New XmlDocument
    Dim strTxnId As String
    Dim StrVchId As String
    ''' <summary>
    ''' Group number of the transaction being saved. FnBuildMiscTxnHdrDS sets it, from the IGRP
    ''' sequence for NC and GC or from the existing FASTxnID otherwise. FnBuildHdrDS, FnBuildDelXMl
    ''' and FnSetMiscTran read it afterwards, so the header build must come first.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' Working DataSets for the XML payloads. The FnInit methods replace them with fresh empty
    ''' tables before each build, and the builders assume row 0 is the row they just added.
    ''' </summary>
    Dim dsOwnHdr As DataSet
    Dim dsOwnDet As DataSet
    Dim dsMiscHdr As DataSet
    Dim dsMiscDet As DataSet
    Dim dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest existing TxnInsGrpSlNo, found by FnBuildMiscTxnDetDS before it numbers new rows.
    ''' FnBuildHdrDS starts its own counter from this value.
    ''' </summary>
    Dim intFinVal As Integer

    ''' <summary>
    ''' Key of the record in the unauthorized queue and in drafts, built as IBTNo|FASTxnID|BusnDt;
    ''' for example, IBTNo 0, FASTxnID 15 and BusnDt D1 give 0|15|D1. Delete, draft, approve, reject
    ''' and FnSetUnAuthorize must build it the same way to find the same entry.
    ''' </summary>
    Dim strScrMVal As String = ""

    ''' <summary>
    ''' Parent menu and parent XML used by FnSetUnAuthorize. When the parent menu ID is not empty
    ''' and no entry exists under it yet, an entry under that menu is created from the parent XML
    ''' before this screen's own entry.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse and copied to objBL. Set it before calling an
    ''' entry point, because each parse receives the current value.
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
    ''' Caption copied to objBL by the entry points and to objILP before each ledger posting.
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

    ''' <summary>
    ''' Loads the screen for display or for a new entry. For tag N it fills defaults from the
    ''' GL-head lookup and, when an IBT number is given, fills the IBT detail grid. For V, M, H, G
    ''' and U it delegates to FnView. On success it re-reads the result and, except for N, attaches
    ''' the record's SendToEdit and last-modified values as entity variables. Any other tag returns
    ''' an array whose elements are Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsFromGLHead As DataSet
            Dim strBusnDt As String
            Dim strIBTNo As String
            Dim strArr(2) As String
            Dim strArrRecStat(2) As String
            Dim strArrIBTDet(2) As String
            Dim strArrHdr(2) As String
            dsFromGLHead = New DataSet

            ' Parsing refills dsOM and ColnEntVar from the request. The field assignments below
            ' must follow it, because they read the fresh entity variables.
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
            ' The connection opened here is closed in the Finally block below, on success and on
            ' exception. FnView and its helpers run on it.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBT number is stored as 0, so the test further down treats it as no IBT and
            ' skips the IBT lookup. For example, an IBTNo of spaces becomes 0, and the fetch
            ' returns only the GL-head defaults.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "N"
                    ' A new entry has no group yet, so FASTxnID is set to 0. On save,
                    ' FnSetMiscTran replaces it with the number FnBuildMiscTxnHdrDS takes from the
                    ' IGRP sequence.
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = "0"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' The control debit amount is seeded from the header's InstrAmt, so both start
                    ' equal on a new entry.
                    dsOM.Tables("TBLCONTROL").Rows(0)("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("InstrAmt")
                    ' When the lookup returns -1, the first returned row supplies type, product,
                    ' GL head, account and option type for the first grid row; the source column
                    ' is spelled OptiontypeId. Otherwise the request is returned unchanged with
                    ' status 0.
                    strArrHdr = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    If strArrHdr(0) = "-1" Then
                        dsFromGLHead = objTTDepr.FnXMLToDS(strArrHdr(1), "")
                        ' The first table is renamed so its rows can be addressed by name below.
                        dsFromGLHead.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnType") = dsFromGLHead.Tables("ITEMDET").Rows(0)("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("PrdID") = dsFromGLHead.Tables("ITEMDET").Rows(0)("PrdID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("GlHeadID") = dsFromGLHead.Tables("ITEMDET").Rows(0)("GlHeadID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("AcctID") = dsFromGLHead.Tables("ITEMDET").Rows(0)("AcctID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0)("OptnTypeID") = dsFromGLHead.Tables("ITEMDET").Rows(0)("OptiontypeId")

                        strArr(0) = "-1"
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        strArr(0) = "0"
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' With an IBT number, the previous status is discarded and the result depends
                    ' on key validation and the IBT fetch. Without one, status is forced to -1, so
                    ' a failed GL-head lookup still loads the screen. For example, IBTNo 0 with GL
                    ' lookup status 0 ends as -1.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") <> "0" Then
                        ' If key validation returns anything but -1, its array goes back as the
                        ' result and the IBT fetch is skipped.
                        strArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If strArr(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                            With objDAL
                                ' The IBT rows are fetched for this IBT number and the header's
                                ' business date, under the current operation tag and menu.
                                strArrIBTDet = .FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)

                                If strArrIBTDet(0) = "-1" Then
                                    dsFromGLHead = objTTDepr.FnXMLToDS(strArrIBTDet(1), "")
                                    dsFromGLHead.Tables(0).TableName = "ITEMDET"
                                    ' FASTxnID and BusnDt are dropped from the grid rows.
                                    ' FnFetchDetls drops the same two columns, so both paths give
                                    ' TranDet_GrdXml the same shape.
                                    dsFromGLHead.Tables(0).Columns.Remove("FASTxnID")
                                    dsFromGLHead.Tables(0).Columns.Remove("BusnDt")

                                    ' The IBT rows become the detail grid in attribute XML.
                                    ' FnSetMiscTran later reads this field back as dsTranDet when
                                    ' the entry is saved.
                                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsFromGLHead)

                                    strArr(0) = "-1"
                                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                                Else
                                    strArr(0) = "0"
                                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End With
                        End If
                    Else
                        strArr(0) = "-1"
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If


                Case "V", "M", "H", "G", "U" 'This case will be executed when this method will be executed principally i.e. without any help of any other method.
                    strArr = FnView(XMLStr)
            End Select
            ' On success, the returned XML is parsed again so that dsOM and ColnEntVar match what
            ' was fetched, since FnView's helpers may have replaced dsOM.
            If strArr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strArr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                If strOPRTN <> "N" Then
                    'Code to block throug task list
                    Dim dsRecStat As New DataSet
                    ' Record status is looked up by the fetched FASTxnID with branch and business
                    ' date. When found, its SendToEdit, LstModBy and LstModDt go into the entity
                    ' variables for the client. A failed lookup leaves them unchanged, and the
                    ' fetch still succeeds.
                    strArrRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strBrId, strBusnsDt)
                    If strArrRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(strArrRecStat(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                ' The reply is rebuilt so that the entity-variable changes above are included.
                strArr(0) = "-1"
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchFrmDB = strArr
        Catch
            Throw
        Finally
            ' Runs after success and after the rethrow alike, so the connection keyed by strUnqID
            ' never outlives the call.
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Answers follow-up requests after a save. For NC, MC, A, GC and R, element 0 is the reference
    ''' number from FnFetchASLSRefNo, not a status flag, and element 1 is FASTxnID. NF and GF save a
    ''' draft, and P prints. For any other tag the elements are Nothing.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strArr(2) As String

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
                    ' The reference number is looked up by FASTxnID, operating branch and business
                    ' date.
                    strArr(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    strArr(1) = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID").ToString
                Case "NF", "GF"
                    strArr = FnSetDraft(XMLStr)
                Case "P"
                    strArr = Fnprint(XMLStr, AllowOverride)
            End Select
            FnLSASMSG = strArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Save entry point. Confirm-type tags go through FnConfirm and FnSetMiscTran, NF and GF save a
    ''' draft, and P builds the voucher report. The connection opened here is shared by those
    ''' helpers and closed in Finally. An unmatched tag returns an array of Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strArr(2) As String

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
            ' Normalizing a blank IBTNo to 0 here makes strScrMVal match the key built on fetch in
            ' FnFetchDetls, which applies the same rule.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
            End If
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strArr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strArr = FnSetDraft(XMLStr)
                Case "P"
                    strArr = Fnprint(XMLStr, AllowOverride)
            End Select
            FnSetToDB = strArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a pending record for tag D inside a RepeatableRead transaction, which is opened
    ''' before any check. Each step must return -1 for the next to run, and the final status of the
    ''' chain decides between commit and rollback, so a failure part-way undoes earlier deletes.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim arrStrDel(2) As String
            Dim intTokenNo As Integer
            Dim strPrdID As String
            Dim strPrdName As String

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
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The queue key is built in the IBTNo|FASTxnID|BusnDt form used by FnSetUnAuthorize,
            ' so FnDelUnAuthRecs finds the entry created at save time.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")

            strDispFld = ""

            Select Case strOPRTN
                Case "D"
                    ' When this check returns -1, the queue entry, the master record and the
                    ' ledger entry are deleted in that order. Otherwise, deletion goes ahead only
                    ' if FnMiscTxnSendToEditChk returns -1, and then no ledger entry is removed.
                    arrStrDel(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                    If arrStrDel(0) = "-1" Then
                        arrStrDel = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If arrStrDel(0) = "-1" Then
                            arrStrDel = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If arrStrDel(0) = "-1" Then
                                ' The ledger entry is found by branch, business date and FASTxnID.
                                ' A failure keeps its message and turns the status into 0, which
                                ' leads to rollback.
                                arrStrDel = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), "", "Y")
                                If arrStrDel(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    arrStrDel(1) = StrErrMsg
                                Else
                                    StrErrMsg = arrStrDel(1)
                                    arrStrDel(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        arrStrDel(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strOprBrID, strBusnsDt)
                        If arrStrDel(0) = "-1" Then
                            arrStrDel = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If arrStrDel(0) = "-1" Then
                                arrStrDel = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If arrStrDel(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = arrStrDel(1)
                                    arrStrDel(0) = "0"
                                End If
                            End If
                        Else
                            ' Neither check passed. Message V099 is added, and the status stays
                            ' the check's result rather than -1, so the transaction is rolled
                            ' back.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' For example, if the master delete returns 0, the status is not -1, and the
                    ' earlier queue delete is rolled back with it.
                    If arrStrDel(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The reply is built from dsOM and the accumulated messages whatever the outcome.
            arrStrDel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnDeleteFrmDB = arrStrDel
        Catch ex As Exception
            ' Any exception rolls back the open transaction before rethrowing; Finally then closes
            ' the connection.
            objTxn.FuncRollbackTransaction(strUnqID)

            Throw
        Finally

            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' UI-event hook. It re-parses the request and reads the operation tag so that FnSetTaskGrp can
    ''' set evTASKNAME for N and NC, then returns -1 with the rebuilt XML. It opens no connection.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strArr(2) As String
            Dim StrArrDD(2) As String
            Dim dsTemp As New DataSet
            Dim strShdwNo As String
            Dim strCBSAcNo As String
            StrArrDD(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            dsOM = FnSetTaskGrp(dsOM)
            StrArrDD(0) = "-1"
            StrArrDD(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = StrArrDD
        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Seeds a blank screen from session entity variables: branch, currency and value date on the
    ''' detail row, business date on the header and operating branch on the control row. dsOM is
    ''' recreated first so that no table from an earlier request carries over. Each table must
    ''' arrive with a row 0.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strArr(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0)("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strArr(0) = "-1"
            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = strArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for the given purpose as XML from objDALBSy.FnRtnListItem. The value and
    ''' type collections are passed empty, because the Select Case adds nothing to them. The result
    ''' is an XML string, not a status array, and no connection is opened in this method.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim colval As New Collection
            Dim cltype As New Collection
            dsOM = New DataSet
            Dim xmlstrOm As String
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

                Case "TSKTY" 'not default value
                Case "CY"
            End Select

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colval, cltype)
            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Record-level validation runs first for NC, MC and GC; A and R skip it because the status
    ''' starts at -1. A validation status of 0 ends the save, and its array is returned as it is;
    ''' any other status continues to FnSetMiscTran.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim strArr(2) As String
            strArr(0) = "-1"
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strArr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            If strArr(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strArr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            FnConfirm = strArr

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds and stores the transaction for NC, GC, MC, A and R. It copies the header, reads the
    ''' grid rows, stamps audit and approval columns and builds header, detail, ledger and FAS XML.
    ''' Then, inside one RepeatableRead transaction, it writes through objDAL, posts through objILP
    ''' and queues for approval. A final status of -1 commits and anything else rolls back; both
    ''' return the reply XML.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)

        Dim strArrRej() As String, strArr(2) As String, strArrRtn(2) As String
        Dim strFASRecs As String = ""
        Dim strSchFdName As String, StrTok() As String
        Dim dsTranMst As New DataSet, TCnt As Integer
        Dim strDelete As String
        Dim dsTranDet As New DataSet

        Dim strTranMst As String
        Dim strTranDet As String, strOwnXml As String
        Dim strFASDet As String = ""
        Dim strLaadXML As String
        Dim strRowDelXMl As String
        Dim strMsgCode As String

        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID is the draft or queue key. GC uses it to delete the draft once the entry
            ' is stored.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
            StrVchId = ""
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            ' The builders read Tables(0).Rows(0) of this copy as the header row. That holds once
            ' the control, detail and task tables are removed, when INT_tMiscTxnHdr is the only or
            ' first table left.
            dsTranMst = dsOM.Copy
            ' Grid rows come from TranDet_GrdXml, the attribute XML filled on fetch. The detail
            ' builder writes serial numbers and TxnIDs back into these rows.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml"), "")
            dsTranMst.Tables.Remove("INT_tMiscTxnDet")
            dsTranMst.Tables.Remove("TBLCONTROLDEF")
            dsTranMst.Tables.Remove("TBLCONTROL")
            dsTranMst.Tables.Remove("TBLOMTASK")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' When FnChkApprv returns 0, the entry is stamped at once as approved by Auto and
                ' the FAS payloads are built now. Any other value stamps it as awaiting edit with
                ' no FAS payload, leaving strFASRecs and strFASDet empty.
                strArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArr(0) = "0" Then
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                    Call FnAssignToDS(dsTranMst, "APPROVE", "Y")
                    Call FnAssignToDS(dsTranMst, "REJECT", "N")
                    Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                    ' Each FnInit call recreates its DataSet, so the builder after it starts from
                    ' an empty table and writes row indexes from 0.
                    Call FnInitDSForFAS()
                    strFASRecs = FnBuildFASRecs(dsTranMst, dsTranDet)
                    Call FnInitFASDS()
                    strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)
                Else
                    ' FnAssignToDS skips empty values, so these two lines only add the columns,
                    ' and their cells stay DBNull rather than becoming empty strings.
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(dsTranMst, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(dsTranMst, "APPROVE", "N")
                    Call FnAssignToDS(dsTranMst, "REJECT", "N")
                    Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
                End If
                Call FnAssignToDS(dsTranMst, "CRTDBY", strUsrID)
                Call FnAssignToDS(dsTranMst, "CRTDDT", strLogDtTime)

            ElseIf strOPRTN = "MC" Then
                ' A modify stamps the modifier and puts the entry back into edit state. No FAS
                ' payload is built, so its ledger posting carries none.
                Call FnAssignToDS(dsTranMst, "LSTMODBY", strUsrID)
                Call FnAssignToDS(dsTranMst, "LSTMODDT", strLogDtTime)
                Call FnAssignToDS(dsTranMst, "APPROVE", "N")
                Call FnAssignToDS(dsTranMst, "REJECT", "N")
                Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "Y")
            ElseIf strOPRTN = "A" Then
                ' Approval stamps the approver and builds the FAS payloads from the stored grid.
                Call FnAssignToDS(dsTranMst, "APPROVE", "Y")
                Call FnAssignToDS(dsTranMst, "REJECT", "N")
                Call FnAssignToDS(dsTranMst, "SENDTOEDIT", "N")
                Call FnAssignToDS(dsTranMst, "LSTAPPRVDBY", strUsrID)
                Call FnAssignToDS(dsTranMst, "LSTAPPRVDDT", strLogDtTime)
                Call FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(dsTranMst, dsTranDet)
                Call FnInitFASDS()
                strFASDet = FnBuildFASDet(dsTranMst, dsTranDet)

            End If
            ' The build order matters. The header build sets strIGrp; the detail build assigns
            ' TxnIDs and serial numbers and sets intFinVal; the ledger build then reads all of
            ' them by row index.
            Call FnInitializesDS()
            strTranMst = FnBuildMiscTxnHdrDS(dsTranMst, dsTranDet)
            strTranDet = FnBuildMiscTxnDetDS(dsTranMst, dsTranDet)
            strOwnXml = FnBuildHdrDS(dsTranMst, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The transaction starts only after all payloads are built, so an exception during
                ' building needs no rollback. strTxnFlg tells the Catch block that from now on it
                ' must roll back.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                strArr = objDAL.FnInsertMiscTran(strUnqID, strTranMst, strTranDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArr(0) = "-1" Then

                    ' After the insert, the key and FASTxnID switch to the new group number, so
                    ' the approval-queue entry and the reply both carry it. For example, IBTNo 0,
                    ' group 88 and BusnDt D1 give 0|88|D1.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") = strIGrp

                    ' All grid rows are marked U because they now exist, so a later modify reports
                    ' them as updates rather than inserts.
                    Call FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strArr(1)
                    ' Message P023 takes the new group number as its parameter.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption

                    ' Ledger posting with no delete XML, as suits a new entry. A result other than
                    ' -1 keeps its message and leads to rollback.
                    strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnXml, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)

                    ' For GC, the draft is deleted after a successful posting. If that delete
                    ' returns 0, P027 is added and the whole save rolls back, leaving the draft in
                    ' place and the new entry unsaved.
                    If strOPRTN = "GC" And strArr(0) = "-1" Then
                        strArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strArr(1) = StrErrMsg
                        End If
                    ElseIf strArr(0) <> "-1" Then
                        StrErrMsg = strArr(1)
                    End If
                Else
                    StrErrMsg = strArr(1)
                End If
            ElseIf strOPRTN = "MC" Then
                ' TranDet_DelRows holds row elements without a root, so they are wrapped in
                ' NewDataSet before parsing, and FnBuildDelXMl turns them into ledger rows marked
                ' WH. An empty value means no rows were removed, and both strings stay empty.
                If dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") = "" Then
                    strDelete = ""
                    strRowDelXMl = ""
                Else

                    strDelete = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows") & "</NewDataSet>"
                    strRowDelXMl = FnBuildDelXMl(dsTranMst, objTTDepr.FnXMLToDS(strDelete, ""))

                End If
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"

                ' Modify passes the wrapped deleted rows along with the rebuilt header and detail
                ' XML.
                strArr = objDAL.FnModifyMiscTran(strUnqID, strTranMst, strTranDet, strDelete, strMnuID, strOPRTN, strLang, Xmlstr)
                If strArr(0) = "-1" Then
                    StrErrMsg = strArr(1)
                    ' The grid XML is refreshed from dsTranDet, which now holds the serials and
                    ' TxnIDs assigned during this build.
                    dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnXml, strRowDelXMl, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strArr(0) <> "-1" Then
                        StrErrMsg = strArr(1)
                    End If

                Else
                    StrErrMsg = strArr(1)
                End If
            ElseIf strOPRTN = "R" Then
                ' Reject removes the queue entry first, and FnRejectMiscTran runs only if that
                ' returns -1. If the queue step fails, strArr still holds Nothing from its
                ' declaration, so the check below rolls back.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                strArrRej = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strArrRej(0) = "-1" Then
                    strArr = objDAL.FnRejectMiscTran(strUnqID, strTranMst, strTranDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strArr(1)
                End If
            ElseIf strOPRTN = "A" Then
                strDelete = ""
                strMsgs = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    strTxnFlg = "Y"
                    ' FnApprove's status picks the outcome. 1 continues with the approval write
                    ' and ledger posting; 2 adds P014 and counts as success. 3, 4 and 5 add P007,
                    ' V040 or P008 and, since their status is not -1, roll back.
                    strArr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strArr(0) = "1" Then
                        strArr = objDAL.FnApproveMiscTran(strUnqID, strTranMst, strTranDet, strDelete, strMnuID, strOPRTN, strLang, Xmlstr)

                        If strArr(0) = "-1" Then
                            StrErrMsg = strArr(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strArr = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnXml, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If strArr(0) = "-1" Then
                            strMsgs = ""

                            ' Element 2 of the posting result, when not 0, becomes the parameter
                            ' of message P042, which is added after the main message code.
                            If Not strArr(2) = "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(strArr(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' Once the record is approved, its queue entry is deleted. This result
                            ' decides the commit, and a failure reports E002.
                            strArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strArr(0) = "-1" Then
                                strMsgCode = "P003"
                            Else
                                strMsgCode = "E002"
                            End If
                        Else
                            StrErrMsg = strArr(1)
                        End If

                    ElseIf strArr(0) = "2" Then
                        strMsgCode = "P014"
                        strArr(0) = "-1"
                    ElseIf strArr(0) = "3" Then
                        strMsgCode = "P007"
                    ElseIf strArr(0) = "4" Then
                        strMsgCode = "V040"
                    ElseIf strArr(0) = "5" Then
                        strMsgCode = "P008"
                    End If
                End With
                ' The chosen message code is added with its resource text, followed by P042 when a
                ' parameter was set.
                If Not strMsgCode = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"), "")
                    If Not strMsgs = "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If


            ' After a create or a modify, the entry joins the approval queue inside the same
            ' transaction, but only when FnChkApprv returns "-1". A modify is always queued,
            ' because it was saved awaiting edit. For any other result the save counts as
            ' successful without queueing.
            If strArr(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArr(0) = "-1" Or strOPRTN = "MC" Then
                    ' The whole current dsOM, including the new group number, is stored as the
                    ' queue entry's XML. When the entry is opened again, FnChkRtnDS expects such
                    ' XML in the first column of the first fetched row.
                    strArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    ' A queueing failure adds E002 and leaves the status at 0, so the write above
                    ' is rolled back.
                    If strArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strArr(0) = "-1"
                End If
            End If


            ' Commit and rollback both return the reply XML with the collected messages; only
            ' element 0 differs.
            If strArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strArrRtn(0) = "-1"
                strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strArrRtn(0) = "0"
                strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnSetMiscTran = strArrRtn

        Catch
            ' An exception raised before the transaction began skips the rollback; the exception
            ' is then rethrown.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the one-row MiscTxnHdr XML. NC and GC take a new group number from the IGRP sequence
    ''' for the branch, while MC, A and R reuse the header's FASTxnID. The group number fills both
    ''' InsGrpID and FASTxnID, and which approval and audit columns are copied depends on the tag.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try


            Dim drDet As DataRow
            Dim dsTmpXML As New DataSet
            Dim dsCurrBr As New DataSet
            Dim strxmlFrmt As String


            ' FnInitMiscHdrDS must run first so that the new row is row 0, which the With block
            ' below writes.
            drDet = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                ' FnSetAutoNum draws and advances the IGRP sequence for strBrId. Its value becomes
                ' strIGrp for every later build in this save.
                strIGrp = FnSetAutoNum("IGRP", strBrId)

            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsCurrBr = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If

            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")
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
                    ' Reject sets only the Reject flag; Approve and SendToEdit remain empty in
                    ' this row.
                    .Item("Reject") = "Y"
                End If
            End With

            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            strxmlFrmt = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            FnBuildMiscTxnHdrDS = strxmlFrmt
        Catch ex As Exception

            Throw

        End Try
    End Function
    ''' <summary>
    ''' Builds one MiscTxnDet row per grid row, looking up the operation and business operation for
    ''' each. Newly assigned serial numbers and TxnIDs are written back into dsTranDet, so the
    ''' ledger build and the refreshed grid use the same values.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Try


            Dim drDet As DataRow
            Dim dsBusnsOprtn As New DataSet
            Dim dsTmp As New DataSet
            Dim strTranId As String
            Dim intTokenNo As Integer
            Dim intTotFinVal As Integer
            Dim strPrdId As String
            Dim strOprId As String
            Dim strTxnType As String
            Dim strOptnType As String
            Dim strGLHead As String
            Dim strPrdType As String
            Dim strxmlformat As String

            Dim dsTmpDel As New DataSet
            Dim intMax As Integer = 0


            Dim intTmpSlNo As Integer
            ' Finds the highest serial among the grid rows and the rows deleted in this edit, so
            ' that new rows never reuse a deleted row's number. For example, grid serials 1, blank
            ' and 3 with deleted serial 4 give 4, and the blank row gets 5.
            For c1 As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Not Trim(dsTranDet.Tables(0).Rows(c1).Item("TxnInsGrpSlNo")) = "" Then
                    If CType(dsTranDet.Tables(0).Rows(c1).Item("TxnInsGrpSlNo"), Integer) > intMax Then
                        intMax = CType(dsTranDet.Tables(0).Rows(c1).Item("TxnInsGrpSlNo"), Integer)
                    End If
                End If
            Next
            intTmpSlNo = 0
            If Not Trim(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows")) = "" Then
                dsTmpDel = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_DelRows"), "")
                For intTmpSlNo = 0 To dsTmpDel.Tables(0).Rows.Count - 1
                    If CType(dsTmpDel.Tables(0).Rows(intTmpSlNo).Item("TxnInsGrpSlNo"), Integer) > intMax Then
                        intMax = CType(dsTmpDel.Tables(0).Rows(intTmpSlNo).Item("TxnInsGrpSlNo"), Integer)
                    End If
                Next
            End If
            ' intFinVal keeps the maximum as it stands before any new numbers are added.
            intFinVal = intMax

            For c As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drDet = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drDet)
                strPrdId = dsTranDet.Tables(0).Rows(c).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(c).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(c).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(c).Item("OptnTypeID")

                ' For the first row, a non-blank BOID becomes the operation ID, and the credit
                ' lookup is made only to get PrdType. Rows without a BOID, and all later rows,
                ' take the operation ID from the lookup for their own side.
                If c = 0 Then
                    If Not Trim(dsTranDet.Tables(0).Rows(c).Item("BOID")) = "" Then
                        strOprId = dsTranDet.Tables(0).Rows(c).Item("BOID")
                        dsTmp = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)

                    ElseIf dsTranDet.Tables(0).Rows(c).Item("TxnType") = "Credit" Then
                        dsTmp = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOprId = dsTmp.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsTmp = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOprId = dsTmp.Tables(0).Rows(0).Item("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(c).Item("TxnType") = "Credit" Then
                        dsTmp = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOprId = dsTmp.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsTmp = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOprId = dsTmp.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If


                ' Table 1 of the lookup holds the product type, which names the TxnID sequence and
                ' the ledger.
                strPrdType = dsTmp.Tables(1).Rows(0).Item("PrdType")
                ' Business-operation details are looked up with the side reduced to D or C; table
                ' 0 of the result gives OptnType and OptnId.
                dsBusnsOprtn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprId, strOptnTypeID)

                With dsMiscDet.Tables(0).Rows(c)
                    ' A blank serial takes the next number, which is written to both the new row
                    ' and the grid row; existing serials are kept.
                    If Trim(dsTranDet.Tables(0).Rows(c).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intMax + 1
                        dsTranDet.Tables(0).Rows(c).Item("TxnInsGrpSlNo") = intMax + 1
                        intMax = intMax + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(c).Item("TxnInsGrpSlNo")
                    End If

                    If Trim(dsTranDet.Tables(0).Rows(c).Item("TxnIDHdr")) = "" Then
                        ' A blank TxnIDHdr is filled from the sequence named by the product type
                        ' plus TXN, so ABC gives ABCTXN. It is written back so that later saves
                        ' keep it.
                        dsTranDet.Tables(0).Rows(c).Item("TxnIDHdr") = FnSetAutoNum(strPrdType + "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(c).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(c).Item("TxnIDHdr")
                    End If

                    .Item("BrId") = dsTranDet.Tables(0).Rows(c).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(c).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(c).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(c).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(c).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If

                    .Item("OprID") = strOprId
                    .Item("OptnType") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(c).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnId")
                    ' TxnType Debit maps to D and any other value to C, and the amount comes from
                    ' DrAmt or CrAmt to match.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(c).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(c).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(c).Item("DrAmt"), dsTranDet.Tables(0).Rows(c).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(c).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(c).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(c).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC marks every row NI. Other tags keep the grid status, such as MI for rows
                    ' added during a modify, which FnBuildHdrDS also treats as inserts.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"

                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(c).Item("GrdRecStatus")
                    End If

                End With
            Next


            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            strxmlformat = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            FnBuildMiscTxnDetDS = strxmlformat

        Catch ex As Exception

            Throw
        End Try


    End Function
    ''' <summary>
    ''' Builds the ledger XML: for each grid row, one Ledger element holding a NewDataSet with one
    ''' HeaderLdgr row and one DetailLdgr row. Two grid rows give two Ledger elements, concatenated.
    ''' The rows are removed after each pass, so intVal stays 0 and each pass serializes only its
    ''' own pair.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try


            Dim drhdr As DataRow
            Dim drdet As DataRow
            Dim dsGLHeadDebit As New DataSet
            Dim dsGLHeadCredit As New DataSet
            Dim dsOprnCred As New DataSet
            Dim dsOprnDebt As New DataSet
            Dim dsBusnsOprtn As New DataSet

            Dim strPrdId As String
            Dim strOprtnId As String
            Dim strTxnType As String
            Dim intUnqId As Integer
            Dim intVal As Integer
            Dim intTotFinVal As Integer
            Dim strOptnType As String
            Dim strFinalxmlFrmt As String
            Dim strGLHead As String
            Dim strPrdType As String

            intVal = 0
            intTotFinVal = intFinVal
            ' BRDID is added to the freshly built DetailLdgr table. Calling this method twice
            ' without FnInitOwnDetlDS in between would add the column again and throw.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", Type.GetType("System.String"))

            For c As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drhdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drhdr)
                ' Both side lookups run for every row. PrdType comes from the credit lookup, and
                ' the lookup for the row's side gives the default OprID when BOID is blank.
                dsGLHeadCredit = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(c).Item("PrdID"))
                dsGLHeadDebit = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(c).Item("PrdID"))
                ' Contra operation IDs for both sides, used below to fill ContraOprtnID.
                dsOprnCred = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprnDebt = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strPrdType = dsGLHeadCredit.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intVal)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(c).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(c).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(c).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID comes from row c of dsMiscDet, so the detail build must run first,
                    ' over the same grid order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(c).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(c).Item("TTNDAcctlsas")


                    If dsTranDet.Tables(0).Rows(c).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(c).Item("BOID")) = "" Then
                            .Item("OprID") = dsGLHeadCredit.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(c).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(c).Item("BOID")) = "" Then
                            .Item("OprID") = dsGLHeadDebit.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(c).Item("BOID")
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
                        ' In a modify, rows with status MI or NI are sent as inserts and all
                        ' others as updates. All rows then take the modifier and modify time as
                        ' CrtdBy and CrtdDt.
                        If dsTranDet.Tables(0).Rows(c).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(c).Item("GrdRecStatus") = "NI" Then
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
                        ' On approval, the approver and approval time fill CrtdBy and CrtdDt as
                        ' well as the LstApprvd columns.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                    End If

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(c).Item("TxnCyID")
                    ' HdrUnqID is c + 1 on both the header and the detail row, which pairs them
                    ' within the block.
                    .Item("HdrUnqID") = c + 1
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
                strFinalxmlFrmt = strFinalxmlFrmt & "<Ledger><NewDataSet>"
                ' The content of the serialized table's NewDataSet element is taken, so the header
                ' and detail rows share the NewDataSet opened just above.
                strFinalxmlFrmt = strFinalxmlFrmt & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                drdet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drdet)
                strPrdId = dsTranDet.Tables(0).Rows(c).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(c).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(c).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(c).Item("OptnTypeID")

                strOprtnId = dsOwnHdr.Tables(0).Rows(intVal).Item("OprID")
                dsBusnsOprtn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprtnId, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intVal)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(c).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID here is the GL head ID, whereas MiscTxnDet and FnBuildDelXMl use the
                    ' business operation's OptnId.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(c).Item("GLHeadID")
                    ' Table 1 of the business-operation lookup gives the settlement ID and name.
                    .Item("SetlmntID") = dsBusnsOprtn.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtn.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(c).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(c).Item("DrAmt"), dsTranDet.Tables(0).Rows(c).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(c).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(c).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(c).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If

                    End If
                    .Item("TokenNo") = 0

                    ' For BRS products, rows being inserted (MI or NI) get a BRDID from the BRS
                    ' sequence for the branch; other rows leave it empty.
                    If strPrdType = "BRS" Then
                        If dsTranDet.Tables(0).Rows(c).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(c).Item("GrdRecStatus") = "NI" Then
                            .Item("BRDID") = FnSetAutoNum(strPrdType, strBrId)
                        End If
                    End If

                    ' If the first grid row has a BOID, every later row uses that BOID as
                    ' ContraOprtnID, and the first row uses the opposite side's operation. Without
                    ' it, every row uses the opposite side. For example, a Credit row with BOID B7
                    ' followed by a Debit row gives the debit operation, then B7.
                    If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                        If c <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnDebt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnCred.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnDebt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnCred.Tables(0).Rows(0).Item("OprtnId")
                        End If

                    End If
                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    ' Instrument type, number, cheque and drawee fields are filled from the header
                    ' only on debit rows; credit rows get empty strings.
                    .Item("InstrTyp") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(c).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(c).Item("Narration")
                    .Item("HdrUnqID") = c + 1
                    ' Only a serial equal to a single space takes the counter started from
                    ' intFinVal. Any other value, including serials written back by
                    ' FnBuildMiscTxnDetDS, is copied.
                    If dsTranDet.Tables(0).Rows(c).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intTotFinVal + 1
                        intTotFinVal = intTotFinVal + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(c).Item("TxnInsGrpSlNo")
                    End If
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strFinalxmlFrmt = strFinalxmlFrmt & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strFinalxmlFrmt = strFinalxmlFrmt & "</NewDataSet></Ledger>"
                ' Removing row 0 of both tables empties them, so the next pass writes its new rows
                ' at index 0.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next


            FnBuildHdrDS = strFinalxmlFrmt
            Return strFinalxmlFrmt
        Catch ex As Exception

            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds ledger XML for the grid rows removed in a modify, in the same Ledger block shape as
    ''' FnBuildHdrDS, with header and detail status WH. TxnID comes from each deleted row's TxnIDHdr
    ''' and FASTxnID from the header; ValueDt and HdrUnqID are empty. It reuses dsOwnHdr and
    ''' dsOwnDet after FnBuildHdrDS has emptied them.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim drhdr As DataRow
            Dim drdet As DataRow
            Dim dsTmp As New DataSet
            Dim dsGLHeadDebit As New DataSet
            Dim dsGLHeadCredit As New DataSet
            Dim dsOprnCred As New DataSet
            Dim dsOprnDebt As New DataSet
            Dim dsBusnsOprtn As New DataSet

            Dim strPrdId As String
            Dim strOprtnId As String
            Dim strTxnType As String
            Dim intUnqId As Integer
            Dim intVal As Integer
            Dim strOptnType As String
            Dim strFinalxmlFrmt As String
            Dim strGLHead As String
            Dim strPrdType As String

            intVal = 0

            For c As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drhdr = dsOwnHdr.Tables("HeaderLdgr").NewRow()
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drhdr)
                dsGLHeadCredit = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(c).Item("PrdID"))
                dsGLHeadDebit = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(c).Item("PrdID"))
                dsOprnCred = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprnDebt = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")

                strPrdType = dsGLHeadCredit.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(intVal)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(c).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(c).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(c).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(c).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    If dsTranDet.Tables(0).Rows(c).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(c).Item("BOID")) = "" Then
                            .Item("OprID") = dsGLHeadCredit.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(c).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(c).Item("BOID")) = "" Then
                            .Item("OprID") = dsGLHeadDebit.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(c).Item("BOID")
                        End If
                    End If

                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' WH is the status for rows taken out of the group; the detail row below
                    ' carries the same status.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(c).Item("TxnCyID")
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
                strFinalxmlFrmt = strFinalxmlFrmt & "<Ledger><NewDataSet>"
                strFinalxmlFrmt = strFinalxmlFrmt & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                drdet = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drdet)
                strPrdId = dsTranDet.Tables(0).Rows(c).Item("PrdID")
                strGLHead = dsTranDet.Tables(0).Rows(c).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(c).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(c).Item("OptnTypeID")

                strOprtnId = dsOwnHdr.Tables(0).Rows(intVal).Item("OprID")
                dsBusnsOprtn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdId, strGLHead, IIf(strTxnType = "Debit", "D", "C"), strOprtnId, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intVal)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(c).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID here is the business operation's OptnId, unlike FnBuildHdrDS, which
                    ' uses the GL head.
                    .Item("OptnID") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtn.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtn.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(c).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(c).Item("DrAmt"), dsTranDet.Tables(0).Rows(c).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(c).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    If Not Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) = "" Then
                        If c <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        ElseIf strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnDebt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnCred.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnDebt.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnCred.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(c).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' Deleted rows keep their original serial numbers.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(c).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strPrdType
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strFinalxmlFrmt = strFinalxmlFrmt & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strFinalxmlFrmt = strFinalxmlFrmt & "</NewDataSet></Ledger>"
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next


            FnBuildDelXMl = strFinalxmlFrmt
            Return strFinalxmlFrmt
        Catch ex As Exception

            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns a DataSet with the grid's schema but only the rows whose TxnType equals the filter,
    ''' for example Credit. The schema is copied through GetXmlSchema and ReadXmlSchema, so no rows
    ''' come along, and LoadDataRow with False leaves the copied rows in the Added state.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet

        Dim ItemArray As Object()
        Dim dstmp0 As New DataSet
        Dim dsTmpXML As New DataSet
        Dim dtTmp As New DataTable
        Dim drTmp() As Object
        Dim intArrCount As Integer
        Dim TmpDrT As DataRow
        Dim xmlReader As Object
        TmpDrT = dtTmp.NewRow
        dsTmpXML = dsTranDet.Copy
        xmlReader = New System.IO.StringReader(dsTmpXML.GetXmlSchema.ToString())
        dstmp0.ReadXmlSchema(xmlReader)
        If dsTmpXML.Tables(0).DefaultView.Count <> 0 Then dtTmp = dsTmpXML.Tables(0).Copy
        drTmp = dsTmpXML.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        For intArrCount = 0 To drTmp.Length - 1
            ItemArray = drTmp(intArrCount).ItemArray
            dstmp0.Tables(0).LoadDataRow(ItemArray, False)
        Next
        FnFilteredDS = dstmp0
    End Function
    ''' <summary>
    ''' Recreates the four build DataSets. FnSetMiscTran calls it before the header, detail and
    ''' ledger builds, so no rows remain from an earlier save.
    ''' </summary>
    Private Function FnInitializesDS()
        Try
            Call FnInitMiscHdrDS()
            Call FnInitMiscDetDS()
            Call FnInitOwnHdrDS()
            Call FnInitOwnDetlDS()
        Catch ex As Exception
            Throw

        End Try


    End Function
    ''' <summary>
    ''' Schema of one ledger header row; every column is a string. Builders may set only the columns
    ''' listed here, since setting a missing column raises ArgumentException.
    ''' </summary>
    Private Function FnInitOwnHdrDS()

        Try
            Dim ColColl As DataColumnCollection

            dsOwnHdr = New DataSet
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            ColColl = dsOwnHdr.Tables(0).Columns
            With ColColl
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
    ''' Schema of one ledger detail row. TokenNo is the only Int32 column, and the builders set it
    ''' to 0; BRDID is added later by FnBuildHdrDS.
    ''' </summary>
    Private Function FnInitOwnDetlDS()

        Try
            Dim ColColl As DataColumnCollection

            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")
            ColColl = dsOwnDet.Tables(0).Columns
            With ColColl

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
    ''' <summary>
    ''' Schema of the MiscTxnHdr row sent to the data-access write; all columns are strings.
    ''' </summary>
    Private Function FnInitMiscHdrDS()

        Try
            Dim ColColl As DataColumnCollection

            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            ColColl = dsMiscHdr.Tables(0).Columns
            With ColColl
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
    ''' <summary>
    ''' Schema of the MiscTxnDet rows; amounts and serials are held as strings.
    ''' </summary>
    Private Function FnInitMiscDetDS()

        Try
            Dim ColColl As DataColumnCollection
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"
            ColColl = dsMiscDet.Tables(0).Columns
            With ColColl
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
    ''' Creates the one-row FASDet table that FnBuildFASDet fills.
    ''' </summary>
    Private Function FnInitFASDS()

        Try

            Dim ColColl As DataColumnCollection

            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            ColColl = dsFasDet.Tables(0).Columns

            With ColColl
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
    ''' Builds the single FASDet row, with branch, business date, creating user, login date and the
    ''' header's FASTxnID, as attribute XML. FnInitFASDS must run first so that row 0 is this row.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try

            Dim drFASDet As DataRow = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drFASDet)
            Dim strXmlFrmt As String


            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            strXmlFrmt = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            FnBuildFASDet = strXmlFrmt
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes the display tags: V and M must pass key validation before FnFetchDetls, while G, U
    ''' and H go to FnFetchHDU. A failed validation returns its array directly.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strArr(0) = "-1" Then
                        strArr = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    strArr = FnFetchHDU(XMLStr)
            End Select
            FnView = strArr
        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Builds the voucher-list report for the record. The XML in column index 1 of the control row
    ''' becomes dsVchLst, whose first two rows get the business date, type JVP, option ALL and the
    ''' FASTxnID as the start number. After business-rule validation, the report parameters are
    ''' resolved, and ViewReport's URL is stored in TBLCONTROLDEF for the client.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strAry(2) As String
        Dim strOwnAry(3) As String
        Dim strEvtMsgs(2) As String
        Dim strVchList As String
        Dim dsRptParam As New DataSet
        Dim dsTmpXML As New DataSet
        Dim dsVchList As New DataSet
        Dim strReportPath As String
        Dim strRepName As String
        Dim strRepParam() As String
        Dim strRepFilter() As String
        Dim strRptName As String
        Dim strRVNo As String
        Dim strURL As String = ""
        Dim strPrdType As String
        Dim strScrVal As String
        Dim strArrBr(2) As String
        Dim strArrFlg() As String
        Dim strBrCode As String

        Dim strShadowNo As String
        Dim strCBSNo As String
        Dim strOwner As String
        Dim intRowCount As Integer
        Dim strOSInquiry As String
        Dim dsAcctDet As DataSet
        Dim strColName As String
        Dim strColValue As String
        Dim dtIType As String
        Dim dtAmount As String

        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' The browser language replaces strLang for this call and for later calls on the
            ' instance.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrCode = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' strUnqID is not recomputed here; it is the key set by the calling entry point.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strRptName = "VchrLst"

            strXML = objTTDepr.FnDSToXML(dsOM)

            Dim dsVchLst As New DataSet
            ' Column index 1 of the control row must hold XML with at least two rows, since rows 0
            ' and 1 are written below.
            dsVchLst = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(1), "")
            dsVchLst.Tables(0).TableName = "TBLCONTROL"

            dsVchLst.Tables(0).Columns.Add("VchrDt")
            dsVchLst.Tables(0).Columns.Add("VchrType")
            dsVchLst.Tables(0).Columns.Add("FromDate")
            dsVchLst.Tables(0).Columns.Add("OptionType")
            dsVchLst.Tables(0).Columns.Add("ToDate")
            dsVchLst.Tables(0).Columns.Add("FromNo")
            dsVchLst.Tables(0).Columns.Add("ToNo")
            ' Both rows carry identical values: FromNo is the record's FASTxnID, and ToNo stays
            ' empty.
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
            ' When AllowOverride is true, business-rule validation is skipped and counted as
            ' passed.
            If Not AllowOverride = "True" Then
                strAry = objbr.FnBrValidation(strMnuID, strXML, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                strAry(0) = "-1"
            End If

            ' A validation status of 0 returns the validator's array unchanged; any other status
            ' continues to the parameter lookup.
            If strAry(0) = 0 Then
            Else
                strAry(0) = "-1"

                strAry = objReports.FnGetParamByOrder(strUnqID, strRptName)

                If strAry(0) = "-1" Then
                    dsRptParam = objTTDepr.FnXMLToDS(strAry(1), "")
                    ' The arrays are sized to the parameter rows. Each name is rewritten to
                    ' name=value, and the whole array goes to ViewReport.
                    Dim strArrParamName(dsRptParam.Tables(0).Rows.Count - 1) As String
                    Dim strArrParamFld(dsRptParam.Tables(0).Rows.Count - 1) As String
                    Dim strArrTblName(dsRptParam.Tables(0).Rows.Count - 1) As String
                    For IntRptParam As Integer = 0 To dsRptParam.Tables(0).Rows.Count - 1
                        strArrParamName(IntRptParam) = dsRptParam.Tables(0).Rows(IntRptParam)("ParameterName")
                        strArrTblName(IntRptParam) = dsRptParam.Tables(0).Rows(IntRptParam)("ParamTblName")
                        strArrParamFld(IntRptParam) = dsRptParam.Tables(0).Rows(IntRptParam)("ParameterField")
                        ' ParamSection decides where each report parameter value comes from. "D"
                        ' reads a field of dsVchLst, "H" reads an entity variable, "X" uses
                        ' strVchList and "V" uses the stored ParamValue. Example: name P with
                        ' value 57 becomes "P=57".
                        Dim strParamSec As String = dsRptParam.Tables(0).Rows(IntRptParam)("ParamSection")
                        If strParamSec = "D" Then

                            ' For D, the value is read from row 0 of dsVchLst by table and field;
                            ' FnGetFldValues turns a blank value into Null.
                            strArrParamName(IntRptParam) = strArrParamName(IntRptParam) & "=" & FnGetFldValues(dsVchLst, strArrTblName(IntRptParam), strArrParamFld(IntRptParam))

                        ElseIf strParamSec = "H" Then
                            strArrParamName(IntRptParam) = strArrParamName(IntRptParam) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strArrParamFld(IntRptParam))
                        ElseIf strParamSec = "X" Then
                            strArrParamName(IntRptParam) = strArrParamName(IntRptParam) & "=" & strVchList
                        ElseIf strParamSec = "V" Then
                            strArrParamName(IntRptParam) = strArrParamName(IntRptParam) + "=" + dsRptParam.Tables(0).Rows(IntRptParam)("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report call; the Finally block closes it
                    ' again.
                    objTxn.FuncCloseConnection(strUnqID)
                    ' ViewReport receives the report name, the user and the name=value array. Its
                    ' returned URL is stored in TBLCONTROLDEF so the client can open it.
                    strURL = objViewReport.ViewReport(strUnqID, strRptName, strUsrID, strArrParamName, Nothing, Nothing)
                    strAry(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("URL") = strURL
                    strRVNo = dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID")
                    ' P010 carries fixed text followed by the FASTxnID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strRVNo, "")
                    strAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' Missing report parameters give status 0 with message V002.
                    strAry(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strAry
        Finally

            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Returns the field from row 0 of the first table whose name matches, as a string; a blank or
    ''' whitespace value becomes the literal Null. For example, 57 stays 57 and spaces give Null. If
    ''' no table matches, the function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim h As Integer
        Dim objFldValue As Object

        Try
            For h = 0 To Ds.Tables.Count - 1
                If Ds.Tables(h).TableName = TableName Then
                    objFldValue = Ds.Tables(h).Rows(0).Item(FieldName)
                    If Len(Trim(objFldValue)) = 0 Then objFldValue = "Null"
                    Return CType(objFldValue, String)
                End If
            Next
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a record by FASTxnID and business date. V returns the stored rows as the grid, with
    ''' record status. M loads the pending version from the queue, whether or not the master row was
    ''' found. The final block turns the inner status into -1 or 0 and picks the message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try

            Dim strArrRtn(2) As String
            Dim strArr(2) As String
            Dim strRetByte As String
            Dim strBusnDt As String
            Dim strTxnId As String
            Dim dsDet As New DataSet
            Dim strVchNo As String
            Dim strIBTNo As String

            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"

                ' A blank IBTNo becomes 0 so that the key built below matches the one built at
                ' save time.
                If Trim(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo")) = "" Then
                    dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") = "0"
                End If
                strIBTNo = CType(dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo"), String)
                strTxnId = CType(dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID"), String)
                strBusnDt = CType(dsOM.Tables(strTNameHdr).Rows(0)("BusnDt"), String)
                strArr = .FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strTxnId, strVchNo, strBusnDt, "0")
                If strArr(0) = "-1" Then
                    ' For V, the grid is rebuilt from the master rows and the record status is
                    ' attached using the key built from this record.
                    If strOPRTN = "V" Then
                        dsDet = objTTDepr.FnXMLToDS(strArr(1), "")
                        dsDet.Tables(0).TableName = "ITEMDET"
                        dsDet.Tables(0).Columns.Remove("FASTxnID")
                        dsDet.Tables(0).Columns.Remove("BusnDt")
                        dsOM.Tables("TBLCONTROL").Rows(0)("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDet)
                        strScrMVal = strIBTNo & "|" & strTxnId & "|" & strBusnDt
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ElseIf strOPRTN = "M" And strArr(0) = "-1" Then

                        strScrMVal = strIBTNo & "|" & strTxnId & "|" & strBusnDt
                        ' The pending version is read from the queue under the same key and
                        ' unpacked into dsOM by FnChkRtnDS.
                        strArr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strArr(0) = "-1" Then
                            strArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strArr(1), ""), XMLstr)
                        End If
                    Else
                        strArr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strArr(2) = "0"
                    End If
                ElseIf strOPRTN = "M" And strArr(0) = "0" Then

                    ' For M, a master fetch status of 0 still leads to a queue lookup, so a record
                    ' the master fetch did not return can still be loaded from the queue.
                    strScrMVal = strIBTNo & "|" & strTxnId & "|" & strBusnDt
                    strArr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strArr(0) = "-1" Then
                        strArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strArr(1), ""), XMLstr)
                    End If

                End If
                ' Status mapping: -1 passes through, and 6 gives message P009. Element 2 equal to
                ' 0 means the reply already holds its message, as for V038 above. Anything else
                ' gives P019 for V and V017 otherwise.
                If strArr(0) = "-1" Then
                    strArrRtn(0) = "-1"
                    strArrRtn(1) = strArr(1)
                ElseIf strArr(0) = "6" Then
                    strArrRtn(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strArr(2) = "0" Then
                    strArrRtn(0) = "0"
                    strArrRtn(1) = strArr(1)
                Else
                    strArrRtn(0) = "0"
                    If (strOPRTN = "V") Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    strArrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strArrRtn

            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a saved draft for G, or a queued entry for U, by the HDU_PK_ID key and unpacks it with
    ''' FnChkRtnDS. An empty key gives status 0 with the request XML. With a key, H fetches nothing,
    ''' so its status stays Nothing and Err013 is reported. Failures get Err012, Err013 or Err011
    ''' according to the tag.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim strArr(2) As String
            Dim strArrH(2) As String
            Dim dttab As DataTable
            Dim dtDefTab As DataTable
            Dim dsTmp As New DataSet
            Dim dsTmp0 As New DataSet
            Dim dtControl As DataTable
            Dim dtControlDef As DataTable
            Dim dtDate As DataTable
            dttab = New DataTable(strTNameHdr)
            dtControl = New DataTable("TBLCONTROL")
            dtControlDef = New DataTable("TBLCONTROLDEF")
            dtDate = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            If Not strKeyID = "" Then
                If strOPRTN = "G" Then
                    strArr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strArr(0) = "-1" Then
                        strArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strArr(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strArr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strArr(0) = "-1" Then
                        strArr = FnChkRtnDS(objTTDepr.FnXMLToDS(strArr(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                End If
            Else
                strArr(0) = "0"
                strArr(1) = XMLstr
            End If
            ' On success, strArr already holds FnChkRtnDS's reply.
            If strArr(0) = "-1" Then

            Else
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strArr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes the approval-queue entry under strScrMVal, which the caller must have set. For MC, an
    ''' existing entry for this menu is updated with ModBy and ModDt; otherwise, and for other tags,
    ''' a new entry is inserted. With a parent menu set, a missing parent entry is first created
    ''' from _ParentXML, and a failed parent insert stops before the child. Any insert result other
    ''' than -1 becomes 0.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim strArrH(2) As String
            Dim strArr(2) As String
            With objUnAuth
                ' FuncInitComp runs before any queue call.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    strArr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strArr(0) = "0" Then
                        If Not _ParentMnuId = "" Then
                            strArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strArr(0) = "0" Then
                                strArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If strArr(0) = "-1" Then
                                    strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    If Not strArr(0) = "-1" Then
                                        strArr(0) = "0"
                                    End If
                                Else
                                    strArr(0) = "0"
                                End If
                            Else
                                strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not strArr(0) = "-1" Then
                                    strArr(0) = "0"
                                End If
                            End If
                        Else
                            strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not strArr(0) = "-1" Then
                                strArr(0) = "0"
                            End If
                        End If
                    Else
                        ' An entry already queued for this menu is updated with the new XML rather
                        ' than duplicated.
                        strArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If Not _ParentMnuId = "" Then
                        strArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strArr(0) = "0" Then
                            strArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If strArr(0) = "-1" Then
                                strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If Not strArr(0) = "-1" Then
                                    strArr(0) = "0"
                                End If
                            Else
                                strArr(0) = "0"
                            End If
                        Else
                            strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If Not strArr(0) = "-1" Then
                                strArr(0) = "0"
                            End If
                        End If
                    Else
                        strArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If Not strArr(0) = "-1" Then
                            strArr(0) = "0"
                        End If
                    End If
                End If
            End With
            Return strArr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the whole current screen as a draft in its own transaction. With no HDU_PK_ID, a new
    ''' draft is inserted under strScrMVal; otherwise that draft is updated. Success commits with
    ''' P005, and failure rolls back with P026.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try

            Dim strArr(2) As String
            Dim strDraftId As String
            Dim drwk As DataRow
            Dim strChkFlg As Integer
            Dim strArrCpyData() As String
            Dim dsXMLData As DataSet
            Dim strxml As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strxml = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            strDraftId = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts

                If strDraftId = "" Then
                    strArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strxml, strUsrID, strLogDtTime)
                Else
                    strArr = .FnUpdateDraft(strUnqID, strDraftId, strDispFld, strxml, strUsrID, strLogDtTime)
                End If

            End With
            If strArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here too; the calling entry point's Finally closes it
            ' again.
            objTxn.FuncCloseConnection(strUnqID)
            Return strArr

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Unpacks a stored screen. The first column of the first row holds screen XML, which replaces
    ''' dsOM, and the request's HDU_PK_ID is written back so the key survives. For M, U and H,
    ''' record status is attached, and U first rebuilds strScrMVal from the restored data. An empty
    ''' outer result leaves the status as Nothing, which callers treat as failure.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsTmp As New DataSet
            Dim strKey As String
            Dim strArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKey = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim tmpxml As String = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(tmpxml, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            Dim strShdwNo As String
                            Dim strCBSNo As String
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKey
                            strArr(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0)("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0)("BusnDt")
                                Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strArr(0) = "0"
                            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strArr(0) = "0"
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the TransactionDetails table that FnBuildFASRecs fills; all its columns are strings.
    ''' </summary>
    Private Function FnInitDSForFAS() As Object
        Try
            Dim ColColl As DataColumnCollection

            DsFas = New DataSet
            DsFas.Tables.Add("TransactionDetails")
            ColColl = DsFas.Tables(0).Columns
            With ColColl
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
    ''' Adds one TransactionDetails row per grid row, with voucher type BRVSO and InitFrom FAS. The
    ''' available date is the business date, and the currency comes from the session branch rather
    ''' than the row. Debit maps to D and other types to C, and both amounts are copied.
    ''' FnInitDSForFAS must run first, since row intTRW is assumed to be the row just added.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String

        Try
            Dim drTran As DataRow
            Dim strTmpStr As String

            For intTRW As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drTran = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drTran)
                With DsFas.Tables(0).Rows(intTRW)

                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BRVSO"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intTRW).Item("PrdID")
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intTRW).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intTRW).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intTRW).Item("BrId")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intTRW).Item("ValueDt")
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intTRW).Item("TxnType") = "Debit", "D", "C")

                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intTRW).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intTRW).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intTRW).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next
            strTmpStr = objTTDepr.FnXMLInAttrFrmt(DsFas)
            FnBuildFASRecs = strTmpStr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the Value column of the sequence's next value for the given purpose and branch,
    ''' making no SetNextValue call. An empty result returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBranchID As String)

        Try
            Dim dsTmp As New DataSet
            Dim dsValue As New DataSet
            Dim strValue As String

            With objSeqGen
                dsTmp = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBranchID), "")
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strValue = dsTmp.Tables(0).Rows(0).Item("Value")
                        Return strValue
                    End If
                End If
            End With
        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Calls SetNextValue with a current value. If Changed is anything other than 0, the sequence's
    ''' Value is returned; otherwise the value passed in is returned.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try

            Dim dsTmp As New DataSet
            Dim dsValue As New DataSet
            Dim strValue As String
            With objSeqGen

                dsValue = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBranchID), "")
                If CType(dsValue.Tables(0).Rows(0).Item("Changed"), String) <> "0" Then
                    strValue = CType(dsValue.Tables(0).Rows(0).Item("Value"), String)
                Else
                    strValue = strCurVal
                End If
                Return strValue
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value, then calls SetNextValue with it. If Changed is 1, the
    ''' returned Value is used; otherwise the value read first. For example, a read of 41 with
    ''' Changed 0 gives 41, while Changed 1 with Value 42 gives 42. An empty read returns Nothing.
    ''' The strUnqID field is used as the connection key.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBranchID As String)

        Try
            Dim dsTmp As New DataSet
            Dim dsValue As New DataSet
            Dim strValue As String

            With objSeqGen

                dsTmp = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strValue = dsTmp.Tables(0).Rows(0).Item("Value")
                        dsValue = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBranchID), "")
                        If dsValue.Tables(0).Rows(0).Item("Changed") = "1" Then
                            FnSetAutoNum = dsValue.Tables(0).Rows(0).Item("Value")
                            Return FnSetAutoNum
                        Else
                            FnSetAutoNum = strValue
                            Return FnSetAutoNum
                        End If

                    End If
                End If

            End With


        Catch ex As Exception

            Throw

        End Try


    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to the first table when it is missing, then writes ItmVal
    ''' into every row. An empty ItmVal writes nothing, so a new column stays DBNull and existing
    ''' values remain. For example, GrdRecStatus U on a two-row grid sets both rows.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        Try

            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            For CCount As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(CCount).Item(ItmName) = ItmVal
                End If
            Next
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail XML for approval from the menu, branch, group number, business
    ''' date, login date and user. It reads strIGrp, so it needs the header build first.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            dsApproval = New DataSet
            Dim colDet As DataColumnCollection
            Dim drDet As DataRow
            Dim strFinalXML As String
            Dim strArr(2) As String

            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                colDet = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With colDet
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
            drDet = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(drDet)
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
            strFinalXML = objTTDepr.FnDSToXML(dsApproval)

            FnRtnXMLForApprvl = strFinalXML

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets evTASKNAME to HideKeyFlds for N and NC. strTmp is Nothing, and concatenating Nothing
    ''' with a string yields the string. The DataSet parameter shadows the dsOM field and is
    ''' returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTmp As String
        Try
            Dim strTableName As String = "INT_tMiscTxnDet"
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTmp + "HideKeyFlds")
            End If
            Return dsOM
        Catch
            Throw
        End Try
    End Function

End Class
