' Stands in for the Windows Runtime type Windows.Data.Xml.Dom.XmlDocument, wrapping
' System.Xml.XmlDocument.
Imports SystemXml = System.Xml

Namespace Windows.Data.Xml.Dom

    Public NotInheritable Class XmlDocument

        Private ReadOnly document As New SystemXml.XmlDocument()

        Public Sub LoadXml(xml As String)
            Me.document.LoadXml(xml)
        End Sub

        ''' <summary>
        ''' The document's XML text, without the whitespace between elements.
        ''' </summary>
        Public Function GetXml() As String
            Return Me.document.OuterXml
        End Function

    End Class

End Namespace
