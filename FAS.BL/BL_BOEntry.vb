' Validation of the BO entry screen (OM_BOEntry): its key is the SAM_tBOEntity row's; the lines
' are checked as the voucher's.
Public Class BL_BOEntry
    Inherits BL_MiscTrans

    ' The BO entity's FASTxnID and BusnDt must be filled in (V002 each). On "0", element 1 is the
    ' screen XML with the messages.
    Public Shadows Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Return FnChkCompulsory(XMLStr, "SAM_tBOEntity", New String() {"FASTxnID", "BusnDt"}, ScrXmlCaption, ScrXmlSchema)
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
