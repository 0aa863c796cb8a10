Imports java.util.zip
Imports System.Data.OleDb

#Region " Symmetric Encryption Interface "
''' <summary>
''' Symmetric contract: funDecrypt is expected to take the bytes funEncrypt returned and give
''' back the original source bytes.
''' </summary>
Public Interface IEncryptionUtils
    Function funEncrypt(ByVal bytSource As Byte()) As Byte()
    Function funDecrypt(ByVal bytEncrypted As Byte()) As Byte()
End Interface
#End Region

#Region " Asymmetric Encryption Interface "
''' <summary>
''' Inherits funEncrypt and funDecrypt, so an asymmetric implementation must also serve wherever
''' IEncryptionUtils is expected.
''' </summary>
Public Interface IAsymmetricEncryptionUtils
    Inherits IEncryptionUtils
    Function funSignData(ByVal bytBuffer As Byte()) As Byte()
    Function funVerifyData(ByVal bytBuffer As Byte(), ByVal bytSignature As Byte()) As Boolean
    ''' <summary>
    ''' Together with funGetDataPart, this splits one combined buffer; where the signature and
    ''' the data sit inside it is left to the implementation.
    ''' </summary>
    Function funGetSignPart(ByVal bytEncryptedWithSignature As Byte()) As Byte()
    Function funGetDataPart(ByVal bytEncryptedWithSignature As Byte()) As Byte()
End Interface
#End Region

#Region " Compression Interface "
Public Interface IZipUtils
    Sub subZipFile(ByVal sourceFile As String, ByVal targetFile As String)
    Sub subZipFolder(ByVal sourceFolder As String, ByVal targetFile As String)
    Sub subZipFolderContent(ByVal sourceFolder As String, ByVal targetFile As String)
    ''' <summary>
    ''' The unzip calls mirror the zip calls, writing either a single file or a folder from one
    ''' archive.
    ''' </summary>
    Sub subUnzipToFile(ByVal sourceFile As String, ByVal targetFile As String)
    Sub subUnzipToFolder(ByVal sourceFile As String, ByVal targetFolder As String)
End Interface
#End Region
