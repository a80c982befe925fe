' Validation of the service-tax vouchers: the base voucher's rules, unchanged.
Public Class BL_ServiceTaxTxn
    Inherits BL_MiscTrans
End Class

Public Class BL_ServiceTaxTxnCPV
    Inherits BL_MiscTrans
End Class

Public Class BL_ServiceTaxTxn_SO
    Inherits BL_MiscTrans
End Class
