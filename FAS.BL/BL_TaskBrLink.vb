' Key validation of the task-branch link screen: the branch and execution time of the link.
Public Class BL_TaskBrLink
    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ' "-1" with the screen XML when FAS_tTaskBrLink's BrID and ExecTime are filled in; otherwise
    ' "0" with the screen XML carrying one V002 per missing field.
    Public Function FnKeyFiledValdtion(ByVal XMLStr As String) As String()
        Try
            Return FnChkCompulsory(XMLStr, "FAS_tTaskBrLink", New String() {"BrID", "ExecTime"}, ScrXmlCaption, ScrXmlSchema)
        Catch
            Throw
        End Try
    End Function
End Class
