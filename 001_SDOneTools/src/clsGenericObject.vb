''' <summary>
''' Empty abstract base class with no members.
''' </summary>
Public MustInherit Class clsGenericObject

End Class
