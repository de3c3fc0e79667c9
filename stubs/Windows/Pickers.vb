' Stands in for the Windows Runtime types Windows.Storage.Pickers.FolderPicker and PickerLocationId.
' No picker window is shown: the picker hands back the folder a test has chosen with SetTestFolder,
' else Nothing, as a cancelled picker does.
Imports System.Collections.Generic
Imports System.Threading.Tasks

Namespace Windows.Storage.Pickers

    Public Enum PickerLocationId
        DocumentsLibrary = 0
    End Enum

    Public NotInheritable Class FolderPicker
        Implements IInitializeWithWindow

        Private Shared testFolder As String

        Public Property SuggestedStartLocation As PickerLocationId

        Public ReadOnly Property FileTypeFilter As IList(Of String) = New List(Of String)()

        ''' <summary>
        ''' Does nothing: no picker window is shown here, so there is nothing to own.
        ''' </summary>
        Public Sub Initialize(hwnd As IntPtr) Implements IInitializeWithWindow.Initialize
        End Sub

        ''' <summary>
        ''' The folder set by SetTestFolder, or Nothing (cancelled) when none is set.
        ''' </summary>
        Public Function PickSingleFolderAsync() As Task(Of StorageFolder)
            If testFolder Is Nothing Then
                Return Task.FromResult(Of StorageFolder)(Nothing)
            End If
            Return StorageFolder.GetFolderFromPathAsync(testFolder)
        End Function

        ''' <summary>
        ''' For tests only: every picker from now on returns the folder at path, as if the user had
        ''' chosen it; Nothing makes them return Nothing, as a cancelled picker does.
        ''' </summary>
        Public Shared Sub SetTestFolder(path As String)
            testFolder = path
        End Sub

    End Class

End Namespace
