' Exposes header user fields by name, passing each read and write straight to the owning
' document's GetProp and SetProp, so user fields live as elements of the header row.
Partial Public Class XMLHelper
    Public Class clsEnteteUserFields
        Private ReadOnly Entete As clsDocument

        Public Sub New(ByVal pEntete As clsDocument)
            Entete = pEntete
        End Sub
        Public Sub SetField(ByVal pUserFieldName As String, ByVal pVal As String)
            Entete.SetProp(pUserFieldName, pVal)
        End Sub
        Public Function GetField(ByVal pUserFieldName As String) As String
            Return Entete.GetProp(pUserFieldName)
        End Function
    End Class
End Class
