' Shared enums for authorisation progress and log severity, both using 9 for errors.
Imports IBS.PaymentInterface.CommonTypes

Public Module CommonEnumsAndConstants

    Public Enum enumAuthorisationStatus
        Idle = 1
        ''' <summary>
        ''' Processing and Authorised take 2 and 3 implicitly, following Idle.
        ''' </summary>
        Processing
        Authorised
        [Error] = 9
    End Enum

    Public Enum enumLogType
        Message = 1
        Warning = 2
        [Error] = 9
    End Enum

End Module
