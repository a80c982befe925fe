' Key validation of the branch task parameter screen: the task, branch and execution time of the link.
Public Class BL_BrTaskPrmLink
    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ' "-1" with the screen XML when TaskID, BrId and ExecTime are filled in; otherwise "0" with the
    ' screen XML carrying one V002 per missing field.
    Public Function FnKeyFiledValdtion(ByVal XMLStr As String) As String()
        Try
            Return FnChkCompulsory(XMLStr, "FAS_tTaskPrmLink", New String() {"TaskID", "BrId", "ExecTime"}, ScrXmlCaption, ScrXmlSchema)
        Catch
            Throw
        End Try
    End Function
End Class
