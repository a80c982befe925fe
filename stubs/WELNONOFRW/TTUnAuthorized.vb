' Replacement for the maker's maker-checker queue (TTUnAuthorized), which can't be had.
Namespace WELNONOFRW.FRW.TTUnAuthorized
    Public Class TTUnAuthorized
    End Class
End Namespace
