Imports Xunit
Imports Xunit.Abstractions

<Assembly: TestCollectionOrderer("Enterprise.Tests.TestCollectionOrder", "Enterprise.Tests")>

''' <summary>
''' Runs the test classes in the order of their names, the same on every run. Under Mono a type that failed to load
''' (a WPF-typed field) stays failed, and CreateObject looks through every loaded type for its ProgId; in a random order
''' such a look-up could come before a test that loads a class beside those types (DalvaNia's Globals).
''' </summary>
Public Class TestCollectionOrder
    Implements ITestCollectionOrderer

    Public Function OrderTestCollections(testCollections As IEnumerable(Of ITestCollection)) As IEnumerable(Of ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return testCollections.OrderBy(Function(c) c.DisplayName, StringComparer.Ordinal)
    End Function
End Class
