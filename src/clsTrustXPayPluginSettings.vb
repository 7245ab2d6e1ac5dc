''' <summary>
''' Where the card terminal listens (main channel) and where the till answers its display and menu
''' requests (aux channel, on loopback).
''' </summary>
Public Class clsTrustXPayPluginSettings
    Inherits clsPluginSettings(Of clsTrustXPayPluginSettings)

    Public Property CardServerNameOrIP As String = ""
    Public Property MainChannelPortNumber As Integer = 0
    Public Property AuxChannelPortNumber As Integer = 0
    ''' <summary>Seconds that a send or read on the main channel may take.</summary>
    Public Property Timeout_T0 As Integer = 30
End Class
