''' <summary>
''' Base for the parameter groups read from the database. isDefined tells whether a stored row
''' filled the group.
''' </summary>
Public MustInherit Class clsInheritsParams
    Public isDefined As Boolean
End Class
