Imports System.IO
Imports System.Text
Imports System.Runtime.CompilerServices

Public Module XDocumentExtensions
    ''' <summary>
    ''' A StringWriter that reports the encoding the document's declaration names, so that Save
    ''' writes that name into the declaration.
    ''' </summary>
    Private Class EncodedStringWriter
        Inherits StringWriter
        Private ReadOnly _encoding As Encoding
        Public Sub New(encoding As Encoding)
            _encoding = encoding
        End Sub
        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                Return _encoding
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The document with its declaration, in the encoding the declaration names (UTF-16 when it
    ''' names none).
    ''' </summary>
    <Extension>
    Public Function ToStringWithEncoding(doc As XDocument) As String
        Dim name = If(doc.Declaration?.Encoding, "utf-16")
        Using writer As New EncodedStringWriter(Encoding.GetEncoding(name))
            doc.Save(writer)
            Return writer.ToString()
        End Using
    End Function
End Module
