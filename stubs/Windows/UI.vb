' Stands in for the Windows Runtime types Windows.UI.Popups.MessageDialog (shown as a Windows Forms
' MessageBox) and Windows.UI.Notifications.ToastNotificationManager, ToastNotifier and
' ToastNotification (a shown toast is written to standard output).
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Windows.Data.Xml.Dom

Namespace Windows.UI.Popups

    Public NotInheritable Class MessageDialog
        Implements IInitializeWithWindow

        Private ReadOnly content As String
        Private ownerHandle As IntPtr

        Public Sub New(content As String)
            Me.content = content
        End Sub

        ''' <summary>
        ''' Remembers the owner window; ShowAsync uses it when it is one of this program's forms.
        ''' </summary>
        Public Sub Initialize(hwnd As IntPtr) Implements IInitializeWithWindow.Initialize
            Me.ownerHandle = hwnd
        End Sub

        ''' <summary>
        ''' Shows the message in a MessageBox; the task is complete once it is closed.
        ''' </summary>
        Public Function ShowAsync() As Task
            MessageBox.Show(Control.FromHandle(Me.ownerHandle), Me.content)
            Return Task.CompletedTask
        End Function

    End Class

End Namespace

Namespace Windows.UI.Notifications

    Public NotInheritable Class ToastNotificationManager

        Private Sub New()
        End Sub

        Public Shared Function CreateToastNotifier() As ToastNotifier
            Return New ToastNotifier()
        End Function

    End Class

    Public NotInheritable Class ToastNotifier

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Writes the toast's XML to standard output, one line.
        ''' </summary>
        Public Sub Show(notification As ToastNotification)
            Console.WriteLine($"Toast: {notification.Content.GetXml()}")
        End Sub

    End Class

    Public NotInheritable Class ToastNotification

        Public Sub New(content As XmlDocument)
            Me.Content = content
        End Sub

        Public ReadOnly Property Content As XmlDocument

    End Class

End Namespace
