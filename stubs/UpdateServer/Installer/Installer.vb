' Stands in for the vendor's installer, which the program downloads as mt940update.exe and starts
' with "/S /currentuser" or "/S /allusers" when its window closes. It installs nothing: it says
' that it was started, and with what, on standard output and in mt940update.log beside itself.
Module Installer
    Sub Main(args As String())
        Dim line As String = $"mt940update stand-in started: {String.Join(" ", args)}"
        Console.WriteLine(line)
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mt940update.log"), line & Environment.NewLine)
    End Sub
End Module
