' Thin entry points to the RSA helper, plus a loader for the newest update-features package stored
' in the database. Each call builds a new ClsRSAEncryptionUtils through one of two factories and
' hands the work to it. No method here chains splitting, signature checking and decryption, so the
' caller decides the order.
Imports System.Data.SqlClient

Partial Public Class ClsSecurity

#Region " Constants "

    ''' <summary>
    ''' Matches the FileName literal in funGetLicenseFile's query, which does not use this constant,
    ''' so a rename must change both.
    ''' </summary>
    Private Const _FEATURES_FILE_NAME As String = "ts_update_features.pkg"
    Private Const _FEATURES_FILE_FULL As String = "ts_update_features_YYYYMMDD_00.pkg"

#End Region


    ''' <summary>
    ''' Both factories return the same class under different interfaces, so changing the
    ''' implementation means changing both.
    ''' </summary>
    Private Shared Function funCreateEncryptObject() As IEncryptionUtils

        Return New ClsRSAEncryptionUtils

    End Function

    Private Shared Function funCreateAsymmetricEncryptObject() As IAsymmetricEncryptionUtils

        Return New ClsRSAEncryptionUtils

    End Function

    Public Shared Function funDecryptBytes(ByVal bytEncrypted As Byte()) As Byte()

        Dim objEncrypt As IEncryptionUtils = funCreateEncryptObject()
        Return objEncrypt.funDecrypt(bytEncrypted)

    End Function

    Public Shared Function funVerifySignature(ByVal bytData As Byte(), ByVal bytSignature As Byte()) As Boolean

        Dim objEncrypt As IAsymmetricEncryptionUtils = funCreateAsymmetricEncryptObject()
        Return objEncrypt.funVerifyData(bytData, bytSignature)

    End Function

    Public Shared Function funGetSignaturePart(ByVal bytEncryptedWithSignature As Byte()) As Byte()

        Dim objEncrypt As IAsymmetricEncryptionUtils = funCreateAsymmetricEncryptObject()
        Return objEncrypt.funGetSignPart(bytEncryptedWithSignature)

    End Function

    Public Shared Function funGetEncryptedPart(ByVal bytEncryptedWithSignature As Byte()) As Byte()

        Dim objEncrypt As IAsymmetricEncryptionUtils = funCreateAsymmetricEncryptObject()
        Return objEncrypt.funGetDataPart(bytEncryptedWithSignature)

    End Function

    Public Shared Function funGetLicenseFile() As Byte()


        ' The connection string comes from ClsDB for ClsConnection.TS_0_0. CommandTimeout is in
        ' seconds.
        Dim cndDB As New System.Data.SqlClient.SqlConnection(ClsDB.funGetConnectionString(ClsConnection.TS_0_0))
        Dim cmdDB As New System.Data.SqlClient.SqlCommand("", cndDB)
        cmdDB.CommandTimeout = 6000

        ' Takes the row with the highest FileVersion, so several stored versions can exist and
        ' only the newest is returned.
        cmdDB.CommandText = "SELECT TOP 1 FileContent FROM pub.tblFiles WHERE (FileName = 'ts_update_features.pkg') ORDER BY FileVersion DESC"

        If cmdDB.Connection.State = ConnectionState.Closed Then
            cmdDB.Connection.Open()
        End If

        ' ExecuteScalar returns the first column of the first row as Object, which is converted to
        ' Byte(). With no matching row the result is Nothing.
        Return cmdDB.ExecuteScalar

    End Function


End Class
