Imports System.Reflection
Imports Xunit

Public Class FactoryTests
    ''' <summary>A class the factory maps from this test assembly's own file.</summary>
    Public Class Greeter
        Public ReadOnly Name As String
        Public Sub New()
            Name = "none"
        End Sub
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' The test assembly's own file, so LoadFrom finds Greeter there.
    ''' </summary>
    Private ReadOnly _dll As String = Assembly.GetExecutingAssembly().Location
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test starts with an empty factory.
    ''' </summary>
    Private ReadOnly _factory As ObjectFactory.Contracts.IObjectFactory = New ObjectFactory.Factory

    <Fact>
    Public Sub ResolvesSingletonOnceUntilRelease()
        _factory.AddMapping(Of Greeter)(_dll, GetType(Greeter).FullName, "g", True)
        Dim first = _factory.Resolve(Of Greeter)("g")
        Assert.Equal("none", first.Name)
        ' The second Resolve returns the cached instance; Release drops it, so the next Resolve
        ' builds another.
        Assert.Same(first, _factory.Resolve(Of Greeter)("g"))
        _factory.Release("g")
        Assert.NotSame(first, _factory.Resolve(Of Greeter)("g"))
    End Sub

    <Fact>
    Public Sub ResolvesNewObjectEachTimeWithConstructorParams()
        ' No key is given, so the mapping is registered under Greeter's full name, the key used
        ' below.
        _factory.AddMapping(Of Greeter)(_dll, GetType(Greeter).FullName)
        Dim key = GetType(Greeter).FullName
        ' The String argument selects the constructor taking a name; without singleton, every call
        ' builds a new object.
        Dim a = _factory.Resolve(Of Greeter)(key, "Anna")
        Assert.Equal("Anna", a.Name)
        Assert.NotSame(a, _factory.Resolve(Of Greeter)(key, "Anna"))
    End Sub

    <Fact>
    Public Sub FailsForUnknownKeyAndUnknownType()
        Assert.Throws(Of KeyNotFoundException)(Function() _factory.Resolve(Of Greeter)("nothing"))
        _factory.AddMapping(Of Greeter)(_dll, "VBTests.NoSuchType", "bad")
        ' An unknown type name fails at GetType with throwOnError, not with a
        ' KeyNotFoundException.
        Assert.Throws(Of TypeLoadException)(Function() _factory.Resolve(Of Greeter)("bad"))
    End Sub
End Class
