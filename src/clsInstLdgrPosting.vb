Imports System.Text.Json
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess

' Instrument-ledger posting of the voucher screens: the header and detail rows of the <Ledger>
' chunks and, once a voucher is approved, its FAS voucher (FASDet row and TransactionDetails
' lines). Runs on the connection and transaction the screen opened under strUnqID.
Public Class clsInstLdgrPosting
    Public Property ScrXmlCaption As String

    ' Inserts or updates each chunk's HeaderLdgr and DetailLdgr rows (the detail takes its
    ' header's branch), removes the "WH" rows of strDelXml and writes the FAS voucher when its
    ' records are given. (1) the messages passed in; (2) "0": nothing for P042.
    Public Function FnInsertInstLdgrEntry(ByVal strUnqID As String, ByVal strLdgrXml As String, Optional ByVal strDelXml As String = "", Optional ByVal strFASRecs As String = "", Optional ByVal strFASDet As String = "", Optional ByVal strModule As String = "", Optional ByVal strLang As String = "", Optional ByVal StrErrMsg As String = "", Optional ByVal AllowOverride As Boolean = False, Optional ByVal strExtra As String = "", Optional ByVal objExtra As Object = Nothing) As String()
        Try
            Dim strFASTxnID As String = ""
            For Each xmlChunk As XmlElement In FnRows(strLdgrXml, "Ledger")
                Dim xmlHdr As XmlElement = xmlChunk.GetElementsByTagName("HeaderLdgr")(0)
                Dim xmlDet As XmlElement = xmlChunk.GetElementsByTagName("DetailLdgr")(0)
                xmlDet.SetAttribute("OprBrID", xmlHdr.GetAttribute("OprBrID"))
                FnSaveRow(strUnqID, "INT_tInstLdgrHdr", xmlHdr, """OprBrID"", ""FASTxnID"", ""Ldgr"", ""TxnID""")
                FnSaveRow(strUnqID, "INT_tInstLdgrDet", xmlDet, """OprBrID"", ""FASTxnID"", ""Ldgr"", ""TxnID"", ""TxnIDSubSlNo""")
                strFASTxnID = xmlHdr.GetAttribute("FASTxnID")
            Next
            For Each xmlHdr As XmlElement In FnRows(strDelXml, "HeaderLdgr")
                FnDelRows(strUnqID, "h.""OprBrID"" = @p0 AND h.""FASTxnID"" = @p1 AND h.""Ldgr"" = @p2 AND h.""TxnID"" = @p3", xmlHdr.GetAttribute("OprBrID"), xmlHdr.GetAttribute("FASTxnID"), xmlHdr.GetAttribute("Ldgr"), xmlHdr.GetAttribute("TxnID"))
            Next
            ' A voucher approved as it is created builds FASDet before its number is drawn, so
            ' FASDet then says "0" and the ledger rows' FASTxnID is stored.
            For Each xmlDet As XmlElement In FnRows(strFASDet, "FASDet")
                If Val(xmlDet.GetAttribute("FASTxnID")) = 0 Then xmlDet.SetAttribute("FASTxnID", strFASTxnID)
                FnSaveRow(strUnqID, "FAS_tDayTransHdr", xmlDet, """BrID"", ""FASTxnID""")
                Dim intSlNo As Integer = 0
                For Each xmlRow As XmlElement In FnRows(strFASRecs, "TransactionDetails")
                    intSlNo += 1
                    xmlRow.SetAttribute("FASTxnID", xmlDet.GetAttribute("FASTxnID"))
                    xmlRow.SetAttribute("SlNo", intSlNo)
                    FnSaveRow(strUnqID, "FAS_tDayTrans", xmlRow, """OprtngBrID"", ""FASTxnID"", ""SlNo""")
                Next
            Next
            Return New String() {"-1", StrErrMsg, "0"}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Removes the ledger rows of a voucher (branch, business date, FASTxnID).
    Public Function FnDeleteInstLdgrEntry(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal strBusnsDt As String, ByVal intFASTxnID As Integer, Optional ByVal strExtra As String = "", Optional ByVal strFlag As String = "") As String()
        Try
            FnDelRows(strUnqID, "h.""OprBrID"" = @p0 AND h.""FASTxnID"" = @p1 AND h.""BusnsDt"" = @p2", strOprBrID, intFASTxnID.ToString, strBusnsDt)
            Return New String() {"-1", "", "0"}
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' The elements of that name in root-less XML chunks.
    Private Function FnRows(ByVal strXml As String, ByVal strTag As String) As XmlNodeList
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml("<Rows>" & strXml & "</Rows>")
        Return xmlDoc.GetElementsByTagName(strTag)
    End Function

    ' Updates the row with the element's key values to its non-blank attributes, or inserts it
    ' when there is none. json_populate_record turns the text values into the columns' types.
    Private Sub FnSaveRow(ByVal strUnqID As String, ByVal strTable As String, ByVal xmlRow As XmlElement, ByVal strKeys As String)
        Dim dicRow As New Dictionary(Of String, String)
        For Each xmlAttr As XmlAttribute In xmlRow.Attributes
            dicRow(xmlAttr.Name) = xmlAttr.Value
        Next
        Dim strCols As String = """" & String.Join(""", """, dicRow.Keys) & """"
        Dim strSetCols As String = """" & String.Join(""", """, dicRow.Keys.Where(Function(s) dicRow(s) <> "")) & """"
        Dim strRec As String = " FROM json_populate_record(NULL::""" & strTable & """, @p0::json)"
        Dim strJson As String = JsonSerializer.Serialize(dicRow)
        If DAComCon.FuncExecuteNonQuery(strUnqID, "UPDATE """ & strTable & """ SET (" & strSetCols & ") = (SELECT " & strSetCols & strRec & ") WHERE (" & strKeys & ") = (SELECT " & strKeys & strRec & ")", strJson) = 0 Then
            DAComCon.FuncExecuteNonQuery(strUnqID, "INSERT INTO """ & strTable & """ (" & strCols & ") SELECT " & strCols & strRec, strJson)
        End If
    End Sub

    ' Deletes the ledger header rows (h) matching the condition, with their detail rows.
    Private Sub FnDelRows(ByVal strUnqID As String, ByVal strWhere As String, ByVal ParamArray objValues() As Object)
        DAComCon.FuncExecuteNonQuery(strUnqID, "DELETE FROM ""INT_tInstLdgrDet"" d USING ""INT_tInstLdgrHdr"" h WHERE (d.""OprBrID"", d.""FASTxnID"", d.""Ldgr"", d.""TxnID"") = (h.""OprBrID"", h.""FASTxnID"", h.""Ldgr"", h.""TxnID"") AND " & strWhere & "; DELETE FROM ""INT_tInstLdgrHdr"" h WHERE " & strWhere, objValues)
    End Sub
End Class
