' Accumulates bytes in a growable array and lets callers consume them from the front. The Append
' overloads write after the filled count and enlarge the array first when needed. ReadByte and
' Remove shift the remaining bytes down to index 0, and ToByteArray copies out only the filled
' part.
Option Explicit On
Option Infer Off
Option Strict On

Public Class ByteArrayBuilder
    Private Const GROW_SIZE As Integer = 1024 '2kb or 4kb would probably be better

    Private m_abytBuffer() As Byte
    ''' <summary>
    ''' Count of valid bytes at the start of m_abytBuffer; array slots beyond it are spare capacity.
    ''' </summary>
    Private m_intFullness As Integer

    Public Sub New()
        Me.m_abytBuffer = New Byte(GROW_SIZE - 1) {}
    End Sub

    Public ReadOnly Property Length As Integer
        Get
            Return Me.m_intFullness
        End Get
    End Property

    Public Sub Clear()
        ' Shrinks the array back to its starting capacity as well as resetting the count.
        ReDim Me.m_abytBuffer(GROW_SIZE - 1)
        Me.m_intFullness = 0
    End Sub

    Public Sub Append(abytData() As Byte)
        Dim intNewLength As Integer = Me.m_intFullness + abytData.Length
        ' Capacity is rounded up to a multiple of GROW_SIZE: with 1000 bytes held and 100
        ' appended, 1100 / 1024 rounds up to 2, giving 2048 slots, and ReDim Preserve keeps the
        ' bytes already held.
        If intNewLength > Me.m_abytBuffer.Length Then
            'Redim buffer
            Dim intNewSize As Integer = CInt(Math.Ceiling(intNewLength / GROW_SIZE) * GROW_SIZE)
            ReDim Preserve Me.m_abytBuffer(intNewSize - 1)
        End If
        Array.Copy(abytData, 0, Me.m_abytBuffer, Me.m_intFullness, abytData.Length)
        Me.m_intFullness = intNewLength
    End Sub

    Public Sub Append(bytValue As Byte)
        Dim intNewLength As Integer = Me.m_intFullness + 1
        If intNewLength > Me.m_abytBuffer.Length Then
            'Redim buffer
            Dim intNewSize As Integer = CInt(Math.Ceiling(intNewLength / GROW_SIZE) * GROW_SIZE)
            ReDim Preserve Me.m_abytBuffer(intNewSize - 1)
        End If
        Me.m_abytBuffer(Me.m_intFullness) = bytValue
        Me.m_intFullness = intNewLength
    End Sub

    Public Sub Append(abytData() As Byte, intOffset As Integer, intLength As Integer)
        Dim intNewLength As Integer = Me.m_intFullness + intLength
        If intNewLength > Me.m_abytBuffer.Length Then
            'Redim buffer
            Dim intNewSize As Integer = CInt(Math.Ceiling(intNewLength / GROW_SIZE) * GROW_SIZE)
            ReDim Preserve Me.m_abytBuffer(intNewSize - 1)
        End If
        Array.Copy(abytData, intOffset, Me.m_abytBuffer, Me.m_intFullness, intLength)
        Me.m_intFullness = intNewLength
    End Sub

    Public Function ReadByte() As Integer
        ' Returning Integer lets -1 mean empty while real bytes come back as 0 to 255.
        If Me.m_intFullness <= 0 Then Return -1
        Dim bytValue As Byte = Me.m_abytBuffer(0)
        Array.Copy(Me.m_abytBuffer, 1, Me.m_abytBuffer, 0, Me.m_intFullness - 1)
        Me.m_intFullness -= 1
        Return bytValue
    End Function

    Public Sub Remove(intLength As Integer)
        ' Drops the first intLength bytes by moving the rest to the front.
        Array.Copy(Me.m_abytBuffer, intLength, Me.m_abytBuffer, 0, Me.m_intFullness - intLength)
        Me.m_intFullness -= intLength
    End Sub

    Public Function ToByteArray() As Byte()
        ' When Length is 0 the upper bound is -1, which declares an empty array.
        Dim abytResult(Me.m_intFullness - 1) As Byte
        Array.Copy(Me.m_abytBuffer, abytResult, Me.m_intFullness)
        Return abytResult
    End Function

End Class
