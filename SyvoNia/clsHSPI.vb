Imports System.Web.HttpUtility
Imports System.Text
Imports System.IO
Imports System.Net.Mail
Imports System.Xml.XPath
Imports Scheduler
Imports HomeSeerAPI
Imports System.Threading
Imports System.IO.Ports
Imports Scriban.Syntax
Imports HSCF.Communication.ScsServices.Service
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Serialization.Formatters

Namespace SyvoNia
Public Class clsComPorts
	''' <summary>
	'''  setup for serial port communications, creates threads to send and recieve data for each port
	''' </summary>
	''' <remarks></remarks>
	Private Const MAX_COM_PORTS As Integer = 100
	''' <summary>
	''' This is the synchronized wrapper around ScrComHandlerQ_real and is created in New.
	''' ScrCom.com_read enqueues received chunks into it from the monitor thread, and
	''' ScrComHandlerThreadProc dequeues them, so New must run before any port is read.
	''' </summary>
	Private Shared ScrComHandlerQ As Queue
	Private Shared ScrComObjects((MAX_COM_PORTS)) As comitems
	Private Shared ScrComHandlerQ_real As New Queue
	Private ComCheckThread, ScrComHandlerThread As Thread
	''' <summary>
	''' com_read sets this after each enqueue to wake the handler thread. Because it is auto-reset,
	''' a Set that arrives while the handler is still draining leaves it signaled, so the following
	''' WaitOne returns at once and no chunk waits unprocessed.
	''' </summary>
	Private Shared SCR_AREV As New System.Threading.AutoResetEvent(False)

	''' <summary>
	''' valid means a ScrCom object has been allocated for the slot. com_open means its SerialPort
	''' opened successfully and is not closed. CloseComPort clears only com_open, so OpenComPort can
	''' reuse the object.
	''' </summary>
	Private Structure comitems
		Dim sc As ScrCom
		Dim com_open As Boolean
		Dim valid As Boolean
	End Structure
	Private Class rcv_data
		Public databuffer() As Byte
		Public port As Integer
	End Class
	Private Class ScrCom
		Public port As Integer
		Public port_name As String
		Public config As String
		Public rsobj As Ports.SerialPort
		Public buffer As Text.StringBuilder
		''' <summary>
		''' Mode 1 splits incoming text on term before calling the script. Any other value passes
		''' each raw chunk to the script as it arrives.
		''' </summary>
		Public mode As Integer
		Public cb_script, cb_func, term As String
		Public read_thread As System.Threading.Thread
		Public read_started As Boolean
		Private ReadBusy As Boolean
		Public writeq_real As New Queue
		''' <summary>
		''' SendToComPort and SendToComPortBytes fill this queue with byte arrays. com_write drains
		''' it one array per call on the monitor thread, so reads and writes on rsobj both happen on
		''' that one thread.
		''' </summary>
		Public writeq As Queue
		Public port_closing As Boolean
		Public Sub New()
			writeq = Queue.Synchronized(writeq_real)
		End Sub
		''' <summary>
		''' This reads every byte currently available into one rcv_data chunk and hands it to the
		''' handler thread. It then writes at most one pending buffer. The returned byte count lets
		''' ComCheckThreadProc decide whether to sleep.
		''' </summary>
		Public Function com_read() As Integer
			Dim numb As Integer

			If port_closing Then Return 0
			Try
				numb = rsobj.BytesToRead
				If (numb > 0) And (Not port_closing) Then
					Dim tmp_buf((numb - 1)) As Byte
					rsobj.Read(tmp_buf, 0, numb)
					Dim rd As New rcv_data
					rd.databuffer = tmp_buf
					rd.port = port
					ScrComHandlerQ.Enqueue(rd)
					SCR_AREV.Set()
				End If
			Catch ex As Exception
				WriteMon("Error", "In COM Port read thread: " & ex.Message, "", 0, "Domotix", 0, True, 0, 0)
			End Try

			Try
				com_write()
			Catch ex As Exception
				WriteMon("Error", "In COM Port read thread, writing to COM port: " & ex.Message, "", 0, "Domotix", 0, True, 0, 0)
			End Try

			Return numb
		End Function
		Public Sub com_write()
			If (writeq.Count > 0) Then
				Dim Data() As Byte = writeq.Dequeue
				rsobj.Write(Data, 0, Data.Length)
			End If
		End Sub
	End Class
	''' <summary>
	''' The queue wrapper is created before either thread starts, because the monitor thread's
	''' com_read enqueues into it as soon as a port is open.
	''' </summary>
	Public Sub New()
		' setup for data xfer over Com ports
		ScrComHandlerQ = Queue.Synchronized(ScrComHandlerQ_real)


		' this sub and the next run indefintely
		ComCheckThread = New Thread(AddressOf ComCheckThreadProc)
		ComCheckThread.Name = "(System)_" & ThreadDate() & "_COM Port Monitor Starter"
		ComCheckThread.Start()

		ScrComHandlerThread = New Thread(AddressOf ScrComHandlerThreadProc)
		ScrComHandlerThread.Name = "(System)_" & ThreadDate() & "_COM Port Data Handler"
		ScrComHandlerThread.Start()
	End Sub

	''' <summary>
	''' This drains the queue completely, then blocks on SCR_AREV. An exception from one chunk is
	''' logged and the loop goes on with the next chunk.
	''' </summary>
	Private Sub ScrComHandlerThreadProc()
		Dim ri As rcv_data
		While (1)
			If ScrComHandlerQ.Count > 0 Then
				Do
					ri = CType(ScrComHandlerQ.Dequeue, rcv_data)
					If Not ri Is Nothing Then
						Try
							ScrComHandler(ri.port, ri.databuffer)
						Catch ex As Exception
							WriteMon("Warning", "In COM port receive handler: " & ex.Message, "", 0, "Domotix", 0, True, 0, 0)
						End Try
					End If
				Loop While (ScrComHandlerQ.Count > 0)
			Else
				SCR_AREV.WaitOne()
			End If
		End While
	End Sub

	''' <summary>
	''' Only slots with com_open set are handled, so a chunk that arrives after CloseComPort is
	''' dropped. Every chunk is also appended to sc.buffer, so GetComPortData can poll the same text
	''' that was sent to the script.
	''' </summary>
	Private Sub ScrComHandler(ByVal port As Integer, ByVal databuffer() As Byte)
		' this function handles all data that comes from the com ports (Scripting)
		Dim sc As ScrCom
		Dim i As Integer
		Dim str As String = ""
		Dim ls As String = ""
		Dim cnt As Integer

		If ScrComObjects(port).com_open Then

			sc = ScrComObjects(port).sc
			If sc Is Nothing Then Exit Sub

			Try
				If sc.mode = 1 Then
					' mode is terminator
					SyncLock sc
						sc.buffer.Append(System.Text.Encoding.Default.GetString(databuffer, 0, databuffer.Length))
						str = sc.buffer.ToString
					End SyncLock
					' If term is empty or not yet present, the text just accumulates in the buffer
					' until a later chunk completes a terminator.
					If sc.term <> "" And InStr(1, str, sc.term) <> 0 Then
						ls = str

						' This counts the complete terminated segments and keeps the text after
						' the last terminator. For example, with term vbCrLf and buffered "A" &
						' vbCrLf & "B" & vbCrLf & "C", cnt is 2, and "C" is put back into the
						' buffer to wait for its terminator.
						cnt = 0
						Do
							i = InStr(1, ls, sc.term)
							If i = 0 Then Exit Do
							ls = (Mid(ls, i + Len(sc.term)))
							cnt += 1
						Loop

						SyncLock sc
							sc.buffer.Length = 0
							sc.buffer.Append(ls)
						End SyncLock

						' The script call is built as a string of the form script("func","data").
						' Quotes in the data are doubled so they stay inside the literal, so He
						' said "hi" becomes He said ""hi"".
						For i = 1 To cnt
							ls = MidString(str, i, sc.term)

							If ls <> "" Then
								If sc.cb_script <> "" Then
									Trigger.TriggerRunScript(sc.cb_script & "(""" & sc.cb_func & """,""" & ls.Replace("""", """""") & """)", True, 1, "", True, "", "", -1, "", Nothing, 0, True)
								End If
							End If

						Next i

					End If
				Else
					If sc.cb_script <> "" Then
						SyncLock sc
							sc.buffer.Append(System.Text.Encoding.Default.GetString(databuffer, 0, databuffer.Length))
						End SyncLock
						Trigger.TriggerRunScript(sc.cb_script & "(""" & sc.cb_func & """,""" & System.Text.Encoding.Default.GetString(databuffer, 0, databuffer.Length).Replace("""", """""") & """)", True, 1, "", True, "", "", -1, "", Nothing, 0, True)

					Else
						SyncLock sc
							sc.buffer.Append(System.Text.Encoding.Default.GetString(databuffer, 0, databuffer.Length))
						End SyncLock
					End If
				End If
			Catch ex As Exception
				WriteMon("Warning", "In COM port read handler procedure: " & ex.Message, "", 0, "Domotix", 0, True, 0, 0)
			End Try

		End If
	End Sub

	''' <summary>
	''' Each pass polls all 101 slots. total_port adds one for each port with queued writes, plus
	''' the bytes read. When there is activity the loop repeats without sleeping, so busy ports are
	''' drained quickly. When open ports are idle it sleeps 10 ms. While bAnyPorts is False it
	''' sleeps 2 s.
	''' </summary>
	Private Sub ComCheckThreadProc()
		Dim p As Integer
		Dim inner_count, total_port As Integer
		Dim bAnyPorts As Boolean

		Do While (1)
			Try
				total_port = 0
				For p = 0 To MAX_COM_PORTS
					If ScrComObjects(p).com_open Then
						Try
							If Not ScrComObjects(p).sc Is Nothing Then
								If ScrComObjects(p).sc.writeq.Count > 0 Then
									total_port += 1
								End If
								inner_count = ScrComObjects(p).sc.com_read
								total_port += inner_count
							End If
							bAnyPorts = True
						Catch ex As Exception
							' may occur when ports are closed 6/13/2014
						End Try
					End If
				Next p
				If bAnyPorts = False Then
					System.Threading.Thread.Sleep(2000)
				Else
					If total_port = 0 Then
						Application.DoEvents()
						System.Threading.Thread.Sleep(10)
					End If
				End If
			Catch ex As Exception
				WriteMon("Error", "In ComCheckThreadProc: " & ex.Message, "", 0, "Domotix", 0, True, 0, 0)
			End Try
		Loop

	End Sub

	''' <summary>
	''' The function returns Nothing on success, when the port is out of range, or when no object
	''' exists. When setting the line states throws, it returns "Error: " plus the exception
	''' message.
	''' </summary>
	Public Function SetComPortRTSDTR(ByVal port As Integer, ByVal rtsval As Boolean, ByVal dtrval As Boolean)
		Try
			If port > MAX_COM_PORTS Then Return Nothing

			If Not (ScrComObjects(port).sc Is Nothing) Then
				ScrComObjects(port).sc.rsobj.RtsEnable = rtsval
				ScrComObjects(port).sc.rsobj.DtrEnable = dtrval
			End If

		Catch ex As Exception
			Return "Error: " & ex.Message
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' The count is in characters held in the receive buffer. If the port is out of range or has no
	''' ScrCom, the function returns 0; for a missing object, the exception is swallowed and the
	''' default value 0 is returned.
	''' </summary>
	Public Function GetComPortCount(ByVal port As Integer) As Integer
		If port > MAX_COM_PORTS Then Return 0
		Try
			GetComPortCount = ScrComObjects(port).sc.buffer.Length
		Catch ex As Exception
		End Try
	End Function

	''' <summary>
	''' The read and the clear happen under the same lock that ScrComHandler uses to append. A chunk
	''' therefore cannot be added between ToString and the reset and then lost. The function returns
	''' "" for a bad or unallocated port and Nothing when the buffer is empty.
	''' </summary>
	Public Function GetComPortData(ByVal port As Integer)
		Dim ls As String = ""

		If port > MAX_COM_PORTS Then Return ""
		If ScrComObjects(port).sc Is Nothing Then Return ""

		SyncLock ScrComObjects(port).sc
			If ScrComObjects(port).sc.buffer.Length > 0 Then
				ls = ScrComObjects(port).sc.buffer.ToString
				ScrComObjects(port).sc.buffer.Length = 0
			Else
				Return Nothing
			End If
		End SyncLock

		Return ls
	End Function

	''' <summary>
	''' The data is only queued here; the monitor thread writes it. The caller blocks, polling every
	''' 10 ms, until the queue is empty. After 2000 polls (about 20 s) it logs a timeout and
	''' returns, and the data stays queued.
	''' </summary>
	Public Sub SendToComPort(ByVal port As Integer, ByVal str1 As String)
		Dim sc As ScrCom
		Dim sleepcount As Integer
		If port > MAX_COM_PORTS Then
			Exit Sub
		Else
			If Not ScrComObjects(port).com_open Then
				WriteMon("Warning", "Attempt to send to COM port " & Convert.ToString(port) & ", port is not open", "", 0, "Domotix", 0, True, 0, 0)
				Exit Sub
			End If
		End If

		sc = ScrComObjects(port).sc
		If sc Is Nothing Then
			Exit Sub
		End If

		Try
			If Len(str1) > 0 Then
				' Each character becomes one byte through Asc, so the string is sent one byte per
				' character.
				Dim tmp() As Byte = StringToBytesLocal(str1)

				sc.writeq.Enqueue(tmp)
				sleepcount = 0
				Do
					Application.DoEvents()
					System.Threading.Thread.Sleep(10)
					sleepcount += 1
					If sleepcount >= 2000 Then Exit Do
				Loop While (sc.writeq.Count > 0)
				If sleepcount >= 2000 Then
					WriteMon("Warning", "Timeout waiting for COM Port write to finish", "", 0, "Domotix", 0, True, 0, 0)
				End If
			Else
				WriteMon("Warning", "No data to send to COM port " & Convert.ToString(port), "", 0, "Domotix", 0, True, 0, 0)
				Exit Sub
			End If
		Catch ex As Exception
			WriteMon("Error", "In SendToComPort: " & ex.Message, "", 0, "Domotix", 0, True, 0, 0)
		End Try
	End Sub

	''' <summary>
	''' This behaves like SendToComPort, but the caller's byte array is queued as given, with no
	''' conversion.
	''' </summary>
	Public Sub SendToComPortBytes(ByVal port As Integer, ByVal Data() As Byte)
		Dim sc As ScrCom
		Dim sleepcount As Integer
		If port > MAX_COM_PORTS Then
			Exit Sub
		Else
			If Not ScrComObjects(port).com_open Then
				WriteMon("Warning", "Attempt to send to COM port " & Convert.ToString(port) & ", port is not open", "", 0, "Domotix", 0, True, 0, 0)
				Exit Sub
			End If
		End If

		sc = ScrComObjects(port).sc
		If sc Is Nothing Then
			Exit Sub
		End If

		Try
			If Data IsNot Nothing AndAlso Data.Length > 0 Then

				sc.writeq.Enqueue(Data)
				sleepcount = 0
				Do
					Application.DoEvents()
					System.Threading.Thread.Sleep(10)
					sleepcount += 1
					If sleepcount >= 2000 Then Exit Do
				Loop While (sc.writeq.Count > 0)
				If sleepcount >= 2000 Then
					WriteMon("Warning", "Timeout waiting for COM Port write to finish", "", 0, "Domotix", 0, True, 0, 0)
				End If
			Else
				WriteMon("Warning", "No data to send to COM port " & Convert.ToString(port), "", 0, "Domotix", 0, True, 0, 0)
				Exit Sub
			End If
		Catch ex As Exception
			WriteMon("Error", "In SendToComPort: " & ex.Message, "", 0, "Domotix", 0, True, 0, 0)
		End Try
	End Sub

	Public Sub CloseComPort(ByVal port As Integer)
		Dim sc As ScrCom

		If port > MAX_COM_PORTS Then Exit Sub

		sc = ScrComObjects(port).sc
		If sc Is Nothing Then Exit Sub
		If Not ScrComObjects(port).com_open Then Exit Sub

		' port_closing is set before Close so that com_read, running on the monitor thread, stops
		' touching rsobj. Any exception raised meanwhile is swallowed by ComCheckThreadProc.
		sc.port_closing = True
		sc.rsobj.Close()

		ScrComObjects(port).com_open = False
	End Sub

	''' <summary>
	''' The function returns "" on success and error text otherwise. Config is
	''' "baud,parity,databits,stopbits". For example, "9600,n,8,1" gives 9600 baud, Parity.None, 8
	''' data bits and StopBits.One. With fewer than four fields, indexing throws, and the outer
	''' Catch returns "OpenComPort Error, ...".
	''' </summary>
	Function OpenComPort(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String, Optional ByVal term As String = vbCrLf) As String
		Dim sc As ScrCom
		Dim s() As String

		If port > MAX_COM_PORTS Then
			OpenComPort = "Invalid port number given, max number is " & MAX_COM_PORTS.ToString
			Exit Function
		End If

		If ScrComObjects(port).com_open Then
			WriteMon("Error", "In OpenComPort, port already in use", "", 0, "Domotix", 0, True, 0, 0)
			OpenComPort = "Error: Port in use"
			Exit Function
		End If

		Try
			If Not ScrComObjects(port).valid Then
				sc = New ScrCom
				ScrComObjects(port).sc = sc
				ScrComObjects(port).valid = True
			Else
				sc = ScrComObjects(port).sc
			End If

			sc.port = port
			sc.config = Config
			sc.mode = mode ' 1=terminator
			sc.cb_script = cb_script
			sc.cb_func = cb_func
			sc.term = term

			' A fresh SerialPort and buffer are created on every open, so text left from an
			' earlier session of a reused ScrCom is discarded.
			sc.rsobj = New Ports.SerialPort

			sc.buffer = New Text.StringBuilder
			' The device name comes from the port number, so port 0 opens /dev/ttyUSB0.
			sc.rsobj.PortName = "/dev/ttyUSB" & Convert.ToString(port)

			sc.port_name = "/dev/ttyUSB" & Convert.ToString(port)
			s = sc.config.Split(",")
			sc.rsobj.BaudRate = Val(s(0))
			' A parity letter or stop-bit value that matches no Case leaves the SerialPort default
			' in place.
			Select Case s(1).ToLower
				Case "n"
					sc.rsobj.Parity = Parity.None
				Case "m"
					sc.rsobj.Parity = Parity.Mark
				Case "o"
					sc.rsobj.Parity = Parity.Odd
				Case "e"
					sc.rsobj.Parity = Parity.Even
			End Select
			sc.rsobj.DataBits = Val(s(2))
			' Val returns a Double, which is why the Case 1.5 branch can match.
			Select Case Val(s(3))
				Case 0
					sc.rsobj.StopBits = StopBits.None
				Case 1
					sc.rsobj.StopBits = StopBits.One
				Case 1.5
					sc.rsobj.StopBits = StopBits.OnePointFive
				Case 2
					sc.rsobj.StopBits = StopBits.Two
			End Select

			sc.buffer.Length = 0

			' open port
			Try
				sc.rsobj.Open()
			Catch ex As Exception
				WriteMon("Error", "In OpenComPort, error opening port: " & ex.Message, "", 0, "Domotix", 0, True, 0, 0)
				' On failure the slot is reset to not valid, so the next OpenComPort allocates a
				' new ScrCom.
				sc.rsobj = Nothing
				sc = Nothing
				ScrComObjects(port).sc = Nothing
				ScrComObjects(port).valid = False
				OpenComPort = "Error: " & ex.Message
				Exit Function
			End Try

			' ComCheckThreadProc polls only slots marked open, so reading starts after this line.
			ScrComObjects(port).com_open = True
			sc.port_closing = False

		Catch ex As Exception
			WriteMon("Error", "OpenComPort: " & ex.Message, "", 0, "Domotix", 0, True, 0, 0)
			OpenComPort = "OpenComPort Error, " & ex.Message
			Exit Function
		End Try

		OpenComPort = ""
	End Function
	Private Function StringToBytesLocal(ByVal inString As String) As Byte()

		' SendToComPort checks the length first, so it never receives Nothing from here.
		If String.IsNullOrEmpty(inString) Then Return Nothing

		Dim bytes() As Byte = Nothing
		ReDim bytes(Len(inString) - 1)

		For m As Integer = 0 To Len(inString) - 1
			bytes(m) = Asc(Mid$(inString, m + 1, 1))
		Next m

		Return bytes
	End Function


End Class

''' <summary>
''' This is a serializable holder for message fields. addr_from has no initializer and stays Nothing
''' until set; the other fields start as "".
''' </summary>
<Serializable()> Class emailinfo
	Private mvaraddr_to As String = ""
	Private mvaraddr_from As String
	Private mvarsubject As String = ""
	Private mvarbody As String = ""
	Private mvarfile As String = ""
	Private mvarmcc As String = ""
	Private mvarmbcc As String = ""
	Public Property mbcc() As String
		Get
			mbcc = mvarmbcc
		End Get
		Set(ByVal value As String)
			mvarmbcc = value
		End Set
	End Property
	Public Property mcc() As String
		Get
			mcc = mvarmcc
		End Get
		Set(ByVal value As String)
			mvarmcc = value
		End Set
	End Property

	Public Property file() As String
		Get
			file = mvarfile
		End Get
		Set(ByVal value As String)
			mvarfile = value
		End Set
	End Property
	Public Property body() As String
		Get
			body = mvarbody
		End Get
		Set(ByVal value As String)
			mvarbody = value
		End Set
	End Property
	Public Property subject() As String
		Get
			subject = mvarsubject
		End Get
		Set(ByVal value As String)
			mvarsubject = value
		End Set
	End Property

	Public Property addr_from() As String
		Get
			addr_from = mvaraddr_from
		End Get
		Set(ByVal value As String)
			mvaraddr_from = value
		End Set
	End Property

	Public Property addr_to() As String
		Get
			addr_to = mvaraddr_to
		End Get
		Set(ByVal value As String)
			mvaraddr_to = value
		End Set
	End Property
End Class

End Namespace
