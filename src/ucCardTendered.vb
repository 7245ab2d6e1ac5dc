' Provides a card-payment tender panel that takes a sale or refund amount and an optional cashback
' amount, and sends them through an XPayProtocol instance to get an authorisation or a reversal.
' Settings come from the owning Card_Payment_Acquiring_PI.PI through TenderedOption, and
' TenderedOption must be set before anything that calls SetCashback. OnGetAuthorisation creates
' the protocol object, and OnGetReversal reuses that same object, so a reversal needs an
' authorisation to have run first. Both read the last CardServiceResponse message to decide
' success, update the status shown by the base class, and write the full message exchange to the
' event log.
Imports IBSPI
Imports J2
Imports J2BasePI
Imports System.ComponentModel
Imports System.Net.Sockets
Imports Newtonsoft

<Bindable(True)> Public Class ucCardTendered
  Implements INotifyPropertyChanged
  Implements ITenderedOptionControl

  Public Event TenderedAmountChanged(sender As ITenderedOptionControl, e As EventArgs) Implements ITenderedOptionControl.TenderedAmountChanged
  Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Builds the numeric format from DecimalPlaces. For example, 2 inserts two zeros after the "."
  ''' to give "#,##0.00", while 0 or less gives "#,##0".
  ''' </summary>
  Private ReadOnly Property FormatString As Object
    Get
      Dim sDecimalPart As Object = If(Me.DecimalPlaces <= 0, "", New Text.StringBuilder(".").Insert(1, "0", Me.DecimalPlaces))
      Return String.Format("#,##0{0}", sDecimalPart)
    End Get
  End Property
  <Bindable(True)> Public Property DecimalPlaces As Short = 2


  ''' <summary>
  ''' Cached result of the Settings getter. It stays Nothing, and the getter asks again on the next
  ''' read, for as long as the plugin returns no "General" value.
  ''' </summary>
  Dim _Settings As clsTrustXPayPluginSettings = Nothing
  Private ReadOnly Property Settings As clsTrustXPayPluginSettings
    Get
      If _Settings Is Nothing Then
        ' Asks the plugin for its "General" setting through a settings event and deserialises the
        ' returned XML once, so later reads reuse the cached object.
        Dim Args As New PluginSettingsEventArgs With {
          .SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSettingValue,
          .Plugin = Me.TenderedOption,
          .SettingName = "General"
        }
        CType(Me.TenderedOption, PI).RaiseSettingAction(Args)
        If Not Args.SettingValue Is Nothing Then
          _Settings = clsTrustXPayPluginSettings.DeserializeFromXML(Args.SettingValue)
        End If
      End If
      Return _Settings
    End Get
  End Property

  Dim _oTenderedOption As ITenderedOption = Nothing
  Public Property TenderedOption As ITenderedOption Implements ITenderedOptionControl.TenderedOption

    Set(value As ITenderedOption)
      ' SetCashback casts the new value to Card_Payment_Acquiring_PI.PI and reads its settings, so
      ' the assigned option must be of that type.
      Me._oTenderedOption = value
      Me.SetCashback()
    End Set
    Get
      Return Me._oTenderedOption
    End Get
  End Property

  Public Property IsNew As Boolean = True Implements ITenderedOptionControl.IsNew
  Public ReadOnly Property HasValues As Boolean Implements ITenderedOptionControl.HasValues
    Get
      ' A tender counts as having values, and as locked, as soon as an approved amount is
      ' non-zero.
      Return Me.TenderedAmount <> 0D
    End Get
  End Property

  Public ReadOnly Property IsLocked As Boolean Implements ITenderedOptionControl.IsLocked
    Get
      Return Me.HasValues
    End Get
  End Property

  Private _GettingAuthorisation As Boolean = False
  Public Property GettingAuthorisation As Boolean Implements ITenderedOptionControl.GettingAuthorisation
    Get
      Return Me._GettingAuthorisation
    End Get
    Set(value As Boolean)
      Me._GettingAuthorisation = value
      ' Raised even though the amount is unchanged, so listeners re-evaluate the tender while an
      ' authorisation starts or ends.
      RaiseEvent TenderedAmountChanged(Me, EventArgs.Empty)
    End Set
  End Property

  Public Property Description As String = "Acquiring" Implements ITenderedOptionControl.Description
  Public Property PaymentType As TenderedPaymentBreakdown.enumPaymentType = TenderedPaymentBreakdown.enumPaymentType.Other Implements ITenderedOptionControl.PaymentType
  Public Property EditableTenderedAmount As Boolean = False Implements ITenderedOptionControl.EditableTenderedAmount
  Public Property CurrencyCode As String = "???" Implements ITenderedOptionControl.CurrencyCode
  Public Property CurrencySDSign As String = "?" Implements ITenderedOptionControl.CurrencySDSign
  Public Property CurrencySign As String = "?" Implements ITenderedOptionControl.CurrencySign
  Public Property ExchangeRate As Decimal = 1D Implements ITenderedOptionControl.ExchangeRate
  Private _Returns As Boolean = False
  Public Property Returns As Boolean Implements ITenderedOptionControl.Returns
    Get
      Return Me._Returns
    End Get
    Set(value As Boolean)
      Me._Returns = value
      Me.SetReturnsDependentControls()
    End Set
  End Property
  Private _ShortAmount As Decimal = 0D
  Public Property ShortAmount As Decimal Implements ITenderedOptionControl.ShortAmount
    Get
      Return Me._ShortAmount
    End Get
    Set(value As Decimal)
      Me._ShortAmount = value
    End Set
  End Property

  Private _TenderedAmount As Decimal = 0D
  Public Property TenderedAmount As Decimal Implements ITenderedOptionControl.TenderedAmount
    Get
      Return Me._TenderedAmount
    End Get
    Set(value As Decimal)
      ' Events fire only on a real change, so assigning the same amount twice notifies listeners
      ' once.
      If _TenderedAmount <> value Then
        _TenderedAmount = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TenderedAmount"))
        RaiseEvent TenderedAmountChanged(Me, EventArgs.Empty)
      End If
    End Set
  End Property

  Sub New()
    Me.InitializeComponent()
    ' Both boxes get the accuracy code "2,2" when DecimalPlaces is 2. The code is read only at
    ' construction, so later changes to DecimalPlaces do not reach the boxes.
    Me.txtTenderedAmount.DecimalAccuracyCode = $"{Me.DecimalPlaces},{Me.DecimalPlaces}"
    Me.txtTenderedAmount.Text = 0
    Me.txtCashback.DecimalAccuracyCode = $"{Me.DecimalPlaces},{Me.DecimalPlaces}"
    Me.txtCashback.Text = 0
  End Sub

  ''' <summary>
  ''' Shows the cashback box and its label only when the plugin settings allow cashback and this is
  ''' not a refund.
  ''' </summary>
  Private Sub SetCashback()
    Dim oPI = CType(Me.TenderedOption, Card_Payment_Acquiring_PI.PI)
    oPI.GetSettings()
    Me.txtCashback.Visible = oPI._Settings.CashbackAvailable AndAlso Not Me.Returns
    Me.lblCashback.Visible = oPI._Settings.CashbackAvailable AndAlso Not Me.Returns
  End Sub

