Imports System.IO
Imports System.Reflection
Imports ObjectFactory.Contracts

''' <summary>
''' Creates objects by key from the type a mapping names in an assembly file; a singleton mapping
''' hands out one shared instance until it is released.
''' </summary>
Public Class Factory
    Implements IObjectFactory

    ''' <summary>
    ''' Keyed by the exact key string, case-sensitive; Add overwrites an existing entry.
    ''' </summary>
    Private ReadOnly _mappings As New Dictionary(Of String, IFactoryMapping)
    ''' <summary>
    ''' Resolve loads each mapping's assembly file through this delegate before looking up MapTo in
    ''' it.
    ''' </summary>
    Private ReadOnly _loader As IObjectFactory.AssemblyLoader = AddressOf Assembly.LoadFrom

    Private Class FactoryMapping
        Implements IFactoryMapping
        Public Property Key As String Implements IFactoryMapping.Key
        Public Property Location As String Implements IFactoryMapping.Location
        Public Property MapTo As String Implements IFactoryMapping.MapTo
        Public Property Singleton As Boolean Implements IFactoryMapping.Singleton
        Public Property Instance As Object Implements IFactoryMapping.Instance
    End Class

    Public Function NewMapping() As IFactoryMapping Implements IObjectFactory.NewMapping
        Return New FactoryMapping
    End Function

    ''' <summary>
    ''' Writes the key into the mapping so both agree; a mapping already under that key is replaced
    ''' without Release, so its singleton instance is not disposed.
    ''' </summary>
    Private Function Add(key As String, mapping As IFactoryMapping) As IFactoryMapping
        mapping.Key = key
        _mappings(key) = mapping
        Return mapping
    End Function

    ''' <summary>
    ''' Without a key the mapping is registered under the full name of T.
    ''' </summary>
    Public Function AddMapping(Of T)(location As String, mapTo As String, Optional key As String = "", Optional singleton As Boolean = False) As IFactoryMapping Implements IObjectFactory.AddMapping
        Dim mapping = NewMapping()
        mapping.Location = location
        mapping.MapTo = mapTo
        mapping.Singleton = singleton
        ' An empty key falls back to T's full name; T only names the key, while the created type
        ' is always MapTo.
        Return Add(If(key = "", GetType(T).FullName, key), mapping)
    End Function

    Public Function AddSingletonObject(Of T)(obj As Object, Optional key As String = "") As IFactoryMapping Implements IObjectFactory.AddSingletonObject
        Dim mapping = NewMapping()
        ' Location stays Nothing: Resolve returns Instance without loading anything, and Release
        ' skips this mapping.
        mapping.MapTo = obj.GetType.FullName
        mapping.Singleton = True
        mapping.Instance = obj
        Return Add(If(key = "", GetType(T).FullName, key), mapping)
    End Function

    ''' <summary>
    ''' Reads one mapping a line: key, assembly file, type name and, optionally, "singleton",
    ''' separated by tabs; empty lines and lines starting with # are skipped.
    ''' </summary>
    Public Sub LoadMappings(mapFile As FileInfo) Implements IObjectFactory.LoadMappings
        For Each line In File.ReadAllLines(mapFile.FullName)
            If line.Trim = "" OrElse line.StartsWith("#") Then Continue For
            ' Split on tabs only; a line with fewer than three fields throws
            ' IndexOutOfRangeException.
            Dim parts = line.Split(vbTab(0))
            Dim mapping = NewMapping()
            ' The assembly path is relative to the map file's folder: a map file in folder X
            ' naming plugins\a.dll maps to X\plugins\a.dll.
            mapping.Location = Path.Combine(mapFile.DirectoryName, parts(1))
            mapping.MapTo = parts(2)
            ' A fourth field other than singleton, in any case and with surrounding spaces, leaves
            ' the mapping non-singleton.
            mapping.Singleton = parts.Length > 3 AndAlso parts(3).Trim.ToLower = "singleton"
            Add(parts(0), mapping)
        Next
    End Sub

    Public Function Resolve(Of T)(key As String, ParamArray params() As Object) As T Implements IObjectFactory.Resolve
        Dim mapping As IFactoryMapping = Nothing
        If Not _mappings.TryGetValue(key, mapping) Then
            Throw New KeyNotFoundException($"No mapping for key [{key}]")
        End If
        ' A cached singleton comes back as is, so params are ignored after its first creation.
        If mapping.Singleton AndAlso mapping.Instance IsNot Nothing Then Return CType(mapping.Instance, T)

        ' throwOnError True turns an unknown MapTo into a TypeLoadException rather than Nothing.
        Dim type As Type = _loader(mapping.Location).GetType(mapping.MapTo, True)
        ' The constructor is matched to params: none picks the parameterless one, a single String
        ' the constructor taking one.
        Dim obj As Object = Activator.CreateInstance(type, params)
        ' Only singleton mappings keep the object; the others hand out a new one on every call.
        If mapping.Singleton Then mapping.Instance = obj
        Return CType(obj, T)
    End Function

    ''' <summary>
    ''' Drops the shared instance of a singleton mapping (disposing it), so the next Resolve
    ''' creates a new one.
    ''' </summary>
    Public Sub Release(key As String) Implements IObjectFactory.Release
        Dim mapping As IFactoryMapping = Nothing
        ' Unknown keys and mappings without Location, those from AddSingletonObject, are left as
        ' they are.
        If Not _mappings.TryGetValue(key, mapping) OrElse mapping.Location Is Nothing Then Return
        Dim disposable = TryCast(mapping.Instance, IDisposable)
        If disposable IsNot Nothing Then disposable.Dispose()
        mapping.Instance = Nothing
    End Sub

    Public ReadOnly Property Keys As IEnumerable(Of String) Implements IObjectFactory.Keys
        Get
            Return _mappings.Keys
        End Get
    End Property

    Public Function ContainsKey(Key As String) As Boolean Implements IObjectFactory.ContainsKey
        Return _mappings.ContainsKey(Key)
    End Function

    Public ReadOnly Property Count As Integer Implements IObjectFactory.Count
        Get
            Return _mappings.Count
        End Get
    End Property

    Public ReadOnly Property Mappings As Dictionary(Of String, IFactoryMapping) Implements IObjectFactory.Mappings
        Get
            ' The factory's own dictionary, so edits through it bypass Add and Release.
            Return _mappings
        End Get
    End Property

    Public Sub Remove(key As String) Implements IObjectFactory.Remove
        ' Release first, so the singleton instance is disposed before its mapping disappears.
        Release(key)
        _mappings.Remove(key)
    End Sub

    Public Sub RemoveAll() Implements IObjectFactory.RemoveAll
        ' ToList copies the keys because Remove changes the dictionary during the loop.
        For Each key In _mappings.Keys.ToList
            Remove(key)
        Next
    End Sub

    Public Sub Dispose() Implements IObjectFactory.Dispose
        RemoveAll()
    End Sub
End Class
