Imports System.Xml
Imports Windows.Storage

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Reads the input path, balances and transaction table from e and builds the OFX tree once. It
    ''' then writes v1.02 text or v2.02 XML, to Downloads under UWP or to OFXuserDir otherwise, and
    ''' reports each outcome through ProgressFlag. As an Async Sub it cannot be awaited, so callers
    ''' learn the result only from those reports.
    ''' </summary>
    Private Async Sub WriteOFXAsync(e As Dictionary(Of String, Object))
        ' Keeps the input's file name with the extension swapped, so C:\in\stmt.csv becomes
        ' stmt.ofx inside OFXuserDir; the non-UWP writers replace any existing file of that name.
        Dim OfxFilename = IO.Path.Combine(My.Settings.OFXuserDir, IO.Path.GetFileName(IO.Path.ChangeExtension(e("path"), "ofx")))
        ' Every report carries the input path, so the receiver can tell which statement the status
        ' belongs to.
        DirectCast(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e("path")}, {"Status", $"Writing OFX file {IO.Path.GetFileName(OfxFilename)} ..."}})
        ' The table's rows are copied into an array for the builder.
        Dim ofx As New OFXClass With {._balancesDict = e("balances"), .TranRows = DirectCast(e("table"), DataTable).Rows.Cast(Of DataRow).ToArray}
        Dim root As XElement = Nothing
        Try
            ' The version is assigned before GetRoot runs; if either throws, one ER report is sent
            ' and no file is written.
            ofx.ofxver = My.Settings.OFXVersion : root = ofx.GetRoot()
        Catch ex As Exception
            ' Statements the OFX cannot be made from, such as an account in several currencies
            ' with no rates in fxData, are reported on their row.
            DirectCast(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e("path")}, {"done", "ER"}, {"Status", $"Error making OFX file: {ex.Message}"}})
            Exit Sub
        End Try
        ' Any setting other than "102" falls through to the v2.02 XML branch.
        If My.Settings.OFXVersion.Equals("102") Then
            Try
                Dim ofxheader = {
            "OFXHEADER:100",
            "DATA:OFXSGML",
            "VERSION:102",
            "SECURITY:NONE",
            "ENCODING:USASCII",
            "CHARSET:1252",
            "COMPRESSION:NONE",
            "OLDFILEUID:NONE",
            "NEWFILEUID:NONE"}
                ' Header lines are joined with CRLF and followed by one blank line before the
                ' body.
                Dim ofxitems = $"{String.Join(vbCrLf, ofxheader)}{vbCrLf}{vbCrLf}"
                If IsRunningAsUwp() Then
                    ' GenerateUniqueName makes a new name instead of overwriting, so the real path
                    ' may differ from the input-based name.
                    Dim file = Await DownloadsFolder.CreateFileAsync(IO.Path.GetFileName(IO.Path.ChangeExtension(e("path"), "ofx")), Windows.Storage.CreationCollisionOption.GenerateUniqueName)
                    ' Uses the tree's plain XML text when the sgml setting is empty, otherwise the
                    ' SgmlOFX conversion.
                    Await FileIO.WriteTextAsync(file, ofxitems & If(String.IsNullOrEmpty(My.Settings.sgml), root.ToString(), SgmlOFX(root)))
                    ' Later steps must open the file that was actually created, not the computed
                    ' name.
                    OfxFilename = file.Path
                    ' This report's path is the created file, and "orig" keeps the input's file
                    ' name.
                    DirectCast(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", file.Path}, {"orig", IO.Path.GetFileName(e("path"))}, {"done", "OK"}, {"Status", $"OK. OFX file {file.Name} (v1.02) written."}})
                Else ' www os
                    IO.File.WriteAllText(OfxFilename, ofxitems & If(String.IsNullOrEmpty(My.Settings.sgml), root.ToString(), SgmlOFX(root)))
                    DirectCast(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e("path")}, {"done", "OK"}, {"Status", $"OK. OFX file {IO.Path.GetFileName(OfxFilename)} (v1.02) written."}})
                End If
            Catch ex As Exception
                DirectCast(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e("path")}, {"done", "ER"}, {"Status", $"Error saving OFX v1.02 file: {ex.Message}"}})
                Exit Sub
            End Try
        Else ' v2.02.xml
            If IsRunningAsUwp() Then
                Try
                    Dim file = Await DownloadsFolder.CreateFileAsync(IO.Path.GetFileName(IO.Path.ChangeExtension(e("path"), "ofx")), Windows.Storage.CreationCollisionOption.GenerateUniqueName)
                    ' Async must be true in the settings, or the FlushAsync call below throws
                    ' InvalidOperationException.
                    Using stream = Await file.OpenAsync(FileAccessMode.ReadWrite), writer As XmlWriter = XmlWriter.Create(stream.AsStreamForWrite(), New XmlWriterSettings() With {.Async = True, .Indent = True})
                        ' The XML declaration and OFX header are written by hand as processing
                        ' instructions, each followed by a raw CRLF, before the root element.
                        writer.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
                        writer.WriteRaw(vbCrLf)
                        writer.WriteProcessingInstruction("OFX", "OFXHEADER=""200"" VERSION=""202"" SECURITY=""NONE"" OLDFILEUID=""NONE"" NEWFILEUID=""NONE""")
                        writer.WriteRaw(vbCrLf)
                        root.WriteTo(writer)
                        ' Flushes the buffered XML into the storage stream before Using disposes
                        ' the writer and stream.
                        Await writer.FlushAsync()
                    End Using
                    ' Lets the launch step below open the uniquely named file.
                    OfxFilename = file.Path
                    DirectCast(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", file.Path}, {"orig", IO.Path.GetFileName(e("path"))}, {"done", "OK"}, {"Status", $"OK. OFX file {file.Name} (v2.02) written."}})
                Catch ex As Exception
                    DirectCast(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e("path")}, {"done", "ER"}, {"Status", $"Error saving OFX v2.02 file: {ex.Message}"}})
                    Exit Sub
                End Try
            Else ' www
                Try
                    ' Passing Nothing as the encoding makes XmlTextWriter write UTF-8, matching
                    ' the declared encoding.
                    Using writer As New XmlTextWriter(OfxFilename, Nothing)
                        writer.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
                        writer.WriteRaw(vbCrLf)
                        writer.WriteProcessingInstruction("OFX", "OFXHEADER=""200"" VERSION=""202"" SECURITY=""NONE"" OLDFILEUID=""NONE"" NEWFILEUID=""NONE""")
                        writer.WriteRaw(vbCrLf)
                        ' Indentation is turned on only now, so the header lines keep their raw
                        ' CRLF layout and only the element tree is indented.
                        writer.Formatting = Formatting.Indented : root.WriteTo(writer)
                    End Using
                    DirectCast(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e("path")}, {"done", "OK"}, {"Status", $"OK. OFX file {IO.Path.GetFileName(OfxFilename)} (v2.02) written."}})
                Catch ex As Exception
                    DirectCast(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e("path")}, {"done", "ER"}, {"Status", $"Error saving OFX v2.02 file: {ex.Message}"}})
                    Exit Sub
                End Try
            End If
        End If
        Try
            ' The file is opened only when the checkbox is both enabled and checked; a launch
            ' failure leaves the OK report already sent.
            If OFXCheck.Enabled AndAlso OFXCheck.Checked Then
                If IsRunningAsUwp() Then
                    ' Under UWP the file is opened through the launcher using the path of the
                    ' created file.
                    Dim file = Await StorageFile.GetFileFromPathAsync(OfxFilename)
                    Await Windows.System.Launcher.LaunchFileAsync(file)
                Else
                    Process.Start(OfxFilename)
                End If
            End If
        Catch te As Exception
            ' Launch errors go to the main label, not to the row's status.
            MainLabel.PushLast($"Error launching file: {te.Message}")
        End Try
    End Sub

End Class
