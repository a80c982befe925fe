' Key validation of the Ready-for-EOD screen: the branch, frequency and business date it runs for.
Public Class BL_ReadyForEOD
    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ' "-1" with the screen XML when BrId, Freq and BusnsDt are filled in; otherwise "0" with the
    ' screen XML carrying one V002 per missing field.
    Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Return FnChkCompulsory(XMLStr, "TBLCONTROL", New String() {"BrId", "Freq", "BusnsDt"}, ScrXmlCaption, ScrXmlSchema)
        Catch
            Throw
        End Try
    End Function
End Class
