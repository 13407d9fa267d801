' Stand-in for SQL Server: a TDS listener on loopback that runs the add-on's T-SQL on SQLite files.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Namespace StandIn

    Public Class SqlServer
        Private Shared ioListener As TcpListener
        Private Shared inPort As Integer
        Private Shared ReadOnly ioCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

        ''' <summary>Starts listening on Settings.SqlPort; a new port replaces the old listener.</summary>
        Public Shared Sub Start()
            ' A repeated Start on the same port keeps the running listener and its thread.
            If ioListener IsNot Nothing AndAlso inPort = Settings.SqlPort Then Return
            ioListener?.Stop()
            inPort = Settings.SqlPort
            Dim loListener = New TcpListener(IPAddress.Loopback, inPort)
            ioListener = loListener
            loListener.Start()
            Dim loThread As New Threading.Thread(Sub()
                                                    Try
                                                        Do
                                                            Dim loClient = loListener.AcceptTcpClient()
                                                            Dim loWorker As New Threading.Thread(Sub() Serve(loClient)) With {.IsBackground = True}
                                                            loWorker.Start()
                                                        Loop
                                                    Catch ex As SocketException
                                                    End Try
                                                End Sub) With {.IsBackground = True}
            loThread.Start()
        End Sub

        ''' <summary>Opens the SQLite file of a database, creating it with the add-on's schema when new.</summary>
        Public Shared Function OpenDatabase(lsName As String) As SqliteConnection
            Directory.CreateDirectory(Settings.DataFolder)
            Dim lsFile = Path.Combine(Settings.DataFolder, lsName & ".db")
            Dim lbNew = Not File.Exists(lsFile)
            Dim loConn As New SqliteConnection("Data Source=" & lsFile & ";Default Timeout=30")
            loConn.Open()
            If lbNew Then
                Using loCmd = loConn.CreateCommand()
                    loCmd.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql"))
                    loCmd.ExecuteNonQuery()
                End Using
            End If
            Return loConn
        End Function

        Private Shared Sub Serve(loClient As TcpClient)
            Dim loDb As SqliteConnection = Nothing
            Try
                Using loClient
                    Dim loStream = loClient.GetStream()
                    Do
                        Dim lnType As Byte
                        Dim loMsg = ReadMessage(loStream, lnType)
                        If loMsg Is Nothing Then Exit Do
                        Dim loOut As New MemoryStream
                        Select Case lnType
                            Case &H12
                                ' The prelogin reply is one fixed byte sequence, whatever options
                                ' the client sent.
                                loOut.Write({0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                            Case &H10
                                ' Only the database name is read from the login; user name and
                                ' password are never checked, unlike SQL Server, which refuses a
                                ' login it does not know.
                                loDb = OpenDatabase(LoginDatabase(loMsg))
                                loOut.Write({&HE3, 8, 0, 7, 5}) : loOut.Write(ioCollation) : loOut.WriteByte(0)
                                Dim loName = Encoding.Unicode.GetBytes("StandIn")
                                loOut.WriteByte(&HAD) : WriteU16(loOut, 10 + loName.Length)
                                loOut.Write({1, &H74, 0, 0, 4, CByte(loName.Length \ 2)}) : loOut.Write(loName) : loOut.Write({15, 0, 0, 0})
                                WriteDone(loOut, 0, 0)
                            Case &H1
                                Dim lnSkip = BitConverter.ToInt32(loMsg, 0)
                                RunBatch(loDb, Encoding.Unicode.GetString(loMsg, lnSkip, loMsg.Length - lnSkip), Nothing, loOut)
                            Case &H3
                                Dim loParams As New Dictionary(Of String, Object)
                                Dim lsSql = ReadRpc(loMsg, loParams)
                                RunBatch(loDb, lsSql, loParams, loOut)
                            Case &H6
                                WriteDone(loOut, &H20, 0)
                        End Select
                        WriteMessage(loStream, loOut.ToArray())
                    Loop
                End Using
            Catch ex As Exception
            Finally
                ' Any failure in reading, answering or an unsupported parameter closes the
                ' connection with no error sent to the client, where SQL Server reports an error.
                loDb?.Dispose()
            End Try
        End Sub

        Private Shared Function ReadMessage(loStream As Stream, ByRef lnType As Byte) As Byte()
            Dim loData As New MemoryStream
            Dim loHead(7) As Byte
            Do
                If Not ReadFull(loStream, loHead, 8) Then Return Nothing
                lnType = loHead(0)
                Dim loBody(loHead(2) * 256 + loHead(3) - 9) As Byte
                If Not ReadFull(loStream, loBody, loBody.Length) Then Return Nothing
                loData.Write(loBody)
            Loop Until (loHead(1) And 1) = 1
            Return loData.ToArray()
        End Function

        Private Shared Function ReadFull(loStream As Stream, loBuf As Byte(), lnCount As Integer) As Boolean
            Dim lnRead = 0
            While lnRead < lnCount
                Dim n = loStream.Read(loBuf, lnRead, lnCount - lnRead)
                If n <= 0 Then Return False
                lnRead += n
            End While
            Return True
        End Function

        Private Shared Sub WriteMessage(loStream As Stream, loData As Byte())
            Dim lnPos = 0
            Do
                Dim lnLen = Math.Min(4088, loData.Length - lnPos)
                Dim lbLast = lnPos + lnLen >= loData.Length
                loStream.Write({4, CByte(If(lbLast, 1, 0)), CByte((lnLen + 8) >> 8), CByte((lnLen + 8) And 255), 0, 0, 1, 0})
                loStream.Write(loData, lnPos, lnLen)
                lnPos += lnLen
                If lbLast Then Exit Do
            Loop
        End Sub

        Private Shared Function LoginDatabase(loMsg As Byte()) As String
            Dim lnOffset = BitConverter.ToUInt16(loMsg, 68)
            Dim lnChars = BitConverter.ToUInt16(loMsg, 70)
            Dim lsName = Encoding.Unicode.GetString(loMsg, lnOffset, lnChars * 2)
            Return If(lsName = "", Settings.CompanyDB, lsName)
        End Function

        ''' <summary>Reads an sp_executesql call: the statement, its declarations, then the named values.</summary>
        Private Shared Function ReadRpc(loMsg As Byte(), loParams As Dictionary(Of String, Object)) As String
            Dim p = BitConverter.ToInt32(loMsg, 0) + 4 + 2
            Dim loValues As New List(Of Object)
            While p < loMsg.Length
                Dim lsName = Encoding.Unicode.GetString(loMsg, p + 1, loMsg(p) * 2)
                p += 1 + loMsg(p) * 2 + 1
                Dim lnType = loMsg(p)
                Dim loValue As Object = DBNull.Value
                Select Case lnType
                    Case &H26
                        Dim lnLen = loMsg(p + 2)
                        p += 3
                        If lnLen > 0 Then loValue = If(lnLen = 4, CLng(BitConverter.ToInt32(loMsg, p)), BitConverter.ToInt64(loMsg, p))
                        p += lnLen
                    Case &HE7
                        Dim lnMax = BitConverter.ToUInt16(loMsg, p + 1)
                        p += 8
                        Dim loText As New MemoryStream
                        Dim lbNull As Boolean
                        If lnMax = &HFFFF Then
                            lbNull = BitConverter.ToUInt64(loMsg, p) = ULong.MaxValue
                            p += 8
                            Do Until lbNull
                                Dim lnChunk = BitConverter.ToInt32(loMsg, p)
                                p += 4
                                If lnChunk = 0 Then Exit Do
                                loText.Write(loMsg, p, lnChunk)
                                p += lnChunk
                            Loop
                        Else
                            Dim lnLen = BitConverter.ToUInt16(loMsg, p)
                            p += 2
                            lbNull = lnLen = &HFFFF
                            If Not lbNull Then loText.Write(loMsg, p, lnLen) : p += lnLen
                        End If
                        If Not lbNull Then loValue = Encoding.Unicode.GetString(loText.ToArray())
                    Case Else
                        ' Only intn and nvarchar parameters are read here; any other type throws,
                        ' which ends the connection in Serve, whereas SQL Server accepts every
                        ' parameter type.
                        Throw New NotSupportedException("parameter type " & lnType)
                End Select
                loValues.Add(loValue)
                If loValues.Count > 2 Then loParams(lsName) = loValue
            End While
            Return CStr(loValues(0))
        End Function

        Private Shared Sub RunBatch(loDb As SqliteConnection, lsBatch As String, loParams As Dictionary(Of String, Object), loOut As MemoryStream)
            Dim loStatements = SplitBatch(lsBatch)
            For lnIdx = 0 To loStatements.Count - 1
                Dim lnMore = If(lnIdx < loStatements.Count - 1, 1, 0)
                Try
                    Using loCmd = loDb.CreateCommand()
                        ' Each statement runs on SQLite after Translate; T-SQL outside the forms
                        ' Translate rewrites passes through unchanged, so it may fail or behave
                        ' differently than on SQL Server.
                        loCmd.CommandText = Translate(loStatements(lnIdx))
                        If loParams IsNot Nothing Then
                            For Each kvp In loParams
                                If loCmd.CommandText.Contains(kvp.Key) Then loCmd.Parameters.AddWithValue(kvp.Key, kvp.Value)
                            Next
                        End If
                        Using loReader = loCmd.ExecuteReader()
                            If loReader.FieldCount = 0 Then
                                WriteDone(loOut, &H10 Or lnMore, Math.Max(loReader.RecordsAffected, 0))
                            Else
                                WriteRows(loReader, loOut)
                                WriteDone(loOut, &H10 Or lnMore, 0)
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    ' The first failing statement ends the batch: its message goes back as an
                    ' error token and the remaining statements never run, while SQL Server carries
                    ' on after many statement-level errors.
                    Dim loText = Encoding.Unicode.GetBytes(ex.Message)
                    loOut.WriteByte(&HAA) : WriteU16(loOut, 4 + 1 + 1 + 2 + loText.Length + 1 + 1 + 4)
                    loOut.Write({&H50, &HC3, 0, 0, 1, 16}) : WriteU16(loOut, loText.Length \ 2) : loOut.Write(loText)
                    loOut.Write({0, 0, 1, 0, 0, 0})
                    WriteDone(loOut, 2, 0)
                    Return
                End Try
            Next
        End Sub

        Private Shared Sub WriteRows(loReader As SqliteDataReader, loOut As MemoryStream)
            Dim loRows As New List(Of Object())
            While loReader.Read()
                Dim loRow(loReader.FieldCount - 1) As Object
                loReader.GetValues(loRow)
                loRows.Add(loRow)
            End While
            ' A column whose values are all integers goes out as an int, any other as nvarchar(max).
            Dim loKind(loReader.FieldCount - 1) As Integer
            loOut.WriteByte(&H81) : WriteU16(loOut, loReader.FieldCount)
            For c = 0 To loReader.FieldCount - 1
                Dim lnCol = c
                Dim loVals = loRows.Select(Function(r) r(lnCol)).Where(Function(v) Not IsDBNull(v)).ToList()
                loKind(c) = If(loVals.Count > 0 AndAlso loVals.All(Function(v) TypeOf v Is Long), If(loVals.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), 4, 8), 0)
                loOut.Write({0, 0, 0, 0, 1, 0})
                If loKind(c) > 0 Then
                    loOut.Write({&H26, CByte(loKind(c))})
                Else
                    loOut.Write({&HE7, &HFF, &HFF}) : loOut.Write(ioCollation)
                End If
                Dim loName = Encoding.Unicode.GetBytes(loReader.GetName(c))
                loOut.WriteByte(CByte(loName.Length \ 2)) : loOut.Write(loName)
            Next
            For Each loRow In loRows
                loOut.WriteByte(&HD1)
                For c = 0 To loRow.Length - 1
                    If loKind(c) > 0 Then
                        If IsDBNull(loRow(c)) Then
                            loOut.WriteByte(0)
                        Else
                            loOut.WriteByte(CByte(loKind(c)))
                            loOut.Write(If(loKind(c) = 4, BitConverter.GetBytes(CInt(loRow(c))), BitConverter.GetBytes(CLng(loRow(c)))))
                        End If
                    ElseIf IsDBNull(loRow(c)) Then
                        loOut.Write(BitConverter.GetBytes(ULong.MaxValue))
                    Else
                        Dim loText = Encoding.Unicode.GetBytes(Convert.ToString(loRow(c), Globalization.CultureInfo.InvariantCulture))
                        loOut.Write(BitConverter.GetBytes(CULng(loText.Length)))
                        If loText.Length > 0 Then loOut.Write(BitConverter.GetBytes(loText.Length)) : loOut.Write(loText)
                        loOut.Write(BitConverter.GetBytes(0))
                    End If
                Next
            Next
        End Sub

        Private Shared Sub WriteDone(loOut As MemoryStream, lnStatus As Integer, lnCount As Long)
            loOut.WriteByte(&HFD) : WriteU16(loOut, lnStatus) : WriteU16(loOut, 0) : loOut.Write(BitConverter.GetBytes(lnCount))
        End Sub

        Private Shared Sub WriteU16(loOut As MemoryStream, lnValue As Integer)
            loOut.Write(BitConverter.GetBytes(CUShort(lnValue)))
        End Sub

        ''' <summary>Splits a batch into its statements; a batch that does not parse stays whole.</summary>
        Public Shared Function SplitBatch(lsBatch As String) As List(Of String)
            Dim loErrors As IList(Of ParseError) = Nothing
            Dim loScript = TryCast(New TSql160Parser(False).Parse(New StringReader(lsBatch), loErrors), TSqlScript)
            If loErrors.Count > 0 OrElse loScript Is Nothing Then Return New List(Of String) From {lsBatch}
            Return loScript.Batches.SelectMany(Function(b) b.Statements).Select(Function(s) lsBatch.Substring(s.StartOffset, s.FragmentLength)).ToList()
        End Function

        ''' <summary>Rewrites one T-SQL statement of the kinds the add-on sends into SQLite's dialect.</summary>
        Public Shared Function Translate(lsSql As String) As String
            Dim m = Regex.Match(lsSql, "^\s*exec\s+B0_ClearObject\s+N?'([^']*)'\s*$", RegexOptions.IgnoreCase)
            If m.Success Then Return String.Format("drop table if exists temp.[{0}]", m.Groups(1).Value)

            lsSql = Outside(lsSql, "\bN(?=')", Function(x) "")
            lsSql = Outside(lsSql, "\(\s*nolock\s*\)", Function(x) "")
            lsSql = Outside(lsSql, "\bisnull\s*\(", Function(x) "ifnull(")
            lsSql = Outside(lsSql, "\bgetdate\s*\(\s*\)", Function(x) "datetime('now', 'localtime')")
            lsSql = Outside(lsSql, "\bconvert\s*\(\s*nvarchar\s*\(\s*\d+\s*\)\s*,\s*([^,()]+?)\s*,\s*121\s*\)", Function(x) "strftime('%Y-%m-%d %H:%M:%f', " & x.Groups(2).Value & ")")
            lsSql = Outside(lsSql, "\bdatediff\s*\(\s*day\s*,\s*'(\d{4})(\d{2})(\d{2})'\s*,\s*([^()]+?)\s*\)", Function(x) String.Format("cast(julianday(date({3})) - julianday('{0}-{1}-{2}') as integer)", x.Groups(2).Value, x.Groups(3).Value, x.Groups(4).Value, x.Groups(5).Value))
            lsSql = Outside(lsSql, "(?<!\[)#(\w*)", Function(x) "[#" & x.Groups(2).Value & "]")
            Dim lsLimit = ""
            lsSql = Outside(lsSql, "^(\s*select\s+)top\s+(\d+)\s+", Function(x)
                                                                        lsLimit = " limit " & x.Groups(3).Value
                                                                        Return x.Groups(2).Value
                                                                    End Function)

            m = Regex.Match(lsSql, "^\s*select\s+(.*?)\s+into\s+(\S+)\s+(from\s.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                Return String.Format("create {0}table {1} as select {2} {3}", If(m.Groups(2).Value.StartsWith("[#"), "temp ", ""), m.Groups(2).Value, m.Groups(1).Value, m.Groups(3).Value)
            End If
            m = Regex.Match(lsSql, "^\s*delete\s+(\w+)\s+from\s+(\S+)\s+(\w+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success AndAlso m.Groups(1).Value = m.Groups(3).Value Then
                Return String.Format("delete from {0} where rowid in (select {1}.rowid from {0} {1} {2})", m.Groups(2).Value, m.Groups(1).Value, m.Groups(4).Value)
            End If
            Return lsSql & lsLimit
        End Function

        ''' <summary>Replaces a pattern everywhere but inside string literals. Group 1 is the literal, so the pattern's own groups start at 2.</summary>
        Private Shared Function Outside(lsSql As String, lsPattern As String, loReplace As Func(Of Match, String)) As String
            Return Regex.Replace(lsSql, "('(?:[^']|'')*')|" & lsPattern, Function(x) If(x.Groups(1).Success, x.Value, loReplace(x)), RegexOptions.IgnoreCase)
        End Function

    End Class

End Namespace
