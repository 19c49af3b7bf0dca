Public Class CircularBuffer
    Private buffer As Byte()()
    Private capacity As Integer
    Private slotSize As Integer
    Private head As Integer = 0
    Private tail As Integer = 0
    Private count As Integer = 0

    Public Sub New(capacity As Integer, slotSize As Integer)
        Me.capacity = capacity
        Me.slotSize = slotSize
        ' Capacity must be at least 1; with 0, Mod in Enqueue divides by zero.
        ReDim buffer(capacity - 1)
        For i = 0 To capacity - 1
            ReDim buffer(i)(0 To slotSize - 1)
        Next
    End Sub

    ' Property to get the current size of the buffer
    Public ReadOnly Property Size As Integer
        Get
            Return count
        End Get
    End Property

    ' Property to check if the buffer is empty
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return count = 0
        End Get
    End Property

    ' Property to check if the buffer is full
    Public ReadOnly Property IsFull As Boolean
        Get
            Return count = capacity
        End Get
    End Property

    ' Enqueue a new byte array into the buffer
    Public Sub Enqueue(data As Byte())
        If data.Length <> slotSize Then
            Throw New ArgumentException($"Data must be exactly {slotSize} bytes.")
        End If

        ' The caller's array is stored, not copied, so later changes to it show up here.
        buffer(tail) = data
        tail = (tail + 1) Mod capacity

        ' When full, tail just overwrote head's slot, so head moves on and count stays at
        ' capacity.
        If IsFull Then
            head = (head + 1) Mod capacity ' Overwrite the oldest record
        Else
            count += 1
        End If
    End Sub

    ' Dequeue a byte array from the buffer
    Public Function Dequeue() As Byte()
        If IsEmpty Then
            Throw New InvalidOperationException("The buffer is empty.")
        End If

        Dim result = buffer(head)
        head = (head + 1) Mod capacity
        count -= 1
        Return result
    End Function

    ' Peek at the oldest byte array without removing it
    Public Function Peek() As Byte()
        If IsEmpty Then
            Throw New InvalidOperationException("The buffer is empty.")
        End If

        Return buffer(head)
    End Function

    Public Function GetFillLevel() As Integer

        If capacity > 0 Then
            ' / yields a Double and the Integer return rounds half to even, so 1 of 8 gives 12 and
            ' 1 of 3 gives 33.
            Return (count / capacity) * 100
        Else
            Return 1
        End If

    End Function

End Class
