' Server-side handler for a miscellaneous-transaction screen. Each public entry point parses the
' request XML into the shared dsOM DataSet and ColnEntVar entity values, reads the operation tag,
' and dispatches to private helpers. It returns a string array whose element 0 is "-1" on success
' or "0" on failure, and whose element 1 is the reply XML. Confirm, approve and reject paths run a
' fixed sequence of Init and Build helpers over class-level DataSets, then write through the DAL
' inside one serializable transaction keyed by strUnqID. After that they store draft or
' unauthorized copies. The helpers rely on fields that the entry points set first.
#Region "Imports"

Imports WELNONO.FAS.BL
Imports System.Xml
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.FAS.DAL
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.ErrHandler
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports WELNONO.BRValidation

#End Region

#Region "Public Class OM_BOEntry"
''' <summary>
''' Request state lives in instance fields (operation tag, unique key, screen DataSet, working
''' DataSets), so an instance handles one call sequence at a time. Two overlapping calls on the same
''' instance would overwrite each other's strUnqID, strOPRTN and dsOM.
''' </summary>
Public Class OM_BOEntry

#Region "Class Level Variable Declaration"
    ''' <summary>
    ''' Collaborators are created once per instance and reused by every call. objTxn opens
    ''' connections and transactions under the strUnqID key. objSeqGen issues sequence numbers.
    ''' objUnAuth and objDrafts keep the unauthorized and draft copies of the screen. objDAL and
    ''' objILP write the transaction and its ledger postings.
    ''' </summary>
    Dim objAdds As DAL_Address = New DAL_Address
    Dim objBSyGen As clsWELNONOGEN = New clsWELNONOGEN
    Dim objDALBSy As clsWELNONO = New clsWELNONO
    Dim objBL As BL_BOEntry = New BL_BOEntry
    Dim objDAL As DAL_BOEntry = New DAL_BOEntry
    Dim objILP As New clsInstLdgrPosting
    Dim objTxn As DAComCon = New DAComCon
    Dim objXMLMsg As FRW.TTXMLMessage.clsXMLMessage = New FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As CBS_Config.CBS_Config = New CBS_Config.CBS_Config
    Dim objSeqGen As FRW.TTSeqCreator.DAComCon_SeqCreator = New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As FRW.TTUnAuthorized.TTUnAuthorized = New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Main converter between XML and DataSets, used by nearly every method here; objthedll below
    ''' is a second instance of the same type, used only by FuncGenCode.
    ''' </summary>
    Dim objTTDepr As FRW.TTDeveloper.StrManip = New FRW.TTDeveloper.StrManip
    Dim objDrafts As FRW.TTDraft.DAL_Draft = New FRW.TTDraft.DAL_Draft
    Dim objthedll As FRW.TTDeveloper.StrManip = New FRW.TTDeveloper.StrManip
    Dim objbr As BRValidation.ClsBRValidation = New BRValidation.ClsBRValidation
    Dim objViewReport As OM_Reports.Report = New OM_Reports.Report
    Dim objReports As DAL_Reports.DAL_Report = New DAL_Reports.DAL_Report
    ''' <summary>
    ''' Screen DataSet of the current request. It is refilled by each FuncGetXMLString call and
    ''' replaced by FnChkRtnDS when a stored copy is loaded. Its tables are addressed by name:
    ''' TBLCONTROL, TBLCONTROLDEF and the header table named in strTNameHdr.
    ''' </summary>
    Private dsOM As DataSet
    Dim ds As DataSet = New DataSet
    ''' <summary>
    ''' Entity values (user, menu, branch, dates, operation tag) that travel with the XML message.
    ''' They are passed to FuncGetXMLString with dsOM, read with FnRtnEntColValue, and written back
    ''' into the reply by FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim ColnEntVar1() As Collection
    ''' <summary>
    ''' Language for resource messages. It starts as "en-US" and is replaced only in Fnprint from
    ''' evUsrBrwLang; after that the new value stays for later calls on the same instance.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a transaction has been started, and also in the fetch helpers. The Catch
    ''' blocks of FnSetMiscTran and FnSetDraft roll back only when it is "Y".
    ''' </summary>
    Private strTxnFlg As String
    ''' <summary>
    ''' Key of the draft or unauthorized copy, taken from TBLCONTROLDEF.HDU_PK_ID. FnSetMiscTran
    ''' keeps it so that a GC confirm can delete the draft it came from.
    ''' </summary>
    Private strKeyID As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim strMsgs As String
    ''' <summary>
    ''' strOPRTN holds the operation tag. Fetch tags are N, V, M, H, G and U; save tags are NC, MC,
    ''' GC, A, R, NF, GF and P; the delete tag is D. Each entry point branches on this value.
    ''' </summary>
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strOptnTypeID As String
    ''' <summary>
    ''' strUnqID is the user id, menu id and time stamp joined without separators; it keys the
    ''' connection and transaction in objTxn. strTNameHdr names the header table in dsOM for the
    ''' current entry point.
    ''' </summary>
    Dim strLogDt, strLogDtTime, strUnqID, strTNameHdr, strTNameDet As String
    ''' <summary>
    ''' strBrId is read from "evBrId" and strOprBrID from "evBrID". The builders use strBrId for
    ''' numbering and the operating branch; the DAL and unauthorized-table calls use strOprBrID.
    ''' </summary>
    Dim strBrId, strOprBrID As String
    Dim strDispFld As String
    Dim strCyId As String
    Dim DsFas As DataSet = New DataSet
    Dim strXML As String
    Private XMLCaption As String
    Dim xmlDoc As XmlDocument = New XmlDocument
    Dim strTxnId, StrVchId As String
    ''' <summary>
    ''' Instrument group number set by FnBuildMiscTxnHdrDS: a new number for NC/GC, or the existing
    ''' FASTxnID otherwise. Every later builder, and the confirm message, reads it from here.
    ''' </summary>
    Dim strIGrp As String
    Dim strBusnsDt As String
    ''' <summary>
    ''' Working sets for ledger header and detail rows. FnBuildHdrDS and FnBuildDelXMl keep exactly
    ''' one row in each at a time and remove it after serializing, so row index 0 always refers to
    ''' the current grid row.
    ''' </summary>
    Dim dsOwnHdr, dsOwnDet As DataSet
    Dim dsMiscHdr, dsMiscDet, dsFasDet As DataSet
    Dim dsApproval As DataSet
    ''' <summary>
    ''' Highest TxnInsGrpSlNo found by FnBuildMiscTxnDetDS, before it numbers new rows. FnBuildHdrDS
    ''' starts its own numbering from here.
    ''' </summary>
    Dim intFinVal As Integer
    ''' <summary>
    ''' Record key used by the unauthorized table, in the form IBTNo|FASTxnID|BusnDt; for IBTNo "0"
    ''' and FASTxnID "1001" it starts "0|1001|" and ends with the business date.
    ''' </summary>
    Dim strScrMVal As String = ""
    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize also makes sure an unauthorized entry exists under this
    ''' parent menu before it adds the current screen's entry; _ParentXML is the content stored for
    ''' that parent entry.
    ''' </summary>
    Private _ParentMnuId As String
    Private strscreenxml As String
    Private strerrmsg1 As String
    Private _ParentScrId As String
    Private _ParentXML As String


    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied to objBL, so it has to be set before
    ''' any entry point is called.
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
    ''' Caption copied to objBL in each entry point and to objILP before each ledger posting.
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
    ''' Reads the next value for strPurpose without advancing the sequence. It parses the XML from
    ''' GetNextValue and returns the Value column of the first row. With no table or no row the
    ''' function reaches its end without a Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim DsSeq As DataSet = New DataSet
            Dim Ds As DataSet = New DataSet
            Dim strSeq As String
            Ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
            If Ds.Tables.Count > 0 Then
                If Ds.Tables(0).Rows.Count > 0 Then
                    strSeq = Ds.Tables(0).Rows(0).Item("Value")
                    Return strSeq
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Fetch from DB"
    ''' <summary>
    ''' Fetch data for the given input xmlstr
    ''' </summary>
    ''' <param name="XMLStr">Passes the input xmlstr  which is to be used to fetch data from DB</param>
    ''' <returns>string</returns>
    ''' <remarks>Fetch data for the given input xmlstr</remarks>
    ''' <history>
    ''' </history>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim Ds As DataSet
            Dim strErrMsg1(2), arrRecStat(2), strerr(2) As String
            Ds = New DataSet
            ' Every entity value read below comes from this parse, so the request has to carry
            ' evScrId, evUsrId, evOprtnTag and the rest; a missing value is returned by
            ' FnRtnEntColValue as whatever it yields for an absent key.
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
            ' Example: user "U7", menu "42" and time stamp "T" give "U742T". The same key is used
            ' to open the connection, by every DAL call, and to close it in Finally.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The fetch path treats SAM_tBOEntity as the header table. FnFetchDetls, reached
            ' through FnView, reads FASTxnID and BusnDt from whatever table strTNameHdr names at
            ' this point.
            strTNameHdr = "SAM_tBOEntity"


            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank InsGrpID becomes "0", so later code that reads it never finds an empty
            ' string.
            If Trim(dsOM.Tables(strTNameHdr).Rows(0).Item("InsGrpID")) = "" Then
                dsOM.Tables(strTNameHdr).Rows(0).Item("InsGrpID") = "0"
            End If

            ' "N" (new screen) resets InsGrpID to "0" and fetches nothing. The five
            ' view/modify/history/draft/unauthorized tags load the record through FnView, and any
            ' other tag falls through with strerr unset.
            Select Case strOPRTN
                Case "N"
                    dsOM.Tables(strTNameHdr).Rows(0).Item("InsGrpID") = "0"
                Case "V", "M", "H", "G", "U"
                    strerr = FnView(XMLStr)
            End Select

            ' On a successful fetch, FnView's reply XML is parsed again so that dsOM and
            ' ColnEntVar describe the loaded record before its status is read.
            If strerr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strerr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    Dim dsRecStat As DataSet = New DataSet
                    ' Looks up the record status by FASTxnID and business date. On success it
                    ' copies SendToEdit, LstModBy and LstModDt into the entity values
                    ' evRecModifiedStatus, evModifiedBy and evModifiedDate, so the screen can show
                    ' who last changed the record.
                    arrRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strBrId, strBusnsDt)
                    If arrRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(arrRecStat(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If
                strerr(0) = "-1"
                strerr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' Result rule: a non-fetch tag such as "N" always returns "-1" with the current dsOM.
            ' A fetch tag that did not succeed returns "0" and keeps the reply XML FnView put in
            ' element 1.
            If Not (strOPRTN = "V" Or strOPRTN = "M" Or strOPRTN = "H" Or strOPRTN = "G" Or strOPRTN = "U") Then
                strerr(0) = "-1"
                strerr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strerr(0) <> "-1" Then
                strerr(0) = "0"
            End If
            Return strerr

        Catch ex As Exception
            Throw
        Finally
            ' The connection opened above is closed here even when a helper throws; FnView and its
            ' helpers run on this same connection.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Function Set to DB"
    ''' <summary>
    ''' Insert the given input xmlstr
    ''' </summary>
    ''' <param name="XMLStr">Passes the input xmlstr or which is to be inserted</param>
    ''' <returns>string</returns>
    ''' <remarks>Insert for the given input xmlstr</remarks>
    ''' <history>
    ''' </history>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErrs(2) As String
            ' Parses the request again and refreshes every per-request field, because FnConfirm,
            ' FnSetDraft and Fnprint read these fields rather than the XML.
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
            ' The save path uses INT_tMiscTxnHdr as the header table. The builders and FnSetDraft
            ' read FASTxnID and BusnDt from it through strTNameHdr.
            strTNameHdr = "INT_tMiscTxnHdr"

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' A blank IBTNo becomes "0", so strScrMVal keys built later always begin with a value.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If

            ' NC, MC and GC confirm new, modified and draft-based records. A approves and R
            ' rejects. NF and GF save a draft, and P prints. Any other tag returns the array with
            ' none of its elements filled.
            If strOPRTN = "NC" Or strOPRTN = "MC" _
                Or strOPRTN = "A" Or strOPRTN = "GC" _
                Or strOPRTN = "R" Then
                strErrs = FnConfirm(XMLStr, AllowOverride)

            ElseIf strOPRTN = "NF" Or strOPRTN = "GF" Then
                strErrs = FnSetDraft(XMLStr)
            ElseIf strOPRTN = "P" Then
                strErrs = Fnprint(XMLStr, AllowOverride)
            End If
            Return strErrs

        Catch ex As Exception
            Throw
        Finally
            ' Closing in Finally covers the helpers as well; each of them begins and commits or
            ' rolls back its own transaction on this connection.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Function Delete from DB"
    ''' <summary>
    ''' Delete the given input xmlstr
    ''' </summary>
    ''' <param name="XMLStr">Passes the input xmlstr or which is to be Deleted</param>
    ''' <returns>string</returns>
    ''' <remarks>Delete for the given input xmlstr</remarks>
    ''' <history>
    ''' </history>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strErrs(2), strXMLDel As String
        Dim strXML As String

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

            ' Builds the same composite key as the other entry points and opens a serializable
            ' transaction up front. Every delete step below runs inside it and is committed or
            ' rolled back together.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DBTransSerializable)

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' Key of the unauthorized entry for this record, for example "0|1001|" followed by
            ' BusnDt. FnDelUnAuthRecs removes the entry stored under this key.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") _
                & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' Only "D" does any work. For any other tag nothing is committed or rolled back here,
            ' and the reply is built from the unchanged dsOM.
            Select Case strOPRTN
                Case "D"
                    ' The DAL check returns "-1" for a record that is still unauthorized. That
                    ' case also removes the ledger entry; the send-to-edit case in the Else branch
                    ' does not.
                    strErrs(0) = objDAL.FnMiscTxnApprvdChk(strUnqID, dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                    If strErrs(0) = "-1" Then 'unauth record
                        ' Order matters: the unauthorized copy goes first, then the transaction
                        ' master and details, then the ledger entry. A step runs only when the one
                        ' before returned "-1", so a failure leaves the later data untouched for
                        ' the rollback.
                        strErrs = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strErrs(0) = "-1" Then
                            strErrs = objDAL.FnDelMiscTxnMst(strUnqID, _
                            dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), _
                                strLang, strOprBrID, strBusnsDt) ' populates the hdr and det table
                            If strErrs(0) = "-1" Then
                                ' Removes the ledger postings made for this FASTxnID on the
                                ' operator branch and business date; the final "Y" argument is
                                ' passed through to the ledger object unchanged.
                                strErrs = objILP.FnDeleteInstLdgrEntry(strUnqID, _
                                        strOprBrID, strBusnsDt, _
                                        dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), _
                                        "", "Y")
                                If strErrs(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", _
                                           objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    strErrs(1) = StrErrMsg
                                Else
                                    ' A ledger failure keeps the ledger's message and forces "0",
                                    ' so the rollback below undoes the two deletes that already
                                    ' ran.
                                    StrErrMsg = strErrs(1)
                                    strErrs(0) = "0"
                                End If
                            End If
                        End If
                    Else
                        ' For a record not in the unauthorized state, deletion is allowed only
                        ' when it was sent back for editing; otherwise V099 is reported and
                        ' nothing is deleted.
                        strErrs(0) = objDAL.FnMiscTxnSendToEditChk(strUnqID, _
                            dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), strOprBrID, strBusnsDt)
                        If strErrs(0) = "-1" Then
                            strErrs = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strErrs(0) = "-1" Then
                                strErrs = objDAL.FnDelMiscTxnMst(strUnqID, _
                                dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID"), _
                                    strLang, strOprBrID, strBusnsDt) ' populates the hdr and det table
                                If strErrs(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", _
                                           objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strErrs(1)
                                    strErrs(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", _
                               objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' One commit or rollback for the whole branch; "-1" from the last step that
                    ' ran is the only success value.
                    If strErrs(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Element 1 is always replaced with the reply XML, including the message appended
            ' above, whether or not the delete succeeded.
            strErrs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strErrs

        Catch ex As Exception
            ' An exception inside the transaction is rolled back before it is rethrown; the
            ' Finally block then closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Call by User Events"

    ''' <summary>
    ''' Handles screen events: it parses the request, updates the task name through FnSetTaskGrp,
    ''' and always returns "-1" with the reply XML. Ctrl and EventName are not consulted, so every
    ''' event is treated alike.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, _
            ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim strEvents(2) As String
        Dim dsErrors As DataSet
        Dim strErrs(2) As String
        dsErrors = New DataSet

        strErrs(0) = "-1"

        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' FnSetTaskGrp changes ColnEntVar rather than dsOM. The reply built below picks the
            ' change up because FuncSetXMLString serializes both.
            dsOM = FnSetTaskGrp(dsOM)
            strErrs(0) = "-1"
            strErrs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strErrs
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region

#Region "Function InitPage"
    ''' <summary>
    ''' Call the method to Initialise the variable 
    ''' </summary>
    ''' <param name="XMLStr">Passes the input xmlstr to initialise the page</param>
    ''' <returns>string</returns>
    ''' <remarks>initalise the variables</remarks>
    ''' <history>
    ''' </history>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strErrs(2) As String

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Defaults for a fresh screen: OppBrId takes the logged-in branch, and BusnDt and
            ' InstrDt both take the business date. The request must therefore contain a
            ' SAM_tBOEntity table with at least one row.
            dsOM.Tables("SAM_tBOEntity").Rows(0).Item("OppBrId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("SAM_tBOEntity").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("SAM_tBOEntity").Rows(0).Item("InstrDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strErrs(0) = "-1"
            strErrs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strErrs
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Pack String to XML"
    ''' <summary>
    ''' Convert the string to XML format based on the purpose (DB TimeStamp or List Item)
    ''' </summary>
    ''' <param name="purpose">Passes the input purpose (DB TimeStamp or List Item)</param>
    ''' <param name="xmlstr">Passes the input XMLStr</param>
    ''' <returns>string</returns>
    ''' <remarks>Convert the string to XML format based on the purpose (DB TimeStamp or List Item)</remarks>
    ''' <history>
    ''' </history>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim lstitem As New Collection
            Dim colval As New Collection

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Only the key is built here; no connection is opened, and the DAL call below receives
            ' just the key.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            ' Both purposes are listed with empty bodies, so every purpose reaches the DAL call
            ' unchanged with empty filter collections.
            Select Case purpose
                Case "TSKTY"
                Case "CY"
            End Select
            ' The list is returned as DataSet XML, not as a screen message, so no entity values
            ' are included.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, lstitem, colval)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Confirm if Any"
    ''' <summary>
    ''' Function to Confirms if Any
    ''' </summary>
    ''' <param name="XMLStr">Examine the XML String</param>
    ''' <returns>strErrs</returns>
    ''' <remarks>Validates the record and saves the transaction</remarks>
    ''' <history>
    ''' </history>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strerr(2) As String
            strerr(0) = "-1"
            ' Business-rule validation applies only to NC, MC and GC. For A and R strerr stays
            ' "-1", which lets them through to FnSetMiscTran.
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strerr = objBL.FnRecordValdtion(strUnqID, XMLStr)
            End If
            '----Insert Fas Txn-> DML(I)for New Confirmed Record ,DML(U)for Modified Confirmed Record
            If (strerr(0) <> "0") Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Or strOPRTN = "A" Or strOPRTN = "R" Then
                    strerr = FnSetMiscTran(XMLStr, AllowOverride)
                End If
            End If
            Return strerr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Set Misc Transaction"
    ''' <summary>
    ''' Function for Insert into Misc Tran table
    ''' </summary>
    ''' <param name="Xmlstr">Xmlstr for Data Processing</param>
    ''' <returns>strErrs</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Private Function FnSetMiscTran(ByVal Xmlstr As String, ByVal AllowOverride As Boolean)
        ' Runs the confirm, approve and reject save in this order: set status fields on a header
        ' copy, build the FAS, header, detail and ledger XML, write them in one transaction, and
        ' record the unauthorized copy. It then commits on "-1" and otherwise rolls back. It
        ' returns "-1" or "0" with the reply XML.
        Dim strTxnDet, strTxnHdr As String
        Dim strErrs(), strXMLErrs(), strUnAutErrs() As String
        Dim StrDelRowsXML As String
        Dim strDelLdgrXML As String
        Dim strHeader As String
        Dim DsTxnDet As DataSet = New DataSet
        Dim DsTran As DataSet = New DataSet
        strErrs = New String(2) {}
        strUnAutErrs = New String(2) {}
        strXMLErrs = New String(2) {}
        Dim strFASRecs As String = ""
        Dim strFASDet As String = ""
        Dim StrErrCode As String

        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Key of the draft or unauthorized copy this screen was loaded from; for GC it names
            ' the draft to delete after the insert.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") 'KeyField in Hdr tbl
            StrVchId = ""
            ' Unauthorized-table key built from the incoming FASTxnID. For NC and GC it is rebuilt
            ' after the insert, once the new instrument group number is known.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""
            ' DsTran is a detached copy, so the status columns FnAssignToDS adds below never reach
            ' dsOM or the reply XML.
            DsTran = dsOM.Copy
            ' The grid rows travel as XML inside TBLCONTROL.TranDet_GrdXml. The builders change
            ' this DataSet in place, and it is later written back into that column.
            DsTxnDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml"), "")
            ' Removing the detail, control and task tables leaves the header first, and every
            ' builder reads header values from Tables(0).Rows(0) of this copy.
            DsTran.Tables.Remove("INT_tMiscTxnDet")
            DsTran.Tables.Remove("TBLCONTROLDEF")
            DsTran.Tables.Remove("TBLCONTROL")
            DsTran.Tables.Remove("TBLOMTASK")

            ' NC and GC ask whether the menu needs approval. FnChkApprv "0" means no approval, so
            ' the record is stamped approved by "Auto" and its FAS records are built now;
            ' otherwise it waits with SendToEdit "Y" and no FAS records.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strXMLErrs = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strXMLErrs(0) = "0" Then ' Approval not req
                    FnAssignToDS(DsTran, "LSTAPPRVDBY", "Auto")

                    FnAssignToDS(DsTran, "LSTAPPRVDDT", strLogDtTime)
                    FnAssignToDS(DsTran, "APPROVE", "Y")
                    FnAssignToDS(DsTran, "REJECT", "N")
                    FnAssignToDS(DsTran, "SENDTOEDIT", "N")
                    ' Each FAS builder needs its empty DataSet created just before it runs,
                    ' because rows are added and then addressed by index from 0.
                    FnInitDSForFAS()
                    strFASRecs = FnBuildFASRecs(DsTran, DsTxnDet)
                    FnInitFASDS()
                    strFASDet = FnBuildFASDet(DsTran, DsTxnDet)
                Else
                    ' Empty values add the column but leave the rows unassigned, because
                    ' FnAssignToDS skips empty strings.
                    FnAssignToDS(DsTran, "LSTAPPRVDBY", "")
                    FnAssignToDS(DsTran, "LSTAPPRVDDT", "")
                    FnAssignToDS(DsTran, "APPROVE", "N")
                    FnAssignToDS(DsTran, "REJECT", "N")
                    FnAssignToDS(DsTran, "SENDTOEDIT", "Y")
                End If
                ' Creation stamps apply to NC and GC only; MC stamps the modifier instead and
                ' again goes back for approval with SendToEdit "Y".
                FnAssignToDS(DsTran, "CRTDBY", strUsrID)
                FnAssignToDS(DsTran, "CRTDDT", strLogDtTime)
            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(DsTran, "LSTMODBY", strUsrID)
                FnAssignToDS(DsTran, "LSTMODDT", strLogDtTime)
                FnAssignToDS(DsTran, "APPROVE", "N")
                FnAssignToDS(DsTran, "REJECT", "N")
                FnAssignToDS(DsTran, "SENDTOEDIT", "Y")

            ElseIf strOPRTN = "A" Then
                ' 1) Update setapprove=y, sendtoedit=n
                FnAssignToDS(DsTran, "APPROVE", "Y")
                FnAssignToDS(DsTran, "REJECT", "N")
                FnAssignToDS(DsTran, "SENDTOEDIT", "N")
                FnAssignToDS(DsTran, "LSTAPPRVDBY", strUsrID)
                FnAssignToDS(DsTran, "LSTAPPRVDDT", strLogDtTime)
                ' 2) populate the ds tables from the given xml
                FnInitDSForFAS()
                strFASRecs = FnBuildFASRecs(DsTran, DsTxnDet)
                FnInitFASDS()
                strFASDet = FnBuildFASDet(DsTran, DsTxnDet)
            End If
            ' Resets the four header, detail and ledger working sets. The three builders below
            ' must run in this order: the detail builder fills TxnID, strIGrp and intFinVal, and
            ' the ledger builder reads them.
            FnInitializesDS()
            ' Sets strIGrp, which is a new group number for NC and GC.
            strTxnHdr = FnBuildMiscTxnHdrDS(DsTran, DsTxnDet)

            strTxnDet = FnBuildMiscTxnDetDS(DsTran, DsTxnDet)
            ' Ledger XML for every grid row. It uses the TxnIDs and serial numbers the detail
            ' builder has just written into dsMiscDet and DsTxnDet.
            strHeader = FnBuildHdrDS(DsTran, DsTxnDet) 'builds gl ledger transaction
            ' Each branch starts its own serializable transaction and sets strTxnFlg so that the
            ' Catch block can roll it back.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DBTransSerializable)
                strTxnFlg = "Y"
                strErrs = objDAL.FnInsertMiscTran(strUnqID, strTxnHdr, strTxnDet, StrErrMsg, strMnuID, strOPRTN, strLang, Xmlstr)
                If strErrs(0) = "-1" Then
                    ' The key now uses the new group number. The same number is written into the
                    ' header FASTxnID, so the unauthorized copy and the reply carry the saved
                    ' record's id.
                    strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & strIGrp & "|"
                    strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
                    dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") = strIGrp
                    ' Marks every grid row "U" before the grid XML is stored back, so the next
                    ' modify of this record treats the rows as existing.
                    FnAssignToDS(DsTxnDet, "GrdRecStatus", "U")
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(DsTxnDet)
                    StrErrMsg = strErrs(1)
                    ' P023 is filled in with the new group number so the user sees which record
                    ' was created.
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(strIGrp, objTTDepr.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgs, "")
                    objILP.ScrXmlCaption = XMLCaption
                    ' Posts the ledger rows (and the FAS rows when auto-approved) in the same
                    ' transaction. An empty second argument means there are no ledger rows to
                    ' withdraw.
                    strErrs = objILP.FnInsertInstLdgrEntry(strUnqID, strHeader, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    ' A record confirmed from a draft removes that draft after a successful post.
                    ' A failed draft delete adds P027 and leaves "0", which rolls the whole save
                    ' back.
                    If strOPRTN = "GC" And strErrs(0) = "-1" Then
                        'Delete the draft record after successful Insert of Txn
                        strErrs = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strErrs(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strErrs(1) = StrErrMsg
                        End If
                    ElseIf strErrs(0) <> "-1" Then
                        StrErrMsg = strErrs(1)
                    End If
                Else
                    StrErrMsg = strErrs(1)
                End If
                'Modify
            ElseIf strOPRTN = "MC" Then
                'Fns to get the xml string for deleted rows in txn details.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") = "" Then
                    StrDelRowsXML = ""
                    strDelLdgrXML = ""
                Else
                    StrDelRowsXML = "<NewDataSet>" & dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows") & "</NewDataSet>"
                    strDelLdgrXML = FnBuildDelXMl(DsTran, objTTDepr.FnXMLToDS(StrDelRowsXML, ""))
                End If
                'fns calling DAL to insert data into DB         
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DBTransSerializable)
                strTxnFlg = "Y"
                ' The DAL receives the raw deleted-row XML to remove those detail rows. The ledger
                ' call below receives the "WH" ledger XML built from the same rows.
                strErrs = objDAL.FnModifyMiscTran(strUnqID, strTxnHdr, strTxnDet, _
                    StrDelRowsXML, strMnuID, strOPRTN, strLang, Xmlstr)
                If strErrs(0) = "-1" Then
                    StrErrMsg = strErrs(1)
                    ' Stores the grid back with the TxnIDs and serial numbers the detail builder
                    ' assigned, so the reply and the unauthorized copy hold them.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnDSToXML(DsTxnDet)
                    objILP.ScrXmlCaption = XMLCaption
                    strErrs = objILP.FnInsertInstLdgrEntry(strUnqID, strHeader, strDelLdgrXML, strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                    If strErrs(0) <> "-1" Then
                        StrErrMsg = strErrs(1)
                    End If
                Else
                    StrErrMsg = strErrs(1)
                End If
            ElseIf strOPRTN = "R" Then
                ' A reject removes the unauthorized entry first. The master is updated only when
                ' that removal returns "-1".
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DBTransSerializable)
                strTxnFlg = "Y"
                strUnAutErrs = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strUnAutErrs(0) = "-1" Then
                    strErrs = objDAL.FnRejectMiscTran(strUnqID, strTxnHdr, strTxnDet, "", strMnuID, strOPRTN, strLang, Xmlstr)
                    StrErrMsg = strErrs(1)
                End If
            ElseIf strOPRTN = "A" Then
                ' There are no deleted rows for an approval, and strMsgs collects the optional
                ' P042 text.
                StrDelRowsXML = ""
                strMsgs = ""
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DBTransSerializable)
                    strTxnFlg = "Y"
                    ' FnApprove returns codes rather than "-1": "1" goes ahead with the approval,
                    ' "2" is treated as success with message P014, and "3", "4" and "5" map to
                    ' P007, V040 and P008 with no write.
                    strErrs = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDtTime)
                    If strErrs(0) = "1" Then
                        strErrs = objDAL.FnApproveMiscTran(strUnqID, strTxnHdr, strTxnDet, StrDelRowsXML, strMnuID, strOPRTN, strLang, Xmlstr)
                        If strErrs(0) = "-1" Then
                            StrErrMsg = strErrs(1)
                            objILP.ScrXmlCaption = XMLCaption
                            strErrs = objILP.FnInsertInstLdgrEntry(strUnqID, strHeader, "", strFASRecs, strFASDet, "MT", strLang, StrErrMsg, AllowOverride, "", Nothing)
                        End If
                        If strErrs(0) = "-1" Then
                            strMsgs = ""
                            ' A non-"0" third element from the ledger post is inserted into P042,
                            ' which is appended after the main message.
                            If strErrs(2) <> "0" Then
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(strErrs(2).ToString, objTTDepr.FNReadResource("P042", strLang, "MSG"))
                            End If
                            ' After a successful approval the unauthorized entry is removed. P003
                            ' reports success and E002 reports failure, and the result of this
                            ' call decides the commit.
                            strErrs = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If strErrs(0) = "-1" Then
                                StrErrCode = "P003"
                            Else
                                StrErrCode = "E002"
                            End If
                        Else
                            StrErrMsg = strErrs(1)
                        End If
                    ElseIf strErrs(0) = "2" Then
                        StrErrCode = "P014"
                        strErrs(0) = "-1"
                    ElseIf strErrs(0) = "3" Then
                        StrErrCode = "P007"
                    ElseIf strErrs(0) = "4" Then
                        StrErrCode = "V040"
                    ElseIf strErrs(0) = "5" Then
                        StrErrCode = "P008"
                    End If
                End With
                ' The chosen code is appended once, with P042 after it when it was set.
                If StrErrCode <> "" Then
                    '-->for audit purpose
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrErrCode, "PROCESS", _
                      objTTDepr.FNReadResource(StrErrCode, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' After NC, GC or MC succeeds, the screen XML is stored in the unauthorized table when
            ' the menu needs approval ("-1"), and always for MC.
            If strErrs(0) = "-1" And (strOPRTN = "NC" Or strOPRTN = "GC" Or strOPRTN = "MC") Then
                'Add Confirm Data in UnAuthorized Table.
                strErrs = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strErrs(0) = "-1" Or strOPRTN = "MC" Then
                    strErrs = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDtTime, strUsrID)
                    If strErrs(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", _
                            objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    ' No approval needed: the FnChkApprv result is replaced by "-1" so the
                    ' auto-approved save still commits.
                    strErrs(0) = "-1"
                End If
            End If
            ' Single commit point for every branch. Element 1 is the reply XML from dsOM,
            ' including the updated grid and messages.
            If strErrs(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strUnAutErrs(0) = "-1"
                strUnAutErrs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strUnAutErrs(0) = "0"
                strUnAutErrs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strUnAutErrs
        Catch ex As Exception
            ' Rolls back only when a transaction was started; an exception thrown while building
            ' XML, before any begin, is simply rethrown.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
#End Region

#Region "Function Build header Data XML to insert to FAS"
    ''' <summary>
    ''' Function to Build Dataset to save Instrument info
    ''' </summary>
    ''' <param name="dsTranMst">Passing Transaction Level Parameter</param>
    ''' <param name="dsTranDet">Passing Transaction Income Level Parameter for processing</param>
    ''' <returns>Transaction Level XML string</returns>
    ''' <remarks>Function to Build Dataset to save Instrument info</remarks>
    ''' <history>
    ''' </history>
    Private Function FnBuildMiscTxnHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dtrow As DataRow
        Dim dsIGrp, dsTxnCheck As DataSet
        Try
            dsTxnCheck = New DataSet
            dsIGrp = New DataSet
            ' Adds the only row of the freshly initialized MiscTxnHdr table, which is addressed
            ' below as Rows(0).
            dtrow = dsMiscHdr.Tables("MiscTxnHdr").NewRow
            dsMiscHdr.Tables("MiscTxnHdr").Rows.Add(dtrow)
            ' NC and GC take a new IGRP number for the operator branch; the sequence is advanced.
            ' MC, A and R keep the record's existing FASTxnID as the group number.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTxnId = ""
                strIGrp = FnSetAutoNum("IGRP", strBrId)
            ElseIf (strOPRTN = "MC") Or (strOPRTN = "A") Or (strOPRTN = "R") Then
                dsIGrp = objDAL.FnFetchKeyDet(strUnqID, dsTranMst.Tables(0).Rows(0).Item("FASTxnID"))
                strTxnId = ""
                strIGrp = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End If

            ' Both InsGrpID and FASTxnID get strIGrp; TxnID and JVNo stay empty at the header
            ' level.
            With dsMiscHdr.Tables(0).Rows(0)
                .Item("OprBrID") = strBrId
                .Item("IBTNo") = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                .Item("JVNo") = ""
                .Item("FASTxnID") = strIGrp
                .Item("TxnID") = ""
                ' Each tag copies only the status columns it owns. Columns not set for a tag stay
                ' DBNull in the serialized row; for example R sends only Reject "Y" with the key
                ' fields.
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
            ' The table is renamed before serializing so that the attribute-format XML carries the
            ' MiscTxnHdr element name the DAL reads.
            dsMiscHdr.DataSetName = "NewDataSet"
            dsMiscHdr.Tables(0).TableName = "MiscTxnHdr"
            Dim strHdr As String
            strHdr = objTTDepr.FnXMLInAttrFrmt(dsMiscHdr)
            Return strHdr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Build Details Data XML to insert to FAS"
    ''' <summary>
    ''' Function to Build Dataset to save Instrument info
    ''' </summary>
    ''' <param name="dsTranMst">Passing Transaction Level Parameter</param>
    ''' <param name="dsTranDet">Passing Transaction Income Level Parameter for processing</param>
    ''' <returns>Transaction Level XML string</returns>
    ''' <remarks>Function to Build Dataset to save Instrument info</remarks>
    ''' <history>
    ''' </history>
    Private Function FnBuildMiscTxnDetDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dtrow As DataRow
        Dim dsTxnCheck, dsDelFASCheck As DataSet
        Dim dsTxnCheckc As DataSet
        Dim intTxnSLno, intLopCnt As Integer
        Dim strPrdId, strTxnType, strGLHeadId, strOprID, strOprtnType As String

        Try
            dsTxnCheck = New DataSet
            dsTxnCheckc = New DataSet
            dsDelFASCheck = New DataSet
            intTxnSLno = 0
            ' First pass: finds the highest serial number already used in the grid, skipping blank
            ' ones. For example, rows numbered 1, blank and 3 give 3.
            For intLopCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                If Trim(dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo")) <> "" Then
                    If CInt(dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo")) > intTxnSLno Then
                        intTxnSLno = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo")
                    End If
                End If
            Next
            intLopCnt = 0
            ' Deleted rows count as well, so their numbers are not reused. A deleted row numbered
            ' 4 raises the example maximum from 3 to 4.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows")) <> "" Then
                dsDelFASCheck = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_DelRows"))
                For intLopCnt = 0 To dsDelFASCheck.Tables(0).Rows.Count - 1
                    If CInt(dsDelFASCheck.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo")) > intTxnSLno Then
                        intTxnSLno = dsDelFASCheck.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo")
                    End If
                Next
            End If
            ' Handed to FnBuildHdrDS through intFinVal before new rows are numbered below.
            intFinVal = intTxnSLno
            For intLopCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dtrow = dsMiscDet.Tables("MiscTxnDet").NewRow
                dsMiscDet.Tables("MiscTxnDet").Rows.Add(dtrow)
                strPrdId = dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(intLopCnt).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intLopCnt).Item("OptnTypeID")
                ' For the first grid row a non-blank BOID is used directly as the operation id.
                ' The credit lookup still runs, because its second table supplies PrdType.
                If intLopCnt = 0 Then
                    If Trim(dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")) <> "" Then
                        strOprID = dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")
                        dsTxnCheckc = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                    Else
                        ' Any TxnType other than "Credit" is treated as a debit, both for the
                        ' lookup and for the amount and type columns below.
                        If dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType") = "Credit" Then
                            dsTxnCheckc = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                            strOprID = dsTxnCheckc.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            dsTxnCheckc = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                            strOprID = dsTxnCheckc.Tables(0).Rows(0).Item("OprtnId")
                        End If
                    End If
                Else
                    If dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType") = "Credit" Then
                        dsTxnCheckc = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", strPrdId)
                        strOprID = dsTxnCheckc.Tables(0).Rows(0).Item("OprtnId")
                    Else
                        dsTxnCheckc = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", strPrdId)
                        strOprID = dsTxnCheckc.Tables(0).Rows(0).Item("OprtnId")
                    End If
                End If
                ' PrdType from the lookup selects the ledger and the sequence prefix for new
                ' TxnIDs.
                strOprtnType = dsTxnCheckc.Tables(1).Rows(0).Item("PrdType")
                ' Fetches option type and option id for the product, GL head, direction, operation
                ' and option type; its first row fills OptnType and OptnID.
                dsTxnCheck = objDAL.FnFetchBusnsOprtnDet(strUnqID, _
                    strPrdId, strGLHeadId, IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsMiscDet.Tables(0).Rows(intLopCnt)
                    ' A blank serial number gets the next free value, which is written both to the
                    ' output and back into the grid row. Continuing the example, two new rows get
                    ' 5 and 6.
                    If Trim(dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo")) = "" Then
                        .Item("TxnInsGrpSlNo") = intTxnSLno + 1
                        dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo") = intTxnSLno + 1
                        intTxnSLno = intTxnSLno + 1
                    Else
                        .Item("TxnInsGrpSlNo") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo")
                    End If
                    ' A blank TxnIDHdr gets a new number from the sequence named by PrdType
                    ' followed by "TXN". It is written back into the grid so later saves keep the
                    ' same TxnID.
                    If Trim(dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnIDHdr")) = "" Then
                        dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnIDHdr") = FnSetAutoNum(strOprtnType & "TXN", strBrId)
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnIDHdr")
                    Else
                        .Item("TxnID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnIDHdr")
                    End If
                    .Item("BrId") = dsTranDet.Tables(0).Rows(intLopCnt).Item("BrID")
                    .Item("PrdId") = dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID")
                    .Item("AcctId") = dsTranDet.Tables(0).Rows(intLopCnt).Item("AcctID")
                    .Item("GlHeadId") = dsTranDet.Tables(0).Rows(intLopCnt).Item("GlHeadID")
                    If dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                    Else
                        .Item("OprType") = "MISCTRANDR"
                    End If
                    .Item("OprID") = strOprID
                    .Item("OptnType") = dsTxnCheck.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("OptnTypeID")
                    .Item("OptnID") = dsTxnCheck.Tables(0).Rows(0).Item("OptnId")
                    ' TxnAmt takes DrAmt for a "Debit" row and CrAmt for any other row; the source
                    ' row keeps both columns.
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType") = "Debit", "D", "C")
                    .Item("TxnAmt") = IIf(dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType") = "Debit", _
                        dsTranDet.Tables(0).Rows(intLopCnt).Item("DrAmt"), _
                        dsTranDet.Tables(0).Rows(intLopCnt).Item("CrAmt"))
                    .Item("TxnCyID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnCyID")
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intLopCnt).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("ProcessingDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intLopCnt).Item("Narration")
                    .Item("Realised") = ""
                    .Item("RealisedDt") = ""
                    ' NC marks every row "NI" (new). Other tags pass on the row status from the
                    ' grid, which FnBuildHdrDS also uses to choose insert or update.
                    If strOPRTN = "NC" Then
                        .Item("GrdRecStatus") = "NI"
                    Else
                        .Item("GrdRecStatus") = dsTranDet.Tables(0).Rows(intLopCnt).Item("GrdRecStatus")
                    End If
                End With
            Next

            ' Renamed before serializing so the XML element is MiscTxndet.
            dsMiscDet.DataSetName = "NewDataSet"
            dsMiscDet.Tables(0).TableName = "MiscTxndet"
            Dim strtxnDet As String
            strtxnDet = objTTDepr.FnXMLInAttrFrmt(dsMiscDet)
            Return strtxnDet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Build Data XML for the new transaction"
    ''' <summary>
    ''' Function to Build Dataset for the new transaction
    ''' </summary>
    ''' <param name="dsTranMst">Passing Transaction Level Parameter</param>
    ''' <param name="dsTranDet">Passing Transaction Income Level Parameter for processing</param>
    ''' <returns>Transaction Level XML string</returns>
    ''' <remarks>Function to Build Dataset to save Instrument info</remarks>
    ''' <history>
    ''' </history>
    Private Function FnBuildHdrDS(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dtrow, dtrowd As DataRow
        Dim dsTxnCheckC, dsTxnCheckD, dsTxnCheckOprnC, dsTxnCheckOprnD, dsTxnCheckSht As DataSet
        Dim intTxnSLno, intLopCnt, intcnt As Integer
        Dim strPrdId, strTxnType, strGLHeadId, strOprID, strOprtnType As String
        Dim strLdgrXML As String

        Try
            intcnt = 0
            dsTxnCheckSht = New DataSet
            dsTxnCheckD = New DataSet
            dsTxnCheckC = New DataSet
            dsTxnCheckOprnD = New DataSet
            dsTxnCheckOprnC = New DataSet

            ' Continues from the maximum serial number the detail builder found, so
            ' FnBuildMiscTxnDetDS must run first in the same request.
            intTxnSLno = intFinVal 'present max Txn Sl. No in Ledger & unauthled
            ' Adds a BRDID column to the freshly initialized detail set. Called a second time
            ' without FnInitOwnDetlDS, Add would throw because the column already exists.
            dsOwnDet.Tables("DetailLdgr").Columns.Add("BRDID", System.Type.GetType("System.String"))

            ' Each grid row produces one Ledger element holding one header and one detail row. For
            ' two grid rows the result is two Ledger elements placed one after the other.
            For intLopCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dtrow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dtrow)
                ' Looks up the credit and debit operation ids for the row's product and the
                ' default operation ids for both directions. The default ids later become the
                ' contra operation.
                dsTxnCheckC = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID"))
                dsTxnCheckD = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID"))
                dsTxnCheckOprnC = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsTxnCheckOprnD = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                ' The ledger type comes from the credit lookup for every row, whatever the row's
                ' direction.
                strOprtnType = dsTxnCheckC.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intcnt)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' TxnID is taken from the detail builder's row with the same index, so both
                    ' sets must hold the grid rows in the same order.
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intLopCnt).Item("TxnID")
                    .Item("FASTxnID") = strIGrp
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    ' A non-blank BOID on the row overrides the looked-up operation id; the same
                    ' override was applied in FnBuildMiscTxnDetDS.
                    If dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsTxnCheckC.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsTxnCheckD.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")

                    ' Status and audit columns depend on the tag. NC and GC insert with creation
                    ' and approval stamps. MC inserts rows whose grid status is "MI" or "NI" and
                    ' updates the rest, stamped with the modifier. A stamps the approver.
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
                        If dsTranDet.Tables(0).Rows(intLopCnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intLopCnt).Item("GrdRecStatus") = "NI" Then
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

                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnCyID")
                    ' HdrUnqID is the 1-based position of the grid row and pairs this header row
                    ' with the detail row built below.
                    .Item("HdrUnqID") = intLopCnt + 1
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("FrmIDH") = "N"
                    .Item("Ldgr") = strOprtnType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                ' Only the inner content of the serialized header set is kept (GetTagValue on
                ' NewDataSet), so header and detail rows can share one NewDataSet element inside
                ' Ledger.
                strLdgrXML = strLdgrXML + "<Ledger><NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")

                dtrowd = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dtrowd)
                strPrdId = dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(intLopCnt).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intLopCnt).Item("OptnTypeID")
                ' The detail lookup uses the operation id just placed on the header row, which
                ' already includes any BOID override.
                strOprID = dsOwnHdr.Tables(0).Rows(intcnt).Item("OprID")
                dsTxnCheckSht = objDAL.FnFetchBusnsOprtnDet(strUnqID, _
                    strPrdId, strGLHeadId, _
                    IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)

                With dsOwnDet.Tables(0).Rows(intcnt)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTxnCheckSht.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("OptnTypeID")
                    .Item("OptnName") = dsTxnCheckSht.Tables(0).Rows(0).Item("OptnName")
                    ' OptnID here is the grid's GL head, while OptnType, OptnName and the
                    ' settlement columns come from the lookup's two tables.
                    .Item("OptnID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("GLHeadID")
                    .Item("SetlmntID") = dsTxnCheckSht.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsTxnCheckSht.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType") = "Debit", _
                        dsTranDet.Tables(0).Rows(intLopCnt).Item("DrAmt"), _
                        dsTranDet.Tables(0).Rows(intLopCnt).Item("CrAmt"))
                    .Item("TxnID") = dsMiscDet.Tables(0).Rows(intLopCnt).Item("TxnID")
                    .Item("FASTxnID") = strIGrp

                    ' The row status follows the same rule as the header row, so each
                    ' header/detail pair carries one status.
                    If strOPRTN = "NC" Or strOPRTN = "GC" Then
                        .Item("GrdRecStatus") = "I"
                    ElseIf strOPRTN = "MC" Then
                        If dsTranDet.Tables(0).Rows(intLopCnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intLopCnt).Item("GrdRecStatus") = "NI" Then
                            .Item("GrdRecStatus") = "I"
                        Else
                            .Item("GrdRecStatus") = "U"
                        End If
                    End If
                    .Item("TokenNo") = 0
                    ' BRS ledger rows that are new on the grid ("MI" or "NI") get a BRDID from the
                    ' sequence named "BRS".
                    If strOprtnType = "BRS" AndAlso (dsTranDet.Tables(0).Rows(intLopCnt).Item("GrdRecStatus") = "MI" Or dsTranDet.Tables(0).Rows(intLopCnt).Item("GrdRecStatus") = "NI") Then
                        .Item("BRDID") = FnSetAutoNum(strOprtnType, strBrId)
                    End If
                    'Brc validation to confirm default branch code
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        ' Contra operation: when the first grid row has a BOID, every later row
                        ' uses that BOID. The first row itself, and every row when there is no
                        ' BOID, gets the default id of the opposite direction; a credit gets the
                        ' debit default.
                        If intLopCnt <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsTxnCheckOprnD.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsTxnCheckOprnC.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsTxnCheckOprnD.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsTxnCheckOprnC.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("ValueDt") = dsTranDet.Tables(0).Rows(intLopCnt).Item("ValueDt")
                    .Item("AvailDt") = ""
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intLopCnt).Item("Narration")
                    .Item("HdrUnqID") = intLopCnt + 1
                    ' Only a TxnInsGrpSlNo of exactly one space gets a new number here. The detail
                    ' builder has already filled blank values, so rows normally keep the number it
                    ' assigned.
                    If dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo") = " " Then
                        .Item("InsGrpSlNo") = intTxnSLno + 1
                        intTxnSLno = intTxnSLno + 1
                    Else
                        .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo")
                    End If

                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strOprtnType
                    .Item("TxnType") = IIf(strTxnType = "Debit", "D", "C")
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                ' Closes the Ledger element opened for the header part, giving Ledger containing
                ' NewDataSet with one header and one detail row.
                strLdgrXML = strLdgrXML + "</NewDataSet></Ledger>"
                ' Remove rows ater iteration
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                ' Removing both rows after each pass keeps the tables at one row, so Rows(intcnt)
                ' with intcnt 0 always points at the current row.
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Build Data XML Delete Transaction to insert to FAS"
    ''' <summary>
    ''' Builds "WH" ledger entries for grid rows deleted during a modify, in the same
    ''' one-row-per-pass format as FnBuildHdrDS. It reuses dsOwnHdr and dsOwnDet, including BRDID,
    ''' so it has to run after FnBuildHdrDS with no reinitialization in between.
    ''' </summary>
    Private Function FnBuildDelXMl(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dtrow, dtrowd As DataRow
        Dim dsTxnCheck As DataSet
        Dim dsTxnCheckC, dsTxnCheckD, dsTxnCheckOprnC, dsTxnCheckOprnD, dsTxnCheckSht As DataSet
        Dim intLopCnt, intcnt As Integer
        Dim strPrdId, strTxnType, strGLHeadId, strOprID, strOprtnType As String
        Dim strLdgrXML As String

        Try
            dsTxnCheck = New DataSet
            intcnt = 0
            dsTxnCheckSht = New DataSet
            dsTxnCheckD = New DataSet
            dsTxnCheckC = New DataSet
            dsTxnCheckOprnD = New DataSet
            dsTxnCheckOprnC = New DataSet

            For intLopCnt = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dtrow = dsOwnHdr.Tables("HeaderLdgr").NewRow
                dsOwnHdr.Tables("HeaderLdgr").Rows.Add(dtrow)
                dsTxnCheckC = objDAL.FnFetchOprId(strUnqID, "MISCTRANCR", dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID"))
                dsTxnCheckD = objDAL.FnFetchOprId(strUnqID, "MISCTRANDR", dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID"))
                dsTxnCheckOprnC = objDAL.FnFetchOprnId(strUnqID, "MISCTRANCR")
                dsTxnCheckOprnD = objDAL.FnFetchOprnId(strUnqID, "MISCTRANDR")
                strOprtnType = dsTxnCheckC.Tables(1).Rows(0).Item("PrdType")
                With dsOwnHdr.Tables(0).Rows(intcnt)
                    .Item("BrID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("BrID")
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("AcctID")
                    .Item("OprBrID") = strBrId
                    ' Deleted rows keep the TxnID they were saved with, so the posting object can
                    ' find their existing entries.
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    ' FASTxnID comes from the header copy, while InsGrpID comes from strIGrp as
                    ' set by FnBuildMiscTxnHdrDS. For MC both hold the same record number.
                    .Item("InsGrpID") = strIGrp
                    .Item("JVNo") = ""

                    If dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType") = "Credit" Then
                        .Item("OprType") = "MISCTRANCR"
                        If Trim(dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsTxnCheckC.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")
                        End If
                    Else
                        .Item("OprType") = "MISCTRANDR"
                        If Trim(dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")) = "" Then
                            .Item("OprID") = dsTxnCheckD.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("OprID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("BOID")
                        End If
                    End If
                    .Item("BusnsDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                    ' "WH" marks both rows of the pair for withdrawal; no creation or approval
                    ' stamps are set.
                    .Item("GrdRecStatus") = "WH"
                    .Item("CyFK") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnCyID")
                    .Item("HdrUnqID") = ""
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strOprtnType
                    .Item("TxnSrc") = "M"
                    .Item("RVersion") = ""
                    .Item("SunRevBrId") = ""
                    .Item("SunRevBusnsDt") = ""
                    .Item("SunRevTxnId") = "0"
                    .Item("SunReversed") = "N"
                End With
                dsOwnHdr.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML + "<Ledger><NewDataSet>" + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnHdr), "NewDataSet")
                dtrowd = dsOwnDet.Tables("DetailLdgr").NewRow
                dsOwnDet.Tables("DetailLdgr").Rows.Add(dtrowd)
                strPrdId = dsTranDet.Tables(0).Rows(intLopCnt).Item("PrdID")
                strGLHeadId = dsTranDet.Tables(0).Rows(intLopCnt).Item("GLHeadID")
                strTxnType = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType")
                strOptnTypeID = dsTranDet.Tables(0).Rows(intLopCnt).Item("OptnTypeID")
                strOprID = dsOwnHdr.Tables(0).Rows(intcnt).Item("OprID")
                dsTxnCheckSht = objDAL.FnFetchBusnsOprtnDet(strUnqID, _
                    strPrdId, strGLHeadId, _
                    IIf(strTxnType = "Debit", "D", "C"), strOprID, strOptnTypeID)
                With dsOwnDet.Tables(0).Rows(intcnt)
                    .Item("TxnIDSubSlNo") = 1
                    .Item("OptnType") = dsTxnCheckSht.Tables(0).Rows(0).Item("OptnType")
                    .Item("OptnTypeID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("OptnTypeID")
                    .Item("OptnName") = dsTxnCheckSht.Tables(0).Rows(0).Item("OptnName")
                    ' Unlike FnBuildHdrDS, OptnID here comes from the lookup and not from the GL
                    ' head.
                    .Item("OptnID") = dsTxnCheckSht.Tables(0).Rows(0).Item("OptnId")
                    .Item("SetlmntID") = dsTxnCheckSht.Tables(1).Rows(0).Item("SetlmntId")
                    .Item("SetlmntOptnName") = dsTxnCheckSht.Tables(1).Rows(0).Item("SetlmntName")
                    .Item("Amount") = IIf(dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnType") = "Debit", dsTranDet.Tables(0).Rows(intLopCnt).Item("DrAmt"), dsTranDet.Tables(0).Rows(intLopCnt).Item("CrAmt"))
                    .Item("TxnID") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnIDHdr")
                    .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
                    .Item("GrdRecStatus") = "WH"
                    .Item("TokenNo") = 0
                    'Brc validation to confirm default branch code
                    If Trim(dsTranDet.Tables(0).Rows(0).Item("BOID")) <> "" Then
                        ' Same contra rule as FnBuildHdrDS, but row 0 here is the first deleted
                        ' row, not the first grid row.
                        If intLopCnt <> 0 Then
                            .Item("ContraOprtnID") = dsTranDet.Tables(0).Rows(0).Item("BOID")
                        Else
                            If strTxnType = "Credit" Then
                                .Item("ContraOprtnID") = dsTxnCheckOprnD.Tables(0).Rows(0).Item("OprtnId")
                            Else
                                .Item("ContraOprtnID") = dsTxnCheckOprnC.Tables(0).Rows(0).Item("OprtnId")
                            End If
                        End If
                    Else
                        If strTxnType = "Credit" Then
                            .Item("ContraOprtnID") = dsTxnCheckOprnD.Tables(0).Rows(0).Item("OprtnId")
                        Else
                            .Item("ContraOprtnID") = dsTxnCheckOprnC.Tables(0).Rows(0).Item("OprtnId")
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
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intLopCnt).Item("Narration")
                    .Item("HdrUnqID") = ""
                    ' Deleted rows always keep their saved serial number; none is issued.
                    .Item("InsGrpSlNo") = dsTranDet.Tables(0).Rows(intLopCnt).Item("TxnInsGrpSlNo")
                    .Item("MnLdgrInsGrpID") = ""
                    .Item("MnLdgrInsGrpSlNo") = ""
                    .Item("Ldgr") = strOprtnType
                End With

                dsOwnDet.DataSetName = "NewDataSet"
                strLdgrXML = strLdgrXML + clsXMLMessage.GetTagValue(objTTDepr.FnXMLInAttrFrmt(dsOwnDet), "NewDataSet")
                strLdgrXML = strLdgrXML + "</NewDataSet></Ledger>"

                ' Remove rows ater iteration
                dsOwnDet.Tables(0).Rows.Remove(dsOwnDet.Tables(0).Rows(0))
                dsOwnHdr.Tables(0).Rows.Remove(dsOwnHdr.Tables(0).Rows(0))
            Next
            Return strLdgrXML
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function To filter dataset as per transaction type"
    ''' <summary>
    ''' Returns a new DataSet with the same schema as dsTranDet that holds only the rows whose
    ''' TxnType equals strFilterTyp, for example only "Debit" rows.
    ''' </summary>
    Private Function FnFilteredDS(ByVal dsTranDet As DataSet, ByVal strFilterTyp As String) As DataSet
        Dim dsTranDet2 As New DataSet
        Dim dsfilter As New DataSet
        Dim dtTranDet As New DataTable
        Dim drTranDet As Object()
        Dim intLntCntr As Integer
        Dim dtrow As DataRow
        Dim rowArr As Object()

        dtrow = dtTranDet.NewRow()
        dsfilter = dsTranDet.Copy
        Dim dsstr As String
        'To copy the schema
        dsstr = dsfilter.GetXmlSchema().ToString
        Dim objStream As Object
        objStream = New System.IO.StringReader(dsstr)
        dsTranDet2.ReadXmlSchema(objStream)
        If Not dsfilter.Tables(0).DefaultView.Count = 0 Then
            dtTranDet = dsfilter.Tables(0).Copy()
        End If
        ' The filter value is placed inside single quotes in the Select expression and compared
        ' exactly, so "debit" would not match "Debit".
        drTranDet = dsfilter.Tables(0).Select("TxnType = '" & strFilterTyp & "'")

        For intLntCntr = 0 To drTranDet.Length - 1
            rowArr = drTranDet(intLntCntr).ItemArray()
            ' LoadDataRow with False leaves the copied rows in the Added state instead of
            ' accepting them.
            dsTranDet2.Tables(0).LoadDataRow(rowArr, False)
        Next
        Return dsTranDet2
    End Function
#End Region

#Region "Function to Initialise Dataset"
    ''' <summary>
    ''' Gives the header, detail and both ledger working sets fresh empty schemas, so no rows or
    ''' extra columns carry over from an earlier save on this instance.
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
#End Region

