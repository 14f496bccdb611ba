' Gives a row section a UserFields accessor whose SetField and GetField forward to that section's
' SetProp and GetProp, so the values land in its current row.
Partial Public Class XMLHelper
    Public Class clsObjectUserFields
        Private ReadOnly ParentObject As clsObjectWithRows
        Public Sub New(ByVal pParentObject As clsObjectWithRows)
            ParentObject = pParentObject
        End Sub
        Public Sub SetField(ByVal pUserFieldName As String, ByVal pVal As String)
            ParentObject.SetProp(pUserFieldName, pVal)
        End Sub
        Public Function GetField(ByVal pUserFieldName As String) As String
            Return ParentObject.GetProp(pUserFieldName)
        End Function
    End Class
End Class
