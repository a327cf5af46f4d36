Option Explicit On
Option Infer Off
Option Strict On

Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Buffer that allows cross-thread comm
''' This class is thread-safe.
''' </summary>
Public Class CrossThreadBuffer
    Implements IDisposable

#Region "Fields"

    ''' <summary>
    ''' Auto-reset, so one Set wakes one waiting read.
    ''' </summary>
    Private m_areDataReady As AutoResetEvent = New AutoResetEvent(False) 'Set when data is ready
    Private m_cqQueue As New ConcurrentQueue(Of Byte())      'Thread-safe queue
    Private m_abytReadBuffer() As Byte      'Buffer of data in current pending chunk
    Private m_intReadPos As Integer         'Position in buffer to read next
    Private m_blnDisposed As Boolean

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Is any data available to read?
    ''' </summary>
    Public ReadOnly Property DataAvailable As Boolean
        Get
            ' A queued zero-length chunk counts as available even though Read copies nothing
            ' from it.
            Return (m_abytReadBuffer IsNot Nothing AndAlso m_abytReadBuffer.Length > m_intReadPos) OrElse m_cqQueue.Count > 0
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New()


    End Sub

#End Region

#Region "Accessible methods"

    ''' <summary>
    ''' Write a chunk of data to the buffer.
    ''' No copy is made, so this buffer must not be manipulated after this call
    ''' </summary>
    ''' <param name="abytData">Chunk of data to write</param>
    Public Sub Write(abytData() As Byte)
        ' The array is queued as it is; the caller must not change it afterwards.
        m_cqQueue.Enqueue(abytData)
        m_areDataReady.Set()
    End Sub

    ''' <summary>
    ''' Read a number of bytes from the buffer.
    ''' </summary>
    ''' <param name="abytBuffer">Buffer to store received data</param>
    ''' <param name="intOffset">Offset in receive buffer</param>
    ''' <param name="intLength">Maximum number of bytes to read</param>
    ''' <param name="intTimeoutMs">Number of milliseconds to wait for data if none is immediately available</param>
    ''' <returns>Number of bytes copied into the receive buffer</returns>
    Public Function Read(abytBuffer() As Byte, intOffset As Integer, intLength As Integer, Optional intTimeoutMs As Integer = 0) As Integer
        Dim intBytesCopied As Integer
        ' Loops until intLength bytes are copied or a wait times out, so it may return fewer.
        ' An intLength of 0 returns 0 without touching the queue.
        While intBytesCopied < intLength
            'Do we have a current read buffer? If so, does it have any fresh data?
            If m_abytReadBuffer Is Nothing OrElse m_intReadPos >= m_abytReadBuffer.Length Then
                'No. Discard and try for another
                m_abytReadBuffer = Nothing
                m_intReadPos = 0
                ' Resetting before TryDequeue means a Write that lands between a failed
                ' dequeue and the wait sets the event again, so that chunk is not missed.
                m_areDataReady.Reset()  'We are about to check for all our data being read, so can reset the flag
                While m_abytReadBuffer Is Nothing
                    ' A timeout of 0 returns at once with what was copied. The timeout applies
                    ' to each empty wait, so the total wait can exceed intTimeoutMs.
                    If Not m_cqQueue.TryDequeue(m_abytReadBuffer) AndAlso Not m_areDataReady.WaitOne(intTimeoutMs) Then
                        Return intBytesCopied
                    End If
                End While
            End If

            'Copy data from buffer to output
            Dim intBytesThisPass As Integer = Math.Min(m_abytReadBuffer.Length - m_intReadPos, intLength - intBytesCopied)
            Array.Copy(m_abytReadBuffer, m_intReadPos, abytBuffer, intOffset + intBytesCopied, intBytesThisPass)
            m_intReadPos += intBytesThisPass
            intBytesCopied += intBytesThisPass
            If m_intReadPos >= m_abytReadBuffer.Length Then
                'We used all the data, so get a new buffer next time
                m_abytReadBuffer = Nothing
                m_intReadPos = 0
                m_areDataReady.Reset()  'We are about to check for all our data being read, so can reset the flag
            End If
        End While
        Return intBytesCopied
    End Function

    ''' <summary>
    ''' Write a number of bytes to the buffer
    ''' </summary>
    ''' <param name="abytBuffer">Buffer with bytes to write</param>
    ''' <param name="intOffset">Offset in send buffer</param>
    ''' <param name="intLength">Length to send</param>
    Public Sub Write(abytBuffer() As Byte, intOffset As Integer, intLength As Integer)
        ' Copies the data, so the caller may reuse its buffer afterwards.
        Dim abytBufferCopy() As Byte = New Byte(intLength - 1) {}
        Array.Copy(abytBuffer, intOffset, abytBufferCopy, 0, intLength)
        m_cqQueue.Enqueue(abytBufferCopy)
        m_areDataReady.Set()
    End Sub

#End Region

#Region "Dispose pattern"

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            If disposing Then
                ' After Dispose, Write and Read throw NullReferenceException.
                m_cqQueue = Nothing
                m_areDataReady?.Dispose()
                m_areDataReady = Nothing
            End If

            m_blnDisposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