#Region "Function to Initialise OwnHdrDS"
    ''' <summary>
    ''' Schema of the ledger header rows sent to the posting object. Every column is a string, and
    ''' FnBuildHdrDS and FnBuildDelXMl fill them by name.
    ''' </summary>
    Private Function FnInitOwnHdrDS()
        Try
            dsOwnHdr = New DataSet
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
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Initialise OwnDetDS"
    Private Function FnInitOwnDetlDS()
        Try
            dsOwnDet = New DataSet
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
                ' TokenNo is the only integer column; the builders set it to 0. Every other detail
                ' value, amounts included, is a string.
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
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Initialise Misc Txn Header Ds"
    ''' <summary>
    ''' Schema for the MiscTxnHdr element passed to the DAL. FnBuildMiscTxnHdrDS fills a single row,
    ''' and columns it does not set are serialized as empty.
    ''' </summary>
    Private Function FnInitMiscHdrDS()
        Try
            dsMiscHdr = New DataSet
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
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Initialise Misc Txn Det Ds"
    ''' <summary>
    ''' Schema of the MiscTxnDet rows, one per grid row, with string amounts and ids.
    ''' </summary>
    Private Function FnInitMiscDetDS()
        Try
            dsMiscDet = New DataSet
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
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Initialise Fas Det Ds"
    ''' <summary>
    ''' Empty FASDet set. FnBuildFASDet assumes it holds no rows, because it writes to Rows(0).
    ''' </summary>
    Private Function FnInitFASDS()
        Try
            dsFasDet = New DataSet
            dsFasDet.Tables.Add("Table")
            dsFasDet.Tables(0).TableName = "FASDet"
            With dsFasDet.Tables(0).Columns
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Build Det Ds for Fas "
    Private Function FnBuildFASDet(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dtrow As DataRow
        Dim strFASHdr As String
        Try
            ' Exactly one FASDet row is created per save.
            dtrow = dsFasDet.Tables("FASDet").NewRow
            dsFasDet.Tables("FASDet").Rows.Add(dtrow)
            With dsFasDet.Tables(0).Rows(0)
                .Item("BrID") = strBrId
                .Item("BusnDt") = dsTranMst.Tables(0).Rows(0).Item("BusnDt")
                .Item("CrtdBy") = strUsrID
                ' CrtdDt is the login date, not the date-time stamp used for the other audit
                ' columns.
                .Item("CrtdDt") = strLogDt
                ' FASTxnID is copied from the header as received. This builder runs before
                ' FnBuildMiscTxnHdrDS, so for NC and GC it is not the new strIGrp.
                .Item("FASTxnID") = dsTranMst.Tables(0).Rows(0).Item("FASTxnID")
            End With
            strFASHdr = objTTDepr.FnXMLInAttrFrmt(dsFasDet)
            Return strFASHdr

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Fetch Details or Delete or Modify "
    ''' <summary>
    ''' Function to Call appropriate DAL method to fech data based on the input XMLStr
    ''' </summary>
    ''' <param name="XMLStr">Passes the input xmlstr which is to be used to fetch data from DB</param>
    ''' <returns>string</returns>
    ''' <remarks>Call appropriate DAL method to fech data based on the input XMLStr -  if the Operation is Modify or Delete</remarks>
    ''' <history>
    ''' </history>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strErr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' V and M pass key-field validation before the record is read. G, U and H go straight
            ' to the draft, unauthorized or history lookup. Any other tag returns unset elements,
            ' which FnFetchFrmDB treats as failure.
            Select Case strOPRTN
                Case "V", "M"
                    strErr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strErr(0) = "-1" Then
                        strErr = FnFetchDetls(XMLStr)
                    End If
                ' These three tags load stored screen XML rather than the transaction tables.
                Case "G", "U", "H" 'For Draft and Unauthorized Mod CF
                    strErr = FnFetchHDU(XMLStr)
            End Select
            Return strErr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function FnPrint to Print Misc Transaction Receipt"
    ''' <summary>
    ''' Function to initiate Printing of Misc Transaction Receipt Print
    ''' </summary>
    ''' <param name="strXML">Passing Xml string to initiate the printing process</param>
    ''' <returns>Array of string</returns>
    ''' <remarks>Builds the report parameters and gets the report URL</remarks>
    ''' <history></history>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strErrs(2), strRecNo As String
        Dim StrRptErrs(3), strerr(2) As String
        Dim strUrl As String
        Dim DsTxnDet, DsTxnMst As DataSet
        Dim RepXml As String
        Dim DsRepParams As DataSet
        Dim strparaminrpt() As String
        Dim strparamname() As String
        Dim strparamtblname() As String
        Dim strRptBrId As String

        strUrl = ""
        DsRepParams = New DataSet
        DsTxnDet = New DataSet
        DsTxnMst = New DataSet
        Dim StrTblName(2) As String

        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' The language is replaced here and stays on the instance for later calls.
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strRptBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' strUnqID is not rebuilt here; it is the key FnSetToDB built before dispatching, so
            ' the print runs on that same key.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Dim RptName As String = "VchrLst"

            RepXml = objTTDepr.FnDSToXML(dsOM)

            Dim dsVchrParams As New DataSet
            ' The second column of TBLCONTROL holds XML with the voucher parameters. Its first
            ' table is renamed TBLCONTROL and given the voucher columns below.
            dsVchrParams = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item(1))
            dsVchrParams.Tables(0).TableName = "TBLCONTROL"
            dsVchrParams.Tables(0).Columns.Add("VchrDt")
            dsVchrParams.Tables(0).Columns.Add("VchrType")
            dsVchrParams.Tables(0).Columns.Add("FromDate")
            dsVchrParams.Tables(0).Columns.Add("OptionType")
            dsVchrParams.Tables(0).Columns.Add("ToDate")
            dsVchrParams.Tables(0).Columns.Add("FromNo")
            dsVchrParams.Tables(0).Columns.Add("ToNo")

            ' Both of the first two rows are filled with the same values: a JVP voucher list for
            ' this FASTxnID and business date, for all option types. The parsed table therefore
            ' needs at least two rows.
            dsVchrParams.Tables(0).Rows(0).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsVchrParams.Tables(0).Rows(0).Item("VchrType") = "JVP"
            dsVchrParams.Tables(0).Rows(0).Item("FromDate") = ""
            dsVchrParams.Tables(0).Rows(0).Item("OptionType") = "ALL"
            dsVchrParams.Tables(0).Rows(0).Item("ToDate") = ""
            dsVchrParams.Tables(0).Rows(0).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsVchrParams.Tables(0).Rows(0).Item("ToNo") = ""


            dsVchrParams.Tables(0).Rows(1).Item("VchrDt") = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            dsVchrParams.Tables(0).Rows(1).Item("VchrType") = "JVP"
            dsVchrParams.Tables(0).Rows(1).Item("FromDate") = ""
            dsVchrParams.Tables(0).Rows(1).Item("OptionType") = "ALL"
            dsVchrParams.Tables(0).Rows(1).Item("ToDate") = ""
            dsVchrParams.Tables(0).Rows(1).Item("FromNo") = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            dsVchrParams.Tables(0).Rows(1).Item("ToNo") = ""
            ' The Boolean is compared with the text "True". When no override is given,
            ' business-rule validation runs on the full screen XML; otherwise it is treated as
            ' passed.
            If AllowOverride <> ("True") Then
                strErrs = objbr.FnBrValidation(strMnuID, RepXml, strOPRTN, strUnqID, strLang)
            Else
                strErrs(0) = "-1"
            End If
            ' A "0" validation result returns that result as it stands; any other value goes on to
            ' build the report.
            If strErrs(0) = 0 Then
            Else
                strErrs(0) = "-1"
                ' Report parameters for "VchrLst" come back in order, each naming a section, a
                ' source table and field, and possibly a fixed value.
                strErrs = objReports.FnGetParamByOrder(strUnqID, RptName)
                If strErrs(0) = "-1" Then
                    DsRepParams = objTTDepr.FnXMLToDS(strErrs(1))
                    ' The three arrays are sized to one entry per report parameter; strparamname
                    ' ends up holding "Name=Value" pairs.
                    ReDim strparamname(DsRepParams.Tables(0).Rows.Count - 1)
                    ReDim strparaminrpt(DsRepParams.Tables(0).Rows.Count - 1)
                    ReDim strparamtblname(DsRepParams.Tables(0).Rows.Count - 1)
                    For i As Integer = 0 To DsRepParams.Tables(0).Rows.Count - 1
                        strparamname(i) = DsRepParams.Tables(0).Rows(i).Item("ParameterName")
                        strparamtblname(i) = DsRepParams.Tables(0).Rows(i).Item("ParamTblName")
                        strparaminrpt(i) = DsRepParams.Tables(0).Rows(i).Item("ParameterField")

                        RepXml = DsRepParams.Tables(0).Rows(i).Item("ParamSection")

                        ' D reads the field from the voucher parameter table (see FnGetFldValues),
                        ' H reads an entity value, X uses strRecNo, and V uses the fixed
                        ' ParamValue. For example, parameter "P1" with section V and value "ALL"
                        ' becomes "P1=ALL".
                        If RepXml = "D" Then
                            strparamname(i) = strparamname(i) & "=" & FnGetFldValues(dsVchrParams, strparamtblname(i), strparaminrpt(i))
                        ElseIf RepXml = "H" Then
                            strparamname(i) = strparamname(i) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strparaminrpt(i))
                        ElseIf RepXml = "X" Then
                            strparamname(i) = strparamname(i) & "=" & strRecNo
                        ElseIf RepXml = "V" Then
                            strparamname(i) = strparamname(i) + "=" + DsRepParams.Tables(0).Rows(i).Item("ParamValue")
                        End If
                    Next
                    ' The connection is closed before the report is generated, and the Finally
                    ' block closes it again.
                    objTxn.FuncCloseConnection(strUnqID)
                    strUrl = objViewReport.ViewReport(strUnqID, RptName, strUsrID, strparamname)
                    strErrs(0) = "-1"
                    dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strUrl
                    ' The receipt number shown to the user is the record's FASTxnID, and the
                    ' report URL is returned in TBLCONTROLDEF.URL.
                    strRecNo = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", _
                          "Receipt Number " & strRecNo, "")
                    strErrs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' Without report parameters the print fails with V002 and no URL.
                    strErrs(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                    strErrs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            Return strErrs

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region

#Region "Function FnGetFldValue to Get the corresponding field values from tables to pass in ds"
    ''' <summary>
    ''' Function to Get the corresponding field values from tables
    ''' </summary>
    '''<param name="Ds">Variable of the DatasetType </param>
    ''' <param name="TableName">Variable of the StringType</param>
    ''' <param name="FieldName">Variable of the StringType</param>
    ''' <returns>String</returns>
    ''' <remarks>Returns the field value of the first row of the named table</remarks>
    ''' <history></history>
    Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim FldValue As Object
            ' Tables are matched by exact name. When none matches, the loop ends and the function
            ' returns Nothing.
            For i As Integer = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    FldValue = Ds.Tables(i).Rows(0).Item(FieldName)
                    ' An empty or whitespace value becomes the text "Null", so a parameter comes
                    ' out as "Name=Null" rather than "Name=".
                    If Len(Trim(FldValue)) = 0 Then
                        FldValue = "Null"
                    End If
                    Return FldValue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Fetch Details"
    ''' <summary>
    ''' Function to fech data based on the input XMLStr when Operation is 'Modify' or 'Delete'
    ''' </summary>
    ''' <param name="XMLstr">Passes the input xmlstr which is to be used based on which Data is going to be fetched 
    ''' </param>
    ''' <returns>Array of string</returns>
    ''' <remarks>Function to fech data based on the input XMLStr when Operation is 'Modify' or 'Delete'</remarks>
    ''' <history>
    ''' </history>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim StrTxnDel As String
            Dim strErrs(2), strErr(2) As String
            Dim StrTxnId, strBusnsDt, strIBTNo As String
            Dim DsFetchDetls As DataSet = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            ' A blank IBTNo becomes "0" before it is used in the unauthorized key below.
            If Trim(dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")) = "" Then
                dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") = "0"
            End If
            strIBTNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo")
            StrTxnId = dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID")
            strBusnsDt = dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")

            ' Reads the saved transaction for the tag, menu, FASTxnID and business date. The
            ' outcome of this read decides the branches that follow.
            strErr = objDAL.FnMiscTran_Sel(strUnqID, strOPRTN, strMnuID, StrTxnId, StrTxnDel, strBusnsDt, "0")
            If strErr(0) = "-1" Then
                ' A view loads the saved detail rows into the grid XML. FASTxnID and BusnDt are
                ' dropped because the header already carries them.
                If strOPRTN = "V" Then
                    DsFetchDetls = objTTDepr.FnXMLToDS(strErr(1))
                    DsFetchDetls.Tables(0).TableName = "ITEMDET"

                    DsFetchDetls.Tables(0).Columns.Remove("FASTxnID")
                    DsFetchDetls.Tables(0).Columns.Remove("BusnDt")

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("TranDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DsFetchDetls)
                    ' Key for the record status lookup, for example "0|1001|" followed by the
                    ' business date.
                    strScrMVal = strIBTNo & "|" & StrTxnId & "|" & strBusnsDt
                    ' Updates the record status entity values for this record; the two flags
                    ' passed are "Y" and "N", where FnChkRtnDS passes "N" and "N".
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Else
                    ' A modify ("M") that finds the record here is refused with V038. Setting the
                    ' third element to "0" makes the mapping below keep this reply as it is.
                    strErr(0) = "0"

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATIONS", _
                             objTTDepr.FNReadResource("V038", strLang, "MSG"), "")

                    strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strErr(2) = "0"
                End If
            ElseIf strOPRTN = "M" And strErr(0) = "0" Then

                ' A modify whose read returned "0" looks for the record in the unauthorized table
                ' instead and, if it is found, loads that copy into dsOM.
                strScrMVal = strIBTNo & "|" & StrTxnId & "|" & strBusnsDt
                strErr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                If strErr(0) = "-1" Then
                    strErr = FnChkRtnDS(objTTDepr.FnXMLToDS(strErr(1)), XMLstr)
                End If
            End If

            ' Mapping of results: "-1" passes the reply through; "6" becomes P009; a third element
            ' of "0" passes the existing reply through as a failure; anything else fails with P019
            ' for a view or V017 otherwise.
            If strErr(0) = "-1" Then
                strErrs(0) = "-1"
                strErrs(1) = strErr(1)
            ElseIf strErr(0) = "6" Then
                strErrs(0) = "0"

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", _
                                objTTDepr.FNReadResource("P009", strLang, "MSG"), "")

                strErrs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ElseIf strErr(2) = "0" Then
                strErrs(0) = "0"
                strErrs(1) = strErr(1)
            Else
                strErrs(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", _
                                    objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", _
                                    objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                strErrs(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            Return strErrs
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Fetch HDU"
    ''' <summary>
    ''' Function to fech data based on the input XMLStr when Operation is  Draft,Unauthorized,History
    ''' </summary>
    ''' <param name="XMLstr">Passes the input xmlstr which is to be used based on which Data is going to be fetched 
    ''' </param>
    ''' <returns>Array of string</returns>
    ''' <remarks>Function to fech data based on the input XMLStr when Operation is  Draft,Unauthorized,History</remarks>
    ''' <history>
    ''' </history>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim dsHdr, dsDet, dsDef, dsFas As DataTable
        Dim dsdraft, dsHDU As DataSet
        Dim strErrs(2), strErr(2) As String
        Try
            dsdraft = New DataSet
            dsHDU = New DataSet
            dsHdr = New DataTable(strTNameHdr)
            dsDet = New DataTable("TBLCONTROL")
            dsDef = New DataTable("TBLCONTROLDEF")
            dsFas = New DataTable("FAS_tDayTrans")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Key of the stored copy requested by the screen. When it is blank, no lookup is made
            ' and the original XML is returned with "0".
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                ' G loads the draft and U loads the unauthorized copy, both through FnChkRtnDS. H
                ' performs no lookup, so it always ends in the not-found message.
                Select Case strOPRTN
                    Case "G"
                        strErr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If strErr(0) = "-1" Then
                            strErr = FnChkRtnDS(objTTDepr.FnXMLToDS(strErr(1)), XMLstr, strOPRTN)
                        End If
                    Case "U"
                        strErr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If strErr(0) = "-1" Then
                            strErr = FnChkRtnDS(objTTDepr.FnXMLToDS(strErr(1)), XMLstr, strOPRTN)
                        End If
                    Case "H"
                End Select
            Else
                strErr(0) = "0"
                strErr(1) = XMLstr
            End If
            '----- Not found in Draft or UnAuth
            If strErr(0) <> "-1" Then
                ' The not-found message depends on the tag: Err012 for draft, Err013 for history,
                ' Err011 for unauthorized.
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
                strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strErr

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Set Unauthorized Inst Details  "
    ''' <summary>
    ''' Function to set data based on the input XMLStr when Operation is for Modify
    ''' </summary>
    ''' <param name="Xmlstr">Passes the input xmlstr which is to be inserted in unauth table
    ''' </param>
    ''' <param name="UnqID">Passes the input UnqID 
    ''' </param>
    ''' <param name="Oprtn">Passes the Operation
    ''' </param>
    ''' <param name="OprBrID">Passes the input Operation Br ID
    ''' </param>
    ''' <param name="ModDt">Passes the input Modified Date
    ''' </param>
    ''' <param name="ModBy">Passes the input Modified By
    ''' </param>
    ''' <returns>string()</returns>
    ''' <remarks>Function to set data based on the input XMLStr when Operation is for Modify</remarks>
    ''' <history>
    ''' </history>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, _
        Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim strerr(2), ChkUnAuthStr(2) As String
        Try
            With objUnAuth
                ' Initializes the unauthorized-table component before any fetch, insert or update
                ' in this call.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    ' For a modify, an existing unauthorized entry under this menu and key is
                    ' updated in place. Only when none exists is a new one inserted.
                    ChkUnAuthStr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If ChkUnAuthStr(0) = "0" Then
                        ' With a parent menu set, the parent's entry is inserted from _ParentXML
                        ' if it is missing, and the screen's own entry is inserted only after that
                        ' succeeds. A failed parent insert returns "0" without inserting the
                        ' child.
                        If _ParentMnuId <> "" Then
                            ChkUnAuthStr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If ChkUnAuthStr(0) = "0" Then
                                ChkUnAuthStr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                                If ChkUnAuthStr(0) = "-1" Then
                                    ChkUnAuthStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                    ' Results are normalized: any insert outcome other than "-1"
                                    ' becomes "0", which makes FnSetMiscTran add E002 and roll
                                    ' back.
                                    If ChkUnAuthStr(0) <> "-1" Then
                                        ChkUnAuthStr(0) = "0"
                                    End If
                                Else : ChkUnAuthStr(0) = "0"
                                End If
                            Else
                                ChkUnAuthStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If ChkUnAuthStr(0) <> "-1" Then
                                    ChkUnAuthStr(0) = "0"
                                End If
                            End If
                        Else
                            ChkUnAuthStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If ChkUnAuthStr(0) <> "-1" Then
                                ChkUnAuthStr(0) = "0"
                            End If
                        End If
                    Else
                        ' The update receives the modifier and modification time, which
                        ' FnSetMiscTran passes in as strUsrID and strLogDtTime.
                        ChkUnAuthStr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Other tags (NC and GC) always insert, following the same parent-first rule
                    ' as the modify branch.
                    If _ParentMnuId <> "" Then
                        ChkUnAuthStr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If ChkUnAuthStr(0) = "0" Then
                            ChkUnAuthStr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, _ParentXML)
                            If ChkUnAuthStr(0) = "-1" Then
                                ChkUnAuthStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                                If ChkUnAuthStr(0) <> "-1" Then
                                    ChkUnAuthStr(0) = "0"
                                End If
                            Else
                                ChkUnAuthStr(0) = "0"
                            End If
                        Else
                            ChkUnAuthStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                            If ChkUnAuthStr(0) <> "-1" Then
                                ChkUnAuthStr(0) = "0"
                            End If
                        End If
                    Else
                        ChkUnAuthStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDtTime, Xmlstr)
                        If ChkUnAuthStr(0) <> "-1" Then
                            ChkUnAuthStr(0) = "0"
                        End If
                    End If
                End If
            End With
            Return ChkUnAuthStr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Set Draft"
    ''' <summary>
    ''' Function which calling DAL to setup Draft table
    ''' </summary>
    ''' <param name="Xmlstr">Passes the input xmlstr</param>
    ''' <returns>string()</returns>
    ''' <remarks>Function which calling DAL to setup Draft table</remarks>
    ''' <history>
    ''' </history>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim ErrDraft(2) As String
        Dim strXMLStr As String
        Dim strKeyID As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' The whole screen DataSet, grid XML included, is stored as the draft content.
            strXMLStr = objTTDepr.FnDSToXML(dsOM)
            ' Draft key built from IBTNo, the current FASTxnID and BusnDt, in the same format as
            ' the unauthorized key.
            strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables(strTNameHdr).Rows(0).Item("FASTxnID") & "|"
            strScrMVal = strScrMVal & dsOM.Tables(strTNameHdr).Rows(0).Item("BusnDt")
            strDispFld = ""

            ' Shadows the field strKeyID with a local variable, so the draft key read here does
            ' not change the value FnSetMiscTran uses.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DBTransSerializable)
            strTxnFlg = "Y"
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                ' A blank key means the screen did not come from a draft, so a new draft is
                ' inserted; otherwise the existing draft is overwritten.
                If strKeyID = "" Then
                    ErrDraft = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXMLStr, strUsrID, strLogDtTime)
                Else
                    ErrDraft = .FnUpdateDraft(strUnqID, strKeyID, strDispFld, strXMLStr, strUsrID, strLogDtTime)
                End If
            End With

            ' Commits and reports P005 on "-1"; otherwise rolls back and reports P026. Element 0
            ' is left as the draft call returned it.
            If ErrDraft(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", _
                            objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                ErrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", _
                      objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                ErrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return ErrDraft
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
#End Region

#Region "Function Check Return DataSet"
    ''' <summary>
    ''' Function which Check the Return DataSet in case the record is found in the draft
    ''' </summary>
    ''' <param name="DS">Passes the input DataSet</param>
    ''' <param name="XMLstr">Passes the input xmlstr</param>
    ''' <returns>string()</returns>
    ''' <remarks>Function which Check the Return DataSet in case the record is found in the draft and
    ''' fech date based on input DataSet</remarks>
    ''' <history>
    ''' </history>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim strerr(2) As String
        Dim DSet As DataSet
        Dim strXML, strPk As String
        Try
            DSet = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The current request's key is kept before dsOM is replaced, because the stored XML
            ' may carry a different or empty HDU_PK_ID.
            strPk = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' With no table or no row, strerr stays unset and the callers treat it as not found.
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' The first column of the first row holds a complete screen XML as saved
                    ' earlier, and it is parsed as a new DataSet.
                    strXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXML)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            ' The stored screen replaces dsOM completely. Only HDU_PK_ID is copied
                            ' back from the request, so a later save updates the same stored
                            ' entry.
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPk
                            strerr(0) = "-1"
                            ' M, U and H refresh the record status entity values. U first rebuilds
                            ' strScrMVal from the loaded record's IBTNo, FASTxnID and BusnDt,
                            ' because no earlier step set it on that path.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                If strOPRTN = "U" Then strScrMVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("IBTNo") & "|" & dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("FASTxnID") & "|" & dsOM.Tables("INT_tMiscTxnHdr").Rows(0).Item("BusnDt")
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strerr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' The stored XML parsed but held no rows; this returns "0" with the
                            ' current dsOM as reply.
                            strerr(0) = "0"
                            strerr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strerr(0) = "0"
                        strerr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strerr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Initialize Dataset to insert to FAS "
    ''' <summary>
    ''' One-table set named TransactionDetails that FnBuildFASRecs fills with one JV row per grid
    ''' row; every column is a string.
    ''' </summary>
    Private Function FnInitDSForFAS()
        Try
            DsFas = New DataSet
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
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Build DSset for FAS "
    ''' <summary>
    ''' Function to Build DataSet for Fas insertion
    ''' </summary>
    ''' <param name="dsTranMst">Variable of dataSet type</param>
    ''' <param name="dsTranDet">Variable of dataSet type</param>
    ''' <returns>XML string</returns>
    ''' <remarks>Function to Build Details DS for Fas</remarks>
    ''' <history>
    ''' </history>
    Private Function FnBuildFASRecs(ByVal dsTranMst As DataSet, ByVal dsTranDet As DataSet) As String
        Dim dtrow As DataRow
        Dim strFASRecs As String
        Try
            ' Rows are addressed by the loop index, so DsFas must start empty; FnInitDSForFAS is
            ' called immediately before this.
            For intCnt As Integer = 0 To dsTranDet.Tables(0).Rows.Count - 1
                dtrow = DsFas.Tables("TransactionDetails").NewRow
                DsFas.Tables("TransactionDetails").Rows.Add(dtrow)
                With DsFas.Tables(0).Rows(intCnt)
                    .Item("OprtngBrID") = strBrId
                    .Item("VchType") = "JV"
                    .Item("VchNo") = ""
                    .Item("PrdID") = dsTranDet.Tables(0).Rows(intCnt).Item("PrdID")
                    ' Each row copies both DrAmt and CrAmt, and TxnType is reduced to "D" for
                    ' "Debit" and "C" for any other value.
                    .Item("GLHeadID") = dsTranDet.Tables(0).Rows(intCnt).Item("GLHeadId")
                    .Item("AcctID") = dsTranDet.Tables(0).Rows(intCnt).Item("AcctID")
                    .Item("AcctBrID") = dsTranDet.Tables(0).Rows(intCnt).Item("BrID")
                    .Item("ValDt") = dsTranDet.Tables(0).Rows(intCnt).Item("ValueDt")
                    ' The availability date is the business date and the currency is the branch
                    ' currency from evBrCyId, not the row's TxnCyID.
                    .Item("AvalDt") = strBusnsDt
                    .Item("TxnType") = IIf(dsTranDet.Tables(0).Rows(intCnt).Item("TxnType") = "Debit", "D", "C")
                    .Item("DrAmt") = dsTranDet.Tables(0).Rows(intCnt).Item("DrAmt")
                    .Item("CrAmt") = dsTranDet.Tables(0).Rows(intCnt).Item("CrAmt")
                    .Item("CyID") = strCyId
                    .Item("Narration") = dsTranDet.Tables(0).Rows(intCnt).Item("Narration")
                    .Item("InitFrom") = "FAS"
                    .Item("IsRvrsl") = dsTranMst.Tables(0).Rows(0).Item("IsRvrsl")
                End With
            Next

            ' Returns the rows in attribute format for the ledger posting call.
            strFASRecs = objTTDepr.FnXMLInAttrFrmt(DsFas)
            Return strFASRecs
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Generate Code from Code Generator"
    ''' <summary>
    ''' Function which Generate Code from Code Generator
    ''' </summary>
    ''' <param name="strUniqueID">Variable type string</param>
    ''' <param name="strPurpose">Variable type string</param>
    ''' <param name="strBrID">Variable type string</param>
    ''' <returns>returns strSeq</returns>
    ''' <remarks>Function which Generate Code from Code Generator</remarks>
    ''' <history>
    ''' </history>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, _
                                                     ByVal strBrID As String)
        ' Same lookup as FuncGenCode, through objTTDepr: returns the next value without advancing
        ' the sequence, or Nothing when the result has no table or row.
        Try
            Dim DsSeq As DataSet = New DataSet
            Dim Ds As DataSet = New DataSet
            Dim strSeq As String
            Ds = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID), "")
            If Ds.Tables.Count > 0 Then
                If Ds.Tables(0).Rows.Count > 0 Then
                    strSeq = Ds.Tables(0).Rows(0).Item("Value")
                    Return strSeq
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Set ID from code generator "
    ''' <summary>
    ''' Function to Set ID from code generator 
    ''' </summary>
    ''' <param name="strUniqueID">Variable of String type</param>
    ''' <param name="strCurVal">Variable of the StringType</param>
    ''' <param name="strPurpose">Variable of the StringType</param>
    ''' <param name="strBrID">Variable of the StringType</param>
    ''' <returns>String</returns>
    ''' <remarks>Sets the next value of the code generator</remarks>
    ''' <history></history>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, _
                                                     ByVal strPurpose As String, _
                                                     ByVal strBrID As String)
        ' Asks the sequence to set its next value from strCurVal. When the reply's Changed is not
        ' "0" the stored Value is returned; otherwise strCurVal is returned unchanged.
        Try
            Dim DsSeq As DataSet = New DataSet
            Dim Ds As DataSet = New DataSet
            Dim strSeq As String
            DsSeq = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            ' The reply must hold at least one row; there is no count check before Rows(0).
            If DsSeq.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strSeq = DsSeq.Tables(0).Rows(0).Item("Value")
            Else
                strSeq = strCurVal
            End If
            Return strSeq
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Set Auto Number "
    ''' <summary>
    ''' Function to set Auto number
    ''' </summary>
    ''' <param name="strPurpose">Variable of the StringType</param>
    ''' <param name="strBrID">Variable of the StringType</param>
    ''' <returns>String</returns>
    ''' <remarks>Gets and sets the next value of the code generator</remarks>
    ''' <history></history>
    Private Function FnSetAutoNum(ByVal strPurpose As String, ByVal strBrID As String)
        ' Gets the next value for strPurpose and branch, then advances the sequence with
        ' SetNextValue. Uses the strUnqID field, so an entry point must have set it first.
        Try
            Dim DsSeq, DsSetSeq As DataSet
            Dim strSeq As String
            DsSeq = New DataSet
            DsSetSeq = New DataSet
            DsSeq = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            ' When GetNextValue yields no table or no row, the function reaches its end without a
            ' Return and the caller receives Nothing.
            If DsSeq.Tables.Count > 0 Then
                If DsSeq.Tables(0).Rows.Count > 0 Then
                    strSeq = DsSeq.Tables(0).Rows(0).Item("Value")
                    DsSetSeq = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strSeq, strPurpose, "", strBrID), "")
                    ' Changed "1" means the generator stored a different value, and that value is
                    ' used. For example, a read of "105" answered with Changed "1" and Value "106"
                    ' returns "106"; with Changed "0" it returns "105".
                    If DsSetSeq.Tables(0).Rows(0).Item("Changed") = "1" Then
                        Return DsSetSeq.Tables(0).Rows(0).Item("Value")
                    Else
                        Return strSeq
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Set Assign to Data set"
    ''' <summary>
    ''' Function to set Assign to Data set
    ''' </summary>
    '''<param name="DSet">Variable of the dataSetType passed as reference</param>
    ''' <param name="ItmName">Variable of the StringType</param>
    ''' <param name="ItmVal">Variable of the StringType</param>
    ''' <returns>object</returns>
    ''' <remarks>Adds the column if missing and assigns the value to every row</remarks>
    ''' <history></history>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' The column is added as a string when missing, so later builders can read it by name
            ' even if the value below is skipped.
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            For Cnt As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty ItmVal leaves every row as it was; on a newly added column that means
                ' DBNull.
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(Cnt).Item(ItmName) = (ItmVal).ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Pack String to XML for Approval User transactions "
    ''' <summary>
    ''' Function to Convert the string to XML format for Approval User Transactions
    ''' </summary>
    ''' <returns>string</returns>
    ''' <remarks>Convert the string to XML format for Approval User Transactions</remarks>
    ''' <history>
    ''' </history>
    Private Function FnRtnXMLForApprvl() As String
        ' Builds a one-row approval record from the request fields (menu, branch, group number,
        ' business date, creator) and returns it as DataSet XML; OprtnID, SetlmntID and UIMapID
        ' stay empty.
        Try

            Dim dtrow As DataRow
            dsApproval = New DataSet
            Dim strErrs(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                With .Tables(0)
                    .TableName = "HeaderDetail"
                    With .Columns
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
                End With
            End With

            dtrow = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dtrow)
            ' The name "DETAIL" given at creation is replaced here, so the XML root is NewDataSet.
            dsApproval.DataSetName = "NewDataSet"
            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuID 'screen_ID
                .Item("OprtnID") = "" 'Operation_ID
                .Item("SetlmntID") = ""
                .Item("BrID") = strBrId
                .Item("UIMapID") = ""
                .Item("InsGrpID") = strIGrp
                .Item("BusnDt") = strBusnsDt
                .Item("TxnSrc") = "MISCELLANEOUS TRANSACTION"
                .Item("CrtdDt") = strLogDt
                .Item("CrtdBy") = strUsrID
            End With

            Dim xmlstr As String
            xmlstr = objTTDepr.FnDSToXML(dsApproval)
            Return xmlstr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to Set Task Groups based on user interaction (Event)"
    ''' <summary>
    ''' To get the set task group purpose and data
    ''' </summary>
    '''<param name="dsOM">Passes the input DataSet</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>Sets the task name for new records</remarks>
    ''' <history></history>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Dim StrTxnDt As String
        Try
            Dim strTNmDet As String = "INT_tMiscTxnDet"

            ' Only N and NC change the task name; it ends in "HideKeyFlds", which is written to
            ' the evTASKNAME entity value rather than to the DataSet that is returned.
            If strOPRTN = "N" Or strOPRTN = "NC" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", StrTxnDt & "HideKeyFlds")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
#End Region
