' Creates and voids carrier shipments for one batch shipment row. It builds XML request strings,
' posts them over HTTP and writes the parsed reply back to SQL Server. processShipment_SOAP looks
' up package weight and dimensions for the row and nests a carrier ShipmentRequest, a drawn label
' and a packing slip inside an outer processRequest envelope. It posts that to shippingurl and
' stores the tracking number, freight and status on the row in XCARRIER_BATCH_SHIPMENTS.
' voidShipment_SOAP sends the row's tracking number with account credentials and tokens, saves any
' tokens the reply returns against the account, sets the row's status, and cancels the supplier
' shipment record when the status is Voided or Cancelled. Both routines take no arguments and read
' their inputs from the public fields, so d, account and connectionstring, plus plant, service and
' shippingurl or TrackingNo and IsSupplier as each routine needs, must be assigned first.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Holds the inputs that the two shipment routines read: the batch row d, plant, account, service,
''' connection string and gateway URL. The caller sets these before calling either routine. A failed
''' shipment is logged and thrown to the caller; a failed void is logged.
''' </summary>
Public Class WMS_UPS
    Private upsProcessor As New UPS_Process()
    ''' <summary>
    ''' Endpoint that processShipment_SOAP posts its envelope to. voidShipment_SOAP ignores it and
    ''' posts to its own fixed address.
    ''' </summary>
    Public shippingurl As String = ""
    Public connectionstring As String = ""
    ''' <summary>
    ''' Supplies the name, contact, phone and address for both the Shipper and ShipFrom blocks, and
    ''' the left column of the drawn label.
    ''' </summary>
    Public plant As New PLANTADDRESS
    ''' <summary>
    ''' Carries the user id, password, account number, REST URL and REST tokens. UPSAccount is used
    ''' both as ShipperNumber and as the bill-to account, and the void routine uses it as the key
    ''' when saving refreshed tokens.
    ''' </summary>
    Public account As New Accounts
    Public ubatchid As String = ""
    Public uPLANTID As String = ""
    Public s As String = ""
    ''' <summary>
    ''' Carrier service code written unchanged into Service/Code. Only "03" also fills the packing
    ''' slip's SERVICE text; any other code leaves that element empty.
    ''' </summary>
    Public service As String = ""
    ''' <summary>
    ''' url and str are set by field initializers when the object is constructed, so they hold the
    ''' empty defaults of shippingurl and connectionstring at that moment, not later assignments.
    ''' The routines read shippingurl and connectionstring directly.
    ''' </summary>
    Dim url As String = shippingurl
    Dim str As String = connectionstring
    Dim lindex As String = ""
    ''' <summary>
    ''' The batch shipment row being processed. Most columns are read by name (SHIPTO fields, PO,
    ''' BatchNo, ID, ECS_SHIPPINGNO), but the dimension id is read by position 19, so it depends on
    ''' the column order of whatever query filled the row.
    ''' </summary>
    Public d As DataRow
    ''' <summary>
    ''' Read only by voidShipment_SOAP, which sends it to the carrier and also requires it to match
    ''' the stored tracking_no before updating the row's status.
    ''' </summary>
    Public TrackingNo As String = ""
    ''' <summary>
    ''' Compared after ToUpper with "TRUE", so "true" or "True" select the supplier batch table. Any
    ''' other value, including the empty default, selects XCARRIER_BATCH_SHIPMENTS.
    ''' </summary>
    Public IsSupplier As String = ""
    Public SUPPLIER_PLANTID As String = ""
    Dim objSaveShipment As New SaveShipment
    ''' <summary>
    ''' Combines a date given as M/D/YYYY with the current clock time into a sortable timestamp. The
    ''' input must contain at least two slashes, or dateParts(2) is out of range. For "3/7/2024" at
    ''' 9:05:02 the result is "2024-03-07T09:05:02".
    ''' </summary>
    Public Function getDate(sdate As String)
        Dim dateParts As String()
        ' Splits on "/" only. The month and day are zero-padded below, while the year part is used
        ' exactly as it appears.
        dateParts = sdate.Split("/"c)
        '== FORMAT=>  MM/DD/YYYY
        Dim hour As String = Now.Hour
        Dim min As String = Now.Minute
        Dim sec As String = Now.Second
        ' Val reads the leading digits, and padding is added only when the part is a single
        ' character. "3" becomes "03", while "03" and "12" pass through unchanged.
        If Val(dateParts(0)) < 10 Then
            If dateParts(0).Length < 2 Then
                dateParts(0) = "0" & dateParts(0)
            End If
        End If
        If Val(dateParts(1)) < 10 Then
            If dateParts(1).Length < 2 Then
                dateParts(1) = "0" & dateParts(1)
            End If
        End If
        ' Now.Hour converts to an unpadded string, so hour 9 becomes "9" and is padded here to
        ' "09". Minute and second follow the same rule below.
        If Val(hour) < 10 Then
            hour = "0" & hour
        End If
        If Val(min) < 10 Then
            min = "0" & min
        End If
        If Val(sec) < 10 Then
            sec = "0" & sec
        End If
        ' The year is copied as given, so "3/7/24" produces "24-03-07T..." Any text after the
        ' second slash is kept too, so "3/7/2024 10:00" puts "2024 10:00" where the year goes.
        Return dateParts(2) & "-" & dateParts(0) & "-" & dateParts(1) & "T" & hour & ":" & min & ":" & sec
    End Function

    ''' <summary>
    ''' Runs one shipment for row d in a fixed order: dimension lookup, request assembly, HTTP post,
    ''' reply parsing, then the row update. Lookup problems are swallowed and fall back to defaults.
    ''' Exceptions from the post, the XML parse or the update reach the outer catch, are passed to
    ''' UPS_Process.AddQuery and are rethrown.
    ''' </summary>
    Sub processShipment_SOAP()
        Dim shiptype As String = ""
        Try
            ' Only code "03" is given a readable name. shiptype feeds the packing slip SERVICE
            ' element, not the carrier request, which receives the raw code.
            If service = "03" Then
                shiptype = "UPS Ground"
            End If

        Catch ex As Exception

        End Try

        ' Defaults used when no dimension row exists or its values cannot be read. The weight
        ' falls back to "1.0", and an empty len means no Dimensions element is sent.
        Dim propwt As String = "1.0"
        Dim len As String = ""
        Dim width As String = ""
        Dim height As String = ""
        Try

            Dim dimensionQuery As String = "select * from XCARRIER_DIMENSION where [DIMENSION_ID]=@DimensionId"
            Dim dimensionData As New DataSet
            Using cn As New SqlConnection(connectionstring)
                Dim da As New SqlDataAdapter(dimensionQuery, cn)
                ' The dimension id comes from position 19 of the row's ItemArray. A different
                ' column order in the source row would look up a different value.
                da.SelectCommand.Parameters.AddWithValue("@DimensionId", d.ItemArray(19).ToString())
                da.Fill(dimensionData)
                ' With zero matching rows, all defaults remain. With several rows, only the first
                ' is used.
                If dimensionData.Tables(0).Rows.Count > 0 Then
                    Try
                        ' A DBNull WEIGHT cannot be assigned to a String, so the exception is
                        ' caught and propwt stays "1.0".
                        Dim weight As String = dimensionData.Tables(0).Rows(0).Item("WEIGHT")
                        ' FormatNumber rounds to two places, so "12.5" becomes "12.50". It uses
                        ' the current culture and groups digits, so 1234 can become "1,234.00".
                        propwt = FormatNumber(weight, 2)
                    Catch ex As Exception

                    End Try
                    Try
                        ' These are assigned in order inside one try, so a null WIDTH leaves len
                        ' set but width and height empty. That later makes CInt fail and drops the
                        ' whole Dimensions block.
                        len = dimensionData.Tables(0).Rows(0).Item("LENGTH")
                        width = dimensionData.Tables(0).Rows(0).Item("WIDTH")
                        height = dimensionData.Tables(0).Rows(0).Item("HEIGHT")
                    Catch ex As Exception

                    End Try
                End If
            End Using
        Catch ex As Exception

        End Try


        Try

            Dim soapString As String

            soapString = ""
            ' The outer envelope wraps a processRequest call. Its strContents1 element holds a
            ' complete second envelope as nested markup, not as escaped text, followed by the
            ' tname and opt fields after strContents1 closes.
            soapString = soapString + "<soap:Envelope xmlns:xsd='http://www.w3.org/2001/XMLSchema' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'  xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'>"
            soapString = soapString + "<soap:Body>"
            soapString = soapString + "<processRequest xmlns='processRequest'>"
            soapString = soapString + "<strContents1>"
            soapString = soapString + "<soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:v1='http://www.ups.com/XMLSchema/XOLTWS/UPSS/v1.0' xmlns:v11='http://www.ups.com/XMLSchema/XOLTWS/Ship/v1.0' xmlns:v12='http://www.ups.com/XMLSchema/XOLTWS/Common/v1.0' xmlns:v13='http://www.ups.com/XMLSchema/XOLTWS/IF/v1.0'>"
            ' The PWC block sits inside the inner envelope ahead of its Header. It carries
            ' settings for the receiving service, including the carrier URL from the account,
            ' which differs from the shippingurl this request is posted to.
            soapString = soapString + "<PWC xmlns='processRequest'>"
            soapString = soapString + "<OriginalResponseRequired>1</OriginalResponseRequired>"
            soapString = soapString + "<PrinterID></PrinterID>"
            soapString = soapString + "<URL>" & account.UPS_REST_URL & "</URL>"
            soapString = soapString + "<ProxyAddress />"
            soapString = soapString + "<PortNo />"
            soapString = soapString + "<NetWorkID />"
            soapString = soapString + "<NetWorkPassword />"
            soapString = soapString + "<VersionID />"
            soapString = soapString + "<PrintCommercialInvoice />"

            ' The label is described as a list of PWC elements. STRING entries carry a font and an
            ' X,Y position, LINE entries carry two endpoints, and the BARCODE entry carries a box
            ' size. The ship-from text sits at X=30 and the ship-to text at X=420, each stepping
            ' down by 30 from Y=30.
            Dim tlabel As String = ""
            tlabel = tlabel + "<PWLabel>" + vbNewLine
            tlabel = tlabel + "<PRINTERID></PRINTERID>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>BOLD</STYLE>"
            tlabel = tlabel + "</FONT>"
            tlabel = tlabel + "<VALUE>Ship From:</VALUE>"
            tlabel = tlabel + "<X>30</X>"
            tlabel = tlabel + "<Y>30</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>REGULAR</STYLE>"
            tlabel = tlabel + "</FONT>"
            ' Plant values are concatenated without XML escaping. Only ampersands are escaped,
            ' later, over the whole string.
            tlabel = tlabel + "<VALUE>" & plant.company + "</VALUE>"
            tlabel = tlabel + "<X>30</X>"
            tlabel = tlabel + "<Y>60</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>REGULAR</STYLE>"
            tlabel = tlabel + "</FONT>"
            tlabel = tlabel + "<VALUE>" & plant.streetAddress1 & "</VALUE>"
            tlabel = tlabel + "<X>30</X>"
            tlabel = tlabel + "<Y>90</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>REGULAR</STYLE>"
            tlabel = tlabel + "</FONT>"
            ' City, state and zip share one line, for example "Springfield, IL   62701" with three
            ' spaces before the zip.
            tlabel = tlabel + "<VALUE>" & plant.city & ", " & plant.state & "   " & plant.zipcode & "</VALUE>"
            tlabel = tlabel + "<X>30</X>"
            tlabel = tlabel + "<Y>120</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>BOLD</STYLE>"
            tlabel = tlabel + "</FONT>"
            tlabel = tlabel + "<VALUE>Ship To:</VALUE>"
            tlabel = tlabel + "<X>420</X>"
            tlabel = tlabel + "<Y>30</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>REGULAR</STYLE>"
            tlabel = tlabel + "</FONT>"
            ' The ship-to column prints SHIPTOADDRESSLINE1 first. The company name does not appear
            ' on the label.
            tlabel = tlabel + "<VALUE>" & d("SHIPTOADDRESSLINE1") & "</VALUE>"
            tlabel = tlabel + "<X>420</X>"
            tlabel = tlabel + "<Y>60</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>REGULAR</STYLE>"
            tlabel = tlabel + "</FONT>"
            tlabel = tlabel + "<VALUE>" & d("SHIPTOADDRESSLINE2") & vbNewLine & "" & "</VALUE>"
            tlabel = tlabel + "<X>420</X>"
            tlabel = tlabel + "<Y>90</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>REGULAR</STYLE>"
            tlabel = tlabel + "</FONT>"
            tlabel = tlabel + "<VALUE>" & d("SHIPTOCITY") & ", " & d("SHIPTOSTATE") & "  " & d("SHIPTOZIPCODE") & "</VALUE>"
            tlabel = tlabel + "<X>420</X>"
            tlabel = tlabel + "<Y>120</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>REGULAR</STYLE>"
            tlabel = tlabel + "</FONT>"
            ' The country is fixed to US for the label, the packing slip and the carrier request
            ' alike.
            tlabel = tlabel + "<VALUE>US</VALUE>"
            tlabel = tlabel + "<X>420</X>"
            tlabel = tlabel + "<Y>150</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>24</SIZE>"
            tlabel = tlabel + "<STYLE>BOLD</STYLE>"
            tlabel = tlabel + "</FONT>"
            ' The lower section begins at Y=560, the same height as the horizontal rule drawn
            ' there, and its text lines step down by 60.
            tlabel = tlabel + "<VALUE>Customer: " & d("SHIPTOADDRESSLINE1") & "</VALUE>"
            tlabel = tlabel + "<X>30</X>"
            tlabel = tlabel + "<Y>560</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>24</SIZE>"
            tlabel = tlabel + "<STYLE>BOLD</STYLE>"
            tlabel = tlabel + "</FONT>"
            ' The customer order number is always printed empty.
            tlabel = tlabel + "<VALUE>Customer Order # : " & "" & "</VALUE>"
            tlabel = tlabel + "<X>30</X>"
            tlabel = tlabel + "<Y>620</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>24</SIZE>"
            tlabel = tlabel + "<STYLE>BOLD</STYLE>"
            tlabel = tlabel + "</FONT>"
            ' The column name "S# O# #" is looked up by that exact text in row d.
            tlabel = tlabel + "<VALUE>WM.com PO #: " & d("S# O# #") & "</VALUE>"
            tlabel = tlabel + "<X>30</X>"
            tlabel = tlabel + "<Y>680</Y>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>REGULAR</STYLE>"
            tlabel = tlabel + "</FONT>"
            ' The processing date comes from Now without padding, so 7 March 2024 prints as
            ' "3/7/2024".
            tlabel = tlabel + "<VALUE>Processing Date: " & Now.Month & "/" & Now.Day & "/" & Now.Year & "</VALUE>"
            tlabel = tlabel + "<X>30</X>"
            tlabel = tlabel + "<Y>740</Y>"
            tlabel = tlabel + "</PWC>"

            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>25</SIZE>"
            tlabel = tlabel + "<STYLE>BOLD</STYLE>"
            tlabel = tlabel + "</FONT>"
            tlabel = tlabel + "<VALUE>Wal-Mart Associate Scan ASN Below</VALUE>"
            tlabel = tlabel + "<X>90</X>"
            tlabel = tlabel + "<Y>800</Y>"
            tlabel = tlabel + "</PWC>"

            '' =====LINES=======
            tlabel = tlabel + "<PWC>"
            ' The four lines drawn from here form a border from (10,10) to (790,1190). Later lines
            ' add a divider at X=400 between the two address columns down to Y=320, and rules
            ' across at Y=320, 560 and 880.
            tlabel = tlabel + "<TYPE>LINE</TYPE>"
            tlabel = tlabel + "<SIZE>4</SIZE>"
            tlabel = tlabel + "<X>10</X>"
            tlabel = tlabel + "<Y>10</Y>"
            tlabel = tlabel + "<X1>790</X1>"
            tlabel = tlabel + "<Y1>10</Y1>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>LINE</TYPE>"
            tlabel = tlabel + "<SIZE>4</SIZE>"
            tlabel = tlabel + "<X>10</X>"
            tlabel = tlabel + "<Y>1190</Y>"
            tlabel = tlabel + "<X1>790</X1>"
            tlabel = tlabel + "<Y1>1190</Y1>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>LINE</TYPE>"
            tlabel = tlabel + "<SIZE>4</SIZE>"
            tlabel = tlabel + "<X>790</X>"
            tlabel = tlabel + "<Y>10</Y>"
            tlabel = tlabel + "<X1>790</X1>"
            tlabel = tlabel + "<Y1>1190</Y1>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>LINE</TYPE>"
            tlabel = tlabel + "<SIZE>4</SIZE>"
            tlabel = tlabel + "<X>10</X>"
            tlabel = tlabel + "<Y>10</Y>"
            tlabel = tlabel + "<X1>10</X1>"
            tlabel = tlabel + "<Y1>1190</Y1>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>LINE</TYPE>"
            tlabel = tlabel + "<SIZE>4</SIZE>"
            tlabel = tlabel + "<X>400</X>"
            tlabel = tlabel + "<Y>10</Y>"
            tlabel = tlabel + "<X1>400</X1>"
            tlabel = tlabel + "<Y1>320</Y1>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>LINE</TYPE>"
            tlabel = tlabel + "<SIZE>4</SIZE>"
            tlabel = tlabel + "<X>10</X>"
            tlabel = tlabel + "<Y>320</Y>"
            tlabel = tlabel + "<X1>790</X1>"
            tlabel = tlabel + "<Y1>320</Y1>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>LINE</TYPE>"
            tlabel = tlabel + "<SIZE>4</SIZE>"
            tlabel = tlabel + "<X>10</X>"
            tlabel = tlabel + "<Y>560</Y>"
            tlabel = tlabel + "<X1>790</X1>"
            tlabel = tlabel + "<Y1>560</Y1>"
            tlabel = tlabel + "</PWC>"
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>LINE</TYPE>"
            tlabel = tlabel + "<SIZE>4</SIZE>"
            tlabel = tlabel + "<X>10</X>"
            tlabel = tlabel + "<Y>880</Y>"
            tlabel = tlabel + "<X1>790</X1>"
            tlabel = tlabel + "<Y1>880</Y1>"
            tlabel = tlabel + "</PWC>"

            '''' BARCODES ======
            tlabel = tlabel + "<PWC>"
            tlabel = tlabel + "<TYPE>STRING</TYPE>"
            tlabel = tlabel + "<FONT>"
            tlabel = tlabel + "<NAME>ARIAL</NAME>"
            tlabel = tlabel + "<SIZE>20</SIZE>"
            tlabel = tlabel + "<STYLE>BOLD</STYLE>"
            tlabel = tlabel + "</FONT>"
            ' The same fixed value is printed as text here and encoded in the barcode that
            ' follows; it does not come from row d.
            tlabel = tlabel + "<VALUE>" & "00001719210002873894" & "</VALUE>"
            tlabel = tlabel + "<X>240</X>"
            tlabel = tlabel + "<Y>960</Y>"
            tlabel = tlabel + "</PWC>"

            tlabel = tlabel + "<PWC>"
            ' The barcode box starts at (40,1000) and spans 700 by 160, so it ends at (740,1160),
            ' inside the border that ends at (790,1190).
            tlabel = tlabel + "<TYPE>BARCODE</TYPE>"
            tlabel = tlabel + "<VALUE>" & "00001719210002873894" & "</VALUE>"
            tlabel = tlabel + "<X>40</X>"
            tlabel = tlabel + "<Y>1000</Y>"
            tlabel = tlabel + "<WIDTH>700</WIDTH>"
            tlabel = tlabel + "<HEIGHT>160</HEIGHT>"
            tlabel = tlabel + "</PWC>"

            tlabel = tlabel + "</PWLabel>"

            ' ECSReports opens with the label and then the packing slip report, and it closes
            ' after the slip, before the PWC block ends.
            soapString = soapString + "<ECSReports>" + tlabel

            soapString = soapString + "<WalmartPackingSlipReport>"
            soapString = soapString + "<WalmartPACKINGSLIP>"
            ' The order-by fields are sent empty. Only the ship-to fields, PO, date, carrier and
            ' service are filled from data.
            soapString = soapString + "<ORDERBYCOMPANY></ORDERBYCOMPANY>"
            soapString = soapString + "<ORDERBYADDRESS1></ORDERBYADDRESS1>"
            soapString = soapString + "<ORDERBYADDRESS2></ORDERBYADDRESS2>"
            soapString = soapString + "<ORDERBYCITY></ORDERBYCITY>"
            soapString = soapString + "<ORDERBYSTATE></ORDERBYSTATE>"
            soapString = soapString + "<ORDERBYCOUNTRY></ORDERBYCOUNTRY>"
            soapString = soapString + "<ORDERBYZIP></ORDERBYZIP>"
            soapString = soapString + "<SHIPTOCOMPANY>" & d("SHIPTOCOMPANY") & "</SHIPTOCOMPANY>"
            soapString = soapString + "<SHIPTOADDRESS1>" & d("SHIPTOADDRESSLINE1") & " </SHIPTOADDRESS1>"
            soapString = soapString + "<SHIPTOADDRESS2>" & d("SHIPTOADDRESSLINE2") & "</SHIPTOADDRESS2>"
            soapString = soapString + "<SHIPTOCITY>" & d("SHIPTOCITY") & "</SHIPTOCITY>"
            soapString = soapString + "<SHIPTOSTATE>" & d("SHIPTOSTATE") & "</SHIPTOSTATE>"
            soapString = soapString + "<SHIPTOCOUNTRY>US</SHIPTOCOUNTRY>"
            soapString = soapString + "<SHIPTOZIP>" & d("SHIPTOZIPCODE") & "</SHIPTOZIP>"
            ' DateTime.Now is concatenated with its default ToString, so the text follows the
            ' current culture, for example "3/7/2024 9:05:02 AM" under en-US.
            soapString = soapString + "<SHIPDATE>" & DateTime.Now & "</SHIPDATE>"
            soapString = soapString + "<PONO>" & d("PO") & "</PONO>"
            soapString = soapString + "<ORDERNO>" & "" & "</ORDERNO>"
            soapString = soapString + "<CARRIER>UPS</CARRIER>"
            soapString = soapString + "<SERVICE>" & shiptype & "</SERVICE>"
            soapString = soapString + "<SUBTOTAL></SUBTOTAL>"
            soapString = soapString + "<SHIPPINGHANDLING>0.00</SHIPPINGHANDLING>"
            soapString = soapString + "<SALESTAX></SALESTAX>"
            soapString = soapString + "<SHIPMENTTOTAL></SHIPMENTTOTAL>"
            ' ASN and RETURNBARCODE are fixed literals, not values from the row.
            soapString = soapString + "<ASN>*00001719210002873894*</ASN>"
            soapString = soapString + "<RETURNBARCODE>*022319508101198*</RETURNBARCODE>"
            soapString = soapString + "<PACKAGES>"
            soapString = soapString + "<ITEMS>"
            ' The slip always lists a single placeholder item with quantity 1.
            soapString = soapString + "<QUANTITY>1</QUANTITY>"
            soapString = soapString + "<MODEL>1</MODEL>"
            soapString = soapString + "<ITEMNO>1</ITEMNO>"
            soapString = soapString + "<ITEMDESCRIPTION>Des</ITEMDESCRIPTION>"
            soapString = soapString + "<UNITPRICE></UNITPRICE>"
            soapString = soapString + "<TOTALPRICE></TOTALPRICE>"
            soapString = soapString + "</ITEMS>"
            soapString = soapString + "</PACKAGES>"

            soapString = soapString + "</WalmartPACKINGSLIP>"
            soapString = soapString + "</WalmartPackingSlipReport>"
            soapString = soapString + "</ECSReports>"
            soapString = soapString + "</PWC>"
            ' The inner envelope's header carries the account user id and password from account.
            ' The access license number is the literal text shown, not read from account.
            soapString = soapString + "<soapenv:Header>"
            soapString = soapString + "<v1:UPSSecurity>"
            soapString = soapString + "<v1:UsernameToken>"
            soapString = soapString + "<v1:Username>" & account.UPSUserid & "</v1:Username>"
            soapString = soapString + "<v1:Password>" & account.UPSPassword & "</v1:Password>"
            soapString = soapString + "</v1:UsernameToken>"
            soapString = soapString + "<v1:ServiceAccessToken>"
            soapString = soapString + "<v1:AccessLicenseNumber>YOUR_UPS_ACCESS_LICENSE_NUMBER</v1:AccessLicenseNumber>"
            soapString = soapString + "</v1:ServiceAccessToken>"
            soapString = soapString + "</v1:UPSSecurity>"
            soapString = soapString + "</soapenv:Header>"
            soapString = soapString + "<soapenv:Body>"
            soapString = soapString + "<v11:ShipmentRequest>"
            soapString = soapString + "<v12:Request>"
            soapString = soapString + "<v12:RequestOption>nonvalidate</v12:RequestOption>"
            soapString = soapString + "</v12:Request>"
            soapString = soapString + "<v11:Shipment>"
            soapString = soapString + "<v11:Description>products</v11:Description>"

            ' Shipper and ShipFrom are both filled from plant. Only Shipper carries ShipperNumber,
            ' and ShipFrom has no third address line.
            soapString = soapString + "<v11:Shipper>"
            soapString = soapString + "<v11:Name>" & plant.company & "</v11:Name>"
            soapString = soapString + "<v11:AttentionName>" & plant.contact & "</v11:AttentionName>"
            soapString = soapString + "<v11:TaxIdentificationNumber />"
            soapString = soapString + "<v11:Phone>"
            soapString = soapString + "<v11:Number>" & plant.Phone & "</v11:Number>"
            soapString = soapString + "<v11:Extension />"
            soapString = soapString + "</v11:Phone>"
            soapString = soapString + "<v11:ShipperNumber>" & account.UPSAccount & "</v11:ShipperNumber>"
            soapString = soapString + "<v11:FaxNumber />"
            soapString = soapString + "<v11:EMailAddress />"
            soapString = soapString + "<v11:Address>"
            soapString = soapString + "<v11:AddressLine>" & plant.streetAddress1 & "</v11:AddressLine>"
            soapString = soapString + "<v11:AddressLine>" & plant.streetAddress2 & "</v11:AddressLine>"
            soapString = soapString + "<v11:AddressLine />"
            soapString = soapString + "<v11:City>" & plant.city & "</v11:City>"
            soapString = soapString + "<v11:StateProvinceCode>" & plant.state & "</v11:StateProvinceCode>"
            soapString = soapString + "<v11:PostalCode>" & plant.zipcode & "</v11:PostalCode>"
            soapString = soapString + "<v11:CountryCode>" & plant.country & "</v11:CountryCode>"
            soapString = soapString + "</v11:Address>"
            soapString = soapString + "</v11:Shipper>"
            soapString = soapString + "<v11:ShipTo>"
            soapString = soapString + "<v11:Name>" & d("SHIPTOCOMPANY") & "</v11:Name>"
            soapString = soapString + "<v11:AttentionName>" & d("SHIPTOCONTACT") & "</v11:AttentionName>"
            soapString = soapString + "<v11:TaxIdentificationNumber />"
            soapString = soapString + "<v11:Phone>"
            ' The ship-to phone is a fixed literal, not a value from row d.
            soapString = soapString + "<v11:Number>9999999999</v11:Number>"
            soapString = soapString + "<v11:Extension />"
            soapString = soapString + "</v11:Phone>"
            soapString = soapString + "<v11:FaxNumber />"
            soapString = soapString + "<v11:EMailAddress />"
            soapString = soapString + "<v11:Address>"
            soapString = soapString + "<v11:AddressLine>" & d("SHIPTOADDRESSLINE1") & "</v11:AddressLine>"
            soapString = soapString + "<v11:AddressLine >" & d("SHIPTOADDRESSLINE2") & "</v11:AddressLine>"
            soapString = soapString + "<v11:AddressLine />"
            soapString = soapString + "<v11:City>" & d("SHIPTOCITY") & "</v11:City>"
            soapString = soapString + "<v11:StateProvinceCode>" & d("SHIPTOSTATE") & "</v11:StateProvinceCode>"
            soapString = soapString + "<v11:PostalCode>" & d("SHIPTOZIPCODE") & "</v11:PostalCode>"
            soapString = soapString + "<v11:CountryCode>US</v11:CountryCode>"
            soapString = soapString + "</v11:Address>"
            soapString = soapString + "</v11:ShipTo>"
            soapString = soapString + "<v11:ShipFrom>"
            soapString = soapString + "<v11:Name>" & plant.company & "</v11:Name>"
            soapString = soapString + "<v11:AttentionName>" & plant.contact & "</v11:AttentionName>"
            soapString = soapString + "<v11:TaxIdentificationNumber />"
            soapString = soapString + "<v11:Phone>"
            soapString = soapString + "<v11:Number>" & plant.Phone & "</v11:Number>"
            soapString = soapString + "<v11:Extension />"
            soapString = soapString + "</v11:Phone>"
            soapString = soapString + "<v11:FaxNumber />"
            soapString = soapString + "<v11:Address>"
            soapString = soapString + "<v11:AddressLine>" & plant.streetAddress1 & "</v11:AddressLine>"
            soapString = soapString + "<v11:AddressLine>" & plant.streetAddress2 & "</v11:AddressLine>"
            soapString = soapString + "<v11:City>" & plant.city & "</v11:City>"
            soapString = soapString + "<v11:StateProvinceCode>" & plant.state & "</v11:StateProvinceCode>"
            soapString = soapString + "<v11:PostalCode>" & plant.zipcode & "</v11:PostalCode>"
            soapString = soapString + "<v11:CountryCode>" & plant.country & "</v11:CountryCode>"
            soapString = soapString + "</v11:Address>"
            soapString = soapString + "</v11:ShipFrom>"
            soapString = soapString + "<v11:PaymentInformation>"
            soapString = soapString + "<v11:ShipmentCharge>"
            ' Charge type 01 is billed to the same account number sent as ShipperNumber.
            soapString = soapString + "<v11:Type>01</v11:Type>"
            soapString = soapString + "<v11:BillShipper>"
            soapString = soapString + "<v11:AccountNumber>" & account.UPSAccount & "</v11:AccountNumber>"
            soapString = soapString + "</v11:BillShipper>"
            soapString = soapString + "</v11:ShipmentCharge>"
            soapString = soapString + "</v11:PaymentInformation>"
            soapString = soapString + "<v11:ShipmentRatingOptions>"
            soapString = soapString + "<v11:NegotiatedRatesIndicator />"
            soapString = soapString + "</v11:ShipmentRatingOptions>"
            soapString = soapString + "<v11:Service>"
            soapString = soapString + "<v11:Code>" & service & "</v11:Code>"
            soapString = soapString + "</v11:Service>"

            soapString = soapString + "<v11:ShipmentServiceOptions />"

            soapString = soapString + "<v11:Package>"
            soapString = soapString + "<v11:Description>Products</v11:Description>"
            soapString = soapString + "<v11:Packaging>"
            ' Packaging code 02 is used for every package, regardless of the dimension row.
            soapString = soapString + "<v11:Code>02</v11:Code>"
            soapString = soapString + "</v11:Packaging>"

            ' The Dimensions block is built only when len is non-empty. CInt uses banker's
            ' rounding, so a length of "12.5" is sent as 12 and "13.5" as 14. A non-numeric width
            ' or height throws, td is reset to empty, and the package is sent without dimensions.
            Dim td As String = ""
            Try
                If len <> "" Then
                    td = td + "<v11:Dimensions>"
                    td = td + "<v11:UnitOfMeasurement>"
                    td = td + "<v11:Code>IN</v11:Code>"
                    td = td + "</v11:UnitOfMeasurement>"
                    td = td + "<v11:Length>" & CInt(len) & "</v11:Length>"
                    td = td + "<v11:Width>" & CInt(width) & "</v11:Width>"
                    td = td + "<v11:Height>" & CInt(height) & "</v11:Height>"
                    td = td + "</v11:Dimensions>"
                End If
            Catch ex As Exception
                td = ""
            End Try
            soapString = soapString + td
            soapString = soapString + "<v11:PackageWeight>"
            soapString = soapString + "<v11:UnitOfMeasurement>"
            soapString = soapString + "<v11:Code>LBS</v11:Code>"
            soapString = soapString + "</v11:UnitOfMeasurement>"
            ' The weight is propwt from the lookup, "1.0" by default, in pounds.
            soapString = soapString + "<v11:Weight>" & propwt & "</v11:Weight>"
            soapString = soapString + "</v11:PackageWeight>"
            ' Reference numbers with codes 03 and 04 are sent with empty values.
            soapString = soapString + "<v11:ReferenceNumber>"
            soapString = soapString + "<v11:Code>03</v11:Code>"
            soapString = soapString + "<v11:Value>" & "" & "</v11:Value>"
            soapString = soapString + "</v11:ReferenceNumber>"
            soapString = soapString + "<v11:ReferenceNumber>"
            soapString = soapString + "<v11:Code>04</v11:Code>"
            soapString = soapString + "<v11:Value></v11:Value>"
            soapString = soapString + "</v11:ReferenceNumber>"
            soapString = soapString + "<v11:PackageServiceOptions />"
            soapString = soapString + "</v11:Package>"
            soapString = soapString + "</v11:Shipment>"
            soapString = soapString + "<v11:LabelSpecification>"
            soapString = soapString + "<v11:LabelImageFormat>"
            ' Requests a GIF label image on 4 by 6 stock.
            soapString = soapString + "<v11:Code>GIF</v11:Code>"
            soapString = soapString + "</v11:LabelImageFormat>"
            soapString = soapString + "<v11:LabelStockSize>"
            soapString = soapString + "<v11:Height>4</v11:Height>"
            soapString = soapString + "<v11:Width>6</v11:Width>"
            soapString = soapString + "</v11:LabelStockSize>"
            soapString = soapString + "</v11:LabelSpecification>"
            soapString = soapString + "</v11:ShipmentRequest>"
            soapString = soapString + "</soapenv:Body>"
            soapString = soapString + "</soapenv:Envelope>"
            soapString = soapString + "</strContents1>"

            ' The file name is built from BatchNo with an empty suffix, so batch 123 gives
            ' "XCARRIER_UPS_123_.xml".
            soapString = soapString + "<tname>XCARRIER_UPS_" & d("BatchNo") & "_" & "" & ".xml</tname>"
            soapString = soapString + "<isEncript/>"
            ' opt1 holds the text " xmlns='processRequest'" as element content, and opt10 is "Y".
            ' The other option elements are sent empty.
            soapString = soapString + "<opt1> xmlns='processRequest'</opt1><opt2></opt2><opt3/><opt4/><opt5/><opt6/><opt7/><opt8/><opt9/>"
            soapString = soapString + "<opt10>Y</opt10>"

            soapString = soapString + "</processRequest>"
            soapString = soapString + "</soap:Body>"
            soapString = soapString + "</soap:Envelope>"

            Try
                ' This runs on the fully assembled envelope, so every ampersand in a field value,
                ' label text or address becomes &amp;. Only ampersands are escaped here. Angle
                ' brackets inside a value pass through as markup.
                soapString = soapString.Replace("&", "&amp;")
            Catch ex As Exception

            End Try

            ' AllowAutoRedirect is False, so a 3xx reply comes back as a response rather than
            ' being followed. It then fails the OK check below, and the row is left unchanged
            ' without an exception.
            Dim request As HttpWebRequest = WebRequest.Create(shippingurl)
            request.AllowAutoRedirect = False
            request.Method = "POST"
            request.ContentType = "text/xml"

            Dim rs As Stream = request.GetRequestStream()
            ' The body is sent as UTF-8, so non-ASCII characters in addresses or names reach the
            ' gateway as they are.
            Dim requestBody As Byte() = System.Text.Encoding.UTF8.GetBytes(soapString)
            rs.Write(requestBody, 0, requestBody.Length)
            rs.Close()

            Dim HttpWResp As HttpWebResponse = Nothing
            ' HttpWebRequest throws WebException for 4xx and 5xx replies, which goes to the outer
            ' catch and is rethrown to the caller.
            HttpWResp = CType(request.GetResponse(), HttpWebResponse)

            ' The body is read and the row updated only for status 200. Any other status that does
            ' not throw ends the routine silently.
            If (HttpWResp.StatusCode = HttpStatusCode.OK) Then

                Dim responseStream As Stream = HttpWResp.GetResponseStream()
                ' No encoding is passed, so StreamReader reads UTF-8 unless a byte-order mark says
                ' otherwise.
                Dim reader As New System.IO.StreamReader(responseStream)
                Dim content As String = reader.ReadToEnd()
                reader.Close()
                HttpWResp.Close()
                Dim doc As New XmlDocument()
                ' A reply that is not well-formed XML throws here and reaches the outer catch.
                doc.LoadXml(content)
                Dim tracking_no As String = ""
                Dim cost As String = ""
                Dim status As String = ""
                Try
                    ' The first element named Error supplies the status text; without one the
                    ' status is "Processed". GetElementsByTagName matches the element's full name,
                    ' so a prefixed name such as "ns:Error" would not match.
                    If doc.GetElementsByTagName("Error").Count > 0 Then
                        status = doc.GetElementsByTagName("Error")(0).InnerText
                    Else
                        status = "Processed"
                    End If
                Catch ex As Exception

                End Try
                Try

                    ' A missing TrackingNumber makes the index return Nothing, and the
                    ' NullReferenceException is caught. tracking_no and cost then stay empty. If
                    ' the tracking number is present but TotalFreight is missing, only cost stays
                    ' empty.
                    tracking_no = doc.GetElementsByTagName("TrackingNumber")(0).InnerText 'gets the inner text of the TrackingNumber tag
                    ' The currency text is stripped, so "12.34USD" is stored as "12.34".
                    cost = doc.GetElementsByTagName("TotalFreight")(0).InnerText.Replace("USD", "")


                Catch ex As Exception

                End Try
                Try
                    cost = cost.Replace("USD", "")
                Catch ex As Exception

                End Try

                ' The update still runs when tracking_no or cost is empty, so a failed shipment
                ' stores an empty tracking number and the error text as status. It matches on
                ' batchno and ID, so only this row receives the three values.
                Using cn As New SqlConnection(connectionstring)
                    Try
                        Dim sqlstr As String = "update XCARRIER_BATCH_SHIPMENTS set Tracking_No =@TrackingNo,Freight=@Freight , status=@Status  where batchno=@BatchNo and ID=@ID  "

                        Dim cmd As New SqlCommand(sqlstr, cn)
                        cmd.Parameters.AddWithValue("@TrackingNo", tracking_no)
                        cmd.Parameters.AddWithValue("@Freight", cost)
                        cmd.Parameters.AddWithValue("@Status", status)
                        ' "batchno" and "BatchNo" resolve to the same column because DataRow
                        ' lookups ignore case when no exact match exists.
                        cmd.Parameters.AddWithValue("@BatchNo", d("batchno").ToString())
                        cmd.Parameters.AddWithValue("@ID", d("ID").ToString())
                        cn.Open()

                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch ex As Exception
                        ' A failed update is rethrown to the outer catch, which records the
                        ' message and rethrows again. The caller sees the exception even though
                        ' the carrier already created the shipment.
                        Throw
                    End Try
                End Using

            End If

        Catch ex As Exception
            ' Records the message and rethrows, preserving the original exception for the caller.
            UPS_Process.AddQuery(ex.Message)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Voids the shipment whose tracking number is in TrackingNo for row d. Every exception that
    ''' reaches the outer catch is recorded through UPS_Process.AddQuery and not rethrown, so the
    ''' caller cannot detect a failed void by exception. The outcome shows only in the status stored
    ''' on the row.
    ''' </summary>
    Sub voidShipment_SOAP()
        UPS_Process.AddQuery("entered the void soap")
        Try
            Dim soapString As String
            soapString = ""
            ' Unlike the shipment request, this is a single envelope. processRequest takes its
            ' namespace from the default xmlns declared on the envelope, and strContents1 holds
            ' plain Request elements instead of a nested envelope.
            soapString = soapString + "<?xml version='1.0' encoding='utf-8' ?> "
            soapString = soapString + "<soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns='processRequest'>"
            soapString = soapString + "<soapenv:Body>"
            soapString = soapString + "<processRequest>"
            soapString = soapString + "<strContents1>"
            soapString = soapString + "<Request>"
            UPS_Process.AddQuery("request me ghusa")
            soapString = soapString + "<Carrier>UPS</Carrier>"
            ' Sends the current REST access and refresh tokens with the request. The reply may
            ' return new ones, which are saved to the account table below.
            soapString = soapString + "<UserID>" & account.UPSUserid & "</UserID>"
            soapString = soapString + "<Password>" & account.UPSPassword & "</Password>"
            soapString = soapString + "<AccountNumber>" & account.UPSAccount & "</AccountNumber>"
            soapString = soapString + "<AccessToken>" & account.UPS_REST_ACCESS_TOKEN & "</AccessToken>"
            soapString = soapString + "<RefreshToken>" & account.UPS_REST_REFRESH_TOKEN & "</RefreshToken>"
            soapString = soapString + "<RESTAPI>TRUE</RESTAPI>"
            soapString = soapString + "<URL>" & account.UPS_REST_URL & "</URL>"
            UPS_Process.AddQuery("carrier detail agya ")
            ' In a custom format "/" is replaced by the current culture's date separator, so a
            ' culture using "." would send "03.07.2024".
            soapString = soapString + "<ShipDate>" & DateTime.Now.ToString("MM/dd/yyyy") & "</ShipDate>"
            soapString = soapString + "<Package>"
            soapString = soapString + "<TrackingNumber>" & TrackingNo & "</TrackingNumber>"
            soapString = soapString + "</Package>"
            soapString = soapString + "</Request>"
            soapString = soapString + "</strContents1>"
            ' For batch 123 the file name is "ECSVOID_123_UPS_TEST.xml".
            soapString = soapString + "<tname>ECSVOID_" & d("BatchNo") & "_UPS_" & "TEST" & ".xml</tname>"
            soapString = soapString + "<isEncript/>"
            soapString = soapString + "<opt1/>"
            soapString = soapString + "<opt2></opt2><opt3/><opt4/><opt5/><opt6/><opt7/><opt8/><opt9/>"
            soapString = soapString + "<opt10>Y</opt10>"
            soapString = soapString + "</processRequest>"
            soapString = soapString + "</soapenv:Body>"
            soapString = soapString + "</soapenv:Envelope>"
            ' The lazy .*? together with the backreference \1 ends each match at that element's
            ' own closing tag. Singleline lets a value span lines. "<Password>abc</Password>" is
            ' logged as "<Password>****</Password>". This logging happens before ampersands are
            ' escaped.
            UPS_Process.AddQuery(Regex.Replace(soapString, "<(Password|AccessToken|RefreshToken)>.*?</\1>", "<$1>****</$1>", RegexOptions.Singleline))
            Try
                ' Escapes every ampersand in the assembled envelope, after the masked copy has
                ' been logged.
                soapString = soapString.Replace("&", "&amp;")
            Catch ex As Exception
                UPS_Process.AddQuery(ex.Message)
            End Try
            UPS_Process.AddQuery("aaaaaaaaaaaaaaagya")
            '===================================================
            Dim request As HttpWebRequest = WebRequest.Create("https://xcarrier.test.example/ECSAPI/service.asmx")
            request.AllowAutoRedirect = False
            request.Method = "POST"
            request.ContentType = "text/xml"
            Dim rs As Stream = request.GetRequestStream()
            Dim requestBody As Byte() = System.Text.Encoding.UTF8.GetBytes(soapString)
            rs.Write(requestBody, 0, requestBody.Length)
            ' Closing the request stream sits in its own try, so a failure there is recorded and
            ' the routine still goes on to GetResponse.
            Try
                rs.Close()
                rs.Dispose()
            Catch ex As Exception
                UPS_Process.AddQuery(ex.Message)
            End Try
            Dim HttpWResp As HttpWebResponse = Nothing
            ' A 4xx or 5xx reply throws WebException. It is caught by the outer catch, recorded
            ' and swallowed, so no table is updated.
            HttpWResp = request.GetResponse()
            If (HttpWResp.StatusCode = HttpStatusCode.OK) Then
                Dim responseStream As Stream = HttpWResp.GetResponseStream()
                Dim reader As New System.IO.StreamReader(responseStream)
                ' The body is read in full before the response, stream and reader are closed, each
                ' in its own try, so a failure closing one does not lose content.
                Dim content As String = reader.ReadToEnd()
                Try
                    HttpWResp.Close()
                    HttpWResp.Dispose()
                Catch ex As Exception
                End Try
                Try
                    responseStream.Close()
                    responseStream.Dispose()
                Catch ex As Exception
                End Try
                Try
                    reader.Close()
                    reader.Dispose()
                Catch ex As Exception
                End Try
                Dim doc As New XmlDocument()
                doc.LoadXml(content)
                ' The reply is logged with the same masking used for the request, because it may
                ' carry refreshed tokens.
                UPS_Process.AddQuery("void resp xml_= " & Regex.Replace(content, "<(Password|AccessToken|RefreshToken)>.*?</\1>", "<$1>****</$1>", RegexOptions.Singleline))
                Dim status As String = ""
                Dim ups_rest_refresh_token As String = ""
                Dim ups_rest_access_token As String = ""
                Try
                    Dim statusMessage As String = ""
                    ' A missing StatusMessage throws and is caught, leaving status empty. The
                    ' row's status is then set to an empty string, and no supplier cancellation
                    ' follows.
                    statusMessage = doc.GetElementsByTagName("StatusMessage")(0).InnerText
                    ' Only this exact message maps to "Cancelled". Any other message, such as
                    ' "Voided", is stored as it appears.
                    If statusMessage = "No shipment found within the allowed void period" Then
                        status = "Cancelled"
                    Else
                        status = doc.GetElementsByTagName("StatusMessage")(0).InnerText
                    End If
                Catch ex As Exception
                End Try
                ' If the response lacks a RefreshToken or AccessToken element, the account's
                ' current token is saved again, and the status updates below still run.
                ups_rest_refresh_token = If(doc.GetElementsByTagName("RefreshToken")(0)?.InnerText, If(account.UPS_REST_REFRESH_TOKEN, ""))
                ups_rest_access_token = If(doc.GetElementsByTagName("AccessToken")(0)?.InnerText, If(account.UPS_REST_ACCESS_TOKEN, ""))
                Using cn As New SqlConnection(connectionstring)
                    Dim Query As String = ""
                    Try
                        ''----------------------------------   UPDATE  ------------------------------------------
                        Query = "UPDATE XCARRIER_SUPPLIER_CARRIER SET REST_REFRESH_TOKEN =@RefreshToken, REST_ACCESS_TOKEN =@AccessToken " & " WHERE ACCOUNT_NUMBER=@AccountNumber " & " AND CARRIER = 'UPS'"
                        UPS_Process.AddQuery("post void upfdate query  = " & Query)
                    Catch ex As Exception
                    End Try
                    cn.Open()
                    Dim cmdupdate As SqlCommand = New SqlCommand(Query, cn)
                    cmdupdate.Parameters.AddWithValue("@RefreshToken", ups_rest_refresh_token)
                    cmdupdate.Parameters.AddWithValue("@AccessToken", ups_rest_access_token)
                    ' A Nothing account number becomes an empty string, which then matches only
                    ' rows with an empty ACCOUNT_NUMBER.
                    cmdupdate.Parameters.AddWithValue("@AccountNumber", If(account.UPSAccount, ""))
                    cmdupdate.ExecuteNonQuery()
                    cn.Close()
                End Using
                UPS_Process.AddQuery("post void upfdate query")
                Using cn As New SqlConnection(connectionstring)
                    Dim sqlstr As String = ""
                    Dim cmd As SqlCommand
                    Try
                        ' "TRUE" in any letter case chooses the supplier batch table. Both
                        ' statements use the same parameters.
                        If IsSupplier.ToUpper = "TRUE" Then
                            ' tracking_no is part of the match, so the row's status changes only
                            ' if its stored tracking number equals TrackingNo.
                            sqlstr = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set status=@Status where batchno=@BatchNo and ID=@ID and tracking_no=@TrackingNo"
                            UPS_Process.AddQuery("status update batch= " & sqlstr)
                        Else
                            sqlstr = "update XCARRIER_BATCH_SHIPMENTS set [Status] =@Status  where batchno=@BatchNo and ID=@ID and tracking_no=@TrackingNo  "
                            UPS_Process.AddQuery("status update non batch= " & sqlstr)
                        End If
                    Catch ex As Exception
                    End Try
                    cn.Open()
                    cmd = New SqlCommand(sqlstr, cn)
                    cmd.Parameters.AddWithValue("@Status", status)
                    cmd.Parameters.AddWithValue("@BatchNo", d("batchno").ToString())
                    cmd.Parameters.AddWithValue("@ID", d("ID").ToString())
                    ' A Nothing TrackingNo is sent as an empty string, which matches only rows
                    ' whose stored tracking_no is empty.
                    cmd.Parameters.AddWithValue("@TrackingNo", If(TrackingNo, ""))
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
                Try
                    Using cn As New SqlConnection(connectionstring)
                        Dim sqlquery As String = ""
                        ' The supplier shipment is cancelled only when the carrier voided it
                        ' (Voided) or holds no shipment to void (Cancelled); a failure message
                        ' leaves it active.
                        If status <> "Cancelled" AndAlso status <> "Voided" Then Return
                        ' The two timestamps are written into the SQL text as DateTime.Now's
                        ' culture-dependent string, and SQL Server must be able to parse that
                        ' form. Only the shipping number is a parameter.
                        sqlquery = "UPDATE XCARRIER_SUPPLIER_SHIPMENTS SET SHIPMENT_STATUS ='Cancelled',[STATUS_CODE]='CAN',ACTIVE_SHIPMENT=0,SHIP_CANCELLED_DATE='" & DateTime.Now & "', UPDATED_ON='" & DateTime.Now & "'  WHERE SHIPPING_NUM=@ShippingNum "
                        UPS_Process.AddQuery("status update quer 2= " & sqlquery)
                        cn.Open()
                        Dim cmd As New SqlCommand(sqlquery, cn)
                        ' Every supplier shipment whose SHIPPING_NUM equals the row's
                        ' ECS_SHIPPINGNO is marked cancelled and made inactive.
                        cmd.Parameters.AddWithValue("@ShippingNum", d("ECS_SHIPPINGNO").ToString())
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    End Using
                Catch ex As Exception
                    ' A failure here is only recorded. The batch row keeps the status already
                    ' written above.
                    UPS_Process.AddQuery(ex.Message)
                End Try
            End If
        Catch ex As Exception
            ' Catches failures from the post, the XML parse and the first two updates. Each is
            ' recorded and not rethrown.
            UPS_Process.AddQuery(ex.Message)
        End Try
    End Sub
End Class
