' Stand-in for ElnetoRegistration.CEncryption, the product's hidden password cipher. The cipher is
' not here: Decrypt decodes nothing and hands the text back as given.
Namespace ElnetoRegistration
    Public Class CEncryption
        Public Function Decrypt(text As String) As String
            Return text
        End Function
    End Class
End Namespace
