''' <summary>
''' StringWriter reporting UTF-8, so XML serializers writing through it declare utf-8.
''' </summary>
Public Class Utf8StringWriter
    Inherits System.IO.StringWriter

    Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
        Get
            Return System.Text.Encoding.UTF8
        End Get
    End Property

End Class
