' Handles a head-code maintenance screen by turning each incoming XML message into the shared
' dataset dsOM and entity collection ColnEntVar, acting on it through the business, data, draft
' and pending-record layers, and serializing dsOM back with any appended messages. The fetch, set
' and delete entry points read session values from ColnEntVar, open a connection keyed by
' strUnqID, dispatch on the operation tag and close the connection in Finally. The private helpers
' they call rely on fields those entry points set, such as strUnqID, strOPRTN, strMnuID and
' strScrMVal. Results travel as string arrays whose slot 0 is "-1" for success and "0" for failure
' and whose slot 1 carries XML, and write paths commit only when that flag ends as "-1". A
' separate pair of methods turns a two-table head-code dataset into nested branch and leaf markup
' for a tree.
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL
Imports TTDataAccess.FRW.TTDataAccess
Public Class OM_GLHeadCode
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.FAS.BL.BL_GLHeadCode
    Dim objDAL As New WELNONO.FAS.DAL.DAL_GLHeadCode
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.clsDAL_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Shared message dataset: each FuncGetXMLString parse refills it, and several fetch paths
    ''' replace it outright with a stored record, so whichever method ran last decides what the next
    ''' serialization returns.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables such as evUsrId and evOprtnTag; read with FnRtnEntColValue and changed with
    ''' FnChngEntColValues before dsOM is serialized back.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Language for resource messages; stays "en-US" unless GetXMlData replaces it with
    ''' evUsrBrwLang.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg is set to "Y" once a connection or transaction is open so the Catch blocks know to
    ''' close or roll back; strScrMVal holds the current record key used against the pending-record
    ''' and draft stores.
    ''' </summary>
    Dim strTxnFlg, strKeyID, strScrMVal, strConn As String
    Dim StrErrMsg, XMLSchema As String
    ''' <summary>
    ''' strUnqID is user ID, menu ID and date-time joined, e.g. "U1" &amp; "M7" &amp; "T9" gives
    ''' "U1M7T9"; objTxn uses it to find the connection and transaction, so every call within one
    ''' request must see the same value.
    ''' </summary>
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strLogDt, strLogDtTime, strUnqID As String
    Dim XMLCaption As String
    Dim strTName As String
    ''' <summary>
    ''' Tree-building state: dsHeadCode is the source dataset, and drTopLwl and drLeafChild are
    ''' overwritten as FnBuildXML and FuncAppendChildNodes walk it.
    ''' </summary>
    Dim dsHeadCode As New DataSet
    Dim drTopLwl(), drAllHdCd(), drLeafChild() As DataRow
    ''' <summary>
    ''' Tree markup built by FnBuildXML and its recursion; FnNewFetch and FnFetchData read it after
    ''' the build.
    ''' </summary>
    Dim strXML As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim strOprBrID, strDispFld As String
    ''' <summary>
    ''' Parent menu context; when _ParentMnuId is non-empty, FnSetUnAuthorize also makes sure a
    ''' pending record exists under the parent menu, stored with _ParentXML.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse and copied to objBL before validation, so it
    ''' must be set before any entry point runs.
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
    ''' Caption copied to objBL together with the schema at the start of the fetch, set and delete
    ''' paths.
    ''' </summary>
    Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property
    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' XML stored for the parent menu's pending record when FnSetUnAuthorize has to create it.
    ''' </summary>
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Loads one record for display: tag N only validates the key through objBL, while V, M, H, G
    ''' and U go through FnView. On success the returned XML is parsed back into dsOM so the
    ''' top-level head name and, for existing records, the SendToEdit and last-modified values can
    ''' be added before it is serialized again.
    ''' </summary>
    Function FnFetchFrmDB(ByVal XMLStr As String) As String() 'Select by ID
        Try
            ' Both arrays have three slots (0 to 2); a tag that matches no case leaves strArr
            ' empty, and it is returned as is.
            Dim strTmpArr(2), strArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "FAS_tGLHead"
            strUnqID = strUsrID & strMnuID & strLogDtTime
            ' The connection opened here stays open for the helpers called below and is closed in
            ' Finally, even when they throw.
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Assumes the message carries the FAS_tGLHead table with at least one row; otherwise
            ' this indexer throws before any dispatch.
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")
            Select Case strOPRTN
                Case "N"
                    strArr = objBL.FnKeyValdtion(XMLStr)
                Case "V", "M", "H", "G", "U"
                    strArr = FnView(XMLStr)
                    ' After a successful view the result is rebuilt from the current dsOM and
                    ' ColnEntVar, since the helper may have replaced dsOM with a stored record.
                    If strArr(0) = "-1" Then
                        strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
            End Select

            ' Re-parsing strArr(1) makes dsOM and ColnEntVar match what will be returned, so the
            ' changes below land on the data sent back.
            If strArr(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(strArr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                FnAssignDescrFlds()
                ' Record status is fetched only for existing records, since a new key (N) has
                ' none; when the status call fails, the entity values are left as they are.
                If strOPRTN <> "N" Then
                    Dim dsStat As New DataSet
                    strTmpArr = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"))
                    If strTmpArr(0) = "-1" Then
                        dsStat = objTTDepr.FnXMLToDS(strTmpArr(1), "")
                        ' Assumes the status XML has at least one row; the three values go into
                        ' entity variables rather than into dsOM.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                strArr(0) = "-1"
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchFrmDB = strArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Routes save operations: NC, MC, A, GC and R go to FnConfirm, and NF and GF go to FnSetDraft.
    ''' No transaction starts here; each helper begins, commits or rolls back its own on the
    ''' connection opened below, which Finally closes. An unmatched tag returns an empty three-slot
    ''' array.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String) As String()
        Try
            Dim strTmpArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "FAS_tGLHead"
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strTmpArr = FnConfirm(XMLStr)
                Case "NF", "GF"
                    strTmpArr = FnSetDraft(XMLStr)
            End Select
            FnSetToDB = strTmpArr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a head record for tag D inside one ReadCommitted transaction started before
    ''' dispatch. A record that passes FnGLHeadApprvdChk, or else FnGLHeadSendToEditChk, first has
    ''' its pending records removed and then its master row; anything else gets message V099 and is
    ''' rolled back. Any exception rolls back before rethrowing.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal XMLStr As String) As String()
        Try
            Dim strTmpArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "FAS_tGLHead"
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")

            Select Case strOPRTN
                Case "D"
                    ' FnGLHeadApprvdChk returns only a flag into slot 0; "-1" takes the first
                    ' branch, and any other value falls through to the send-to-edit check.
                    strTmpArr(0) = objDAL.FnGLHeadApprvdChk(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"))
                    If strTmpArr(0) = "-1" Then
                        strTmpArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strTmpArr(0) = "-1" Then
                            ' The master row is deleted only after FnDelUnAuthRecs succeeds; a
                            ' failure there keeps its own result and leads to the rollback below.
                            strTmpArr = objDAL.FnDelGLHeadIdMst(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"), strLang)
                            If strTmpArr(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                strTmpArr(1) = StrErrMsg
                            Else
                                ' On a failed delete the data layer's message becomes the reply
                                ' and the flag is forced to "0" so the transaction is rolled back.
                                StrErrMsg = strTmpArr(1)
                                strTmpArr(0) = "0"
                            End If
                        End If
                    Else
                        strTmpArr(0) = objDAL.FnGLHeadSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"))
                        If strTmpArr(0) = "-1" Then
                            strTmpArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strTmpArr(0) = "-1" Then
                                strTmpArr = objDAL.FnDelGLHeadIdMst(strUnqID, dsOM.Tables(strTName).Rows(0)("GLHeadId"), strLang)
                                If strTmpArr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strTmpArr(1)
                                    strTmpArr(0) = "0"
                                End If
                            End If
                        Else
                            ' Neither check passed: slot 0 keeps the send-to-edit result, which is
                            ' not "-1", so the commit test below rolls back.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If

                    ' Pending-record deletion and master deletion succeed or fail together because
                    ' both run in this one transaction.
                    If strTmpArr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' The reply is the incoming data serialized with whatever messages were appended, for
            ' success and failure alike.
            strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnDeleteFrmDB = strTmpArr
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Answers a UI event by setting evTASKNAME to Enable when MultiCyId is "Y" and to Disable for
    ''' any other value; nothing is read from or written to the database.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String) As String()
        Try
            Dim strTmpArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Only the exact string "Y" enables; "N", an empty value or a lowercase "y" all
            ' disable.
            If dsOM.Tables("FAS_tGLHead").Rows(0)("MultiCyId") = "Y" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "Enable")
            Else
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "Disable")
            End If

            strTmpArr(0) = "-1"
            strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = strTmpArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares the screen: a fresh dsOM is filled from the message, evTASKNAME starts as Enable,
    ''' and TBLCONTROL receives the head-detail tree XML and the operating branch. Assumes
    ''' TBLCONTROL exists with one row holding both columns.
    ''' </summary>
    Function FnInitPage(ByVal XMLStr As String) As String()
        Try
            Dim strTmpArr(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "Enable")

            Dim strDetlTreeview As String
            ' GetXMlData opens and closes its own connection and re-parses the same message, also
            ' setting session fields such as strLang.
            strDetlTreeview = GetXMlData(XMLStr)
            dsOM.Tables("TBLCONTROL").Rows(0)("GLHeadDet_TreeData") = strDetlTreeview
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTmpArr(0) = "-1"
            strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = strTmpArr
        Catch
            Throw
        End Try
    End Function


#Region "List Item Selection"
    ''' <summary>
    ''' Returns list items for the list named by purpose by passing empty filter and entity
    ''' collections to the shared list provider and serializing the dataset it returns to XML.
    ''' </summary>
    Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim ColnEntCol As New Collection
            Dim filtercol As New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDtTime

            Select Case purpose
                Case "TXNTYP"
                Case "HDCTG"
                Case "CY"
            End Select

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, filtercol, ColnEntCol)
            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Chooses how a record is fetched for viewing: V and M validate the key and then load the
    ''' master record, while G, H and U load from the draft, master or pending-record store through
    ''' FnFetchHDU. Any other tag returns an empty array.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String() 'Select by ID, Modify, Heavy, Unauthorise, Draft
        Try
            Dim strTmpArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strTmpArr = objBL.FnKeyValdtion(XMLStr)
                    If strTmpArr(0) = "-1" Then
                        'Call to fetch detail
                        strTmpArr = FnFetchGLHeadDetl(XMLStr)
                    End If
                Case "G", "H", "U" 'Draft, heavy, UnAuth
                    strTmpArr = FnFetchHDU(XMLStr)
            End Select
            FnView = strTmpArr
        Catch
            Throw
        End Try
    End Function
#Region "Main Tree structure"
    ''' <summary>
    ''' Builds the full head-code tree for a new screen: it fetches rows with tag N, converts them
    ''' with FnBuildXML and returns the markup left in strXML. The parameters shadow the same-named
    ''' fields, but strUnqID, strConn and strTxnFlg are fields and change for the whole object; the
    ''' key here joins the strLogDt argument.
    ''' </summary>
    Function FnNewFetch(ByVal strUsrID As String, ByVal strMnuID As String, ByVal strLogDt As String) As String
        Try
            Dim strTmpArr(2) As String
            Dim tmpStrArr(2) As String
            Dim strTT As New DataSet
            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Marks the connection as open so the Catch block closes it before rethrowing.
            strTxnFlg = "Y"
            tmpStrArr = objDAL.FnFetchData(strUnqID, "N", strMnuID)
            If tmpStrArr(0) = "-1" Then
                strTmpArr(0) = "-1"
                strTmpArr(1) = tmpStrArr(1)
                FnBuildXML(objTTDepr.FnXMLToDS(strTmpArr(1), ""))

            End If

            objTxn.FuncCloseConnection(strUnqID)
            FnNewFetch = strXML

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same tree build as FnNewFetch but for the current tag, storing the markup in the TreeView
    ''' column of the first table in dsOM. It takes user, menu, date and tag from the fields left by
    ''' an earlier entry point, and its key joins strLogDt rather than strLogDtTime, so it opens a
    ''' connection under a different key from the one those entry points use.
    ''' </summary>
    Private Function FnFetchData(ByVal XMLstr As String) As String()
        Try
            Dim strTmpArr(2) As String
            Dim strDispFld() As String
            Dim dsGLHdDet As New DataSet
            Dim y As DateTime
            Dim strHDCd As String
            Dim blnFilter As String
            Dim dtCrp As DataTable
            Dim ControlForTreeFilling As String
            Dim temp(2) As String
            dtCrp = New DataTable("FAS_tGLHead")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTxnFlg = "Y"
            temp = objDAL.FnFetchData(strUnqID, strOPRTN, strMnuID)
            If temp(0) = "-1" Then
                strTmpArr(0) = "-1"
                strTmpArr(1) = temp(1)
                FnBuildXML(objTTDepr.FnXMLToDS(strTmpArr(1), ""))
                dsOM.Tables(0).Rows(0)("TreeView") = strXML
            End If
            objTxn.FuncCloseConnection(strUnqID)
            FnFetchData = strTmpArr

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Converts the fetched dataset into tree markup in strXML: table 0 supplies the roots and
    ''' table 1 the rows below them. Each root opens a branch element with its attributes and text,
    ''' and FuncAppendChildNodes adds its descendants and the closing tag. The markup is left in
    ''' strXML, which is what callers read; a dataset with no tables or no rows in table 0 leaves
    ''' strXML empty.
    ''' </summary>
    Private Function FnBuildXML(ByVal dsHdCd As DataSet) As String
        Try
            strXML = ""
            Dim intCount, intCount1 As Integer
            dsHeadCode = dsHdCd
            If dsHeadCode.Tables.Count > 0 Then
                If dsHeadCode.Tables(0).Rows.Count > 0 Then
                    strXML &= "<tree>"
                    'appending root nodes
                    drTopLwl = dsHeadCode.Tables(0).Select("TopLevel=HeadCode")
                    drAllHdCd = dsHeadCode.Tables(1).Select("TopLevel<>HeadCode")
                    For intCount = 0 To drTopLwl.Length - 1
                        strXML = strXML & "<branch id='" & drTopLwl(intCount)("HeadCode") & "' value='" & drTopLwl(intCount)("value") & _
                        "' TopLevel='" & drTopLwl(intCount)("TopLevel") & "' HasLowLevel='" & drTopLwl(intCount)("HasLowLevel") & "' HeadType='" & drTopLwl(intCount)("HeadType") & "' HeadCatg='" & drTopLwl(intCount)("HeadCatg") & "' PostedHead='" & drTopLwl(intCount)("PostedHead") & "'>"
                        strXML = strXML & "<branchText>" & drTopLwl(intCount)("branchText") & "</branchText>"
                        FuncAppendChildNodes(drTopLwl(intCount)("HeadCode"))
                    Next
                    strXML &= "</tree>"
                    ' Every ampersand is stripped from the finished markup, names included, so a
                    ' head named "R&D" appears as "RD".
                    strXML = Replace(strXML, "&", "")
                End If
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recursively appends everything under one head code, where children are rows of table 1 whose
    ''' TopLevel equals it. A child with children of its own becomes a nested branch and recurses;
    ''' one with none becomes a leaf carrying its fields as elements, whatever its HasLowLevel value
    ''' says. Example: root R with children C1 (which has child L) and C2 yields branch R, branch
    ''' C1, leaf L, close C1, leaf C2, close R.
    ''' </summary>
    Private Function FuncAppendChildNodes(ByVal strParentHdCd As String) As String
        Try
            Dim intCount, intCount1 As Integer
            Dim drChild() As DataRow
            drChild = dsHeadCode.Tables(1).Select("TopLevel='" & strParentHdCd & "'")
            ' A closing branch tag is written in both cases, so every branch the caller opened is
            ' closed even when it has no children.
            If drChild.Length > 0 Then
                For intCount1 = 0 To drChild.Length - 1
                    ' Looking one level ahead decides branch versus leaf; drLeafChild is
                    ' overwritten by deeper calls, which does not matter because it is only tested
                    ' right here.
                    drLeafChild = dsHeadCode.Tables(1).Select("TopLevel='" & drChild(intCount1)("HeadCode") & "'")
                    If drLeafChild.Length > 0 Then
                        ' Nested branches omit the TopLevel attribute that root branches carry;
                        ' leaves carry it as a child element instead.
                        strXML = strXML & "<branch id='" & drChild(intCount1)("HeadCode") & "' value='" & drChild(intCount1)("value") & _
                        "' HasLowLevel='" & drChild(intCount1)("HasLowLevel") & "' HeadType='" & drChild(intCount1)("HeadType") & "' HeadCatg='" & drChild(intCount1)("HeadCatg") & "' PostedHead='" & drChild(intCount1)("PostedHead") & "'>"
                        strXML = strXML & "<branchText>" & drChild(intCount1)("branchText") & "</branchText>"
                        FuncAppendChildNodes(drChild(intCount1)("HeadCode"))
                    Else
                        strXML = strXML & "<leaf>"
                        strXML = strXML & "<leafText>" & drChild(intCount1)("branchText") & "</leafText>"
                        strXML = strXML & "<HeadCode>" & drChild(intCount1)("HeadCode") & "</HeadCode>"
                        strXML = strXML & "<link>" & drChild(intCount1)("value") & "</link>"
                        strXML = strXML & "<TopLevel>" & drChild(intCount1)("TopLevel") & "</TopLevel>"
                        strXML = strXML & "<HasLowLevel>" & drChild(intCount1)("HasLowLevel") & "</HasLowLevel>"
                        strXML = strXML & "<HeadType>" & drChild(intCount1)("HeadType") & "</HeadType>"
                        strXML = strXML & "<HeadCatg>" & drChild(intCount1)("HeadCatg") & "</HeadCatg>"
                        strXML = strXML & "<PostedHead>" & drChild(intCount1)("PostedHead") & "</PostedHead>"
                        strXML = strXML & "</leaf>"
                    End If
                Next
                strXML = strXML & "</branch>"
            Else
                strXML = strXML & "</branch>"
            End If
            FuncAppendChildNodes = strXML
        Catch
            Throw
        End Try
    End Function
#End Region
#Region "Fetch"

    ''' <summary>
    ''' Loads a record from the draft, master or pending-record store, keyed by HDU_PK_ID in
    ''' TBLCONTROLDEF. For U and G the whole dsOM is replaced with the XML in the stored row's
    ''' XmlStr column, and the key is then written back into the replacement; for H nine fields are
    ''' copied from the master row into the existing dsOM. An empty key skips every lookup and
    ''' returns "0" with the message unchanged.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String() 'Unauth, Draft, Heavy
        Try
            Dim strTmpArr(2), strTempArr(2) As String

            Dim dsUnAuth As New DataSet
            Dim intCount As Integer
            'assuming xmlstr is in the standard format between caller & caller brings in the appropriate data also.
            'xmlstr is mainly UnAuth xml, Draft xml etc which stores the values of the field in the standard form. The order of the fields should match the control structure defined in the Schema(master). Also, the field names & the schema field names should be the same
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' An empty key means there is nothing stored to load, so the result is failure with
            ' dsOM left as parsed.
            If strKeyID <> "" Then
                Select Case strOPRTN
                    Case "U" 'UnAuth
                        strScrMVal = strKeyID
                        strTempArr = objUnAuth.FnGETUnAuth(strUnqID, strScrMVal)
                        If strTempArr(0) = "-1" Then
                            dsUnAuth = objTTDepr.FnXMLToDS(strTempArr(1), "")
                            ' The stored XmlStr becomes the new dsOM, so every value from the
                            ' incoming message other than the key is replaced.
                            dsOM = objTTDepr.FnXMLToDS(dsUnAuth.Tables(0).Rows(0)("XmlStr"), "")
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                        End If
                    Case "G" ' Draft
                        strScrMVal = strKeyID
                        strTempArr = objDrafts.FnGetDraft(strUnqID, strScrMVal)
                        If strTempArr(0) = "-1" Then
                            dsUnAuth = objTTDepr.FnXMLToDS(strTempArr(1), "")
                            dsOM = objTTDepr.FnXMLToDS(dsUnAuth.Tables(0).Rows(0)("XmlStr"), "")
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                        End If
                    Case "H"  'Heavy
                        strScrMVal = strKeyID
                        strTempArr = objDAL.FnFetchGLHeadDetl(strUnqID, strOPRTN, strMnuID, "", "T", strScrMVal)
                        If strTempArr(0) = "-1" Then
                            dsUnAuth = objTTDepr.FnXMLToDS(strTempArr(1), "")

                            'assignments of the value from the data fetched from db as per query in the dal.Same has to be done which ever the operation
                            dsOM.Tables(strTName).Rows(0)("GLHeadId") = dsUnAuth.Tables(0).Rows(0)("GLHeadId")
                            dsOM.Tables(strTName).Rows(0)("HeadName") = dsUnAuth.Tables(0).Rows(0)("HeadName")
                            dsOM.Tables(strTName).Rows(0)("HeadType") = dsUnAuth.Tables(0).Rows(0)("HeadType")
                            dsOM.Tables(strTName).Rows(0)("HeadCatg") = dsUnAuth.Tables(0).Rows(0)("HeadCatg")
                            dsOM.Tables(strTName).Rows(0)("TopLvlHeadId") = dsUnAuth.Tables(0).Rows(0)("TopLvlHeadId")
                            dsOM.Tables(strTName).Rows(0)("PostedHead") = dsUnAuth.Tables(0).Rows(0)("PostedHead")
                            dsOM.Tables(strTName).Rows(0)("DirectPosting") = dsUnAuth.Tables(0).Rows(0)("DirectPosting")
                            dsOM.Tables(strTName).Rows(0)("MultiCyId") = dsUnAuth.Tables(0).Rows(0)("MultiCyId")
                            dsOM.Tables(strTName).Rows(0)("CyId") = dsUnAuth.Tables(0).Rows(0)("CyId")
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                        End If
                End Select
            Else
                strTempArr(0) = "0"
                strTempArr(1) = XMLstr
            End If
            ' Record-status entity values are filled for H with "Y" and for U with "N" as the
            ' eighth argument, while G gets none. A tag outside U, G and H leaves slot 0 empty and
            ' takes the failure branch.
            If strTempArr(0) = "-1" Then
                strTmpArr(0) = "-1"
                If strOPRTN = "H" Then
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                ElseIf strOPRTN = "U" Then
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                End If
                strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                strTmpArr(0) = "0"
                strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchHDU = strTmpArr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads one master record by the GLHeadId in dsOM; on a hit its fields and category names are
    ''' copied into dsOM. For tag M without a master hit it tries the pending-record store,
    ''' replacing dsOM with the stored XML, and then FuncFAS_ViewUpd, copying from table "Table". A
    ''' miss ends with message P019 for V and V017 otherwise.
    ''' </summary>
    Private Function FnFetchGLHeadDetl(ByVal XMLstr As String) As String()
        Try
            Dim strTmpArr(), strTmpArr1() As String
            Dim dsGLHeadDetls, ds As DataSet
            Dim strGLHeadId As String
            Dim blnCrpRvnNJPend As Boolean
            strTmpArr = New String(2) {}
            strTmpArr1 = New String(2) {}
            ds = New DataSet
            dsGLHeadDetls = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            strGLHeadId = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            ' The head ID goes in the fourth argument and Nothing in the sixth; FnFetchHDU does
            ' the reverse, with an empty ID and the key.
            strTmpArr1 = objDAL.FnFetchGLHeadDetl(strUnqID, strOPRTN, strMnuID, strGLHeadId, "T", Nothing)
            If strTmpArr1(0) = "-1" Then
                dsGLHeadDetls = objTTDepr.FnXMLToDS(strTmpArr1(1), "")

                dsOM.Tables(strTName).Rows(0)("GLHeadId") = dsGLHeadDetls.Tables(0).Rows(0)("GLHeadId")
                dsOM.Tables(strTName).Rows(0)("HeadName") = dsGLHeadDetls.Tables(0).Rows(0)("HeadName")
                dsOM.Tables(strTName).Rows(0)("HeadType") = dsGLHeadDetls.Tables(0).Rows(0)("HeadType")
                dsOM.Tables(strTName).Rows(0)("HeadCatg") = dsGLHeadDetls.Tables(0).Rows(0)("HeadCatg")
                dsOM.Tables(strTName).Rows(0)("TopLvlHeadId") = dsGLHeadDetls.Tables(0).Rows(0)("TopLvlHeadId")
                dsOM.Tables(strTName).Rows(0)("PostedHead") = dsGLHeadDetls.Tables(0).Rows(0)("PostedHead")
                dsOM.Tables(strTName).Rows(0)("DirectPosting") = dsGLHeadDetls.Tables(0).Rows(0)("DirectPosting")
                dsOM.Tables(strTName).Rows(0)("MultiCyId") = dsGLHeadDetls.Tables(0).Rows(0)("MultiCyId")
                dsOM.Tables(strTName).Rows(0)("CyId") = dsGLHeadDetls.Tables(0).Rows(0)("CyId")

                ' Fas_tGlHead resolves to the same table as FAS_tGLHead because DataSet table
                ' lookup falls back to a case-insensitive match when no exact name exists.
                dsOM.Tables("Fas_tGlHead").Rows(0)("HasLwLvl") = dsGLHeadDetls.Tables(0).Rows(0)("HasLwLvl")
                ' Assumes the message schema includes FAS_tGLCatgMst with one row; the category
                ' and balance-category values come from the same result row as the head fields.
                dsOM.Tables("FAS_tGLCatgMst").Rows(0)("CatgId") = dsGLHeadDetls.Tables(0).Rows(0)("CatgId")
                dsOM.Tables("FAS_tGLCatgMst").Rows(0)("CatgName") = dsGLHeadDetls.Tables(0).Rows(0)("CatgName")
                dsOM.Tables("FAS_tGLCatgMst").Rows(0)("BALCATGID") = dsGLHeadDetls.Tables(0).Rows(0)("BALCATGID")
                dsOM.Tables("FAS_tGLCatgMst").Rows(0)("BALCatgName") = dsGLHeadDetls.Tables(0).Rows(0)("BALCatgName")
                ' strScrMVal here is the value FnFetchFrmDB read from the message, which is the
                ' same GLHeadId.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
            ElseIf strOPRTN = "M" And strTmpArr1(0) = "0" Then
                strScrMVal = strGLHeadId
                strTmpArr1 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strTmpArr1(0) = "-1" Then
                    dsGLHeadDetls = objTTDepr.FnXMLToDS(strTmpArr1(1), "")
                    dsOM = objTTDepr.FnXMLToDS(dsGLHeadDetls.Tables(0).Rows(0)("XmlStr"), "")
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                Else
                    Dim blnHasLwLvl As Boolean = False
                    ' On this last fallback slot 0 is set to "-1" after copying, so the caller
                    ' sees success, and DTopLvlHeadId receives the raw TopLvlHeadId until
                    ' FnAssignDescrFlds replaces it.
                    strTmpArr1 = objDAL.FuncFAS_ViewUpd(strUnqID, strGLHeadId, blnHasLwLvl)
                    ds = objTTDepr.FnXMLToDS(strTmpArr1(1), "")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("GLHeadId") = ds.Tables("Table").Rows(0)("GLHeadId")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("HeadName") = ds.Tables("Table").Rows(0)("HeadName")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("HeadType") = ds.Tables("Table").Rows(0)("HeadType")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("HeadCatg") = ds.Tables("Table").Rows(0)("HeadCatg")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("DTopLvlHeadId") = ds.Tables("Table").Rows(0)("TopLvlHeadId")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("TopLvlHeadId") = ds.Tables("Table").Rows(0)("TopLvlHeadId")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("PostedHead") = ds.Tables("Table").Rows(0)("PostedHead")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("DirectPosting") = ds.Tables("Table").Rows(0)("DirectPosting")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("MultiCyId") = ds.Tables("Table").Rows(0)("MultiCyId")
                    dsOM.Tables("FAS_tGLHead").Rows(0)("CyId") = ds.Tables("Table").Rows(0)("CyId")

                    dsOM.Tables("Fas_tGlHead").Rows(0)("HasLwLvl") = ds.Tables("Table").Rows(0)("HasLwLvl")
                    dsOM.Tables("FAS_tGLCatgMst").Rows(0)("CatgId") = ds.Tables("Table").Rows(0)("CatgId")
                    dsOM.Tables("FAS_tGLCatgMst").Rows(0)("CatgName") = ds.Tables("Table").Rows(0)("CatgName")
                    dsOM.Tables("FAS_tGLCatgMst").Rows(0)("BALCATGID") = ds.Tables("Table").Rows(0)("BALCATGID")
                    dsOM.Tables("FAS_tGLCatgMst").Rows(0)("BALCatgName") = ds.Tables("Table").Rows(0)("BALCatgName")
                    strTmpArr1(0) = "-1"
                End If
            End If
            ' For V a second status call with "Y" follows the "N" call already made on a master
            ' hit.
            If strTmpArr1(0) = "-1" Then
                strTmpArr(0) = "-1"
                If strOPRTN = "V" Then
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                End If
                strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                strTmpArr(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchGLHeadDetl = strTmpArr
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Set to DB"
    ''' <summary>
    ''' Maps save tags to handlers: NC and GC insert, MC modifies, A approves and R rejects; any
    ''' other tag returns an empty array.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String) As String()
        Try
            Dim strTmpArr(2) As String
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTmpArr = FnInsGLHeadIdMst(XMLStr)
            ElseIf strOPRTN = "MC" Then
                strTmpArr = FnModGLHeadIdMst(XMLStr)
            ElseIf strOPRTN = "A" Then
                strTmpArr = FnApprove(XMLStr)
            ElseIf strOPRTN = "R" Then
                strTmpArr = FnReject(XMLStr)
            End If
            FnConfirm = strTmpArr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new head record: the key and compulsory fields are validated first, approval
    ''' columns are chosen from FnChkApprv, and the insert, any draft removal for GC and any pending
    ''' record run in one transaction. Failure at any step appends a message and rolls everything
    ''' back; a failed validation returns the validator's own result.
    ''' </summary>
    Private Function FnInsGLHeadIdMst(ByVal Xmlstr As String) As String()
        Try
            Dim strTmpArr(2), strSequenceNo, strTmpArr1(2) As String ' temp variable for return
            Dim dsTemp As New DataSet
            Dim strArr(2), strArr2(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'populate dsTemp with the values to be entered into the table(EntryDate,EntID,EntBrID)
            dsTemp = dsOM.Copy
            ' Control tables are dropped so only record tables reach the data layer; dsOM keeps
            ' them for the reply.
            dsTemp.Tables.Remove("TBLCONTROL")
            dsTemp.Tables.Remove("TBLCONTROLDEF")
            dsTemp.Tables.Remove("TBLOMTASK")
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")
            strArr = objBL.FnKeyFiledValdtion(Xmlstr)
            'key & Compulsory fld validation and also inner relation ship validations execution for select
            If strArr(0) = "-1" Then
                strArr2 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' FnChkApprv "0" stores the record as already approved by "Auto"; any other value
                ' stores it unapproved with SENDTOEDIT "Y". The same check at the pending step
                ' decides whether a pending record is written, so "0" gives an approved row with
                ' no pending record and "-1" gives an unapproved row plus one.
                If strArr2(0) = "0" Then
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsTemp, "APPROVE", "Y")
                    FnAssignToDS(dsTemp, "REJECT", "N")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N")
                Else
                    ' Empty values still add the columns, but FnAssignToDS leaves them DBNull
                    ' rather than empty strings.
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTemp, "APPROVE", "N")
                    FnAssignToDS(dsTemp, "REJECT", "")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")
                End If
                'new record so CrBy and CrDt.
                FnAssignToDS(dsTemp, "CRTDBY", strUsrID)
                FnAssignToDS(dsTemp, "CRTDDT", strLogDt)
                ' The transaction starts only after validation passes.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strTmpArr = objDAL.FnInsGLHeadIdMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg))
                StrErrMsg = strTmpArr(1)
                ' Slot 2 holds a sequence number from the data layer; slot 1 is its message, which
                ' becomes the base of the reply.
                strSequenceNo = strTmpArr(2)
                ' For GC the confirmed draft is deleted within the same transaction; if that
                ' fails, P027 is appended and slot 0 is "0", so the insert is rolled back too.
                If strOPRTN = "GC" And strTmpArr(0) = "-1" Then
                    strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strTmpArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If strTmpArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        strTmpArr(1) = StrErrMsg
                    End If
                End If
                If strTmpArr(0) = "-1" Then
                    ' A pending record is written only when FnChkApprv returns "-1"; any other
                    ' answer counts as success because the row was already stored as approved.
                    strTmpArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If strTmpArr(0) = "-1" Then
                        ' The pending record stores the whole dsOM, control tables included, as
                        ' XML.
                        strTmpArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                        If strTmpArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                        End If
                    Else
                        strTmpArr(0) = "-1"
                    End If
                End If
                If strTmpArr(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTmpArr1(0) = "-1"
                    strTmpArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTmpArr1(0) = "0"
                    strTmpArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                FnInsGLHeadIdMst = strTmpArr1
            Else
                'If Key/Comp rule failed then rollback & send back validation data
                objTxn.FuncRollbackTransaction(strUnqID)
                ' strArr is the validator's result as objBL returned it, so its message XML
                ' reaches the caller unchanged.
                FnInsGLHeadIdMst = strArr
            End If
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing head record: it validates like the insert, adds LSTMODBY and LSTMODDT,
    ''' writes the row and, when approval is required, updates or creates the pending record through
    ''' FnSetUnAuthorize with tag MC, all in one transaction.
    ''' </summary>
    Private Function FnModGLHeadIdMst(ByVal Xmlstr As String) As String()
        Try
            Dim strTmpArr(2), strSequenceNo, strTmpArr1(2) As String ' temp variable for return
            Dim dsTemp As New DataSet
            Dim strArr(2), strArr2(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'populate dsTemp with the values to be entered into the table(LastModDt,LastModBy,ModBrID)
            dsTemp = dsOM.Copy
            dsTemp.Tables.Remove("TBLCONTROL")
            dsTemp.Tables.Remove("TBLCONTROLDEF")
            dsTemp.Tables.Remove("TBLOMTASK")
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")
            strArr = objBL.FnKeyFiledValdtion(Xmlstr)
            'Key/Compulsory fld validation 
            If strArr(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                FnModGLHeadIdMst = strArr
                Exit Function
            End If
            FnAssignToDS(dsTemp, "LSTMODBY", strUsrID)
            FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            ' The data layer gets dsTemp with the modification columns, while dsOM is kept for the
            ' pending record and the reply.
            strTmpArr = objDAL.FnMODGLHeadIdMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg))
            StrErrMsg = strTmpArr(1)
            strSequenceNo = strTmpArr(2)
            If strTmpArr(0) = "-1" Then
                strTmpArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strTmpArr(0) = "-1" Then
                    strTmpArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If strTmpArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strTmpArr(0) = "-1"
                End If
            End If
            If strTmpArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTmpArr1(0) = "-1"
                strTmpArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTmpArr1(0) = "0"
                strTmpArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnModGLHeadIdMst = strTmpArr1
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and writes ItmVal into every row; an
    ''' empty ItmVal leaves the new column DBNull. Adding a name that already exists throws
    ''' DuplicateNameException, so each name can be added only once per dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim intCount As Integer
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For intCount = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intCount)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above but for the named table; FnApprove uses it to copy
    ''' approval-result columns onto the record table.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal strTblName As String)
        Try
            Dim intCount As Integer
            DSet.Tables(strTblName).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For intCount = 0 To DSet.Tables(strTblName).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(strTblName).Rows(intCount)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the pending-approval record for the current key strScrMVal and display text
    ''' strDispFld, which the caller must have set. For MC an existing record for this menu is
    ''' updated with ModBy and ModDt; when none exists, and for every other tag, one is inserted.
    ''' When _ParentMnuId is set and the parent menu has no record, the parent record is inserted
    ''' first with _ParentXML, and the child only if that succeeds. Insert outcomes other than "-1"
    ''' become "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim strTmpArr(2), strResult As String
            strTmpArr = New String(2) {}
            objUnAuth.FuncInitComp()
            If Oprtn = "MC" Then
                ' Result "0" means no record exists for this menu and key, so one is inserted;
                ' anything else means it exists and is updated.
                strTmpArr = objUnAuth.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                If strTmpArr(0) = "0" Then
                    If _ParentMnuId <> "" Then
                        strTmpArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strTmpArr(0) = "0" Then
                            strTmpArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If strTmpArr(0) = "-1" Then
                                strTmpArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If strTmpArr(0) <> "-1" Then
                                    strTmpArr(0) = "0"
                                End If
                            Else
                                strTmpArr(0) = "0"
                            End If
                        Else
                            strTmpArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If strTmpArr(0) <> "-1" Then
                                strTmpArr(0) = "0"
                            End If
                        End If
                    Else
                        strTmpArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If strTmpArr(0) <> "-1" Then
                            strTmpArr(0) = "0"
                        End If
                    End If
                Else
                    ' The update result is returned as given, without turning other outcomes into
                    ' "0".
                    strTmpArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            Else
                ' Without a parent menu only the child record is inserted.
                If _ParentMnuId <> "" Then
                    strTmpArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                    If strTmpArr(0) = "0" Then
                        strTmpArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                        If strTmpArr(0) = "-1" Then
                            strTmpArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If strTmpArr(0) <> "-1" Then
                                strTmpArr(0) = "0"
                            End If
                        Else
                            strTmpArr(0) = "0"
                        End If
                    Else
                        strTmpArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If strTmpArr(0) <> "-1" Then
                            strTmpArr(0) = "0"
                        End If
                    End If
                Else
                    strTmpArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                    If strTmpArr(0) <> "-1" Then
                        strTmpArr(0) = "0"
                    End If
                End If
            End If

            FnSetUnAuthorize = strTmpArr
        Catch
            Throw
        End Try
    End Function


#End Region


    ''' <summary>
    ''' Approves a pending record in one transaction. objUnAuth.FnApprove returns a code in slot 0:
    ''' "1" gives the stored record XML plus approval values, which go to the master through
    ''' FnAPPMODGLHeadIdMst, after which a product-creation call runs and the pending record is
    ''' deleted. Codes 2 to 5 map to messages P014, P007, V040 and P008, and only 2 counts as
    ''' success. The message for the chosen code is appended, and the commit happens only when slot
    ''' 0 ends as "-1".
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String) As String()
        Try
            Dim intCount As Integer
            Dim tTable As String
            Dim strErrCode As String
            Dim strCrtdBy As String
            Dim dsTmp, ds, dsTemp As New DataSet
            Dim tmp(2), strResult() As String
            Dim strGlHeadID, strGlHeadName, strGlHeadType, strHeadCatg, strPostHead As String
            ' These five values are read before the re-parse; dsOM already holds this same message
            ' because FnSetToDB parsed it, and they are passed to FnInsGLHeadCreateProductMN.
            strGlHeadID = dsOM.Tables("FAS_tGLHead").Rows(0)("GLHeadId")
            strGlHeadName = dsOM.Tables("FAS_tGLHead").Rows(0)("HeadName")
            strGlHeadType = dsOM.Tables("FAS_tGLHead").Rows(0)("HeadType")
            strPostHead = dsOM.Tables("FAS_tGLHead").Rows(0)("PostedHead")
            strHeadCatg = dsOM.Tables("FAS_tGLHead").Rows(0)("HeadCatg")
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            dsTemp = dsOM.Copy
            dsTemp.Tables.Remove("TBLCONTROL")
            dsTemp.Tables.Remove("TBLCONTROLDEF")
            dsTemp.Tables.Remove("TBLOMTASK")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            With objUnAuth
                strResult = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                If strResult(0) = "1" Then
                    ds = objTTDepr.FnXMLToDS(strResult(1), "")
                    ' Column 0 of the result row holds the stored record XML, which replaces dsOM
                    ' and seeds dsTemp.
                    dsTmp = objTTDepr.FnXMLToDS(ds.Tables(0).Rows(0)(0), "")
                    dsOM = dsTmp.Copy
                    dsTemp = dsTmp.Copy
                    dsTemp.Tables.Remove("TBLCONTROLDEF")
                    ' Starting at 1 skips the XML column; with four columns, indexes 1 to 3 become
                    ' string columns on the record table of dsTemp.
                    For intCount = 1 To ds.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsTemp, ds.Tables(0).Columns(intCount).ToString, ds.Tables(0).Rows(0)(intCount), strTName)
                    Next
                    strResult = objDAL.FnAPPMODGLHeadIdMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg))
                    StrErrMsg = strResult(1)
                    If strResult(0) = "-1" Then
                        tmp(0) = objDAL.FnInsGLHeadCreateProductMN(strUnqID, strGlHeadID, strGlHeadName, strGlHeadType, strHeadCatg, strPostHead)
                        ' The pending record is deleted only after the master update succeeds; a
                        ' failed deletion maps to E002 and rolls back the master update as well.
                        strResult = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strResult(0) = "-1" Then
                            strErrCode = "P003"
                        Else
                            strErrCode = "E002"
                        End If
                    End If
                ElseIf strResult(0) = "2" Then
                    strErrCode = "P014"
                    ' Code 2 is reported with P014 but committed as success.
                    strResult(0) = "-1"
                ElseIf strResult(0) = "3" Then
                    strErrCode = "P007"
                ElseIf strResult(0) = "4" Then
                    strErrCode = "V040"
                ElseIf strResult(0) = "5" Then
                    strErrCode = "P008"
                End If
            End With
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objTTDepr.FNReadResource(strErrCode, strLang, "MSG"), "")
            If strResult(0) = "-1" Then
                tmp(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                tmp(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            tmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnApprove = tmp
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects a pending record: objUnAuth.FnReject runs first, and for any result other than "0"
    ''' the master row is modified with the incoming message as is. A final "-1" brings P004 and a
    ''' commit; anything else brings E002 and a rollback.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String) As String()
        Try
            Dim tmp(2) As String
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            tmp = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            If tmp(0) <> "0" Then
                ' The whole incoming XML, control tables included, goes to the data layer, unlike
                ' the insert and modify paths, which strip them.
                tmp = objDAL.FnMODGLHeadIdMst(Xmlstr)
                StrErrMsg = tmp(1)
            End If
            If tmp(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            tmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnReject = tmp
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the current message as a draft in one transaction: with an empty HDU_PK_ID a new draft
    ''' is inserted under this menu and key, otherwise the draft with that key is updated. P005 is
    ''' appended on success and P026 on failure.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String() 'For draft confirm, setting the confirm flag 
        Try
            Dim strTmpArr(2) As String
            Dim strKey As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim strXmlstr As String
            ' The draft stores the whole dsOM, control tables included, so FnFetchHDU can later
            ' restore it as the entire dsOM.
            strXmlstr = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables(strTName).Rows(0)("GLHeadId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("HeadName")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strKey = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            With objDrafts
                If strKey = "" Then
                    strTmpArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXmlstr, strUsrID, strLogDt)
                Else
                    strTmpArr = .FnUpdateDraft(strUnqID, strKey, strDispFld, strXmlstr, strUsrID, strLogDt)
                End If
            End With
            If strTmpArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strTmpArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnSetDraft = strTmpArr
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches the head-detail data for the tree shown at page start and returns it as dataset XML.
    ''' It re-parses the message to set the session fields, including strLang from evUsrBrwLang, and
    ''' opens its own connection, which Finally closes.
    ''' </summary>
    Function GetXMlData(ByVal XMLStr As String) As String
        Dim dsTemp As DataSet = New DataSet
        Dim strTmpArr(2) As String
        Dim dtCrp As DataTable
        Try
            dsTemp.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strLogDtTime
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTmpArr = objDAL.FnFetchHeadDetl(strUnqID)
            dsTemp = objTTDepr.FnXMLToDS(strTmpArr(1), "")
            GetXMlData = dsTemp.GetXml
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Fills the display column DTopLvlHeadId with the HeadName looked up for TopLvlHeadId, using
    ''' the connection that strUnqID names, so it must run while a caller holds that connection
    ''' open, as FnFetchFrmDB does. A failed lookup leaves the column unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim strFldVal() As String
            Dim dsTemp As New DataSet
            strFldVal = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0)("TopLvlHeadId"))
            If strFldVal(0) = "-1" Then
                dsTemp = objTTDepr.FnXMLToDS(strFldVal(1), "")
                dsOM.Tables(strTName).Rows(0)("DTopLvlHeadId") = dsTemp.Tables(0).Rows(0)("HeadName")
            End If

        Catch ex As Exception

            Throw
        End Try

    End Function

End Class
