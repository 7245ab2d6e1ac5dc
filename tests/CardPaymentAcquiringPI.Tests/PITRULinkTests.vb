Imports System.IO
Imports Card_Payment_Acquiring_PI
Imports IBSPI
Imports TRULinkEndpoint
Imports Xunit
Imports Status = IBSPI.ucTenderedGetAuthorisation.enumAuthorisationStatus

Public Class PITRULinkTests
    Private Shared ReadOnly Endpoint As TRULinkServer = StartEndpoint()

    Private Shared Function StartEndpoint() As TRULinkServer
        Dim oServer As New TRULinkServer With {.SiteID = "1001", .SitePassword = "site-secret"}
        ' HttpListener only accepts a prefix that ends in "/". The plug-in adds "/sale" or
        ' "/refund" to the configured endpoint, and both of those fall under this prefix.
        oServer.Start("http://127.0.0.1:25080/trulink/")
        Return oServer
    End Function

    Private Shared Function Settings(Optional strPassword As String = "site-secret", Optional strEndpoint As String = "http://127.0.0.1:25080/trulink") As String
        Return <clsTrustTRULinkPluginSettings>
                   <Enabled>true</Enabled>
                   <SiteID>1001</SiteID>
                   <TerminalSerialNumber>T-0001</TerminalSerialNumber>
                   <SitePassword><%= strPassword %></SitePassword>
                   <Endpoint><%= strEndpoint %></Endpoint>
               </clsTrustTRULinkPluginSettings>.ToString
    End Function

    ''' <summary>Runs the action and returns what it added to the newest TRU Link trace log.</summary>
    Private Shared Function Traced(action As Action) As String
        ' ReadLog returns "" while the folder doesn't exist. Otherwise it reads the .txt file with
        ' the latest LastWriteTime.
        Dim oFolder As New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Contoso Limited", "Contoso Card Payments for VIBS", "Logs", "TRULink"))
        Dim ReadLog = Function()
                          If Not oFolder.Exists Then Return ""
                          ' If the folder exists but holds no .txt file, Last throws
                          ' InvalidOperationException.
                          Dim oFile = oFolder.GetFiles("*.txt").OrderBy(Function(f) f.LastWriteTime).Last
                          ' FileShare.ReadWrite lets the file be opened while the plug-in still
                          ' has it open for writing.
                          Using oReader As New StreamReader(New FileStream(oFile.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                              Return oReader.ReadToEnd
                          End Using
                      End Function
        Dim strBefore = ReadLog()
        action()
        Dim strAfter = ReadLog()
        ' Only the text that the action added is returned. For example, if the log read "A" before
        ' and "AB" after, the result is "B". When the newest file has changed or no longer starts
        ' with the earlier text, the whole new log is returned.
        Return If(strAfter.StartsWith(strBefore), strAfter.Substring(strBefore.Length), strAfter)
    End Function

    Private Shared Function Show(oTill As TillUnderTest, decAmount As Decimal, Optional lReturns As Boolean = False) As ITenderedOptionControl
        Return oTill.ShowTender(New PITRULink, decAmount, lReturns)
    End Function

    <Fact>
    Public Sub SaleIsApprovedAndTraced()
        Using oTill As New TillUnderTest("PITRULink", Settings())
            Dim oControl = Show(oTill, 20D)
            ' The statuses passed are those the click waits for, so the wait ends whether the sale
            ' is approved or fails.
            Dim strTrace = Traced(Sub() oTill.Click("btnGetAuthorisation", Status.Approved, Status.Failed))
            Assert.Equal(Status.Approved, oTill.Tender.Status)
            Assert.Equal(20D, oControl.TenderedAmount)
            ' The slip line fills the 40 columns asked for, with the amount right-aligned at the
            ' end.
            Assert.Equal("TRULink                      :     20.00", oControl.SlipPrinterTenderedText(40))
            ' The traced URL is the configured endpoint with "/sale" added.
            Assert.Contains("Endpoint: http://127.0.0.1:25080/trulink/sale", strTrace)
            Assert.Contains("""resultcode"":""Approved""", strTrace)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsDeclinedWithTheEndpointsMessage()
        Using oTill As New TillUnderTest("PITRULink", Settings(strPassword:="wrong"))
            Dim oControl = Show(oTill, 20D)
            Dim strTrace = Traced(Sub() oTill.Click("btnGetAuthorisation", Status.Approved, Status.Failed))
            Assert.Equal("Failed: Declined!", oTill.Find(Of Label)("lblStatus").Text)
            Assert.Contains("""errorMessage"":""Wrong token""", strTrace)
            ' After a failure the tender returns to Idle. Only once it is Idle are the amount
            ' reset and the amount box enabled again.
            oTill.WaitFor(Function() oTill.Tender.Status = Status.Idle)
            Assert.Equal(0D, oControl.TenderedAmount)
            Assert.True(oTill.Find(Of Control)("txtTenderedAmount").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub EndpointDownIsDeclinedAndTraced()
        ' Nothing listens on port 25081, so the request itself fails and the trace records an
        ' HttpRequestException.
        Using oTill As New TillUnderTest("PITRULink", Settings(strEndpoint:="http://127.0.0.1:25081/trulink"))
            Show(oTill, 20D)
            Dim strTrace = Traced(Sub() oTill.Click("btnGetAuthorisation", Status.Approved, Status.Failed))
            Assert.Equal("Failed: Declined!", oTill.Find(Of Label)("lblStatus").Text)
            Assert.Contains("HttpRequestException", strTrace)
            oTill.WaitFor(Function() oTill.Tender.Status = Status.Idle)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyReplyOnAnErrorStatusIsDeclinedAndTraced()
        Dim oListener As New Net.HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:25082/trulink/")
        oListener.Start()
        ' BeginGetContext is called only once, so this listener answers just the first request:
        ' status 500 with an empty body.
        oListener.BeginGetContext(Sub(ar)
                                      With oListener.EndGetContext(ar).Response
                                          .StatusCode = 500
                                          .Close()
                                      End With
                                  End Sub, Nothing)
        Try
            Using oTill As New TillUnderTest("PITRULink", Settings(strEndpoint:="http://127.0.0.1:25082/trulink"))
                Show(oTill, 20D)
                Dim strTrace = Traced(Sub() oTill.Click("btnGetAuthorisation", Status.Approved, Status.Failed))
                Assert.Equal("Failed: Declined!", oTill.Find(Of Label)("lblStatus").Text)
                ' The trace is expected to flag the error status reply with "Error=True", even
                ' though the reply has no body.
                Assert.Contains("Error=True", strTrace)
            End Using
        Finally
            ' Closing the listener in Finally frees port 25082 even when an assertion fails.
            oListener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ReversalAfterASaleSendsAnUnlinkedRefund()
        Using oTill As New TillUnderTest("PITRULink", Settings())
            Dim oControl = Show(oTill, 20D)
            oTill.Click("btnGetAuthorisation", Status.Approved, Status.Failed)
            ' The reversal only runs after the sale has been approved. It is sent to /refund as a
            ' refund marked as not linked to the sale.
            Dim strTrace = Traced(Sub() oTill.Click("btnGetReversal", Status.Approved, Status.Failed))
            Assert.Contains("Endpoint: http://127.0.0.1:25080/trulink/refund", strTrace)
            Assert.Contains("""linked"": ""n""", strTrace)
            Assert.Contains("""resultcode"":""Approved""", strTrace)
            ' An approved reversal sets the amount back to 0, and the control counts as new again.
            Assert.Equal(0D, oControl.TenderedAmount)
            Assert.True(oControl.IsNew)
        End Using
    End Sub

    <Fact>
    Public Sub ReturnsRefundFirstAndReverseWithASale()
        Using oTill As New TillUnderTest("PITRULink", Settings())
            ' In returns mode the roles swap. Authorisation sends a refund for the pre-filled 15,
            ' and the reversal sends a sale.
            Dim oControl = Show(oTill, 15D, lReturns:=True)
            Dim strTrace = Traced(Sub() oTill.Click("btnGetAuthorisation", Status.Approved, Status.Failed))
            Assert.Contains("/trulink/refund", strTrace)
            Assert.Equal(15D, oControl.TenderedAmount)
            strTrace = Traced(Sub() oTill.Click("btnGetReversal", Status.Approved, Status.Failed))
            Assert.Contains("/trulink/sale", strTrace)
            Assert.Equal(0D, oControl.TenderedAmount)
            ' CDec throws on a blank string, so this also checks that the box holds a number
            ' (zero) rather than being left empty.
            Assert.Equal(0D, CDec(oTill.Find(Of Control)("txtTenderedAmount").Text))
        End Using
    End Sub

End Class
