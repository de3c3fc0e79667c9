' Stands in for the Windows Runtime types Windows.Storage.Pickers.FolderPicker and PickerLocationId.
' The picker is a Windows Forms FolderBrowserDialog. Called on a UI thread, it is shown there; called
' on any other thread, whose UI thread may be blocked waiting for it, it is shown on a thread of its
' own (Mono's X11 driver hangs when two threads take window messages while the dialog scrolls).
Imports System.Collections.Generic
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms

Namespace Windows.Storage.Pickers

    Public Enum PickerLocationId
        DocumentsLibrary = 0
    End Enum

    Public NotInheritable Class FolderPicker
        Implements IInitializeWithWindow

        Public Property SuggestedStartLocation As PickerLocationId

        Public ReadOnly Property FileTypeFilter As IList(Of String) = New List(Of String)()

        ''' <summary>
        ''' Does nothing: the dialog may run on a thread of its own, where the caller's window can't
        ''' own it.
        ''' </summary>
        Public Sub Initialize(hwnd As IntPtr) Implements IInitializeWithWindow.Initialize
        End Sub

        ''' <summary>
        ''' Shows a folder dialog that starts in Documents; the task gives the folder chosen, or
        ''' Nothing when the dialog is cancelled.
        ''' </summary>
        Public Function PickSingleFolderAsync() As Task(Of StorageFolder)
            If TypeOf SynchronizationContext.Current Is WindowsFormsSynchronizationContext Then
                Return Pick()
            End If
            Dim shown As New TaskCompletionSource(Of Task(Of StorageFolder))()
            Dim dialogThread As New Thread(Sub() shown.SetResult(Pick())) With {.IsBackground = True}
            dialogThread.SetApartmentState(ApartmentState.STA)
            dialogThread.Start()
            Return shown.Task.Unwrap()
        End Function

        Private Function Pick() As Task(Of StorageFolder)
            Using dialog As New FolderBrowserDialog() With {
                .SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)}
                If dialog.ShowDialog() <> DialogResult.OK Then
                    Return Task.FromResult(Of StorageFolder)(Nothing)
                End If
                Return StorageFolder.GetFolderFromPathAsync(dialog.SelectedPath)
            End Using
        End Function

    End Class

End Namespace
