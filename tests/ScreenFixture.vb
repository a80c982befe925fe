Imports System.IO
Imports System.Xml

' Reloads the database once for the test run; the tests share it and run one after another.
Public Class DatabaseFixture
    Public Sub New()
        Dim objProc = Process.Start(New ProcessStartInfo("bash", Path.Combine(Screen.Root, "db", "setup.sh")) With {.UseShellExecute = False})
        objProc.WaitForExit()
        If objProc.ExitCode <> 0 Then Throw New InvalidOperationException("db/setup.sh failed")
    End Sub
End Class

<CollectionDefinition("db")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class

' Runs a screen function as the runner does: the screen's request file, the user's edits, then
' the call.
Public Module Screen
    Public ReadOnly Root As String = FnFindRoot()

    ' The checkout this file was compiled from.
    Private Function FnFindRoot(<Runtime.CompilerServices.CallerFilePath> Optional ByVal strPath As String = "") As String
        Return Path.GetDirectoryName(Path.GetDirectoryName(strPath))
    End Function

    Public Function FnRequest(ByVal strScreen As String, ByVal ParamArray arrSets() As String) As String
        Dim strXml As String = File.ReadAllText(Path.Combine(Root, "runner", "requests", strScreen & ".xml"))
        Return FnEdit(strXml, arrSets)
    End Function

    Public Function FnEdit(ByVal strXml As String, ByVal ParamArray arrSets() As String) As String
        For Each strSet As String In arrSets
            Dim intEq As Integer = strSet.IndexOf("="c)
            strXml = ScreenRunner.ScreenRunner.FnApplySet(strXml, strSet.Substring(0, intEq), strSet.Substring(intEq + 1))
        Next
        Return strXml
    End Function

    Public Function FnRun(ByVal strClass As String, ByVal strFunction As String, ByVal strXml As String, ByVal ParamArray arrArgs() As String) As Object
        Return ScreenRunner.ScreenRunner.FnCallScreen(strClass, strFunction, strXml, arrArgs)
    End Function

    ' Message codes of a screen XML, in order.
    Public Function FnCodes(ByVal strXml As String) As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(strXml)
        Return String.Join(",", xmlDoc.SelectNodes("//Messages/Msg").Cast(Of XmlElement)().Select(Function(x) x.GetAttribute("Code")))
    End Function

    ' Text of the first node at the path in a screen XML, e.g. "FAS_tTaskEntity/TaskID".
    Public Function FnCell(ByVal strXml As String, ByVal strPath As String) As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(strXml)
        Return xmlDoc.SelectSingleNode("//" & strPath).InnerText
    End Function

    ' The voucher number (FASTxnID) of a voucher screen XML.
    Public Function FnId(ByVal strXml As String) As String
        Return FnCell(strXml, "INT_tMiscTxnHdr/FASTxnID")
    End Function

    ' The stored header of a voucher of branch 101.
    Public Function FnHdr(ByVal strId As String) As DataRow
        Return FnQuery("SELECT * FROM ""INT_tMiscTxnHdr"" WHERE ""FASTxnID"" = @p0 AND ""OprBrID"" = '101'", strId).Rows(0)
    End Function

    ' The number of rows of the table whose column holds the value.
    Public Function FnCount(ByVal strTable As String, ByVal strCol As String, ByVal strValue As String) As Integer
        Return FnQuery("SELECT 1 FROM """ & strTable & """ WHERE """ & strCol & """ = @p0", strValue).Rows.Count
    End Function

    ' Rows of one query on the database.
    Public Function FnQuery(ByVal strSql As String, ByVal ParamArray arrValues() As Object) As DataTable
        Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Try
            objTxn.FuncCreateConnection("TEST", New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
            Return TTDataAccess.FRW.TTDataAccess.DAComCon.FuncExecuteDataSet("TEST", strSql, arrValues).Tables(0)
        Finally
            objTxn.FuncCloseConnection("TEST")
        End Try
    End Function
End Module
