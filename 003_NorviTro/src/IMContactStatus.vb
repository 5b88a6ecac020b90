''' <summary>
''' Contact presence, numbered like IMUserStatus's first four members, plus Unknown at 100.
''' </summary>
Public Enum IMContactStatus
    IMContactStatusOffline
    IMContactStatusOnline
    IMContactStatusNotAvailable = 5
    IMContactStatusBusy = 9

    IMContactStatusUnknown = 100
End Enum