#Region " ITenderedOptionControl (Methods and Functions) "

  Public Function SlipPrinterTenderedText(ByVal PrinterCharactersPerLine As Integer) As String Implements ITenderedOptionControl.SlipPrinterTenderedText
    ' Left-aligns the description in the line width minus 11 characters, then adds a colon and the
    ' amount right-aligned in 10. With 40 characters per line, the description takes 29 and 1234.5
    ' prints as "  1,234.50". The width must be at least 11, otherwise the computed alignment is
    ' not a valid format item.
    Return String.Format("{0,-" & (PrinterCharactersPerLine - 10 - 1).ToString & "}:{1,10}", Me.Description, TenderedAmount.ToString(FormatString))
  End Function

  Public Function GetTenderedPaymentBreakdownList() As List(Of TenderedPaymentBreakdown) Implements ITenderedOptionControl.GetTenderedPaymentBreakdownList
    ' Returns a single entry covering the whole tendered amount, using Description as both the
    ' subtype and the payment description.
    Return {New TenderedPaymentBreakdown With {
      .PaymentAmount = Me.TenderedAmount,
      .PaymentType = Me.PaymentType,
      .PaymentSubType = Me.Description,
      .PaymentExtraData = "",
      .PaymentDescription = Me.Description
    }}.ToList
  End Function

