' Stands in for the shell's COM interface IInitializeWithWindow (shobjidl_core.h), through which a
' desktop program gives a Windows Runtime picker or dialog its owner window. It is declared in the
' global namespace so the program finds it as it stands.

''' <summary>
''' Gives a picker or dialog the handle of the window that owns it.
''' </summary>
Public Interface IInitializeWithWindow
    Sub Initialize(hwnd As IntPtr)
End Interface
