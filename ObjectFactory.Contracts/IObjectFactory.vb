' Declares the contract for a keyed object factory. Mappings are registered in code or loaded from
' a file. Instances are then resolved by string key with optional arguments, released, or removed.
Imports System.Reflection
Imports System.IO

Public Interface IObjectFactory

    Function NewMapping() As IFactoryMapping
    Function AddMapping(Of T)(location As String, mapTo As String, Optional key As String = "", Optional singleton As Boolean = False) As IFactoryMapping
    Function AddSingletonObject(Of T)(obj As Object, Optional key As String = "") As IFactoryMapping
    Sub LoadMappings(mapFile As FileInfo)
    ''' <summary>
    ''' Callers may pass zero or more extra arguments after the key, because params is a ParamArray.
    ''' </summary>
    Function Resolve(Of T)(key As String, ParamArray params() As Object) As T
    Sub Release(key As String)
    ReadOnly Property Keys As IEnumerable(Of String)
    Function ContainsKey(Key As String) As Boolean
    ReadOnly Property Count As Integer
    ReadOnly Property Mappings As Dictionary(Of String, IFactoryMapping)
    Sub Remove(key As String)
    Sub RemoveAll()
    Sub Dispose()

    ''' <summary>
    ''' Nested delegate type that takes a location string and returns a loaded Assembly.
    ''' </summary>
    Delegate Function AssemblyLoader(location As String) As Assembly

End Interface