#End Region


  Public Sub AbortAuthorisation() Implements ITenderedOptionControl.AbortAuthorisation
  End Sub

  ''' <summary>
  ''' Holds the protocol object from the most recent authorisation. Its message list is what both
  ''' handlers inspect and log.
  ''' </summary>
  Private WithEvents _XPayProtocol As XPayProtocol = Nothing

  Private Sub _XPayProtocol_Progress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String) Handles _XPayProtocol.Progress
    ' Forwards each protocol progress message to the status display while the tender stays in the
    ' awaiting state.
    MyBase.Status(strMessage:=strMessage) = ucTenderedGetAuthorisation.enumAuthorisationStatus.AwaitingAuthorisation
  End Sub

  Protected Overrides Sub OnCancel()
  End Sub


  Protected Overrides Sub OnGetAuthorisation()
    Dim bError As Boolean = False
    ' A fresh protocol object per authorisation keeps the message list limited to this attempt's
    ' exchange.
    _XPayProtocol = New XPayProtocol With {
      .oLogToEventViewer = Me.TenderedOption
    }

    Dim oPI As Card_Payment_Acquiring_PI.PI = Nothing
    Try
      ' The amount boxes are disabled through Invoke so the change happens on the controls'
      ' thread, and the user cannot edit them while the terminal is busy.
      MyBase.Status() = ucTenderedGetAuthorisation.enumAuthorisationStatus.AwaitingAuthorisation
      '!!! Disable Amounts
      Me.txtTenderedAmount.Invoke(Sub()
                                    Me.txtTenderedAmount.Enabled = False
                                  End Sub)
      Me.txtCashback.Invoke(Sub()
                              Me.txtCashback.Enabled = False
                            End Sub)

      oPI = CType(Me.TenderedOption, Card_Payment_Acquiring_PI.PI)
      oPI.GetSettings()

      With Me._XPayProtocol
        .Settings = Me.Settings
        Dim dblAmount As Decimal = 0
        ' Text that does not parse is sent as zero rather than stopping the request.
        If Not Decimal.TryParse(Me.txtTenderedAmount.Text, dblAmount) Then
          dblAmount = 0
        End If
        .TenderedAmount = dblAmount

        dblAmount = 0
        If Not Decimal.TryParse(Me.txtCashback.Text, dblAmount) Then
          dblAmount = 0
        End If
        .CashbackAmount = dblAmount
      End With
      ' A False result from the protocol is reported as "Declined!". True only means the exchange
      ' completed, so the response itself is checked next.
      bError = Not Me._XPayProtocol.GetAuthorisation(Me.Returns)
#Region "Error Checking"
      If Not bError Then 'no errors
        ' Uses the last CardServiceResponse in the exchange, matching the root name
        ' case-insensitively. If there is none, Last throws, and the general handler below reports
        ' it.
        Dim XDoc = _XPayProtocol.XPayMessageList.Where(Function(f) f.Root.Name.LocalName.Equals("CardServiceResponse", StringComparison.InvariantCultureIgnoreCase)).Last
        If XDoc.Root.@OverallResult.Equals("Success", StringComparison.InvariantCultureIgnoreCase) Then
          Me.txtTenderedAmount.Invoke(Sub()
                                        Dim dblAmount As Decimal = 0
                                        If Not Decimal.TryParse(Me.txtTenderedAmount.Text, dblAmount) Then
                                          dblAmount = 0
                                        End If
                                        Dim dblCashback As Decimal = 0
                                        If Not Decimal.TryParse(Me.txtCashback.Text, dblCashback) Then
                                          dblCashback = 0
                                        End If
                                        ' The recorded tender includes cashback. For example, a
                                        ' 50.00 sale with 20.00 cashback sets TenderedAmount to
                                        ' 70.00.
                                        Me.TenderedAmount = dblAmount + dblCashback
                                      End Sub)
          Me.IsNew = False
          MyBase.Status() = ucTenderedGetAuthorisation.enumAuthorisationStatus.Approved
        Else
          Throw New J2.J2Errors.myAppException($"Rejected ({XDoc.Root.@OverallResult})")
        End If
      Else
        Throw New J2.J2Errors.myAppException("Declined!")
      End If
