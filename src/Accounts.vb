''' <summary>
''' The carrier credentials of one plant, filled by BatchCancel from XCARRIER_SUPPLIER_CARRIER and read
''' by the shipment and void routines.
''' </summary>
Public Class Accounts
    Public UPSAccount As String
    Public UPSUserid As String
    Public UPSPassword As String
    Public UPS_REST_URL As String
    Public UPS_REST_ACCESS_TOKEN As String
    Public UPS_REST_REFRESH_TOKEN As String
End Class
