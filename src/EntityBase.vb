''' <summary>
''' Abstract and generic entity object.
''' </summary>
<Serializable()> _
Public MustInherit Class EntityBase
End Class
