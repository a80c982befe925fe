' Server-side handler for a task entity screen that reads and saves task records through XML
' messages. Each public entry point unpacks the message into the shared entity collection
' ColnEntVar and the DataSet dsOM, then acts on the operation tag in evOprtnTag. Each returns a
' String array whose element 0 is "-1" on success or another code otherwise, with element 1
' holding the rebuilt message. FnFetchFrmDB sends view tags through FnView to FnFetchDetls or
' FnFetchHDU, and FnSetToDB sends confirm tags through FnConfirm to insert, update, approve or
' reject, and draft tags to FnSetDraft. The private helpers read fields the entry points fill,
' such as strUnqID, strOPRTN, strMnuID and strTName, so they depend on running after one of them.
' Writes run inside a RepeatableRead transaction keyed by strUnqID and commit only when the final
' code is "-1".
Imports System.Data
Imports System.Xml
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL
Imports WELNONOFRW.FRW

Public Class OM_TaskEntity

    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' Business layer that performs key-field validation; its caption and schema properties are
    ''' refreshed from this class before each fetch or save.
    ''' </summary>
    Dim objBL As New WELNONO.FAS.BL.BL_TaskEntity
    ''' <summary>
    ''' Data layer for the task table, used here for select, insert, update and record-status reads.
    ''' </summary>
    Dim objDAL As New WELNONO.FAS.DAL.DAL_TaskEntity

    ''' <summary>
    ''' Connection and transaction manager; every call passes strUnqID, so begin, commit, rollback
    ''' and close all act on the connection opened for the current request.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence generator used by FnGenID to propose a TaskId and by FnSetID to settle it on
    ''' confirm.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Store of pending unauthorised entries, which this class reads, inserts, updates, approves,
    ''' rejects and deletes.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Helper used for DataSet and XML conversion, attribute-format XML and reading resource
    ''' message texts.
    ''' </summary>
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store used by FnSetDraft, by FnFetchHDU for tag G and by the GC path of
    ''' FnSetTaskEntity.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft


    ''' <summary>
    ''' Working DataSet for the current request; every FuncGetXMLString call refills it, the fetch
    ''' helpers rebuild it, and the reply is serialised from it.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables parsed from the message header; read with FnRtnEntColValue, changed with
    ''' FnChngEntColValues, and written back into every reply.
    ''' </summary>
    Dim ColnEntVar() As Collection

    'Public Data declaration
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a fetch or write has started; the Catch blocks roll back only when it holds
    ''' "Y".
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' HDU_PK_ID from the first TBLCONTROLDEF row; an empty value means no draft or unauthorised
    ''' key was sent, and FnFetchHDU then returns "0".
    ''' </summary>
    Dim strKeyID As String
    ''' <summary>
    ''' TaskID of the current record, used as the record key for the unauthorised and draft stores
    ''' and for FnReturnRecStatusEnt.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    ''' <summary>
    ''' Message text returned to the client; FuncAppendMessage adds to it, and after each data-layer
    ''' write it is replaced by that call's element 1.
    ''' </summary>
    Dim StrErrMsg As String

    'Form Specific Declaration
    Dim XMLSchema As String

    ' modification data
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' User ID, menu ID and date-time joined with no separator; for example U1, M5 and T9 give
    ''' U1M5T9, which names the connection and transaction for this request.
    ''' </summary>
    Dim strUnqID As String
    Dim strTName As String
    Dim strBrId As String

    'Attributes for GetListMenu
    Dim dsHeadCode As New DataSet
    Dim drTopLwl() As DataRow
    Dim drAllHdCd() As DataRow
    Dim drLeafChild() As DataRow
    Dim strXML As String
    Dim XMLCaption As String

    Dim xmlDoc As New XmlDocument


    ''' <summary>
    ''' TaskID used for the select, and on NC or GC the value returned by FnSetID, which may differ
    ''' from the one the client sent.
    ''' </summary>
    Dim strTaskID As String
    ''' <summary>
    ''' Branch taken from evBrID, passed to the unauthorised store, the draft store and the
    ''' record-status call.
    ''' </summary>
    Dim strOprBrID As String
    ''' <summary>
    ''' TaskName of the current row, passed as display text when drafts and unauthorised entries are
    ''' written.
    ''' </summary>
    Dim strDispFld As String

    'Lookup Related
    Public Property ScrXmlSchema As String
        Get
            ' Schema passed to every FuncGetXMLString call and copied into objBL, so it has to be
            ' set before any entry point runs.
            ScrXmlSchema = XMLSchema
        End Get
        Set(value As String)
            XMLSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption As String
        Get
            ' Caption XML copied into objBL and read by FnReadCaption when FnSetTaskEntity builds
            ' the P010 message.
            ScrXmlCaption = XMLCaption
        End Get
        Set(value As String)
            XMLCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the message, opens the request connection, then either proposes a new TaskId for tag
    ''' N or hands V, M, H, G and U to FnView. On success it re-parses the result and, except for N,
    ''' overlays the record's send-to-edit flag and last-modified user and date onto the entity
    ''' variables before serialising the reply. The connection is closed in Finally whatever the
    ''' outcome.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            Dim retArr() As String = New String(2) {}
            Dim arrRecStat() As String = New String(2) {}
            ' Fills ColnEntVar and dsOM from the incoming XML; every header value and table read
            ' below comes from these two.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & strMnuID & strLogDtTime

            ' The connection string is read and the connection opened before FnGenID or FnView
            ' runs, because both pass strUnqID to data-layer calls.
            strConn = objBConfg.GetCnStr

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' strTName must be set before FnView runs, since FnFetchDetls and FnFetchHDU index
            ' dsOM by it.
            strTName = "FAS_tTaskEntity"
            ' Common for all functions except Get list function

            strScrMVal = dsOM.Tables(strTName).Rows(0)("TaskID")
            strDispFld = dsOM.Tables(strTName).Rows(0)("TaskName")
            Dim dsRecStat As DataSet
            Select Case strOPRTN
                Case "N" ' New 
                    ' For a new record the TaskId column takes the next sequence value for purpose
                    ' TSK and the header branch; FnSetID checks this value again on confirm and
                    ' may replace it.
                    dsOM.Tables(strTName).Rows(0)("TaskId") = FnGenID(strUnqID, "TSK", strBrId)
                    retArr(0) = "-1"
                    retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ' A tag outside N and these five leaves both elements of retArr empty, so the
                ' block below is skipped and the array is returned as it is.
                Case "V", "M", "H", "G", "U"
                    retArr = FnView(XMLStr)
            End Select
            If retArr(0) = "-1" Then
                ' Re-parses the reply so that ColnEntVar and dsOM hold the fetched record before
                ' the status values are written into them.
                objXMLMsg.FuncGetXMLString(retArr(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                If strOPRTN <> "N" Then
                    dsRecStat = New DataSet
                    ' FnFetchRecStat returns "-1" with XML whose first table's first row carries
                    ' SendToEdit, LstModBy and LstModDt; any other code leaves the entity
                    ' variables as fetched.
                    arrRecStat = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTName).Rows(0)("TaskID"))
                    If arrRecStat(0) = "-1" Then
                        dsRecStat = objTTDepr.FnXMLToDS(arrRecStat(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                retArr(0) = "-1"
                ' The reply is rebuilt after the overlay so the client receives the three changed
                ' entity variables.
                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return retArr

        Catch

            Throw

        Finally
            ' Runs on success and on exception, so the connection opened above is always closed at
            ' the end of the call.
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Parses the message and opens the request connection, then sends confirm tags NC, MC, A, GC
    ''' and R to FnConfirm and draft tags NF and GF to FnSetDraft. AllowOverride is passed unchanged
    ''' down to the data-layer write. Any other tag returns an array with empty elements. The
    ''' connection is closed in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim retArr() As String = New String(2) {}

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            'retrieves the common fields
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strUnqID = strUsrID & strMnuID & strLogDtTime

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Set here because FnConfirm's helpers and FnSetDraft index dsOM by this table name.
            strTName = "FAS_tTaskEntity"
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Modification Tag
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    retArr = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    retArr = FnSetDraft(XMLStr)

            End Select
            Return retArr

        Catch

            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try


    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String) As String()

        Try

        Catch

            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Reads TaskType from the first task row and sets evTASKNAME: "Component" gives OnCompSelect
    ''' and any other value gives OnSPSelect. The same mapping appears in FnFetchDetls and
    ''' FnChkRtnDS. No connection is opened, and element 0 of the reply is always "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String) As String()
        Try

            Dim retArr() As String = New String(2) {}

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Type Changing Event
            strTName = "FAS_tTaskEntity"
            If dsOM.Tables(strTName).Rows(0)("TaskType") = "Component" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "OnCompSelect")
            ElseIf dsOM.Tables(strTName).Rows(0)("TaskType") = "Stored Procedure" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "OnSPSelect")
            Else
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "OnSPSelect")
            End If
            retArr(0) = "-1"
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return retArr
        Catch

            Throw

        End Try
    End Function
    ''' <summary>
    ''' Prepares the first page load by copying evBrID from the header into the OprBrID column of
    ''' the first TBLCONTROL row; no connection is opened and element 0 is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Try

            Dim retArr() As String = New String(2) {}
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID") ' OprBrID
            retArr(0) = "-1"
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retArr
        Catch

            Throw
        End Try
    End Function
    'ListItem Function Declarations
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String

        Try
            ' Both condition collections stay empty, so only purpose selects the list in the
            ' data-layer FnRtnListItem.
            Dim condvalues As New Collection
            Dim condnames As New Collection
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            'retrieves the common fields
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' strUnqID is built here for the list query, but no connection is opened or closed in
            ' this method.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            Select Case purpose
                Case "ACT"
                Case "CY" 'Whenever change the table name or parameter values respective My SP needed to change in this case
            End Select

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, condnames, condvalues)

            ' Unlike the other entry points this returns plain DataSet XML rather than a
            ' two-element message array.
            Return objTTDepr.FnDSToXML(dsOM)

        Catch

            Throw

        End Try

    End Function

#Region "Confirm "
    'Tag C --- Confirm Status

    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Runs key-field validation first; any result other than "0" counts as passing, and then
        ' NC, MC and GC go to FnSetTaskEntity, A to FnApprove and R to FnReject. A "0" result is
        ' returned unchanged. FnView, by contrast, needs exactly "-1".
        Try
            Dim retArr() As String = New String(2) {}
            ' To Resolve the Form Validation Msgs
            'If the form has level1 grid validate mtry grid wise

            retArr = objBL.FnKeyFiledValdtion(XMLStr)
            If retArr(0) <> "0" Then
                Select Case strOPRTN
                    Case "NC", "MC", "GC"
                        retArr = FnSetTaskEntity(XMLStr, AllowOverride)
                    Case "A"
                        retArr = FnApprove(XMLStr, AllowOverride)
                    Case "R"
                        retArr = FnReject(XMLStr, AllowOverride)
                End Select
            End If
            Return retArr
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Opertaions"

    ''' <summary>
    ''' Handles the view tags: V and M must pass key-field validation with "-1" before FnFetchDetls
    ''' reads the record by TaskID, while G, U and H go straight to FnFetchHDU, which works from the
    ''' HDU_PK_ID key instead.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim retArr() As String = New String(2) {}
            ' For all operations(N,G,H,M,U,V) except D ValidateKey fields returns (-1) then fecth else not fetch from the database
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    retArr = objBL.FnKeyFiledValdtion(XMLStr)
                    If retArr(0) = "-1" Then
                        retArr = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    retArr = FnFetchHDU(XMLStr)
            End Select
            Return retArr
        Catch
            Throw
        End Try
    End Function
    'Used 4 fetch
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        ' Reads the task by TaskID and rebuilds dsOM around the fetched row. The control,
        ' control-definition and parameter-grid tables from the message are copied first because
        ' dsOM is replaced. For M, when the select returns "0", the pending unauthorised entry is
        ' loaded instead. Final codes: "-1" passes the reply through, "6" adds P009, and anything
        ' else adds P019 for V or V017 otherwise, with element 0 set to "0".
        Try
            Dim retArr() As String = New String(2) {}
            Dim TaskEntArr() As String = New String(2) {}
            Dim TaskEntDs As New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strTxnFlg = "Y"

            'Declare Tables
            Dim TaskEntMainTbl As New DataTable(strTName)
            Dim TaskEntCtrlTbl As New DataTable("TBLCONTROL")
            Dim TaskEntCtrlDefTbl As New DataTable("TBLCONTROLDEF")

            Dim TaskEntGrdTbl As New DataTable("FAS_tTaskPrmEntity")

            'Copy
            TaskEntMainTbl = dsOM.Tables(strTName).Copy
            ' Copies are taken before dsOM is replaced; a DataTable can belong to only one
            ' DataSet, so Copy is also what lets them be added to the new one.
            TaskEntCtrlTbl = dsOM.Tables("TBLCONTROL").Copy
            TaskEntCtrlDefTbl = dsOM.Tables("TBLCONTROLDEF").Copy

            TaskEntGrdTbl = dsOM.Tables("FAS_tTaskPrmEntity").Copy

            strTaskID = dsOM.Tables(strTName).Rows(0)("TaskID")

            'Select
            TaskEntArr = objDAL.FnTaskEntity_Sel(strUnqID, strOPRTN, strMnuID, strTaskID, "")

            'Assigns Values to tbls
            If TaskEntArr(0) = "-1" Then
                ' The select returns at least two tables: the first is the task row and the rest
                ' describe the record further.
                TaskEntDs = objTTDepr.FnXMLToDS(TaskEntArr(1), "")

                TaskEntMainTbl = New DataTable
                ' The first result table becomes the main table and is renamed to strTName so
                ' later lookups by name still find it.
                TaskEntMainTbl = TaskEntDs.Tables(0).Copy
                TaskEntMainTbl.TableName = strTName

                ' The second result table is renamed ITEMDET and the table named "table" is
                ' removed; what remains in TaskEntDs is stored in TBLCONTROL below.
                TaskEntDs.Tables(1).TableName = "ITEMDET"
                TaskEntDs.Tables.Remove("table")

                ' The new DataSet is assembled as main table, TBLCONTROL, parameter grid and
                ' TBLCONTROLDEF, and named DETAIL.
                dsOM = New DataSet
                dsOM.Tables.Add(TaskEntMainTbl)
                dsOM.Tables.Add(TaskEntCtrlTbl)

                dsOM.Tables.Add(TaskEntGrdTbl)

                dsOM.Tables.Add(TaskEntCtrlDefTbl)
                dsOM.DataSetName = "DETAIL"
                ' The remaining result tables are flattened into attribute-format XML in the first
                ' cell of TBLCONTROL; FnSetTaskEntity and FnReject later parse that same cell back
                ' into a DataSet.
                dsOM.Tables("TBLCONTROL").Rows(0)(0) = objTTDepr.FnXMLInAttrFrmt(TaskEntDs)

                If dsOM.Tables(strTName).Rows(0)("TaskType") = "Component" Then
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "OnCompSelect")
                ElseIf dsOM.Tables(strTName).Rows(0)("TaskType") = "Stored Procedure" Then
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "OnSPSelect")
                Else
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "OnSPSelect")
                End If
                ' Fills the record-status entity variables for this TaskID; FnChkRtnDS makes the
                ' same call with "N","N" as its last two arguments.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                ' The reply is put into element 1 of TaskEntArr so the common check below can copy
                ' it straight into retArr.
                TaskEntArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strOPRTN = "M" And TaskEntArr(0) = "0" Then
                ' strScrMVal is set to the TaskID before the lookup because FnFetchFrmUnAuth and
                ' the later status call both key on it.
                strScrMVal = strTaskID
                TaskEntArr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If TaskEntArr(0) = "-1" Then
                    ' FnChkRtnDS parses the stored message from the first cell and, when it has
                    ' rows, replaces dsOM with it and returns "-1".
                    TaskEntArr = FnChkRtnDS(objTTDepr.FnXMLToDS(TaskEntArr(1), ""), XMLstr, "")
                End If
            End If
            If TaskEntArr(0) = "-1" Then
                retArr(0) = "-1"
                retArr(1) = TaskEntArr(1)
            ElseIf TaskEntArr(0) = "6" Then
                retArr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                retArr(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return retArr
        Catch

            Throw

        End Try

    End Function

    'U,H,G

    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        ' Loads a record by the HDU_PK_ID key: G reads a draft and U reads an unauthorised entry,
        ' both unpacked through FnChkRtnDS, while H runs the task select by key and rebuilds dsOM
        ' as FnFetchDetls does. An empty key sets "0". Whenever the final code is not "-1", G, H
        ' and U append E002 and element 1 is replaced by the re-serialised dsOM, including the
        ' empty-key case.
        Try
            Dim retArr() As String = New String(2) {}
            Dim DrftAcsArr() As String = New String(2) {}
            Dim DrftAcsDs As New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                'Draft
                If strOPRTN = "G" Then
                    DrftAcsArr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If DrftAcsArr(0) = "-1" Then
                        ' FnChkRtnDS decides its extra steps from the field strOPRTN, so the tag
                        ' argument passed here has no effect on them.
                        DrftAcsArr = FnChkRtnDS(objTTDepr.FnXMLToDS(DrftAcsArr(1), ""), XMLstr, strOPRTN)

                    End If
                    'UnAuthorise
                ElseIf strOPRTN = "U" Then
                    DrftAcsArr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If DrftAcsArr(0) = "-1" Then
                        DrftAcsArr = FnChkRtnDS(objTTDepr.FnXMLToDS(DrftAcsArr(1), ""), XMLstr, strOPRTN)
                    End If
                    'Display
                ElseIf strOPRTN = "H" Then
                    'Decalaration Of DataTable
                    Dim TaskEntMainTbl As New DataTable(strTName)
                    Dim TaskEntCtrlTbl As New DataTable("TBLCONTROL")
                    Dim TaskEntCtrlDefTbl As New DataTable("TBLCONTROLDEF")
                    Dim TaskEntGrdTbl As New DataTable("FAS_tTaskPrmEntity")

                    ' The incoming tables are copied before the select, for the same reason as in
                    ' FnFetchDetls: dsOM is about to be replaced.
                    TaskEntMainTbl = dsOM.Tables(strTName).Copy
                    TaskEntCtrlTbl = dsOM.Tables("TBLCONTROL").Copy
                    TaskEntCtrlDefTbl = dsOM.Tables("TBLCONTROLDEF").Copy
                    TaskEntGrdTbl = dsOM.Tables("FAS_tTaskPrmEntity").Copy

                    'Value Assigning to table
                    DrftAcsArr = objDAL.FnTaskEntity_Sel(strUnqID, strOPRTN, strMnuID, "", strKeyID)
                    ' On "-1" the first result table becomes the main table and the rest go into
                    ' TBLCONTROL's first cell, matching the layout FnFetchDetls builds.
                    If DrftAcsArr(0) = "-1" Then
                        DrftAcsDs = objTTDepr.FnXMLToDS(DrftAcsArr(1), "")

                        TaskEntMainTbl = New DataTable
                        TaskEntMainTbl = DrftAcsDs.Tables(0).Copy
                        TaskEntMainTbl.TableName = strTName

                        DrftAcsDs.Tables(1).TableName = "ITEMDET"
                        DrftAcsDs.Tables.Remove("table")

                        dsOM = New DataSet
                        dsOM.Tables.Add(TaskEntMainTbl)
                        dsOM.Tables.Add(TaskEntCtrlTbl)
                        dsOM.Tables.Add(TaskEntGrdTbl)
                        dsOM.Tables.Add(TaskEntCtrlDefTbl)
                        dsOM.DataSetName = "DETAIL"
                        dsOM.Tables("TBLCONTROL").Rows(0)(0) = objTTDepr.FnXMLInAttrFrmt(DrftAcsDs)

                        ' strScrMVal still holds the TaskID set by FnFetchFrmDB from the incoming
                        ' message, not a value from the row just read.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                        DrftAcsArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If
                End If
            Else
                ' With no key nothing is fetched; the "0" here sends the array into the E002
                ' branch below.
                DrftAcsArr(0) = "0"
                DrftAcsArr(1) = XMLstr
            End If
            ' Reached when the store returned no record, FnChkRtnDS found no rows, or the key was
            ' empty; in each case element 0 is not "-1".
            If DrftAcsArr(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                End If
                DrftAcsArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return DrftAcsArr
        Catch

            Throw

        End Try

    End Function

#End Region

#Region "Transactional Functions"

    ''' <summary>
    ''' Writes a new or modified task inside a RepeatableRead transaction. UnAuthDs is dsOM without
    ''' the control and grid tables, and PassDs is parsed from the attribute XML in TBLCONTROL's
    ''' first cell. Audit columns are added to both through FnAssignToDS, then NC and GC insert and
    ''' MC updates. After a successful write, FnChkApprv decides whether an unauthorised entry is
    ''' also stored; the transaction commits only if every step ends with "-1".
    ''' </summary>
    Private Function FnSetTaskEntity(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim retArr() As String = New String(2) {}
            Dim ChkApprovel() As String = New String(2) {}
            Dim TaskEntArr() As String = New String(2) {}

            Dim strCurTaskId As String

            Dim ctrlStr As String
            Dim UnAuthDs As New DataSet
            Dim PassDs As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strCurTaskId = dsOM.Tables(strTName).Rows(0)("TaskId")
            strDispFld = dsOM.Tables(strTName).Rows(0)("TaskName")
            ' Draft key kept for the GC path, which deletes that draft after a successful insert.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' dsOM.Copy keeps dsOM whole for the reply while UnAuthDs is trimmed to the single
            ' table sent to the data layer.
            UnAuthDs = dsOM.Copy
            ' PassDs is built from the attribute-format XML that FnFetchDetls or FnFetchHDU stored
            ' in the first TBLCONTROL cell.
            PassDs = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(0), "")
            UnAuthDs.Tables.Remove("TBLCONTROLDEF")
            UnAuthDs.Tables.Remove("TBLCONTROL")
            UnAuthDs.Tables.Remove("FAS_tTaskPrmEntity")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ChkApprovel = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' With "0" the record is stamped as approved by Auto on the log date, with REJECT
                ' and SENDTOEDIT set to N.
                If ChkApprovel(0) = "0" Then
                    ' Parameter changes for New Confirm
                    FnAssignToDS(UnAuthDs, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(UnAuthDs, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(UnAuthDs, "APPROVE", "Y")
                    FnAssignToDS(UnAuthDs, "REJECT", "N")
                    FnAssignToDS(UnAuthDs, "SENDTOEDIT", "N")


                    FnAssignToDS(PassDs, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(PassDs, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(PassDs, "APPROVE", "Y")
                    FnAssignToDS(PassDs, "REJECT", "N")
                    FnAssignToDS(PassDs, "SENDTOEDIT", "N")
                Else
                    'AuthLevel >0 then
                    ' Parameter changes for New Confirm
                    FnAssignToDS(UnAuthDs, "LSTAPPRVDBY", "")
                    FnAssignToDS(UnAuthDs, "LSTAPPRVDDT", "")
                    FnAssignToDS(UnAuthDs, "APPROVE", "N")
                    FnAssignToDS(UnAuthDs, "REJECT", "")
                    FnAssignToDS(UnAuthDs, "SENDTOEDIT", "Y")

                    FnAssignToDS(PassDs, "LSTAPPRVDBY", "")
                    FnAssignToDS(PassDs, "LSTAPPRVDDT", "")
                    FnAssignToDS(PassDs, "APPROVE", "N")
                    FnAssignToDS(PassDs, "REJECT", "")
                    FnAssignToDS(PassDs, "SENDTOEDIT", "Y")
                End If

                ' Creator and creation date are added only on NC and GC; MC adds the last-modified
                ' pair instead.
                FnAssignToDS(UnAuthDs, "CRTDBY", strUsrID)
                FnAssignToDS(UnAuthDs, "CRTDDT", strLogDt)

                FnAssignToDS(PassDs, "CRTDBY", strUsrID)
                FnAssignToDS(PassDs, "CRTDDT", strLogDt)

                ' PassDs, now carrying the audit columns, is flattened to the attribute string
                ' handed to the insert.
                ctrlStr = objTTDepr.FnXMLInAttrFrmt(PassDs)
                ' Trans Begin

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                ' Flag set straight after the transaction begins so the Catch block knows a
                ' rollback is needed.
                strTxnFlg = "Y"
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    ' FnSetID checks the proposed TaskId against the sequence. If the client sent
                    ' X and the sequence returns Y, both dsOM and UnAuthDs get Y and the P010
                    ' message ends with ": Y"; if it returns X, nothing changes and no message is
                    ' added.
                    strTaskID = FnSetID(strUnqID, strCurTaskId, "TSK", strBrId)
                    If CStr(dsOM.Tables(strTName).Rows(0)("TaskID")) <> strTaskID Then
                        dsOM.Tables(strTName).Rows(0)("TaskId") = strTaskID
                        UnAuthDs.Tables(strTName).Rows(0)("TaskId") = strTaskID
                        ' The TaskId caption is read from XMLCaption and substituted twice into
                        ' the P010 resource text by FnAssgnMsgParam.
                        Dim field As String = TTXMLMessage.clsXMLMessage.FnReadCaption(XMLCaption, strTName, "TaskId")
                        field = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(field & "|" & field, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", field & " : " & strTaskID, "")
                    End If
                End If
                ' Read after any renumbering so the unauthorised entry and draft calls use the
                ' final TaskId.
                strScrMVal = dsOM.Tables(strTName).Rows(0)("TaskId")
                ' UnAuthDs is serialised together with the entity variables as the record message;
                ' AllowOverride is passed as received.
                TaskEntArr = objDAL.FnTaskEntity_Ins(objXMLMsg.FuncSetXMLString(ColnEntVar, UnAuthDs, StrErrMsg), ctrlStr, AllowOverride)
                StrErrMsg = TaskEntArr(1)
                ' After a GC insert succeeds, the draft keyed by strKeyID is deleted in the same
                ' transaction; a "0" from that delete appends P027 and makes the whole transaction
                ' roll back below.
                If strOPRTN = "GC" And TaskEntArr(0) = "-1" Then
                    TaskEntArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If TaskEntArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        ' On a successful delete, element 1 is set back to the insert's messages
                        ' in place of the delete's output.
                        TaskEntArr(1) = StrErrMsg
                    End If
                End If

            ElseIf strOPRTN = "MC" Then
                ' For MC only the last-modified date and user are added before the update; no
                ' approval columns are set.
                FnAssignToDS(UnAuthDs, "LSTMODDT", strLogDt)
                FnAssignToDS(UnAuthDs, "LSTMODBY", strUsrID)

                FnAssignToDS(PassDs, "LSTMODDT", strLogDt)
                FnAssignToDS(PassDs, "LSTMODBY", strUsrID)

                ctrlStr = objTTDepr.FnXMLInAttrFrmt(PassDs)
                ' Trans Begin
                strScrMVal = dsOM.Tables(strTName).Rows(0)("TaskId")
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                ' Flag set once the transaction has begun, so a later exception rolls this update
                ' back.
                strTxnFlg = "Y"

                TaskEntArr = objDAL.FnTaskEntity_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, UnAuthDs, StrErrMsg), ctrlStr, AllowOverride)
                StrErrMsg = TaskEntArr(1)
            End If

            If TaskEntArr(0) = "-1" Then
                StrErrMsg = TaskEntArr(1)
            End If

            ' After a successful write FnChkApprv runs again: "-1" stores the whole dsOM in the
            ' unauthorised store through FnSetUnAuthorize, and any other result is forced to "-1"
            ' so the write still commits.
            If TaskEntArr(0) = "-1" Then
                ' Set In UnAuthorized
                TaskEntArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If TaskEntArr(0) = "-1" Then
                    TaskEntArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If TaskEntArr(0) = "0" Then
                        ' A failed unauthorised insert or update adds E002, and its "0" causes the
                        ' rollback below.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    TaskEntArr(0) = "-1"
                End If
            End If
            ' Commit and rollback both keep the reply built from dsOM, so the client sees any
            ' renumbered TaskId either way.
            If TaskEntArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                retArr(0) = "-1"
                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                retArr(0) = "0"
                retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return retArr

        Catch
            ' Rolls back only when a transaction was flagged; the exception is then rethrown and
            ' FnSetToDB closes the connection.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Unpacks a stored message: DS has one row whose first cell is XML, which is parsed and, if it
    ''' has rows, replaces dsOM wholesale. HDU_PK_ID from the incoming message is saved first and
    ''' written back, so the key the client sent survives the replacement. Record status is
    ''' refreshed for M, U and H, and evTASKNAME is set for M and G. An empty outer DS returns an
    ''' array with empty elements; empty parsed content returns "0".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try

            Dim pDS As New DataSet
            Dim strHDUBPK As String
            Dim retArr() As String = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'Get the BPK here (Because overwriting BPK + ID)
            strHDUBPK = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' Only the first cell of the first row is read; any further rows or columns
                    ' are ignored.
                    Dim DsStr As String = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(DsStr, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet 'If Clear all values
                            dsOM = DS.Copy
                            ' Retain the BPK

                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strHDUBPK
                            retArr(0) = "-1"
                            ' Decided by the field strOPRTN, not by the Oprtn argument.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            If strOPRTN = "M" Or strOPRTN = "G" Then
                                If dsOM.Tables(strTName).Rows(0)("TaskType") = "Component" Then
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "OnCompSelect")
                                ElseIf dsOM.Tables(strTName).Rows(0)("TaskType") = "Stored Procedure" Then
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "OnSPSelect")
                                Else
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "OnSPSelect")
                                End If
                            End If


                            ' The reply is built from the replaced dsOM, so the client receives
                            ' the stored copy of the record.
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            retArr(0) = "0"
                            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        retArr(0) = "0"
                        retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If
                End If
            End If
            Return retArr
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Adds a String column named ItmName to the first table and writes ItmVal into every row; an
    ''' empty ItmVal adds the column but leaves each cell DBNull. Columns.Add raises an exception
    ''' for a name that table already has, so each name can be assigned only once per DataSet. Only
    ''' Tables(0) is touched, so the main table has to be first.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim RowVal As Int32
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For RowVal = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(RowVal)(ItmName) = ItmVal.ToString
                End If
            Next RowVal

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Stores the task message in the unauthorised store under strMnuID and strScrMVal. For MC an
    ''' existing entry is updated with ModBy and ModDt, and a missing one is inserted; every other
    ''' tag inserts. When ParentMnuId is set and the parent has no entry yet, the parent entry is
    ''' inserted first from ParentXML, and the child is inserted only if that succeeds. Each insert
    ''' result other than "-1" is turned into "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim pArr1(2) As String

            Dim pArr2(2) As String

            With objUnAuth
                ' Initialises the unauthorised store before any fetch, insert or update is made
                ' through it.
                .FuncInitComp()

                Select Case Oprtn


                    Case "MC"
                        pArr1 = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                        ' "0" from the fetch means no entry exists yet for this menu and TaskID,
                        ' so one is inserted; any other code leads to the update below.
                        If pArr1(0) = "0" Then ' No Record Present Insert New
                            ' When a parent menu is set, its entry must exist before the child's
                            ' entry is inserted under strMnuID.
                            If _ParentMnuId <> "" Then
                                pArr1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                                If pArr1(0) = "0" Then
                                    pArr2 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                    If pArr2(0) = "-1" Then
                                        pArr2 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                        If pArr2(0) <> "-1" Then pArr2(0) = "0"
                                    Else
                                        pArr2(0) = "0"
                                    End If
                                Else

                                    pArr2 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If pArr2(0) <> "-1" Then pArr2(0) = "0"
                                End If
                            Else

                                pArr2 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If pArr2(0) <> "-1" Then pArr2(0) = "0"

                            End If
                        Else
                            ' An existing entry is updated in place with the new message and the
                            ' modifier and date passed in.
                            pArr2 = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                        End If
                    Case Else
                        ' For tags other than MC the child entry is inserted without first
                        ' checking whether one already exists.
                        If _ParentMnuId <> "" Then
                            pArr1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If pArr1(0) = "0" Then
                                pArr2 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                If pArr2(0) = "-1" Then
                                    pArr2 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If pArr2(0) <> "-1" Then pArr2(0) = "0"
                                Else
                                    pArr2(0) = "0"
                                End If
                            Else
                                pArr2 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If pArr2(0) <> "-1" Then pArr2(0) = "0"
                            End If
                        Else
                            pArr2 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If pArr2(0) <> "-1" Then pArr2(0) = "0"
                        End If
                End Select
            End With
            Return pArr2
        Catch

            Throw
        End Try
    End Function

    'Used For Draft,Reject
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        ' Saves the whole dsOM as a draft inside a transaction: an empty HDU_PK_ID inserts a new
        ' draft for this menu, TaskID and branch, and any other value updates the draft with that
        ' key. "-1" commits and adds P005; anything else rolls back and adds P026.
        Try
            Dim pVal As String = Nothing
            Dim pArr(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft holds dsOM as plain DataSet XML, which FnChkRtnDS later parses back when
            ' tag G loads it.
            Dim strValues As String = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables(strTName).Rows(0)("TaskID")
            strDispFld = dsOM.Tables(strTName).Rows(0)("TaskName")
            'declare the transaction begin
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)

            strTxnFlg = "Y"
            pVal = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                If pVal = "" Then
                    pArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strValues, strUsrID, strLogDt)
                Else
                    pArr = .FnUpdateDraft(strUnqID, pVal, strDispFld, strValues, strUsrID, strLogDt)
                End If
            End With
            If pArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                pArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                objTxn.FuncRollbackTransaction(strUnqID)

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                pArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            Return pArr
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Approves the pending unauthorised entry for this TaskID in one transaction. The store's
    ''' FnApprove returns a code: "1" brings back the stored message and approval columns, the
    ''' stored record is written with FnTaskEntity_UPD and the pending entry is deleted. Codes "2"
    ''' to "5" choose messages P014, P007, V040 and P008, and only "2" also counts as success. For
    ''' "1" the reply is built from the stored record, not the incoming message.
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim retArr() As String = New String(2) {}
            Dim UnAuthDs As New DataSet
            Dim PassDs As New DataSet
            Dim mainDs As New DataSet

            Dim TotDs As New DataSet

            Dim strMsgCode As String = Nothing

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrMVal = dsOM.Tables(strTName).Rows(0)("TaskID")

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            Dim UnAuth() As String = New String(2) {}
            Dim Add As Integer
            With objUnAuth
                UnAuth = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)

                If UnAuth(0) = "1" Then
                    ' TotDs's first row holds the stored message XML in column 0 and the approval
                    ' values in the columns after it.
                    TotDs = objTTDepr.FnXMLToDS(UnAuth(1), "")

                    mainDs = objTTDepr.FnXMLToDS(TotDs.Tables(0).Rows(0)(0), "")
                    ' dsOM is replaced by the stored record so the reply shows the approved
                    ' version.
                    dsOM = mainDs.Copy
                    UnAuthDs = mainDs.Copy
                    PassDs = objTTDepr.FnXMLToDS(mainDs.Tables("TBLCONTROL").Rows(0)(0), "")


                    UnAuthDs.Tables.Remove("TBLCONTROLDEF")
                    UnAuthDs.Tables.Remove("TBLCONTROL")
                    UnAuthDs.Tables.Remove("FAS_tTaskPrmEntity")


                    ' Columns from index 1 on are added to both UnAuthDs and PassDs with their
                    ' values; a TotDs with columns Msg, A and B adds A and B to each.
                    For Add = 1 To TotDs.Tables(0).Columns.Count - 1
                        FnAssignToDS(UnAuthDs, TotDs.Tables(0).Columns(Add).ToString, TotDs.Tables(0).Rows(0)(Add))
                    Next Add
                    For Add = 1 To TotDs.Tables(0).Columns.Count - 1
                        FnAssignToDS(PassDs, TotDs.Tables(0).Columns(Add).ToString, TotDs.Tables(0).Rows(0)(Add))
                    Next Add

                    Dim ctrlStr As String
                    ctrlStr = objTTDepr.FnXMLInAttrFrmt(PassDs)

                    ' The stored record is written as an update with the approval columns
                    ' attached; AllowOverride is passed through.
                    UnAuth = objDAL.FnTaskEntity_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, UnAuthDs, StrErrMsg), ctrlStr, AllowOverride)
                    StrErrMsg = UnAuth(1)

                    If UnAuth(0) = "-1" Then
                        ' The pending entry is deleted only after the update succeeds; P003 is
                        ' used when the delete also returns "-1".
                        UnAuth = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If UnAuth(0) = "-1" Then
                            strMsgCode = "P003"
                        Else
                            strMsgCode = "E002"
                        End If
                    Else
                        strMsgCode = "E002"

                    End If

                ElseIf UnAuth(0) = "2" Then
                    'Sendtoedit
                    strMsgCode = "P014"
                    ' Code "2" is changed to "-1", so this case commits with message P014.
                    UnAuth(0) = "-1"
                ElseIf UnAuth(0) = "3" Then
                    'SelfApprove Error
                    strMsgCode = "P007"
                ElseIf UnAuth(0) = "4" Then
                    'No from User
                    strMsgCode = "V040"
                ElseIf UnAuth(0) = "5" Then
                    strMsgCode = "P008"

                End If
            End With

            ' The chosen message is appended whatever the outcome; the code is decided in the
            ' branches above.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"), "")
            If UnAuth(0) = "-1" Then
                retArr(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                retArr(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return retArr

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Rejects the pending entry: ctrlStr is built from the TBLCONTROL cell, PassDs is dsOM without
    ''' the control and grid tables, and the store's FnReject runs first. Any result other than "0"
    ''' leads to FnTaskEntity_UPD with PassDs. The transaction commits with P004 only when the final
    ''' element 0 is "-1"; otherwise it rolls back with E002.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim retArr() As String = New String(2) {}
            Dim PassDs As New DataSet
            Dim ctrlStr As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrMVal = dsOM.Tables(strTName).Rows(0)("TaskID")

            ' The TBLCONTROL cell is parsed and flattened again, giving the same attribute format
            ' that FnSetTaskEntity passes to the data layer.
            ctrlStr = objTTDepr.FnXMLInAttrFrmt(objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)(0), ""))

            PassDs = dsOM.Copy
            PassDs.Tables.Remove("TBLCONTROL")
            PassDs.Tables.Remove("FAS_tTaskPrmEntity")
            PassDs.Tables.Remove("TBLCONTROLDEF")

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            ' When the reject returns "0", the update is skipped and the "0" leads straight to
            ' E002 and rollback.
            retArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            If retArr(0) <> "0" Then
                retArr = objDAL.FnTaskEntity_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, PassDs, StrErrMsg), ctrlStr, AllowOverride)
                StrErrMsg = retArr(1)
            End If
            If retArr(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return retArr

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence generator for the next value for strPurpose and the branch, parses the
    ''' returned XML and returns the Value column of its first row. When the result has no table or
    ''' no row, the function ends without setting a value and returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Try
            Dim pDs As New DataSet
            Dim ValDs As New DataSet
            Dim RetVal As String
            With objSeqGen
                pDs = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If pDs.Tables.Count > 0 Then
                    If pDs.Tables(0).Rows.Count > 0 Then
                        RetVal = pDs.Tables(0).Rows(0)("Value")
                        FnGenID = RetVal
                        Exit Function
                    End If
                End If
            End With

        Catch

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Sends the proposed ID strCurVal to SetNextValue and reads the first result row: if Changed
    ''' is anything but "0" the sequence's Value is returned, otherwise strCurVal. Proposing X with
    ''' Changed "0" returns X; with Changed "1" and Value Y it returns Y. The first row is indexed
    ''' directly, so an empty result raises an exception here.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim pDs As New DataSet
            Dim ValDs As New DataSet
            Dim RetVal As String
            With objSeqGen
                ValDs = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If ValDs.Tables(0).Rows(0)("Changed") <> "0" Then
                    RetVal = ValDs.Tables(0).Rows(0)("Value")
                Else
                    RetVal = strCurVal
                End If
            End With
            Return RetVal
        Catch

            Throw

        End Try
    End Function

#End Region

    Public Property ParentScrId As String
        Get
            Return _ParentScrId
        End Get
        Set(value As String)
            _ParentScrId = value
        End Set
    End Property
    Dim _ParentScrId As String

    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize first makes sure an unauthorised entry exists under this
    ''' menu for the same TaskID before storing the child's own entry.
    ''' </summary>
    Public Property ParentMnuId As String
        Get
            Return _ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property

    Dim _ParentMnuId As String

    ''' <summary>
    ''' Message stored for the parent entry when FnSetUnAuthorize has to create it; it is read only
    ''' when ParentMnuId is non-empty.
    ''' </summary>
    Public Property ParentXML As String
        Get
            Return _ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property
    Dim _ParentXML As String

End Class
