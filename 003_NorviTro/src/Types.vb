Partial Module Types
    Public Const SCMD_USERCONFIG As Short = 200
    Public Const SCMD_SERVERMSGURL As Short = 210
    Public Const SCMD_DUPLICATEDLOGIN As Short = 220
    Public Const SCMD_SERVERCONTACTLIST As Short = 2020
    Public Const SCMD_SERVERSTATUSCHANGE As Short = 2021
    Public Const SCMD_SERVERCONTACTLISTEND As Short = 2023

    Public Const CCMD_OBJADD As Short = 1201 'sends to the client an item to be added
    Public Const CCMD_OBJREMOVE As Short = 1202 'sends to the client an item to be removed
    Public Const CCMD_OBJRENAME As Short = 1203 'sends to the client an item to be rename


    'definicion de los objetos soportador por NMT

    Public Const TEUSER As Short = 101
    Public Const ICQUSER As Short = 102
    Public Const DESUSER As Short = 105
    Public Const TEMPMSG As Short = 130

    Public Const FOLDERCONTENT As Short = 2020 's Enviade por el servidor al abrir un grupo,
    Public Const StatusChanged As Short = 2021
    Public Const PEOPLEDONE As Short = 2023

    Public Const MSGBASIC As Short = 2040
    Public Const MSGSTORE As Short = 2041
    Public Const MSGADV As Short = 2043
    Public Const MSGADVSERVERACK As Short = 2042
    Public Const MSGADVACK As Short = 2044
    Public Const MSGADVEXP As Short = 2045

    Public Const INVITRES As Short = 2048

    Public Const USERSEARCHR As Short = 2200
    Public Const USERAUTHREQ As Short = 2201
    Public Const USERINFOR As Short = 2220
    Public Const REMOVEUSER As Short = 2225
    Public Const FLAGCHANGE As Short = 2226

    Public Const USERSEARCH As Short = 1200
    Public Const USERSEARCHADV As Short = 1210
    Public Const USERINFO As Short = 1220
    Public Const USERINFO_NAME As Short = 1224 '//Put The Renamed Full Username
    Public Const CHANGEPROFILE As Short = 1222
    Public Const CANCELAUTH As Short = 1226
End Module
