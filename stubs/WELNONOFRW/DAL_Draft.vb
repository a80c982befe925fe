' Replacement for the maker's draft store (TTDraft), which can't be had.
Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft
    End Class
End Namespace
