' Validation of the voucher variants: the base voucher's rules, unchanged (OM_MiscTrans_BPVRO
' uses BL_MiscTrans_BPV).
Public Class BL_MiscTrans_BPV
    Inherits BL_MiscTrans
End Class

''' <summary>
''' Overrides nothing, so blnZeroAmt stays False and a line of amount zero raises V002, unlike
''' BL_ServiceTaxTxn.
''' </summary>
Public Class BL_MiscTrans_BPVSO
    Inherits BL_MiscTrans
End Class

Public Class BL_MiscTrans_BRV
    Inherits BL_MiscTrans
End Class

Public Class BL_MiscTrans_BRVRO
    Inherits BL_MiscTrans
End Class

Public Class BL_MiscTrans_BRVSO
    Inherits BL_MiscTrans
End Class

''' <summary>
''' The bulk variant uses the base check unchanged, with no per-line change for its many lines.
''' </summary>
Public Class BL_MiscTrans_BRV_bulk
    Inherits BL_MiscTrans
End Class

Public Class BL_MiscTrans_CPV
    Inherits BL_MiscTrans
End Class

Public Class BL_MiscTrans_CPVSO
    Inherits BL_MiscTrans
End Class

Public Class BL_MiscTrans_CRV
    Inherits BL_MiscTrans
End Class

Public Class BL_MiscTrans_CRVSO
    Inherits BL_MiscTrans
End Class

Public Class BL_MiscTrans_CRV_bulk
    Inherits BL_MiscTrans
End Class

Public Class BL_MiscTrans_SO
    Inherits BL_MiscTrans
End Class

''' <summary>
''' Lines sum by TxnType, so Debit 100 against Credit 60 appends V600 with "100|60".
''' </summary>
Public Class BL_MiscTrans_bulk
    Inherits BL_MiscTrans
End Class
