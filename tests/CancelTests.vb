''' <summary>
''' Checks how BatchCancel voids one batch. Each test calls Reset and adds batch rows, then Cancel
''' builds the job XML and calls statBatchCancel, and the assertions read the batch tables, the
''' supplier shipment and carrier tables, and the log. Supplier shipments match batch rows by
''' shipping number, so SHIP-2 is the row that AddRow gives ID 2.
''' </summary>
Public Class CancelTests
    Private Shared Sub Cancel(batchNo As String, isSupplier As String, Optional omitTag As String = Nothing)
        Dim job As New BatchCancel With {.connectionstring = ConnectionString}
        ' The batch number goes into both BATCHID and AUTOID unescaped, so it must hold no XML
        ' markup characters. P01 and S01 are the plant and supplier plant that Reset fills.
        job.xml.LoadXml("<JOB><BATCHID>" & batchNo & "</BATCHID><PLANTID>P01</PLANTID><SHIPPINGENGINE_URL>" & GatewayUrl & "</SHIPPINGENGINE_URL>" &
                        "<ISSUPPIER>" & isSupplier & "</ISSUPPIER><SUPPLIER_PLANTID>S01</SUPPLIER_PLANTID><AUTOID>" & batchNo & "</AUTOID>" &
                        "<OPERATION>VOID</OPERATION><BATCHDESC/><BATCHSRC/><CARRIER/><FROMDATE>2026-12-01</FROMDATE><TODATE>2026-12-01</TODATE><STATUS/></JOB>")
        ' Removes only the first element with that name, and every tag here is a direct child of
        ' JOB.
        If omitTag IsNot Nothing Then job.xml.DocumentElement.RemoveChild(job.xml.GetElementsByTagName(omitTag)(0))
        job.statBatchCancel()
    End Sub

    Private Shared Sub AddSupplierShipments(first As String, second As String)
        ' @p0 and @p1 are the two shipping numbers, and @p2 and @p3 are shared by both rows, so
        ' each row starts as Shipped, SHP and active.
        Query("INSERT INTO XCARRIER_SUPPLIER_SHIPMENTS (SHIPPING_NUM, SHIPMENT_STATUS, STATUS_CODE, ACTIVE_SHIPMENT) VALUES (@p0, @p2, @p3, 1), (@p1, @p2, @p3, 1)", first, second, "Shipped", "SHP")
    End Sub

    ''' <summary>Each supplier shipment's status, code and active flag, as "Cancelled CAN 0".</summary>
    Private Shared Sub AssertSupplierShipments(expected As String)
        ' An empty table passes, because the loop then asserts nothing.
        For Each shipment As DataRow In Query("SELECT * FROM XCARRIER_SUPPLIER_SHIPMENTS").Rows
            Assert.Equal(expected, CStr(shipment("SHIPMENT_STATUS") & " " & shipment("STATUS_CODE") & " " & shipment("ACTIVE_SHIPMENT")))
        Next
    End Sub

    <Fact>
    Public Sub VoidsUpsAndFedexRowsAndCancelsTheirSupplierShipments()
        Reset()
        AddRow(Batches, "1", "B0", "UPS", "UPS Ground", "", "Open")
        ' Row 1 sits in B0, outside the cancelled batch. Its gateway-issued tracking number goes
        ' onto row 2 so that the void request carries it.
        Dim issued As String = ShipTests.Ship("A1B2C3")("Tracking_No")
        AddRow(Batches, "2", "B1", "UPS", "UPS Ground", issued, "Shipped")
        AddRow(Batches, "3", "B1", "FedEx", "FedEx Ground", "7946001", "Shipped")
        AddSupplierShipments("SHIP-2", "SHIP-3")

        Cancel("B1", "false")

        Assert.Equal("Voided", CStr(Row(Batches, "2")("Status")))
        Assert.Equal("Cancelled", CStr(Row(Batches, "3")("Status")))
        AssertSupplierShipments("Cancelled CAN 0")
        ' Any value other than the old-access token that Reset stores shows that the cancel
        ' replaced it.
        Assert.NotEqual("old-access", CStr(Query("SELECT REST_ACCESS_TOKEN FROM XCARRIER_SUPPLIER_CARRIER").Rows(0)(0)))
        Dim log = File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "BatchShipmentThread.log"))
        Assert.Contains(log, Function(line) line.Contains("<TrackingNumber>" & issued & "</TrackingNumber>") AndAlso line.Contains("<Password>****</Password>"))
        ' The password that Reset stores may appear in the log only masked.
        Assert.DoesNotContain(log, Function(line) line.Contains("secret-pw"))
    End Sub

    <Fact>
    Public Sub SupplierJobVoidsOnTheSupplierBatchTable()
        Reset()
        AddRow(Batches, "1", "B1", "UPS", "UPS Ground", "1Z0001", "Shipped")
        AddRow(SupplierBatches, "1", "B1", "UPS", "UPS Ground", "1Z0001", "Shipped")
        Cancel("B1", "True")
        Assert.Equal("Cancelled", CStr(Row(SupplierBatches, "1")("Status")))
        Assert.Equal("Shipped", CStr(Row(Batches, "1")("Status")))
    End Sub

    <Fact>
    Public Sub RowWithoutServiceLevelIsSkippedWhileTheOthersVoid()
        Reset()
        ' Plant P01 has service levels only for UPS Ground and FedEx Ground, so Next Day Air finds
        ' none and this row is skipped.
        AddRow(Batches, "1", "B1", "UPS", "UPS Next Day Air", "1Z0001", "Shipped")
        AddRow(Batches, "2", "B1", "FEDEX", "FedEx Ground", "7946001", "Shipped")
        Cancel("B1", "false")
        Assert.Equal("Shipped", CStr(Row(Batches, "1")("Status")))
        Assert.Equal("Cancelled", CStr(Row(Batches, "2")("Status")))
    End Sub

    <Fact>
    Public Sub FailedVoidKeepsTheSupplierShipmentActiveAndItsTokens()
        Reset()
        Query("UPDATE XCARRIER_SUPPLIER_CARRIER SET ACCOUNT_NUMBER = ''")
        AddRow(Batches, "1", "B1", "UPS", "UPS Ground", "1Z0001", "Shipped")
        AddRow(Batches, "2", "B1", "FEDEX", "FedEx Ground", "7946001", "Shipped")
        AddSupplierShipments("SHIP-1", "SHIP-2")
        Cancel("B1", "false")
        ' With no account number, both rows (the FedEx one included) take the error text as their
        ' status, and the supplier shipments and tokens stay as they were.
        Assert.Equal("The account number is missing.", CStr(Row(Batches, "1")("Status")))
        Assert.Equal("The account number is missing.", CStr(Row(Batches, "2")("Status")))
        AssertSupplierShipments("Shipped SHP 1")
        Assert.Equal("old-access", CStr(Query("SELECT REST_ACCESS_TOKEN FROM XCARRIER_SUPPLIER_CARRIER").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub BatchErrorReachesTheCallerWhileAnEmptyBatchDoesNot()
        Reset()
        AddRow(Batches, "1", "B1", "UPS", "UPS Ground", "1Z0001", "Shipped")
        ' Without OPERATION, the NullReferenceException reaches the caller. B9 has no rows, so
        ' that call must finish without throwing.
        Assert.Throws(Of NullReferenceException)(Sub() Cancel("B1", "false", "OPERATION"))
        Cancel("B9", "false")
    End Sub
End Class
