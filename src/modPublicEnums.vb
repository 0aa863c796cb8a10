' *****************************************************
' ********* Language Enumeration*****************
' *****************************************************
Public Enum EnmLanguage
    Fa = 1
    En = 2
    Fr = 3
End Enum
' *****************************************************
' ********* EnmZipMethod Enumeration*****************
' *****************************************************
Public Enum EnmZipMethod
    Jsharp = 1
    WinRar = 2
    ''' <summary>
    ''' ClsMain passes Zip as the default when it reads the ZipMethod setting, and always uses Zip
    ''' for the license archive.
    ''' </summary>
    [Zip] = 3
    Deflate = 4
    GZip = 6
    SevenZip = 7
End Enum
' *****************************************************
' ********* EnmSettings Enumeration*****************
' *****************************************************
Public Enum EnmSettings
    ''' <summary>
    ''' Key that ClsMain passes to ClsSetting.getIntegerValue to choose how update packages are
    ''' unzipped.
    ''' </summary>
    ZipMethod = 0
End Enum
' *****************************************************
' ********* EnmUpdateAction Enumeration*****************
' *****************************************************
Public Enum EnmUpdateAction
    ''' <summary>
    ''' Main sends 1 to the database client path, 5 to the local-file path and every other value,
    ''' including any number parsed from the command line, to the server path.
    ''' </summary>
    UpdateClientRemote = 1
    ''' <summary>
    ''' With FullUpdate set, 2 makes the server path ask the user for a new action after the edition
    ''' check.
    ''' </summary>
    UpdateServerCurrentFiscalYear = 2
    ''' <summary>
    ''' 3 forces the edition to DontCare and downloads the server package from the database instead
    ''' of asking for a file.
    ''' </summary>
    UpdateServerJustFiscalYearDB = 3
    UpdateServerAllFiscalYearDBs = 4
    UpdateClientLocal = 5
    ''' <summary>
    ''' 6 is the only action accepted with a fiscal-year database name that does not split into four
    ''' underscore parts.
    ''' </summary>
    UpdateServerAllDBs = 6
End Enum
' *****************************************************
' ********* EnmRequest Enumeration*****************
' *****************************************************
Public Enum EnmRequest
    AcceptMe = 0
    SetClientID = 1
    SetSecurityInfo = 2
    SetCompanyInfo = 3
    ServerInfo = 4
    BackupDB = 5
    SendMeBackup = 6
    DeleteBackup = 7
    ReceiveFile = 8
    RestoreDB = 9
    Authenticate = 10
    AppServer = 11
    Terminate = 12
End Enum
' *****************************************************
' ********* EnmResponse Enumeration*****************
' *****************************************************
Public Enum EnmResponse
    OK = 0
    Accepted = 1
    BackupFalid = 2
    BackupSuccessed = 3
    TransferStarted = 4
    TransferFinished = 5
    RestoreFaild = 6
    RestoreSuccessed = 7
    FileDeleted = 8
    FileNotFound = 9
End Enum
' *****************************************************
' ********* EEncryptionMethod Enumeration*****************
' *****************************************************
Public Enum EEncryptionMethod
    RSA = 1
End Enum
