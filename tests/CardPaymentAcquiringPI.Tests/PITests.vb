Imports Card_Payment_Acquiring_PI
Imports CardTerminal
Imports IBSPI
Imports Xunit
Imports Status = IBSPI.ucTenderedGetAuthorisation.enumAuthorisationStatus

Public Class PITests
    Private Shared ReadOnly Terminal As XPayTerminal = StartTerminal()

    Private Shared Function StartTerminal() As XPayTerminal
        Dim oTerminal As New XPayTerminal With {.AuxPort = 25002, .Limit = 100D}
        oTerminal.Start(25001)
        Return oTerminal
    End Function

    ''' <summary>
    ''' Boolean.ToString gives "True" or "False", so ToLower turns it into the lowercase true or
    ''' false that XML booleans use. The ports match the shared terminal unless iMainPort points
    ''' elsewhere, as the two-part test does.
    ''' </summary>
    Private Shared Function Settings(Optional lCashback As Boolean = True, Optional iSortOrder As Integer = 1, Optional lEnabled As Boolean = True, Optional iMainPort As Integer = 25001) As String
        Return <clsTrustXPayPluginSettings>
                   <SortOrder><%= iSortOrder %></SortOrder>
                   <Enabled><%= lEnabled.ToString.ToLower %></Enabled>
                   <CashbackAvailable><%= lCashback.ToString.ToLower %></CashbackAvailable>
                   <CardServerNameOrIP>127.0.0.1</CardServerNameOrIP>
                   <MainChannelPortNumber><%= iMainPort %></MainChannelPortNumber>
                   <AuxChannelPortNumber>25002</AuxChannelPortNumber>
                   <Timeout_T0>10</Timeout_T0>
               </clsTrustXPayPluginSettings>.ToString
    End Function

    ''' <summary>Asks for a sale and waits for one of the statuses given, by default its end.</summary>
    Private Shared Function Sale(oTill As TillUnderTest, strAmount As String, strCashback As String, ParamArray untilStatus() As Status) As ITenderedOptionControl
        ' The tender is shown with no amount and not in returns mode, and the boxes are then
        ' filled as a cashier would fill them.
        Dim oControl = oTill.ShowTender(New PI, 0D, False)
        oTill.Find(Of TextBox)("txtTenderedAmount").Text = strAmount
        oTill.Find(Of TextBox)("txtCashback").Text = strCashback
        ' By default the wait ends on Approved or Unknown. A declined sale ends up at Unknown, so
        ' the wait ends on either outcome.
        oTill.Click("btnGetAuthorisation", If(untilStatus.Any, untilStatus, {Status.Approved, Status.Unknown}))
        Return oControl
    End Function

    ''' <summary>The messages of the last exchange that the plug-in logged, a blank line between each.</summary>
    Private Shared Function LastExchange(oTill As TillUnderTest) As String()
        ' Log.Last is the newest entry, and it is cut at each blank line. For example, "A" &
        ' NewLine & NewLine & "B" gives {"A", "B"}.
        Return oTill.Log.Last.Split({Environment.NewLine & Environment.NewLine}, StringSplitOptions.None)
    End Function

    <Fact>
    Public Sub SettingsFromTheHostGiveSortOrderEnabledAndCashback()
        Using oTill As New TillUnderTest("PI", Settings(lCashback:=False, iSortOrder:=7, lEnabled:=False))
            oTill.ShowTender(New PI, 0D, False)
            ' SortOrder is only reachable through the iJ2BasePI interface. The values 7, disabled
            ' and hidden cashback all come from the settings XML.
            Assert.Equal(7, CType(oTill.Plugin, J2BasePI.iJ2BasePI).SortOrder)
            Assert.False(oTill.Plugin.Enabled)
            Assert.False(oTill.Find(Of TextBox)("txtCashback").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub NoSettingsFromTheHostThrows()
        Dim oPI As New PI
        ' The host is built on the temp folder and has no settings for this plug-in, so reading
        ' SortOrder after joining throws.
        Call New Till.PluginHost(IO.Path.GetTempPath).Join(oPI)
        Assert.Equal("Could not get Settigns for this Plugin!", Assert.Throws(Of Exception)(Function() oPI.SortOrder).Message)
    End Sub

    <Fact>
    Public Sub SaleWithCashbackIsApproved()
        Using oTill As New TillUnderTest("PI", Settings())
            Dim oControl = Sale(oTill, "12.50", "5.00")
            Assert.Equal(Status.Approved, oTill.Tender.Status)
            ' The tender is the sale plus the cashback: 12.50 + 5.00 = 17.50. The request still
            ' carries the two amounts as separate elements.
            Assert.Equal(17.5D, oControl.TenderedAmount)
            Assert.Equal("Acquiring                    :     17.50", oControl.SlipPrinterTenderedText(40))
            Assert.Equal(17.5D, oControl.GetTenderedPaymentBreakdownList.Single.PaymentAmount)
            Assert.Contains("<TotalAmount>12.50</TotalAmount>", oTill.LogText)
            Assert.Contains("<CashBackAmount>5.00</CashBackAmount>", oTill.LogText)
        End Using
    End Sub

    <Fact>
    Public Sub SaleOverTheLimitIsDeclinedAndResets()
        Using oTill As New TillUnderTest("PI", Settings())
            ' 150.00 is over the terminal's limit of 100, so the wait is for AuthorisationError
            ' rather than the default statuses.
            Dim oControl = Sale(oTill, "150.00", "0", Status.AuthorisationError)
            oTill.WaitFor(Function() oTill.Find(Of TextBox)("txtTenderedAmount").Enabled)
            ' StatusTexts keeps every status text shown. This asserts that the terminal's failure
            ' first showed while the tender was AwaitingAuthorisation.
            Assert.Contains("AwaitingAuthorisation: Failure", oTill.StatusTexts)
            Assert.Equal("AuthorisationError: Declined!", oTill.Find(Of Label)("lblStatus").Text)
            Assert.True(oTill.Find(Of TextBox)("txtCashback").Enabled)
            ' After the decline the status drops back to Unknown. Only then is the tendered amount
            ' expected to be 0.
            oTill.WaitFor(Function() oTill.Tender.Status = Status.Unknown)
            Assert.Equal(0D, oControl.TenderedAmount)
        End Using
    End Sub

    <Fact>
    Public Sub RefundSendsARefundRequestWithoutCashback()
        Using oTill As New TillUnderTest("PI", Settings())
            ' In returns mode the amount box is pre-filled with 8D as "8", the button reads Get
            ' Refund, and cashback is hidden.
            Dim oControl = oTill.ShowTender(New PI, 8D, True)
            Assert.Equal("Get Refund", oTill.Find(Of Button)("btnGetAuthorisation").Text)
            Assert.False(oTill.Find(Of TextBox)("txtCashback").Visible)
            Assert.Equal("8", oTill.Find(Of TextBox)("txtTenderedAmount").Text)
            oTill.Click("btnGetAuthorisation", Status.Approved, Status.Unknown)
            Assert.Contains("<CardServiceRequest RequestType=""PaymentRefund"">", oTill.LogText)
            Assert.Equal(8D, oControl.TenderedAmount)
        End Using
    End Sub

    <Fact>
    Public Sub ReversalSendsTheApprovedSalesStanAndApprovalCode()
        Using oTill As New TillUnderTest("PI", Settings())
            Dim oControl = Sale(oTill, "20.00", "0")
            ' The last message of the sale's exchange is the terminal's response. Its Terminal
            ' STAN and Authorisation ApprovalCode must reappear in the reversal.
            Dim xeSale = XElement.Parse(LastExchange(oTill).Last)
            oTill.Click("btnGetReversal", Status.Unknown, Status.Approved)
            ' The log is read again after the click, and the reversal request is picked out as the
            ' message containing "PaymentReversal". Its OriginalTransaction must echo the sale.
            Dim xeOriginal = XElement.Parse(LastExchange(oTill).First(Function(s) s.Contains("PaymentReversal"))).<OriginalTransaction>.Single
            Assert.Equal(xeSale.<Terminal>.@STAN, xeOriginal.@STAN)
            Assert.Equal(xeSale.<Tender>.<Authorisation>.@ApprovalCode, xeOriginal.@ApprovalCode)
            Assert.Contains("OverallResult=""Success""", LastExchange(oTill).Last)
            Assert.Equal(Status.Unknown, oTill.Tender.Status)
            ' After a reversal the amount box is left blank and the status is Unknown, unlike the
            ' TRU Link plug-in, which shows 0.
            Assert.Equal("", oTill.Find(Of TextBox)("txtTenderedAmount").Text)
            Assert.Equal(0D, oControl.TenderedAmount)
            Assert.True(oControl.IsNew)
        End Using
    End Sub

    <Fact>
    Public Sub ReversalWithoutAnApprovedSaleFails()
        Using oTill As New TillUnderTest("PI", Settings())
            ' A declined sale leaves no authorised transaction, so the reversal that follows has
            ' nothing to reverse.
            Dim oControl = Sale(oTill, "150.00", "0", Status.AuthorisationError)
            oTill.WaitFor(Function() oTill.Tender.Status = Status.Unknown)
            ' Only AuthorisationError ends this wait, because a reversal with no sale to reverse
            ' is expected to fail.
            oTill.Click("btnGetReversal", Status.AuthorisationError)
            Assert.Contains("Card Payments: Trust error: Cannot locate last authorised transaction!", oTill.Log)
            Assert.Equal(0D, oControl.TenderedAmount)
        End Using
    End Sub

    ''' <summary>
    ''' A terminal on the port given that answers each connection with the next response, its
    ''' length first and the XML only a moment later, so the till reads the frame in two parts.
    ''' </summary>
    Private Shared Sub AnswerInTwoParts(iPort As Integer, ParamArray xeResponses() As XElement)
        ' The listener starts before this method returns, so the till can connect at once. The
        ' background thread does not keep the test process alive.
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, iPort)
        oListener.Start()
        Call New Threading.Thread(Sub()
                                      For Each xeResponse In xeResponses
                                          ' Each connection gets the next response in order, so
                                          ' the sale takes the first and the reversal takes the
                                          ' second.
                                          Using oClient = oListener.AcceptTcpClient, oStream = oClient.GetStream
                                              ' The request is read once and discarded, because
                                              ' the reply never depends on it. New Byte(8192) {}
                                              ' holds 8193 bytes.
                                              oStream.Read(New Byte(8192) {}, 0, 8193)
                                              Dim baData = Text.Encoding.UTF8.GetBytes(xeResponse.ToString)
                                              ' The frame starts with a 4-byte big-endian length.
                                              ' BitConverter gives little-endian bytes on a
                                              ' little-endian machine, so they are reversed. For
                                              ' example, 300 is sent as 00 00 01 2C.
                                              oStream.Write(BitConverter.GetBytes(CUInt(baData.Length)).Reverse.ToArray, 0, 4)
                                              ' The half-second pause makes the till read the
                                              ' length and the XML in separate reads, so it must
                                              ' wait for the rest of the frame.
                                              Threading.Thread.Sleep(500)
                                              oStream.Write(baData, 0, baData.Length)
                                              ' The connection stays open until the till sends a
                                              ' byte or closes, so it is not dropped while the
                                              ' till is still reading.
                                              oStream.Read(New Byte(0) {}, 0, 1)
                                          End Using
                                      Next
                                      ' After the last response the listener stops, and any
                                      ' further connection is refused.
                                      oListener.Stop()
                                  End Sub) With {.IsBackground = True}.Start()
    End Sub

    <Fact>
    Public Sub ResponsesReadInTwoPartsApproveTheSaleAndTheReversal()
        ' Port 25003 keeps this one-off terminal apart from the shared one. The sale answers with
        ' STAN 7 and approval code 123456.
        AnswerInTwoParts(25003,
                         <CardServiceResponse RequestType="CardPayment" OverallResult="Success">
                             <Terminal STAN="7"/>
                             <Tender><Authorisation ApprovalCode="123456" TimeStamp="2026-12-15T10:00:00"/></Tender>
                         </CardServiceResponse>,
                         <CardServiceResponse RequestType="PaymentReversal" OverallResult="Success"><Terminal STAN="8"/></CardServiceResponse>)
        Using oTill As New TillUnderTest("PI", Settings(iMainPort:=25003))
            Dim oControl = Sale(oTill, "20.00", "0")
            Assert.Equal(Status.Approved, oTill.Tender.Status)
            oTill.Click("btnGetReversal", Status.Unknown, Status.Approved)
            ' The reversal request is expected to carry the STAN and approval code that were read
            ' from the sale response sent in two parts.
            Assert.Contains("STAN=""7"" ApprovalCode=""123456""", oTill.LogText)
            Assert.Equal(Status.Unknown, oTill.Tender.Status)
            Assert.Equal(0D, oControl.TenderedAmount)
        End Using
    End Sub

    <Fact>
    Public Sub TerminalPromptsShowAndTheMenuChoiceGoesBack()
        ' AskMenu changes the terminal that every test in the class shares. Finally sets it back
        ' so later tests are not prompted.
        Terminal.AskMenu = True
        Try
            Using oTill As New TillUnderTest("PI", Settings())
                oTill.ShowTender(New PI, 0D, False)
                oTill.Find(Of TextBox)("txtTenderedAmount").Text = "30.00"
                oTill.Find(Of Button)("btnGetAuthorisation").PerformClick()
                oTill.WaitFor(Function() oTill.Tender.Status = Status.Approved, "Savings")
                Assert.Contains("AwaitingAuthorisation: CardPayment 30.00", oTill.StatusTexts)
                ' The log must show the terminal's menu line with Savings as item 2, and the
                ' InNumber the till sent back.
                Assert.Contains("<TextLine MenuItem=""2"">Savings</TextLine>", oTill.LogText)
                Assert.Contains("<InNumber>1</InNumber>", oTill.LogText)
            End Using
        Finally
            Terminal.AskMenu = False
        End Try
    End Sub

End Class

Public Class SettingsMenuTests

    <Theory>
    <InlineData("PI", "<clsTrustXPayPluginSettings><SortOrder>1</SortOrder></clsTrustXPayPluginSettings>")>
    <InlineData("PITRULink", "<clsTrustTRULinkPluginSettings><SortOrder>1</SortOrder><SiteID>1001</SiteID></clsTrustTRULinkPluginSettings>")>
    Public Sub SettingsMenuSavesOnOKAndNotOnCancel(strPlugin As String, strSettingsXml As String)
        Using oTill As New TillUnderTest(strPlugin, strSettingsXml)
            ' CType gives both branches of If the type ITenderedOption, so either plug-in can be
            ' joined through the same call.
            Dim oPlugin = oTill.Host.Join(If(strPlugin = "PI", CType(New PI, ITenderedOption), New PITRULink))
            Dim strFile = IO.Path.Combine(oTill.Folder, strPlugin & ".xml")
            Dim lOK As Boolean
            Dim iShown As Integer
            ' CallByName reaches SortOrder late-bound, because the settings object's type differs
            ' between the two plug-ins. The first click is cancelled, so the file must still equal
            ' the original XML. The second click is accepted and saves 9.
            AddHandler oPlugin.PropertyGridSettings, Sub(obj, e)
                                                         iShown = CInt(CallByName(obj, "SortOrder", CallType.Get))
                                                         CallByName(obj, "SortOrder", CallType.Let, 9)
                                                         e.Cancel = Not lOK
                                                     End Sub
            oPlugin.ContextMenuStrip.Items(0).PerformClick()
            Assert.Equal(1, iShown)
            Assert.Equal(strSettingsXml, IO.File.ReadAllText(strFile))

            lOK = True
            oPlugin.ContextMenuStrip.Items(0).PerformClick()
            Assert.Contains("<SortOrder>9</SortOrder>", IO.File.ReadAllText(strFile))
        End Using
    End Sub

End Class
