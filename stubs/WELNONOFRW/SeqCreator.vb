' Replacement for the maker's sequence creator (TTSeqCreator), which can't be had.
Namespace WELNONOFRW.FRW.TTSeqCreator
    Public Class DAComCon_SeqCreator
    End Class

    Public Class clsDAL_SeqCreator
    End Class
End Namespace
