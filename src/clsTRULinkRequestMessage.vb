' Builds one card authorisation request, posts it as JSON to the configured endpoint and keeps the
' reply. Site ID, terminal serial number, endpoint and site password come from the settings passed
' to the constructor. The reference ID and timestamp are fixed when the object is created.
' GetAuthorisation serializes the JsonProperty members, signs them with a SHA-256 token over that
' same site ID, timestamp and reference ID, and stores the flat JSON reply in Response. Approved,
' ResultCode and ErrorMessage then read from that dictionary.
Imports J2
Imports J2.Base.clsJRISKJ2Base
Imports System.Net.Http
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class clsTRULinkRequestMessage
    Public Delegate Sub delProgress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String)

    Public Event Progress As delProgress

    Private Const K_TRULink_TracerName = "TRULink"

    <JsonIgnore>
    Private _Settings As clsTrustTRULinkPluginSettings = Nothing

    Public Sub New(oSettings As clsTrustTRULinkPluginSettings)
        _Settings = oSettings
    End Sub

    <JsonProperty(PropertyName:="siteid")>
    Public ReadOnly Property SiteID As String
        Get
            ' Trimmed here, and this one property feeds both the body and the hash, so stray
            ' spaces in the settings cannot make them disagree.
            Return _Settings.SiteID.Trim
        End Get
    End Property

    <JsonProperty(PropertyName:="terminalserialnumber")>
    Public ReadOnly Property TerminalSerialNumber As String
        Get
            Return _Settings.TerminalSerialNumber
        End Get
    End Property

    <JsonIgnore>
    Public Property IsLinked As Boolean = True

    ''' <summary>
    ''' Under DefaultValueHandling.Ignore, "y" matches this default, so a linked request omits the
    ''' field and only "n" is ever sent.
    ''' </summary>
    <DefaultValue("y")>
    <JsonProperty(PropertyName:="linked")>
    Public ReadOnly Property Linked As String
        Get
            Return If(IsLinked, "y", "n")
        End Get
    End Property

    ''' <summary>
    ''' With no DefaultValue attribute, the decimal default of 0 applies, so a zero amount is left
    ''' out of the body.
    ''' </summary>
    <JsonProperty(PropertyName:="amount")>
    Public Property Amount As Decimal = 0

    ''' <summary>
    ''' A string's default is Nothing, not "", so an empty Type is still written. Type is also
    ''' appended to the endpoint path.
    ''' </summary>
    <JsonProperty(PropertyName:="type")>
    Public Property Type As String = ""

    ''' <summary>
    ''' Fixed at construction, so the body and the token hash always see the same refid; a new
    ''' request needs a new instance.
    ''' </summary>
    Private _RefId As String = Now.Ticks.ToString

    <JsonProperty(PropertyName:="refid")>
    Public ReadOnly Property RefId As String
        Get
            Return _RefId
        End Get
    End Property

    ''' <summary>
    ''' Local time captured at construction. txndate renders it as UTC with a colon between date and
    ''' time, and the hash uses that same string.
    ''' </summary>
    Private _SiteSecurityTimeStamp As DateTime = Now

    <JsonIgnore>
    Public ReadOnly Property SiteSecurityTimeStamp As DateTime
        Get
            Return _SiteSecurityTimeStamp
        End Get
    End Property

    <JsonProperty(PropertyName:="txndate")>
    Public ReadOnly Property SiteSecurityTimeStampUTC As String
        Get
            Return SiteSecurityTimeStamp.ToUniversalTime.ToString("yyyy-MM-dd:HH:mm:ss")
        End Get
    End Property

    <JsonIgnore>
    Public Property WaitForReply As Nullable(Of Boolean)

    <DefaultValue("")>
    <JsonProperty(PropertyName:="wait")>
    Public ReadOnly Property Wait As String
        Get
            ' Three states: unset gives "", which matches the default and is omitted; True gives
            ' "y"; False gives "n".
            Return If(Not WaitForReply.HasValue, "", If(WaitForReply.Value, "y", "n"))
        End Get
    End Property

    ''' <summary>
    ''' Starts empty and is replaced only by a parsed reply, so a failed call keeps whatever an
    ''' earlier call on this instance stored.
    ''' </summary>
    <JsonIgnore>
    Public Property Response As New Dictionary(Of String, String)

    <JsonIgnore>
    Public ReadOnly Property Approved As Boolean
        Get
            ' A missing resultcode yields "", so no reply means not approved.
            Return ResultCode.Equals("Approved", StringComparison.InvariantCultureIgnoreCase)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ErrorMessage As String
        Get
            ' The dictionary compares keys case-sensitively, so the reply must use exactly
            ' "errorMessage" and "resultcode".
            Return If(Not Response.ContainsKey("errorMessage"), "", Response("errorMessage"))
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ResultCode As String
        Get
            Return If(Not Response.ContainsKey("resultcode"), "", Response("resultcode"))
        End Get
    End Property

    Private Function GetHash() As String
        Dim oSHA256 = Security.Cryptography.SHA256.Create
        ' Example: site "S1", txndate T, refid R and password P hash the UTF-8 text "S1:T:R:P",
        ' and the hex digest is sent as the token header.
        Dim sHashString As String = $"{SiteID}:{SiteSecurityTimeStampUTC}:{RefId}:{_Settings.SitePassword}"
        Dim bHash As Byte() = oSHA256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(sHashString))
        Return bHash.ToHexString(True)
    End Function

    <JsonIgnore>
    Public oTWTL As myTextWriterTraceListener = Nothing

    Public Sub InitTracer(TracerName As String)
        ' A listener is added only when none with this name exists, so the first request in the
        ' process picks the log file and later ones reuse it. On those later instances, oTWTL
        ' stays Nothing.
        With Trace.Listeners.Cast(Of TraceListener).Where(Function(f) f.Name.Equals(TracerName, StringComparison.InvariantCultureIgnoreCase))
            If Not .Any Then
                ' Make sure the file for the logs exists
                Dim SourceLogFile As IO.FileInfo = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToDirectoryInfo.CombineDirectory("Contoso Limited").CombineDirectory("Contoso Card Payments for VIBS").CombineDirectory("Logs").CombineDirectory(TracerName).CombineFile($"{SortableDateFormat(Now)}.txt")
                ' If it does not exist then create it
                SourceLogFile.Directory.MakeSureDirectoryExists
                ' Add the output to the log file.
                oTWTL = New myTextWriterTraceListener(SourceLogFile.FullName, TracerName)
                Trace.Listeners.Add(oTWTL)
                Trace.AutoFlush = True
                Trace.WriteLine("Initialising tracer ...", TracerName)
                ' Only keep the top 100 log files
                Text_Log_Files.KeepOnlyTopTextLogFiles(SourceLogFile.Directory, 100, False)
            End If
        End With

    End Sub

    Public Async Function GetAuthorisation() As Task(Of Boolean)
        Try
            ' These change defaults for the whole process, not just this request.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            InitTracer(K_TRULink_TracerName)
            Trace.WriteLine($"Starting '{mod_Caller_Info.GetCurrentMethodInfo().Item1}' ...", K_TRULink_TracerName)

            Trace.WriteLine("Generating body ...", K_TRULink_TracerName)
            ' Worked case: IsLinked True, WaitForReply unset, amount 12.50 and type "sale" give a
            ' body with siteid, terminalserialnumber, amount, type, refid and txndate, but no
            ' linked or wait.
            Dim sJson As String = JsonConvert.SerializeObject(Me, Formatting.Indented, New JsonSerializerSettings() With {.DefaultValueHandling = DefaultValueHandling.Ignore})
            Trace.WriteLine(sJson, K_TRULink_TracerName)
            Dim sTokenHash As String = GetHash()

            ' The endpoint gets one trailing slash, then Type, and the whole URL is lower-cased,
            ' so Type "Sale" on an endpoint ending "/Api" gives a path ending "/api/sale".
            Dim sEndPoint As String = $"{_Settings.Endpoint.Trim.EnsureEndsWith("/")}{Type}".ToLower
            Dim oUri As New Uri(sEndPoint)

            Trace.WriteLine("Creating Request ...", K_TRULink_TracerName)
            Trace.WriteLine($"Endpoint: {sEndPoint}", K_TRULink_TracerName)

            Using oClient As New HttpClient()
                Dim oContent As New StringContent(sJson)
                oContent.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/json")
                oContent.Headers.Add("token", sTokenHash)
                ' The status code is not checked, so an error reply's body is parsed the same way
                ' as a success.
                Using oRequest As New HttpRequestMessage(New HttpMethod("POST"), oUri) With {.Content = oContent},
                      oResponse As HttpResponseMessage = Await oClient.SendAsync(oRequest)

                    Dim sContent As String = Await oResponse.Content.ReadAsStringAsync

                    Trace.WriteLine($"{oResponse.ReasonPhrase}{Environment.NewLine}Request:{Environment.NewLine}{oResponse.RequestMessage.ToString}{Environment.NewLine}{Environment.NewLine}Response:{Environment.NewLine}{oResponse.ToString}{Environment.NewLine}{Environment.NewLine}Content: {Environment.NewLine}{sContent}", K_TRULink_TracerName)

                    ' A reply that is not a flat JSON object of values throws here, is caught below, and
                    ' leaves Response unchanged. An empty body or a JSON null leaves it unchanged too.
                    Response = If(JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(sContent), Response)
                End Using
            End Using

        Catch ex As Exception
            ' Any failure, such as a bad endpoint or a network error, is logged and swallowed, so
            ' the caller only sees the result of Approved.
            Trace.WriteLine(ex.GetFullErrorMessage(True), K_TRULink_TracerName)
        End Try

        Trace.WriteLine($"Done '{mod_Caller_Info.GetCurrentMethodInfo().Item1}', Error={Not Approved}", K_TRULink_TracerName)
        Return Approved

    End Function
End Class