#End Region
    Catch oEx As J2.J2Errors.myAppException
      bError = True
      MyBase.Status(strMessage:=oEx.Message) = ucTenderedGetAuthorisation.enumAuthorisationStatus.AuthorisationError
      J2.J2Logs.modLog.LogError(oEx, Nothing, 701)
    Catch oEx As Exception
      bError = True
      MyBase.Status(strMessage:=oEx.Message) = ucTenderedGetAuthorisation.enumAuthorisationStatus.AuthorisationError
      J2.J2Logs.modLog.LogError(oEx, Nothing, 701)
      ' The raw exception text is shown in a dialog only in debug mode or to dealer users. Other
      ' users see it only in the status line.
      If J2.Utility.DebugMode OrElse J2.Project_Public.oApp.UserInfo.IsDealer Then
        J2.J2Dialogue.modDialogues.ErrorMsg(oEx.Message, "", Nothing, J2.J2Dialogue.modDialogues.DialogueIcon.Error)
        If J2.Utility.DebugMode Then Stop
      End If
    Finally
      Dim sEventLog As String = String.Concat(Environment.NewLine, Environment.NewLine)
      ' Every XML message of the exchange is joined with a blank line between them and logged
      ' under the plugin's name and version, whether the attempt succeeded or not.
      Dim sEventLogEntry As String = String.Join(sEventLog, _XPayProtocol.XPayMessageList.Select(Function(o) o.ToXMLString).ToArray)
      J2.J2Logs.modLog.WriteInfoToEventLog(String.Format("{0}, Version: {1}", oPI.AboutFullName, oPI.AboutVersion) & J2.StringExtensions.Replicate(Environment.NewLine, 2) & sEventLogEntry, 701)

      If bError Then
        '!!! Enable Amounts
        Me.txtTenderedAmount.Invoke(Sub()
                                      Me.txtTenderedAmount.Enabled = True
                                    End Sub)
        Me.txtCashback.Invoke(Sub()
                                Me.txtCashback.Enabled = True
                              End Sub)

        ' Waits three seconds so the error status stays visible before the status is reset to
        ' Unknown.
        System.Threading.Thread.Sleep(3000)
        MyBase.Status() = ucTenderedGetAuthorisation.enumAuthorisationStatus.Unknown
      End If
    End Try
  End Sub

  Private Function IsConnected(oClient As TcpClient) As Boolean
    If Not oClient.Connected Then Return False
    ' A socket that polls as readable but has no bytes available has been closed by the remote
    ' side, so it counts as disconnected even though Connected is still True.
    Return Not (oClient.Client.Poll(1, SelectMode.SelectRead) AndAlso oClient.Available = 0)
  End Function

  ''' <summary>
  ''' Reverses the last authorisation using the existing protocol object and the amounts still in
  ''' the boxes.
  ''' </summary>
  Protected Overrides Sub OnGetReversal()
    Dim bError As Boolean = False
    Dim oPI As Card_Payment_Acquiring_PI.PI = Nothing
    Try
      MyBase.Status() = ucTenderedGetAuthorisation.enumAuthorisationStatus.AwaitingAuthorisation

      oPI = CType(Me.TenderedOption, Card_Payment_Acquiring_PI.PI)
      oPI.GetSettings()

      With Me._XPayProtocol
        .Settings = Me.Settings
        ' CDec throws on non-numeric text, and that case ends up in the general exception handler.
        .TenderedAmount = CDec(Me.txtTenderedAmount.Text)
        If Decimal.TryParse(Me.txtCashback.Text, .CashbackAmount) Then
        Else
          .CashbackAmount = 0D
        End If
      End With
      bError = Not Me._XPayProtocol.GetReversal(Me.Returns)
#Region "Error Checking"
      If Not bError Then 'no errors
        Dim XDoc = _XPayProtocol.XPayMessageList.Where(Function(f) f.Root.Name.LocalName.Equals("CardServiceResponse", StringComparison.InvariantCultureIgnoreCase)).Last
        If Not XDoc.Root.@OverallResult.Equals("Success", StringComparison.InvariantCultureIgnoreCase) Then
          Throw New J2.J2Errors.myAppException($"Rejected ({XDoc.Root.@OverallResult})")
        End If
      Else
        Throw New J2.J2Errors.myAppException("Declined!")
      End If
