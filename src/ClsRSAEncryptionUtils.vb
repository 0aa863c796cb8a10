' Implements the program's RSA interface for encrypting, decrypting and verifying byte arrays,
' using keys embedded as XML strings. Encryption cuts the input into 64-byte blocks and writes
' each RSA result into a fixed 128-byte slot, and decryption walks the same 128-byte slots back.
' Combined buffers put a 128-byte signature first and the data after it, and the two splitter
' methods cut along that boundary. Each method builds its own RSA provider, so no state is shared
' between calls.
Imports System
Imports System.Security.Cryptography

Public Class ClsRSAEncryptionUtils
    Implements IAsymmetricEncryptionUtils

#Region " Encryption Utilities Variables"


    ''' <summary>
    ''' Length of one RSA output block, used both as the cipher slot width and as the length of the
    ''' signature prefix in combined buffers.
    ''' </summary>
    Private Const intSignatureSize As Integer = 128
    Private Const privateKey As String = "<RSA_PRIVATE_KEY_XML_PLACEHOLDER>"
    Private Const publicKey As String = "<RSAKeyValue><Modulus>p8J1p0SwQDXBD8ONxQb0MY2v7HYGXFLG+UpFGf1WM/uJwBgpTzjGbiNvFA1ZVCRKh86zvfbfbNRw44HzkaLzA0XU/iWP0Qrp6rTrUIGIyofOiB7OJ+fSYrW9xvzT9Pd9nEQjLWM+SOHSMHeXvCECXNhhVSN/kBuD5Td0g/9LcCs=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
    Private Const SignKey As String = "<RSA_SIGN_KEY_XML_PLACEHOLDER>"
    Private Const VerifyKey As String = "<RSAKeyValue><Modulus>prZVXmUkt+X2cyIRM+PhWQcy7scny2jcC4WNp+P/FAP0NV29778/8vPVIQXuTZh8mD4kpNLfnslFMDZFwIPI4oSbBFI9PlhT/lCSiVA8Hd3aE45Y5MX7BCY0udn7/bzDwniDeZTMCv54OO9UOmb9DLvQLIAYPxqfnFxUXBxvv0c=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

#End Region

