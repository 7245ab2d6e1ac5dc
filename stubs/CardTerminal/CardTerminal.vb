' Stand-in for the XPay card terminal, which can't be had. It listens on loopback and speaks XPay as
' the till does: each frame is a 4-byte big-endian length, then the XML.
' For each CardServiceRequest it connects to the till's aux port, shows the request on the
' CashierDisplay and, started with --menu, asks the till a GetMenu; then it approves an amount
' within its limit, and a PaymentReversal only of a STAN and approval code that it approved.
' Usage: CardTerminal [--port 15001] [--aux-port 15002] [--limit 100.00] [--menu]
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class XPayTerminal
    Public Property Limit As Decimal = 100D
    Public Property AuxPort As Integer = 15002
    Public Property AskMenu As Boolean = False

    Private _Listener As TcpListener
    Private _STAN As Integer = 0
    Private ReadOnly _Approved As New HashSet(Of String)
    Private ReadOnly _Random As New Random

    Public Shared Sub Main(args As String())
        Dim Arg = Function(name As String, value As String) If(Array.IndexOf(args, name) >= 0, args(Array.IndexOf(args, name) + 1), value)
        Dim oTerminal As New XPayTerminal With {.AuxPort = CInt(Arg("--aux-port", "15002")), .Limit = Decimal.Parse(Arg("--limit", "100.00"), CultureInfo.InvariantCulture), .AskMenu = args.Contains("--menu")}
        oTerminal.Start(CInt(Arg("--port", "15001")))
        Console.WriteLine($"Card terminal stand-in on 127.0.0.1:{Arg("--port", "15001")}, till aux port {oTerminal.AuxPort}, limit {oTerminal.Limit}. Ctrl+C stops it.")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start(port As Integer)
        _Listener = New TcpListener(IPAddress.Loopback, port)
        _Listener.Start()
        Call New Thread(Sub()
                            Do
                                Dim oClient = _Listener.AcceptTcpClient()
                                Call New Thread(Sub() Serve(oClient)) With {.IsBackground = True}.Start()
                            Loop
                        End Sub) With {.IsBackground = True}.Start()
    End Sub

    Private Shared Function ReadFrame(oStream As NetworkStream) As XDocument
        Dim baLen = ReadBytes(oStream, 4)
        If baLen Is Nothing Then Return Nothing
        If BitConverter.IsLittleEndian Then Array.Reverse(baLen)
        Return XDocument.Parse(Encoding.UTF8.GetString(ReadBytes(oStream, CInt(BitConverter.ToUInt32(baLen, 0)))))
    End Function

    Private Shared Function ReadBytes(oStream As NetworkStream, count As Integer) As Byte()
        Dim baData(count - 1) As Byte
        Dim nLen = 0
        Do While nLen < count
            Dim nRead = oStream.Read(baData, nLen, count - nLen)
            If nRead = 0 Then Return Nothing
            nLen += nRead
        Loop
        Return baData
    End Function

    Private Shared Sub WriteFrame(oStream As NetworkStream, xdMessage As XDocument)
        Dim baData = Encoding.UTF8.GetBytes(xdMessage.ToString)
        Dim baLen = BitConverter.GetBytes(CUInt(baData.Length))
        If BitConverter.IsLittleEndian Then Array.Reverse(baLen)
        oStream.Write(baLen.Concat(baData).ToArray, 0, baLen.Length + baData.Length)
    End Sub

    Private Sub Serve(oClient As TcpClient)
        Using oClient
            Dim oStream = oClient.GetStream
            Do
                Dim xdRequest = ReadFrame(oStream)
                If xdRequest Is Nothing Then Exit Do
                Console.WriteLine($"main <- {xdRequest}")
                Dim xeRequest = xdRequest.Root
                Dim strType = xeRequest.@RequestType
                Dim strAmount = xeRequest.<TotalAmount>.Value
                Dim strText = $"{strType} {strAmount}" & If(CDec(Val(xeRequest.<CashBackAmount>.Value)) > 0, $" cashback {xeRequest.<CashBackAmount>.Value}", "")
                AskTill(CType(oClient.Client.RemoteEndPoint, IPEndPoint).Address, strText)

                Dim lSuccess As Boolean
                Dim strSTAN, strApprovalCode As String
                SyncLock _Approved
                    If strType = "PaymentReversal" Then
                        lSuccess = _Approved.Remove($"{xeRequest.<OriginalTransaction>.@STAN}/{xeRequest.<OriginalTransaction>.@ApprovalCode}")
                    Else
                        lSuccess = Decimal.Parse(strAmount, CultureInfo.InvariantCulture) <= Limit
                    End If
                    _STAN += 1
                    strSTAN = _STAN.ToString
                    strApprovalCode = _Random.Next(100000, 1000000).ToString
                    If lSuccess AndAlso strType <> "PaymentReversal" Then _Approved.Add($"{strSTAN}/{strApprovalCode}")
                End SyncLock
                Dim xeResponse = <CardServiceResponse RequestType=<%= strType %> OverallResult=<%= If(lSuccess, "Success", "Failure") %>>
                                     <Terminal STAN=<%= strSTAN %>/>
                                 </CardServiceResponse>
                If lSuccess AndAlso strType <> "PaymentReversal" Then
                    xeResponse.Add(<Tender><TotalAmount><%= strAmount %></TotalAmount>
                                       <Authorisation ApprovalCode=<%= strApprovalCode %> TimeStamp=<%= Now.ToString("yyyy-MM-ddTHH:mm:ss.fffffff", CultureInfo.InvariantCulture) %>/>
                                   </Tender>)
                End If
                Console.WriteLine($"main -> {xeResponse}")
                WriteFrame(oStream, New XDocument(xeResponse))
            Loop
        End Using
    End Sub

    ''' <summary>Shows the request on the till's CashierDisplay and, with AskMenu, asks it a GetMenu.</summary>
    Private Sub AskTill(address As IPAddress, strText As String)
        Using oAux As New TcpClient
            oAux.Connect(address, AuxPort)
            Dim oStream = oAux.GetStream
            Dim Ask = Sub(xeRequest As XElement)
                          WriteFrame(oStream, New XDocument(xeRequest))
                          Console.WriteLine($"aux <- {ReadFrame(oStream)}")
                      End Sub
            Ask(<DeviceRequest RequestType="Output">
                    <Output OutDeviceTarget="CashierDisplay"><TextLine><%= strText %></TextLine><TextLine/></Output>
                </DeviceRequest>)
            If AskMenu Then
                Ask(<DeviceRequest RequestType="Input">
                        <Output OutDeviceTarget="CashierDisplay">
                            <TextLine>Select the account</TextLine>
                            <TextLine MenuItem="1">Cheque</TextLine>
                            <TextLine MenuItem="2">Savings</TextLine>
                            <TextLine MenuItem="3">Credit</TextLine>
                        </Output>
                        <Input InDeviceTarget="CashierKeyboard"><Command TimeOut="30">GetMenu</Command></Input>
                    </DeviceRequest>)
            End If
        End Using
    End Sub
End Class
