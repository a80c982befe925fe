' Serves a miscellaneous transaction screen. Each entry point parses the screen's XML into the
' dsOM DataSet and the ColnEntVar entity collection, copies the request's ev* values into class
' fields, and dispatches on the operation tag in strOPRTN; entry points that touch the database
' open a connection named by strUnqID. Fetches load a new entry's defaults, posted lines, drafts
' or queued records. Saves go through FnConfirm and FnSetMiscTran, which build header, detail,
' ledger and FAS XML from the grid lines, post them in one transaction and then queue the entry
' for approval; drafts, deletion and report printing take their own paths. The private builders
' read the fields the entry point set and must run in the order FnSetMiscTran calls them. Most
' replies are three-element string arrays whose first element is "-1" on success and whose second
' carries the reply XML with the accumulated messages.
Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports TTDataAccess.FRW
Imports TTDataAccess
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTValidations
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports FASDAS.FA_FRMWRK
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONO.BRValidation

Partial Public Class OM_MiscTrans_BRVRO

#Region "Class Level Constant Declarations"
    ''' <summary>
    ''' All request state lives in these fields and each public method overwrites it, so one
    ''' instance must not serve two requests at once.
    ''' </summary>
    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' Reads and changes values in the entity collection by name, such as evUsrId or evTASKNAME.
    ''' Every entry point uses it to copy the request's ev* values into the string fields below, and
    ''' FnFetchFrmDB and FnSetTaskGrp use it to write values back for the screen.
    ''' </summary>
    Dim objBSyGen As New clsWELNONOGEN
    ''' <summary>
    ''' Used for the drop-down list lookup in FnRtnListItem and for FnReturnRecStatusEnt, which
    ''' writes record status values into ColnEntVar when a posted or queued record is shown.
    ''' </summary>
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Business-layer validation. FnKeyFiledValdtion runs before an existing record is fetched, and
    ''' FnRecordValdtion runs before NC, MC and GC saves. Entry points copy XMLSchema and XMLCaption
    ''' into it before any of its calls, so it parses the XML the same way.
    ''' </summary>
    Dim objBL As New BL_MiscTrans_BRVRO
    ''' <summary>
    ''' Data access for the miscellaneous transaction tables: selects, inserts, modifications,
    ''' approval, rejection, deletion, status checks, and the operation and option lookups the XML
    ''' builders depend on for every grid line.
    ''' </summary>
    Dim objDAL As New DAL_MiscTrans_BRVRO
    ''' <summary>
    ''' Posts and deletes instrument ledger entries. FnSetMiscTran passes it the ledger XML from
    ''' FnBuildHdrDS, the delete XML from FnBuildDelXMl and the FAS XML, all inside the transaction
    ''' already begun on objTxn under strUnqID.
    ''' </summary>
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Holds connections and transactions keyed by strUnqID. Every data call in a request passes
    ''' that same key, which is how the calls on objDAL, objILP, objUnAuth, objDrafts and the
    ''' sequence generator share one connection and one transaction.
    ''' </summary>
    Dim objTxn As New DAComCon
    ''' <summary>
    ''' Converts between request XML and the pair of dsOM and ColnEntVar, and appends coded messages
    ''' to StrErrMsg. FuncSetXMLString builds the second element of almost every reply.
    ''' </summary>
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Reads and advances numbered sequences per branch. FnSetAutoNum, FnGenID and FnSetID are the
    ''' only methods here that call it.
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' The unauthorised queue: approval check, insert, update, fetch, approve, reject and delete of
    ''' queued records, all keyed by menu id and the record key in strScrMVal.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized
    ''' <summary>
    ''' Converts XML text to DataSets and back, in element or attribute form, and reads localized
    ''' message text by message code and language.
    ''' </summary>
    Private objTTDepr As New StrManip
    ''' <summary>
    ''' Stores drafts. FnSetDraft inserts or updates one, FnFetchHDU reads it back for operation G,
    ''' and FnSetMiscTran deletes it once a draft is confirmed with GC.
    ''' </summary>
    Private objDrafts As New DAL_Draft
    ''' <summary>
    ''' Branch validation that Fnprint runs before building report parameters, unless the caller
    ''' passes AllowOverride as True.
    ''' </summary>
    Private objbr As New ClsBRValidation
    ''' <summary>
    ''' Builds the report URL from a report id, user and parameter strings; Fnprint stores that URL
    ''' in TBLCONTROLDEF for the screen.
    ''' </summary>
    Private objViewReport As New Report
    Private objReports As New DAL_Report
    ''' <summary>
    ''' The current request's screen data, with tables such as TBLCONTROL, TBLCONTROLDEF,
    ''' INT_tMiscTxnHdr and INT_tMiscTxnDet. Each FuncGetXMLString call refills it, FnChkRtnDS
    ''' replaces it with a stored copy, and FnRtnListItem replaces it with the list result.
    ''' </summary>
    Private dsOM As DataSet

    ''' <summary>
    ''' Entity variables of the request, such as evUsrId, evMnuId and evOprtnTag. Filled together
    ''' with dsOM by FuncGetXMLString and written back with it by FuncSetXMLString, so changes made
    ''' through FnChngEntColValues reach the screen.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private ColnEntVar1() As Collection
    ''' <summary>
    ''' Fnprint overwrites strLang from the browser language, and the new value stays for later
    ''' calls on this instance.
    ''' </summary>
    Private strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" whenever FnSetMiscTran or FnSetDraft begins a transaction, and also set by
    ''' FnFetchDetls and FnFetchHDU. The Catch blocks of FnSetMiscTran and FnSetDraft roll back only
    ''' when it is "Y".
    ''' </summary>
    Private strTxnFlg As String
    ''' <summary>
    ''' The HDU_PK_ID of the draft or queued record the screen was opened from. FnSetMiscTran passes
    ''' it to FnDeleteDraft when a draft is confirmed.
    ''' </summary>
    Private strKeyID As String
    Private strConn As String
    ''' <summary>
    ''' Message XML built up during a request through FuncAppendMessage. Data calls that return
    ''' messages in their second element overwrite it, so the order of assignment decides which
    ''' messages reach the reply.
    ''' </summary>
    Private StrErrMsg As String
    ''' <summary>
    ''' Schema text set through ScrXmlSchema and passed to every FuncGetXMLString call. It must be
    ''' set before the first entry point runs.
    ''' </summary>
    Private XMLSchema As String
    Private strMsgs As String
    Private strScrID As String
    Private strUsrID As String
    ''' <summary>
    ''' Operation tag from evOprtnTag. The fetch codes are N, V, M, H, G and U; the save codes NC,
    ''' MC, GC, A and R; the draft codes NF and GF; print is P and delete is D. The private methods
    ''' branch on this field rather than on a parameter.
    ''' </summary>
    Private strOPRTN As String
    Private strMnuID As String
    Private strOptnTypeID As String
    Private strLogDt As String
    Private strLogDtTime As String
    ''' <summary>
    ''' Connection key built from user id, menu id and log date-time. The private builders,
    ''' FnSetAutoNum and Fnprint reuse the value that the calling entry point set.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Header table name. The entry points that open a connection set it, and the private methods
    ''' read it, so those methods must not run before one of these entry points.
    ''' </summary>
    Private strTNameHdr As String
    Private strTNameDet As String
    ''' <summary>
    ''' Branch from evBrId. It fills the OprBrID columns and the FAS rows, and it is the branch of
    ''' every sequence drawn by FnSetAutoNum.
    ''' </summary>
    Private strBrId As String
    ''' <summary>
    ''' Branch from evBrID, read separately from strBrId. The unauthorised queue, the delete checks
    ''' and the record status calls use this one.
    ''' </summary>
    Private strOprBrID As String
    Private strDispFld As String
    Private strCyId As String
    ''' <summary>
    ''' FAS rows built by FnBuildFASRecs. FnInitDSForFAS replaces it with an empty table before each
    ''' build.
    ''' </summary>
    Private DsFas As New DataSet
    Private strXML As String
    Private XMLCaption As String
    Private xmlDoc As New Xml.XmlDocument
    Private strTxnId As String
    Private StrVchId As String
    ''' <summary>
    ''' Group number of the entry being saved. FnBuildMiscTxnHdrDS sets it, either from the IGRP
    ''' sequence or from the existing FASTxnID, and FnBuildHdrDS, FnSetMiscTran and
    ''' FnRtnXMLForApprvl read it afterwards.
    ''' </summary>
    Private strIGrp As String
    Private strBusnsDt As String
    ''' <summary>
    ''' Single-row work sets for the ledger header and detail. FnBuildHdrDS and FnBuildDelXMl add
    ''' one row, serialize it and remove it for each grid line.
    ''' </summary>
    Private dsOwnHdr As DataSet
    Private dsOwnDet As DataSet
    ''' <summary>
    ''' Header and detail sets posted to the miscellaneous transaction tables. FnBuildMiscTxnDetDS
    ''' leaves one detail row per grid line, in grid order, and FnBuildHdrDS reads those rows by
    ''' index.
    ''' </summary>
    Private dsMiscHdr As DataSet
    Private dsMiscDet As DataSet
    Private dsFasDet As DataSet
    Private dsApproval As DataSet
    ''' <summary>
    ''' Highest serial number seen before FnBuildMiscTxnDetDS assigns new ones. FnBuildHdrDS
    ''' continues numbering from it.
    ''' </summary>
    Private intFinVal As Integer

    ''' <summary>
    ''' Record key "IBTNo|FASTxnID|BusnDt" shared by the unauthorised queue and the draft store.
    ''' Several methods rebuild it from dsOM, and FnSetMiscTran rebuilds it with the new group id
    ''' after an insert.
    ''' </summary>
    Private strScrMVal As String = ""
#End Region
    '****************************<code For BAse Class Implementation>******************************
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
#Region "Functions/Methods"
    ''' <summary>
    ''' Schema text for this screen. Entry points copy it into objBL, so a change takes effect on
    ''' the next request.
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
    ''' Caption text that is passed on to objBL and objILP. The parsing calls in this class do not
    ''' read it.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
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
    '*******************************</code For BAse Class Implementation>******************************

    Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Handles the fetch operations. N fills defaults for a new entry from the GL head lookup
        ' and, when an IBT number is given, loads the transfer's lines; V, M, H, G and U go to
        ' FnView. On success the reply is parsed again so record status values can be added, and
        ' then it is serialized. The connection is opened here and closed in Finally, and no
        ' transaction is begun.
        Dim strReply() As String
        Dim strSchema As String
        Dim strNxtOPRTN As String
        Dim strRtrndStr() As String
        Dim strIBTNo As String
        Dim strBusnDt As String

        Try
            ' dsDtl receives each lookup result parsed from XML and is replaced every time a
            ' lookup succeeds.
            Dim dsDtl As New DataSet
            Dim strInsGrpID As String
            Dim strHdrDet() As String
            Dim strDtlDet() As String
            ' ReDim x(2) gives three slots: 0 is the status, 1 the reply XML, 2 an extra code.
            ReDim strReply(2)
            ReDim strRtrndStr(2)
            ReDim strHdrDet(2)
            ReDim strDtlDet(2)

            ' This call must come first. Every field below and every dsOM access depends on the
            ' entity collection and tables it fills from XMLStr.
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
            ' strUnqID names the connection and transaction inside objTxn. Every data call in
            ' this request passes it, so it must be set before FuncCreateConnection. User "U1"
            ' on menu "M7" gives "U1M7" followed by the date-time text.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            ' The connection string comes from configuration and is opened under strUnqID, so
            ' every later call in this request finds it by that key.
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTNameHdr = "INT_tMiscTxnHdr"
            ' objBL parses the same XML later, so it needs the same schema and caption as this
            ' class.
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' A blank IBTNo becomes "0" because later code compares it with "0" and uses it as
            ' the first segment of the record key.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            Select Case strOPRTN
                Case "N"
                    ' A new entry has no FASTxnID yet, so "0" is used until the group number
                    ' is assigned on save.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = "0"

                    'to make hide 
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "HideKeyFlds")
                    ' The control row's DrAmt starts as the header's instrument amount.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("DrAmt") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("InstrAmt")
                    ' Looks up the default item for this menu. Its first row supplies TxnType,
                    ' PrdID and AcctID for the first detail line.
                    strHdrDet = objDAL.FnGetGLHead_BVP(strUnqID, strMnuID)
                    Dim strItemDet As String
                    ' Throughout this class a first element of "-1" means success.
                    If strHdrDet(0) = "-1" Then
                        ' The result is renamed ITEMDET so the lines below can address it by name.
                        dsDtl = objTTDepr.FnXMLToDS(strHdrDet(1))
                        dsDtl.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnType") = dsDtl.Tables("ITEMDET").Rows(0).Item("TxnType")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("PrdID") = dsDtl.Tables("ITEMDET").Rows(0).Item("PrdID") 'this value is stored in GLHEAD TABLE
                        ' The GL head of the first line is taken from the header's TXTtrBrID,
                        ' which FnInitPage fills.
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("GlHeadID") = dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTtrBrID")
                        dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("AcctID") = dsDtl.Tables("ITEMDET").Rows(0).Item("AcctID")
                        strReply(0) = "-1"
                        strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        strReply(0) = "0" 'No Head Is Specified in the PARAMETOR TABLE
                        strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If


                    ' A non-zero IBT number loads that transfer's lines into the grid. The
                    ' reply built above is replaced by the key field validation result.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") <> "0" Then

                        strReply = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

                        ' When key validation fails, its own reply is returned unchanged and no
                        ' lines are loaded.
                        If strReply(0) = "-1" Then
                            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                            ' The business date comes from the header row, not from evBusnsDt.
                            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                            ' Loads the transfer's lines by IBT number and business date. A failed
                            ' load returns "0" with the current screen data.
                            strRtrndStr = objDAL.FnIBTMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strIBTNo, strBusnDt)

                            If strRtrndStr(0) = "-1" Then

                                dsDtl = objTTDepr.FnXMLToDS(strRtrndStr(1))
                                dsDtl.Tables(0).TableName = "ITEMDET"
                                ' Both columns are dropped before the rows go into
                                ' TranDet_GrdXml. The header row already holds these values.
                                dsDtl.Tables(0).Columns.Remove("FASTxnID")
                                dsDtl.Tables(0).Columns.Remove("BusnDt")

                                ' The grid expects attribute-format XML, so the lines are stored
                                ' as text in TranDet_GrdXml rather than as a table of dsOM.
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDtl)
                                strReply(0) = "-1"
                                strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                strReply(0) = "0"
                                strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If


                    Else
                        ' With no IBT number the reply is rebuilt as "-1", so a failed GL head
                        ' lookup above still ends as success here.
                        strReply(0) = "-1"
                        strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' View, modify, history, draft and queue fetches all go through FnView, which
                ' picks the data source.
                Case "V", "M", "H", "G", "U"
                    strReply = FnView(XMLStr)

            End Select

            ' On success the reply XML is parsed back into dsOM so record status values can be
            ' added to the entity collection.
            If strReply(0) = "-1" Then

                objXMLMsg.FuncGetXMLString(strReply(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                ' A new entry has no stored record, so no status lookup is made.
                If strOPRTN <> "N" Then

                    Dim dsRecStat As New DataSet
                    ' Reads SendToEdit, LstModBy and LstModDt for the entry, keyed by FASTxnID,
                    ' branch and business date. A failed lookup leaves the entity values as they
                    ' were, and the reply still succeeds.
                    strHdrDet = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If strHdrDet(0) = "-1" Then

                        dsRecStat = objTTDepr.FnXMLToDS(strHdrDet(1))

                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If

                ' The reply is serialized again so the new entity values are included.
                strReply(0) = "-1"
                strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strReply
        Catch
            Throw
        Finally
            ' The connection is closed on every path, including exceptions.
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Handles the save-type operations after the same parsing and connection setup as
    ''' FnFetchFrmDB. Confirm codes go to FnConfirm, draft codes to FnSetDraft and P to Fnprint; the
    ''' methods they lead to begin and end their own transaction where one is needed. AllowOverride
    ''' is passed on to the posting and print paths.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strReply() As String
        Try

            ReDim strReply(2)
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

            ' The private methods reached below read strTNameHdr, so it is set before the
            ' dispatch.
            strTNameHdr = "INT_tMiscTxnHdr"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            ' Operation codes not listed leave all three reply entries unset.
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    ' A confirm whose record validation returns "0" gets that validation reply
                    ' back unchanged.
                    strReply = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strReply = FnSetDraft(XMLStr)
                Case "P"

                    strReply = Fnprint(XMLStr, AllowOverride)
            End Select

            Return (strReply)
        Catch
            Throw
        Finally
            ' This closes the connection even when a called method throws. FnSetDraft and Fnprint
            ' have already closed it on their own normal paths.
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Deletes an entry for operation D. It checks whether the entry is approved, removes the
    ''' queued records, the master rows and, for an approved entry, the ledger entries, and commits
    ''' only if the whole chain succeeds. Every check and deletion uses strOprBrID and the business
    ''' date from evBusnsDt.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strReply() As String
        Try
            Dim strSchema As String
            Dim strApprvdStatus As String
            Dim strAssignRecStatus As String

            ReDim strReply(2)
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
            ' Unauthorised records, master rows and ledger entries are all removed in this one
            ' transaction. It is committed only when every step returns "-1".
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The record key has the form "IBTNo|FASTxnID|BusnDt". IBTNo "0" and FASTxnID "57"
            ' give "0|57|" followed by the business date text.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            Select Case strOPRTN
                Case "D"

                    ' An approved entry also has its instrument ledger entries removed.
                    ' Otherwise the entry may be deleted only if it is in send-to-edit state,
                    ' and then no ledger entries are touched.
                    strReply(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If strReply(0) = "-1" Then
                        ' Removes the queued records stored under strScrMVal for this menu before
                        ' the master rows are deleted.
                        strReply = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strReply(0) = "-1" Then
                            ' Deletes the master rows by FASTxnID, branch and business date. When
                            ' it fails, its second element carries the messages.
                            strReply = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                            If strReply(0) = "-1" Then
                                ' CInt throws on a non-numeric FASTxnID. The Catch below then
                                ' rolls back.
                                strReply = objILP.FnDeleteInstLdgrEntry(strUnqID, strOprBrID, strBusnsDt, CInt(dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")), , "Y")
                                ' Success adds P002. On failure the ledger call's message replaces
                                ' StrErrMsg and the reply is forced to "0", which rolls back.
                                If strReply(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                    ' The success message also becomes the second element, but
                                    ' FuncSetXMLString below replaces it with the full reply XML.
                                    strReply(1) = StrErrMsg
                                Else
                                    StrErrMsg = strReply(1)
                                    strReply(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' The send-to-edit check returns a single status string, and only "-1"
                        ' allows deletion in this branch.
                        strReply(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If strReply(0) = "-1" Then
                            strReply = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strReply(0) = "-1" Then
                                strReply = objDAL.FnDelMiscTxnMst(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strLang, strOprBrID, strBusnsDt)
                                If strReply(0) = "-1" Then
                                    ' No ledger call is made in this branch, so success adds P002
                                    ' right after the master rows are removed.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = strReply(1)
                                    strReply(0) = "0"
                                End If
                            End If
                        Else
                            ' If the send-to-edit check fails, strReply(0) keeps the check
                            ' result, which is not "-1", so the deletion rolls back.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If

                    ' Commit and rollback sit outside the branches, so whichever step failed, its
                    ' code other than "-1" reaches this one test.
                    If strReply(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The reply XML is built on both outcomes so the screen receives the messages.
            strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return (strReply)

        Catch ex As Exception
            ' The Catch rolls back first, then Finally closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Handles a UI event by parsing the XML again and letting FnSetTaskGrp set the task name. No
    ''' connection or data call is made, and the reply is "-1" unless parsing throws.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strReply() As String
        Try
            Dim dsDets As DataSet
            ReDim strReply(2)
            dsDets = New DataSet
            strReply(0) = "-1"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' FnSetTaskGrp branches on strOPRTN, so only the operation tag is refreshed here.
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' No connection is opened for UI events. Only the task name is adjusted.
            dsOM = FnSetTaskGrp(dsOM)

            strReply(0) = "-1"
            strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strReply
        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Fills defaults for a blank screen from the entity values: detail branch, currency and value
    ''' date, header business date, operating branch and a fixed TXTtrBrID. No connection is opened.
    ''' The caller's XML must already contain one row in each of the three tables written here.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strReply() As String
        Dim strAcbCode As String
        Dim strCashGL As String
        Dim strCashPrdType As String

        Try
            ReDim strReply(2)

            ' A fresh DataSet stops values from an earlier call on this instance from leaking
            ' into the defaults.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' evBrId fills the detail row's branch, while TBLCONTROL's OprBrID below comes from
            ' evBrID.
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("BrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("TxnCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tMiscTxnDet").Rows(0).Item("ValueDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' FnFetchFrmDB copies this value into the first detail line's GlHeadID for a new
            ' entry, so changing it changes the default GL head of new entries.
            dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("TXTtrBrID") = "501010"
            strReply(0) = "-1"
            strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return (strReply)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for a drop-down as plain XML, not as a reply array. The connection key is
    ''' built but no connection is opened here, and the purpose cases add nothing, so the list comes
    ''' from objDALBSy alone.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try

            Dim strReply As String
            Dim colnListVar As New Collection
            Dim colnListVar1 As New Collection
            ' A fresh DataSet, as in FnInitPage, keeps tables from an earlier call out of the
            ' parse.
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

                'Add  CASE Statement based on the Purpose
                Case "TSKTY"

                Case "CY"

            End Select
            ' Both collections are passed empty, so the list depends only on purpose.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colnListVar1, colnListVar)
            ' The list DataSet replaces dsOM and is returned as XML.
            strReply = objTTDepr.FnDSToXML(dsOM)
            Return (strReply)
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Runs record validation for NC, MC and GC, then posts through FnSetMiscTran for those codes
    ''' and for A and R. It relies on strOPRTN, strUnqID and the connection that FnSetToDB set up.
    ''' Starting strReply(0) at "-1" is what lets A and R pass the check below without a validation
    ''' result.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strReply() As String
        Try
            ReDim strReply(2)
            strReply(0) = "-1"

            ' Record validation runs only for save, modify and draft confirm. Approve and
            ' reject go straight to FnSetMiscTran.
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strReply = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If

            ' Only a validation result of "0" stops the save. Any other value proceeds.
            If strReply(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" _
                                    Or strOPRTN = "A" Or strOPRTN = "R" Then

                    strReply = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If

            Return (strReply)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Has the same setup as FnSetToDB, but confirm codes only look up a reference status by
    ''' FASTxnID instead of posting. Draft and print codes behave as in FnSetToDB, and the
    ''' connection is closed in Finally.
    ''' </summary>
    Public Function FnLSASMSG(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strReply() As String
        Try
            ReDim strReply(2)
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

            ' Confirm codes only look up the reference status and return FASTxnID in the
            ' second element. Nothing is posted here.
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"

                    ' FnFetchASLSRefNo returns one string, which becomes the status. The third
                    ' element stays unset.
                    strReply(0) = objDAL.FnFetchASLSRefNo(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString, strOprBrID, strBusnsDt)
                    strReply(1) = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID").ToString
                Case "NF", "GF"
                    strReply = FnSetDraft(XMLStr)
                Case "P"
                    strReply = Fnprint(XMLStr, AllowOverride)
            End Select


            Return (strReply)
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Posts a confirm operation. It copies dsOM into dsTran, parses the grid lines, stamps
    ''' approval and audit columns by operation, builds FAS XML when the entry is approved, builds
    ''' header, detail and ledger XML, and only then begins a transaction. Each operation calls its
    ''' DAL method and the ledger posting, NC, GC and MC queue the entry, and one test on
    ''' strReply(0) commits or rolls back. It has no declared return type, so it returns an Object
    ''' holding the array.
    ''' </summary>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        Dim dsTran, dsTranDet As DataSet
        Dim strReply(), strApprvdStatus(), strRet() As String
        Dim strDelXml, strDelStr, strHdrDS, strDetDS, strFinDtls, strOwnHdrDS As String

        Dim strStatus As String '1 | 0 | 6 | 2
        Dim strUnqKey As String
        Dim dsOwn As DataSet
        Dim strFASRecs As String = ""
        Dim strFASDet As String = ""
        Dim strMSgCode As String


        Try


            dsTran = New DataSet
            dsTranDet = New DataSet

            ReDim strReply(2)
            ReDim strApprvdStatus(2)
            ReDim strRet(2)

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID identifies the draft or queued record. It is needed later to delete the
            ' draft for GC.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            ' StrVchId is cleared on every save.
            StrVchId = ""
            ' This is the queue key before any new group id is known. MC, A and R use it as it
            ' stands.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' dsTran is a copy of dsOM without the detail and control tables. The builders
            ' read dsTran.Tables(0).Rows(0) as the header, so the header table must remain
            ' first.
            dsTran = dsOM.Copy
            ' The grid lines are carried as XML text in TBLCONTROL.TranDet_GrdXml and parsed
            ' into their own set.
            dsTranDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"))

            dsTran.Tables.Remove("INT_tMiscTxnDet")
            dsTran.Tables.Remove("TBLCONTROLDEF")
            dsTran.Tables.Remove("TBLCONTROL")
            dsTran.Tables.Remove("TBLOMTASK")

            ' FnChkApprv returning "0" means no approval step is needed. The entry is then
            ' marked approved by "Auto" and the FAS records are built at once, as for an
            ' approval.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' FnChkApprv tells whether this menu needs an approval step. The same check is
                ' made again after posting.
                strApprvdStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strApprvdStatus(0) = "0" Then
                    FnAssignToDS(dsTran, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTran, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(dsTran, "APPROVE", "Y")
                    FnAssignToDS(dsTran, "REJECT", "N")
                    FnAssignToDS(dsTran, "SENDTOEDIT", "N")
                    ' Each FAS builder fills Rows(0) or appends rows, so its init must run
                    ' first. Without it, rows from an earlier call on this instance would
                    ' remain.
                    FnInitDSForFAS()
                    strFASRecs = FnBuildFASRecs(dsTran, dsTranDet)
                    FnInitFASDS()
                    ' The FAS header is built from dsTran, whose FASTxnID still holds the screen's
                    ' value at this point.
                    strFASDet = FnBuildFASDet(dsTran, dsTranDet)
                Else
                    ' FnAssignToDS ignores empty values, so these two calls only make sure the
                    ' columns exist. Any value already in them is kept.
                    FnAssignToDS(dsTran, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTran, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTran, "APPROVE", "N")
                    FnAssignToDS(dsTran, "REJECT", "N")
                    FnAssignToDS(dsTran, "SENDTOEDIT", "Y")
                End If

                ' Creation stamps are set for NC and GC whichever approval branch ran.
                FnAssignToDS(dsTran, "CRTDBY", strUsrID)
                FnAssignToDS(dsTran, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then

                ' A modify stamps the modifier and returns the entry to the awaiting-approval
                ' state.
                FnAssignToDS(dsTran, "LSTMODBY", strUsrID)
                FnAssignToDS(dsTran, "LSTMODDT", strLogDtTime)
                FnAssignToDS(dsTran, "APPROVE", "N")
                FnAssignToDS(dsTran, "REJECT", "N")
                FnAssignToDS(dsTran, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then

                ' Approval stamps the approver and builds FAS records, in the same way as the
                ' automatic approval above.
                FnAssignToDS(dsTran, "APPROVE", "Y")
                FnAssignToDS(dsTran, "REJECT", "N")
                FnAssignToDS(dsTran, "SENDTOEDIT", "N")
                FnAssignToDS(dsTran, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(dsTran, "LSTAPPRVDDT", strLogDtTime)
                FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(dsTran, dsTranDet)
                FnInitFASDS()
                strFASDet = FnBuildFASDet(dsTran, dsTranDet)

            End If


            'Build the header, detail and ledger XML
            FnInitializesDS()
            ' Order matters here. FnBuildHdrDS reads strIGrp from the header builder, and it reads
            ' the serials, TxnIDs and intFinVal from the detail builder.
            strHdrDS = FnBuildMiscTxnHdrDS(dsTran, dsTranDet)
            strDetDS = FnBuildMiscTxnDetDS(dsTran, dsTranDet)
            strOwnHdrDS = FnBuildHdrDS(dsTran, dsTranDet)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' The transaction starts only after all XML is built. strTxnFlg lets the Catch
                ' below know a rollback is needed.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Inserts the header and detail rows. Its second element holds the messages so
                ' far, and StrErrMsg takes them over below.
                strReply = objDAL.FnInsertMiscTran(strUnqID, strHdrDS, strDetDS, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strReply(0) = "-1" Then

                    If strOPRTN = "NC" Then
                        ' Office notes and attachments are saved for NC only, not when
                        ' confirming a draft (GC).
                        FnInsertOffiNoteAttch(strHdrDS, strMnuID, AllowOverride)
                    End If
                    ' The unauthorised-record key is rebuilt with the newly assigned group id,
                    ' so the queue entry matches the saved FASTxnID.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

                    ' The screen receives the new group id as FASTxnID.
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' After the insert all grid lines are marked "U", so a later resend of the
                    ' returned XML treats them as existing lines.
                    FnAssignToDS(dsTranDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    StrErrMsg = strReply(1)
                    ' P023 carries the new group id as its parameter.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs)
                    objILP.ScrXmlCaption = XMLCaption

                    ' No delete XML is passed for a new entry. strFASRecs and strFASDet are empty
                    ' unless the entry was approved automatically above.
                    strReply = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdrDS, , strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)


                    ' A confirmed draft is deleted only after the ledger insert succeeds. If
                    ' the deletion fails, P027 is added and the "0" reply rolls back
                    ' everything at the end.
                    If strOPRTN = "GC" And strReply(0) = "-1" Then
                        strReply = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strReply(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                        Else
                            strReply(1) = StrErrMsg
                        End If
                    ElseIf strReply(0) <> "-1" Then
                        StrErrMsg = strReply(1)
                    End If
                Else
                    StrErrMsg = strReply(1)
                End If


            ElseIf strOPRTN = "MC" Then

                ' TranDet_DelRows holds bare row elements, so they are wrapped in NewDataSet
                ' before parsing. Empty text means nothing was removed and no delete XML is
                ' sent.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    strDelStr = ""
                    strDelXml = ""
                Else
                    strDelStr = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    ' This reuses dsOwnHdr and dsOwnDet, which FnBuildHdrDS has already
                    ' emptied row by row, including the BRDID column it added.
                    strDelXml = FnBuildDelXMl(dsTran, objTTDepr.FnXMLToDS(strDelStr))
                End If

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' The DAL receives the deleted rows as wrapped XML in strDelStr, while the ledger
                ' call below gets the rebuilt strDelXml.
                strReply = objDAL.FnModifyMiscTran(strUnqID, strHdrDS, strDetDS, strDelStr, strMnuID, strOPRTN, strLang, Xmlstr)

                If strReply(0) = "-1" Then
                    StrErrMsg = strReply(1)
                    If strOPRTN = "MC" Then
                        FnInsertOffiNoteAttch(strHdrDS, strMnuID, AllowOverride)
                    End If

                    ' Serials and TxnIDs assigned by the builders go back to the screen in the
                    ' grid XML.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(dsTranDet)
                    objILP.ScrXmlCaption = XMLCaption
                    ' For MC the FAS strings are empty, since only automatic approval and A build
                    ' them.
                    strReply = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdrDS, strDelXml, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                    If strReply(0) <> "-1" Then
                        StrErrMsg = strReply(1)
                    End If

                Else
                    StrErrMsg = strReply(1)
                End If

            ElseIf strOPRTN = "R" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' If FnReject fails, strReply keeps its unset entries. They do not equal "-1",
                ' so the final check rolls back.
                strRet = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strRet(0) = "-1" Then
                    ' Rejection updates the entry with the built header and detail XML. No ledger
                    ' posting is made.
                    strReply = objDAL.FnRejectMiscTran(strUnqID, strHdrDS, strDetDS, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strReply(1)
                End If

            ElseIf strOPRTN = "A" Then

                strDelStr = ""
                strMsgs = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    ' FnApprove reports success as "1", not "-1". The codes "2" to "5" each
                    ' map to a message below.
                    strReply = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strReply(0) = "1" Then

                        If strOPRTN = "A" Then
                            FnInsertOffiNoteAttch(strHdrDS, strMnuID, AllowOverride)
                        End If

                        ' The approved entry is written first, then the ledger posting runs with
                        ' the FAS records built earlier.
                        strReply = objDAL.FnApproveMiscTran(strUnqID, strHdrDS, strDetDS, strDelStr, strMnuID, strOPRTN, strLang, Xmlstr)

                        If strReply(0) = "-1" Then
                            StrErrMsg = strReply(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strReply = objILP.FnInsertInstLdgrEntry(strUnqID, strOwnHdrDS, , strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride)
                        End If

                        If strReply(0) = "-1" Then
                            strMsgs = ""
                            ' A third element other than "0" from the ledger insert becomes
                            ' the parameter of message P042.
                            If strReply(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(strReply(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If

                            ' The queued record is removed only after the ledger posting succeeds.
                            ' Its result selects P003 or E002.
                            strReply = .FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                            If strReply(0) = "-1" Then
                                strMSgCode = "P003"
                            Else
                                strMSgCode = "E002"
                            End If
                        Else
                            StrErrMsg = strReply(1)
                        End If
                    ElseIf strReply(0) = "2" Then
                        ' Code 2 gives P014 and counts as success, so the transaction commits.
                        strMSgCode = "P014"
                        strReply(0) = "-1"
                    ElseIf strReply(0) = "3" Then
                        ' Codes 3, 4 and 5 keep their own value in strReply(0), so they roll back
                        ' and show their message.
                        strMSgCode = "P007"
                    ElseIf strReply(0) = "4" Then
                        strMSgCode = "V040"
                    ElseIf strReply(0) = "5" Then

                        strMSgCode = "P008"
                    End If
                End With

                ' strMSgCode stays unset unless FnApprove returned one of the handled codes.
                ' An unset String compares equal to "", so no message is added then.
                If strMSgCode <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMSgCode, "PROCESS", objTTDepr.FNReadResource(strMSgCode, strLang, "MSG"))
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)
                    End If
                End If

            End If


            ' After a save or modify, FnChkApprv "-1" sends the entry to the unauthorised
            ' queue. A modify is always queued, because it was saved awaiting edit. Any other
            ' result is taken as nothing to queue and forced to success.
            If strReply(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                strReply = objUnAuth.FnChkApprv(strUnqID, strMnuID)


                If strReply(0) = "-1" Or strOPRTN = "MC" Then
                    ' The whole of dsOM is stored with the queued record, and FnChkRtnDS later
                    ' reloads it from there.
                    strReply = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strReply(0) = "0" Then
                        ' E002 is added when queueing fails, and the "0" reply then rolls back the
                        ' whole save.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    strReply(0) = "-1"

                End If

            End If

            ' This is the single commit point for FnSetMiscTran. Every failure above leaves
            ' strReply(0) other than "-1" and rolls back here.
            If strReply(0) = "-1" Then

                objTxn.FuncCommitTransaction(strUnqID)

                strRet(0) = "-1"
                ' Both outcomes serialize dsOM again, so the screen gets the messages and, on
                ' success, the new FASTxnID and grid.
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRet(0) = "0"
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If


            Return (strRet)

        Catch
            ' Rollback only when a transaction was begun. strTxnFlg is a class field, so a "Y"
            ' left by an earlier call on this instance also triggers it.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one MiscTxnHdr row from the header of dsTranMst and returns it as attribute-format
    ''' XML. It also sets strIGrp: new entries draw it from the IGRP sequence, and other operations
    ''' reuse FASTxnID. FnInitMiscHdrDS must run first, since the row is read back at index 0.
    ''' </summary>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drNew As DataRow
        Try

            Dim strMainTxnId As String
            Dim strMainHdrUnqID As String
            Dim strMainFASTxnID As String
            Dim strMainGrdRecStatus As String
            Dim dsTxnDet As New DataSet
            Dim dsTranHdr As New DataSet


            drNew = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(drNew)

            ' A new entry draws its group number from the per-branch "IGRP" sequence. That
            ' number becomes both InsGrpID and FASTxnID.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""

                ' The sequence is drawn on the request's connection before FnSetMiscTran begins
                ' the insert transaction.
                strIGrp = FnSetAutoNum("IGRP", strBrId)

            ElseIf strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                dsTranHdr = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                ' For these operations the group number stays the one stored on the screen.
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If

            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                ' IBTNo comes from the control table of dsOM, which dsTranMst no longer has.
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                ' JVNo and TxnID are left empty at header level. FnBuildMiscTxnDetDS assigns
                ' TxnIDs line by line.
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                .Item("Attach") = dsTranMst.Tables(0).Rows(0).Item("Attach")

                ' GrdRecStatus is "I" for new headers and "U" for modifications. Approve and
                ' reject leave it empty.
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
                    ' A rejection only marks Reject, and the other status columns stay empty in
                    ' the XML.
                    .Item("Reject") = "Y"
                End If

            End With

            ' The set and table names fix the element names in the XML sent to the DAL.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim strDSXml As String = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strDSXml


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one MiscTxnDet row per grid line, in grid order. For each line it finds the operation
    ''' id and product type, reads option details, fills in a missing serial number and TxnID, and
    ''' reduces type and amount to one side. The numbers it assigns are written back into dsTranDet.
    ''' </summary>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drNew As DataRow
        Try

            Dim dsBusnsOprtn As New DataSet
            Dim dsOprId As DataSet
            Dim intMaxSlNo As Integer
            Dim introwCnt As Integer
            Dim strGLHeadID As String
            Dim strOprID As String
            Dim strPrdType As String
            Dim strPrdID As String
            Dim strTxnType As String
            Dim dsDel As DataSet
            dsOprId = New DataSet
            dsDel = New DataSet

            introwCnt = 0
            intMaxSlNo = 0
            ' The next serial number starts from the highest TxnInsGrpSlNo among the grid
            ' rows. Blank serials are skipped here and numbered below.
            For introwCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(introwCnt).Item("TxnInsGrpSlNo")) = "" Then
                ElseIf CInt(dsTranDet.Tables(0).Rows(introwCnt).Item("TxnInsGrpSlNo")) > intMaxSlNo Then
                    intMaxSlNo = CInt(dsTranDet.Tables(0).Rows(introwCnt).Item("TxnInsGrpSlNo"))
                End If
            Next

            ' Deleted rows count toward the maximum so their serial numbers are not handed out
            ' again. With grid serials 1, blank, 3 and a deleted row at 5, the maximum is 5
            ' and the blank row gets 6.
            introwCnt = 0
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDel = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"))
                For introwCnt = 0 To dsDel.Tables(0).Rows.Count - 1
                    If CInt(dsDel.Tables(0).Rows(introwCnt).Item("TxnInsGrpSlNo")) > intMaxSlNo Then
                        intMaxSlNo = CInt(dsDel.Tables(0).Rows(introwCnt).Item("TxnInsGrpSlNo"))
                    End If
                Next

            End If
            ' intFinVal keeps the maximum before any new numbers are assigned (5 in the
            ' example above). FnBuildHdrDS starts its own count from it.
            intFinVal = intMaxSlNo
            For introwCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drNew = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(drNew)

                ' PrdID and GLHeadID come straight from the grid line and select the operation and
                ' option lookups.
                strPrdID = dsTranDet.Tables(0).Rows(introwCnt).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(introwCnt).Item("GLHeadID")

                strTxnType = dsTranDet.Tables(0).Rows(introwCnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(introwCnt).Item("OptnTypeID")
                ' For the first line, a BOID overrides the operation id. The MISCTRANCR lookup
                ' still runs because PrdType is read from its second table below.
                If introwCnt = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(introwCnt).Item("BOID")) <> "" Then

                        strOprID = dsTranDet.Tables(0).Rows(introwCnt).Item("BOID")
                        ' strOprID keeps the BOID, and this lookup result is used only for
                        ' PrdType.
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                    ElseIf dsTranDet.Tables(0).Rows(introwCnt).Item("TxnType") = "Credit" Then
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        ' Any type other than "Credit" uses the debit lookup.
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(introwCnt).Item("TxnType") = "Credit" Then
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdID)
                        strOprID = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsOprId = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdID)
                        strOprID = dsOprId.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If
                ' PrdType comes from the second table of the lookup and names the TxnID
                ' sequence. PrdType "BRS" draws from the "BRSTXN" sequence.
                strPrdType = dsOprId.Tables(1).Rows(0).Item("PrdType")
                ' Option details depend on product, GL head, side, operation and option type. The
                ' first row of its first table is used below.
                dsBusnsOprtn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                ' FnInitMiscDetDS left dsMiscDet empty, so row introwCnt is the one just added for
                ' this line.
                With dsMiscDet.Tables(0).Rows(introwCnt)
                    If Trim(dsTranDet.Tables(0).Rows(introwCnt).Item("TxnInsGrpSlNo")) = "" Then
                        ' With intMaxSlNo at 5, two blank lines get 6 and 7, because intMaxSlNo
                        ' grows after each one.
                        .Item("TxnInsGrpSlNo") = intMaxSlNo + 1
                        ' The new serial is written back into dsTranDet so FnBuildHdrDS and
                        ' the grid XML returned to the screen see the same number.
                        dsTranDet.Tables(0).Rows(introwCnt).Item("TxnInsGrpSlNo") = intMaxSlNo + 1
                        intMaxSlNo = intMaxSlNo + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(introwCnt).Item("TxnInsGrpSlNo")
                    End If

                    'Generate a transaction id for each record
                    If Trim(dsTranDet.Tables(0).Rows(introwCnt).Item("TxnIDHdr")) = "" Then
                        ' A TxnID is drawn only when the line has none, so a modify keeps
                        ' existing ids. The new id is stored back in TxnIDHdr so the returned
                        ' grid keeps it.
                        dsTranDet.Tables(0).Rows(introwCnt).Item("TxnIDHdr") = FnSetAutoNum(strPrdType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(introwCnt).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(introwCnt).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(introwCnt).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(introwCnt).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(introwCnt).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(introwCnt).Item("GlHeadID")

                    If dsTranDet.Tables(0).Rows(introwCnt).Item("TxnType") = "Credit" Then
                        ' OprType follows the same Credit test as the operation lookup above.
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If


                    .Item("OprID") = strOprID

                    ' OptnType and OptnID come from the first row of the business operation
                    ' lookup. An empty lookup result throws here.
                    .Item("OptnType") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(introwCnt).Item("OptnTypeID")
                    .Item("OptnID") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnId")
                    ' Any TxnType other than "Debit" is treated as a credit. The amount is
                    ' then taken from CrAmt.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(introwCnt).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(introwCnt).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(introwCnt).Item("DrAmt"), dsTranDet.Tables(0).Rows(introwCnt).Item("CrAmt"))

                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(introwCnt).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(introwCnt).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(introwCnt).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' New entries mark lines "NI". Other operations pass through the grid
                    ' status, which FnBuildHdrDS then maps to insert or update.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(introwCnt).Item("GrdRecStatus")
                    End If

                End With
            Next
            ' The table is renamed MiscTxndet before serializing, so that is the row element name
            ' in the XML.
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            Dim strDSXml As String = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strDSXml


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the ledger XML. For each grid line it writes one header row and one detail row, with
    ''' operation ids, contra operation, instrument details for debits, insert or update status and
    ''' serial numbers. It reads strIGrp, intFinVal and the TxnIDs in dsMiscDet, so
    ''' FnBuildMiscTxnHdrDS and FnBuildMiscTxnDetDS must run first, and FnInitOwnHdrDS and
    ''' FnInitOwnDetlDS before that.
    ''' </summary>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drNew As DataRow
        Try

            Dim strOprID As String
            Dim strOprTyp As String
            Dim strLdgr As String
            Dim dsOprnIdDR As DataSet
            Dim oprcnt As Integer
            Dim introwCnt As Integer
            Dim intFinSlNo As Integer
            Dim dsBusnsOprtn As DataSet
            Dim dsOprIdCR As DataSet
            Dim dsOprIdDR As DataSet
            Dim dsOprnIdCR As DataSet
            Dim strGLHeadID As String
            Dim strPrdID As String
            Dim strTxnType As String
            Dim strXmlMsg As String


            introwCnt = 0
            dsOprIdDR = New DataSet
            dsOprIdCR = New DataSet
            dsOprnIdCR = New DataSet
            dsOprnIdDR = New DataSet
            dsBusnsOprtn = New DataSet


            ' intFinSlNo starts from intFinVal, which FnBuildMiscTxnDetDS sets, so this method
            ' must run after that one. FnBuildMiscTxnDetDS also writes the new serial numbers
            ' and TxnIDs back into dsTranDet and dsMiscDet, and this method reads them from
            ' there.
            intFinSlNo = intFinVal
            ' The BRDID column is added here, not in FnInitOwnDetlDS. A second call without
            ' FnInitOwnDetlDS in between would throw on the duplicate column name.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", GetType(String))
            For oprcnt = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drNew = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drNew)

                ' Four lookups run for every line: operation ids for both sides by product, and
                ' contra operation ids for both sides.
                dsOprIdCR = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(oprcnt).Item("PrdID"))
                dsOprIdDR = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(oprcnt).Item("PrdID"))
                dsOprnIdCR = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprnIdDR = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' The ledger comes from the credit lookup's product type, whatever the line's
                ' side.
                strLdgr = dsOprIdCR.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(introwCnt)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(oprcnt).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(oprcnt).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(oprcnt).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID is taken from dsMiscDet at the same index, so the two builders
                    ' must walk dsTranDet in the same row order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(oprcnt).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""
                    ' TTNDAcctlsas is copied from the grid unchanged.
                    .Item("TTNDAcctlsas") = dsTranDet.Tables(0).Rows(oprcnt).Item("TTNDAcctlsas")
                    ' A credit line with a blank BOID takes dsOprIdCR, a debit line dsOprIdDR.
                    If dsTranDet.Tables(0).Rows(oprcnt).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(oprcnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprIdCR.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(oprcnt).Item("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(oprcnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprIdDR.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(oprcnt).Item("BOID")
                        End If

                    End If
                    ' Business date and reversal flag come from the header row and are the same on
                    ' every line.
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                    ' New entries take creation and approval stamps from the header, which
                    ' FnSetMiscTran filled.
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
                        ' In MC, grid status "MI" or "NI" marks a line added in this edit,
                        ' which is posted as an insert. Every other status is posted as an
                        ' update.
                        If dsTranDet.Tables(0).Rows(oprcnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(oprcnt).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                            .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstModDt")
                            .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstModBy")
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If

                        ' For MC every row, new or existing, ends up with CrtdDt and CrtdBy
                        ' set to the modifier's date and user.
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
                        ' On approval, the approver's date and user become the creation stamps of
                        ' the ledger rows.
                        .Item("CrtdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("CrtdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")
                        .Item("LstApprvdDt") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdDt")
                        .Item("LstApprvdBy") = dsTranMst.Tables(0).Rows(0).Item("LstApprvdBy")

                    End If
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(oprcnt).Item("TxnCyID")

                    ' HdrUnqID is the 1-based line position and is the same in the header and
                    ' detail rows, which pairs them. The third grid line gets 3 in both.
                    .Item("HdrUnqID") = oprcnt + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""


                    ' FrmIDH, TxnSrc and the SunRev fields get the same fixed values on every
                    ' line.
                    .Item("FrmIDH") = "N"

                    .Item("Ldgr") = strLdgr
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' Each grid line becomes one "<Ledger><NewDataSet>header
                ' detail</NewDataSet></Ledger>" block, and the blocks are concatenated. Two
                ' grid lines give two Ledger elements in a row, with no outer root.
                strXmlMsg = strXmlMsg & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                'Detail added here
                drNew = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drNew)

                strPrdID = dsTranDet.Tables(0).Rows(oprcnt).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(oprcnt).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(oprcnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(oprcnt).Item("OptnTypeID")
                ' The detail row uses the OprID just chosen for the header row, including a BOID.
                strOprID = dsOwnHdr.Tables(0).Rows(introwCnt).Item("OprID")
                dsBusnsOprtn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(introwCnt)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(oprcnt).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID is the line's GL head rather than the lookup's OptnId.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(oprcnt).Item("GLHeadID")
                    ' Settlement id and name come from the second table of the option lookup. A
                    ' lookup with fewer tables throws here.
                    .Item("SetlmntID") = dsBusnsOprtn.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtn.Tables(1).Rows(0).Item("SetlmntName")
                    ' A Debit line posts DrAmt, and every other line posts CrAmt.
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(oprcnt).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(oprcnt).Item("DrAmt"), dsTranDet.Tables(0).Rows(oprcnt).Item("CrAmt"))

                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(oprcnt).Item("TxnID")

                    .Item("FASTxnID") = strIGrp
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(oprcnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(oprcnt).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If

                    End If
                    .Item("TokenNo") = 0
                    ' Only lines on the BRS ledger that are new in this save ("MI" or "NI")
                    ' draw a BRDID from the BRS sequence. Existing lines keep whatever they
                    ' had.
                    If strLdgr = "BRS" AndAlso (dsTranDet.Tables(0).Rows(oprcnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(oprcnt).Item("GrdRecStatus") = "NI") Then
                        .Item("BRDID") = FnSetAutoNum(strLdgr, strBrId)
                    End If

                    ' When the first line carries a BOID, every later line uses that BOID as
                    ' its contra operation. The first line, and all lines when there is no
                    ' BOID, use the opposite operation: MISCTRANDR for a credit, MISCTRANCR
                    ' for a debit.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        If oprcnt <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprnIdDR.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprnIdCR.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnIdDR.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnIdCR.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If

                    .Item("TxnBrID") = ""
                    .Item("TxnPrdID") = ""
                    .Item("TxnACNo") = ""
                    .Item("TxnJVNo") = ""
                    ' Instrument details (type, number, cheque, date, drawee) come from the
                    ' header and go on debit lines only. Credit lines get empty strings.
                    .Item("InstrTyp") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrTyp"), "")
                    .Item("TXTMICRNO") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrNo"), "")
                    .Item("TxnChqNo") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("ChequeNo"), "")
                    .Item("TxnChqDt") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("InstrDt"), "")
                    .Item("TxnDraweeBnk") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBnk"), "")
                    .Item("TxnDraweeBrn") = IIf(strTxnType = "Debit", dsTranMst.Tables(0).Rows(0).Item("DrawnBr"), "")
                    .Item("TxnInFavourof") = ""
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(oprcnt).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(oprcnt).Item("Narration")
                    .Item("HdrUnqID") = oprcnt + 1
                    ' Only a value that is exactly one space takes the next number from
                    ' intFinSlNo. FnBuildMiscTxnDetDS has already filled serials that were blank
                    ' after trimming, so the lines it numbered carry their new serial here.
                    If dsTranDet.Tables(0).Rows(oprcnt).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intFinSlNo + 1
                        intFinSlNo = intFinSlNo + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(oprcnt).Item("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                ' The detail row goes inside the same NewDataSet element as its header row.
                strXmlMsg = strXmlMsg & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strXmlMsg = strXmlMsg & "</NewDataSet></Ledger>"

                ' Both single-row sets are emptied after each line is serialized. This is why
                ' introwCnt stays 0 and Rows(0) is always the current line.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next
            ' The returned text has no single root, so it is passed on as a fragment.
            Return strXmlMsg
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Builds ledger XML for grid lines removed during a modify, in the same per-line block form as
    ''' FnBuildHdrDS. Each block is marked "WH", keeps the line's TxnIDHdr and serial, and takes
    ''' FASTxnID from the header. It adds rows to dsOwnHdr and dsOwnDet, so those sets must exist
    ''' and be empty when it starts.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drNew As DataRow
        Try
            Dim strOprID As String
            Dim strOprTyp As String
            Dim strLdgr As String
            Dim dsOprnIdDR As DataSet
            Dim oprcnt As Integer
            Dim introwCnt As Integer
            Dim dsBusnsOprtn As DataSet
            Dim dsOprIdCR As DataSet
            Dim dsOprIdDR As DataSet
            Dim dsOprnIdCR As DataSet
            Dim strGLHeadID As String
            Dim strPrdID As String
            Dim strTxnType As String
            Dim strXmlMsg As String


            introwCnt = 0
            dsOprIdDR = New DataSet
            dsOprIdCR = New DataSet
            dsOprnIdCR = New DataSet
            dsOprnIdDR = New DataSet
            dsBusnsOprtn = New DataSet


            For oprcnt = 0 To dsTranDet.Tables(0).Rows.Count - 1

                drNew = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(drNew)

                dsOprIdCR = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(oprcnt).Item("PrdID"))
                dsOprIdDR = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(oprcnt).Item("PrdID"))
                dsOprnIdCR = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsOprnIdDR = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' As in FnBuildHdrDS, the ledger is the credit lookup's product type.
                strLdgr = dsOprIdCR.Tables(1).Rows(0).Item("PrdType")

                With dsOwnHdr.Tables(0).Rows(introwCnt)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(oprcnt).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(oprcnt).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(oprcnt).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' The deleted row's own TxnIDHdr is used, not a new id.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(oprcnt).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(oprcnt).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(oprcnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprIdCR.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(oprcnt).Item("BOID")
                        End If

                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(oprcnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsOprIdDR.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(oprcnt).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' Every row in the delete XML is marked "WH". Unlike FnBuildHdrDS, OptnID
                    ' comes from the lookup, and ValueDt and HdrUnqID are left blank.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(oprcnt).Item("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                strXmlMsg = strXmlMsg & "<Ledger><NewDataSet>" & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                'Detail added here
                drNew = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(drNew)

                strPrdID = dsTranDet.Tables(0).Rows(oprcnt).Item("PrdID")
                strGLHeadID = dsTranDet.Tables(0).Rows(oprcnt).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(oprcnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(oprcnt).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(introwCnt).Item("OprID")
                dsBusnsOprtn = objDAL.FnFetchBusnsOprtnDet(strUnqID, strPrdID, strGLHeadID, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(introwCnt)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(oprcnt).Item("OptnTypeID")
                    .Item("OptnName") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnName")
                    .Item("OptnID") = dsBusnsOprtn.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsBusnsOprtn.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsBusnsOprtn.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(oprcnt).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(oprcnt).Item("DrAmt"), dsTranDet.Tables(0).Rows(oprcnt).Item("CrAmt"))

                    .Item("TxnID") = dsTranDet.Tables(0).Rows(oprcnt).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0

                    ' The contra operation follows the same BOID rule as FnBuildHdrDS, with BOID
                    ' read from the first deleted row.
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then

                        If oprcnt <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsOprnIdDR.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsOprnIdCR.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If

                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsOprnIdDR.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsOprnIdCR.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(oprcnt).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' A deleted line keeps its original serial number.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(oprcnt).Item("TxnInsGrpSlNo")

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strLdgr
                End With
                dsOwnDet.DataSetName = "NewDataSet"
                strXmlMsg = strXmlMsg & clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strXmlMsg = strXmlMsg & "</NewDataSet></Ledger>"

                ' The rows are removed after each block, so index 0 always holds the current line.
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))

            Next
            Return strXmlMsg
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet with the schema of dsTranDet that holds only the rows whose TxnType equals
    ''' strFilterTyp.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dsFiltered As New DataSet
        Dim dsClone As New DataSet
        Dim dtCopy As New DataTable
        Dim drNew As DataRow = dtCopy.NewRow
        Dim drResult() As Object
        Dim p As Integer
        Dim introwCnt As Integer
        Dim inttblCnt As Integer
        Dim objreader As Object
        Dim arrItem() As Object
        Dim strSchemaXml As String
        dsClone = dsTranDet.Copy
        ' The schema goes through XML text, so the new set gets the same tables and columns but no
        ' rows.
        strSchemaXml = dsClone.GetXmlSchema.ToString()
        objreader = New System.IO.StringReader(strSchemaXml)
        dsFiltered.ReadXmlSchema(objreader)

        If dsClone.Tables(0).DefaultView.Count <> 0 Then
            dtCopy = dsClone.Tables(0).Copy
        End If

        ' Only rows with the given TxnType are loaded into a set with the same schema. No
        ' match gives an empty table.
        drResult = dsClone.Tables(0).Select("TxnType = '" & strFilterTyp & "'")
        ' LoadDataRow with False adds each row without accepting changes.
        For introwCnt = 0 To drResult.Length - 1
            arrItem = drResult(introwCnt).ItemArray
            dsFiltered.Tables(0).LoadDataRow(arrItem, False)
        Next
        Return dsFiltered

    End Function

    ''' <summary>
    ''' Resets all four work sets that the three builders fill. It must run once before the builders
    ''' in each save.
    ''' </summary>
    Private Function FnInitializesDS()
        Try
            'Inits Hdr/Det ds of OwnHabitat Table
            FnInitMiscHdrDS()
            FnInitMiscDetDS()

            FnInitOwnHdrDS()
            FnInitOwnDetlDS()

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
            ' A fresh set on each init, so rows from an earlier save on this instance are not
            ' posted again.
            dsOwnHdr.Tables.Add("Table")
            dsOwnHdr.Tables(0).TableName = "HeaderLdgr"
            ' Every column is a string, so the XML sent to the ledger posting has one attribute
            ' per column.
            With dsOwnHdr.Tables(0).Columns
                .Add("BrID", GetType(String))
                .Add("PrdID", GetType(String))
                .Add("AcctID", GetType(String))
                .Add("OprBrID", GetType(String))
                .Add("TxnID", GetType(String))
                .Add("FASTxnID", GetType(String))
                .Add("GrdRecStatus", GetType(String))
                .Add("InsGrpID", GetType(String))
                .Add("JVNo", GetType(String))
                .Add("OprType", GetType(String))
                .Add("OprID", GetType(String))
                .Add("BusnsDt", GetType(String))
                .Add("CrtdDt", GetType(String))
                .Add("CrtdBy", GetType(String))
                .Add("CyFK", GetType(String))
                .Add("LstModDt", GetType(String))
                .Add("LstModBy", GetType(String))
                .Add("LstApprvdBy", GetType(String))
                .Add("LstApprvdDt", GetType(String))
                .Add("Approve", GetType(String))
                .Add("Reject", GetType(String))
                .Add("SendToEdit", GetType(String))
                .Add("HdrUnqID", GetType(String))
                .Add("MnLdgrInsGrpID", GetType(String))
                .Add("MnLdgrInsGrpSlNo", GetType(String))
                .Add("FrmIDH", GetType(String))
                .Add("Ldgr", GetType(String))
                .Add("TxnSrc", GetType(String))
                .Add("RVersion", GetType(String))
                .Add("SunRevBrId", GetType(String))
                .Add("SunRevBusnsDt", GetType(String))
                .Add("SunRevTxnId", GetType(String))
                .Add("SunReversed", GetType(String))
                .Add("IsRvrsl", GetType(String))
                .Add("TTNDAcctlsas", GetType(String))
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnInitOwnDetlDS()
        Try

            ' TokenNo is the only integer column. FnBuildHdrDS adds BRDID later.
            dsOwnDet = New DataSet
            dsOwnDet.Tables.Add("DetailLdgr")

            With dsOwnDet.Tables(0).Columns

                .Add("TxnIDSubSlNo", GetType(String))
                .Add("OptnType", GetType(String))
                .Add("OptnTypeID", GetType(String))
                .Add("OptnName", GetType(String))

                .Add("OptnID", GetType(String))
                .Add("SetlmntID", GetType(String))
                .Add("SetlmntOptnName", GetType(String))
                .Add("Amount", GetType(String))

                .Add("TxnID", GetType(String))
                .Add("FASTxnID", GetType(String))
                .Add("GrdRecStatus", GetType(String))
                .Add("TokenNo", GetType(System.Int32))
                .Add("ContraOprtnID", GetType(String))
                .Add("TxnBrID", GetType(String))
                .Add("TxnPrdID", GetType(String))
                .Add("TxnACNo", GetType(String))
                .Add("TxnJVNo", GetType(String))
                .Add("InstrTyp", GetType(String))
                .Add("TxnChqNo", GetType(String))
                .Add("TXTMICRNO", GetType(String))
                .Add("TxnChqDt", GetType(String))
                .Add("TxnDraweeBnk", GetType(String))
                .Add("TxnDraweeBrn", GetType(String))
                .Add("TxnInFavourof", GetType(String))
                .Add("ValueDt", GetType(String))
                .Add("AvailDt", GetType(String))
                .Add("Narration", GetType(String))
                .Add("Realised", GetType(String))
                .Add("RealisedDt", GetType(String))
                .Add("HdrUnqID", GetType(String))
                .Add("InsGrpSlNo", GetType(String))
                .Add("MnLdgrInsGrpID", GetType(String))
                .Add("MnLdgrInsGrpSlNo", GetType(String))
                .Add("Ldgr", GetType(String))
                .Add("TxnType", GetType(String))

            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnInitMiscHdrDS()
        Try
            ' ApprvdDt and ApprvdBy are declared here, but FnBuildMiscTxnHdrDS fills neither, so
            ' they stay empty in the XML.
            dsMiscHdr = New DataSet
            dsMiscHdr.Tables.Add("Table")
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"

            With dsMiscHdr.Tables(0).Columns
                .Add("OprBrID", GetType(String))
                .Add("IBTNo", GetType(String))
                .Add("InsGrpID", GetType(String))
                .Add("BusnDt", GetType(String))
                .Add("IsRvrsl", GetType(String))
                .Add("JVNo", GetType(String))
                .Add("FASTxnID", GetType(String))
                .Add("TxnID", GetType(String))
                .Add("Approve", GetType(String))
                .Add("Reject", GetType(String))
                .Add("SendToEdit", GetType(String))
                .Add("CrtdDt", GetType(String))
                .Add("CrtdBy", GetType(String))
                .Add("LstModDt", GetType(String))
                .Add("LstModBy", GetType(String))
                .Add("ApprvdDt", GetType(String))
                .Add("ApprvdBy", GetType(String))
                .Add("LstApprvdDt", GetType(String))
                .Add("LstApprvdBy", GetType(String))
                .Add("GrdRecStatus", GetType(String))
                .Add("Attach", GetType(String))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnInitMiscDetDS()
        Try
            ' GrdRecStatus in this set carries "NI" for new entries or the grid status otherwise.
            dsMiscDet = New DataSet
            dsMiscDet.Tables.Add("Table")
            dsMiscDet.Tables(0).TableName = "MiscTxnDet"

            With dsMiscDet.Tables(0).Columns
                .Add("TxnInsGrpSlNo", GetType(String))
                .Add("TxnID", GetType(String))
                .Add("BrId", GetType(String))
                .Add("PrdId", GetType(String))
                .Add("AcctId", GetType(String))
                .Add("GlHeadId", GetType(String))
                .Add("OprType", GetType(String))
                .Add("OprID", GetType(String))
                .Add("OptnType", GetType(String))
                .Add("OptnTypeID", GetType(String))
                .Add("OptnID", GetType(String))
                .Add("TxnType", GetType(String))
                .Add("TxnAmt", GetType(String))
                .Add("TxnCyID", GetType(String))
                .Add("ValueDt", GetType(String))
                .Add("AvailDt", GetType(String))
                .Add("ProcessingDt", GetType(String))
                .Add("Narration", GetType(String))
                .Add("Realised", GetType(String))
                .Add("RealisedDt", GetType(String))
                .Add("GrdRecStatus", GetType(String))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnInitFASDS()
        Try
            ' One row per save, filled by FnBuildFASDet.
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"

            With dsFasDet.Tables(0).Columns
                .Add("BrID", GetType(String))
                .Add("BusnDt", GetType(String))
                .Add("CrtdBy", GetType(String))
                .Add("CrtdDt", GetType(String))
                .Add("FASTxnID", GetType(String))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single FAS header row with branch, business date, creator and FASTxnID. It runs
    ''' before FnBuildMiscTxnHdrDS, so FASTxnID is the value on the screen at that point. CrtdDt
    ''' takes strLogDt, not the date-time used for the other audit stamps.
    ''' </summary>
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim drNew As DataRow
        Try
            ' FnBuildFASDet writes one row at index 0, so FnInitFASDS must run first on each
            ' use.
            drNew = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(drNew)

            With dsFasDet.Tables(0).Rows(0)

                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                .Item("CrtdDt") = strLogDt
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With

            ' Returns the single row as attribute-format XML.
            Dim strDSXml As String = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strDSXml
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Chooses the source for a fetch. V and M run key field validation first and then read posted
    ''' or queued data, while G, U and H read drafts or the queue through FnFetchHDU. Other codes
    ''' leave the reply entries unset.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Dim strReply() As String

        Try
            ReDim strReply(2)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strReply = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strReply(0) = "-1" Then
                        strReply = FnFetchDetls(XMLStr)
                    End If


                Case "G", "U", "H"
                    strReply = FnFetchHDU(XMLStr)

            End Select

            Return (strReply)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher list report for this entry. It builds print parameters from TBLCONTROL,
    ''' runs branch validation unless overridden, reads the report's parameter list, resolves each
    ''' parameter into a name=value string, and asks the report service for a URL that is returned
    ''' in TBLCONTROLDEF. It reuses strUnqID and strTNameHdr from the calling entry point.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim strReply(2) As String
        Dim StrChkDs As DataSet
        Dim strQuery As String
        Dim URL As String
        Dim strVchrNo As String
        URL = ""
        Dim strRptProcName() As String
        Dim strRptName As String
        Dim strCode As String
        Dim strValue As String
        Dim strFldNames() As String
        Dim strFldValue As String
        Dim strQuote As String
        Dim strMsg As String

        'Report id and report name shared by both print paths
        Dim PrintDs As New DataSet
        Dim dsPrint As DataSet
        Dim dsReport As New DataSet
        Dim strTypeToPrn As String
        Dim dsRecPrn As DataSet
        Dim strRecSlNo As String


        Dim strParamName() As String
        Dim strParamFld() As String
        Dim strHDUParamValue() As String
        Dim strReportId As String
        Dim strQueryStr(2) As String
        Dim strTblName() As String
        Dim strParamDetXMl As String


        Dim strPrntoption As String
        Dim strTblNames() As String
        Dim strChqNoName() As String
        Dim strChqNoField() As String
        Dim strChqNoValue() As String
        Dim dsCty As DataSet
        Dim strRetCode() As String
        Dim strPrnBrID As String

        ReDim strRptProcName(3)
        ReDim strHDUParamValue(2)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strPrnBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr

            ' strUnqID is not rebuilt here, so the connection uses the key of the calling entry
            ' point.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' The report id is fixed to VchrLst, and its parameter list is read from the report
            ' tables below.
            strReportId = "VchrLst"

            ' strXML now holds dsOM as XML for branch validation, and it is reused in the loop for
            ' each ParamSection code.
            strXML = objTTDepr.FnDSToXML(dsOM)
            Dim strPARDATSTR As String
            Dim dsPRINTPAR As New DataSet

            ' The print parameters are XML text in the second column of TBLCONTROL. The parsed
            ' table must have at least two rows, since rows 0 and 1 are both filled.
            dsPRINTPAR = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1))
            ' The table is renamed TBLCONTROL so D parameters whose table name is TBLCONTROL find
            ' it.
            dsPRINTPAR.Tables(0).TableName = "TBLCONTROL"
            dsPRINTPAR.Tables(0).Columns.Add("VchrDt")
            dsPRINTPAR.Tables(0).Columns.Add("VchrType")
            dsPRINTPAR.Tables(0).Columns.Add("FromDate")
            dsPRINTPAR.Tables(0).Columns.Add("OptionType")
            dsPRINTPAR.Tables(0).Columns.Add("ToDate")
            dsPRINTPAR.Tables(0).Columns.Add("FromNo")
            dsPRINTPAR.Tables(0).Columns.Add("ToNo")

            dsPRINTPAR.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            ' Both rows get the same values: voucher type JVP, option ALL and the entry's FASTxnID
            ' as FromNo, with an empty date range and ToNo.
            dsPRINTPAR.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsPRINTPAR.Tables(0).Rows(0).Item("FromDate") = ""
            dsPRINTPAR.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsPRINTPAR.Tables(0).Rows(0).Item("ToDate") = ""
            dsPRINTPAR.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsPRINTPAR.Tables(0).Rows(0).Item("ToNo") = ""

            dsPRINTPAR.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsPRINTPAR.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsPRINTPAR.Tables(0).Rows(1).Item("FromDate") = ""
            dsPRINTPAR.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsPRINTPAR.Tables(0).Rows(1).Item("ToDate") = ""
            dsPRINTPAR.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsPRINTPAR.Tables(0).Rows(1).Item("ToNo") = ""

            ' Branch validation runs unless the caller allows override. A reply of "0" stops
            ' printing.
            If AllowOverride <> True Then

                strReply = objbr.FnBrValidation(strMnuID, strXML, strOPRTN, strUnqID, strLang)
            Else
                strReply(0) = "-1"
            End If

            ' The string result is compared with the number 0, so "0" skips report building and
            ' returns the validation reply as it is.
            If strReply(0) = 0 Then
            Else
                strReply(0) = "-1"
                ' Returns one row per report parameter with its name, table, field, section and
                ' fixed value.
                strReply = objReports.FnGetParamByOrder(strUnqID, strReportId)
                If strReply(0) = "-1" Then
                    PrintDs = objTTDepr.FnXMLToDS(strReply(1))


                    ' The arrays are sized to the parameter count, and an empty list gives arrays
                    ' of length zero.
                    ReDim strParamName(PrintDs.Tables(0).Rows.Count - 1)
                    ReDim strParamFld(PrintDs.Tables(0).Rows.Count - 1)

                    ReDim strTblName(PrintDs.Tables(0).Rows.Count - 1)

                    For intcnt As Integer = 0 To PrintDs.Tables(0).Rows.Count - 1


                        strParamName(intcnt) = PrintDs.Tables(0).Rows(intcnt).Item("ParameterName")
                        strTblName(intcnt) = PrintDs.Tables(0).Rows(intcnt).Item("ParamTblName")
                        strParamFld(intcnt) = PrintDs.Tables(0).Rows(intcnt).Item("ParameterField")
                        strXML = PrintDs.Tables(0).Rows(intcnt).Item("ParamSection")

                        ' ParamSection decides the value source: D from the print parameters,
                        ' H from the entity collection, X the voucher number, V the fixed
                        ' ParamValue.
                        If strXML = "D" Then
                            ' FnGetFldValues reads row 0 of the named table, so D parameters take
                            ' their values from the first print parameter row.
                            strParamName(intcnt) = strParamName(intcnt) & "=" & FnGetFldValues(dsPRINTPAR, strTblName(intcnt), strParamFld(intcnt))
                        ElseIf strXML = "H" Then
                            strParamName(intcnt) = strParamName(intcnt) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strParamFld(intcnt))

                        ElseIf strXML = "X" Then
                            strParamName(intcnt) = strParamName(intcnt) & "=" & strVchrNo
                        ElseIf strXML = "V" Then
                            ' A parameter named BrID with section V and ParamValue 7 becomes
                            ' "BrID=7".
                            strParamName(intcnt) = (strParamName(intcnt) & "=") + PrintDs.Tables(0).Rows(intcnt).Item("ParamValue")
                        End If


                    Next intcnt

                    ' The connection is closed before the report call, and Finally calls close
                    ' again.
                    objTxn.FuncCloseConnection(strUnqID)
                    ' The parameter strings are passed in the order the report list returned them.
                    URL = objViewReport.ViewReport(strUnqID, strReportId, strUsrID, strParamName, , )
                    strReply(0) = "-1"

                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = URL

                    strVchrNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                    ' P010 carries the FASTxnID as the receipt number.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & strVchrNo)
                    strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    strReply(0) = "0"
                    ' V002 is returned when the report parameter list cannot be read.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

            End If

        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try


        Return strReply


    End Function
    ''' <summary>
    ''' Returns the value of FieldName in row 0 of the table named TableName. It scans the tables by
    ''' exact name and stops at the first match.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim strFldValue As String
        Dim strRetValue
        Dim introwCnt As Integer
        Try
            For introwCnt = 0 To Ds.Tables.Count - 1
                If Ds.Tables(introwCnt).TableName = TableName Then
                    strRetValue = Ds.Tables(introwCnt).Rows(0).Item(FieldName)

                    ' An empty or all-blank value is sent as the literal text Null. When no
                    ' table matches the name, the function returns Nothing.
                    If Len(Trim(strRetValue)) = 0 Then
                        strRetValue = "Null"
                    End If
                    FnGetFldValues = strRetValue
                    Exit For
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads an existing entry for V or M. V reads the posted lines into the grid and sets the
    ''' record status, while M reads the queued copy of dsOM whether or not the posted select
    ''' succeeded. The result codes then become the reply, with P009 for code "6" and P019 or V017
    ''' for other failures.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Dim strReply() As String
        Dim dsHd As DataSet
        Dim strIBTNo As String
        Dim strVarTempBrNo As String
        Dim strVarSessionId As String
        Dim strTxnId As String
        Dim strVchNo As String
        Dim strBusnDt As String
        Dim strResult() As String

        Dim strArrTranAgntDetsString() As String
        Dim strArrTranNomDetsString() As String
        Dim strArrTranDetsCombinedString() As String
        Const C_CON_ColnName As String = "TranDet_COLNS"
        Const C_FixedColn As String = "TranDet_F"

        Try


            ReDim strReply(2)
            ReDim strResult(2)
            dsHd = New DataSet
            Dim objDALMiscTran As DAL_MiscTrans_BRVRO = objDAL

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'Reset the flag when the function is called
            strTxnFlg = "Y"
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            ' IBTNo, FASTxnID and BusnDt form the key of both the posted select and the queue
            ' lookup.
            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            strBusnDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")


            ' strTxnId here is a local variable that hides the class field of the same name,
            ' so the field is left unchanged.
            strResult = objDALMiscTran.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, strTxnId, strVchNo, strBusnDt)
            If strResult(0) = "-1" Then
                ' In view mode the lines come from the posted tables and go into the grid
                ' without their header-level columns.
                If strOPRTN = "V" Then

                    dsHd = objTTDepr.FnXMLToDS(strResult(1))
                    dsHd.Tables(0).TableName = "ITEMDET"

                    dsHd.Tables(0).Columns.Remove("FASTxnID")
                    dsHd.Tables(0).Columns.Remove("BusnDt")

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsHd)
                    ' The key is set before FnReturnRecStatusEnt, which looks up the status by it.
                    strScrMVal = strIBTNo & "|" & strTxnId & "|" & strBusnDt
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And strResult(0) = "-1" Then
                    strScrMVal = strIBTNo & "|" & strTxnId & "|" & strBusnDt

                    ' In M mode a posted entry is still edited from its queued copy, which
                    ' FnChkRtnDS loads into dsOM.
                    strResult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strResult(0) = "-1" Then

                        strResult = FnChkRtnDS(objTTDepr.FnXMLToDS(strResult(1)), XMLstr)
                    End If
                Else
                    strResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", objTTDepr.FNReadResource("V038", strLang, "MSG"))
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strResult(2) = "0"

                End If
            ElseIf strOPRTN = "M" And strResult(0) = "0" Then
                ' When the posted select returns "0", M still looks in the queue, so an entry
                ' found only there can be edited.
                strScrMVal = strIBTNo & "|" & strTxnId & "|" & strBusnDt


                strResult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                If strResult(0) = "-1" Then
                    strResult = FnChkRtnDS(objTTDepr.FnXMLToDS(strResult(1)), XMLstr)
                End If

            End If


            ' A failed result whose third element is "0" already carries reply XML and is passed
            ' through. Any other failure gets P019 for V or V017 otherwise.
            If strResult(0) = "-1" Then
                strReply(0) = "-1"
                strReply(1) = strResult(1)

            ElseIf strResult(0) = "6" Then
                strReply(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strResult(2) = "0" Then
                strReply(0) = "0"
                strReply(1) = strResult(1)
            Else
                strReply(0) = "0"

                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                End If

                strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strReply

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a draft for G or a queued record for U by HDU_PK_ID through FnChkRtnDS. H has no
    ''' source here, so it ends with Err013. Any failure adds the code's error message and returns
    ''' the current screen XML.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim strReply() As String
        Dim strResult() As String
        Dim dtMiscHdr As DataTable
        Dim dtControl As DataTable
        Dim dtControlDef As DataTable
        Dim dtTran As DataTable
        Dim strTagValue As String
        Dim strExptMsg As String
        Dim dsView As DataSet
        Dim dsTmp As DataSet

        Try
            ReDim strReply(2)

            ReDim strResult(2)
            dsView = New DataSet
            dsTmp = New DataSet

            dtMiscHdr = New DataTable(strTNameHdr)
            dtControl = New DataTable("TBLCONTROL")
            dtControlDef = New DataTable("TBLCONTROLDEF")
            dtTran = New DataTable("FAS_tDayTrans")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            'Reset the flag
            strTxnFlg = "Y"
            ' Draft and queue lookups need HDU_PK_ID. Without it the reply is "0" and an error
            ' message is attached below.
            If strKeyID <> "" Then

                If strOPRTN = "G" Then

                    ' The draft payload is the whole dsOM that FnSetDraft saved.
                    strResult = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strResult(0) = "-1" Then
                        strResult = FnChkRtnDS(objTTDepr.FnXMLToDS(strResult(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then

                    ' The queued payload is the whole dsOM that FnSetMiscTran passed to
                    ' FnSetUnAuthorize.
                    strResult = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strResult(0) = "-1" Then
                        strResult = FnChkRtnDS(objTTDepr.FnXMLToDS(strResult(1)), XMLstr, strOPRTN)
                    End If
                ElseIf (strOPRTN = "H") Then

                End If
            Else
                ' strResult(1) is set to the request XML here, but the error reply below replaces
                ' it.
                strResult(0) = "0"
                strResult(1) = XMLstr
            End If

            If strResult(0) <> "-1" Then

                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"))
                End If

                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strResult

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Queues the entry in the unauthorised store under strMnuID and strScrMVal, with Xmlstr as the
    ''' stored payload. MC may update an existing queued record, while other operations insert, with
    ''' a parent record inserted first when a parent menu is set. Insert failures are returned as
    ''' "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()

        Dim strReply() As String 'First element return -1 if success.
        Dim strApprvdStatus() As String
        Dim strDtl As String


        Try
            ReDim strApprvdStatus(2)
            ReDim strReply(2)

            With objUnAuth

                .FuncInitComp()

                ' For MC an existing queued record is updated. If none exists ("0"), one is
                ' inserted as for a new entry.
                If Oprtn = "MC" Then

                    ' Looks for this menu's queued record under the current key. "0" means there
                    ' is none.
                    strApprvdStatus = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)

                    If strApprvdStatus(0) = "0" Then
                        ' When a parent menu is set and it has no queued record yet, the
                        ' parent record is inserted first with _ParentXML. If that insert
                        ' fails, the child record is not inserted.
                        If _ParentMnuId <> "" Then             'Parent Menu Authorisation Done Here
                            strApprvdStatus = .FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

                            If strApprvdStatus(0) = "0" Then
                                strReply = .FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)

                                If strReply(0) = "-1" Then

                                    strReply = .FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                                    ' Every insert result other than "-1" is normalised to
                                    ' "0", which callers treat as failure.
                                    If strReply(0) <> "-1" Then
                                        strReply(0) = "0"
                                    End If

                                Else
                                    strReply(0) = "0"

                                End If

                            Else

                                strReply = .FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If strReply(0) <> "-1" Then
                                    strReply(0) = "0"
                                End If
                            End If

                        Else

                            strReply = .FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If strReply(0) <> "-1" Then
                                strReply(0) = "0"

                            End If
                        End If

                    Else

                        ' The caller passes strLogDtTime and strUsrID as ModDt and ModBy, and
                        ' these stamp the update.
                        strReply = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)

                    End If

                Else

                    If _ParentMnuId <> "" Then              'Parent Menu Authorisation Done Here

                        strApprvdStatus = .FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

                        If strApprvdStatus(0) = "0" Then
                            strReply = .FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)

                            If strReply(0) = "-1" Then

                                strReply = .FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                                If strReply(0) <> "-1" Then
                                    strReply(0) = "0"
                                End If

                            Else
                                strReply(0) = "0"
                            End If
                        Else

                            ' The parent already has a queued record, so only this menu's record
                            ' is inserted.
                            strReply = .FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                            If strReply(0) <> "-1" Then
                                strReply(0) = "0"
                            End If

                        End If

                    Else

                        strReply = .FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)

                        If strReply(0) <> "-1" Then
                            strReply(0) = "0"
                        End If
                    End If
                End If

            End With

            Return strReply

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the whole dsOM as a draft under strScrMVal in its own transaction. It inserts when
    ''' HDU_PK_ID is empty and updates otherwise. Success adds P005 and failure adds P026, and the
    ''' reply carries the current screen XML either way.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()

        'Saves the transaction as a draft
        Dim strReply() As String
        Try
            ReDim strReply(2)
            ' This local strKeyID hides the field, so the class's strKeyID is not changed.
            Dim strKeyID As String
            Dim strDataDtls As String
            Dim DsTran As DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft payload is dsOM as parsed from Xmlstr, including the control and grid
            ' tables.
            strDataDtls = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts

                ' An empty HDU_PK_ID means no draft exists yet, so a new one is inserted.
                ' Otherwise the existing draft is overwritten.
                If strKeyID = "" Then
                    strReply = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strDataDtls, strUsrID, strLogDtTime)
                Else
                    ' An update passes the existing key together with the new payload and user
                    ' stamps.
                    strReply = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strDataDtls, strUsrID, strLogDtTime)
                End If

            End With

            If strReply(0) = "-1" Then

                'Committing the transaction here

                objTxn.FuncCommitTransaction(strUnqID)

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else

                objTxn.FuncRollbackTransaction(strUnqID)

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' The connection is closed here on the normal path. The caller's Finally closes it
            ' again.
            objTxn.FuncCloseConnection(strUnqID)

            Return (strReply)
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Restores a stored copy of dsOM from the first column of a draft or queue row, keeps the
    ''' current HDU_PK_ID, and for M, U and H writes the record status into the entity collection.
    ''' It returns "-1" with the restored screen XML, or "0" when the payload parses to no rows.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()

        Dim strDSXML As String
        Dim strDSXml1 As String
        Dim strReply() As String
        Dim strKeyID As String

        Try
            Dim dsTemp As New DataSet
            ReDim strReply(2)
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key is read before dsOM is replaced, since the replacement would lose it.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' With no table or no row, the reply entries stay unset. Callers then treat it as
            ' not found.
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' The stored payload holds the full dsOM XML in the first column of the
                    ' first row, and it replaces dsOM entirely.
                    strDSXml1 = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strDSXml1)


                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            ' Copy gives dsOM its own tables, separate from the parsed set.
                            dsOM = DS.Copy
                            ' The key from the current request is put back, so a later save
                            ' updates the same draft or queued record.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID

                            strReply(0) = "-1"

                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then   'OPRTN IS CHECKED FOR THE OPERATION OF RECORD STATUS
                                ' For U the key is rebuilt from the restored data, since
                                ' FnFetchHDU does not build it.
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                                ' The flag arguments here differ from the posted-view call in
                                ' FnFetchDetls, which passes "Y" first.
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If

                            strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strReply(0) = "0"
                            strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strReply(0) = "0"

                        strReply(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If
                End If
            End If
            Return strReply

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates the empty TransactionDetails table that FnBuildFASRecs fills. It replaces DsFas so
    ''' each build starts without rows.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try

            DsFas = New DataSet

            DsFas.Tables.Add("TransactionDetails")
            With DsFas.Tables(0).Columns
                .Add("OprtngBrID", GetType(String))
                .Add("VchType", GetType(String))
                .Add("VchNo", GetType(String))
                .Add("PrdID", GetType(String))
                .Add("GLHeadID", GetType(String))
                .Add("AcctID", GetType(String))
                .Add("AcctBrID", GetType(String))
                .Add("ValDt", GetType(String))
                .Add("AvalDt", GetType(String))
                .Add("TxnType", GetType(String))
                .Add("DrAmt", GetType(String))
                .Add("CrAmt", GetType(String))
                .Add("CyID", GetType(String))
                .Add("Narration", GetType(String))
                .Add("InitFrom", GetType(String))
                .Add("IsRvrsl", GetType(String))
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds one TransactionDetails row per grid line and returns the set as attribute XML. DrAmt
    ''' and CrAmt are both copied as they are, while TxnType is reduced to D or C.
    ''' </summary>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim introwCnt As Integer
        Dim drNew As DataRow

        Try

            For introwCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                drNew = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(drNew)

                ' One FAS row per grid line, voucher type BRV with the number left blank. CyID
                ' is the branch currency, not the line currency.
                With DsFas.Tables(0).Rows(introwCnt)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "BRV"

                    .Item("VchNo") = ""

                    .Item("PrdID") = dsTranDet.Tables(0).Rows(introwCnt).Item("PrdID")
                    ' Column lookup by name ignores case here, so "GLHeadId" reads the
                    ' GLHeadID column.
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(introwCnt).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(introwCnt).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(introwCnt).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(introwCnt).Item("ValueDt")
                    ' The availability date is the request's business date, not a line value.
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(introwCnt).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(introwCnt).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(introwCnt).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(introwCnt).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")

                End With
            Next
            Dim strDSXml As String = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strDSXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value of a sequence for a branch under the given connection key. Unlike
    ''' FnSetAutoNum it does not call SetNextValue, and it returns Nothing when the sequence gives
    ''' no row.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Dim dsTemp As New DataSet
        Dim dsNewID As New DataSet
        Dim strNewID As String

        Try
            dsTemp = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBranchID), "")

            If dsTemp.Tables.Count > 0 Then
                If dsTemp.Tables(0).Rows.Count > 0 Then
                    ' Returns Nothing when the sequence returns no row.
                    strNewID = dsTemp.Tables(0).Rows(0).Item("Value")
                    FnGenID = strNewID
                    Exit Function
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Calls SetNextValue with a current value and returns either that value or the one the
    ''' sequence reports back.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Dim dsChk As New DataSet
        Dim strNewID As String

        Try
            dsChk = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBranchID), "")

            ' Any "Changed" value other than "0" takes the returned value. FnSetAutoNum
            ' accepts only "1".
            If dsChk.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strNewID = dsChk.Tables(0).Rows(0).Item("Value")
            Else
                strNewID = strCurVal
            End If

            FnSetID = strNewID
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Draws the next number of a sequence for a branch. It reads the current value with
    ''' GetNextValue, then confirms it with SetNextValue, which may return a different value. It
    ''' uses strUnqID, so it runs on the request's connection. IGRP gives group numbers, a product
    ''' type followed by TXN gives TxnIDs, and BRS gives BRDIDs.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBranchID As String)
        Dim dsTemp As New DataSet
        Dim dsNewID As New DataSet
        Dim strCurNo As String

        Try

            dsTemp = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBranchID), "")

            If dsTemp.Tables.Count > 0 Then
                If dsTemp.Tables(0).Rows.Count > 0 Then
                    strCurNo = dsTemp.Tables(0).Rows(0).Item("Value")

                    ' SetNextValue receives the value just read.
                    dsNewID = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strCurNo, strPurpose, "", strBranchID), "")

                    ' "Changed" = "1" means the sequence returned a different value, which is
                    ' used instead of the value read. Without any row the function returns
                    ' Nothing.
                    If dsNewID.Tables(0).Rows(0).Item("Changed") = "1" Then

                        FnSetAutoNum = dsNewID.Tables(0).Rows(0).Item("Value")
                    Else
                        FnSetAutoNum = strCurNo
                    End If
                    Exit Function
                End If
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets a column on every row of the first table only, and other tables in the set are not
    ''' touched. In dsTran that table is the header copy, and in the grid set it holds every line.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            ' Missing columns are added as String. Every row gets the value, and an empty
            ' value leaves the rows unchanged.
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, GetType(String))
            End If

            For introwCnt As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(introwCnt).Item(ItmName) = ItmVal
                End If
            Next

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds a one-row HeaderDetail set for an approval batch from menu, branch, group id,
    ''' business date and creator, and returns it as XML. It reads strIGrp, so its group id comes
    ''' from the last FnBuildMiscTxnHdrDS run.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim dr As DataRow
        Dim strXML As String
        Dim ColnHeader As DataSet
        Dim dc As DataColumnCollection
        Dim strColnHdrDtlReply(2) As String
        Dim ColnDetail As DataSet
        Try
            dsApproval = New DataSet
            ' First minibatch Header Dataset Construction 
            With dsApproval
                ' DataSetName is set to DETAIL here and changed to NewDataSet below, so the XML
                ' root is NewDataSet.
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                dc = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With dc
                .Add("ScrID", GetType(String))
                .Add("OprtnID", GetType(String))
                .Add("SetlmntID", GetType(String))
                .Add("BrID", GetType(String))
                .Add("UIMapID", GetType(String))
                .Add("InsGrpID", GetType(String))
                .Add("BusnDt", GetType(String))
                .Add("TxnSrc", GetType(String))
                .Add("CrtdDt", GetType(String))
                .Add("CrtdBy", GetType(String))
            End With


            dr = dsApproval.Tables(0).NewRow

            dsApproval.Tables(0).Rows.Add(dr)

            dsApproval.DataSetName = "NewDataSet"

            With dsApproval.Tables(0).Rows(0)

                ' ScrID takes the menu id, not strScrID.
                .Item("ScrID") = strMnuID
                .Item("OprtnID") = ""
                .Item("SetlmntID") = ""
                .Item("BrID") = strBrId
                .Item("UIMapID") = ""
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = strBusnsDt
                ' A single header row is built for the approval batch, with the group id from
                ' strIGrp.
                .Item("TxnSrc") = "MISCELLANEOUS TRANSACTION"
                .Item("CrtdDt") = strLogDt
                .Item("CrtdBy") = strUsrID

            End With

            strXML = objTTDepr.FnDSToXML(dsApproval)
            Return strXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets evTASKNAME for N and NC. strTaskGrpType is never assigned, so the value written is just
    ''' "HideKeyFlds". The parameter hides the dsOM field and is returned unchanged.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim strTaskGrpType As String
        Try
            Dim strTBLDET As String = "INT_tMiscTxnDet"

            ' Key fields are hidden only on new entry and save; other operations return dsOM
            ' unchanged.
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", strTaskGrpType & "HideKeyFlds")
            End If

            Return dsOM

        Catch
            Throw
        End Try
    End Function

#End Region
End Class
