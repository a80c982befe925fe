' Replacement for the maker's screen-XML framework class (TTXMLMessage), which can't be had.
' Screen XML: <ScreenXML><EntVar>entity variables</EntVar><NewDataSet>screen rows</NewDataSet>
' <Messages><Msg Code=".." Type="..">text</Msg></Messages></ScreenXML>.
Imports System.Security
Imports System.Xml

Namespace WELNONOFRW.FRW.TTXMLMessage
    Public Class clsXMLMessage
        ' Reads the screen XML into a fresh set of entity variables (one Collection each: name,
        ' value), a fresh DataSet (read through XMLSchema when it is given) and an empty message list.
        Public Sub FuncGetXMLString(ByVal strXML As String, ByRef ColnEntVar() As Collection, ByRef dsOM As DataSet, ByRef StrErrMsg As String, ByVal XMLSchema As String)
            Try
                Dim xmlDoc As New XmlDocument
                xmlDoc.LoadXml(strXML)
                Dim lstEnt As New List(Of Collection)
                Dim xmlEnt As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("EntVar")
                If xmlEnt IsNot Nothing Then
                    For Each xmlVar As XmlNode In xmlEnt.ChildNodes
                        If xmlVar.NodeType <> XmlNodeType.Element Then Continue For
                        Dim colVar As New Collection
                        colVar.Add(xmlVar.Name)
                        colVar.Add(xmlVar.InnerText)
                        lstEnt.Add(colVar)
                    Next
                End If
                ColnEntVar = lstEnt.ToArray()
                Dim xmlData As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("NewDataSet")
                If xmlData Is Nothing AndAlso xmlEnt Is Nothing Then xmlData = xmlDoc.DocumentElement
                dsOM = New TTDeveloper.StrManip().FnXMLToDS(If(xmlData Is Nothing, "", xmlData.OuterXml), XMLSchema)
                StrErrMsg = ""
            Catch
                Throw
            End Try
        End Sub

        ' Builds the screen XML back from the entity variables, the DataSet and the messages.
        Public Function FuncSetXMLString(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal StrErrMsg As String) As String
            Try
                Dim sbXml As New System.Text.StringBuilder("<ScreenXML><EntVar>")
                If ColnEntVar IsNot Nothing Then
                    For Each colVar As Collection In ColnEntVar
                        sbXml.Append("<" & colVar(1) & ">" & SecurityElement.Escape(Convert.ToString(colVar(2))) & "</" & colVar(1) & ">")
                    Next
                End If
                sbXml.Append("</EntVar>")
                If ds IsNot Nothing Then
                    Dim xmlDoc As New XmlDocument
                    xmlDoc.LoadXml("<NewDataSet>" & GetTagValue(ds.GetXml(), ds.DataSetName) & "</NewDataSet>")
                    sbXml.Append(xmlDoc.DocumentElement.OuterXml)
                End If
                sbXml.Append("<Messages>" & StrErrMsg & "</Messages></ScreenXML>")
                Return sbXml.ToString()
            Catch
                Throw
            End Try
        End Function

        ' Appends one message to the message list.
        Public Function FuncAppendMessage(ByVal StrErrMsg As String, ByVal MsgCode As String, ByVal MsgType As String, ByVal MsgText As String, Optional ByVal strExtra As String = "") As String
            Try
                Return StrErrMsg & "<Msg Code=""" & SecurityElement.Escape(MsgCode) & """ Type=""" & SecurityElement.Escape(UCase(MsgType)) & """>" & SecurityElement.Escape(MsgText & strExtra) & "</Msg>"
            Catch
                Throw
            End Try
        End Function

        ' Puts the "|"-separated parameters into the placeholders {0}, {1}, ... of a message text.
        Public Shared Function FnAssgnMsgParam(ByVal strParams As String, ByVal strTemplate As String) As String
            Try
                Dim arrParams() As String = strParams.Split("|"c)
                For intI As Integer = 0 To arrParams.Length - 1
                    strTemplate = strTemplate.Replace("{" & intI & "}", arrParams(intI))
                Next
                Return strTemplate
            Catch
                Throw
            End Try
        End Function

        ' Inner XML of the first element of that name, "" when there is none.
        Public Shared Function GetTagValue(ByVal strXml As String, ByVal strTagName As String) As String
            Try
                Dim xmlDoc As New XmlDocument
                xmlDoc.LoadXml(strXml)
                If xmlDoc.DocumentElement.Name = strTagName Then Return xmlDoc.DocumentElement.InnerXml
                Dim xmlNode As XmlNode = xmlDoc.GetElementsByTagName(strTagName).Item(0)
                Return If(xmlNode Is Nothing, "", xmlNode.InnerXml)
            Catch
                Throw
            End Try
        End Function

        ' Caption XML: <Captions><Table Name=".."><Field Name="..">caption</Field></Table></Captions>.
        ' A field with no caption is shown by its name.
        Public Shared Function FnReadCaption(ByVal strCaptionXml As String, ByVal strTableName As String, ByVal strFieldName As String) As String
            Try
                If String.IsNullOrEmpty(strCaptionXml) Then Return strFieldName
                Dim xmlDoc As New XmlDocument
                xmlDoc.LoadXml(strCaptionXml)
                Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode("//Table[@Name='" & strTableName & "']/Field[@Name='" & strFieldName & "']")
                Return If(xmlNode Is Nothing, strFieldName, xmlNode.InnerText)
            Catch
                Throw
            End Try
        End Function
    End Class
End Namespace
