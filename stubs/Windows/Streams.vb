' Stands in for the Windows Runtime type Windows.Storage.Streams.FileRandomAccessStream (what
' StorageFile.OpenAsync returns) together with the AsStreamForWrite extension that turns it into a
' System.IO.Stream; here it wraps a FileStream.
Imports System.IO
Imports Windows.Storage

Namespace Windows.Storage.Streams

    Public NotInheritable Class FileRandomAccessStream
        Implements IDisposable

        Private ReadOnly stream As FileStream

        Friend Sub New(path As String, accessMode As FileAccessMode)
            Me.stream = New FileStream(path, FileMode.Open, If(accessMode = FileAccessMode.ReadWrite, FileAccess.ReadWrite, FileAccess.Read))
        End Sub

        ''' <summary>
        ''' The file's stream; writes go to the file, from its start.
        ''' </summary>
        Public Function AsStreamForWrite() As Stream
            Return Me.stream
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.stream.Dispose()
        End Sub

    End Class

End Namespace
