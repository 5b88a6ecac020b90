''' <summary>
''' Shared enumerations for account policy, presence, file transfers, network kinds, transport and
''' error results; many members carry explicit numbers that must stay unchanged.
''' </summary>
Public Enum PublicNetworkAccountPolicy
    Disabled
    AddAndChatRestricted
    AddRestricted
    FixedAccount
    FullAccess
End Enum
Public Enum IMUserStatus
    IMUserStatusOffline
    IMUserStatusOnline
    ''' <summary>
    ''' Offline and Online implicitly take 0 and 1; the jump to 5, 9 and 13 means the values are not
    ''' contiguous.
    ''' </summary>
    IMUserStatusNotAvailable = 5
    IMUserStatusBusy = 9
    IMUserStatusInvisible = 13
End Enum

Public Enum FileTransferStatus
    FileTransferStatusRequested
    FileTransferStatusAccepted
    FileTransferStatusDenied
    FileTransferStatusCompleted
    FileTransferStatusCanceled
End Enum
Public Enum IMNetworkType
    ''' <summary>
    ''' Numbering starts at 1, so an unset IMNetworkType variable holds 0, which matches no member.
    ''' </summary>
    IMNetworkTypePrivate = 1
    IMNetworkTypeMSN = 2
    IMNetworkTypeAOLICQ = 3
    IMNetworkTypeYHO = 4
    IMNetworkTypeJabber = 5
    IMNetworkTypeSMS = 6
    IMNetworkTypeFederate = 7
    IMNetworkTypeAll = 1000
End Enum

Public Enum ConnectionMode
    TCP
    HTTP
End Enum
Public Enum IMErrorCode

    IMErrorCode_ServerRefused = 1
    IMErrorCode_NetworkError = 2
    IMErrorCode_DuplicatedLogin = 3
    IMErrorCode_DeferredRetry = 4

    IMErrorCode_Other = 1000
    ''' <summary>
    ''' Hex literals with the top bit set are negative Integers, so OK and all later codes are
    ''' negative while the codes above are small positives.
    ''' </summary>
    IMErrorCode_OK = &H80044268
    IMErrorCode_InvalidKey = &H8004426A
    IMErrorCode_Invalid_Call = &H8004426B
    IMErrorCode_Not_Allowed = &H8004426C

    IMErrorCode_NotConnected = &H800442CE

    IMErrorCode_ContactNotInList = &H800442CF
    IMErrorCode_GroupNotFound = &H800442D0
    IMErrorCode_ContactAlreadyInMyList = &H800442D1
    IMErrorCode_ContactNotInGroup = &H800442D2

    IMErrorCode_NetworkNotEnabled = &H800442D3
    IMErrorCode_ConnectingTooFast = &H800442D4
    IMErrorCode_NetworkPolicy = &H800442D5

    IMErrorCode_UserDoesNotExist = &H800442D6
    IMErrorCode_AddContactDenied = &H800442D7
    IMErrorCode_NotValidUsername = &H800442D8

End Enum
Public Enum DisplayPictureType
    None
    Photo
    Webcam
End Enum
