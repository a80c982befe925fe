' The UI host's part: creates an OM class by name, applies a user's edits to the request,
' calls one of its functions and prints what it returns.
' dotnet run --project runner -- <OM class> <function> <request.xml> [arguments]
'     [--set name=value]... [--schema file] [--caption file] [--out file]
Imports System.IO
Imports System.Xml

Public Module ScreenRunner
    Public Function Main(ByVal args() As String) As Integer
        Try
            Dim lstArgs As New List(Of String)
            Dim lstSets As New List(Of String)
            Dim strOut As String = "", strSchema As String = "", strCaption As String = ""
            Dim intI As Integer = 0
            ' Each option takes the argument after it as its value, and every other argument is
            ' kept in order as a positional one; an option given last, with no value, ends in the
            ' catch below with exit code 1.
            While intI < args.Length
                Select Case args(intI)
                    Case "--set"
                        intI += 1
                        lstSets.Add(args(intI))
                    Case "--out"
                        intI += 1
                        strOut = args(intI)
                    Case "--schema"
                        intI += 1
                        strSchema = File.ReadAllText(args(intI))
                    Case "--caption"
                        intI += 1
                        strCaption = File.ReadAllText(args(intI))
                    Case Else
                        lstArgs.Add(args(intI))
                End Select
                intI += 1
            End While
            ' The OM class, the function and the request file are required; further positional
            ' arguments are passed on to the function.
            If lstArgs.Count < 3 Then
                Console.Error.WriteLine("usage: <OM class> <function> <request.xml> [arguments] [--set name=value]... [--schema file] [--caption file] [--out file]")
                Return 2
            End If
            Dim strXml As String = File.ReadAllText(lstArgs(2))
            ' Edits are applied in the order given, so a later --set of the same name wins. The
            ' split is at the first "=", so a value may itself contain "="; a --set with no "="
            ' ends in the catch below.
            For Each strSet As String In lstSets
                Dim intEq As Integer = strSet.IndexOf("="c)
                strXml = FnApplySet(strXml, strSet.Substring(0, intEq), strSet.Substring(intEq + 1))
            Next
            Dim objRes As Object = FnCallScreen(lstArgs(0), lstArgs(1), strXml, lstArgs.Skip(3).ToArray(), strSchema, strCaption)
            ' A result that is not a string array is wrapped as one slot, so a plain "-1" prints
            ' as "[0] -1".
            Dim arrRes() As String = If(TypeOf objRes Is String(), CType(objRes, String()), New String() {Convert.ToString(objRes)})
            For intI = 0 To arrRes.Length - 1
                Console.WriteLine("[" & intI & "] " & arrRes(intI))
            Next
            ' Only slot 1, the data part of the returned array, is written to the --out file.
            If strOut <> "" AndAlso arrRes.Length > 1 Then File.WriteAllText(strOut, arrRes(1))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Return 1
        End Try
    End Function

    ' Creates the screen's OM class, sets its schema and caption when given, and calls the function
    ' late-bound with the request XML in its XML parameter and the other arguments in order.
    Public Function FnCallScreen(ByVal strClass As String, ByVal strFunction As String, ByVal strXml As String, ByVal arrArgs() As String, Optional ByVal strSchema As String = "", Optional ByVal strCaption As String = "") As Object
        ' The class is looked up by full name in the assembly holding OM_ViewEODStatus; passing
        ' True makes an unknown name throw.
        Dim objOM As Object = Activator.CreateInstance(GetType(WELNONO.FAS.OM.OM_ViewEODStatus).Assembly.GetType("WELNONO.FAS.OM." & strClass, True))
        If strSchema <> "" Then objOM.ScrXmlSchema = strSchema
        If strCaption <> "" Then objOM.ScrXmlCaption = strCaption
        ' The name match ignores case, and when a name is overloaded only the first method
        ' GetMethods lists is used.
        Dim objMethod = objOM.GetType().GetMethods().First(Function(m) String.Equals(m.Name, strFunction, StringComparison.OrdinalIgnoreCase))
        Dim lstCall As New List(Of Object)
        Dim intNext As Integer = 0
        For Each objParam In objMethod.GetParameters()
            ' Every parameter whose name contains "xml" in any case gets the same request XML and
            ' uses up no argument. For (XMLStr, ctrlStr, AllowOverride) with arguments "a" and
            ' "True", ctrlStr gets "a" and AllowOverride gets "True".
            If objParam.Name.ToLower().Contains("xml") Then
                lstCall.Add(strXml)
            ElseIf intNext < arrArgs.Length Then
                lstCall.Add(arrArgs(intNext))
                intNext += 1
            Else
                ' Parameters after the first one left without an argument get nothing.
                Exit For
            End If
        Next
        ' Because of the late-bound call, the string arguments are converted to the parameter
        ' types when the call is made.
        Return CallByName(objOM, objMethod.Name, CallType.Method, lstCall.ToArray())
    End Function

    ' A user's edit: "evX=value" sets an entity variable, "Table.Column=value" a cell of the
    ' table's first row.
    Public Function FnApplySet(ByVal strXml As String, ByVal strName As String, ByVal strValue As String) As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(strXml)
        Dim arrName() As String = strName.Split("."c)
        Dim xmlParent As XmlNode
        If arrName.Length = 1 Then
            xmlParent = xmlDoc.DocumentElement.SelectSingleNode("EntVar")
        Else
            ' SelectSingleNode returns the first row of the table; a table that is missing is
            ' created under NewDataSet.
            xmlParent = xmlDoc.DocumentElement.SelectSingleNode("NewDataSet/" & arrName(0))
            If xmlParent Is Nothing Then
                xmlParent = xmlDoc.CreateElement(arrName(0))
                xmlDoc.DocumentElement.SelectSingleNode("NewDataSet").AppendChild(xmlParent)
            End If
        End If
        ' Only the first and last parts of a dotted name are used.
        Dim strField As String = arrName(arrName.Length - 1)
        Dim xmlField As XmlNode = xmlParent.SelectSingleNode(strField)
        If xmlField Is Nothing Then xmlField = xmlParent.AppendChild(xmlDoc.CreateElement(strField))
        xmlField.InnerText = strValue
        Return xmlDoc.OuterXml
    End Function
End Module
