''' <summary>
''' Ships one batch row through WMS_UPS and the gateway, then checks what it writes back. Ship fills
''' the carrier object with the row whose ID is 1, a fixed plant address and the given account,
''' calls processShipment_SOAP and reads that row again, so Reset and AddRow must run first.
''' CancelTests reuses Ship to get a real tracking number.
''' </summary>
Public Class ShipTests
    ''' <summary>Ships the first row of batch B0 as the example does, and reads the row back.</summary>
    Public Shared Function Ship(account As String, Optional url As String = GatewayUrl) As DataRow
        Dim ups As New WMS_UPS()
        ups.d = Row(Batches, "1")
        ups.service = "03"
        ups.plant = New PLANTADDRESS With {.company = "Plant One", .streetAddress1 = "9 Dock Rd", .city = "Joliet", .state = "IL", .zipcode = "60431", .country = "US"}
        ups.account = New Accounts With {.UPSAccount = account}
        ups.connectionstring = ConnectionString
        ups.shippingurl = url
        ups.processShipment_SOAP()
        ' Read again, because ups.d is an in-memory copy that does not see what the shipment
        ' saved.
        Return Row(Batches, "1")
    End Function

    <Fact>
    Public Sub GetDateGivesSortableDateWithCurrentTime()
        Dim stamp As String = New WMS_UPS().getDate("3/7/2024")
        ' The month comes first, so 3/7/2024 gives 2024-03-07, while the dash form throws.
        Assert.Matches("^2024-03-07T\d\d:\d\d:\d\d$", stamp)
        Assert.InRange(Math.Abs((Now.TimeOfDay - TimeSpan.Parse(stamp.Substring(11))).TotalSeconds), 0, 2)
        Assert.Throws(Of IndexOutOfRangeException)(Function() New WMS_UPS().getDate("2024-03-07"))
    End Sub

    <Fact>
    Public Sub ShipsRowWithItsDimensionsAndSavesTrackingFreightAndStatus()
        Reset()
        ' Dimension row 7 is linked only to row 1, so row 2 keeps a NULL dimension.
        Query("INSERT INTO XCARRIER_DIMENSION VALUES (@p0, @p1, @p2, @p3, @p4)", "7", "2.5", "12", "10", "8")
        AddRow(Batches, "1", "B0", "UPS", "UPS Ground", "", "Open", dimensionId:="7")
        AddRow(Batches, "2", "B0", "UPS", "UPS Ground", "", "Open")
        Dim shipped = Ship("A1B2C3")
        Assert.StartsWith("1ZA1B2C3", CStr(shipped("Tracking_No")))
        ' The stand-in's ground rate for 2.5 lb: 8.00 + 1.50 a pound.
        Assert.Equal("11.75", CStr(shipped("Freight")))
        Assert.Equal("Processed", CStr(shipped("Status")))
        ' Row 2 is untouched: its empty tracking number joined to Open gives " Open".
        Assert.Equal(" Open", CStr(Row(Batches, "2")("Tracking_No") & " " & Row(Batches, "2")("Status")))
    End Sub

    <Fact>
    Public Sub GatewayErrorBecomesTheStatusAndLeavesNoTrackingNumber()
        Reset()
        AddRow(Batches, "1", "B0", "UPS", "UPS Ground", "", "Open")
        Dim failed = Ship("")
        Assert.Equal("The shipper number is missing.", CStr(failed("Status")))
        Assert.Equal("", CStr(failed("Tracking_No")))
        ' Swapping service for missing gives an address with no page. The WebException escapes
        ' Ship, and the row keeps the status from the earlier failure.
        Assert.Throws(Of Net.WebException)(Sub() Ship("A1B2C3", GatewayUrl.Replace("service", "missing")))
        Assert.Equal("The shipper number is missing.", CStr(Row(Batches, "1")("Status")))
    End Sub
End Class
