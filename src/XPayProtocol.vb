' Runs one card payment exchange with a card server over TCP: a sale request or a reversal of the
' last authorised sale. The request goes out on the main channel, and the call blocks until a
' framed XML reply arrives. While it waits, a loopback listener on an auxiliary port answers the
' server's device requests, which can show cashier text or ask the cashier to pick a menu option.
' Every request, reply and device message is collected in XPayMessageList, which both paths share
' and lock when adding to it. The list is logged when each call ends, and GetReversal reads it to
' find the sale it reverses, so it depends on an earlier GetAuthorisation in the same instance.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq
Imports J2
Imports J2.XDocumentExtensions
Imports J2_Async_Socket_Listener.J2AsyncSocketServer

Public Class XPayProtocol
    ''' <summary>
    ''' Receives error and information logging from the catch blocks and from both Log overloads, so
    ''' it must be set before either transaction method runs.
    ''' </summary>
    Public Property oLogToEventViewer As IBSPI.ILogToEventViewer = Nothing

    ''' <summary>
    ''' Status text for the caller: warnings carry progress and cashier display lines, and errors
    ''' carry the message of any exception that ends a transaction.
    ''' </summary>
    Public Delegate Sub delProgress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String)
    Public Event Progress As delProgress


    ''' <summary>
    ''' Supplies the server host, both port numbers and Timeout_T0, which is multiplied by 1000 to
    ''' give socket timeouts in milliseconds, so it is treated as seconds.
    ''' </summary>
    Public Property Settings As clsTrustXPayPluginSettings = Nothing
    ''' <summary>
    ''' Both amounts are passed unchanged into the sale and reversal request builders.
    ''' </summary>
    Public Property TenderedAmount As Decimal = 0.0
    Public Property CashbackAmount As Decimal = 0.0

    ''' <summary>
    ''' Holds the messages of the current transaction in arrival order; listener callbacks add to it
    ''' under SyncLock, since they can run while the main call is still waiting.
    ''' </summary>
    Public ReadOnly XPayMessageList As New List(Of XDocument)

    ''' <summary>
    ''' Keeps only CardServiceResponse documents whose OverallResult is Success and orders them by
    ''' the first Authorisation TimeStamp found. LastOrDefault then returns the latest one, or
    ''' Nothing if there is none; the timestamps are compared as strings, not as dates.
    ''' </summary>
    Public Function GetLastAuthorisedTransaction() As XDocument
        Return (From xDoc In XPayMessageList
                Where xDoc.Root.Name.LocalName.Equals("CardServiceResponse", StringComparison.InvariantCultureIgnoreCase) AndAlso
                      xDoc.Elements("CardServiceResponse").Single.@OverallResult.Equals("Success", StringComparison.InvariantCultureIgnoreCase)
                Order By xDoc.Elements("CardServiceResponse").
                            Elements("Tender").Elements("Authorisation").@TimeStamp).LastOrDefault
    End Function

    ''' <summary>
    ''' Same ordering as GetLastAuthorisedTransaction, but without the Success filter, so a failed
    ''' response can be returned.
    ''' </summary>
    Public Function GetLastTransaction() As XDocument
        Return (From xDoc In XPayMessageList
                Where xDoc.Root.Name.LocalName.Equals("CardServiceResponse", StringComparison.InvariantCultureIgnoreCase)
                Order By xDoc.Elements("CardServiceResponse").
                            Elements("Tender").Elements("Authorisation").@TimeStamp).LastOrDefault
    End Function

    ''' <summary>
    ''' Returns True only if no exception occurred, which includes an OverallResult of Success from
    ''' the server; every failure is reported through Progress and the event log instead of being
    ''' thrown.
    ''' </summary>
    Public Function GetAuthorisation(lReturns As Boolean) As Boolean
        Dim lError As Boolean = False
        _AbortingTransaction = False
        ' Starts each sale with an empty history, which discards the messages a later GetReversal
        ' would search.
        XPayMessageList.Clear()
        Try
            ' The listener is started before connecting, so it is already listening when the
            ' server sends device requests during the sale.
            InitAuxChannel()
            Using oClient = New TcpClient(Settings.CardServerNameOrIP, Settings.MainChannelPortNumber)
                oClient.ReceiveTimeout = (Settings.Timeout_T0 * 1000)
                oClient.SendTimeout = (Settings.Timeout_T0 * 1000)

                ' Uses the poll-based check below, not just TcpClient.Connected.
                If Not IsConnected(oClient) Then Throw New Exception("TCP Client Not connected!")

                Using objNetworkStream As NetworkStream = oClient.GetStream
                    Dim baData() As Byte = {}
                    Dim nLen As Integer = 0
                    Dim xdResponse As XDocument = Nothing

                    XPayMessageList.Add(XPayMessage.GetSaleRequest(TenderedAmount, CashbackAmount, lReturns))
                    Dim xdRequest = XPayMessageList.Last

                    If objNetworkStream.CanWrite Then
                        baData = xdRequest.ToXMLString.ToByteArray
                        ' The length header is four bytes in network order; for a 300-byte body,
                        ' GetBytes gives 2C 01 00 00 on a little-endian machine, and the reverse
                        ' makes it 00 00 01 2C.
                        Dim baLen() As Byte = BitConverter.GetBytes(CUInt(baData.Length))
                        If BitConverter.IsLittleEndian Then Array.Reverse(baLen)
                        objNetworkStream.Write((baLen.Concat(baData)).ToArray, 0, baLen.Length + baData.Length)
                    Else
                        Throw New Exception("Cannot write to Network Stream!")
                    End If

                    ' Blocks from here on; the loops below poll every 200 ms, and holding left
                    ' Ctrl with Shift is the only way to abort other than a disconnect or a socket
                    ' error.
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Wait for reply!")

                    'wait for data
                    Do Until objNetworkStream.DataAvailable
                        If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso
                            VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then
                            Throw New Exception("User cancelled the transaction manually!")
                        End If
                        Threading.Thread.Sleep(200)

                    Loop

                    ' A VB ReDim bound gives K_BufferSize + 1 bytes, and the whole reply must fit
                    ' in this buffer.
                    ReDim baData(K_BufferSize)
                    nLen = 0

                    If objNetworkStream.CanRead Then
                        Do
                            If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso
                            VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then
                                Throw New Exception("User cancelled the transaction manually!")
                            End If

                            ' Check if connection is alive
                            If Not IsConnected(oClient) Then
                                Throw New Exception("TCP Client Disconnected!")
                            End If

                            ' Each read appends at offset nLen, so a reply split across several
                            ' packets is rebuilt in order before it is checked.
                            Dim nRead = objNetworkStream.Read(baData, nLen, baData.Length - nLen)
                            nLen += nRead
                        Loop Until XPayMessage.AllDataReceived(baData.Take(nLen).ToArray)
                        ' Skips the 4-byte length header, matching the framing written above, and
                        ' decodes the rest as UTF-8 XML.
                        xdResponse = XDocument.Parse(Encoding.UTF8.GetString(baData.Take(nLen).Skip(4).ToArray))
                        SyncLock XPayMessageList
                            XPayMessageList.Add(xdResponse)
                        End SyncLock
                    Else
                        Throw New Exception("Cannot read from Network Stream!")
                    End If

                    ' Closing here ends the connection before the result check, so a failed result
                    ' still leaves the socket closed.
                    objNetworkStream.Close()
                    oClient.Close()

                    ' A non-success result becomes an exception whose message is the OverallResult
                    ' text, which the catch block reports and turns into a False return.
                    If Not (xdResponse.Root.@OverallResult.Equals("Success", StringComparison.InvariantCultureIgnoreCase)) Then
                        Throw New Exception(xdResponse.Root.@OverallResult)
                    End If
                End Using
            End Using
        Catch ex As Exception
            lError = True
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            oLogToEventViewer.LogErrorToEventViewer.Invoke(ex)
        Finally

            ' Runs on success and failure alike, so the auxiliary port is always released and the
            ' full exchange is logged once.
            StopAuxChannel()
            Dim strMsg As String = String.Concat(Environment.NewLine, Environment.NewLine)
            SyncLock XPayMessageList
                ' Logs every collected document, separated by a blank line.
                Log(String.Join(strMsg, (From xDoc In XPayMessageList Select strXml = xDoc.ToString).ToArray))
            End SyncLock
        End Try

        Return Not lError
    End Function

    ''' <summary>
    ''' Sends a reversal for the latest successful sale in XPayMessageList; the list is not cleared
    ''' first, so the sale must have been made by GetAuthorisation on this same instance.
    ''' </summary>
    Public Function GetReversal(lReturns As Boolean) As Boolean
        Dim lError As Boolean = False
        _AbortingTransaction = False
        Try
            InitAuxChannel()
            Using oClient = New TcpClient(Settings.CardServerNameOrIP, Settings.MainChannelPortNumber)
                oClient.ReceiveTimeout = (Settings.Timeout_T0 * 1000)
                oClient.SendTimeout = (Settings.Timeout_T0 * 1000)

                If Not IsConnected(oClient) Then Throw New Exception("TCP Client Not connected!")

                Using objNetworkStream As NetworkStream = oClient.GetStream
                    Dim baData() As Byte = {}
                    Dim nLen As Integer = 0
                    Dim xdResponse As XDocument = Nothing

                    ' If no successful response is found, or if the STAN or ApprovalCode below is
                    ' empty, nothing is sent, and the method returns False through the catch
                    ' block.
                    Dim xdLastAuthorisedTransaction As XDocument = GetLastAuthorisedTransaction()

                    If xdLastAuthorisedTransaction Is Nothing Then Throw New Exception("Cannot locate last authorised transaction!")

                    ' Single throws if the response has no Terminal element or more than one, and
                    ' that also ends in the catch block.
                    Dim strSTAN As String = xdLastAuthorisedTransaction.Elements("CardServiceResponse").
                                                                       Single.Elements("Terminal").
                                                                       Single.@STAN
                    If strSTAN.IsNullOrEmpty Then Throw New Exception("STAN Not found in the last authorised transaction!")

                    Dim strApprovalCode As String = xdLastAuthorisedTransaction.Elements("CardServiceResponse").
                                                                                Single.Elements("Tender").Single.
                                                                                Elements("Authorisation").Single.@ApprovalCode
                    If strApprovalCode.IsNullOrEmpty Then Throw New Exception("ApprovalCode Not found in the last authorised transaction!")

                    ' The request builder receives the STAN and approval code of the sale being
                    ' reversed, together with the current amounts.
                    XPayMessageList.Add(XPayMessage.GetReversalRequest(TenderedAmount, CashbackAmount, strSTAN, strApprovalCode, lReturns))
                    Dim xdRequest = XPayMessageList.Last

                    If objNetworkStream.CanWrite Then
                        baData = xdRequest.ToXMLString.ToByteArray
                        Dim baLen() As Byte = BitConverter.GetBytes(CUInt(baData.Length))
                        If BitConverter.IsLittleEndian Then Array.Reverse(baLen)
                        objNetworkStream.Write((baLen.Concat(baData)).ToArray, 0, baLen.Length + baData.Length)
                    Else
                        Throw New Exception("Cannot write to Network Stream!")
                    End If

                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Wait for reply!")

                    'wait for data
                    Do Until objNetworkStream.DataAvailable
                        If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso
                        VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then
                            Throw New Exception("User cancelled the transaction manually!")
                        End If
                        Threading.Thread.Sleep(200)
                    Loop

                    ReDim baData(K_BufferSize)
                    nLen = 0

                    If objNetworkStream.CanRead Then
                        Do
                            If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso
                            VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then
                                Throw New Exception("User cancelled the transaction manually!")
                            End If

                            ' Check if connection is alive
                            If Not IsConnected(oClient) Then
                                Throw New Exception("TCP Client Disconnected!")
                            End If

                            Dim nRead = objNetworkStream.Read(baData, nLen, baData.Length - nLen)
                            nLen += nRead
                        Loop Until XPayMessage.AllDataReceived(baData.Take(nLen).ToArray)
                        xdResponse = XDocument.Parse(Encoding.UTF8.GetString(baData.Take(nLen).Skip(4).ToArray))
                        SyncLock XPayMessageList
                            XPayMessageList.Add(xdResponse)
                        End SyncLock
                    Else
                        Throw New Exception("Cannot read from Network Stream!")
                    End If

                    objNetworkStream.Close()
                    oClient.Close()

                    If Not (xdResponse.Root.@OverallResult.Equals("Success", StringComparison.InvariantCultureIgnoreCase)) Then
                        Throw New Exception(xdResponse.Root.@OverallResult)
                    End If
                End Using
            End Using
        Catch ex As Exception
            lError = True
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            oLogToEventViewer.LogErrorToEventViewer.Invoke(ex)
        Finally
            StopAuxChannel()
            Dim strMsg As String = String.Concat(Environment.NewLine, Environment.NewLine)
            SyncLock XPayMessageList
                Log(String.Join(strMsg, (From xDoc In XPayMessageList Select strXml = xDoc.ToString).ToArray))
            End SyncLock

        End Try

        Return Not lError
    End Function

#Region "Auxilliary Sockets"

    ''' <summary>
    ''' Used both as the listener buffer size and as the upper bound of the main channel receive
    ''' buffer.
    ''' </summary>
    Const K_BufferSize As Integer = 8192

    ''' <summary>
    ''' Recreated for every transaction by InitAuxChannel and discarded by StopAuxChannel.
    ''' </summary>
    Private WithEvents _AuxChannel As AsynchronousSocketListener = Nothing
    Private _AbortingTransaction As Boolean = False
    ''' <summary>
    ''' Collects auxiliary channel bytes across callbacks until a complete framed message is
    ''' present.
    ''' </summary>
    Private _baDataReceived() As Byte = {}
    Private _LogRowNumber = 0
    ''' <summary>
    ''' Stops any listener left from an earlier call before binding the auxiliary port on loopback,
    ''' so only local clients can connect, and clears any partial message.
    ''' </summary>
    Private Sub InitAuxChannel()
        If _AuxChannel IsNot Nothing Then
            _AuxChannel.Stop()
            _AuxChannel = Nothing
        End If
        _AuxChannel = New AsynchronousSocketListener(AddressOf ProcessDeviceRequest, 1, K_BufferSize)
        _AuxChannel.Start(Settings.AuxChannelPortNumber, IPAddress.Loopback)
        _baDataReceived = {}
    End Sub
    ''' <summary>
    ''' Exceptions are ignored, so a listener that is already Nothing or already stopped does not
    ''' mask the transaction result.
    ''' </summary>
    Private Sub StopAuxChannel()
        Try
            _AuxChannel.Stop()
            _AuxChannel = Nothing
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Poll with SelectRead is true when data is waiting or when the peer has closed the
    ''' connection, so the socket counts as alive if Poll is false or if bytes are available; a poll
    ''' that is true with zero bytes available means the peer has closed.
    ''' </summary>
    Private Function IsConnected(oClient As TcpClient) As Boolean
        Dim lReturn As Boolean = False
        Try
            If oClient.Connected = False Then
                lReturn = False
            Else
                lReturn = Not oClient.Client.Poll(1, SelectMode.SelectRead) OrElse oClient.Available <> 0
            End If
        Catch ex As Exception
            lReturn = False
        End Try
        Return lReturn
    End Function
    ''' <summary>
    ''' Called for each chunk of received data; it acts only once a full message has accumulated,
    ''' then answers Output and Input requests with a device response.
    ''' </summary>
    Private Sub ProcessDeviceRequest(args As SocketAsyncEventArgs)
        Try
            Dim oToken As Token = CType(args.UserToken, Token)

            ' Appends the new chunk to what earlier callbacks left, so a message split across
            ' several receives is handled as one.
            _baDataReceived = _baDataReceived.Concat(oToken.DataReceived).ToArray

            If XPayMessage.AllDataReceived(_baDataReceived) Then
                Dim xdMsg = XDocument.Parse(Encoding.UTF8.GetString(_baDataReceived.Skip(4).ToArray))
                ' Cleared before dispatch, so an exception while handling this message does not
                ' corrupt the next one.
                _baDataReceived = {}
                SyncLock XPayMessageList
                    XPayMessageList.Add(xdMsg)
                End SyncLock

                ' Upper-cased on both sides, so the match ignores case.
                Dim strRequestType As String = xdMsg.Root.@RequestType.ToUpperInvariant
                Select Case strRequestType
                    Case "Output".ToUpperInvariant
                        Dim xdResponse As XDocument

                        ' Only text aimed at CashierDisplay is shown; non-empty TextLine values
                        ' are joined with spaces and raised as a Progress warning, and any other
                        ' target is still answered with Success.
                        If xdMsg.Root.Elements("Output").Single.@OutDeviceTarget.Equals("CashierDisplay", StringComparison.InvariantCultureIgnoreCase) Then
                            Dim strOut As String = String.Join(" ", (From oElem In xdMsg.Root.Elements("Output").Single.Elements
                                                              Where oElem.Name.LocalName.Equals("TextLine", StringComparison.InvariantCultureIgnoreCase) AndAlso
                                                              Not oElem.Value.IsNullOrEmpty Select oElem.Value).ToArray)
                            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, strOut)
                        End If

                        xdResponse = XPayMessage.GetBlankDeviceResponse
                        xdResponse.Root.@RequestType = "Output"
                        xdResponse.Root.Elements("Output").Single.@OutResult = "Success"

                        SyncLock XPayMessageList
                            XPayMessageList.Add(xdResponse)
                        End SyncLock
                        SendDeviceResponse(args, xdResponse)

                    ' Any exception from ParseInput goes to the catch block, so no reply is placed
                    ' in the buffer for that request.
                    Case "Input".ToUpperInvariant
                        ' Get Input 
                        Dim xdResponse As XDocument = ParseInput(xdMsg.Root)
                        SyncLock XPayMessageList
                            XPayMessageList.Add(xdResponse)
                        End SyncLock
                        SendDeviceResponse(args, xdResponse)

                    Case Else
                        ' Caught below and only logged; the server gets no response for unknown
                        ' request types.
                        Throw New NotImplementedException($"Request type '{xdMsg.Root.@RequestType}' is not yet supported!")
                End Select
            End If
        Catch ex As Exception
            Log(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Builds the device response for an Input request; GetMenu is the only command handled.
    ''' </summary>
    Private Function ParseInput(xeRequest As XElement) As XDocument

        Dim xdResponse As XDocument = XPayMessage.GetBlankDeviceResponse
        Select Case xeRequest.Elements("Input").Single.Elements("Command").Value.ToUpperInvariant
            Case "GetMenu".ToUpperInvariant
                ' Show menu options
                Dim oDialogueMessage = New J2.J2Dialogue.myDialogueMessage

                ' TextLine elements that carry attributes are the menu choices, and those without
                ' attributes form the question text.
                Dim options As IEnumerable(Of XElement) = xeRequest.Elements("Output").Single.Elements() _
                    .Where(Function(f) f.Name.LocalName.Equals("TextLine", StringComparison.InvariantCultureIgnoreCase) AndAlso f.HasAttributes)

                For Each item In options
                    Dim iButton As Integer = CInt(item.@MenuItem)
                    ' Each MenuItem number becomes a single bit flag, so MenuItem 3 maps to button
                    ' value 8.
                    Dim buttonValue As J2.J2Dialogue.modDialogues.DialogueButtons = CType(Math.Pow(2, iButton), J2.J2Dialogue.modDialogues.DialogueButtons)
                    oDialogueMessage.ButtonsCustomText.Add(buttonValue, item.Value)
                Next

                oDialogueMessage.Icon = J2.J2Dialogue.modDialogues.DialogueIcon.Question
                oDialogueMessage.MessageText = String.Join(Environment.NewLine, (From oElem In xeRequest.Elements("Output").Single.Elements()
                                                                                 Where oElem.Name.LocalName.Equals("TextLine", StringComparison.InvariantCultureIgnoreCase) AndAlso
                                                                       Not oElem.HasAttributes
                                                                                 Select oElem.Value.Trim).ToArray)

                ' The dialogue result is forced to be at least 1, and InNumber below is that value
                ' minus 1; a result of 0 or 1 both give 0. The command TimeOut attribute is
                ' multiplied by 1000, so it is read as seconds.
                Dim iChoice = Math.Max(CInt(J2.J2Dialogue.modDialogues.GenDialogue(oDialogueMessage, Nothing, CInt(xeRequest.Elements("Input").Single.
                                                                   Elements("Command").@TimeOut) * 1000)), 1)
                xdResponse.Root.@RequestType = "Input"
                xdResponse.Root.Elements("Output").Single.@OutResult = "Success"
                xdResponse.Root.Add(New XElement("Input", New XAttribute("InDeviceTarget", "CashierKeyboard"),
                                                 New XAttribute("InResult", "Success"),
                                                 New XElement("InputValue", New XElement("InNumber", iChoice - 1))))


            Case Else
                ' Propagates to ProcessDeviceRequest, which logs it.
                Throw New NotImplementedException($"Command '{xeRequest.Elements("Input").Single.Elements("Command").Value}' is not yet supported!")
        End Select

        Return xdResponse
    End Function

    ''' <summary>
    ''' Frames the reply with the same 4-byte big-endian length header as the main channel and puts
    ''' it into the event args buffer.
    ''' </summary>
    Private Sub SendDeviceResponse(args As SocketAsyncEventArgs, xdResponse As XDocument)
        Try
            Dim baData = xdResponse.ToXMLString.ToByteArray
            Dim baLen() As Byte = BitConverter.GetBytes(CUInt(baData.Length))
            If BitConverter.IsLittleEndian Then Array.Reverse(baLen)
            args.SetBuffer((baLen.Concat(baData)).ToArray, 0, baLen.Length + baData.Length)
        Catch ex As Exception
            Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Swallows every exception, so logging failures, including a disposed logger, never escape a
    ''' listener callback or a Finally block.
    ''' </summary>
    Private Sub Log(oException As Exception)
        Try
            oLogToEventViewer.LogErrorToEventViewer.Invoke(oException)
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            'Logging - application might be closing
        End Try
    End Sub
    ''' <summary>
    ''' Same protection for information messages, used for the message history written when a
    ''' transaction ends.
    ''' </summary>
    Private Sub Log(msg As String)
        Try
            oLogToEventViewer.LogInfoToEventViewer.Invoke(msg)
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            'Logging - application might be closing
        End Try
    End Sub
    Private Sub _AuxChannel_ClientAccepted(e As SocketAsyncEventArgs) Handles _AuxChannel.ClientAccepted
    End Sub
    Private Sub _AuxChannel_ClientDisconnected(e As SocketAsyncEventArgs) Handles _AuxChannel.ClientDisconnected
        If Not _AuxChannel.IsListening Then
        End If
    End Sub
    Private Sub _AuxChannel_HandledError(sender As Object, e As J2EventArg.ErrorEventArgs) Handles _AuxChannel.HandledError
    End Sub
#End Region

End Class
