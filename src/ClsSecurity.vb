' Holds two families of reversible file and text transforms. The Rijndael group,
' funEncryptTextFile and both funDecryptTextFile overloads, derive key and IV the same way from
' funGetHashCode(HASH_KEY). Any change to that derivation must be made in all three, or files
' already written stop decrypting. The other family reverses the bytes and XORs each with a fixed
' value. Applying it twice restores the input, so each Decrypt method simply calls its Encrypt
' counterpart.
Imports System
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class ClsSecurity

    Const HASH_KEY As String = "YOUR_HASH_KEY"
    ''' <summary>
    ''' SymmetricAlgorithm.Create with this name returns the default Rijndael implementation, which
    ''' has a 256-bit key and a 128-bit block.
    ''' </summary>
    Const ENCRYPT_ALGORITHM As String = "Rijndael"

    ''' <summary>
    ''' Hashes the UTF-16 bytes of strSource with MD5, SHA-1, SHA-384 and SHA-512 and appends each
    ''' digest to bAll. The value returned is c, the last digest computed, which is the 64-byte
    ''' SHA-512 hash.
    ''' </summary>
    Public Shared Function funGetHashCode(ByVal strSource As String) As Byte()
        Dim utfe As New System.Text.UnicodeEncoding
        Dim bytTarget() As Byte = utfe.GetBytes(strSource)
        Dim c As Byte()
        Dim bAll() As Byte
        Dim i As Integer

        c = Nothing
        bAll = Nothing
        i = 0

        Dim objMD5 As System.Security.Cryptography.MD5CryptoServiceProvider = Nothing
        Dim objSHA1 As System.Security.Cryptography.SHA1CryptoServiceProvider = Nothing
        Dim objSHA384 As System.Security.Cryptography.SHA384Managed = Nothing
        Dim objSHA512 As System.Security.Cryptography.SHA512Managed = Nothing
        objMD5 = New System.Security.Cryptography.MD5CryptoServiceProvider
        objSHA1 = New System.Security.Cryptography.SHA1CryptoServiceProvider
        objSHA384 = New System.Security.Cryptography.SHA384Managed
        objSHA512 = New System.Security.Cryptography.SHA512Managed

        c = objMD5.ComputeHash(bytTarget)
        ' ReDim Preserve keeps the earlier digests, and i marks where the next one starts: 16
        ' after MD5, 36 after SHA-1 and 84 after SHA-384, for 148 bytes in all.
        ReDim Preserve bAll(c.Length - 1)
        For k As Integer = 0 To bAll.Length - 1
            bAll(i + k) = c(k)
        Next
        c = objSHA1.ComputeHash(bytTarget)
        i = bAll.Length
        ReDim Preserve bAll(bAll.Length + c.Length - 1)
        For k As Integer = 0 To c.Length - 1
            bAll(i + k) = c(k)
        Next
        c = objSHA384.ComputeHash(bytTarget)
        i = bAll.Length
        ReDim Preserve bAll(bAll.Length + c.Length - 1)
        For k As Integer = 0 To c.Length - 1
            bAll(i + k) = c(k)
        Next
        c = objSHA512.ComputeHash(bytTarget)
        i = bAll.Length
        ReDim Preserve bAll(bAll.Length + c.Length - 1)
        For k As Integer = 0 To c.Length - 1
            bAll(i + k) = c(k)
        Next

        Return c

    End Function

    ''' <summary>
    ''' Calls funReverseFile, whose transform is its own inverse, so this and funDecryptBinFile are
    ''' interchangeable.
    ''' </summary>
    Public Shared Function funEncryptBinFile(ByVal SourceFile As String, ByVal TargetFile As String) As Boolean

        Return funReverseFile(SourceFile, TargetFile)

    End Function

    Public Shared Function funDecryptBinFile(ByVal SourceFile As String, ByVal TargetFile As String) As Boolean

        Return funReverseFile(SourceFile, TargetFile)

    End Function

    Public Shared Function funEncryptTextFile(ByVal SourceFile As String, ByVal TargetFile As String) As Boolean

        Dim bolResult As Boolean = False

        Try
            Dim bHash As Byte()
            Dim bData As Byte()
            Dim key As Byte()

            Dim rgminit As Security.Cryptography.SymmetricAlgorithm
            rgminit = SymmetricAlgorithm.Create(ENCRYPT_ALGORITHM)

            bHash = funGetHashCode(HASH_KEY)

            ' The key is the first Key.Length bytes of the hash, which is 32 for the default key
            ' size, so the 64-byte digest is long enough.
            key = New Byte(rgminit.Key.Length - 1) {}
            For i As Integer = 0 To rgminit.Key.Length - 1
                key(i) = bHash(i)
            Next
            rgminit.Key = key

            ' The IV is the first IV.Length hash bytes in reverse order. With a 16-byte IV, IV(0)
            ' = bHash(15) and IV(15) = bHash(0).
            key = New Byte(rgminit.IV.Length - 1) {}
            For i As Integer = 0 To rgminit.IV.Length - 1
                key(i) = bHash(rgminit.IV.Length - i - 1)
            Next
            rgminit.IV = key


            Dim fSource As System.IO.FileStream
            fSource = New FileStream(SourceFile, FileMode.Open, FileAccess.Read)

            ' The whole source is read into memory with a single Read call before any output is
            ' created.
            ReDim bData(fSource.Length - 1)
            fSource.Read(bData, 0, fSource.Length)
            fSource.Flush()
            fSource.Close()
            fSource.Dispose()
            fSource = Nothing

            Dim fTarget As System.IO.FileStream
            fTarget = New FileStream(TargetFile, FileMode.Create, FileAccess.Write)
            fTarget.SetLength(0)

            Dim encStream As System.Security.Cryptography.CryptoStream
            encStream = New CryptoStream(fTarget, rgminit.CreateEncryptor(), CryptoStreamMode.Write)
            encStream.Write(bData, 0, bData.Length)
            ' FlushFinalBlock pads and writes the last block, so the output is rounded up to a
            ' 16-byte multiple. A 20-byte file becomes 32 bytes, and a 32-byte file becomes 48.
            ' Without this call the tail would be lost.
            encStream.FlushFinalBlock()
            encStream.Flush()
            encStream.Close()
            encStream.Dispose()

            encStream = Nothing
            rgminit = Nothing

            fTarget.Close()
            fTarget.Dispose()
            fTarget = Nothing
            GC.Collect()
            bolResult = True

        Catch ex As Exception
            ' Any failure reaches the caller as a plain Exception carrying only the message, so
            ' the method returns only after success, with True.
            Throw New Exception(ex.Message)
        End Try

        Return bolResult

    End Function

    Public Shared Function funEncryptText(ByVal str As String) As String
        Try
            ' ASCIIEncoding turns characters outside ASCII into '?', so only ASCII text survives
            ' the round trip.
            Dim a() As Byte = New System.Text.ASCIIEncoding().GetBytes(str)
            Array.Reverse(a)
            For i As Integer = 0 To a.Length - 1
                ' Reversal and a per-byte XOR commute, so running this twice returns the input.
                ' For example, "ab" is 97, 98, reversed to 98, 97, and XOR 100 gives 6, 5.
                a(i) = a(i) Xor 100
            Next

            Return New System.Text.ASCIIEncoding().GetString(a)
        Catch ex As Exception
            ' Any failure, such as a Nothing argument, gives an empty string instead of an
            ' exception.
            Return ""
        End Try
    End Function

    Public Shared Function funDecryptText(ByVal str As String) As String
        Return funEncryptText(str)
    End Function

    ''' <summary>
    ''' Decrypts EncryptedFile into a file of the same name inside TargetPath, replacing any
    ''' existing one. The returned decrStr keeps its initial value.
    ''' </summary>
    Public Shared Function funDecryptTextFile(ByVal EncryptedFile As String, ByVal TargetPath As String) As String
        Dim key As Byte()
        Dim cryptoProvider As Security.Cryptography.SymmetricAlgorithm = SymmetricAlgorithm.Create(ENCRYPT_ALGORITHM)

        Dim bHash As Byte() = funGetHashCode(HASH_KEY)
        Dim decrStr As String = String.Empty

        ' Key and IV are built exactly as in funEncryptTextFile and must stay identical to it.
        key = New Byte(cryptoProvider.Key.Length - 1) {}
        Dim k0 As Int16
        For k0 = 0 To cryptoProvider.Key.Length - 1
            key(k0) = bHash(k0)
        Next
        cryptoProvider.Key = key

        key = New Byte(cryptoProvider.IV.Length - 1) {}
        Dim k1 As Int16
        For k1 = 0 To cryptoProvider.IV.Length - 1
            key(k1) = bHash(cryptoProvider.IV.Length - k1 - 1)
        Next
        cryptoProvider.IV = key

        Try
            Dim FileStream As New FileStream(EncryptedFile, FileMode.Open, FileAccess.Read)
            Dim TargetFile As New FileStream(TargetPath & "\" & System.IO.Path.GetFileName(EncryptedFile), FileMode.Create, FileAccess.Write)
            ' Decryption happens as StreamReader pulls from the CryptoStream, so a wrong key or
            ' bad padding shows up inside ReadToEnd as a CryptographicException.
            Dim decrStream As New CryptoStream(FileStream, cryptoProvider.CreateDecryptor(), CryptoStreamMode.Read)

            Dim writeStream As StreamWriter = New StreamWriter(TargetFile)

            Dim reader As StreamReader = New StreamReader(decrStream)

            Try
                ' The whole plaintext is held in memory as one string. StreamWriter writes it as
                ' UTF-8, whatever encoding the reader decoded it from.
                writeStream.Write(reader.ReadToEnd())
            Catch e As CryptographicException
                Throw New System.Security.Cryptography.CryptographicException()
            Finally
                'Release CPU and Memory resources being used
                decrStream.Close()
                writeStream.Close()
                reader.Close()
            End Try
        Catch ex As Exception
            ' Every failure, including the rethrown CryptographicException, reaches the caller as
            ' a plain Exception with only the message.
            Throw New Exception(ex.Message)
        End Try

        Return decrStr

    End Function

    ''' <summary>
    ''' Uses the same key derivation but returns the decrypted text as a string instead of writing a
    ''' file.
    ''' </summary>
    Public Shared Function funDecryptTextFile(ByVal FilePath As String) As String
        Dim key As Byte()
        Dim cryptoProvider As Security.Cryptography.SymmetricAlgorithm = SymmetricAlgorithm.Create(ENCRYPT_ALGORITHM)

        Dim bHash As Byte() = funGetHashCode(HASH_KEY)
        Dim decrStr As String = String.Empty

        key = New Byte(cryptoProvider.Key.Length - 1) {}
        Dim k0 As Int16
        For k0 = 0 To cryptoProvider.Key.Length - 1
            key(k0) = bHash(k0)
        Next
        cryptoProvider.Key = key

        key = New Byte(cryptoProvider.IV.Length - 1) {}
        Dim k1 As Int16
        For k1 = 0 To cryptoProvider.IV.Length - 1
            key(k1) = bHash(cryptoProvider.IV.Length - k1 - 1)
        Next
        cryptoProvider.IV = key

        Try
            Dim FileStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            Dim decrStream As New CryptoStream(FileStream, cryptoProvider.CreateDecryptor(), CryptoStreamMode.Read)
            Dim reader As StreamReader = New StreamReader(decrStream)
            Try
                decrStr = reader.ReadToEnd()
            Catch e As CryptographicException
                Throw New System.Security.Cryptography.CryptographicException()
            Finally
                'Release CPU and Memory resources being used
                decrStream.Close()
                reader.Close()
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return decrStr

    End Function

#Region " Private Shared Functions "

    ''' <summary>
    ''' Reads the whole source, reverses the byte order, XORs every byte with &amp;H64 and writes
    ''' the result to strTargetFile, replacing it. Any error gives False instead of an exception.
    ''' </summary>
    Private Shared Function funReverseFile(ByVal strSourceFile As String, ByVal strTargetFile As String) As Boolean

        Try
            Dim fsSourceFile As System.IO.FileStream
            Dim fsTargetFile As System.IO.FileStream
            Dim bData As Byte()
            Dim i As Integer

            fsSourceFile = New FileStream(strSourceFile, FileMode.Open, FileAccess.Read)
            fsTargetFile = New FileStream(strTargetFile, FileMode.Create)
            ReDim bData(fsSourceFile.Length - 1)
            fsSourceFile.Read(bData, 0, fsSourceFile.Length)

            Array.Reverse(bData)

            For i = 0 To bData.Length - 1
                bData(i) = bData(i) Xor &H64
            Next

            fsSourceFile.Position = 0
            ' Writes as many bytes as the source holds, so both files have the same length. A
            ' three-byte file A B C becomes C B A, with each byte XORed.
            fsTargetFile.Write(bData, 0, fsSourceFile.Length)

            fsSourceFile.Close()
            fsTargetFile.Close()

            funReverseFile = True

        Catch ex As Exception
            funReverseFile = False
        End Try

    End Function

#End Region

End Class
