Imports System.IO, System.Net.Sockets, System.Net, System.Text

Public Class ClsServiceMgr
    ''' <summary>
    ''' Session starts as the machine name. The AcceptMe handshake in subOpenSocketEx replaces it
    ''' with the text the server returns. Every request is then sent as "Session&gt;Request".
    ''' </summary>
    Private Session As String = My.Computer.Name

    Private TcpClient As TcpClient
    Private NetworkStream As NetworkStream
    Private BinaryReader As BinaryReader
    Private BinaryWriter As BinaryWriter
    ''' <summary>
    ''' Field separator for the decrypted server-info text, whose fields are read as instance, user
    ''' name and password, in that order.
    ''' </summary>
    Private Shared _DELIMITER As Char = vbTab
    Private Shared DEBUG_MODE As Boolean = False

#Region "Public Functions"
    ''' <summary>
    ''' Opens a connection, asks for ServerInfo, receives the encrypted file into a temp path,
    ''' decrypts it and splits it into the connection details. The Finally block closes the socket
    ''' and deletes the temp file whether or not this succeeds. If decryption gives an empty string,
    ''' an empty StcServerInfo is returned.
    ''' </summary>
    Public Function funGetServerInfo(ByVal ServerName As String, ByVal PortNumber As Integer) As StcServerInfo
        Dim StcServerInfo As New StcServerInfo
        Dim TempFile As String = ".\temp\x_temp0000.txt"
        Try

            subOpenSocketEx(ServerName, PortNumber)
            funSendRequest(EnmRequest.ServerInfo)

            funReceiveFile(TempFile)
            Dim Data = ClsSecurity.funDecryptTextFile(TempFile)

            If Data <> "" Then
                ' At least three fields are needed. For example, "SRV\SQLEXPRESS<tab>sa<tab>pw"
                ' gives user "sa" and password "pw".
                Dim Lst() = Data.Split(ClsServiceMgr._DELIMITER)
                StcServerInfo.SqlInstance = ServerName
                StcServerInfo.SqlUserName = Lst(1)
                StcServerInfo.SqlPassword = Lst(2)
                Dim strTemp As String = Lst(0)
                If strTemp.Contains("\") Then
                    StcServerInfo.SqlInstance = ServerName & "\" & strTemp.Split("\"c)(1)
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Close errors are swallowed, so they neither replace an earlier exception nor stop
            ' the temp file from being deleted.
            Try
                subCloseSocket()
            Catch ex As Exception
            End Try
            If File.Exists(TempFile) Then File.Delete(TempFile)
        End Try
        Return StcServerInfo
    End Function
    ''' <summary>
    ''' Sends Terminate over the current connection and then closes it. It returns False only if
    ''' sending fails, because errors while closing are ignored. The reader and writer must already
    ''' exist from subOpenSocketEx.
    ''' </summary>
    Public Function funDisconnect() As Boolean
        Try
            funSendRequest(EnmRequest.Terminate)
            Return True
        Catch ex As Exception
            Return False
        Finally
            Try
                subCloseSocket()
            Catch ex As Exception

            End Try
        End Try
    End Function

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' The protocol mirrors funReceiveFile: wait for TransferStarted, send a "Session&gt;length"
    ''' header, stream the raw bytes, then wait for TransferFinished. It returns False only when an
    ''' expected response does not arrive. I/O errors are rethrown with a prefixed message.
    ''' </summary>
    Private Function funSendFile(ByVal file As String) As Boolean

        If Not funReceiveResponse(EnmResponse.TransferStarted) Then
            Return False
        End If

        Try

            Dim finfo As New FileInfo(file)
            BinaryWriter.Write(Session & ">" & finfo.Length.ToString)
            finfo = Nothing
        Catch ex As Exception
            ' If the file size cannot be read, "0" is written so the server still gets a header
            ' before the exception is thrown.
            BinaryWriter.Write("0")
            Dim errMsg As String = "Error on sending file. // " & ex.Message
            Throw New Exception(errMsg)
        End Try

        Try
            ' VB array bounds are inclusive, so this buffer holds 1024*1024+1 bytes.
            Dim buffer(1024 * 1024) As Byte
            Dim BytesRead As Long = 0

            Dim fstream As New FileStream(file, FileMode.Open)
            BytesRead = fstream.Read(buffer, 0, buffer.Length)

            While BytesRead > 0
                BinaryWriter.Write(buffer, 0, CInt(BytesRead))
                BytesRead = fstream.Read(buffer, 0, buffer.Length)
            End While
            Try
                fstream.Close()
            Catch ex As Exception
                Throw New Exception("Error on closing file stream. // " & ex.Message)
            End Try


        Catch ex As Exception
            Throw New Exception("Error on sending file. // " & ex.Message)
        End Try

        If Not funReceiveResponse(EnmResponse.TransferFinished) Then
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' After TransferStarted, reads a "host&gt;size" header whose part after "&gt;" is either a
    ''' byte count or the FileNotFound name. It then reads chunks until that many bytes have been
    ''' counted, writing each chunk to the file, which is created or truncated. The target directory
    ''' is created first.
    ''' </summary>
    Private Function funReceiveFile(ByVal file As String) As Boolean
        If Not Directory.Exists(Path.GetDirectoryName(file)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(file))
        End If

        If Not funReceiveResponse(EnmResponse.TransferStarted) Then
            Return False
        End If


        Dim ResponsTxt As String = BinaryReader.ReadString()
        If Not ResponsTxt.Contains(">") Then
            Return False
        End If
        ResponsTxt = ResponsTxt.Split(">"c)(1)

        If ResponsTxt.ToLower = EnmResponse.FileNotFound.ToString.ToLower Then
            Return False
        End If

        ' CLng throws if the text is neither FileNotFound nor numeric.
        Dim size As Long = CLng(ResponsTxt)
        Dim buffer(1024 * 1024) As Byte
        Dim numRead As Long = buffer.Length
        Dim fstream As New FileStream(file, FileMode.Create)

        While size > 0
            numRead = BinaryReader.Read(buffer, 0, buffer.Length)
            If numRead = 0 Then fstream.Close() : Throw New EndOfStreamException()
            size -= numRead
            fstream.Write(buffer, 0, CInt(numRead))
        End While

        fstream.Flush()
        fstream.Close()
        Return True
    End Function
    ''' <summary>
    ''' Reads one message. If it ends in "&gt;OK" (case-insensitive), that message is discarded and
    ''' the next one is read. Success means the text after the first "&gt;" equals the enum name,
    ''' ignoring case. For example, "PC1&gt;OK" followed by "PC1&gt;TransferStarted" matches
    ''' EnmResponse.TransferStarted.
    ''' </summary>
    Private Function funReceiveResponse(ByVal Response As EnmResponse) As Boolean
        Dim success As Boolean = False

        Dim ResponsTxt As String = BinaryReader.ReadString()

        If ResponsTxt.ToUpper.EndsWith(">OK") Then
            ResponsTxt = BinaryReader.ReadString()
        End If

        If ResponsTxt.Contains(">") Then
            If ResponsTxt.Split(">"c)(1).ToLower = Response.ToString.ToLower Then
                success = True
            End If
        End If

        Return success
    End Function
    ''' <summary>
    ''' Builds the connection in a fixed order: client, connect with a 3-second send timeout,
    ''' stream, then reader and writer over the same stream. Next comes the AcceptMe handshake,
    ''' whose reply text becomes Session, then SetClientID followed by an "IP=[..] Name=[..]" line.
    ''' All fields must be set before any request or read, and each step rethrows with its own
    ''' message.
    ''' </summary>
    Private Sub subOpenSocketEx(ByVal ServerName As String, ByVal PortNumber As Integer)
        Try
            TcpClient = New TcpClient
        Catch ex As Exception
            Throw New Exception("خطا در ایجاد سوکت طرف کلاینت " & ex.Message)
        End Try

        Try
            TcpClient.SendTimeout = 3000
            TcpClient.Connect(ServerName, PortNumber)
        Catch ex As Exception
            Throw New Exception("خطا در اتصال به سوکت - " & ServerName)
        End Try

        Try
            NetworkStream = TcpClient.GetStream()
        Catch ex As Exception
            Throw New Exception("خطا در خواندن جریان اطلاعات - " & ex.Message)
        End Try

        Try
            BinaryReader = New BinaryReader(NetworkStream)
        Catch ex As Exception
            Throw New Exception("خطا در ایجاد Reader - " & ex.Message)
        End Try

        Try
            BinaryWriter = New BinaryWriter(NetworkStream)
        Catch ex As Exception
            Throw New Exception("خطا در ایجاد Writer - " & ex.Message)
        End Try

        Try
            funSendRequest(EnmRequest.AcceptMe)
            ' A reply without ">" yields empty text, and the connection is refused with an
            ' exception.
            Dim txt As String = funGetMessageText(BinaryReader.ReadString)
            If txt <> String.Empty Then
                Session = txt
            Else
                Throw New Exception("Request has not accepted by Server")
            End If

            ' Takes the first address from funGetIPList. That list always has at least the
            ' loopback entry, so this default only applies if the loop does not run.
            Dim myIP As String = "127.0.0.1"
            Dim ipLst As List(Of IPAddress) = funGetIPList()
            For Each addr As IPAddress In ipLst
                myIP = addr.ToString
                Exit For
            Next
            funSendRequest(EnmRequest.SetClientID)
            BinaryWriter.Write("IP=[" & myIP & "] Name=[" & My.Computer.Name & "]")
        Catch ex As Exception
            Throw New Exception("خطا در خواندن جریان اطلاعات : " & ex.Message)
        End Try
    End Sub
    Private Function funGetIPList() As List(Of IPAddress)
        Dim loopbackIP As IPAddress = IPAddress.Loopback
        Dim AddressList() As IPAddress = Dns.GetHostAddresses(My.Computer.Name)
        Dim NewList As New List(Of IPAddress)
        Dim IsLoopbackIP As Boolean = False
        For Each Address As IPAddress In AddressList
            NewList.Add(Address)
            If Address.ToString = loopbackIP.ToString Then
                IsLoopbackIP = True
            End If
        Next

        If Not IsLoopbackIP Then
            NewList.Add(loopbackIP)
        End If

        Return NewList
    End Function
    ''' <summary>
    ''' Closes reader, writer, stream and client in that order. TcpClient is not null-checked, so
    ''' subOpenSocketEx must have created it.
    ''' </summary>
    Private Sub subCloseSocket()
        Try
            If BinaryReader IsNot Nothing Then BinaryReader.Close()
            If BinaryWriter IsNot Nothing Then BinaryWriter.Close()
            If NetworkStream IsNot Nothing Then NetworkStream.Close()
            TcpClient.Close()
        Catch ex As Exception
            Throw New Exception("خطا در بستن سوکت :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text between the first and second "&gt;", so "PC1&gt;abc&gt;x" gives "abc". It
    ''' returns empty when no "&gt;" is present.
    ''' </summary>
    Private Function funGetMessageText(ByVal msg As String) As String
        If msg.Contains(">") Then
            Return msg.Split(">"c)(1)
        Else
            Return String.Empty
        End If
    End Function
    Private Function funGetMessageHost(ByVal msg As String) As String
        If msg.Contains(">") Then
            Return msg.Split(">"c)(0)
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Always returns True; write failures surface as exceptions instead.
    ''' </summary>
    Private Function funSendRequest(ByVal Request As EnmRequest) As Boolean
        BinaryWriter.Write(Session & ">" & Request.ToString)
        Return True
    End Function
    Private Function funGetMyIP() As String
        Dim myIP As String = "127.0.0.1"
        Dim ipLst As List(Of IPAddress) = funGetIPList()
        For Each ip As IPAddress In ipLst
            myIP = ip.ToString
            Exit For
        Next
        Return myIP

    End Function
#End Region
End Class
