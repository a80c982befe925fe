' Validation of the service-tax vouchers: the base voucher's rules, but a line of amount zero is
' taken, as the lines keep their five positions.
Public Class BL_ServiceTaxTxn
    Inherits BL_MiscTrans
    Protected Overrides ReadOnly Property blnZeroAmt As Boolean = True
End Class

Public Class BL_ServiceTaxTxnCPV
    Inherits BL_ServiceTaxTxn
End Class

Public Class BL_ServiceTaxTxn_SO
    Inherits BL_ServiceTaxTxn
End Class
