''' <summary>
''' Carries report messages (report settings, voucher data) to the application server, as
''' BDSDeliveryManagement does for the others: the reply replaces the request in the argument.
''' </summary>
Public Class BDSRptDeliveryManagement
    Inherits BDSDeliveryManagement
End Class