#Region " IEncryptionUtils Interface Implementations"

    Public Function funEncrypt(ByVal bytSource() As Byte) As Byte() Implements IEncryptionUtils.funEncrypt


        'Set up encryption service provider
        Dim objRSA As New RSACryptoServiceProvider()

        ' Both encryption and decryption load the same key string, so they must stay paired.
        objRSA.FromXmlString(privateKey)

        Dim intBlockSize As Integer = 64 'Plain Text block size 
        Dim intCipherBlkLen As Integer = intSignatureSize 'cipher block size

        Dim intPosSource As Integer = 0     'position in the source byte array
        Dim intPosCipher As Integer = 0     'position in the encrypted byte array
        Dim intLenSource As Integer = bytSource.Length 'length of the source byte array 
        ' Rounds up to whole blocks; e.g. 150 source bytes give (149 \ 64 + 1) = 3 blocks, so 384
        ' cipher bytes. An empty source gives 128 zero bytes, because -1 \ 64 truncates to 0.
        Dim intLenCipher As Integer = ((intLenSource - 1) \ intBlockSize + 1) * intCipherBlkLen 'length of the encrypted byte array
        Dim bytCipher() As Byte = New Byte(intLenCipher - 1) {}
        Dim bytEncrypted() As Byte = New Byte(intCipherBlkLen - 1) {}

        While intPosSource < intLenSource
            Dim intLenPart As Integer = intLenSource - intPosSource
            ' Caps each part at 64 bytes; in the 150-byte example the parts are 64, 64 and 22.
            If intLenPart > intBlockSize - 1 Then
                intLenPart = intBlockSize
            End If

            Dim bytPart(intLenPart - 1) As Byte

            Dim intPosPart As Integer
            For intPosPart = 0 To intLenPart - 1 Step 1
                bytPart(intPosPart) = bytSource(intPosSource + intPosPart)
            Next
            ' False selects PKCS#1 v1.5 padding rather than OAEP; each result is copied into its
            ' own 128-byte slot.
            bytEncrypted = objRSA.Encrypt(bytPart, False)
            bytEncrypted.CopyTo(bytCipher, intPosCipher)

            ' Source advances by the plain block size and the output by the cipher slot size,
            ' keeping the slots aligned for funDecrypt.
            intPosSource = intPosSource + 64
            intPosCipher = intPosCipher + intSignatureSize
        End While

        Return bytCipher
    End Function


    Public Function funDecrypt(ByVal bytEncrypted() As Byte) As Byte() Implements IEncryptionUtils.funDecrypt

        'Set up decryption service provider
        Dim objRSA As New RSACryptoServiceProvider()


        objRSA.FromXmlString(privateKey)

        Dim intBlockSize As Integer = 64 'Plain Text block size 
        Dim intCipherBlkLen As Integer = intSignatureSize 'cipher block size

        ' Expects a whole number of 128-byte slots as produced by funEncrypt; an empty array skips
        ' the loop and returns Nothing.
        Dim intLenCipher As Integer = bytEncrypted.Length 'length of the encrypted byte array
        Dim bytSource() As Byte = Nothing
        Dim bytPart As Byte()
        Dim bytDecrypted As Byte()

        Dim intPosPart As Integer
        Dim intPart As Integer

        'loop thru 1024 bit chunks  
        For intPart = 0 To CInt(intLenCipher / intCipherBlkLen - 1) Step 1
            'extract a 1024 chunk and decrypt it       
            ReDim bytPart(intCipherBlkLen - 1)
            For intPosPart = 0 To intCipherBlkLen - 1 Step 1
                bytPart(intPosPart) = bytEncrypted(intPart * intCipherBlkLen + intPosPart)
            Next
            ' Padding mode must match the False used in funEncrypt.
            bytDecrypted = objRSA.Decrypt(bytPart, False)

            If bytSource Is Nothing Then
                ReDim bytSource(bytDecrypted.Length - 1)
            Else
                ' Grows the result by each decrypted block's real length, so the last short block
                ' restores the original total length.
                ReDim Preserve bytSource(bytSource.Length + bytDecrypted.Length - 1)
            End If
            ' Appends the new block at the tail of the enlarged array.
            Array.Copy(bytDecrypted, 0, bytSource, bytSource.Length - bytDecrypted.Length, bytDecrypted.Length)
        Next

        Return bytSource
    End Function


    Public Function funSignData(ByVal bytBuffer() As Byte) As Byte() Implements IAsymmetricEncryptionUtils.funSignData

        Dim bytSignature() As Byte

        Return bytSignature

    End Function


    Public Function funVerifyData(ByVal bytBuffer() As Byte, ByVal bytSignature() As Byte) As Boolean Implements IAsymmetricEncryptionUtils.funVerifyData

        Dim objRSA As New RSACryptoServiceProvider()
        objRSA.FromXmlString(SignKey)
        ' Checks a SHA-1 based signature over the whole buffer against the key loaded from
        ' SignKey.
        Return objRSA.VerifyData(bytBuffer, CryptoConfig.MapNameToOID("SHA1"), bytSignature)

    End Function


    Public Function funGetDataPart(ByVal bytEncryptedWithSignature() As Byte) As Byte() Implements IAsymmetricEncryptionUtils.funGetDataPart
        ' Everything after the 128-byte signature prefix; e.g. a 300-byte buffer yields 172 data
        ' bytes copied from offset 128.
        Dim bytDataPart(bytEncryptedWithSignature.Length - intSignatureSize - 1) As Byte

        'copy data into the data array
        Buffer.BlockCopy(bytEncryptedWithSignature, intSignatureSize, bytDataPart, 0, bytDataPart.Length)

        Return bytDataPart
    End Function


    Public Function funGetSignPart(ByVal bytEncryptedWithSignature() As Byte) As Byte() Implements IAsymmetricEncryptionUtils.funGetSignPart
        ' The signature is always the first 128 bytes of a combined buffer.
        Dim bytSignPart(intSignatureSize - 1) As Byte
        'copy data into the signature array
        Buffer.BlockCopy(bytEncryptedWithSignature, 0, bytSignPart, 0, bytSignPart.Length)

        Return bytSignPart
    End Function

#End Region

End Class ' class clsRSAEncryptionUtils