#End Region

      ' After a successful reversal, the boxes are cleared and re-enabled, the amount returns to
      ' zero, and the tender is treated as new again.
      Me.txtTenderedAmount.Invoke(Sub()
                                    Me.txtTenderedAmount.Text = ""
                                    Me.txtTenderedAmount.Enabled = True
                                  End Sub)
      Me.txtCashback.Invoke(Sub()
                              Me.txtCashback.Text = ""
                              Me.txtCashback.Enabled = True
                            End Sub)
      Me.Invoke(Sub()
                  Me.TenderedAmount = 0D
                End Sub)

      Me.IsNew = True
      MyBase.Status() = ucTenderedGetAuthorisation.enumAuthorisationStatus.Unknown
    Catch oEx As J2.J2Errors.myAppException
      bError = True
      MyBase.Status(strMessage:=oEx.Message) = ucTenderedGetAuthorisation.enumAuthorisationStatus.AuthorisationError
      J2.J2Logs.modLog.LogError(oEx, Nothing, 701)
      J2.J2Dialogue.modDialogues.ErrorMsg(oEx.Message, "", Nothing, J2.J2Dialogue.modDialogues.DialogueIcon.Error)
    Catch oEx As Exception
      bError = True
      MyBase.Status(strMessage:=oEx.Message) = ucTenderedGetAuthorisation.enumAuthorisationStatus.AuthorisationError
      J2.J2Logs.modLog.LogError(oEx, Nothing, 701)
      ' Unlike an authorisation error, every user gets a dialog here, with extra detail for debug
      ' or dealer users.
      J2.J2Dialogue.modDialogues.ErrorMsg(("Application {0} captured an exception while" & Environment.NewLine & "getting an authorisation from the Card Terminal!").FormatWith(J2.Project_Public.oApp.AppName), "", Nothing, J2.J2Dialogue.modDialogues.DialogueIcon.Error)
      If J2.Utility.DebugMode OrElse J2.Project_Public.oApp.UserInfo.IsDealer Then
        J2.J2Dialogue.modDialogues.ErrorMsg(oEx.Message, "", Nothing, J2.J2Dialogue.modDialogues.DialogueIcon.Error)
        If J2.Utility.DebugMode Then Stop
      End If
    Finally
      Dim sEventLog As String = String.Concat(Environment.NewLine, Environment.NewLine)
      Dim sEventLogEntry As String = String.Join(sEventLog, _XPayProtocol.XPayMessageList.Select(Function(o) o.ToXMLString).ToArray)
      J2.J2Logs.modLog.WriteInfoToEventLog(String.Format("{0}, Version: {1}", oPI.AboutFullName, oPI.AboutVersion) & J2.StringExtensions.Replicate(Environment.NewLine, 2) & sEventLogEntry, 701)

      If bError Then
        System.Threading.Thread.Sleep(3000)
        ' After a failed reversal, the status goes back to Approved, because the earlier
        ' authorisation was not undone.
        MyBase.Status() = ucTenderedGetAuthorisation.enumAuthorisationStatus.Approved
      End If
    End Try
  End Sub

  Public Overrides Sub TakeSnapshot()
  End Sub
  Public Overrides Sub ClearSnapshot()
  End Sub
  Public Overrides Sub RestoreSnapshot()
  End Sub

  Private Sub uc_Load(sender As Object, e As EventArgs) Handles Me.Load
    If J2.Project_Public.oApp Is Nothing Then
    Else
      Me.PictureBox1.Image = Me.TenderedOption.ButtonImage
      Me.lblDescription.Text = Me.TenderedOption.AboutDescription


      Try

        ' Prefills the amount with the outstanding ShortAmount only when the box is editable and
        ' holds zero. If the text cannot be compared as a number, the exception is ignored and the
        ' text stays as it is.
        If Me.txtTenderedAmount.Enabled AndAlso Me.txtTenderedAmount.Text = 0D Then
          Me.txtTenderedAmount.Text = Me.ShortAmount
        End If
      Catch ex2 As Exception
      End Try


    End If

  End Sub

  Private Sub SetReturnsDependentControls()
    If J2.Project_Public.oApp Is Nothing Then
    Else
      ' The button and label captions switch between sale and refund wording, and the cashback
      ' visibility is recalculated, because cashback is hidden for refunds.
      Me.btnGetAuthorisation.Text = If(Me.Returns, "Get Refund", "Get Sale")
      Me.lblAmount.Text = If(Me.Returns, "Refund", "Sale")
      SetCashback()
    End If

  End Sub


End Class
