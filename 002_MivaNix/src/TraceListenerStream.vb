' Exposes a trace listener as a write-only, non-seekable stream. Each Write decodes the given
' bytes with Encoding, UTF-8 unless changed, and passes the text to the listener's Write. Flush
' forwards to the listener's Flush. Dispose disposes the listener and clears the reference, after
' which Write, Flush and BaseTraceListener throw ObjectDisposedException.
Imports System.IO

''' <summary>
''' Provides a stream for trace listeners.
''' </summary>
Public Class TraceListenerStream
    Inherits Stream

    Private pEncoding As Text.Encoding = System.Text.Encoding.UTF8
    Private pBaseTraceListener As TraceListener

    ''' <summary>
    ''' Nothing is not rejected here. With Nothing, Write and Flush throw ObjectDisposedException as
    ''' if the stream were disposed.
    ''' </summary>
    Public Sub New(traceListener As TraceListener)
        pBaseTraceListener = traceListener
    End Sub
    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Property Encoding() As Text.Encoding
        Get
            Return pEncoding
        End Get
        Set(value As Text.Encoding)
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            Else
                pEncoding = value
            End If
        End Set
    End Property
    Public Overrides Sub Flush()
        If pBaseTraceListener Is Nothing Then
            Throw New ObjectDisposedException("TraceListenerStream")
        Else
            pBaseTraceListener.Flush()
        End If
    End Sub
    Public Overrides ReadOnly Property Length() As Long
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides Property Position() As Long
        Get
            Throw New NotSupportedException
        End Get
        Set(value As Long)
            Throw New NotSupportedException
        End Set
    End Property
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Throw New NotSupportedException
    End Function
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException
    End Function
    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException
    End Sub
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        If pBaseTraceListener Is Nothing Then
            Throw New ObjectDisposedException("TraceListenerStream")
        Else
            ' Each call is decoded on its own, so callers should pass whole characters. With
            ' UTF-8, the two bytes of é sent in separate calls decode as two replacement
            ' characters.
            pBaseTraceListener.Write(pEncoding.GetString(buffer, offset, count))
        End If
    End Sub
    Protected ReadOnly Property BaseTraceListener() As TraceListener
        Get
            If pBaseTraceListener Is Nothing Then
                Throw New ObjectDisposedException("TraceListenerStream")
            Else
                Return pBaseTraceListener
            End If
        End Get
    End Property
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The stream owns the listener and disposes it only once, because the field is cleared
        ' afterwards.
        If disposing AndAlso pBaseTraceListener IsNot Nothing Then
            pBaseTraceListener.Dispose()
            pBaseTraceListener = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
