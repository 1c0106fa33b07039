''' <summary>
''' The library's caller, as the batch scheduler calls it:
'''   ship JOB.xml CONNECTIONSTRING     ships each row of the job's batch with UPS
'''   cancel JOB.xml CONNECTIONSTRING   voids the job's batch
''' and then prints the batch's rows as the table holds them.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        ' Any argument count but three, or a command other than ship or cancel, gives exit code 2
        ' before the job file is read.
        If args.Length <> 3 OrElse (args(0) <> "ship" AndAlso args(0) <> "cancel") Then
            Console.Error.WriteLine("usage: Example ship|cancel JOB.xml CONNECTIONSTRING")
            Return 2
        End If
        Dim job As New XmlDocument()
        job.Load(args(1))
        Dim connectionString = args(2)
        ' Returns the trimmed text of the first element with that name; an absent element leaves
        ' the indexer with no node, so reading its text throws and the run stops.
        Dim tag = Function(name As String) job.GetElementsByTagName(name)(0).InnerText.Trim()
        Dim table = "XCARRIER_BATCH_SHIPMENTS"
        Dim columns = {"ID", "Tracking_No", "Freight", "Status"}
        If args(0) = "ship" Then
            Dim plant As New PLANTADDRESS With {.company = tag("COMPANY"), .contact = tag("CONTACT"), .streetAddress1 = tag("ADDRESS1"), .streetAddress2 = tag("ADDRESS2"),
                                                .city = tag("CITY"), .state = tag("STATE"), .zipcode = tag("ZIPCODE"), .country = tag("COUNTRY"), .Phone = tag("PHONE")}
            ' Rows come in ID order from BatchRows, and each row is shipped by its own WMS_UPS
            ' with the same plant and account number.
            For Each row As DataRow In BatchRows(connectionString, table, tag("BATCHID")).Rows
                Dim ups As New WMS_UPS With {.d = row, .service = tag("SERVICE"), .plant = plant, .account = New Accounts With {.UPSAccount = tag("ACCOUNT")},
                                             .connectionstring = connectionString, .shippingurl = tag("SHIPPINGENGINE_URL")}
                ups.processShipment_SOAP()
            Next
        Else
            ' Only the cancel path switches tables, so the printout below reads the supplier table
            ' when ISSUPPIER is TRUE in any letter case.
            If tag("ISSUPPIER").ToUpper() = "TRUE" Then table = "XCARRIER_SUPPLIER_BATCH_SHIPMENTS"
            columns = {"ID", "Carrier", "Tracking_No", "Status"}
            Dim cancel As New BatchCancel With {.connectionstring = connectionString, .xml = job}
            cancel.statBatchCancel()
        End If
        Console.WriteLine(String.Join(vbTab, columns))
        ' The rows are read again after the work, so the printout shows what shipping or voiding
        ' wrote; ship matches BatchNo to BATCHID, and cancel matches it to AUTOID.
        For Each row As DataRow In BatchRows(connectionString, table, tag(If(args(0) = "ship", "BATCHID", "AUTOID"))).Rows
            Console.WriteLine(String.Join(vbTab, columns.Select(Function(c) row(c).ToString())))
        Next
        Return 0
    End Function

    Private Function BatchRows(connectionString As String, table As String, batchNo As String) As DataTable
        Using cn As New SqlConnection(connectionString)
            ' The table name comes only from Main's fixed names; the batch number travels as a
            ' parameter.
            Dim cmd As New SqlCommand("SELECT * FROM " & table & " WHERE BatchNo = @BatchNo ORDER BY ID", cn)
            cmd.Parameters.AddWithValue("@BatchNo", batchNo)
            Dim rows As New DataTable()
            Call New SqlDataAdapter(cmd).Fill(rows)
            Return rows
        End Using
    End Function
End Module
