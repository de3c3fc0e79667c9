' Stands in for the Windows Runtime types Windows.Storage.StorageFolder, StorageFile,
' DownloadsFolder, FileIO, CreationCollisionOption, StorageDeleteOption and FileAccessMode, working
' on this machine's file system through System.IO.
Imports System.IO
Imports System.Linq
Imports System.Threading.Tasks
Imports Windows.Storage.Streams

Namespace Windows.Storage

    Public Enum CreationCollisionOption
        GenerateUniqueName = 0
        ReplaceExisting = 1
        FailIfExists = 2
        OpenIfExists = 3
    End Enum

    Public Enum StorageDeleteOption
        [Default] = 0
        PermanentDelete = 1
    End Enum

    Public Enum FileAccessMode
        Read = 0
        ReadWrite = 1
    End Enum

    Public NotInheritable Class StorageFolder

        Private Sub New(path As String)
            Me.Path = path
        End Sub

        Public ReadOnly Property Path As String

        ''' <summary>
        ''' The folder at path; FileNotFoundException when there is none, as the Windows Runtime
        ''' throws.
        ''' </summary>
        Public Shared Function GetFolderFromPathAsync(path As String) As Task(Of StorageFolder)
            Return Task.Run(Function()
                                If Not Directory.Exists(path) Then
                                    Throw New FileNotFoundException("The system cannot find the file specified.", path)
                                End If
                                Return New StorageFolder(Global.System.IO.Path.GetFullPath(path))
                            End Function)
        End Function

        ''' <summary>
        ''' The files at the top of this folder.
        ''' </summary>
        Public Function GetFilesAsync() As Task(Of IReadOnlyList(Of StorageFile))
            Return Task.Run(Function() CType(Directory.GetFiles(Me.Path).Select(Function(f) New StorageFile(f)).ToList(), IReadOnlyList(Of StorageFile)))
        End Function

    End Class

    Public NotInheritable Class StorageFile

        Friend Sub New(path As String)
            Me.Path = path
        End Sub

        Public ReadOnly Property Path As String

        Public ReadOnly Property Name As String
            Get
                Return Global.System.IO.Path.GetFileName(Me.Path)
            End Get
        End Property

        ''' <summary>
        ''' The extension with its dot, e.g. ".ofx"; empty when the name has none.
        ''' </summary>
        Public ReadOnly Property FileType As String
            Get
                Return Global.System.IO.Path.GetExtension(Me.Path)
            End Get
        End Property

        ''' <summary>
        ''' The file at path; FileNotFoundException when there is none, as the Windows Runtime
        ''' throws.
        ''' </summary>
        Public Shared Function GetFileFromPathAsync(path As String) As Task(Of StorageFile)
            Return Task.Run(Function()
                                If Not File.Exists(path) Then
                                    Throw New FileNotFoundException("The system cannot find the file specified.", path)
                                End If
                                Return New StorageFile(Global.System.IO.Path.GetFullPath(path))
                            End Function)
        End Function

        ''' <summary>
        ''' Deletes the file. There is no recycle bin here, so Default deletes it for good as
        ''' PermanentDelete does.
        ''' </summary>
        Public Function DeleteAsync(deleteOption As StorageDeleteOption) As Task
            Return Task.Run(Sub() File.Delete(Me.Path))
        End Function

        ''' <summary>
        ''' Opens the file for reading, or for reading and writing from its start.
        ''' </summary>
        Public Function OpenAsync(accessMode As FileAccessMode) As Task(Of FileRandomAccessStream)
            Return Task.Run(Function() New FileRandomAccessStream(Me.Path, accessMode))
        End Function

    End Class

    Public NotInheritable Class DownloadsFolder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates desiredName in %USERPROFILE%\Downloads (made when missing). GenerateUniqueName
        ''' numbers a taken name as Windows does: "name (2).ext", "name (3).ext", ...
        ''' </summary>
        Public Shared Function CreateFileAsync(desiredName As String, collisionOption As CreationCollisionOption) As Task(Of StorageFile)
            Return Task.Run(Function()
                                Dim folder As String = Path.Combine(Environment.ExpandEnvironmentVariables("%USERPROFILE%"), "Downloads")
                                Directory.CreateDirectory(folder)
                                Dim target As String = Path.Combine(folder, desiredName)
                                Dim mode As FileMode
                                Select Case collisionOption
                                    Case CreationCollisionOption.GenerateUniqueName
                                        Dim number As Integer = 1
                                        While File.Exists(target) OrElse Directory.Exists(target)
                                            number += 1
                                            target = Path.Combine(folder, $"{Path.GetFileNameWithoutExtension(desiredName)} ({number}){Path.GetExtension(desiredName)}")
                                        End While
                                        mode = FileMode.CreateNew
                                    Case CreationCollisionOption.ReplaceExisting
                                        mode = FileMode.Create
                                    Case CreationCollisionOption.OpenIfExists
                                        mode = FileMode.OpenOrCreate
                                    Case Else
                                        mode = FileMode.CreateNew
                                End Select
                                Using New FileStream(target, mode, FileAccess.Write)
                                End Using
                                Return New StorageFile(target)
                            End Function)
        End Function

    End Class

    Public NotInheritable Class FileIO

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Replaces the file's content with contents, in UTF-8 without a byte order mark.
        ''' </summary>
        Public Shared Function WriteTextAsync(file As StorageFile, contents As String) As Task
            Return Task.Run(Sub() Global.System.IO.File.WriteAllText(file.Path, contents))
        End Function

    End Class

End Namespace
