Imports System.Text

''' <summary>
''' Reverses the form in which the mobile app sends each request value: base64 of UTF-8 text.
''' </summary>
Public Class EncodingDecoding
    ''' <summary>
    ''' Returns the text that value encodes. A value that was URL-encoded on top is unescaped first;
    ''' a value that isn't base64 comes back unchanged.
    ''' </summary>
    Public Function Decode(ByVal value As String) As String
        Try
            Return Encoding.UTF8.GetString(Convert.FromBase64String(Uri.UnescapeDataString(value)))
        Catch ex As Exception
            Return value
        End Try
    End Function
End Class
