Imports System.Globalization

''' <summary>
''' The XPay messages that the till sends, and the framing check. A frame on either channel is a
''' 4-byte big-endian length followed by that many bytes of XML.
''' </summary>
Public NotInheritable Class XPayMessage

    Private Shared Function FormatAmount(amount As Decimal) As String
        Return amount.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A card payment, or a refund when lReturns is True.</summary>
    Public Shared Function GetSaleRequest(amount As Decimal, cashback As Decimal, lReturns As Boolean) As XDocument
        Return New XDocument(
            <CardServiceRequest RequestType=<%= If(lReturns, "PaymentRefund", "CardPayment") %>>
                <TotalAmount><%= FormatAmount(amount) %></TotalAmount>
                <CashBackAmount><%= FormatAmount(cashback) %></CashBackAmount>
            </CardServiceRequest>)
    End Function

    ''' <summary>Reverses the payment, or the refund when lReturns is True, that the terminal approved.</summary>
    Public Shared Function GetReversalRequest(amount As Decimal, cashback As Decimal, strSTAN As String, strApprovalCode As String, lReturns As Boolean) As XDocument
        Dim xdRequest = GetSaleRequest(amount, cashback, lReturns)
        xdRequest.Root.Add(<OriginalTransaction RequestType=<%= xdRequest.Root.@RequestType %> STAN=<%= strSTAN %> ApprovalCode=<%= strApprovalCode %>/>)
        xdRequest.Root.@RequestType = "PaymentReversal"
        Return xdRequest
    End Function

    Public Shared Function AllDataReceived(baData As Byte()) As Boolean
        If baData.Length < 4 Then Return False
        Dim baLen = baData.Take(4).ToArray
        If BitConverter.IsLittleEndian Then Array.Reverse(baLen)
        Return baData.Length - 4 >= BitConverter.ToUInt32(baLen, 0)
    End Function

    Public Shared Function GetBlankDeviceResponse() As XDocument
        Return New XDocument(<DeviceResponse><Output/></DeviceResponse>)
    End Function

End Class
