' Stand-in for the maker's Solroza.General library, which no registry serves. Its encryption can't
' be had, so GetStringFromEncryptedFile returns the file's text as it stands.
Public Class clsFunctions
    Public Function GetStringFromEncryptedFile(ByVal pFileName As String) As String
        Return System.IO.File.ReadAllText(pFileName).Trim()
    End Function
End Class
