Imports System.IO
Imports System.IO.Pipes
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Client end of a local named pipe. A continuous async read copies incoming bytes into a
''' CrossThreadBuffer for ReadByte to consume. Write blocks until the write completes or times out.
''' </summary>
Public Class NamedPipeClient
	Implements IDisposable

#Region "Private Constants"
	Private Const READ_BUFFER_SIZE As Integer = 1024
#End Region

#Region "Private Member Variables"
	Private m_strName As String
	Private m_npcsPipe As NamedPipeClientStream
	Private m_ctbReceiveBuffer As CrossThreadBuffer
	Private m_areWriteCompleted As New AutoResetEvent(False)
	Private m_areDataReady As New AutoResetEvent(False)
	Private m_acWriteCallback As AsyncCallback
	Private m_acReadCallback As AsyncCallback
	Private m_abytBuffer(0 To READ_BUFFER_SIZE - 1) As Byte
	Private m_blnConnected As Boolean
	Private m_blnDisposed As Boolean
#End Region

#Region "Public Events"
	Public Event Disconnected As EventHandler
#End Region

#Region "Public Properties"
	Public ReadOnly Property Connected As Boolean
		Get
			Return m_blnConnected
		End Get
	End Property
#End Region

#Region "Constructor"
	Public Sub New(strName As String)
		m_strName = strName
	End Sub
#End Region

#Region "Public Methods"
	Public Sub Connect(intTimeoutMs As Integer)

		' Create pipe stream
		m_npcsPipe = New NamedPipeClientStream(".", m_strName, PipeDirection.InOut, PipeOptions.Asynchronous)

		' Connect pipe stream
		Try
			' If the connect fails, the stream is disposed and cleared before rethrowing.
			' Connected then stays False and a later Connect can try again.
			m_npcsPipe.Connect(intTimeoutMs)

		Catch ex As Exception
			m_npcsPipe.Dispose()
			m_npcsPipe = Nothing
			Throw
		End Try

		' Create receive buffer
		m_ctbReceiveBuffer = New CrossThreadBuffer()

		' Complete initialization
		m_acWriteCallback = AddressOf OnWrite
		' The first read is started before Connected becomes True, so data sent right after
		' connecting is already being collected.
		m_acReadCallback = AddressOf OnRead

		' Start read operation
		m_npcsPipe.BeginRead(m_abytBuffer, 0, READ_BUFFER_SIZE, m_acReadCallback, m_npcsPipe)

		' Set connected state
		m_blnConnected = True

	End Sub

	Public Sub Disconnect()

		' Clear connected state
		m_blnConnected = False

		If m_npcsPipe IsNot Nothing Then
			If m_npcsPipe?.IsConnected Then m_npcsPipe?.Close()

			' Dispose of pipe
			m_npcsPipe?.Dispose()
			m_npcsPipe = Nothing
		End If

	End Sub

	''' <summary>
	''' Requires a successful Connect, because m_npcsPipe is used without a check. WaitOne(0) clears
	''' a signal left by an earlier write that finished after its timeout, so the wait below covers
	''' only this write.
	''' </summary>
	Public Sub Write(abytData As Byte(), intOffset As Integer, intLength As Integer, intTimeoutMs As Integer)

		' Clear write completed event
		m_areWriteCompleted.WaitOne(0)

		' Send command to pipe
		m_npcsPipe.BeginWrite(abytData, intOffset, intLength, m_acWriteCallback, m_npcsPipe)

		' Wait for write to complete
		If Not m_areWriteCompleted.WaitOne(intTimeoutMs) Then
			' On timeout the pipe is torn down and Disconnected is raised before the exception
			' reaches the caller.
			Disconnect()
			RaiseEvent Disconnected(Me, EventArgs.Empty)
			Throw New TimeoutException("Timeout writing data")
		End If

	End Sub

	''' <summary>
	''' Requires a connection, because the receive buffer exists only after Connect. Returns one
	''' byte, or throws TimeoutException if none arrives within intTimeoutMs.
	''' </summary>
	Public Function ReadByte(intTimeoutMs As Integer) As Byte

		' Allocate buffer
		Dim abytBuffer(0) As Byte

		' Read data from buffer
		If m_ctbReceiveBuffer.Read(abytBuffer, 0, abytBuffer.Length, intTimeoutMs) < abytBuffer.Length Then
			Throw New TimeoutException("Timeout reading data")
		End If

		' Return value
		Return abytBuffer(0)

	End Function
#End Region

#Region "Private Methods"
	Private Sub OnWrite(ar As IAsyncResult)

		' Get named pipe from pipe stream
		Dim npcsPipe As NamedPipeClientStream = TryCast(ar.AsyncState, NamedPipeClientStream)

		' The event is set even when EndWrite throws, so Write sees a failed write as completed
		' rather than timing out.
		Try
			' Complete async write operation
			npcsPipe.EndWrite(ar)

		Catch
		Finally
			' Signal write completed
			m_areWriteCompleted.Set()
		End Try

	End Sub

	''' <summary>
	''' m_abytBuffer is shared by every read. Its data must be copied into m_ctbReceiveBuffer before
	''' the next BeginRead in Finally reuses it.
	''' </summary>
	Private Sub OnRead(ar As IAsyncResult)

		' Get named pipe from pipe stream
		Dim npcsPipe As NamedPipeClientStream = TryCast(ar.AsyncState, NamedPipeClientStream)

		If npcsPipe IsNot Nothing Then
			Try
				' EndRead returns 0 when the server closes its end. That case is sent into the
				' Catch so it takes the same path as a read failure.
				Dim intLength As Integer

				' Complete read operation
				intLength = npcsPipe.EndRead(ar)

				' Check for pipe close
				If intLength = 0 Then Throw New Exception

				' Process data
				m_ctbReceiveBuffer.Write(m_abytBuffer, 0, intLength)

				' Signal data available
				m_areDataReady.Set()

			Catch
				' Assume pipe has been closed, so disconnect, unless the caller's Disconnect ended
				' this read, or a Disconnect and Connect have already replaced its pipe.
				If m_blnConnected AndAlso npcsPipe Is m_npcsPipe Then
					Disconnect()
					RaiseEvent Disconnected(Me, EventArgs.Empty)
				End If

				' Clear pipe from pipe stream so we will not start another read operation.
				' This is done because the shutdown process for the pipe could be already 
				' under way when this thread executes, in which case any further attempts
				' to access the pipe stream will throw exceptions.
				npcsPipe = Nothing

			Finally
				' Start another read operation
				If npcsPipe IsNot Nothing Then npcsPipe.BeginRead(m_abytBuffer, 0, READ_BUFFER_SIZE, m_acReadCallback, npcsPipe)
			End Try
		End If

	End Sub
#End Region

#Region "IDisposable Implementation"
	''' <summary>
	''' Disconnect runs before the events are disposed, so the pipe is closed first.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not m_blnDisposed Then
			If disposing Then
				Disconnect()

				' The receive buffer is kept until here, so bytes received before a disconnect
				' can still be read.
				m_ctbReceiveBuffer?.Dispose()
				m_ctbReceiveBuffer = Nothing

				m_areDataReady?.Dispose()
				m_areDataReady = Nothing

				m_areWriteCompleted?.Dispose()
				m_areWriteCompleted = Nothing
			End If

			m_blnDisposed = True
		End If
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
