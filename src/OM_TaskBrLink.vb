' Serves one maintenance screen for links between a branch and a task execution time, keyed by
' BrID and ExecTime. It takes the screen's XML in and returns it rebuilt in a two-element string
' array, where the code treats "-1" in the first element as success and "0" as failure.
' FnFetchFrmDB handles fetch-type operation tags and FnSetToDB handles save-type tags. Each one
' parses the XML into the shared fields ColnEntVar and dsOM, opens a connection keyed by strUnqID,
' dispatches to a private worker, and closes that connection in a Finally block. The workers
' re-parse the same XML, begin and then commit or roll back transactions on that key, and move
' records between the master table, drafts and the unauthorised store. Frequency details travel as
' nested NewDataSet XML, which the workers flatten before saving and FnBuildGrdDetails nests again
' after reading.
Imports System.Xml
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.LOANDPD.DAL
Imports WELNONO.FAS.BL
Imports WELNONO.FAS.DAL

Public Class OM_TaskBrLink

#Region "Global Variables"
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    Dim objBL As New BL_TaskBrLink
    Dim objDAL As New DAL_TaskBrLink
    ''' <summary>
    ''' objTxn holds connections and transactions addressed by a string key; every create, begin,
    ''' commit, rollback and close call in this class passes strUnqID, so that key must be set
    ''' before any of them.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft()
    ''' <summary>
    ''' dsOM and ColnEntVar are overwritten by each FuncGetXMLString call and replaced wholesale by
    ''' the fetch workers, so they reflect only the latest parse; because all per-request values
    ''' live in fields, calls on one instance must not overlap.
    ''' </summary>
    Dim dsOM As DataSet
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Every FNReadResource call in this class reads its message text in this fixed culture.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg is set to "Y" by the workers that begin a transaction, and the Catch blocks roll
    ''' back only when it is "Y"; strKeyID holds the HDU_PK_ID of the draft or unauthorised row
    ''' being worked on.
    ''' </summary>
    Dim strTxnFlg As String, strKeyID As String
    ''' <summary>
    ''' strScrMVal is the record key "BrID|ExecTime"; for example BrID "01" and ExecTime "0930" give
    ''' "01|0930". The unauthorised store, drafts and record-status calls all address the record by
    ''' it.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim strScrID As String
    Dim strLogDtTime As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    ''' <summary>
    ''' strUnqID is strUsrID, strMnuID and strLogDtTime joined with no separator; for example "U7",
    ''' "M12" and "T1" give "U7M12T1". It is the connection key for objTxn and the first argument of
    ''' each data-layer call.
    ''' </summary>
    Dim strUnqID As String
    Dim strTName As String
    Dim strBrId As String
    Dim dsHeadCode As New DataSet
    Dim drTopLwl As DataRow()
    Dim drAllHdCd As DataRow()
    Dim drLeafChild As DataRow()
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New XmlDocument
    Dim strTaskID As String
    ''' <summary>
    ''' strFreq accumulates frequency-detail fragments during the save loops and is also written by
    ''' FnBuildFreqDetXML.
    ''' </summary>
    Dim strFreq As String
    Dim strOprBrID As String
    ''' <summary>
    ''' strDispFld is set to empty before every draft or unauthorised write, so those rows receive
    ''' an empty display field.
    ''' </summary>
    Dim strDispFld As String
    ''' <summary>
    ''' When a parent menu ID is set, FnSetUnAuthorize creates the parent menu's unauthorised entry
    ''' from _ParentXML before the entry for this screen.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    ''' <summary>
    ''' The schema text is handed to each FuncGetXMLString call and copied to objBL by FnFetchFrmDB
    ''' and FnSetToDB.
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
    ''' The caption XML is handed to objBL and read by FnSetTaskSettingTbl to name the TaskId field
    ''' in its duplicate-task message.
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
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' This method fetches a record from Database and Constructs
    ''' the object with the field values from the DB
    ''' </summary>
    ''' <remarks></remarks>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Dim strTskBrID As String, strExecTime As String
        Dim StrArrFrmDB(2) As String
        Dim StrArrRes(2) As String
        Try
            'Get the Field Values From XML String to Instance Variables.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The key must be built before the connection is created, because the Finally block
            ' closes the connection by this same key.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            'Create Dacom Connection
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' objBL validates with its own copy of the schema and caption, so both are passed on
            ' before any validation call.
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            strTName = "FAS_tTaskBrLink"
            ' Row 0 of FAS_tTaskBrLink carries the key; XML without that table or row throws here,
            ' and the Finally block still closes the connection.
            strTskBrID = dsOM.Tables(strTName).Rows(0)("BrID")
            strExecTime = dsOM.Tables(strTName).Rows(0)("ExecTime")

            ' strScrMVal is set here, before dispatch, and that is the value FnFetchHDU later
            ' passes to FnReturnRecStatusEnt for tag H.
            strScrMVal = strTskBrID & "|" & strExecTime
            strDispFld = ""
            ' Tag "N" only validates the key fields, while the view tags go through FnView. For
            ' any other tag StrArrRes keeps its empty elements, fails the "-1" test below, and is
            ' returned as it is.
            Select Case strOPRTN
                Case "N"
                    StrArrRes = objBL.FnKeyFiledValdtion(XMLStr)
                Case "V", "M", "H", "G", "U"
                    StrArrRes = FnView(XMLStr)
            End Select
            ' The worker returns new XML in element 1, so it is parsed back into ColnEntVar and
            ' dsOM before the description and status fields are added and the XML is rebuilt.
            If StrArrRes(0) = "-1" Then
                objXMLMsg.FuncGetXMLString(StrArrRes(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                FnAssignDescrFlds()
                If strOPRTN <> "N" Then
                    Dim DS As New DataSet
                    ' Fetch the modification status of the present record
                    StrArrFrmDB = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("ExecTime"))
                    If StrArrFrmDB(0) = "-1" Then
                        DS = objTTDepr.FnXMLToDS(StrArrFrmDB(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DS.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DS.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DS.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                ' Once the worker has succeeded, the result is reported as success even when the
                ' status lookup did not return "-1".
                StrArrRes(0) = "-1"
                StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchFrmDB = StrArrRes ' Return to Calling Fn
        Catch
            Throw
        Finally
            ' This runs on success and on exception alike, so the connection opened above is
            ' released on every path.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Save/Modify the record to Database with Field values. The Field data are set into object
    ''' by calling this function before calling this function. The AllowOverride allow to
    ''' overwrite the changes by other user
    ''' </summary>
    ''' <remarks></remarks>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Dim StrArrRes(2) As String
        Try
            ' This is the same parse as in FnFetchFrmDB; the chosen worker parses XMLStr again
            ' itself.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strUnqID = strUsrID & strMnuID & strLogDtTime
            'Create Dacom Connection
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            strTName = "FAS_tTaskBrLink"
            'Main Table is treated as Entity in XML Spec
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    StrArrRes = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    StrArrRes = FnSetDraft(XMLStr)
            End Select
            FnSetToDB = StrArrRes ' Return to Calling Fn
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Delete is not supported for this screen; the method performs no operation
    ''' </summary>
    ''' <remarks></remarks>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String) As String()
        ' The Try body is empty, so the function returns Nothing to its caller.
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
    ''' This method is called from the UI Control Events like Button Click, Change Event etc.
    ''' </summary>
    ''' <param name="XMLStr">XML String Repsesenting the Field values on the UI</param>
    ''' <param name="Ctrl">Control ID which generates the Events</param>
    ''' <param name="EventName">Event Name like OnClick,OnChange etc</param>
    ''' <returns>XML String</returns>
    ''' <remarks></remarks>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, _
                                                ByVal EventName As String) As String()
        Dim StrArrRes(2) As String
        Dim StrScript As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Only the BTNFrequency control triggers any work; every other control, whatever the
            ' event name, gets the parsed XML back with "-1".
            If Ctrl = "BTNFrequency" Then
                ' Angle brackets are written as &lt; and &gt; so the script travels as text in
                ' evOMSplValue inside the returned XML. The script passes HDNFreqDet and the
                ' visible text of the selected CBOExecTime option to TskSchldr.aspx, and writes
                ' the dialog result back into HDNFreqDet.
                StrScript = "&lt;script language='javascript'&gt; " & _
                    "var objschld=new Object();" & _
                    "var objarg=new Object();" & _
                    "objarg.str='Time';" & _
                    "objarg.str1=document.getElementById('HDNFreqDet').value;" & _
                    "objarg.str2=document.getElementById('CBOExecTime').options[document.getElementById('CBOExecTime').selectedIndex].innerText;" & _
                    "if(objarg.str!=''){" & _
                    "objschld=window.showModalDialog('TskSchldr.aspx',objarg, 'dialogHeight: 350px; dialogWidth: 490px;edge: Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');" & _
                    "}else { " & _
                    "alert('Enter Task Name');" & _
                    "}" & _
                    "document.getElementById('HDNFreqDet').value=objschld.str;" & _
                    "&lt;/script&gt;"

                objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", StrScript)
            End If
            ' Success is reported unconditionally, and EventName is not consulted.
            StrArrRes(0) = "-1"
            StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnCallFrmUIEvent = StrArrRes

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' This Function Initializes the Page Field values at click of BTNAdd
    ''' and set them in XML Format and calls Javascript fnInit
    ''' </summary>
    ''' <param name="XMLStr">XML Sttring Repsenting the Field values on UI</param>
    ''' <returns>String() to Javasript fnInit</returns>
    ''' <remarks></remarks>
    Public Function FnInitPage(ByVal XMLStr As String) As String()

        Dim StrArrRes(2) As String
        Try
            ' A fresh DataSet is used for parsing so that no tables from an earlier call remain in
            ' dsOM.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The branch key comes from evBrId and TBLCONTROL's OprBrID from evBrID; both tables
            ' need a row 0 in the incoming XML, or this line throws.
            dsOM.Tables("FAS_tTaskBrLink").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID") '---branch
            StrArrRes(0) = "-1"
            StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnInitPage = StrArrRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' This Method fetches the Values of the Given List Type
    ''' </summary>
    ''' <param name="Purpose">List Type like CON for Description List Like GL Desc List</param>
    ''' <param name="xmlstr">The XML String Which Contains the Control Variables</param>
    ''' <returns>A XML String Which Contains the List Items</returns>
    ''' <remarks></remarks>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Dim objParam As Collection
        Dim ColList As Collection
        Try
            objParam = New Collection
            ColList = New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Unlike the other public methods, no connection is created under strUnqID here; the
            ' list lookup receives the key only as an argument.
            strUnqID = strUsrID & strMnuID & strLogDtTime

            Select Case purpose
                Case "FREQ"
            End Select

            ' ColList and objParam go in empty, so the lookup is driven by purpose alone; the
            ' returned DataSet replaces dsOM and is sent back as XML.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColList, objParam)
            Return objTTDepr.FnDSToXML(dsOM)

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' This method Identifies if the Call from Form Load or User Define specific function
    ''' based the operation it calls specific function 
    ''' </summary>
    ''' <param name="XMLStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FnView(ByVal XMLStr As String) As String()
        Dim StrArrRes(2) As String
        Try
            ' The XML is re-parsed so that dsOM holds this request's tables before the key
            ' validation and fetch.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' V and M fetch the master record only after key validation returns "-1". G, U and H
            ' load from drafts, the unauthorised store or the master table by HDU_PK_ID, without
            ' key validation. Any other tag leaves the result empty.
            Select Case strOPRTN
                Case "V", "M"
                    StrArrRes = objBL.FnKeyFiledValdtion(XMLStr)
                    If StrArrRes(0) = "-1" Then
                        ' If no validation from key field function then Fetch Record specified by Key Fields values
                        StrArrRes = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    StrArrRes = FnFetchHDU(XMLStr)
            End Select
            FnView = StrArrRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Method will be called on click of Confirm Button and method will identify the operation
    ''' and will call the user define specific function
    ''' </summary>
    ''' <param name="XMLStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim StrArrRes(2) As String
        Try
            'Validate the primary key fields
            StrArrRes = objBL.FnKeyFiledValdtion(XMLStr)
            ' Any code except "0" continues. This differs from the "-1" test in FnFetchFrmDB, so a
            ' validation result other than "0" and "-1" also proceeds to the save.
            If StrArrRes(0) <> "0" Then
                Select Case strOPRTN
                    Case "NC", "MC", "GC" ' If no validation from key field function then New Confirm or Modify Confirm
                        StrArrRes = FnSetTaskSettingTbl(XMLStr, AllowOverride)
                    Case "A" ' If authorise call the authorise function
                        StrArrRes = FnApprove(XMLStr, AllowOverride)
                    Case "R" ' Reject
                        StrArrRes = FnReject(XMLStr, AllowOverride)
                End Select
            End If
            FnConfirm = StrArrRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves a new or modified link. It flattens the frequency XML, checks for a clashing task, and
    ''' writes the master row with audit columns inside a transaction. For GC it deletes the source
    ''' draft, it queues the record as unauthorised when FnChkApprv asks for it, and it commits only
    ''' when every step returned "-1".
    ''' </summary>
    Private Function FnSetTaskSettingTbl(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim StrArrPrev(2) As String
        Dim StrArrRes(2) As String
        Dim StrArrChk(2) As String
        Dim strFreqMst As String
        Dim FreqDet As String
        Try
            Dim DSPrev As New DataSet, DS As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'Key value for Schedule Management 
            ' BranchID |  ExecTime

            strScrMVal = dsOM.Tables(strTName).Rows(0)("BrID") + "|"
            ' Here + joins the two string values into the same "BrID|ExecTime" form built in
            ' FnFetchFrmDB.
            strScrMVal = strScrMVal + dsOM.Tables(strTName).Rows(0)("ExecTime")
            strDispFld = ""
            ' The draft id carried in TBLCONTROLDEF; GC uses it to delete the draft after the
            ' insert.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' DSPrev is a copy, so the audit columns and table removals below leave dsOM, which is
            ' returned to the screen, unchanged.
            DSPrev = dsOM.Copy
            strFreq = ""
            ' Column 0 of TBLCONTROL's first row carries the frequency master XML; each of its
            ' rows has a FreqDet column holding its own NewDataSet document.
            strFreqMst = dsOM.Tables("TBLCONTROL").Rows(0)(0)
            Dim DSFreq As New DataSet
            DSFreq = objTTDepr.FnXMLToDS(strFreqMst, "")
            If DSFreq.Tables.Count > 0 Then
                If DSFreq.Tables(0).Rows.Count > 0 Then
                    Dim inti As Integer
                    For inti = 0 To DSFreq.Tables(0).Rows.Count - 1


                        ' Each row's nested XML is taken out and its FreqDet cleared, so the
                        ' master XML sent on carries no nested documents. For example, rows
                        ' holding <NewDataSet><ITEMDET>a</ITEMDET></NewDataSet> and
                        ' <NewDataSet><ITEMDET>b</ITEMDET></NewDataSet> end as FreqDet
                        ' <NewDataSet><ITEMDET>a</ITEMDET><ITEMDET>b</ITEMDET></NewDataSet>.
                        FreqDet = DSFreq.Tables(0).Rows(inti)("FreqDet")
                        DSFreq.Tables(0).Rows(inti)("FreqDet") = ""
                        ' strFreq is read before FnBuildFreqDetXML overwrites it, because Visual
                        ' Basic evaluates the left operand of & first. The result is the earlier
                        ' text followed by this row's fragment, and reversing the operands would
                        ' drop every earlier row. strFreq is a class field and is cleared before
                        ' this loop, so it holds only the rows of this call.
                        strFreq = strFreq & FnBuildFreqDetXML(FreqDet)
                    Next
                End If
            End If

            strFreqMst = objTTDepr.FnDSToXML(DSFreq)
            ' With no frequency rows, this becomes an empty NewDataSet element.
            FreqDet = "<NewDataSet>" & strFreq & "</NewDataSet>"

            ' FnAssignToDS works on Tables(0), so the control tables are removed first; the audit
            ' columns then go to the first remaining table, and that table is what the data layer
            ' receives.
            DSPrev.Tables.Remove("TBLCONTROLDEF")
            DSPrev.Tables.Remove("TBLCONTROL")

            ' FnChkTasks receives the flattened master XML. Only "-1" lets the save go ahead;
            ' anything else produces the V002 message naming the TaskId caption, with no write.
            StrArrPrev(0) = objDAL.FnChkTasks(strUnqID, strFreqMst)

            If StrArrPrev(0) = "-1" Then
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    ' When FnChkApprv returns "0", the new row is stored as approved by "Auto" on
                    ' the login date; otherwise it is stored unapproved with SendToEdit "Y".
                    StrArrChk = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If StrArrChk(0) = "0" Then

                        FnAssignToDS(DSPrev, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(DSPrev, "LSTAPPRVDDT", strLogDt)
                        FnAssignToDS(DSPrev, "APPROVE", "Y")
                        FnAssignToDS(DSPrev, "REJECT", "N")
                        FnAssignToDS(DSPrev, "SENDTOEDIT", "N")
                    Else
                        ' FnAssignToDS skips empty values, so LSTAPPRVDBY, LSTAPPRVDDT and REJECT
                        ' are added as columns but left null in the row.
                        FnAssignToDS(DSPrev, "LSTAPPRVDBY", "")
                        FnAssignToDS(DSPrev, "LSTAPPRVDDT", "")
                        FnAssignToDS(DSPrev, "APPROVE", "N")
                        FnAssignToDS(DSPrev, "REJECT", "")
                        FnAssignToDS(DSPrev, "SENDTOEDIT", "Y")
                    End If

                    FnAssignToDS(DSPrev, "CRTDBY", strUsrID)
                    FnAssignToDS(DSPrev, "CRTDDT", strLogDt)
                    ' The transaction begins only after the DataSet is prepared, so the steps
                    ' above never need a rollback; from here on strTxnFlg lets the Catch block
                    ' roll back.
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DA_TXNISOLATIONREADCOMMITED)
                    strTxnFlg = "Y"
                    StrArrPrev = objDAL.FnTaskBrLink_Ins(objXMLMsg.FuncSetXMLString(ColnEntVar, DSPrev, StrErrMsg), strFreqMst, FreqDet, AllowOverride)
                    StrErrMsg = StrArrPrev(1)
                    ' A draft confirm removes the draft it came from inside the same transaction.
                    ' If that delete fails, P027 is appended and element 0 stays "0", so the
                    ' insert is rolled back below.
                    If strOPRTN = "GC" And StrArrPrev(0) = "-1" Then
                        StrArrPrev = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If StrArrPrev(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            StrArrPrev(1) = StrErrMsg
                        End If
                    End If

                ElseIf strOPRTN = "MC" Then
                    ' A modify confirm adds only the last-modified date and user before updating
                    ' the existing row.
                    FnAssignToDS(DSPrev, "LSTMODDT", strLogDt)
                    FnAssignToDS(DSPrev, "LSTMODBY", strUsrID)

                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DA_TXNISOLATIONREADCOMMITED)
                    strTxnFlg = "Y"
                    StrArrPrev = objDAL.FnTaskBrLink_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, DSPrev, StrErrMsg), strFreqMst, FreqDet, AllowOverride)
                    StrErrMsg = StrArrPrev(1)
                End If
            Else
                Dim strTaskName As String, strResource As String, strParameter As String
                strTaskName = clsXMLMessage.FnReadCaption(XMLCaption, "FAS_tTaskBrLink", "TaskId")
                strResource = objTTDepr.FNReadResource("V002", strLang, "MSG")
                strParameter = clsXMLMessage.FnAssgnMsgParam(strTaskName, strResource)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strParameter, "")
            End If
            ' On success, the data layer's message text becomes the message that goes back to the
            ' screen.
            If StrArrPrev(0) = "-1" Then
                StrErrMsg = StrArrPrev(1)
            End If

            If StrArrPrev(0) = "-1" Then
                ' When FnChkApprv returns "-1", the full dsOM, control tables included, is written
                ' to the unauthorised store, with the login date and user as modification date and
                ' modifier. Any other result is turned into "-1", so the save still commits.
                StrArrPrev = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrArrPrev(0) = "-1" Then
                    StrArrPrev = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If StrArrPrev(0) = "0" Then
                        ' Err009 is appended when that write returns "0", and the whole save is
                        ' then rolled back.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strLang, "MSG"), "")
                    End If
                Else
                    StrArrPrev(0) = "-1"
                End If
            End If
            ' Commit and rollback act on one transaction key, so the master write, the draft
            ' delete and the unauthorised write succeed or fail together; both paths return the
            ' re-serialised dsOM with the accumulated messages.
            If StrArrPrev(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)

                StrArrRes(0) = "-1"
                StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrArrRes(0) = "0"
                StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            FnSetTaskSettingTbl = StrArrRes
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Function would be called to Authorise record.
    ''' Takes care of Insert or Update. 
    ''' </summary>
    ''' <param name="Xmlstr">Current values from UI</param>
    ''' <returns>return value from Data Access Layer</returns>
    ''' <remarks>Updates previous values on table if approved</remarks>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim DS As New DataSet, JointPrevDs As New DataSet
        Dim JointDS As New DataSet, UnAuthDS As New DataSet
        Dim StrArrPrev(2) As String
        Dim StrArrRes(2) As String
        Dim strResourceID As String
        Dim strFreqMst As String
        Dim FreqDet As String
        Dim j As Integer
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'Key value for Schedule Management 
            ' BranchID |  ExecTime

            strScrMVal = dsOM.Tables(strTName).Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables(strTName).Rows(0).Item("ExecTime")
            ' The transaction starts before objUnAuth.FnApprove, so its changes, the master update
            ' and the removal of the pending entry commit or roll back together.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DA_TXNISOLATIONREADCOMMITED)
            strTxnFlg = "Y"
            StrArrPrev = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
            ' Code "1" runs the full approval. "2" reports P014 and is forced to "-1" so that the
            ' transaction commits. "3", "4" and "5" map to P007, V040 and P008 and roll back.
            If StrArrPrev(0) = "1" Then
                'Fetch unauthorise table where are stored previous value
                UnAuthDS = objTTDepr.FnXMLToDS(StrArrPrev(1), "")
                'prev record convert xml to ds
                DS = objTTDepr.FnXMLToDS(UnAuthDS.Tables(0).Rows(0)(0), "")

                ' JointDS starts from the approver's current screen values, and the frequency XML
                ' is flattened the same way as in FnSetTaskSettingTbl.
                JointDS = dsOM.Copy
                strFreq = ""
                strFreqMst = dsOM.Tables("TBLCONTROL").Rows(0)(0)
                Dim DSFreq As New DataSet
                DSFreq = objTTDepr.FnXMLToDS(strFreqMst, "")
                If DSFreq.Tables.Count > 0 Then
                    If DSFreq.Tables(0).Rows.Count > 0 Then
                        Dim inti As Integer
                        For inti = 0 To DSFreq.Tables(0).Rows.Count - 1


                            FreqDet = DSFreq.Tables(0).Rows(inti)("FreqDet")
                            DSFreq.Tables(0).Rows(inti)("FreqDet") = ""
                            strFreq = strFreq & FnBuildFreqDetXML(FreqDet)
                        Next
                    End If
                End If

                strFreqMst = objTTDepr.FnDSToXML(DSFreq)
                FreqDet = "<NewDataSet>" & strFreq & "</NewDataSet>"

                JointDS.Tables.Remove("TBLCONTROLDEF")
                JointDS.Tables.Remove("TBLCONTROL")

                'copy each column of the unauthorised row into JointDs    
                For j = 1 To UnAuthDS.Tables(0).Columns.Count() - 1
                    ' Every column of the pending row except the first is added to JointDS's first
                    ' table with its value. FnAssignToDS adds a new column each time, so a name
                    ' already present there throws and the Catch block rolls back, while empty
                    ' values stay null.
                    FnAssignToDS(JointDS, UnAuthDS.Tables(0).Columns(j).ToString(), UnAuthDS.Tables(0).Rows(0)(j))
                Next

                ' The update carries the merged row and the flattened frequency XML. The pending
                ' entry is deleted only after the update succeeds, and P003 is reported only when
                ' both calls returned "-1"; otherwise E001 is reported.
                StrArrPrev = objDAL.FnTaskBrLink_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, JointDS, StrErrMsg), strFreqMst, FreqDet, AllowOverride)
                StrErrMsg = StrArrPrev(1)
                If StrArrPrev(0) = "-1" Then
                    'If successfully updated then delete from unauthorise table
                    StrArrPrev = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If StrArrPrev(0) = "-1" Then
                        strResourceID = "P003"
                    Else
                        strResourceID = "E001"
                    End If
                Else
                    strResourceID = "E001"
                End If
            ElseIf StrArrPrev(0) = "2" Then
                strResourceID = "P014"
                StrArrPrev(0) = "-1"
            ElseIf StrArrPrev(0) = "3" Then
                strResourceID = "P007"
            ElseIf StrArrPrev(0) = "4" Then
                strResourceID = "V040"
            ElseIf StrArrPrev(0) = "5" Then
                strResourceID = "P008"
            End If

            ' One process message is appended for whichever code was returned; the reply is built
            ' from dsOM rather than JointDS, so the screen sees its own values with the message.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResourceID, "PROCESS", objTTDepr.FNReadResource(strResourceID, strLang, "MSG"), "")
            'If StrArrPrev is equal to -1 then complete the transaction and set the XmlString 
            If StrArrPrev(0) = "-1" Then
                StrArrRes(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                'If StrArrPrev is other then -1 then RollBack the transaction and error message

                StrArrRes(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)


            FnApprove = StrArrRes
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Function would be called to reject the records
    ''' </summary>
    ''' <param name="Xmlstr">Current values from the UI</param>
    ''' <returns>returns success failure status</returns>
    ''' <remarks></remarks>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim StrArrPrev(2) As String
        Dim DS As New DataSet, DSPrev As New DataSet

        Dim strFreqMst As String
        Dim FreqDet As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'Key value for Schedule Management 
            ' BranchID |  ExecTime
            strScrMVal = dsOM.Tables(strTName).Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables(strTName).Rows(0).Item("ExecTime")
            strFreqMst = dsOM.Tables("TBLCONTROL").Rows(0)(0)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DA_TXNISOLATIONREADCOMMITED)
            strTxnFlg = "Y"

            ' objUnAuth.FnReject runs first inside the transaction; when it returns "0", no master
            ' update happens and E002 is reported.
            StrArrPrev = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            ' The frequency XML is flattened exactly as in FnSetTaskSettingTbl, and the control
            ' tables are removed from the copy.
            DSPrev = dsOM.Copy
            strFreq = ""
            strFreqMst = dsOM.Tables("TBLCONTROL").Rows(0)(0)
            Dim DSFreq As New DataSet
            DSFreq = objTTDepr.FnXMLToDS(strFreqMst, "")
            If DSFreq.Tables.Count > 0 Then
                If DSFreq.Tables(0).Rows.Count > 0 Then
                    Dim inti As Integer
                    For inti = 0 To DSFreq.Tables(0).Rows.Count - 1


                        FreqDet = DSFreq.Tables(0).Rows(inti)("FreqDet")
                        DSFreq.Tables(0).Rows(inti)("FreqDet") = ""
                        strFreq = strFreq & FnBuildFreqDetXML(FreqDet)
                    Next
                End If
            End If

            strFreqMst = objTTDepr.FnDSToXML(DSFreq)
            FreqDet = "<NewDataSet>" & strFreq & "</NewDataSet>"

            DSPrev.Tables.Remove("TBLCONTROLDEF")
            DSPrev.Tables.Remove("TBLCONTROL")

            ' For any other status, the master row is rewritten from the current screen values,
            ' and that update's result decides between commit with P004 and rollback with E002.
            If StrArrPrev(0) <> "0" Then
                StrArrPrev = objDAL.FnTaskBrLink_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, DSPrev, StrErrMsg), strFreqMst, FreqDet, AllowOverride)
                StrErrMsg = StrArrPrev(1)
            End If

            If StrArrPrev(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            ' Element 0 keeps the status that decided commit or rollback, and element 1 becomes
            ' the rebuilt screen XML.
            StrArrPrev(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            FnReject = StrArrPrev
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Function will bring the selected row based on the primary key fields
    ''' </summary>
    ''' <param name="XMLstr">Primary key fields</param>
    ''' <returns>If row is succesfully fetched strArrres(1)= Current XML string else strArrres(0)=0 will be returned</returns>
    ''' <remarks></remarks>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()

        Dim dsSelect As DataSet
        Dim dtSelect As DataTable, dtSelectHead As DataTable, dtSelectGrid As DataTable
        Dim strTskBrID As String, strExecTime As String
        Dim StrArrValValue(2) As String
        Dim StrArrRes(2) As String
        Dim strGridValue As String

        Try
            dsSelect = New DataSet
            dtSelect = New DataTable(strTName)
            dtSelectHead = New DataTable("TBLCONTROL")
            dtSelectGrid = New DataTable("TBLCONTROLDEF")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The read runs inside a transaction on the same key, and strTxnFlg is set for the
            ' Catch handlers.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DA_TXNISOLATIONREADCOMMITED)
            strTxnFlg = "Y"
            ' Copies of the incoming tables are kept because dsOM is replaced below; the two
            ' control tables are reused unchanged, and only the main row comes from the database.
            dtSelect = dsOM.Tables(strTName).Copy

            dtSelectHead = dsOM.Tables("TBLCONTROL").Copy

            dtSelectGrid = dsOM.Tables("TBLCONTROLDEF").Copy
            strTskBrID = dsOM.Tables(strTName).Rows(0)("BrID")
            strExecTime = dsOM.Tables(strTName).Rows(0)("ExecTime")
            strScrMVal = strTskBrID & "|" & strExecTime

            ' The select uses the operation tag, menu, BrID and ExecTime with an empty key id;
            ' "-1" means a master row was returned.
            StrArrValValue = objDAL.FnTaskBrLink_Sel(strUnqID, strOPRTN, strMnuID, strTskBrID, strExecTime, "")

            If StrArrValValue(0) = "-1" Then
                dsSelect = objTTDepr.FnXMLToDS(StrArrValValue(1), "")
                ' The result holds the main row in its first table and frequency rows in table1
                ' and table2, which FnBuildGrdDetails nests into one XML for the grid.
                strGridValue = FnBuildGrdDetails(dsSelect)
                dtSelect = New DataTable
                dtSelect = dsSelect.Tables(0).Copy
                dtSelect.TableName = strTName

                dsOM = New DataSet
                dsOM.Tables.Add(dtSelect)
                dsOM.Tables.Add(dtSelectHead)
                dsOM.Tables.Add(dtSelectGrid)
                ' dsOM is rebuilt as DETAIL, with the database row first, then TBLCONTROL, then
                ' TBLCONTROLDEF.
                dsOM.DataSetName = "DETAIL"

                ' The grid XML replaces the first cell of TBLCONTROL, the same cell from which the
                ' save workers read the frequency master XML.
                dsOM.Tables("TBLCONTROL").Rows(0)(0) = strGridValue
                ' FnReturnRecStatusEnt fills the record-status entries in ColnEntVar for this key,
                ' with flags "Y" and "N", before the XML is rebuilt.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                StrArrValValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ElseIf strOPRTN = "M" And StrArrValValue(0) = "0" Then

                ' A modify on a key that returned "0" from the master select looks for a pending
                ' unauthorised entry under the same key instead.
                strScrMVal = strTskBrID & "|" & strExecTime
                StrArrValValue = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If StrArrValValue(0) = "-1" Then
                    StrArrValValue = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrValValue(1), ""), XMLstr, "")
                End If
            End If

            ' "-1" returns the loaded XML and "6" gives P009; anything else gives P019 for view
            ' and V017 otherwise. The message paths rebuild the XML from whatever dsOM then holds.
            If StrArrValValue(0) = "-1" Then
                StrArrRes(0) = "-1"
                StrArrRes(1) = StrArrValValue(1)
            ElseIf StrArrValValue(0) = "6" Then
                StrArrRes(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                StrArrRes(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnFetchDetls = StrArrRes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Function returns the data from drafts or unauthorised table
    ''' </summary>
    ''' <param name="XMLstr">used to fetch the data which is already saved of drafts or unauthoirsed table based on Unique id</param>
    ''' <returns>If there is no value for drafts or unauthorised table then string(1) =XmlString will be sent distinguished based on strArrRes(0)</returns>
    ''' <remarks></remarks>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Dim dtHelpGrid As DataTable, dtHelp As DataTable, dtHelpHead As DataTable
        Dim dsHelp As DataSet
        Dim strGridValue As String


        Dim StrArrValValue(2) As String
        Dim StrArrResValue(2) As String
        Try
            dsHelp = New DataSet
            dtHelp = New DataTable(strTName)
            dtHelpHead = New DataTable("TBLCONTROL")
            dtHelpGrid = New DataTable("TBLCONTROLDEF")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' HDU_PK_ID in TBLCONTROLDEF names the draft, pending entry or master row to load; an
            ' empty id skips every lookup and returns "0" with the request XML.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then 'fetch the data from draft table
                    ' Draft content is stored as a whole XML snapshot, so FnChkRtnDS unpacks it
                    ' and keeps the request's HDU_PK_ID; the U branch works the same way.
                    StrArrValValue = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If (StrArrValValue(0) = "-1") Then
                        StrArrValValue = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrValValue(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then 'fetch the data from unauthorise table
                    StrArrValValue = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If (StrArrValValue(0) = "-1") Then
                        StrArrValValue = FnChkRtnDS(objTTDepr.FnXMLToDS(StrArrValValue(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then 'read from  Master Table
                    ' As in FnFetchDetls, the control tables are copied before dsOM is replaced;
                    ' here the master row is selected by key id alone.
                    dtHelp = dsOM.Tables(strTName).Copy
                    dtHelpHead = dsOM.Tables("TBLCONTROL").Copy
                    dtHelpGrid = dsOM.Tables("TBLCONTROLDEF").Copy

                    StrArrValValue = objDAL.FnTaskBrLink_Sel(strUnqID, strOPRTN, strMnuID, "", "", strKeyID)

                    If StrArrValValue(0) = "-1" Then
                        dsHelp = objTTDepr.FnXMLToDS(StrArrValValue(1), "")
                        strGridValue = FnBuildGrdDetails(dsHelp)
                        dtHelp = New DataTable
                        dtHelp = dsHelp.Tables(0).Copy
                        dtHelp.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtHelp)
                        dsOM.Tables.Add(dtHelpHead)
                        dsOM.Tables.Add(dtHelpGrid)
                        dsOM.DataSetName = "DETAIL"
                        dsOM.Tables("TBLCONTROL").Rows(0)(0) = strGridValue
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                        StrArrValValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            Else
                StrArrValValue(0) = "0"
                StrArrValValue(1) = XMLstr
            End If
            ' Each of G, H and U reports E002 on any result other than "-1", and the reply is
            ' rebuilt from whatever dsOM holds at that point.
            If StrArrValValue(0) <> "-1" Then


                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                End If
                StrArrValValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            FnFetchHDU = StrArrValValue
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Function will be called to assign the data to DataSet
    ''' </summary>
    ''' <param name="Xmlstr"> Current values from UI</param>
    ''' <returns>If successful returns success code else error code and error message</returns>
    ''' <remarks>The records are updated in Drafts Table</remarks>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim StrArrRes(2) As String
        Dim strDrftID As String
        Dim strXMLStr As String

        Try
            'DraftID to be assigned      
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft stores the whole parsed dsOM as XML, control tables included, which
            ' FnChkRtnDS later restores as it is for tag G.
            strXMLStr = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables(strTName).Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables(strTName).Rows(0).Item("ExecTime")

            strDispFld = ""

            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DA_TXNISOLATIONREADCOMMITED)
            strTxnFlg = "Y"

            ' An empty HDU_PK_ID means the screen has no draft yet, so one is inserted under the
            ' "BrID|ExecTime" key; otherwise the named draft is updated.
            strDrftID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strDrftID = "" Then
                    StrArrRes = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXMLStr, strUsrID, strLogDt)
                Else
                    StrArrRes = .FnUpdateDraft(strUnqID, strDrftID, strDispFld, strXMLStr, strUsrID, strLogDt)
                End If
            End With
            ' A commit adds P005 and a rollback adds P026; either way element 1 carries the
            ' re-serialised screen XML.
            If StrArrRes(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                StrArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            FnSetDraft = StrArrRes
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Strips the NewDataSet open and close tags from one row's frequency XML, so that fragments
    ''' from several rows can be joined under a single root; for example
    ''' "&lt;NewDataSet&gt;&lt;ITEMDET&gt;x&lt;/ITEMDET&gt;&lt;/NewDataSet&gt;" returns
    ''' "&lt;ITEMDET&gt;x&lt;/ITEMDET&gt;". It also stores that result in strFreq.
    ''' </summary>
    Private Function FnBuildFreqDetXML(ByVal strFreqDet As String) As String
        Try
            strFreqDet = strFreqDet.Replace("<NewDataSet>", "")
            strFreq = strFreqDet.Replace("</NewDataSet>", "")
            Return strFreq
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the nested frequency XML from a select result whose tables are named "table",
    ''' "table1" and "table2". Table1 becomes the header set, and each of its rows receives in
    ''' FreqDet a one-row ITEMDET document built from the matching table2 row. Header row i pairs
    ''' with detail row i, so table1 needs at least as many rows as table2.
    ''' </summary>
    Private Function FnBuildGrdDetails(ByVal dsTmp As DataSet) As String
        Dim i As Integer
        Try
            Dim DS As New DataSet
            Dim DR As DataRow, DC As DataColumnCollection

            Dim DSHForSet As New DataSet, DSDForSet As New DataSet

            ' Two copies each keep one of the tables and rename it ITEMDET under NewDataSet, which
            ' is the shape the save workers strip.
            DSHForSet = dsTmp.Copy

            DSHForSet.Tables.Remove("table")
            DSHForSet.Tables.Remove("table2")
            DSHForSet.DataSetName = "NewDataSet"
            DSHForSet.Tables("table1").TableName = "ITEMDET"

            DSDForSet = dsTmp.Copy

            DSDForSet.Tables.Remove("table")
            DSDForSet.Tables.Remove("table1")
            DSDForSet.DataSetName = "NewDataSet"
            DSDForSet.Tables("table2").TableName = "ITEMDET"

            DS.DataSetName = "NewDataSet"
            DS.Tables.Add("ITEMDET")
            DC = DS.Tables(0).Columns

            With DC
                .Add("ExecWhen", System.Type.GetType("System.String"))
                .Add("ExecEvery", System.Type.GetType("System.String"))
                .Add("ExecOn", System.Type.GetType("System.String"))
                .Add("ExecTime", System.Type.GetType("System.String"))
            End With

            For i = 0 To DSDForSet.Tables(0).Rows.Count - 1

                ' The new row is always Rows(0), because the previous one was added and deleted in
                ' the same pass, and deleting an Added row removes it from the table. For example,
                ' with two detail rows, header row 0 gets detail row 0's four values and header
                ' row 1 gets detail row 1's.
                DR = DS.Tables(0).NewRow
                DS.Tables(0).Rows.Add(DR)
                With DS.Tables(0).Rows(0)
                    .Item("ExecWhen") = DSDForSet.Tables(0).Rows(i)("ExecWhen")
                    .Item("ExecEvery") = DSDForSet.Tables(0).Rows(i)("ExecEvery")
                    .Item("ExecOn") = DSDForSet.Tables(0).Rows(i)("ExecOn")
                    .Item("ExecTime") = DSDForSet.Tables(0).Rows(i)("ExecTime")
                End With
                DSHForSet.Tables(0).Rows(i)("FreqDet") = objTTDepr.FnDSToXML(DS)
                DS.Tables(0).Rows(0).Delete()
            Next i

            ' The header set, now carrying one nested document per row, is passed to
            ' FnXMLInAttrFrmt and the text it returns is the grid value.
            FnBuildGrdDetails = objTTDepr.FnXMLInAttrFrmt(DSHForSet)

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' This method checks the Data set and returns thdataset values with the Format
    ''' expected by the upper layer. If there is no value then the flag is returnes as 0
    ''' </summary>
    ''' <param name="DS">Data set which, should be checked before returning to UI</param>
    ''' <param name="XMLstr">XML string used to get values of key Field</param>
    ''' <returns>String array to return the Success/Failure status</returns>
    ''' <remarks>Used by Fetch function after getting the Dataset</remarks>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim strID As String, StrArrValValue(2) As String
        Dim DSTemp As New DataSet
        Try
            ' The request XML is parsed only to read its HDU_PK_ID, which is then written into the
            ' restored snapshot so that the screen keeps its draft or pending id.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The first cell of the first row holds a full XML snapshot. When the snapshot parses
            ' to a table with rows, it replaces dsOM; when DS has no table or no row, both
            ' elements stay empty, so callers see a result other than "-1".
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim strXMLValue As String
                    strXMLValue = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXMLValue, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strID
                            StrArrValValue(0) = "-1"
                            ' Only M, U and H refresh the record-status entries, with flags "N"
                            ' and "N"; the test reads the class field strOPRTN.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then

                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            StrArrValValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            StrArrValValue(0) = "0"
                            StrArrValValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        StrArrValValue(0) = "0"
                        StrArrValValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            FnChkRtnDS = StrArrValValue
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Function assigns the values to DataSet
    ''' </summary>
    ''' <param name="ItmName">the item name which will be assigned</param>
    ''' <param name="ItmVal"> the corresponding values</param>
    ''' <remarks></remarks>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' Adds a new string column to the first table and fills it in every row. An empty
            ' ItmVal leaves the column null, and a name the table already has throws
            ' DuplicateNameException, so each name can be assigned only once per DataSet.
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim inti As Integer
            For inti = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(inti)(ItmName) = ItmVal.ToString
                End If
            Next

        Catch
            Throw
        End Try

    End Function
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, _
                ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim StrArrPrev(2), StrArrRes(2) As String

        Try
            With objUnAuth
                ' FuncInitComp is called on objUnAuth before any lookup or insert.
                .FuncInitComp()
                ' For MC, an existing pending entry for this menu and key is updated with ModBy
                ' and ModDt, and its result is returned as it is; only when none exists ("0") is
                ' one inserted.
                If Oprtn = "MC" Then
                    StrArrPrev = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If StrArrPrev(0) = "0" Then
                        ' With a parent menu set, the parent's pending entry is created from
                        ' _ParentXML first if it does not exist, and this screen's entry is
                        ' inserted only if that succeeded; every failed insert is reduced to "0".
                        If _ParentMnuId <> "" Then
                            StrArrPrev = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If StrArrPrev(0) = "0" Then
                                StrArrPrev = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                If StrArrPrev(0) = "-1" Then
                                    ' Inserts use the class fields strMnuID, strScrMVal,
                                    ' strDispFld, strUsrID and strLogDt, not ModBy and ModDt.
                                    StrArrPrev = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If StrArrPrev(0) <> "-1" Then
                                        StrArrPrev(0) = "0"
                                    End If
                                Else
                                    StrArrPrev(0) = "0"
                                End If
                            Else
                                StrArrPrev = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If StrArrPrev(0) <> "-1" Then
                                    StrArrPrev(0) = "0"
                                End If
                            End If
                        Else
                            StrArrPrev = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If StrArrPrev(0) <> "-1" Then
                                StrArrPrev(0) = "0"
                            End If
                        End If
                    Else
                        StrArrPrev = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If

                Else

                    ' Non-MC tags skip the initial lookup and go straight to the same insert path
                    ' as above.
                    If _ParentMnuId <> "" Then
                        StrArrPrev = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If StrArrPrev(0) = "0" Then
                            StrArrPrev = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If StrArrPrev(0) = "-1" Then
                                StrArrPrev = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If StrArrPrev(0) <> "-1" Then
                                    StrArrPrev(0) = "0"
                                End If
                            Else
                                StrArrPrev(0) = "0"
                            End If
                        Else
                            StrArrPrev = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If StrArrPrev(0) <> "-1" Then
                                StrArrPrev(0) = "0"
                            End If
                        End If
                    Else
                        StrArrPrev = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If StrArrPrev(0) <> "-1" Then
                            StrArrPrev(0) = "0"
                        End If
                    End If
                End If
            End With

            Return StrArrPrev
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' This function is used to read the Name fields from Master Table based on Code and assign it to the variables created on that declarations.
    ''' similar function wil be used to initialise the textboxes for description.
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Dim dsTemp As DataSet
        Try
            dsTemp = New DataSet
            Dim StrArr() As String
            ' Looks up the branch name for BrID and writes it to DBrID of the main row, which must
            ' already have that column; when the lookup does not return "-1", DBrID keeps its
            ' parsed value.
            StrArr = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0)("BrID"))

            If StrArr(0) = "-1" Then

                dsTemp = objTTDepr.FnXMLToDS(StrArr(1), "")
                dsOM.Tables(strTName).Rows(0)("DBrID") = dsTemp.Tables(0).Rows(0)("BrName")

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
