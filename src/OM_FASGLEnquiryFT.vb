' Serves a GL enquiry screen in the FAS module. Each entry point takes the page's XML, reads
' session values from ColnEntVar and answers with a status and rebuilt XML. FnSetToDB, in edit
' mode "E", and FnFetchFrmDB, in view mode "V", open a connection keyed by screen, user and login
' date. Both then pass the re-serialized request to clsBL_FASGLEnquiry.FnChkValidAuditBL and
' return its outcome. The shared ds dataset, ColnEntVar and result arrays persist across calls,
' and ScrXmlSchema and ScrXmlCaption must be set first because the parser and the business layer
' receive them. FnTaskGroup fills TBLOMTASK rows that say how a control is enabled, shown or
' focused.
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports WELNONO.FAS.BL
Imports System
Imports System.Data

Public Class OM_FASGLEnquiryFT
    Dim objBbkConfig As New CBS_Config.CBS_Config
    Dim ObjBL As New clsBL_FASGLEnquiry
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objdrft As New TTDraft.DAL_Draft

    Dim objDAL As New DAL.clsDAL_FASGLEnquiry
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim strMsgID As String
    Dim objTDll As New TTDeveloper.StrManip
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim strscreenxml, passval As String
    Dim colParam As Collection
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage

    Dim objSys As New TTDeveloper.StrManip
    Dim mode As String
    Dim Dsparam As New DataSet
    Dim dssupd, ds1 As New DataSet

    Dim objtll As New TTDeveloper.StrManip
    Dim objttdev As New TTDeveloper.StrManip
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim Returnval As String
    Dim strFetch As String
    Dim dsby As New DataSet
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objBnkSysGen As New clsWELNONOGEN
    Dim objxml As New TTXMLMessage.clsXMLMessage
    Dim str, strerrmsg As String
    Dim _ScrXmlSchema As String
    Dim XMLSchema As String
    Dim _ScrXmlCaption As String
    Dim strconn As String
    ''' <summary>
    ''' Shared reply array for FnCallFrmUIEvent. Every call returns this same instance, so a caller
    ''' holding an earlier result sees it overwritten.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strScreen As String
    ''' <summary>
    ''' Shared by FnSetToDB and FnFetchFrmDB. Each call either replaces it with the business check's
    ''' array or reuses the instance from the previous call.
    ''' </summary>
    Dim StrLclRet(2), StrLRet(2) As String
    Dim strCrtdBy, strMnuid As String
    Dim objdraft As New TTDraft.DAL_Draft

    Dim strCrtdDt, strBusnsDt As String
    Dim struniqueid As String
    Dim strScrMnVal As String
    Dim strmode As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim strtxnflag As String
    Dim strScrChangXML As String
    Dim strPKID As String
    Dim strlang As String
    Dim strBrId, strBrName As String

    Dim DsSel As New DataSet
    Dim dssnew As New DataSet
    Dim dss1 As New DataSet
    Dim dsDep As New DataSet
    ''' <summary>
    ''' These datasets start as Nothing, unlike the ones created above. ds is passed to
    ''' FuncGetXMLString and then read by FnSetToDB, FnFetchFrmDB and FnCallFrmUIEvent.
    ''' </summary>
    Dim ds, dsreturn, dsret, dsdraft, dss, dsnew As DataSet
    Dim ColnEntVar() As Collection
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dsCtrl As New DataSet
            Dim strRtn(2) As String
            ' A fresh dataset named DETAIL is made per call, so nothing parsed by earlier calls
            ' reaches this reply.
            dsCtrl.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCtrl, strerrmsg, _ScrXmlSchema)
            strRtn(0) = "-1"
            strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCtrl, strerrmsg)
            Return strRtn
        Catch

            Throw
        End Try
    End Function
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Dim strMsgID As String
        Dim tblderw As DataTable
        Dim strOprtnMode As String
        Dim Col1 As New Collection

        tblderw = New DataTable

        objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        strOprtnMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
        ' HDU_PK_ID comes from the first TBLCONTROLDEF row. A missing table or row throws here,
        ' before any connection is opened.
        strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
        strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
        strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
        strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
        strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
        strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
        ' Connection key made of screen, user and login date, so S1, U1 and D1 give S1U1D1.
        ' FnRtnListItem builds its key from different fields in a different order.
        struniqueid = strScreen & strCrtdBy & strCrtdDt
        strconn = objBbkConfig.GetCnStr
        ' The connection opens under the key before the check, so the business layer receives the
        ' same key and can use that connection.
        tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
        'Validation
        If strOprtnMode = "E" Then
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ' The request is serialized again and sent with the connection key. The first element
            ' of the returned array decides the branch below.
            StrLclRet = ObjBL.FnChkValidAuditBL(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
            ' Status "0" means the check failed. Its second element becomes strerrmsg and is
            ' passed to FuncSetXMLString with the reply.
            If StrLclRet(0) = "0" Then
                strerrmsg = StrLclRet(1)
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            ElseIf StrLclRet(0) = "-1" Then
                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If
        End If
        ' In edit mode, a status other than "0" or "-1" falls through and keeps the check's value,
        ' and only the XML is replaced. In any other mode the status is forced to "-1". For
        ' example, mode "E" with status "2" returns "2", while mode "N" returns "-1".
        If strOprtnMode <> "E" Then StrLclRet(0) = "-1"
        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrLclRet
    End Function
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            Dim tblderwfetch As DataTable
            Dim strMsgID, strOprtnMode As String
            Dim Col1 As New Collection
            tblderwfetch = New DataTable

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strOprtnMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            struniqueid = strScreen & strCrtdBy & strCrtdDt

            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Runs the same validation as FnSetToDB, but only in view mode "V".
            If strOprtnMode = "V" Then
                ObjBL.ScrXmlSchema = _ScrXmlSchema
                ObjBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = ObjBL.FnChkValidAuditBL(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            End If
            ' As in FnSetToDB, an unexpected status from the check in view mode is returned
            ' unchanged. Any other mode gets "-1".
            If strOprtnMode <> "V" Then StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrLclRet
        Catch
            Throw
        End Try
    End Function
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim Col1 As Collection
            Dim colParam As New Collection
            Col1 = New Collection
            ' A fresh dsDep is used for parsing. It is then replaced by the lookup result, which
            ' is what gets returned as XML.
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, strerrmsg, ScrXmlSchema)
            Dim strLogDtTime, strUserId As String
            strUserId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuid = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDtTime = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Key made of menu, user and date-time in that order, so M5, U1 and T9 give M5U1T9.
            struniqueid = strMnuid & strUserId & strLogDtTime
            Select Case strPurpose
                Case "BSOPR"
                Case "CY"
            End Select
            objBnkSys.FuncInitComp()
            ' The purpose string is passed straight to the shared list lookup, with empty
            ' parameter collections.
            dsDep = objBnkSys.FnRtnListItem(struniqueid, strPurpose, Col1, colParam)
            Return objTDll.FnDSToXML(dsDep)
        Catch
            Throw
        End Try
    End Function
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function
    ''' <summary>
    ''' Writes one control's settings into TBLOMTASK of the caller's dataset. Without IsNewDataRow
    ''' the last existing row is overwritten. With it, a row is appended. For example, with 3 rows
    ''' RowCnt starts at 2 and IsNewDataRow makes it 3; since Count 3 &lt;= 3, a new row is added
    ''' and filled. An empty table without IsNewDataRow gives RowCnt -1, and Rows(-1) throws.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
    Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, _
    Optional ByVal IsNewDataRow As Boolean = False)

        Try
            Dim CurRow, RowCnt As Integer
            RowCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                RowCnt = RowCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= RowCnt Then
                    Dim drNew As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(RowCnt)("CTLID") = CtlID
            ' For a Char, Nothing is the null character. An omitted flag, or an explicit ChrW(0),
            ' therefore writes an empty string rather than a character.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("CLEARCTL") = ""
            End If
            ' In Visual Basic a Nothing string and an empty string compare equal, so both write an
            ' empty FOCUSTOCTRL.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCnt)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it on the first row. The table needs at
    ''' least one row. A name already present makes Columns.Add throw, and a Nothing value fails at
    ''' ToString.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Caption passed to the business layer before FnChkValidAuditBL runs in FnSetToDB and
    ''' FnFetchFrmDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get

            Return _ScrXmlCaption
        End Get

        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set

    End Property

    'Property used to set
    Public Property ScrXmlSchema() As String
        Get

            ' Backing value passed to FuncGetXMLString by every entry point and to the business
            ' layer before validation.
            Return _ScrXmlSchema
        End Get

        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set

    End Property

End Class
