Imports System.Collections.ObjectModel
Imports System.IO

''' <summary>
''' Provides functionality for synchronizing multiple streams.
''' </summary>
''' <remarks>
''' The CopyStream is a decorator which accepts one input stream and one or more
''' output streams. Whatever is written to the CopyStream will be written to all 
''' output streams. This enables multiple streams to be written/read parallel/sequential.
''' 
''' Some features are a bit odd as a result of this. For example: WriteTimeout will return the
''' smallest writeTimeout of all output streams. This makes sure that this value is save to
''' all output streams. However setting the WriteTimeout will actually set all output streams,
''' to the same value.
''' 
''' Another example is reading. Only if an input stream is provided can you read from the 
''' CopyStream. If you don't provide a input stream, but only output streams, then read
''' throws a NotSupportedException.
''' 
''' If you want to parallel read from multiple streams, then you can for example do the following:
''' (Thread 1) data = input.Read(); output.Write(data);
''' (Thread 2) data = output.Read(); input.Write(data); 
''' </remarks>
Public Class CopyStream
    Inherits Stream
    ''' <summary>
    ''' Streams that position, length, seek and dispose act on: the input first, then the outputs.
    ''' With no input, or with the input already among the outputs, this is the outputs array
    ''' itself, so the input is not handled twice.
    ''' </summary>
    Private streams As Stream()
    Private pInputStream As Stream
    Private pOutputStreams As ReadOnlyCollection(Of Stream)
    Public Sub New(inputStream As Stream, ParamArray outputStreams As Stream())
        'check arguments and set fields
        If outputStreams IsNot Nothing Then
            ' A null entry is rejected, but a null array counts as no outputs. With no outputs
            ' CanWrite is still true and writes go nowhere.
            If Array.Exists(outputStreams, Function(i) i Is Nothing) Then
                Throw New ArgumentNullException("outputStreams")
            End If
        Else
            outputStreams = New Stream(-1) {}
        End If
        pInputStream = inputStream
        pOutputStreams = Array.AsReadOnly(outputStreams)

        'set streams
        If inputStream Is Nothing OrElse Array.Exists(outputStreams, Function(i) i Is inputStream) Then
            'if the outputStreams contain the inputStream, then don't create a complete new array
            streams = outputStreams
        Else
            'if the outputStreams do not contain the inputStream, then create a complete new array and concat both
            streams = New Stream(outputStreams.Length) {}
            ' The input goes first, so Length and Position use it as the value to compare against,
            ' and Seek returns the last output's position.
            streams(0) = inputStream
            outputStreams.CopyTo(streams, 1)
        End If
    End Sub
    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            Return pInputStream IsNot Nothing AndAlso pInputStream.CanRead
        End Get
    End Property
    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            'return true if supported by all streams
            Return Array.TrueForAll(Of Stream)(streams, Function(i) i.CanSeek)
        End Get
    End Property
    ''' <summary>
    ''' True if any single stream can time out, so the timeout properties below must cope with
    ''' streams that cannot.
    ''' </summary>
    Public Overrides ReadOnly Property CanTimeout() As Boolean
        Get
            'return true if supported by at least one stream
            Return Array.Exists(Of Stream)(streams, Function(i) i.CanTimeout)
        End Get
    End Property
    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            'return true if supported by all output streams
            Return pOutputStreams.All(Function(i) i.CanWrite)
        End Get
    End Property
    Public Overrides Property ReadTimeout() As Integer
        Get
            If CanTimeout = False Then
                Throw New InvalidOperationException
            ElseIf pInputStream IsNot Nothing AndAlso pInputStream.CanTimeout Then
                Return pInputStream.ReadTimeout
                'no input stream or no read timeout support
            Else
                ' Means no limit when only outputs support timeouts. The setter then changes
                ' nothing.
                Return Integer.MaxValue
            End If
        End Get
        Set(value As Integer)
            If CanTimeout = False Then
                Throw New InvalidOperationException
            ElseIf pInputStream IsNot Nothing AndAlso pInputStream.CanTimeout Then
                pInputStream.ReadTimeout = value
            End If
        End Set
    End Property
    Public Overrides Property WriteTimeout() As Integer
        Get
            If CanTimeout = False Then
                Throw New InvalidOperationException
            Else
                ' Smallest timeout among the outputs that support one. For example, outputs at 500
                ' and 2000 plus one without timeouts give 500. If no output supports timeouts, the
                ' result is Integer.MaxValue.
                Return pOutputStreams.Aggregate(Integer.MaxValue, Function(min, i) If(i.CanTimeout, Math.Min(min, i.WriteTimeout), min))
            End If
        End Get
        Set(value As Integer)
            If CanTimeout = False Then
                Throw New InvalidOperationException
            Else
                For Each i In pOutputStreams
                    If i.CanTimeout Then i.WriteTimeout = value
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' All streams must report the same length. For example, input 10 and output 10 give 10, while
    ''' 10 and 12 throw. Having no streams at all also throws.
    ''' </summary>
    Public Overrides ReadOnly Property Length() As Long
        Get
            'get length of first stream
            Dim first = True
            Dim streamLength As Long
            For Each i In streams
                If first Then
                    'store value
                    streamLength = i.Length
                    first = False
                End If
                'check if value matches
                If streamLength <> i.Length Then
                    Throw New InvalidOperationException
                End If
            Next
            If first Then
                Throw New InvalidOperationException
            Else
                Return streamLength
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same rule as Length: every stream must be at the same position, and having no streams
    ''' throws.
    ''' </summary>
    Public Overrides Property Position() As Long
        Get
            'get position of first stream
            Dim first = True
            Dim streamPosition As Long
            For Each i In streams
                If first Then
                    'store value
                    streamPosition = i.Position
                    first = False
                End If
                'check if value matches
                If streamPosition <> i.Position Then
                    Throw New InvalidOperationException
                End If
            Next
            If first Then
                Throw New InvalidOperationException
            Else
                Return streamPosition
            End If
        End Get
        Set(value As Long)
            If CanSeek = False Then
                Throw New NotSupportedException
            Else
                'set position of all streams
                For Each i In streams
                    i.Position = value
                Next
            End If
        End Set
    End Property
    Public Overrides Sub Flush()
        'flush all output streams
        For Each i In pOutputStreams
            ' Only outputs are flushed; the input is left as it is.
            i.Flush()
        Next
    End Sub
    ''' <summary>
    ''' Reads only the input. Nothing read here is copied to the outputs.
    ''' </summary>
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        If pInputStream Is Nothing Then
            Throw New NotSupportedException
        Else
            'read from input stream
            'can be written to output stream by a derived class
            Return pInputStream.Read(buffer, offset, count)
        End If
    End Function
    Public Overrides Function ReadByte() As Integer
        If pInputStream Is Nothing Then
            Throw New NotSupportedException
        Else
            Return pInputStream.ReadByte()
        End If
    End Function
    ''' <summary>
    ''' Every stream gets the same offset and origin, so streams at different positions stay apart
    ''' after a SeekOrigin.Current seek.
    ''' </summary>
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        If CanSeek = False Then
            Throw New NotSupportedException
        Else
            'seek all streams
            Dim lastPosition As Long
            For Each i In streams
                lastPosition = i.Seek(offset, origin)
            Next
            'Return last read position
            Return lastPosition
        End If
    End Function
    Public Overrides Sub SetLength(value As Long)
        If CanSeek = False Then
            Throw New NotSupportedException
        Else
            'set length of all streams
            For Each i In streams
                i.SetLength(value)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Outputs are written in order. If one throws, the earlier ones already hold the data and the
    ''' later ones do not. An output listed twice receives the data twice.
    ''' </summary>
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        If CanWrite = False Then
            Throw New NotSupportedException
        Else
            'write to all output streams
            For Each i In pOutputStreams
                i.Write(buffer, offset, count)
            Next
        End If
    End Sub
    Public Overrides Sub WriteByte(value As Byte)
        If CanWrite = False Then
            Throw New NotSupportedException
        Else
            For Each i In pOutputStreams
                i.WriteByte(value)
            Next
        End If
    End Sub
    Protected ReadOnly Property InputStream As Stream
        Get
            Return pInputStream
        End Get
    End Property
    Protected ReadOnly Property OutputStreams As ReadOnlyCollection(Of Stream)
        Get
            Return pOutputStreams
        End Get
    End Property
    ''' <summary>
    ''' The CopyStream owns every stream passed in and disposes the input as well as all outputs.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            For Each i In streams
                i.Dispose()
            Next
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
