''' <summary>
''' Shipment saving; BatchCancel and WMS_UPS create one and call nothing on it.
''' </summary>
Public Class SaveShipment
End Class
