' Stand-in for SQL Server: one client connection, its TDS messages and their answers from SQLite.
Public Class ClsSession
    Private Shared ReadOnly bytCollation As Byte() = {9, 4, &HD0, 0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private objStream As NetworkStream
    Private intPacketSize As Integer = 4096
    Private strDatabase As String = "master"
    Private objDb As SqliteConnection

    Public Shared Sub subServe(ByVal objClient As TcpClient)
        Dim ses As New ClsSession With {.objStream = objClient.GetStream()}
        Try
            ses.subLoop()
        Catch ex As Exception
        Finally
            If ses.objDb IsNot Nothing Then ses.objDb.Dispose()
            objClient.Close()
        End Try
    End Sub

    Private Sub subLoop()
        Do
            Dim bytType As Byte
            Dim bytMsg = funReadMessage(bytType)
            If bytMsg Is Nothing Then Return
            Dim w As New BinaryWriter(New MemoryStream)
            Dim intNewSize = 0
            Try
                Select Case bytType
                    Case &H12 ' PRELOGIN: VERSION 11.0, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT ok, MARS off
                        ' The stub answers ENCRYPT_NOT_SUP, so it never encrypts the login, unlike
                        ' SQL Server. A client that requires encryption cannot connect here.
                        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10 : intNewSize = funLogin(bytMsg, w)
                    Case 1 ' SQL batch after ALL_HEADERS
                        Dim intSkip = BitConverter.ToInt32(bytMsg, 0)
                        subExecute(Encoding.Unicode.GetString(bytMsg, intSkip, bytMsg.Length - intSkip), New Dictionary(Of String, Object), w)
                    Case 3 : subRpc(bytMsg, w)
                    Case 6 : subDone(w, &H20, 0, 0) ' attention acknowledged
                    ' Other TDS message types, such as bulk load or transaction manager requests,
                    ' are answered with an error here, while SQL Server handles them.
                    Case Else : Throw New NotSupportedException("TDS packet type " & bytType & " is not supported.")
                End Select
            Catch ex As Exception
                w = New BinaryWriter(New MemoryStream)
                subError(w, Regex.Replace(ex.Message, "^SQLite error\s*", ""))
            End Try
            subSend(w)
            If intNewSize > 0 Then intPacketSize = intNewSize
        Loop
    End Sub

    Private Function funReadMessage(ByRef bytType As Byte) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim bytHead = funRead(8)
            If bytHead Is Nothing Then Return Nothing
            bytType = bytHead(0)
            Dim bytBody = funRead(bytHead(2) * 256 + bytHead(3) - 8)
            If bytBody Is Nothing Then Return Nothing
            ms.Write(bytBody, 0, bytBody.Length)
            If (bytHead(1) And 1) <> 0 Then Return ms.ToArray() ' end of message; the reset-connection bits need nothing
        Loop
    End Function

    Private Function funRead(ByVal intCount As Integer) As Byte()
        Dim bytBuf(intCount - 1) As Byte, intPos = 0
        While intPos < intCount
            Dim n = objStream.Read(bytBuf, intPos, intCount - intPos)
            If n <= 0 Then Return Nothing
            intPos += n
        End While
        Return bytBuf
    End Function

    Private Sub subSend(ByVal w As BinaryWriter)
        Dim bytData = CType(w.BaseStream, MemoryStream).ToArray(), intPos = 0, bytId As Byte = 1
        Do
            Dim n = Math.Min(intPacketSize - 8, bytData.Length - intPos), bolLast = intPos + n >= bytData.Length
            Dim bytPacket(n + 7) As Byte
            bytPacket(0) = 4 : bytPacket(1) = If(bolLast, 1, 0) : bytPacket(2) = (n + 8) >> 8 : bytPacket(3) = (n + 8) And 255 : bytPacket(6) = bytId
            Buffer.BlockCopy(bytData, intPos, bytPacket, 8, n)
            objStream.Write(bytPacket, 0, bytPacket.Length)
            intPos += n : bytId = CByte((bytId + 1) And 255)
            If bolLast Then Return
        Loop
    End Sub

    ''' LOGIN7: takes the database and packet size; answers ENVCHANGEs, LOGINACK (TDS 7.4) and DONE.
    Private Function funLogin(ByVal b As Byte(), ByVal w As BinaryWriter) As Integer
        Dim intSize = BitConverter.ToInt32(b, 8)
        If intSize < 512 OrElse intSize > 32767 Then intSize = 4096
        Dim strDb = Encoding.Unicode.GetString(b, BitConverter.ToUInt16(b, 68), BitConverter.ToUInt16(b, 70) * 2)
        ' The requested database is taken without a check; its SQLite file is simply made on first
        ' use. SQL Server instead refuses a login to a database that does not exist.
        If strDb <> "" Then strDatabase = strDb
        subEnv(w, 1, strDatabase, "master")
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(bytCollation) : w.Write(CByte(0))
        Dim strProg = "Microsoft SQL Server"
        w.Write(CByte(&HAD)) : w.Write(CShort(10 + strProg.Length * 2)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
        subBVar(w, strProg) : w.Write(New Byte() {11, 0, 0, 0})
        subEnv(w, 4, intSize.ToString(), "4096")
        subDone(w, 0, 0, 0)
        Return intSize
    End Function

    ''' RPC: sp_executesql (id 10 or by name) with nvarchar, varchar, int, bigint, float, bit and varbinary parameters.
    Private Sub subRpc(ByVal b As Byte(), ByVal w As BinaryWriter)
        Dim p = BitConverter.ToInt32(b, 0), intLen As Integer = BitConverter.ToUInt16(b, p), strProc = "sp_executesql"
        If intLen = &HFFFF Then
            If BitConverter.ToUInt16(b, p + 2) <> 10 Then strProc = "procedure id " & BitConverter.ToUInt16(b, p + 2)
            p += 4
        Else
            strProc = Encoding.Unicode.GetString(b, p + 2, intLen * 2) : p += 2 + intLen * 2
        End If
        ' Only sp_executesql can be called. Any other procedure name or id gets the "could not
        ' find" error, including procedures that SQL Server itself provides.
        If Not strProc.ToLower().EndsWith("sp_executesql") Then Throw New NotSupportedException("Could not find stored procedure '" & strProc & "'.")
        p += 2
        Dim lstValues As New List(Of Object), lstNames As New List(Of String)
        While p < b.Length AndAlso b(p) <> &H80 AndAlso b(p) <> &HFF
            lstNames.Add(Encoding.Unicode.GetString(b, p + 1, b(p) * 2)) : p += b(p) * 2 + 2
            Dim bytType = b(p), obj As Object = DBNull.Value
            p += 1
            Select Case bytType
                Case &H26, &H6D, &H68 ' INTN, FLTN, BITN
                    Dim l = b(p + 1)
                    p += 2
                    If l = 1 Then obj = CInt(b(p))
                    If l = 2 Then obj = BitConverter.ToInt16(b, p)
                    If l = 4 Then obj = If(bytType = &H6D, CObj(BitConverter.ToSingle(b, p)), BitConverter.ToInt32(b, p))
                    If l = 8 Then obj = If(bytType = &H6D, CObj(BitConverter.ToDouble(b, p)), BitConverter.ToInt64(b, p))
                    p += l
                Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD, &H63, &H23, &H22 ' N/VAR/CHAR, VAR/BINARY, NTEXT, TEXT, IMAGE
                    Dim bolLong = bytType < &H80, intMax As Integer = BitConverter.ToUInt16(b, p), bytData As Byte() = Nothing
                    p += If(bolLong, 4, 2) + If(bytType = &HA5 OrElse bytType = &HAD OrElse bytType = &H22, 0, 5)
                    If intMax = &HFFFF AndAlso Not bolLong Then ' PLP: total length, chunks, zero terminator
                        Dim lngTotal = BitConverter.ToInt64(b, p)
                        p += 8
                        If lngTotal <> -1 Then
                            Dim ms As New MemoryStream, intChunk = BitConverter.ToInt32(b, p)
                            While intChunk > 0
                                ms.Write(b, p + 4, intChunk) : p += 4 + intChunk : intChunk = BitConverter.ToInt32(b, p)
                            End While
                            p += 4 : bytData = ms.ToArray()
                        End If
                    Else
                        intLen = If(bolLong, BitConverter.ToInt32(b, p), BitConverter.ToUInt16(b, p))
                        p += If(bolLong, 4, 2)
                        If intLen >= 0 AndAlso (bolLong OrElse intLen <> &HFFFF) Then bytData = New Byte(intLen - 1) {} : Buffer.BlockCopy(b, p, bytData, 0, intLen) : p += intLen
                    End If
                    If bytData IsNot Nothing Then
                        If bytType = &HE7 OrElse bytType = &HEF OrElse bytType = &H63 Then
                            obj = Encoding.Unicode.GetString(bytData)
                        ElseIf bytType = &HA7 OrElse bytType = &HAF OrElse bytType = &H23 Then
                            obj = Encoding.GetEncoding(1252).GetString(bytData)
                        Else
                            obj = bytData
                        End If
                    End If
                Case Else : Throw New NotSupportedException("Parameter type 0x" & Hex(bytType) & " is not supported.")
            End Select
            lstValues.Add(obj)
        End While
        Dim dicParams As New Dictionary(Of String, Object)
        For i = 2 To lstValues.Count - 1
            dicParams(lstNames(i)) = lstValues(i)
        Next
        subExecute(CStr(lstValues(0)), dicParams, w)
    End Sub

    Private Sub subExecute(ByVal strSql As String, ByVal dicParams As Dictionary(Of String, Object), ByVal w As BinaryWriter)
        ' Batches run in SQLite after funRewrite, so only T-SQL that rewrites into valid SQLite
        ' succeeds. SQL Server would run the T-SQL as written.
        strSql = ClsProgram.funRewrite(strSql)
        If Regex.IsMatch(strSql, "^[\s;]*$") Then subDone(w, 0, 0, 0) : Return
        If objDb Is Nothing Then
            objDb = New SqliteConnection("Data Source=" & Path.Combine(ClsProgram.strDataFolder, strDatabase & ".db"))
            objDb.Open()
        End If
        Using cmd = objDb.CreateCommand()
            cmd.CommandText = strSql
            For Each kv In dicParams
                cmd.Parameters.AddWithValue(kv.Key, kv.Value)
            Next
            Using rdr = cmd.ExecuteReader()
                Dim bolRows = False
                Do
                    If rdr.FieldCount > 0 Then bolRows = True : subResultSet(rdr, w)
                Loop While rdr.NextResult()
                Dim n = rdr.RecordsAffected
                subDone(w, If(n > 0 OrElse (n = 0 AndAlso Not bolRows), &H10, 0), 0, Math.Max(n, 0))
            End Using
        End Using
    End Sub

    ''' COLMETADATA and ROWs: integers as INTN, reals as FLTN, blobs as varbinary(max), the rest as nvarchar(max).
    Private Shared Sub subResultSet(ByVal rdr As SqliteDataReader, ByVal w As BinaryWriter)
        Dim intCols = rdr.FieldCount, strKinds(intCols - 1) As String, lstRows As New List(Of Object())
        For i = 0 To intCols - 1
            Dim strDecl = ""
            Try
                strDecl = rdr.GetDataTypeName(i).ToUpper()
            Catch
            End Try
            ' Column types come from SQLite's declared type and the first non-null value, not from
            ' the T-SQL definition. For example, a datetime column comes back as nvarchar(max),
            ' and a decimal as float or int, rather than their SQL Server types.
            strKinds(i) = If(strDecl.Contains("BIGINT"), "i8", If(strDecl.Contains("INT"), "i", If(Regex.IsMatch(strDecl, "BIN|BLOB|IMAGE"), "b", If(Regex.IsMatch(strDecl, "REAL|FLOA|DOUB"), "f", "s"))))
        Next
        While rdr.Read()
            Dim objRow(intCols - 1) As Object
            For i = 0 To intCols - 1
                objRow(i) = rdr.GetValue(i)
            Next
            lstRows.Add(objRow)
        End While
        For i = 0 To intCols - 1 ' the first value decides; integers that fit stay int
            For Each objRow In lstRows
                Dim v = objRow(i)
                If v Is Nothing OrElse IsDBNull(v) Then Continue For
                If TypeOf v Is Byte() Then strKinds(i) = "b" Else If TypeOf v Is String Then strKinds(i) = "s" Else If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then strKinds(i) = "f" Else If strKinds(i) <> "i8" Then strKinds(i) = "i"
                Exit For
            Next
            Dim c = i
            If strKinds(i) = "i" Then strKinds(i) = If(lstRows.TrueForAll(Function(r) IsDBNull(r(c)) OrElse Math.Abs(Convert.ToInt64(r(c))) <= Integer.MaxValue), "i4", "i8")
        Next
        w.Write(CByte(&H81)) : w.Write(CShort(intCols))
        For i = 0 To intCols - 1
            w.Write(0) : w.Write(CShort(1))
            Select Case strKinds(i)
                Case "i4" : w.Write(New Byte() {&H26, 4})
                Case "i8" : w.Write(New Byte() {&H26, 8})
                Case "f" : w.Write(New Byte() {&H6D, 8})
                Case "b" : w.Write(New Byte() {&HA5, &HFF, &HFF})
                Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(bytCollation)
            End Select
            subBVar(w, rdr.GetName(i))
        Next
        For Each objRow In lstRows
            w.Write(CByte(&HD1))
            For i = 0 To intCols - 1
                Dim v = objRow(i), bolNull = v Is Nothing OrElse IsDBNull(v)
                If strKinds(i) = "b" OrElse strKinds(i) = "s" Then ' PLP: total length, one chunk, terminator
                    If bolNull Then w.Write(-1L) : Continue For
                    Dim bytData As Byte() = If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                    If strKinds(i) = "s" Then bytData = Encoding.Unicode.GetBytes(If(TypeOf v Is Byte(), Encoding.UTF8.GetString(v), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                    w.Write(CLng(bytData.Length))
                    If bytData.Length > 0 Then w.Write(bytData.Length) : w.Write(bytData)
                    w.Write(0)
                ElseIf bolNull Then
                    w.Write(CByte(0))
                ElseIf strKinds(i) = "i4" Then
                    w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
                ElseIf strKinds(i) = "i8" Then
                    w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
                Else
                    w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
                End If
            Next
        Next
        subDone(w, &H11, &HC1, lstRows.Count)
    End Sub

    Private Shared Sub subEnv(ByVal w As BinaryWriter, ByVal bytType As Byte, ByVal strNew As String, ByVal strOld As String)
        w.Write(CByte(&HE3)) : w.Write(CShort(3 + (strNew.Length + strOld.Length) * 2)) : w.Write(bytType)
        subBVar(w, strNew) : subBVar(w, strOld)
    End Sub

    Private Shared Sub subBVar(ByVal w As BinaryWriter, ByVal str As String)
        w.Write(CByte(str.Length)) : w.Write(Encoding.Unicode.GetBytes(str))
    End Sub

    Private Shared Sub subDone(ByVal w As BinaryWriter, ByVal intStatus As Integer, ByVal intCmd As Integer, ByVal lngCount As Long)
        w.Write(CByte(&HFD)) : w.Write(CShort(intStatus)) : w.Write(CShort(intCmd)) : w.Write(lngCount)
    End Sub

    ''' ERROR (class 16, so the client raises SqlException) and DONE with the error bit.
    Private Shared Sub subError(ByVal w As BinaryWriter, ByVal strMsg As String)
        If strMsg.Length > 2000 Then strMsg = strMsg.Substring(0, 2000)
        w.Write(CByte(&HAA)) : w.Write(CShort(25 + strMsg.Length * 2)) : w.Write(50000) : w.Write(New Byte() {1, 16})
        w.Write(CShort(strMsg.Length)) : w.Write(Encoding.Unicode.GetBytes(strMsg))
        subBVar(w, "SqlServer") : w.Write(CByte(0)) : w.Write(1)
        subDone(w, 2, 0, 0)
    End Sub
End Class
