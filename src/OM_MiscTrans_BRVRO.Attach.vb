' The other half of the Partial class: the office-note attachment (shared code in modOffiNote).
Partial Public Class OM_MiscTrans_BRVRO
    Private Sub FnInsertOffiNoteAttch(ByVal strHdrXml As String, ByVal strMnuID As String, ByVal AllowOverride As Boolean)
        FnSaveOffiNoteAttch(strUnqID, strHdrXml)
    End Sub
End Class
