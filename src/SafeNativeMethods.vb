Imports System.Runtime.InteropServices

''' <summary>
''' P/Invoke declarations of the Windows exports the program calls.
''' </summary>
Friend NotInheritable Class SafeNativeMethods
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns APPMODEL_ERROR_NO_PACKAGE (15700) for a process outside an app package.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
    Friend Shared Function GetCurrentPackageFullName(ByRef packageFullNameLength As Integer, packageFullName As Text.StringBuilder) As Integer
    End Function
End Class
