''' <summary>
''' Acceptance outcome codes, with NotApplicable set apart at 99 rather than 3.
''' </summary>
Public Enum enumAEVIResponse
    Accepted = 1
    Rejected = 2
    NotApplicable = 99

End Enum
