Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Voids one FedEx shipment through the gateway at shippingurl. BatchCancel sets the fields and calls
''' voidShipment_SOAP, which saves the batch row's status and, once voided, the supplier shipment's
''' cancellation as the UPS void does. FedEx sends back no carrier tokens to keep.
''' </summary>
Public Class WMS_FEDEX
    ''' <summary>
    ''' The batch row being voided; its BatchNo, ID and ECS_SHIPPINGNO columns are read, so it must
    ''' be set before voidShipment_SOAP is called.
    ''' </summary>
    Public d As DataRow
    Public service As String = ""
    Public plant As New PLANTADDRESS
    ''' <summary>
    ''' Its user, password, account number, tokens and URL go into the request as they are, though
    ''' the field names say UPS.
    ''' </summary>
    Public account As New Accounts
    Public fbatchid As String = ""
    Public fPLANTID As String = ""
    Public connectionstring As String = ""
    Public shippingurl As String = ""
    ''' <summary>
    ''' Sent as the package to void, and it must also equal the row's tracking_no for the status
    ''' update to match any row.
    ''' </summary>
    Public TrackingNo As String = ""
    ''' <summary>
    ''' TRUE in any letter case selects the supplier batch table; any other value, the empty default
    ''' included, selects XCARRIER_BATCH_SHIPMENTS.
    ''' </summary>
    Public IsSupplier As String = ""
    Public SUPPLIER_PLANTID As String = ""

    Sub voidShipment_SOAP()
        UPS_Process.AddQuery("entered the fedex void soap")
        Try
            Dim soapString As String = ""
            soapString = soapString + "<?xml version='1.0' encoding='utf-8' ?> "
            soapString = soapString + "<soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns='processRequest'>"
            soapString = soapString + "<soapenv:Body><processRequest><strContents1><Request>"
            soapString = soapString + "<Carrier>FEDEX</Carrier>"
            soapString = soapString + "<UserID>" & account.UPSUserid & "</UserID>"
            soapString = soapString + "<Password>" & account.UPSPassword & "</Password>"
            soapString = soapString + "<AccountNumber>" & account.UPSAccount & "</AccountNumber>"
            soapString = soapString + "<AccessToken>" & account.UPS_REST_ACCESS_TOKEN & "</AccessToken>"
            soapString = soapString + "<RefreshToken>" & account.UPS_REST_REFRESH_TOKEN & "</RefreshToken>"
            soapString = soapString + "<RESTAPI>TRUE</RESTAPI>"
            soapString = soapString + "<URL>" & account.UPS_REST_URL & "</URL>"
            ' The slashes in this format become the current culture's date separator.
            soapString = soapString + "<ShipDate>" & DateTime.Now.ToString("MM/dd/yyyy") & "</ShipDate>"
            soapString = soapString + "<Package><TrackingNumber>" & TrackingNo & "</TrackingNumber></Package>"
            soapString = soapString + "</Request></strContents1>"
            soapString = soapString + "<tname>ECSVOID_" & d("BatchNo") & "_FEDEX_" & "TEST" & ".xml</tname>"
            soapString = soapString + "<isEncript/><opt1/><opt2></opt2><opt3/><opt4/><opt5/><opt6/><opt7/><opt8/><opt9/><opt10>Y</opt10>"
            soapString = soapString + "</processRequest></soapenv:Body></soapenv:Envelope>"
            ' Each Password, AccessToken or RefreshToken value is masked before logging: the lazy
            ' match and backreference end each element at its own closing tag, so
            ' <Password>ab</Password> is logged as <Password>****</Password>.
            UPS_Process.AddQuery(Regex.Replace(soapString, "<(Password|AccessToken|RefreshToken)>.*?</\1>", "<$1>****</$1>", RegexOptions.Singleline))
            ' Only ampersands are escaped, and only after the log line, so the log shows the raw
            ' values.
            soapString = soapString.Replace("&", "&amp;")

            Dim request As HttpWebRequest = WebRequest.Create(shippingurl)
            request.AllowAutoRedirect = False
            request.Method = "POST"
            request.ContentType = "text/xml"
            Using rs As Stream = request.GetRequestStream()
                Dim requestBody As Byte() = System.Text.Encoding.UTF8.GetBytes(soapString)
                rs.Write(requestBody, 0, requestBody.Length)
            End Using
            Dim content As String
            Using HttpWResp As HttpWebResponse = request.GetResponse()
                ' A non-200 answer that GetResponse returns without throwing ends the void with no
                ' log line and no table change.
                If HttpWResp.StatusCode <> HttpStatusCode.OK Then Return
                Using reader As New StreamReader(HttpWResp.GetResponseStream())
                    content = reader.ReadToEnd()
                End Using
            End Using
            Dim doc As New XmlDocument()
            doc.LoadXml(content)
            UPS_Process.AddQuery("fedex void resp xml_= " & Regex.Replace(content, "<(Password|AccessToken|RefreshToken)>.*?</\1>", "<$1>****</$1>", RegexOptions.Singleline))
            Dim status As String = ""
            Try
                ' A response without StatusMessage throws here, and the exception is swallowed, so
                ' an empty status is written to the row and the supplier shipment is left alone.
                status = doc.GetElementsByTagName("StatusMessage")(0).InnerText
                ' A shipment that is no longer found counts as already cancelled, so the row and
                ' the supplier shipment are marked as if voided.
                If status = "No shipment found within the allowed void period" Then status = "Cancelled"
            Catch ex As Exception
            End Try

            Using cn As New SqlConnection(connectionstring)
                cn.Open()
                Dim batchTable As String = If(IsSupplier.ToUpper = "TRUE", "XCARRIER_SUPPLIER_BATCH_SHIPMENTS", "XCARRIER_BATCH_SHIPMENTS")
                Dim cmd As New SqlCommand("update " & batchTable & " set [Status]=@Status where batchno=@BatchNo and ID=@ID and tracking_no=@TrackingNo", cn)
                cmd.Parameters.AddWithValue("@Status", status)
                cmd.Parameters.AddWithValue("@BatchNo", d("batchno").ToString())
                cmd.Parameters.AddWithValue("@ID", d("ID").ToString())
                cmd.Parameters.AddWithValue("@TrackingNo", If(TrackingNo, ""))
                cmd.ExecuteNonQuery()
                ' Only Cancelled or Voided go on to cancel the supplier shipment; any other status
                ' stops after the batch row update.
                If status <> "Cancelled" AndAlso status <> "Voided" Then Return
                cmd = New SqlCommand("UPDATE XCARRIER_SUPPLIER_SHIPMENTS SET SHIPMENT_STATUS='Cancelled',[STATUS_CODE]='CAN',ACTIVE_SHIPMENT=0,SHIP_CANCELLED_DATE=@CancelledOn,UPDATED_ON=@CancelledOn WHERE SHIPPING_NUM=@ShippingNum", cn)
                cmd.Parameters.AddWithValue("@CancelledOn", DateTime.Now.ToString())
                cmd.Parameters.AddWithValue("@ShippingNum", d("ECS_SHIPPINGNO").ToString())
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Network, XML and SQL failures all end here as one log line, and the caller sees no
            ' exception.
            UPS_Process.AddQuery(ex.Message)
        End Try
    End Sub
End Class
