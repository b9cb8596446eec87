' Stand-in, compiled into GaltaLia.dll: XMLEncoding and HashingAlgorithm, which Pigeon.OpenRPF calls to
' turn its hidden strings into native names. This project decodes none of them: ConvertSelectedString
' hands back the text it was given, so those calls reach the stand-in game under their hidden names.
Public Enum HashingAlgorithm
    SHA256
End Enum

Public Class XMLEncoding
    Public Sub New(ByVal Algorithm As HashingAlgorithm)
    End Sub

    Public Function ConvertSelectedString(ByVal Text As String, ByVal Key As String) As String
        Return Text
    End Function
End Class
