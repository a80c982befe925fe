' Replacement for the maker's developer utilities (TTDeveloper), which can't be had:
' message texts from Messages.xml and the DataSet/XML conversions the screens use.
Imports System.IO
Imports System.Xml

Namespace WELNONOFRW.FRW.TTDeveloper
    Public Class StrManip
        Private Shared xmlMessages As XmlDocument

        ' Text of a message code in a language (any language when that one has none); the code
        ' itself when Messages.xml has no text for it.
        Public Function FNReadResource(ByVal strCode As String, ByVal strLang As String, ByVal strResType As String) As String
            Try
                If xmlMessages Is Nothing Then
                    Dim xmlDoc As New XmlDocument
                    xmlDoc.Load(Path.Combine(AppContext.BaseDirectory, "Messages.xml"))
                    xmlMessages = xmlDoc
                End If
                Dim xmlNode As XmlNode = xmlMessages.SelectSingleNode("//Msg[@Code='" & strCode & "' and @Lang='" & strLang & "']")
                If xmlNode Is Nothing Then xmlNode = xmlMessages.SelectSingleNode("//Msg[@Code='" & strCode & "']")
                Return If(xmlNode Is Nothing, strCode, xmlNode.InnerText)
            Catch
                Throw
            End Try
        End Function

        ' The DataSet as XML with its schema, so that FnXMLToDS gives back the same tables,
        ' columns and empty strings.
        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Try
                Using swXml As New StringWriter
                    ds.WriteXml(swXml, XmlWriteMode.WriteSchema)
                    Return swXml.ToString()
                End Using
            Catch
                Throw
            End Try
        End Function

        ' The DataSet as XML in attribute format: one element per row, named after its table,
        ' with its columns as attributes, under a root named after the DataSet.
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Try
                Dim xmlDoc As New XmlDocument
                xmlDoc.AppendChild(xmlDoc.CreateElement(XmlConvert.EncodeLocalName(ds.DataSetName)))
                For Each dtTbl As DataTable In ds.Tables
                    For Each drRow As DataRow In dtTbl.Rows
                        If drRow.RowState = DataRowState.Deleted Then Continue For
                        Dim xmlRow As XmlElement = xmlDoc.CreateElement(XmlConvert.EncodeLocalName(dtTbl.TableName))
                        For Each dcCol As DataColumn In dtTbl.Columns
                            xmlRow.SetAttribute(XmlConvert.EncodeLocalName(dcCol.ColumnName), Convert.ToString(drRow(dcCol)))
                        Next
                        xmlDoc.DocumentElement.AppendChild(xmlRow)
                    Next
                Next
                Return xmlDoc.OuterXml
            Catch
                Throw
            End Try
        End Function

        ' Reads element or attribute format XML, with or without an inline schema, into a new
        ' DataSet; root-less row fragments are read as rows of one NewDataSet. Empty text cells
        ' are "".
        Public Function FnXMLToDS(ByVal objXml As Object, Optional ByVal strSchema As String = "") As DataSet
            Try
                Dim ds As New DataSet
                If Not String.IsNullOrEmpty(strSchema) Then ds.ReadXmlSchema(New StringReader(strSchema))
                Dim strXml As String = Convert.ToString(objXml)
                If strXml.Trim() = "" Then Return ds
                Try
                    Dim xmlDoc As New XmlDocument
                    xmlDoc.LoadXml(strXml)
                Catch ex As XmlException
                    strXml = "<NewDataSet>" & strXml & "</NewDataSet>"
                End Try
                ds.ReadXml(New StringReader(strXml))
                Return FnNullToEmpty(ds)
            Catch
                Throw
            End Try
        End Function

        ' The DataSet with "" in its text cells that are NULL.
        Public Shared Function FnNullToEmpty(ByVal ds As DataSet) As DataSet
            For Each dtTbl As DataTable In ds.Tables
                For Each drRow As DataRow In dtTbl.Rows
                    For Each dcCol As DataColumn In dtTbl.Columns
                        If dcCol.DataType Is GetType(String) AndAlso IsDBNull(drRow(dcCol)) Then drRow(dcCol) = ""
                    Next
                Next
                dtTbl.AcceptChanges()
            Next
            Return ds
        End Function
    End Class
End Namespace
