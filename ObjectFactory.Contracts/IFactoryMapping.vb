''' <summary>
''' One entry of an IObjectFactory: the assembly file (Location) and the full type name in it
''' (MapTo) that a key resolves to; a singleton mapping keeps the one Instance it hands out.
''' </summary>
Public Interface IFactoryMapping
    Property Key As String
    Property Location As String
    Property MapTo As String
    Property Singleton As Boolean
    Property Instance As Object
End Interface
