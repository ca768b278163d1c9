' Stands in for SQL Server: a TDS listener on 127.0.0.1 that runs what System.Data.SqlClient
' sends (SQL batches, sp_executesql, begin/commit/rollback) on SQLite through Mono.Data.Sqlite,
' in one database file that it makes from the schema file when missing.
' Usage: mono SqlServer.exe PORT DATABASE-FILE SCHEMA-FILE
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Main builds the database file from the schema only when the file is missing, then hands each
''' accepted client to Serve on a background thread. Serve reads one whole request with ReadMessage,
''' builds the reply in memory and sends it with SendMessage. RunSql turns a SQLite result into
''' result sets through WriteResult, and Done closes each one.
''' </summary>
Module SqlServerStandIn
    Private strDbFile As String
    Private lngTransNo As Long

    Sub Main(args() As String)
        strDbFile = args(1)
        If Not File.Exists(strDbFile) Then
            Using objCn As SqliteConnection = OpenDb()
                Call New SqliteCommand(File.ReadAllText(args(2)), objCn).ExecuteNonQuery()
            End Using
        End If
        Dim objListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        objListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & args(0))
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Call New Thread(Sub() Serve(objClient)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Function OpenDb() As SqliteConnection
        Dim objCn As New SqliteConnection("Data Source=" & strDbFile)
        objCn.Open()
        Return objCn
    End Function

    ''' <summary>Answers one client's messages on a SQLite connection of its own.</summary>
    Private Sub Serve(objClient As TcpClient)
        Using objCn As SqliteConnection = OpenDb(), objStream As NetworkStream = objClient.GetStream()
            Dim bytType As Byte
            Dim bytMsg As Byte() = ReadMessage(objStream, bytType)
            Do While bytMsg IsNot Nothing
                Dim objIn As New BinaryReader(New MemoryStream(bytMsg), Encoding.Unicode)
                Dim objOut As New BinaryWriter(New MemoryStream, Encoding.Unicode)
                Dim objCmd As New SqliteCommand(objCn)
                If bytType <> &H12 AndAlso bytType <> &H10 Then objIn.BaseStream.Position = objIn.ReadInt32() ' ALL_HEADERS
                Select Case bytType
                    Case &H12 ' PRELOGIN: version 15.0, encryption not supported
                        objOut.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    ' Any login is accepted without checking user or password, unlike SQL Server,
                    ' which refuses a login it does not know.
                    Case &H10 ' LOGIN7: the collation, the acknowledgement (TDS 7.4)
                        objOut.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 16, 0, 1, &H74, 0, 0, 4, 3})
                        objOut.Write("SQL".ToCharArray())
                        objOut.Write(New Byte() {15, 0, 0, 0})
                        Done(objOut, 0, 0)
                    Case 1 ' SQL batch
                        objCmd.CommandText = New String(objIn.ReadChars(CInt(bytMsg.Length - objIn.BaseStream.Position) \ 2))
                        RunSql(objCmd, objOut)
                    Case 3 ' RPC sp_executesql: the statement, the declarations, then the values
                        objIn.ReadBytes(6)
                        For i As Integer = 0 To Integer.MaxValue
                            If objIn.BaseStream.Position >= bytMsg.Length Then Exit For
                            Dim strName As String = New String(objIn.ReadChars(objIn.ReadByte()))
                            objIn.ReadByte()
                            Dim objValue As Object = ReadValue(objIn)
                            If i = 0 Then objCmd.CommandText = CStr(objValue)
                            If i > 1 Then objCmd.Parameters.AddWithValue(strName, objValue)
                        Next
                        RunSql(objCmd, objOut)
                    Case &HE ' transaction manager: begin (5), commit (7), rollback (8)
                        Dim intRequest As Integer = objIn.ReadUInt16()
                        objCmd.CommandText = If(intRequest = 5, "BEGIN", If(intRequest = 7, "COMMIT", "ROLLBACK"))
                        objCmd.ExecuteNonQuery()
                        If intRequest = 5 Then lngTransNo += 1
                        ' ENVCHANGE 8, 9 or 10: the new descriptor on begin, else the old one
                        objOut.Write(New Byte() {&HE3, 11, 0, CByte(If(intRequest = 5, 8, intRequest + 2))})
                        If intRequest <> 5 Then objOut.Write(CByte(0))
                        objOut.Write(CByte(8))
                        objOut.Write(lngTransNo)
                        If intRequest = 5 Then objOut.Write(CByte(0))
                        Done(objOut, 0, 0)
                End Select
                SendMessage(objStream, CType(objOut.BaseStream, MemoryStream).ToArray())
                bytMsg = ReadMessage(objStream, bytType)
            Loop
        End Using
    End Sub

    ''' <summary>Writes the command's result sets and a DONE with the rows changed, or an ERROR.</summary>
    Private Sub RunSql(objCmd As SqliteCommand, objOut As BinaryWriter)
        Try
            Using objRd As SqliteDataReader = objCmd.ExecuteReader()
                Do
                    If objRd.FieldCount > 0 Then WriteResult(objOut, objRd)
                Loop While objRd.NextResult()
                objRd.Close()
                Done(objOut, If(objRd.RecordsAffected >= 0, &H10, 0), Math.Max(objRd.RecordsAffected, 0))
            End Using
        Catch ex As SqliteException
            objOut.BaseStream.SetLength(0)
            objOut.Write(CByte(&HAA))
            objOut.Write(CUShort(ex.Message.Length * 2 + 14))
            ' Every SQLite failure is reported with the same number, state and class whatever its
            ' cause, unlike SQL Server, whose error numbers tell causes apart.
            objOut.Write(New Byte() {&H50, &HC3, 0, 0, 1, 16}) ' number 50000, state 1, class 16
            objOut.Write(CUShort(ex.Message.Length))
            objOut.Write(ex.Message.ToCharArray())
            objOut.Write(New Byte() {0, 0, 1, 0, 0, 0}) ' no server or procedure, line 1
            Done(objOut, 2, 0)
        End Try
    End Sub

    ''' <summary>COLMETADATA, the rows and a DONE; a column is int, float or nvarchar, every one nullable.</summary>
    Private Sub WriteResult(objOut As BinaryWriter, objRd As SqliteDataReader)
        Dim chrKinds(objRd.FieldCount - 1) As Char
        objOut.Write(CByte(&H81))
        objOut.Write(CUShort(objRd.FieldCount))
        For i As Integer = 0 To objRd.FieldCount - 1
            ' Results carry only int, float and nvarchar columns, so a bit, decimal or date column
            ' reaches the client as one of these rather than as its own type, as it would from SQL
            ' Server.
            Select Case Type.GetTypeCode(objRd.GetFieldType(i))
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean, TypeCode.Byte
                    chrKinds(i) = "i"c
                    objOut.Write(New Byte() {0, 0, 0, 0, 1, 0, &H26, 4})
                Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal
                    chrKinds(i) = "f"c
                    objOut.Write(New Byte() {0, 0, 0, 0, 1, 0, &H6D, 8})
                Case Else
                    chrKinds(i) = "s"c
                    objOut.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End Select
            objOut.Write(CByte(objRd.GetName(i).Length))
            objOut.Write(objRd.GetName(i).ToCharArray())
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

    ''' <summary>A parameter's value: int, float, bit or nvarchar, any of them null.</summary>
    Private Function ReadValue(objIn As BinaryReader) As Object
        Dim bytType As Byte = objIn.ReadByte()
        If bytType = &HE7 Then ' NVARCHAR: max length, collation, length
            objIn.ReadBytes(7)
            Dim intLen As Integer = objIn.ReadUInt16()
            If intLen = &HFFFF Then Return DBNull.Value
            Return New String(objIn.ReadChars(intLen \ 2))
        End If
        objIn.ReadByte() ' INTN, FLTN, BITN: max length, length
        Select Case If(bytType = &H6D, 100, 0) + objIn.ReadByte()
            Case 0, 100 : Return DBNull.Value
            Case 1 : Return objIn.ReadByte()
            Case 2 : Return objIn.ReadInt16()
            Case 4 : Return objIn.ReadInt32()
            Case 8 : Return objIn.ReadInt64()
            Case 104 : Return objIn.ReadSingle()
            Case 108 : Return objIn.ReadDouble()
        End Select
        ' Parameter types such as datetime or decimal, which SQL Server accepts, are refused here.
        Throw New NotSupportedException("Parameter type " & bytType & " is not served.")
    End Function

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
        Do
            Dim intLen As Integer = Math.Min(4088, bytMsg.Length - intAt)
            Dim bolLast As Boolean = intAt + intLen >= bytMsg.Length
            objStream.Write(New Byte() {4, CByte(If(bolLast, 1, 0)), CByte((intLen + 8) \ 256), CByte((intLen + 8) Mod 256), 0, 0, 1, 0}, 0, 8)
            objStream.Write(bytMsg, intAt, intLen)
            intAt += intLen
            If bolLast Then Exit Do
        Loop
    End Sub
End Module
