' Stand-in for the TRU Link web endpoint, which can't be had. An HTTP server on loopback that takes
' POST {path}/sale and {path}/refund with the request's JSON body, checks its "token" header against
' the SHA-256 of siteid:txndate:refid:password for the one site it serves, and answers a flat JSON
' object of strings.
' Usage: TRULinkEndpoint [--port 15080] [--path /trulink] [--site 1001] [--password site-secret]
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Each request callback first re-arms BeginGetContext so the next request is accepted, then logs
''' the request and builds the reply dictionary in Answer. A wrong method or path gets status 404;
''' every other reply gets 200, declines included. Site, token and amount are checked in that order,
''' and only the first failure sets errorMessage. An approval gets a random six-digit authcode.
''' </summary>
Public Class TRULinkServer
    Public Property SiteID As String = "1001"
    Public Property SitePassword As String = "site-secret"
    Private ReadOnly _Listener As New HttpListener
    Private ReadOnly _Random As New Random

    Public Shared Sub Main(args As String())
        Dim Arg = Function(name As String, value As String) If(Array.IndexOf(args, name) >= 0, args(Array.IndexOf(args, name) + 1), value)
        Dim strPrefix = $"http://127.0.0.1:{Arg("--port", "15080")}{Arg("--path", "/trulink").TrimEnd("/"c)}/"
        Dim oServer As New TRULinkServer With {.SiteID = Arg("--site", "1001"), .SitePassword = Arg("--password", "site-secret")}
        oServer.Start(strPrefix)
        Console.WriteLine($"TRU Link endpoint stand-in on {strPrefix} for site {oServer.SiteID}. Ctrl+C stops it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start(strPrefix As String)
        _Listener.Prefixes.Add(strPrefix)
        _Listener.Start()
        _Listener.BeginGetContext(AddressOf OnRequest, Nothing)
    End Sub

    Private Sub OnRequest(ar As IAsyncResult)
        Dim oContext = _Listener.EndGetContext(ar)
        _Listener.BeginGetContext(AddressOf OnRequest, Nothing)
        Dim strBody = New StreamReader(oContext.Request.InputStream, Encoding.UTF8).ReadToEnd
        Dim strToken = oContext.Request.Headers("token")
        Console.WriteLine($"{oContext.Request.HttpMethod} {oContext.Request.Url} token: {strToken}{Environment.NewLine}{strBody}")
        Dim oReply = Answer(oContext.Request.HttpMethod, oContext.Request.Url.AbsolutePath, strToken, strBody)
        Dim strReply = JsonConvert.SerializeObject(oReply)
        Console.WriteLine($"-> {strReply}")
        Dim baReply = Encoding.UTF8.GetBytes(strReply)
        oContext.Response.StatusCode = If(oReply("resultcode") = "Error", HttpStatusCode.NotFound, HttpStatusCode.OK)
        oContext.Response.ContentType = "application/json"
        oContext.Response.OutputStream.Write(baReply, 0, baReply.Length)
        oContext.Response.Close()
    End Sub

    Private Function Answer(strMethod As String, strPath As String, strToken As String, strBody As String) As Dictionary(Of String, String)
        Dim strType = strPath.TrimEnd("/"c).Split("/"c).Last.ToLowerInvariant
        If strMethod <> "POST" OrElse Not {"sale", "refund"}.Contains(strType) Then
            Return New Dictionary(Of String, String) From {{"resultcode", "Error"}, {"errorMessage", $"No such endpoint: {strMethod} {strPath}"}}
        End If
        Dim oRequest = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(strBody)
        Dim Field = Function(name As String) If(oRequest.ContainsKey(name), oRequest(name), "")
        Dim oReply As New Dictionary(Of String, String) From {{"resultcode", "Declined"}, {"refid", Field("refid")}}
        Dim strExpected = String.Concat(SHA256.Create.ComputeHash(Encoding.UTF8.GetBytes($"{Field("siteid")}:{Field("txndate")}:{Field("refid")}:{SitePassword}")).Select(Function(b) b.ToString("x2")))
        Dim decAmount As Decimal
        If Field("siteid") <> SiteID Then
            oReply("errorMessage") = $"Unknown site '{Field("siteid")}'"
        ElseIf Not strExpected.Equals(strToken, StringComparison.OrdinalIgnoreCase) Then
            oReply("errorMessage") = "Wrong token"
        ElseIf Not Decimal.TryParse(Field("amount"), NumberStyles.Number, CultureInfo.InvariantCulture, decAmount) OrElse decAmount <= 0 Then
            oReply("errorMessage") = $"The amount must be more than zero, not '{Field("amount")}'"
        Else
            oReply("resultcode") = "Approved"
            oReply("authcode") = _Random.Next(100000, 1000000).ToString
        End If
        Return oReply
    End Function
End Class
