' Stands in for SQL Server: a TDS listener on 127.0.0.1 that runs what System.Data.SqlClient
' sends (SQL batches, sp_executesql, begin/commit/rollback) on SQLite through Mono.Data.Sqlite,
' in one database file that it makes from the schema file when missing.
' Usage: mono SqlServer.exe PORT DATABASE-FILE SCHEMA-FILE
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Module SqlServerStandIn
    Private strDbFile As String
    Private lngTransNo As Long

    Sub Main(args() As String)
        strDbFile = args(1)
        If Not File.Exists(strDbFile) Then
            Using objCn As SqliteConnection = OpenDb(), objCmd As New SqliteCommand(File.ReadAllText(args(2)), objCn)
                objCmd.ExecuteNonQuery()
            End Using
        End If
        Dim objListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        objListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & args(0))
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Dim objThread As New Thread(Sub() Serve(objClient))
            objThread.IsBackground = True
            objThread.Start()
        Loop
    End Sub

    Private Function OpenDb() As SqliteConnection
        Dim objCn As New SqliteConnection("Data Source=" & strDbFile)
        objCn.Open()
        Return objCn
    End Function

    ''' <summary>Answers one client's messages, each on its own SQLite connection.</summary>
    Private Sub Serve(objClient As TcpClient)
        Using objCn As SqliteConnection = OpenDb(), objStream As NetworkStream = objClient.GetStream()
            Dim bytType As Byte
            Dim bytMsg As Byte() = ReadMessage(objStream, bytType)
            Do While bytMsg IsNot Nothing
                Dim objIn As New BinaryReader(New MemoryStream(bytMsg), Encoding.Unicode)
                Dim objOut As New BinaryWriter(New MemoryStream, Encoding.Unicode)
                Select Case bytType
                    Case &H12 ' PRELOGIN: version 15.0, encryption not supported
                        objOut.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    Case &H10 ' LOGIN7: the collation, then the acknowledgement
                        objOut.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                        Dim objAck As BinaryWriter = Token(objOut, &HAD)
                        objAck.Write(New Byte() {1, &H74, 0, 0, 4})
                        BVarChar(objAck, "SqlServerStandIn")
                        objAck.Write(New Byte() {15, 0, 0, 0})
                        EndToken(objOut, objAck)
                        Done(objOut, 0, 0)
                    Case 1 ' SQL batch
                        SkipHeaders(objIn)
                        RunSql(objCn, objOut, Encoding.Unicode.GetString(bytMsg, CInt(objIn.BaseStream.Position), bytMsg.Length - CInt(objIn.BaseStream.Position)), New List(Of KeyValuePair(Of String, Object)))
                    Case 3 ' RPC: sp_executesql
                        SkipHeaders(objIn)
                        If objIn.ReadUInt16() <> &HFFFF Then Throw New NotSupportedException("Only sp_executesql is served.")
                        objIn.ReadBytes(4)
                        Dim lstParams As New List(Of KeyValuePair(Of String, Object))
                        Do While objIn.BaseStream.Position < bytMsg.Length
                            Dim strName As String = New String(objIn.ReadChars(objIn.ReadByte()))
                            objIn.ReadByte()
                            lstParams.Add(New KeyValuePair(Of String, Object)(strName, ReadValue(objIn)))
                        Loop
                        RunSql(objCn, objOut, CStr(lstParams(0).Value), lstParams.GetRange(2, lstParams.Count - 2))
                    Case &HE ' transaction manager: begin (5), commit (7), rollback (8)
                        SkipHeaders(objIn)
                        Dim intRequest As Integer = objIn.ReadUInt16()
                        Using objCmd As New SqliteCommand(If(intRequest = 5, "BEGIN", If(intRequest = 7, "COMMIT", "ROLLBACK")), objCn)
                            objCmd.ExecuteNonQuery()
                        End Using
                        If intRequest = 5 Then lngTransNo += 1
                        Dim objEnv As BinaryWriter = Token(objOut, &HE3)
                        objEnv.Write(CByte(If(intRequest = 5, 8, If(intRequest = 7, 9, 10))))
                        If intRequest <> 5 Then objEnv.Write(CByte(0))
                        objEnv.Write(CByte(8))
                        objEnv.Write(lngTransNo)
                        If intRequest = 5 Then objEnv.Write(CByte(0))
                        EndToken(objOut, objEnv)
                        Done(objOut, 0, 0)
                End Select
                SendMessage(objStream, CType(objOut.BaseStream, MemoryStream).ToArray())
                bytMsg = ReadMessage(objStream, bytType)
            Loop
        End Using
    End Sub

    ''' <summary>Runs the statements and writes their result sets, or an ERROR token.</summary>
    Private Sub RunSql(objCn As SqliteConnection, objOut As BinaryWriter, strSql As String, lstParams As List(Of KeyValuePair(Of String, Object)))
        Try
            Using objCmd As New SqliteCommand(strSql, objCn)
                For Each objP As KeyValuePair(Of String, Object) In lstParams
                    objCmd.Parameters.AddWithValue(objP.Key, objP.Value)
                Next
                Using objRd As SqliteDataReader = objCmd.ExecuteReader()
                    Do
                        If objRd.FieldCount > 0 Then WriteResult(objOut, objRd)
                    Loop While objRd.NextResult()
                    objRd.Close()
                    Done(objOut, If(objRd.RecordsAffected >= 0, &H10, 0), Math.Max(objRd.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As SqliteException
            objOut.BaseStream.SetLength(0)
            Dim objErr As BinaryWriter = Token(objOut, &HAA)
            objErr.Write(50000)
            objErr.Write(New Byte() {1, 16})
            objErr.Write(CUShort(ex.Message.Length))
            objErr.Write(ex.Message.ToCharArray())
            BVarChar(objErr, "SqlServerStandIn")
            BVarChar(objErr, "")
            objErr.Write(1)
            EndToken(objOut, objErr)
            Done(objOut, 2, 0)
        End Try
    End Sub

    ''' <summary>COLMETADATA, the rows and a DONE; a column is int, float or nvarchar, every one nullable.</summary>
    Private Sub WriteResult(objOut As BinaryWriter, objRd As SqliteDataReader)
        Dim chrKinds(objRd.FieldCount - 1) As Char
        objOut.Write(CByte(&H81))
        objOut.Write(CUShort(objRd.FieldCount))
        For i As Integer = 0 To objRd.FieldCount - 1
            Select Case Type.GetTypeCode(objRd.GetFieldType(i))
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean, TypeCode.Byte
                    chrKinds(i) = "i"c
                Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal
                    chrKinds(i) = "f"c
                Case Else
                    chrKinds(i) = "s"c
            End Select
            objOut.Write(0)
            objOut.Write(CUShort(1))
            Select Case chrKinds(i)
                Case "i"c : objOut.Write(New Byte() {&H26, 4})
                Case "f"c : objOut.Write(New Byte() {&H6D, 8})
                Case Else : objOut.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End Select
            BVarChar(objOut, objRd.GetName(i))
        Next
        Dim lngRows As Long = 0
        Do While objRd.Read()
            lngRows += 1
            objOut.Write(CByte(&HD1))
            For i As Integer = 0 To objRd.FieldCount - 1
                Dim objValue As Object = objRd.GetValue(i)
                If IsDBNull(objValue) Then
                    If chrKinds(i) = "s"c Then objOut.Write(CUShort(&HFFFF)) Else objOut.Write(CByte(0))
                ElseIf chrKinds(i) = "i"c Then
                    objOut.Write(CByte(4))
                    objOut.Write(Convert.ToInt32(objValue))
                ElseIf chrKinds(i) = "f"c Then
                    objOut.Write(CByte(8))
                    objOut.Write(Convert.ToDouble(objValue))
                Else
                    Dim strValue As String = Convert.ToString(objValue, Globalization.CultureInfo.InvariantCulture)
                    objOut.Write(CUShort(strValue.Length * 2))
                    objOut.Write(strValue.ToCharArray())
                End If
            Next
        Loop
        Done(objOut, &H11, lngRows)
    End Sub

    ''' <summary>A parameter's value: int, float, bit or (n)varchar, any of them null.</summary>
    Private Function ReadValue(objIn As BinaryReader) As Object
        Dim bytType As Byte = objIn.ReadByte()
        Select Case bytType
            Case &H26, &H6D, &H68 ' INTN, FLTN, BITN
                objIn.ReadByte()
                Dim bytLen As Byte = objIn.ReadByte()
                Select Case If(bytType = &H6D, 100, 0) + bytLen
                    Case 0, 100 : Return DBNull.Value
                    Case 1 : Return objIn.ReadByte()
                    Case 2 : Return objIn.ReadInt16()
                    Case 4 : Return objIn.ReadInt32()
                    Case 8 : Return objIn.ReadInt64()
                    Case 104 : Return objIn.ReadSingle()
                    Case Else : Return objIn.ReadDouble()
                End Select
            Case &HE7, &HA7 ' NVARCHAR, VARCHAR
                Dim intMax As Integer = objIn.ReadUInt16()
                objIn.ReadBytes(5)
                Dim objBytes As New MemoryStream
                If intMax = &HFFFF Then ' PLP: total length, then chunks up to an empty one
                    If objIn.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim intChunk As Integer = objIn.ReadInt32()
                    Do While intChunk > 0
                        objBytes.Write(objIn.ReadBytes(intChunk), 0, intChunk)
                        intChunk = objIn.ReadInt32()
                    Loop
                Else
                    Dim intLen As Integer = objIn.ReadUInt16()
                    If intLen = &HFFFF Then Return DBNull.Value
                    objBytes.Write(objIn.ReadBytes(intLen), 0, intLen)
                End If
                Return If(bytType = &HE7, Encoding.Unicode, Encoding.UTF8).GetString(objBytes.ToArray())
        End Select
        Throw New NotSupportedException("Parameter type " & bytType & " is not served.")
    End Function

    Private Sub SkipHeaders(objIn As BinaryReader)
        objIn.BaseStream.Position = objIn.ReadInt32()
    End Sub

    Private Function Token(objOut As BinaryWriter, bytToken As Byte) As BinaryWriter
        objOut.Write(bytToken)
        Return New BinaryWriter(New MemoryStream, Encoding.Unicode)
    End Function

    ''' <summary>Writes a token's length and body.</summary>
    Private Sub EndToken(objOut As BinaryWriter, objBody As BinaryWriter)
        Dim bytBody As Byte() = CType(objBody.BaseStream, MemoryStream).ToArray()
        objOut.Write(CUShort(bytBody.Length))
        objOut.Write(bytBody)
    End Sub

    Private Sub BVarChar(objOut As BinaryWriter, strText As String)
        objOut.Write(CByte(strText.Length))
        objOut.Write(strText.ToCharArray())
    End Sub

    Private Sub Done(objOut As BinaryWriter, intStatus As Integer, lngRows As Long)
        objOut.Write(CByte(&HFD))
        objOut.Write(CUShort(intStatus))
        objOut.Write(CUShort(0))
        objOut.Write(lngRows)
    End Sub

    ''' <summary>One message, from packets up to the one marked last; Nothing when the client has gone.</summary>
    Private Function ReadMessage(objStream As Stream, ByRef bytType As Byte) As Byte()
        Dim objMsg As New MemoryStream
        Dim bytHead(7) As Byte
        Do
            If Not ReadFull(objStream, bytHead) Then Return Nothing
            bytType = bytHead(0)
            Dim bytBody((bytHead(2) * 256 + bytHead(3)) - 9) As Byte
            If Not ReadFull(objStream, bytBody) Then Return Nothing
            objMsg.Write(bytBody, 0, bytBody.Length)
        Loop Until (bytHead(1) And 1) = 1
        Return objMsg.ToArray()
    End Function

    Private Function ReadFull(objStream As Stream, bytBuffer As Byte()) As Boolean
        Dim intRead As Integer = 0
        Do While intRead < bytBuffer.Length
            Dim intCount As Integer = objStream.Read(bytBuffer, intRead, bytBuffer.Length - intRead)
            If intCount = 0 Then Return False
            intRead += intCount
        Loop
        Return True
    End Function

    ''' <summary>Sends a reply as tabular-result packets of at most 4096 bytes.</summary>
    Private Sub SendMessage(objStream As Stream, bytMsg As Byte())
        Dim intAt As Integer = 0
        Dim bytPacket As Byte = 1
        Do
            Dim intLen As Integer = Math.Min(4088, bytMsg.Length - intAt)
            Dim bolLast As Boolean = intAt + intLen >= bytMsg.Length
            Dim bytHead As Byte() = {4, CByte(If(bolLast, 1, 0)), CByte((intLen + 8) \ 256), CByte((intLen + 8) Mod 256), 0, 0, bytPacket, 0}
            objStream.Write(bytHead, 0, 8)
            objStream.Write(bytMsg, intAt, intLen)
            intAt += intLen
            bytPacket = CByte((bytPacket + 1) Mod 256)
            If bolLast Then Exit Do
        Loop
    End Sub
End Module
