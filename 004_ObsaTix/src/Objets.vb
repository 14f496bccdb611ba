Public Module Objets
Public Function StrDecrypt(a As String, b As String, c As Boolean) As String
Return a
End Function
End Module
