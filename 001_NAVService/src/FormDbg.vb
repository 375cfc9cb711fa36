Imports System.Text
Public Class FormDbg

    ''' <summary>
    ''' Encodes the text as UTF-16 bytes and decodes them with the same encoding, so well-formed
    ''' text comes back unchanged.
    ''' </summary>
    Private Function StrConvert(ByVal str As String) As String
        Dim Buffer() As Byte
        Buffer = System.Text.Encoding.Unicode.GetBytes(str)
        StrConvert = System.Text.Encoding.Unicode.GetString(Buffer)
    End Function

End Class
