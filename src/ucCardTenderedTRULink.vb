' A card tender control that sends a sale or refund request through a TRULink request message and
' sets the tendered amount from the terminal's reply. OnGetAuthorisation and OnGetReversal choose
' GetAuthorisation or GetReversal, and the choice is swapped when Returns is set. Both methods
' block until the request finishes, disable the amount and cashback boxes while it runs, and make
' UI changes through Invoke. Settings are read on first use through the plugin's setting action
' and then cached. Changes to TenderedAmount raise PropertyChanged and TenderedAmountChanged so
' the host can react.
Imports J2BasePI
Imports IBSPI
Imports J2
Imports J2.Controls.ucCredentials_NewPass_FromOption
Imports J2.J2Errors
Imports J2.J2ExceptionManager
Imports J2.J2Interfaces
Imports J2.J2Logs
Imports J2.DBHandler
Imports J2.J2Dialogue.modDialogues
Imports J2.Controls
Imports J2.Utility
Imports J2.Project_Public
Imports System.Threading
Imports System.ComponentModel
Imports System.Net.Http
Imports Card_Payment_Acquiring_PI.clsTRULinkRequestMessage

<Bindable(True)>
Partial Public Class ucCardTenderedTRULink
    Inherits IBSPI.ucTenderedGetAuthorisation
    Implements INotifyPropertyChanged, ITenderedOptionControl

    Public Event TenderedAmountChanged(TenderedOption As ITenderedOptionControl, e As EventArgs) Implements ITenderedOptionControl.TenderedAmountChanged
    Public Shadows Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Builds the amount format from DecimalPlaces. With 2 places the StringBuilder inserts "0"
    ''' twice after the dot, giving "#,##0.00". With zero or fewer places the format is "#,##0".
    ''' </summary>
    Private ReadOnly Property FormatString
        Get
            Dim DecimalPart As Object = If(DecimalPlaces <= 0, "", New System.Text.StringBuilder(".").Insert(1, "0", DecimalPlaces))
            Return String.Format("#,##0{0}", DecimalPart)
        End Get
    End Property

    ''' <summary>
    ''' The constructor reads this value to set the text boxes' DecimalAccuracyCode, so changing it
    ''' later affects only FormatString.
    ''' </summary>
    Public Property DecimalPlaces As Short = 2

    Private _Settings As clsTrustTRULinkPluginSettings = Nothing
    ''' <summary>
    ''' Loads settings by raising a GetSettingValue action named "General" on the owning PITRULink
    ''' and deserializing the returned XML. If no value comes back, _Settings stays Nothing and the
    ''' next read tries again. TenderedOption must be a PITRULink or the DirectCast throws.
    ''' </summary>
    Private ReadOnly Property Settings As clsTrustTRULinkPluginSettings
        Get
            If _Settings Is Nothing Then
                Dim oEvent As New J2BasePI.PluginSettingsEventArgs
                oEvent.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSettingValue
                oEvent.Plugin = TenderedOption
                oEvent.SettingName = "General"
                DirectCast(TenderedOption, PITRULink).RaiseSettingAction(oEvent)
                If oEvent.SettingValue IsNot Nothing Then
                    _Settings = clsTrustTRULinkPluginSettings.DeserializeFromXML(oEvent.SettingValue)
                End If
            End If
            Return _Settings
        End Get
    End Property

    Private _oTenderedOption As IBSPI.ITenderedOption = Nothing

    ''' <summary>
    ''' The setter calls SetCashback at once, so the value must be a PITRULink. Returns is read at
    ''' that moment, so a later change to Returns does not update cashback visibility.
    ''' </summary>
    Public Property TenderedOption As IBSPI.ITenderedOption Implements ITenderedOptionControl.TenderedOption
        Get
            Return _oTenderedOption
        End Get
        Set(value As IBSPI.ITenderedOption)
            _oTenderedOption = value
            SetCashback()
        End Set
    End Property

    Public Property IsNew As Boolean = True Implements ITenderedOptionControl.IsNew

    ''' <summary>
    ''' Any nonzero amount counts, negative ones included, and IsLocked mirrors this.
    ''' </summary>
    Public ReadOnly Property HasValues As Boolean Implements ITenderedOptionControl.HasValues
        Get
            Return (TenderedAmount <> 0)
        End Get
    End Property

    Public ReadOnly Property IsLocked As Boolean Implements ITenderedOptionControl.IsLocked
        Get
            Return HasValues
        End Get
    End Property

    Private _GettingAuthorisation As Boolean = False

    ''' <summary>
    ''' The setter raises TenderedAmountChanged on every assignment, even when the value is
    ''' unchanged.
    ''' </summary>
    Public Overloads Property GettingAuthorisation As Boolean Implements ITenderedOptionControl.GettingAuthorisation
        Get
            Return _GettingAuthorisation
        End Get
        Set(value As Boolean)
            _GettingAuthorisation = value
            RaiseEvent TenderedAmountChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Overloads Property Description As String = "TRULink" Implements ITenderedOptionControl.Description

    Public Overloads Property PaymentType As TenderedPaymentBreakdown.enumPaymentType = TenderedPaymentBreakdown.enumPaymentType.CreditDebitCard Implements ITenderedOptionControl.PaymentType

    Public Overloads Property EditableTenderedAmount As Boolean = False Implements ITenderedOptionControl.EditableTenderedAmount

    Public Overloads Property CurrencyCode As String = "???" Implements ITenderedOptionControl.CurrencyCode

    Public Overloads Property CurrencySDSign As String = "?" Implements ITenderedOptionControl.CurrencySDSign
    Public Overloads Property CurrencySign As String = "?" Implements ITenderedOptionControl.CurrencySign
    Public Overloads Property ExchangeRate As Decimal = 1 Implements ITenderedOptionControl.ExchangeRate

    Public Overloads Property Returns As Boolean = False Implements ITenderedOptionControl.Returns

    Public Overloads Property ShortAmount As Decimal = 0 Implements ITenderedOptionControl.ShortAmount

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' With the default two places the accuracy code is "2,2".
        txtTenderedAmount.DecimalAccuracyCode = $"{DecimalPlaces},{DecimalPlaces}"
        txtTenderedAmount.Text = 0

        txtCashback.DecimalAccuracyCode = $"{DecimalPlaces},{DecimalPlaces}"
        txtCashback.Text = 0

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Reads the plugin's own _Settings field after GetSettings, not this control's cached
    ''' Settings. Cashback box and label show only when cashback is available and this is not a
    ''' return.
    ''' </summary>
    Private Sub SetCashback()
        With DirectCast(TenderedOption, PITRULink)
            .GetSettings()
            txtCashback.Visible = (._Settings.CashbackAvailable AndAlso Not Returns)
            lblCashback.Visible = (._Settings.CashbackAvailable AndAlso Not Returns)
        End With
    End Sub

    Private _TenderedAmount As Decimal

    Public Overloads Property TenderedAmount As Decimal Implements ITenderedOptionControl.TenderedAmount
        Get
            Return _TenderedAmount
        End Get
        Set(value As Decimal)
            ' Assigning an equal value raises no events.
            If _TenderedAmount <> value Then
                _TenderedAmount = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TenderedAmount"))
                RaiseEvent TenderedAmountChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public Function SlipPrinterTenderedText(PrinterCharactersPerLine As Integer) As String Implements ITenderedOptionControl.SlipPrinterTenderedText
        ' Left-aligns Description in the line width minus 11, then a colon and the formatted
        ' amount right-aligned in 10 characters. For 40 characters per line the format is
        ' "{0,-29}:{1,10}", so 29 + 1 + 10 = 40. Longer text is not cut, so it widens the line.
        Return String.Format("{0,-" + (PrinterCharactersPerLine - 10 - 1).ToString + "}:{1,10}", Description, TenderedAmount.ToString(FormatString))
    End Function

    ''' <summary>
    ''' Returns one entry, with Description used as both subtype and description.
    ''' </summary>
    Public Function GetTenderedPaymentBreakdownList() As List(Of TenderedPaymentBreakdown) Implements ITenderedOptionControl.GetTenderedPaymentBreakdownList
        Return New List(Of TenderedPaymentBreakdown) From {
                New TenderedPaymentBreakdown With {.PaymentAmount = TenderedAmount, .PaymentType = PaymentType, .PaymentSubType = Description, .PaymentExtraData = "", .PaymentDescription = Description}
                }
    End Function

    ''' <summary>
    ''' Replaced by each request, so the Progress handler always follows the latest request object.
    ''' </summary>
    Private WithEvents _TRULinkRequestMessage As clsTRULinkRequestMessage = Nothing

    Protected Overrides Sub OnCancel()
    End Sub

    ''' <summary>
    ''' With Returns set, an authorisation request becomes a refund. The base call runs only after
    ''' the blocking request has finished.
    ''' </summary>
    Protected Overrides Sub OnGetAuthorisation()
        If Returns Then
            GetReversal()
        Else
            GetAuthorisation()
        End If
        MyBase.OnGetAuthorisation()
    End Sub

    ''' <summary>
    ''' Mirrors OnGetAuthorisation: with Returns set, a reversal becomes a sale.
    ''' </summary>
    Protected Overrides Sub OnGetReversal()
        If Returns Then
            GetAuthorisation()
        Else
            GetReversal()
        End If
        MyBase.OnGetReversal()
    End Sub

    ''' <summary>
    ''' Each progress message becomes the status text with the status kept at Processing. StatusType
    ''' is not used.
    ''' </summary>
    Private Sub _TRULinkRequestMessage_Progress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String) Handles _TRULinkRequestMessage.Progress
        MyBase.Status(strMessage) = enumAuthorisationStatus.Processing
    End Sub

    Private Sub GetAuthorisation()
        Dim GetAuthFailed = False
        ' The request is created before the Try, so an exception from its constructor leaves this
        ' method without the failure cleanup.
        _TRULinkRequestMessage = New clsTRULinkRequestMessage(Settings) With {.Type = "Sale"}
        Try

            MyBase.Status(Nothing) = enumAuthorisationStatus.Processing

            ' Invoke runs the change on the control's UI thread and waits for it, since this
            ' method may run on another thread.
            txtTenderedAmount.Invoke(Sub()
                                         txtTenderedAmount.Enabled = False
                                     End Sub)

            txtCashback.Invoke(Sub()
                                   txtCashback.Enabled = False
                               End Sub)

            DirectCast(TenderedOption, PITRULink).GetSettings()

            With _TRULinkRequestMessage
                Dim AuthorisationAmount As Decimal = 0
                ' The amount comes from the text box, not from TenderedAmount. Text that does not
                ' parse sends 0.
                If Not Decimal.TryParse(txtTenderedAmount.Text, AuthorisationAmount) Then
                    AuthorisationAmount = 0
                End If

                .Amount = AuthorisationAmount
                .WaitForReply = True
            End With

            ' Task.Run starts the async request on the thread pool and .Result blocks here until
            ' it completes. A False result becomes "Declined!". An exception inside the task comes
            ' back wrapped and reaches the general catch.
            GetAuthFailed = Not Task.Run(
                        Async Function()
                            Return Await _TRULinkRequestMessage.GetAuthorisation()
                        End Function
                    ).Result

            If Not GetAuthFailed Then
                ' On approval with Returns, the approved amount is subtracted and the box
                ' rewritten, e.g. 50 − 20 = 30. Otherwise TenderedAmount is replaced by the
                ' approved amount.
                If _TRULinkRequestMessage.Approved Then
                    txtTenderedAmount.Invoke(Sub()
                                                 If Returns Then
                                                     TenderedAmount -= _TRULinkRequestMessage.Amount
                                                     txtTenderedAmount.Text = TenderedAmount
                                                 Else
                                                     TenderedAmount = _TRULinkRequestMessage.Amount
                                                 End If
                                             End Sub)
                    ' After an approved sale the tender is no longer new, which GetReversal sets
                    ' back.
                    IsNew = False
                    MyBase.Status(Nothing) = enumAuthorisationStatus.Approved
                Else
                    ' A reply that is not approved becomes a Rejected message carrying the
                    ' request's ErrorMessage, handled by the catch below.
                    Throw New myAppException($"Rejected ({_TRULinkRequestMessage.ErrorMessage})")
                End If
            Else
                Throw New myAppException("Declined!")
            End If

        Catch ex As myAppException
            ' Both catch branches set the flag so the Finally block re-enables the boxes and
            ' resets the status.
            GetAuthFailed = True
            MyBase.Status(ex.Message) = enumAuthorisationStatus.Failed
            J2.J2Logs.modLog.LogError(ex)
        Catch ex As Exception
            GetAuthFailed = True
            MyBase.Status(ex.Message) = enumAuthorisationStatus.Failed
            J2.J2Logs.modLog.LogError(ex)
            ' A message box appears only in debug mode or for dealer users. In debug mode, Stop
            ' then breaks into the debugger.
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                ErrorMsg(ex.Message)
                If DebugMode() Then
                    Stop
                End If
            End If
        Finally
            ' On failure the amounts are enabled again and the Failed message stays visible for 3
            ' seconds, then the status goes back to Idle. This blocks the calling thread. After
            ' success the status stays Approved.
            If GetAuthFailed Then
                txtTenderedAmount.Invoke(Sub()
                                             txtTenderedAmount.Enabled = True
                                         End Sub)
                txtCashback.Invoke(Sub()
                                       txtCashback.Enabled = True
                                   End Sub)
                Thread.Sleep(3000)
                MyBase.Status(Nothing) = enumAuthorisationStatus.Idle
            End If
        End Try
        Return
    End Sub

    Private Sub GetReversal()
        Dim GetReversalFailed = False
        ' Same flow as GetAuthorisation, but the request type is "Refund", IsLinked is False and
        ' WaitForReply is left at its default.
        _TRULinkRequestMessage = New clsTRULinkRequestMessage(Settings) With {.Type = "Refund"}
        Try

            MyBase.Status(Nothing) = enumAuthorisationStatus.Processing

            txtTenderedAmount.Invoke(Sub()
                                         txtTenderedAmount.Enabled = False
                                     End Sub)

            txtCashback.Invoke(Sub()
                                   txtCashback.Enabled = False
                               End Sub)

            DirectCast(TenderedOption, PITRULink).GetSettings()

            With _TRULinkRequestMessage
                Dim AuthorisationAmount As Decimal = 0
                If Not Decimal.TryParse(txtTenderedAmount.Text, AuthorisationAmount) Then
                    AuthorisationAmount = 0
                End If

                .Amount = AuthorisationAmount
                .IsLinked = False
            End With

            GetReversalFailed = Not Task.Run(
                                        Async Function()
                                            Return Await _TRULinkRequestMessage.GetAuthorisation()
                                        End Function
                                    ).Result

            If Not GetReversalFailed Then

                ' On approval with Returns, the amount is replaced by the refunded amount.
                ' Otherwise it is reduced, e.g. 100 − 100 = 0. The text box is rewritten in both
                ' cases.
                If _TRULinkRequestMessage.Approved Then
                    txtTenderedAmount.Invoke(Sub()
                                                 If Returns Then
                                                     TenderedAmount = _TRULinkRequestMessage.Amount
                                                     txtTenderedAmount.Text = TenderedAmount
                                                 Else
                                                     TenderedAmount -= _TRULinkRequestMessage.Amount
                                                     txtTenderedAmount.Text = TenderedAmount
                                                 End If
                                             End Sub)
                    ' A reversed tender counts as new again.
                    IsNew = True
                    MyBase.Status(Nothing) = enumAuthorisationStatus.Approved
                Else
                    Throw New myAppException($"Rejected ({_TRULinkRequestMessage.ErrorMessage})")
                End If

            Else
                Throw New myAppException("Declined!")
            End If

        Catch ex As myAppException
            GetReversalFailed = True
            MyBase.Status(ex.Message) = enumAuthorisationStatus.Failed
            J2.J2Logs.modLog.LogError(ex)
        Catch ex As Exception
            GetReversalFailed = True
            MyBase.Status(ex.Message) = enumAuthorisationStatus.Failed
            J2.J2Logs.modLog.LogError(ex)
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                ErrorMsg(ex.Message)
                If DebugMode() Then
                    Stop
                End If
            End If
        Finally
            ' On failure the same cleanup as GetAuthorisation runs: the boxes are re-enabled,
            ' Failed stays for 3 seconds, then the status becomes Idle.
            If GetReversalFailed Then
                txtTenderedAmount.Invoke(Sub()
                                             txtTenderedAmount.Enabled = True
                                         End Sub)
                txtCashback.Invoke(Sub()
                                       txtCashback.Enabled = True
                                   End Sub)
                Thread.Sleep(3000)
                MyBase.Status(Nothing) = enumAuthorisationStatus.Idle
            End If
        End Try
        Return
    End Sub

    Public Sub AbortAuthorisation() Implements ITenderedOptionControl.AbortAuthorisation
    End Sub

    Public Overrides Sub TakeSnapshot()
    End Sub

    Public Overrides Sub ClearSnapshot()
    End Sub

    Public Overrides Sub RestoreSnapshot()
    End Sub

    Private Sub uc_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' When oApp is Nothing the image, description and default amount are all left unset.
        If oApp Is Nothing Then Exit Sub
        PictureBox1.Image = TenderedOption.ButtonImage
        lblDescription.Text = TenderedOption.AboutDescription

        Try
            ' Pre-fills ShortAmount only when the box is enabled and reads zero. If CDec fails on
            ' text that is not numeric, the empty catch swallows it and the text stays as it was.
            If txtTenderedAmount.Enabled AndAlso CDec(txtTenderedAmount.Text) = 0 Then
                txtTenderedAmount.Text = ShortAmount
            End If

        Catch ex As Exception

        End Try

    End Sub
End Class
