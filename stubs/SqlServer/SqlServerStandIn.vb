' Stand-in for SQL Server, which can't be had here: a TDS server on a port of 127.0.0.1 that hands
' the SQL it is sent to SQLite (Mono.Data.Sqlite) in a database file. It takes only what cLog and
' log4net send through SqlClient: PRELOGIN without encryption; LOGIN7 with the one SQL Server
' login it is started with (Windows sign-in and other logins fail as error 18456); SQL batches; the
' RPCs sp_executesql, sp_prepexec and sp_execute; and transaction-manager requests. It answers with
' DONE and the rows affected, a SELECT's rows as NVARCHAR columns, and an error token where SQLite
' refuses the SQL.
'
' Usage: mono SqlServerStandIn.exe <port> <SQLite database file> <login> <password>
Public Module SqlServerStandIn

	Public Sub Main(ByVal args As String())
		Serve(CInt(args(0)), args(1), args(2), args(3))
	End Sub

	''' <summary>Serves each connection on a thread of its own until the process ends.</summary>
	Public Sub Serve(ByVal intPort As Integer, ByVal strDatabaseFile As String, ByVal strLogin As String, ByVal strPassword As String)
		Dim listener As New TcpListener(IPAddress.Loopback, intPort)
		listener.Start()
		Console.WriteLine("SQL Server stand-in on 127.0.0.1," & intPort & ", database " & strDatabaseFile)
		Do
			Dim session As New TdsSession(listener.AcceptTcpClient(), strDatabaseFile, strLogin, strPassword)
			Dim worker As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
			worker.Start()
		Loop
	End Sub

End Module

''' <summary>One client connection: TDS messages in, SQLite's answers out as TDS tokens.</summary>
Friend Class TdsSession

	' Message types
	Private Const SQLBATCH As Byte = 1
	Private Const RPCREQUEST As Byte = 3
	Private Const TABULARRESULT As Byte = 4
	Private Const TRANSACTIONMANAGER As Byte = 14
	Private Const LOGIN7 As Byte = 16
	Private Const PRELOGIN As Byte = 18

	' Tokens and DONE status bits
	Private Const DONEPROC As Byte = &HFE
	Private Const DONEINPROC As Byte = &HFF
	Private Const DONE As Byte = &HFD
	Private Const DONE_ERROR As UShort = 2
	Private Const DONE_COUNT As UShort = &H10

	' Latin1_General_CI_AS
	Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
	Private Shared mLastHandle As Integer = 0

	Private ReadOnly mClient As TcpClient
	Private ReadOnly mStream As NetworkStream
	Private ReadOnly mDatabase As SqliteConnection
	Private ReadOnly mLogin As String
	Private ReadOnly mPassword As String
	Private mTransaction As SqliteTransaction
	Private mTransactionId As Long = 0
	Private ReadOnly mPrepared As New Dictionary(Of Integer, String)

	Public Sub New(ByVal client As TcpClient, ByVal strDatabaseFile As String, ByVal strLogin As String, ByVal strPassword As String)
		mClient = client
		mLogin = strLogin
		mPassword = strPassword
		mStream = client.GetStream()
		mDatabase = New SqliteConnection("Data Source=" & strDatabaseFile)
	End Sub

	Public Sub Run()
		Try
			mDatabase.Open()
			Do
				Dim bytType As Byte
				Dim message As Byte() = ReadMessage(bytType)
				If message Is Nothing Then Exit Do
				Dim request As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
				Select Case bytType
					Case PRELOGIN
						' VERSION (15.0) and ENCRYPTION (2: not supported), then the terminator.
						Send({0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
					Case LOGIN7
						' User name and password at their offsets 40 and 44; Windows sign-in has neither.
						Dim strLogin As String = LoginText(message, 40, False)
						If strLogin = mLogin AndAlso LoginText(message, 44, True) = mPassword Then
							Send(LoginAck())
						Else
							Dim answer As New BinaryWriter(New MemoryStream())
							WriteError(answer, 18456, 14, "Login failed for user '" & strLogin & "'.")
							WriteDone(answer, DONE, DONE_ERROR, 0)
							Send(Written(answer))
							Exit Do
						End If
					Case SQLBATCH
						SkipHeaders(request)
						Dim answer As New BinaryWriter(New MemoryStream())
						Execute(Encoding.Unicode.GetString(request.ReadBytes(message.Length)), {}, answer, DONE)
						Send(Written(answer))
					Case RPCREQUEST
						Send(CallProcedure(request))
					Case TRANSACTIONMANAGER
						Send(Transact(request))
				End Select
			Loop
		Catch ex As Exception
			Console.WriteLine("Connection ended: " & ex.Message)
		Finally
			mDatabase.Dispose()
			mClient.Close()
		End Try
	End Sub

	''' <summary>Reads packets up to the one marked end of message; Nothing once the client is gone.</summary>
	Private Function ReadMessage(ByRef bytType As Byte) As Byte()
		Dim message As New MemoryStream()
		Dim header(7) As Byte
		Do
			If Not ReadFully(header) Then Return Nothing
			bytType = header(0)
			Dim payload((header(2) * 256 + header(3)) - 9) As Byte
			If Not ReadFully(payload) Then Return Nothing
			message.Write(payload, 0, payload.Length)
		Loop Until (header(1) And 1) = 1
		Return message.ToArray()
	End Function

	Private Function ReadFully(ByVal buffer As Byte()) As Boolean
		Dim intRead As Integer = 0
		Do While intRead < buffer.Length
			Dim intCount As Integer = mStream.Read(buffer, intRead, buffer.Length - intRead)
			If intCount = 0 Then Return False
			intRead += intCount
		Loop
		Return True
	End Function

	''' <summary>Sends a tabular result in packets of at most 4096 bytes.</summary>
	Private Sub Send(ByVal payload As Byte())
		Dim intOffset As Integer = 0
		Dim bytPacket As Byte = 1
		Do
			Dim intLength As Integer = Math.Min(4088, payload.Length - intOffset)
			Dim blnLast As Boolean = intOffset + intLength = payload.Length
			Dim header As Byte() = {TABULARRESULT, If(blnLast, 1, 0), CByte((intLength + 8) >> 8), CByte((intLength + 8) And &HFF), 0, 0, bytPacket, 0}
			mStream.Write(header, 0, 8)
			mStream.Write(payload, intOffset, intLength)
			intOffset += intLength
			bytPacket = CByte((bytPacket + 1) Mod 256)
			If blnLast Then Exit Do
		Loop
	End Sub

	''' <summary>What was written to a writer over a MemoryStream.</summary>
	Private Shared Function Written(ByVal writer As BinaryWriter) As Byte()
		Return CType(writer.BaseStream, MemoryStream).ToArray()
	End Function

	Private Shared Sub SkipHeaders(ByVal request As BinaryReader)
		request.BaseStream.Position = request.ReadUInt32()
	End Sub

	Private Shared Function Token(ByVal bytToken As Byte, ByVal data As Byte()) As Byte()
		Return {bytToken, CByte(data.Length And &HFF), CByte(data.Length >> 8)}.Concat(data).ToArray()
	End Function

	Private Shared Sub WriteBVarChar(ByVal answer As BinaryWriter, ByVal strText As String)
		answer.Write(CByte(strText.Length))
		answer.Write(Encoding.Unicode.GetBytes(strText))
	End Sub

	Private Shared Sub WriteDone(ByVal answer As BinaryWriter, ByVal bytToken As Byte, ByVal intStatus As UShort, ByVal lngCount As Long)
		answer.Write(bytToken)
		answer.Write(intStatus)
		answer.Write(CUShort(0))
		answer.Write(lngCount)
	End Sub

	''' <summary>ENVCHANGE of the collation, LOGINACK for TDS 7.4, DONE.</summary>
	Private Shared Function LoginAck() As Byte()
		Dim answer As New BinaryWriter(New MemoryStream())
		answer.Write(Token(&HE3, New Byte() {7, 5}.Concat(Collation).Concat({CByte(0)}).ToArray()))
		Dim ack As New BinaryWriter(New MemoryStream())
		ack.Write(New Byte() {1, &H74, 0, 0, 4})
		WriteBVarChar(ack, "SQL Server stand-in")
		ack.Write(New Byte() {15, 0, 7, &HD0})
		answer.Write(Token(&HAD, Written(ack)))
		WriteDone(answer, DONE, 0, 0)
		Return Written(answer)
	End Function

	''' <summary>
	''' A text of LOGIN7 from its offset and length in characters at intAt. The password's bytes
	''' come with their halves swapped and XOR A5, and are turned back.
	''' </summary>
	Private Shared Function LoginText(ByVal message As Byte(), ByVal intAt As Integer, ByVal blnPassword As Boolean) As String
		Dim text As Byte() = message.Skip(BitConverter.ToUInt16(message, intAt)).Take(2 * BitConverter.ToUInt16(message, intAt + 2)).ToArray()
		If blnPassword Then text = text.Select(Function(b) CByte((((b Xor &HA5) And &HF) << 4) Or ((b Xor &HA5) >> 4))).ToArray()
		Return Encoding.Unicode.GetString(text)
	End Function

	''' <summary>An ERROR token with the number, class and text.</summary>
	Private Shared Sub WriteError(ByVal answer As BinaryWriter, ByVal intNumber As Integer, ByVal bytClass As Byte, ByVal strText As String)
		Dim message As New BinaryWriter(New MemoryStream())
		message.Write(intNumber)
		message.Write(New Byte() {1, bytClass})
		message.Write(CUShort(strText.Length))
		message.Write(Encoding.Unicode.GetBytes(strText))
		WriteBVarChar(message, "STANDIN")
		WriteBVarChar(message, "")
		message.Write(1)
		answer.Write(Token(&HAA, Written(message)))
	End Sub

	''' <summary>Runs SQL with its parameters and writes its rows or count, or the error.</summary>
	Private Function Execute(ByVal strSql As String, ByVal parameters As IEnumerable(Of KeyValuePair(Of String, Object)), ByVal answer As BinaryWriter, ByVal bytDone As Byte) As Boolean
		Try
			Using command As New SqliteCommand(strSql, mDatabase, mTransaction)
				For Each parameter In parameters
					command.Parameters.AddWithValue(parameter.Key, parameter.Value)
				Next
				Using reader As SqliteDataReader = command.ExecuteReader()
					If reader.FieldCount = 0 Then
						WriteDone(answer, bytDone, If(reader.RecordsAffected >= 0, DONE_COUNT, 0US), Math.Max(reader.RecordsAffected, 0))
						Return True
					End If
					' COLMETADATA: every column as a nullable NVARCHAR(4000).
					answer.Write(CByte(&H81))
					answer.Write(CUShort(reader.FieldCount))
					For intColumn As Integer = 0 To reader.FieldCount - 1
						answer.Write(0UI)
						answer.Write(1US)
						answer.Write(CByte(&HE7))
						answer.Write(8000US)
						answer.Write(Collation)
						WriteBVarChar(answer, reader.GetName(intColumn))
					Next
					Dim lngRows As Long = 0
					Do While reader.Read()
						answer.Write(CByte(&HD1))
						For intColumn As Integer = 0 To reader.FieldCount - 1
							Dim value As Object
							Try
								value = reader.GetValue(intColumn)
							Catch exDate As FormatException
								' Text in a DATETIME column that is no date to Mono.Data.Sqlite, such as
								' cLog's yyyy-MM-dd HH:mm:ss:fff, is given as it was written.
								value = reader.GetString(intColumn)
							End Try
							If value Is DBNull.Value Then
								answer.Write(&HFFFFUS)
							Else
								Dim text As Byte() = Encoding.Unicode.GetBytes(If(TypeOf value Is DateTime, CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff"), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
								answer.Write(CUShort(text.Length))
								answer.Write(text)
							End If
						Next
						lngRows += 1
					Loop
					WriteDone(answer, bytDone, DONE_COUNT, lngRows)
				End Using
			End Using
			Return True
		Catch ex As Exception
			WriteError(answer, 50000, 16, ex.Message)
			WriteDone(answer, bytDone, DONE_ERROR, 0)
			Return False
		End Try
	End Function

	''' <summary>sp_executesql (10), sp_prepexec (13) and sp_execute (12); other procedures do nothing.</summary>
	Private Function CallProcedure(ByVal request As BinaryReader) As Byte()
		SkipHeaders(request)
		Dim intProcedure As Integer = request.ReadUInt16()
		If intProcedure = &HFFFF Then
			intProcedure = request.ReadUInt16()
		Else
			request.ReadBytes(intProcedure * 2)
			intProcedure = 0
		End If
		request.ReadUInt16()
		Dim parameters As New List(Of KeyValuePair(Of String, Object))
		Do While request.BaseStream.Position < request.BaseStream.Length
			Dim strName As String = Encoding.Unicode.GetString(request.ReadBytes(request.ReadByte() * 2))
			request.ReadByte()
			parameters.Add(New KeyValuePair(Of String, Object)(strName, ReadValue(request)))
		Loop

		Dim answer As New BinaryWriter(New MemoryStream())
		Dim blnDone As Boolean = True
		Dim intHandle As Integer = 0
		Select Case intProcedure
			Case 10
				blnDone = Execute(CStr(parameters(0).Value), parameters.Skip(2), answer, DONEINPROC)
			Case 13
				intHandle = Threading.Interlocked.Increment(mLastHandle)
				mPrepared(intHandle) = CStr(parameters(2).Value)
				blnDone = Execute(mPrepared(intHandle), parameters.Skip(3), answer, DONEINPROC)
			Case 12
				blnDone = Execute(mPrepared(CInt(parameters(0).Value)), parameters.Skip(1), answer, DONEINPROC)
		End Select
		answer.Write(CByte(&H79))
		answer.Write(0)
		If intProcedure = 13 Then
			' RETURNVALUE: the prepared statement's handle, output parameter 0, as INTN(4).
			answer.Write(CByte(&HAC))
			answer.Write(0US)
			WriteBVarChar(answer, "")
			answer.Write(CByte(1))
			answer.Write(0UI)
			answer.Write(0US)
			answer.Write(New Byte() {&H26, 4, 4})
			answer.Write(intHandle)
		End If
		WriteDone(answer, DONEPROC, If(blnDone, 0US, DONE_ERROR), 0)
		Return Written(answer)
	End Function

	''' <summary>An RPC parameter's value: INTN, DATETIMN or NVARCHAR (also as PLP).</summary>
	Private Shared Function ReadValue(ByVal request As BinaryReader) As Object
		Dim bytType As Byte = request.ReadByte()
		Select Case bytType
			Case &H26, &H6F
				request.ReadByte()
				Dim data As Byte() = request.ReadBytes(request.ReadByte())
				If data.Length = 0 Then Return DBNull.Value
				If bytType = &H6F Then
					Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(BitConverter.ToUInt32(data, 4) * 10.0 / 3)
				End If
				Return If(data.Length = 8, BitConverter.ToInt64(data, 0), CLng(BitConverter.ToInt32(data.Concat(New Byte(3) {}).ToArray(), 0)))
			Case &HE7
				Dim intMaxLength As Integer = request.ReadUInt16()
				request.ReadBytes(5)
				If intMaxLength <> &HFFFF Then
					Dim intLength As Integer = request.ReadUInt16()
					Return If(intLength = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(request.ReadBytes(intLength))))
				End If
				If request.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
				Dim text As New MemoryStream()
				Do
					Dim chunk As Byte() = request.ReadBytes(CInt(request.ReadUInt32()))
					If chunk.Length = 0 Then Exit Do
					text.Write(chunk, 0, chunk.Length)
				Loop
				Return Encoding.Unicode.GetString(text.ToArray())
			Case Else
				Throw New NotSupportedException("TDS type 0x" & Hex(bytType))
		End Select
	End Function

	''' <summary>Begin (5), commit (7) and rollback (8) of a transaction, each with its ENVCHANGE.</summary>
	Private Function Transact(ByVal request As BinaryReader) As Byte()
		SkipHeaders(request)
		Dim intRequest As Integer = request.ReadUInt16()
		Dim answer As New BinaryWriter(New MemoryStream())
		Select Case intRequest
			Case 5
				mTransaction = mDatabase.BeginTransaction()
				mTransactionId += 1
				answer.Write(Token(&HE3, New Byte() {8, 8}.Concat(BitConverter.GetBytes(mTransactionId)).Concat({CByte(0)}).ToArray()))
			Case 7, 8
				If intRequest = 7 Then mTransaction.Commit() Else mTransaction.Rollback()
				mTransaction = Nothing
				answer.Write(Token(&HE3, New Byte() {If(intRequest = 7, 9, 10), 0, 8}.Concat(BitConverter.GetBytes(mTransactionId)).ToArray()))
		End Select
		WriteDone(answer, DONE, 0, 0)
		Return Written(answer)
	End Function

End Class
