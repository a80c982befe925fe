Imports WELNONOFRW.FRW

' Key and compulsory-field validation of the task entity screen.
Public Class BL_TaskEntity
    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ' TaskID is always needed; a save (NC, MC, GC) also needs TaskName and TaskType. "-1" or "0"
    ' with the screen XML and a V002 message per empty field.
    Public Function FnKeyFiledValdtion(ByVal XMLStr As String) As String()
        Try
            Dim lstFlds As New List(Of String) From {"TaskID"}
            If {"NC", "MC", "GC"}.Contains(TTXMLMessage.clsXMLMessage.GetTagValue(XMLStr, "evOprtnTag")) Then lstFlds.AddRange({"TaskName", "TaskType"})
            Return FnChkCompulsory(XMLStr, "FAS_tTaskEntity", lstFlds.ToArray(), ScrXmlCaption, ScrXmlSchema)
        Catch
            Throw
        End Try
    End Function
End Class
