' Acts as the server-side handler for one screen: it takes XML messages from the web page, parses
' them into an entity collection and a dataset, and returns XML rebuilt from them. The parsed
' collection, the dataset, the operation tag and the connection key live in shared fields, so they
' carry over between calls on the same instance. FnFetchFrmDB and FnRtnListItem read the message
' header values and compose the connection key. The operation tag is assigned only in those two
' methods, so one of them must run on an instance before FnSetToDB.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web
Imports WELNONO.FAS.DAL
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic
Public Class OM_ViewEODStatus
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    Private dsOM As DataSet, ColnEntVar() As Collection
    Private strLang As String = "en-US"
    Private strTxnFlg, strKeyID, strScrMVal As String '//Needed for Unqiue ID creation
    Private strConn As String
    Private StrErrMsg As String
    Private XMLSchema As String
    ''' <summary>
    ''' Header values are filled from the entity collection; strUnqID is the key under which objTxn
    ''' opens, closes and rolls back the connection.
    ''' </summary>
    Private strScrID, strLogDtTime, strUsrID, strOPRTN, strMnuID As String
    Private strLogDt, strUnqID, strTName, strBrId As String
    Private dsHeadCode As DataSet = New DataSet
    Private drTopLwl(), drAllHdCd(), drLeafChild() As DataRow
    Private strXML As String

    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    Private XMLCaption As String
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property
    ' Return dataset as XML
    ' FetchFrmDB() will be called by all the forms when they are calling intially to populate the fields
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            ' VB bounds are inclusive, so (2) gives three slots, indices 0 to 2.
            Dim ToReturn(2) As String
            Dim ToReturn1(2) As String
            ' Parses the message into ColnEntVar and dsOM; the header reads below take their
            ' values from that collection.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' Plain concatenation with no separator, e.g. user "U1", menu "M5" and time "1030"
            ' give "U1M51030"; every close and rollback must use this same key.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            ' The connection is registered under strUnqID, and the Finally block closes it under
            ' the same key even when an exception escapes.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Fetch-side tags are single letters; the save path in FnSetToDB switches on a
            ' separate set of tags.
            Select Case strOPRTN
                Case "N"

                Case "V"

                Case "M"

                Case "H"

                Case "G"


                Case "U"


            End Select
            Return ToReturn
        Catch
            ' A bare Throw rethrows the original exception and keeps its stack trace.
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ' This function will be caled when data needs to be save or execute
    ' arguments XMLstr strcuture of XML as string, AllowOverride whether to allow overriding when maker try to duplicate entry
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ToReturn(2) As String
            ' The message is re-parsed into the shared fields, but the header values are not read
            ' again, so strOPRTN and strUnqID keep what the last fetch or list-item call stored.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "NC"

                Case "MC"

                Case "A"

                Case "GC"


                Case "R"


                Case "NF"

                Case "GF"

            End Select
            ' Slot 0 carries "-1" and slot 1 the XML rebuilt from the collection and dataset,
            ' matching the reply shape of FnCallFrmUIEvent and FnInitPage.
            ToReturn(0) = "-1"
            ToReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ToReturn
        Catch
            Throw
        Finally
            ' Closes the connection keyed by strUnqID as it was set by the earlier call on this
            ' instance.
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    Public Function FnDeleteFrmDB(ByVal XMLStr As String) As String()
        Try

        Catch
            ' Rollback and close run only when the transaction flag is "Y"; either way the
            ' exception is rethrown.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try
    End Function

    ' This function is mainly needed to fire the oncontent changed event in the website
    ' This will be called whenever we continue typing in the website when that fields onContent change parameter is true
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String) As String()
        Try
            Dim ToReturn(2) As String
            ' Round-trips the message by parsing it and then rebuilding XML from the same
            ' collection and dataset.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ToReturn(0) = "-1"
            ToReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ToReturn
        Catch
            Throw
        Finally
        End Try
    End Function
    'Initializes dataset
    Public Function FnInitPage(ByVal XMLStr As String) As String()
        Try
            Dim ToReturn(2) As String
            ' A fresh dataset ensures no tables from earlier calls on this instance are present
            ' when the message is parsed.
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ToReturn(0) = "-1"
            ToReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ToReturn
        Catch
            Throw
        Finally

        End Try
    End Function

    ' Simply to say that this is DDLB / listitem query
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String


        Try
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' The key is built the same way as in FnFetchFrmDB, but no connection is opened here;
            ' the key is only passed to the list query.
            strUnqID = strUsrID & strMnuID & strLogDtTime


            dsOM = New DataSet
            ' The purpose argument chooses which list the data layer returns, and that dataset is
            ' serialized straight to XML for the page.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, Nothing, Nothing)
            Return objTTDepr.FnDSToXML(dsOM)


        Catch
            Throw
        End Try
    End Function
    Private xmlDoc As New XmlDocument


    Private strTaskID, strFreq As String

End Class
