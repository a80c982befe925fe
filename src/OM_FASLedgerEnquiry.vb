#Region "Imports"

Imports System
Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Exception
Imports WELNONOFRW.FRW.Message
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSecurity
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRw.TTDraft
Imports WELNONO.WELNONOGEN
Imports WELNONO.FAS.DAL
Imports WELNONO.FAS.BL

#End Region

''' <summary>
''' Screen handler for the ledger enquiry. Parsed request values (ColnEntVar, ds, strerrmsg, the
''' return arrays) live in instance fields, so each call overwrites what the previous call left
''' there.
''' </summary>
Public Class OM_FASLedgerEnquiry
#Region "DECLARATIONS"

    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private ObjBL As New clsBL_FASLedgerEnquiry
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objdrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objDAL As New clsDAL_FASLedgerEnquiry
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private strscreenxml As String
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim Dsparam As New DataSet
    Dim dssupd As New DataSet
    Dim ds1 As New DataSet
    Dim objtll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objttdev As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objtxn As New DAComCon
    Dim dsby As New DataSet
    Dim objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objxml As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim strMsgID As String      'Colln of  Variabled from XML IN Message
    Dim passval As String
    Dim mode As String
    Dim Returnval As String
    Dim strFetch As String
    Dim str As String
    Dim strerrmsg As String
    Private _ScrXmlSchema As String
    Dim XMLSchema As String
    Private _ScrXmlCaption As String
    Dim strconn As String
    Dim StrRet(2) As String
    Dim strScreen As String
    Dim StrLclRet(2) As String
    Dim StrLRet(2) As String
    Dim strCrtdBy As String
    Dim strMnuid As String
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim strCrtdDt As String
    Dim strBusnsDt As String
    Dim struniqueid As String
    Dim strScrMnVal As String
    Dim strmode As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim strtxnflag As String
    Dim strScrChangXML As String
    Dim strPKID As String

    Dim strlang As String
    Dim strBrId As String
    Dim strBrName As String
    Dim DsSel As New DataSet
    Dim dssnew As New DataSet
    Dim dss1 As New DataSet
    Dim dsDep As New DataSet
    Dim ColnEntVar() As Microsoft.VisualBasic.Collection
    Dim colParam As Microsoft.VisualBasic.Collection
    Dim ds As DataSet
    Dim dsreturn As DataSet
    Dim dsret As DataSet
    Dim dsdraft As DataSet
    Dim dss As DataSet
    Dim dsnew As DataSet
#End Region

#Region "Init Function"

#Region "Methods"

    ''' <summary>
    '''  This function is used to load Screen
    ''' </summary>
    ''' <param name="strXml">The Collection of Form Controls</param>
    ''' <param name="AllowOverride">TO Tell wether its Over Ride Or Not</param>
    ''' <returns>returns the status and Msg to be displayed</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dstInitPg As New DataSet
            Dim strRes(2) As String

            dstInitPg.DataSetName = "DETAIL"
            ' Parsing uses whatever schema was last set through ScrXmlSchema.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dstInitPg, strerrmsg, _ScrXmlSchema)

            ' "-1" is also the status FnCallFrmUIEvent returns and the one FnFetchFrmDB relays
            ' from the audit check.
            strRes(0) = "-1" ' <-- DONT'T MODIFY THIS LINE
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dstInitPg, strerrmsg)  'form the XML Message with all the values from UI as Col n Ent Var...

            Return strRes


        Catch
            Throw
        End Try

    End Function

#End Region

#End Region

#Region "SetFn"

#Region "Methods"

    ''' <summary>
    '''  This Function is used to save data to dB
    ''' </summary>
    ''' <param name="strXml">The Collection of Form Controls</param>
    ''' <param name="allowoverride">TO Tell wether its Over Ride Or Not</param>
    ''' <returns>returns the status and Msg to be displayed</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try

        Catch
            Throw
        End Try
    End Function
#End Region

#End Region

#Region "FetchFn"

#Region "Methods"

    ''' <summary>
    '''  This Funtion is used to Fetch data from dB
    ''' </summary>
    ''' <param name="strXml">The Collection of Form Controls</param>
    ''' <param name="allowoverride">TO Tell wether its Over Ride Or Not</param>
    ''' <returns>returns the status and Msg to be displayed</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            Dim clnBL As New Microsoft.VisualBasic.Collection           'BL class connection

            Dim strOprtnMode As String     'Used to Compare Operational Tag with Corresponding action
            Dim dtt As DataTable
            dtt = New DataTable
            'Get the Column Collection having all values from UI and Din share of Value from DB For Validate Business Logic in BL
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strOprtnMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' Needs a TBLCONTROLDEF table with at least one row in the parsed XML. A missing
            ' table, an empty table or a DBNull key raises an exception, which the Catch
            ' rethrows.
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' The key is screen id, user id and log date joined with no separator, e.g. "S1" &
            ' "U2" & "D" gives "S1U2D". The same key opens the connection below and is passed
            ' to the audit check, so both must be built from the same three values.
            struniqueid = strScreen & strCrtdBy & strCrtdDt

            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn) 'Creating a New Connection With standard Unique ID

            ' Only the "V" operation tag runs the audit check. Other tags open the connection
            ' and go no further.
            If strOprtnMode = "V" Then
                ' The BL object keeps its own schema and caption, so they are copied in before
                ' each check. A later change to this object's properties reaches the BL only
                ' through this step.
                ObjBL.ScrXmlSchema = _ScrXmlSchema
                ObjBL.ScrXmlCaption = _ScrXmlCaption
                ' The BL receives XML rebuilt from the values parsed here, not the raw request
                ' string.
                StrLclRet = ObjBL.FnChkValidAuditBL(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    ' The message is moved into strerrmsg before rebuilding, so the BL's text
                    ' is passed into the XML sent back with status "0".
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            End If
            If strOprtnMode <> "V" Then StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrLclRet
        Catch
            Throw
        End Try
    End Function
#End Region

#End Region

#Region "FnDelDb"

#Region "Methods"

    ''' <summary>
    '''  This Function is used to delete the data from dB
    ''' </summary>
    ''' <param name="strXml">The Collection of Form Controls</param>
    ''' <param name="allowoverride">TO Tell wether its Over Ride Or Not</param>
    ''' <returns>returns the status and Msg to be displayed</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try

        Catch
            Throw
        End Try
    End Function

#End Region

#End Region

#Region "Properties"

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        Try
            dsDep = New DataSet
            colParam = New Microsoft.VisualBasic.Collection
            ' ScrXmlSchema reads the same field as _ScrXmlSchema used elsewhere.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, strerrmsg, ScrXmlSchema)
            colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
            objBnkSys.FuncInitComp()
            ' The list is built from the raw XML and strPurpose. The dataset returned here
            ' replaces the one parsed above.
            dsDep = objBnkSys.FnRtnListItem(strXml, strPurpose, Nothing, Nothing)
            Return objTDll.FnDSToXML(dsDep)
        Catch
            Throw
        End Try
    End Function



#End Region

#Region "NachFn"

#Region "Methods"

    ''' <summary>
    '''  This function used For The Event Fired From UI
    ''' </summary>
    ''' <param name="xmlstr">Used in All the Functions</param>
    ''' <param name="ctrlname">Used in All the Functions</param>
    ''' <param name="Eventname">Used in All the Functions</param>
    ''' <param name="allowoverride">Used in All the Functions</param>
    ''' <returns>returns the status and Msg to be displayed</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)



        ' StrRet is a class field, so every call returns the same array instance, and the next
        ' call overwrites its contents.
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

        Return StrRet


    End Function


#End Region


#End Region

#Region "Task Group"
    ''' <summary>
    ''' Function to defined task group property
    ''' </summary>
    ''' <param name="dsTask"> Dataset</param>
    ''' <param name="CtlID"> Control ID</param>
    ''' <param name="yRnEnable"> Used in All the Functions</param>
    ''' <param name="yRnVisible">Used in All the Functions</param>
    ''' <param name="yRnReadOnly">Used in All the Functions</param>
    ''' <param name="yRnRowHide">Used in All the Functions</param>
    ''' <param name="yRnClearCtl">Used in All the Functions</param>
    ''' <param name="FocusToCtlID"> To define focus to control </param>
    ''' <param name="IsNewDataRow">Used in All the Functions</param>
    ''' <remarks></remarks>
    ''' <history></history>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                            ByVal CtlID As String, _
                            Optional ByVal yRnEnable As Char = Nothing, _
                            Optional ByVal yRnVisible As Char = Nothing, _
                            Optional ByVal yRnReadOnly As Char = Nothing, _
                            Optional ByVal yRnRowHide As Char = Nothing, _
                            Optional ByVal yRnClearCtl As Char = Nothing, _
                            Optional ByVal FocusToCtlID As String = Nothing, _
                            Optional ByVal IsNewDataRow As Boolean = False _
                            )

        Dim RowNum As Integer

        Try

            ' RowNum is the last row index. It is -1 on an empty table, so without
            ' IsNewDataRow an empty TBLOMTASK makes Rows(RowNum) throw.
            RowNum = dsTask.Tables("TBLOMTASK").Rows.Count - 1   'Get the Total Number of Rows

            If IsNewDataRow = True Then
                RowNum = RowNum + 1
                ' RowNum equals Rows.Count here, so this test always passes and a new row is
                ' always appended. With 3 rows, RowNum becomes 3 and the new row takes index
                ' 3.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= RowNum Then 'If New row is Tried to Inserted then Add New Row
                    Dim newRw As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(newRw)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("CTLID") = CtlID

            ' For a Char, Nothing is Chr(0), so an omitted flag and an explicit Chr(0) both
            ' write "". Each column is always written, so an unset flag never keeps a value
            ' from a previous call.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("CLEARCTL") = ""
            End If

            ' In VB string comparison, Nothing equals "", so an omitted focus control and an
            ' empty string both write "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowNum).Item("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw
        End Try

    End Function

#End Region

#Region "Private Functions"
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            'Assign the ItmVal to DSet dataset and create a column called ItmName to the same dataset
            'With SQL datatypes only if ItmName is not a SQLDbtype ItmName should be a datatype. Ex: int, varchar..
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            ' The column is always added as a string type. Columns.Add throws if ItmName
            ' already exists in table 0. The table needs a row 0, and ItmVal must not be
            ' Nothing, or ToString throws.
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Others"

    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get

        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property


    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get

        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

#End Region

End Class
