' Stand-in for the host program's plug-in API (IBSPI), which can't be had.
' Only the members that the plug-ins call or implement.
Imports J2BasePI

Namespace IBSPI

    Public Interface IIBSPI
        Inherits iUserControl
        ReadOnly Property ButtonImage As Image
        ReadOnly Property ButtonText As String
    End Interface

    Public Interface ITenderedOption
        Inherits IIBSPI
        Function NewTenderedUserControl() As ITenderedOptionControl
        ReadOnly Property Order As Short
    End Interface

    Public Interface ILogToEventViewer
        Property EventViewerSource As String
        Property LogErrorToEventViewer As Action(Of Exception)
        Property LogInfoToEventViewer As Action(Of String)
        Property LogWarningToEventViewer As Action(Of String)
    End Interface

    Public Interface ITenderedOptionControl
        Event TenderedAmountChanged(sender As ITenderedOptionControl, e As EventArgs)
        Property TenderedOption As ITenderedOption
        Property IsNew As Boolean
        ReadOnly Property HasValues As Boolean
        ReadOnly Property IsLocked As Boolean
        Property GettingAuthorisation As Boolean
        Property Description As String
        Property PaymentType As TenderedPaymentBreakdown.enumPaymentType
        Property EditableTenderedAmount As Boolean
        Property CurrencyCode As String
        Property CurrencySDSign As String
        Property CurrencySign As String
        Property ExchangeRate As Decimal
        Property Returns As Boolean
        Property ShortAmount As Decimal
        Property TenderedAmount As Decimal
        Function SlipPrinterTenderedText(PrinterCharactersPerLine As Integer) As String
        Function GetTenderedPaymentBreakdownList() As List(Of TenderedPaymentBreakdown)
        Sub AbortAuthorisation()
    End Interface

    Public Class TenderedPaymentBreakdown
        Public Enum enumPaymentType
            Other
            CreditDebitCard
        End Enum

        Public Property PaymentAmount As Decimal
        Public Property PaymentType As enumPaymentType
        Public Property PaymentSubType As String
        Public Property PaymentExtraData As String
        Public Property PaymentDescription As String
    End Class

End Namespace
