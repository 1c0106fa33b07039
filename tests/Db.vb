<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the stand-ins that tests/run.sh starts, and the rows put into their database.
''' </summary>
Module Db
    Public Const ConnectionString = "Server=127.0.0.1,14330;Database=xcarrier;User Id=sa;Password=stand-in"
    Public Const GatewayUrl = "http://127.0.0.1:18080/ECSAPI/service.asmx"
    ''' <summary>
    ''' AddRow and Row paste these table names into the SQL text, since a table name cannot be a
    ''' parameter.
    ''' </summary>
    Public Const Batches = "XCARRIER_BATCH_SHIPMENTS"
    Public Const SupplierBatches = "XCARRIER_SUPPLIER_BATCH_SHIPMENTS"

    Public Function Query(sql As String, ParamArray values() As String) As DataTable
        Using cn As New SqlConnection(ConnectionString)
            Dim cmd As New SqlCommand(sql, cn)
            For i = 0 To values.Length - 1
                ' Parameters are named @p0, @p1 and so on by position, and a Nothing value is sent
                ' as NULL. One name may appear more than once, as @p0 does in Reset.
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Dim table As New DataTable()
            ' Fill opens and closes the connection itself. It also runs statements that return no
            ' rows and leaves the table empty, so inserts, updates and deletes use this too.
            Call New SqlDataAdapter(cmd).Fill(table)
            Return table
        End Using
    End Function

    ''' <summary>Empties the tables, then adds plant P01's service levels and supplier plant S01's UPS
    ''' credentials.</summary>
    Public Sub Reset()
        For Each table In {Batches, SupplierBatches, "XCARRIER_SUPPLIER_SHIPMENTS", "XCARRIER_DIMENSION", "XCARRIER_SERVICELEVEL", "XCARRIER_SUPPLIER_CARRIER"}
            Query("DELETE FROM " & table)
        Next
        ' Both service levels are for plant P01, and code 03 is the one that ShipTests.Ship sets.
        Query("INSERT INTO XCARRIER_SERVICELEVEL VALUES (@p0, @p1, @p2, @p3), (@p0, @p4, @p5, @p6)", "P01", "UPS", "UPS Ground", "03", "FEDEX", "FedEx Ground", "92")
        ' The insert has no column list, so the eight values follow the table's column order.
        ' old-access is the token that the cancel tests check.
        Query("INSERT INTO XCARRIER_SUPPLIER_CARRIER VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", "S01", "UPS", "A1B2C3", "shipper", "secret-pw", "", "old-access", "refresh-1")
    End Sub

    Public Sub AddRow(table As String, id As String, batchNo As String, carrier As String, service As String, trackingNo As String, status As String, Optional zipcode As String = "62701", Optional dimensionId As String = Nothing)
        ' ECS_SHIPPINGNO becomes SHIP- plus the ID, the ship-to address is fixed, and a Nothing
        ' dimensionId is stored as NULL.
        Query("INSERT INTO " & table & " (ID, BatchNo, PLANT_ID, Carrier, Service, Tracking_No, Status, SHIPDATE, ECS_SHIPPINGNO, SHIPTOCOMPANY, SHIPTOCONTACT, SHIPTOADDRESSLINE1, SHIPTOADDRESSLINE2, SHIPTOCITY, SHIPTOSTATE, SHIPTOZIPCODE, DIMENSION_ID, PO, [S# O# #]) " &
              "VALUES (@p0, @p1, 'P01', @p2, @p3, @p4, @p5, '2026-12-01 10:00:00', @p6, 'Acme', 'Ann Lee', '1 Main St', 'Suite 2', 'Springfield', 'IL', @p7, @p8, 'PO-1', 'SO-1')",
              id, batchNo, carrier, service, trackingNo, status, "SHIP-" & id, zipcode, dimensionId)
    End Sub

    Public Function Row(table As String, id As String) As DataRow
        ' Throws IndexOutOfRangeException when no row has that ID.
        Return Query("SELECT * FROM " & table & " WHERE ID = @p0", id).Rows(0)
    End Function
End Module
