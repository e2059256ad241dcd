Imports System.IO

''' <summary>
''' Reads through another stream and raises ProgressChanged after each read, so the upload's
''' progress can be shown.
''' </summary>
Public Class StreamWithProgress
    Inherits Stream

    ''' <summary>
    ''' Dispose is not overridden here, so disposing this wrapper leaves the wrapped stream open,
    ''' and the caller keeps ownership of it.
    ''' </summary>
    Private ReadOnly mStream As Stream
    ''' <summary>
    ''' This is taken once in the constructor, so the wrapped stream must support Length; later
    ''' growth of the wrapped stream is not seen.
    ''' </summary>
    Private ReadOnly mLength As Long
    Private mBytesRead As Long

    Public Event ProgressChanged As EventHandler(Of ProgressChangedEventArgs)

    Public Sub New(stream As Stream)
        mStream = stream
        mLength = stream.Length
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Dim n As Integer = mStream.Read(buffer, offset, count)
        mBytesRead += n
        ' The event fires on the reading thread after every read, including the final read that
        ' returns 0, so the last value repeats: 1000 bytes read in 400-byte chunks report 400,
        ' 800, 1000, 1000.
        RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(mBytesRead, mLength))
        Return n
    End Function

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' CanSeek False, together with the throwing Seek, SetLength, Write and Position setter, makes
    ''' the wrapper forward-only and read-only.
    ''' </summary>
    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property Length As Long
        Get
            Return mLength
        End Get
    End Property
    ''' <summary>
    ''' Position counts the bytes delivered through this wrapper since construction, not the wrapped
    ''' stream's own position.
    ''' </summary>
    Public Overrides Property Position As Long
        Get
            Return mBytesRead
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property
    ''' <summary>
    ''' Nothing is ever written, so there is nothing to flush.
    ''' </summary>
    Public Overrides Sub Flush()
    End Sub
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' A percentage is BytesRead divided by Length, and Length is 0 for an empty stream, so the
    ''' handler must guard that division.
    ''' </summary>
    Public Class ProgressChangedEventArgs
        Inherits EventArgs
        Public ReadOnly BytesRead As Long
        Public ReadOnly Length As Long
        Public Sub New(bytesRead As Long, length As Long)
            Me.BytesRead = bytesRead
            Me.Length = length
        End Sub
    End Class
End Class
