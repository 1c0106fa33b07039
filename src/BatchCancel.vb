' Voids the shipments of a batch as a background job. It reads the batch parameters from an XML
' request and loads the supplier plant's UPS credentials into a shared Accounts object. It then
' calls a stored procedure for the batch's shipment rows. For each row it looks up the
' service-level code and hands the row to a FedEx or UPS handler, whose voidShipment_SOAP performs
' the void. Progress and errors are written through UPS_Process.AddQuery, and the caller must set
' xml and connectionstring before calling statBatchCancel.
Imports System.Xml
Imports System.Data.SqlClient
Public Class BatchCancel
    Public shippingurl As String = ""
    Public connectionstring As String = ""
    Dim objUpsProcess As New UPS_Process()
    Public xml As New XmlDocument
    Dim plantadd As New PLANTADDRESS
    ''' <summary>
    ''' A single Accounts instance is filled once from the credential query and then given to every
    ''' carrier handler in the loop.
    ''' </summary>
    Dim accountobj As New Accounts
    Dim shipviaobj As New SHIPVIA
    Dim objSaveShipment As SaveShipment = New SaveShipment()

    ''' <summary>
    ''' Takes no arguments; every input comes from the xml document and connectionstring, which is
    ''' copied once into ConnStr and used for each connection opened below.
    ''' </summary>
    Public Sub statBatchCancel()
        Dim ConnStr As String = connectionstring

        'String(s)
        Dim v_Batchid As String = Me.xml.GetElementsByTagName("BATCHID")(0).InnerText.Trim
        ' These reads sit outside the Try, so a missing tag makes the indexer return Nothing, and
        ' InnerText then throws straight to the caller without being logged.
        Dim v_PlantID As String = Me.xml.GetElementsByTagName("PLANTID")(0).InnerText
        shippingurl = Me.xml.GetElementsByTagName("SHIPPINGENGINE_URL")(0).InnerText
        Dim isSupplier As String = Me.xml.GetElementsByTagName("ISSUPPIER")(0).InnerText
        Dim SUPPLIER_PLANTID As String = Me.xml.GetElementsByTagName("SUPPLIER_PLANTID")(0).InnerText
        Dim primaryid As String = Me.xml.GetElementsByTagName("AUTOID")(0).InnerText
        ' Inner failures are logged and skipped, but anything reaching this outer Try is logged
        ' and then rethrown to the caller.
        Try
            Dim sqlQuery = String.Empty
            Dim dsSQL As New DataSet()
            Dim oSQLAdapter As New SqlDataAdapter
            Dim sqlCmd As New SqlCommand()
            Dim dss As New DataSet

            'get accounts UPSACCOUNT
            Try
                Using connection As New SqlConnection(ConnStr)
                    ' Credentials come from the supplier plant (SUPPLIER_PLANTID), not from
                    ' PLANTID, and only the row whose CARRIER is 'UPS' is selected.
                    sqlQuery = "SELECT ACCOUNT_NUMBER,REST_USER_ID,REST_PASSWORD,REST_URL_VOID,REST_ACCESS_TOKEN,REST_REFRESH_TOKEN" + " FROM XCARRIER_SUPPLIER_CARRIER WHERE PLANT_ID=@PLANT_ID  AND CARRIER = 'UPS'"
                    Dim accountCmd As New SqlCommand(sqlQuery, connection)
                    accountCmd.Parameters.AddWithValue("@PLANT_ID", SUPPLIER_PLANTID)
                    oSQLAdapter = New SqlDataAdapter(accountCmd)
                    dsSQL = New DataSet()
                    oSQLAdapter.Fill(dsSQL)
                End Using
            Catch ex As Exception
                ' If the credential lookup fails, the error is only logged and dsSQL stays an
                ' empty DataSet, so the If below skips and the account fields keep their defaults.
                UPS_Process.AddQuery(ex.Message)
            End Try

            UPS_Process.AddQuery("query to fetch db details for voising = " & sqlQuery)

            ' Only the first matching credential row is used, even if the query returns several.
            If dsSQL.Tables.Count > 0 AndAlso dsSQL.Tables(0).Rows.Count > 0 Then

                ' Each column has its own Try, so a DBNull or missing column leaves just that
                ' property unset while the remaining columns are still copied.
                Try
                    accountobj.UPSAccount = dsSQL.Tables(0).Rows(0).Item("ACCOUNT_NUMBER")
                Catch e As Exception
                End Try
                Try
                    accountobj.UPS_REST_ACCESS_TOKEN = dsSQL.Tables(0).Rows(0).Item("REST_ACCESS_TOKEN")
                Catch e As Exception
                End Try
                Try
                    accountobj.UPS_REST_REFRESH_TOKEN = dsSQL.Tables(0).Rows(0).Item("REST_REFRESH_TOKEN")
                Catch e As Exception
                End Try
                Try
                    accountobj.UPSUserid = dsSQL.Tables(0).Rows(0).Item("REST_USER_ID")
                Catch e As Exception
                End Try
                Try
                    accountobj.UPSPassword = dsSQL.Tables(0).Rows(0).Item("REST_PASSWORD")
                Catch e As Exception
                End Try
                Try
                    accountobj.UPS_REST_URL = dsSQL.Tables(0).Rows(0).Item("REST_URL_VOID")
                Catch e As Exception
                End Try
                ' Clears the credential rows; dsSQL is replaced by the batch result set a few
                ' lines further on.
                dsSQL.Clear()
            End If
            UPS_Process.AddQuery("it executed the db query and returned value")
            Dim v_operation As String = Me.xml.GetElementsByTagName("OPERATION")(0).InnerText.Trim
            Dim v_batchdesc As String = Me.xml.GetElementsByTagName("BATCHDESC")(0).InnerText.Trim
            Dim v_batchSrc As String = Me.xml.GetElementsByTagName("BATCHSRC")(0).InnerText.Trim
            Dim v_carrier As String = Me.xml.GetElementsByTagName("CARRIER")(0).InnerText.Trim
            Dim fromdt As String = Me.xml.GetElementsByTagName("FROMDATE")(0).InnerText.Trim
            Dim todt As String = Me.xml.GetElementsByTagName("TODATE")(0).InnerText.Trim
            Dim v_status As String = Me.xml.GetElementsByTagName("STATUS")(0).InnerText.Trim

            Using connection As New SqlConnection(ConnStr)
                sqlCmd.CommandType = CommandType.StoredProcedure
                ' The comparison is case-insensitive, so "true" or "True" selects the supplier
                ' procedure, and any other value selects the regular one.
                If (isSupplier.ToUpper = "TRUE") Then
                    sqlCmd.CommandText = ("USP_INSERT_XCARRIER_SUPPLIER_BATCH_SHIPMENT_DATA")
                Else
                    sqlCmd.CommandText = ("USP_INSERT_XCARRIER_BATCH_SHIPMENT_DATA")
                End If

                ' Each optional parameter is added only when its input is non-empty, which leaves
                ' that parameter to the procedure's own default.
                If v_PlantID.Length > 0 Then sqlCmd.Parameters.AddWithValue("@PLANT_ID", v_PlantID)
                ' The time suffixes widen the range to whole days: FROMDATE starts at midnight and
                ' TODATE ends at the last second of its day.
                If fromdt.Length > 0 Then sqlCmd.Parameters.AddWithValue("@FROMDATE", fromdt & " 00:00:00.000")
                If todt.Length > 0 Then sqlCmd.Parameters.AddWithValue("@TODATE", todt & " 23:59:59.000")
                ' The presence check uses BATCHID, but the value sent as @BATCH_ID is the AUTOID
                ' read earlier.
                If v_Batchid.Length > 0 Then sqlCmd.Parameters.AddWithValue("@BATCH_ID", primaryid)
                If v_batchdesc.Length > 0 Then sqlCmd.Parameters.AddWithValue("@BATCH_DESC", v_batchdesc)
                If v_carrier.Length > 0 Then sqlCmd.Parameters.AddWithValue("@CARRIER", v_carrier)
                If v_batchSrc.Length > 0 Then sqlCmd.Parameters.AddWithValue("@BATCH_SOURCE", v_batchSrc)
                ' Status and operation are fixed values here, regardless of the STATUS and
                ' OPERATION elements in the request.
                sqlCmd.Parameters.AddWithValue("@STATUS", "Shipped")
                sqlCmd.Parameters.AddWithValue("@OPERATION", "BACKGROUNDJOB")
                sqlCmd.Connection = connection
                oSQLAdapter = New SqlDataAdapter(sqlCmd)
                oSQLAdapter.Fill(dss)
                dsSQL = dss
            End Using

            UPS_Process.AddQuery("it executed the stored proceduew")

            Dim ShipDate As String = If(dsSQL.Tables(0).Rows.Count > 0, dsSQL.Tables(0).Rows(0).Item("SHIPDATE"), "")

            If dsSQL.Tables(0).Rows.Count > 0 Then

                ' Every shipment row runs in its own Try, so a failure on one row is logged and
                ' the loop moves on to the next.
                For i = 0 To dsSQL.Tables(0).Rows.Count - 1
                    Try
                        Dim carriername As String = String.Empty
                        Dim trackingNo As String = String.Empty
                        Dim servicelevel As String = String.Empty

                        ' If one of these columns is missing, the later ones keep their empty
                        ' strings; a DBNull value becomes "" through ToString.
                        Try
                            carriername = dsSQL.Tables(0).Rows(i).Item("Carrier").ToString()
                            trackingNo = dsSQL.Tables(0).Rows(i).Item("Tracking_No").ToString()
                            servicelevel = dsSQL.Tables(0).Rows(i).Item("Service").ToString()
                        Catch ex As Exception

                        End Try

                        Dim servicedt As New DataSet

                        ' A new connection is opened for every row to fetch that row's plant,
                        ' carrier and service-level record.
                        Using serviceLevelConnection As New SqlConnection(ConnStr)
                            Try
                                sqlQuery = "select * from XCARRIER_SERVICELEVEL where PLANT_ID=@PLANT_ID  AND CARRIER=@CARRIER  AND SERVICE_LEVEL_NAME=@SERVICE_LEVEL_NAME"
                                Dim serviceCmd As New SqlCommand(sqlQuery, serviceLevelConnection)
                                serviceCmd.Parameters.AddWithValue("@PLANT_ID", v_PlantID)
                                serviceCmd.Parameters.AddWithValue("@CARRIER", carriername)
                                serviceCmd.Parameters.AddWithValue("@SERVICE_LEVEL_NAME", servicelevel)
                                oSQLAdapter = New SqlDataAdapter(serviceCmd)
                                servicedt = New DataSet()
                                ' A failed lookup is swallowed, and servicedt then has no table,
                                ' so the Tables(0).Rows(0) read below throws and the row-level
                                ' catch logs it.
                                oSQLAdapter.Fill(servicedt)
                            Catch ex As Exception

                            End Try
                        End Using

                        Dim carrierUpper As String = carriername.ToUpper
                        ' Carrier matching is by case-insensitive prefix: "FedEx Ground" takes
                        ' this branch, "UPS Ground" takes the next one, and any other carrier is
                        ' skipped without a log entry.
                        If carrierUpper.StartsWith("FEDEX") Then
                            Dim fedex_ As WMS_FEDEX = New WMS_FEDEX()
                            fedex_.d = dsSQL.Tables(0).Rows(i)
                            ' Only the first matching service-level row supplies the code sent to
                            ' the handler.
                            fedex_.service = servicedt.Tables(0).Rows(0).Item("SERVICE_LEVEL_CODE").ToString()
                            fedex_.plant = plantadd
                            fedex_.account = accountobj
                            fedex_.fbatchid = v_Batchid
                            fedex_.fPLANTID = v_PlantID
                            fedex_.connectionstring = connectionstring
                            fedex_.shippingurl = shippingurl
                            fedex_.TrackingNo = trackingNo
                            fedex_.IsSupplier = isSupplier
                            fedex_.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            ' Each handler receives the current DataRow, the service code, the
                            ' shared plant and account objects, and the batch identifiers before
                            ' its void call is made.
                            fedex_.voidShipment_SOAP()

                        ElseIf carrierUpper.StartsWith("UPS") Then
                            Dim ups_ As WMS_UPS = New WMS_UPS()
                            ups_.d = dsSQL.Tables(0).Rows(i)
                            ups_.service = servicedt.Tables(0).Rows(0).Item("SERVICE_LEVEL_CODE").ToString()
                            ups_.plant = plantadd
                            ups_.account = accountobj
                            ups_.connectionstring = connectionstring
                            ups_.shippingurl = shippingurl
                            ups_.ubatchid = v_Batchid
                            ups_.uPLANTID = v_PlantID
                            ups_.TrackingNo = trackingNo
                            ups_.IsSupplier = isSupplier
                            ups_.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            UPS_Process.AddQuery("before entering void function")
                            ' The UPS handler is built the same way as the FedEx one, but it takes
                            ' its batch and plant values through ubatchid and uPLANTID.
                            ups_.voidShipment_SOAP()
                        End If
                    Catch ex As Exception
                        UPS_Process.AddQuery(ex.Message)
                    End Try
                Next

            End If
        Catch ex As Exception
            UPS_Process.AddQuery(ex.Message)
            Throw
        End Try
    End Sub
End Class
