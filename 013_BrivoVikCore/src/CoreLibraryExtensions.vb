Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices

''' <summary>
''' Members of the newer .NET base library that the feed parsers call and that .NET Framework 4.8
''' lacks (the Polyfill package serves them to C# only): String.Split with one separator and
''' options, Enumerable.DistinctBy and the dictionary's AsReadOnly.
''' </summary>
Public Module CoreLibraryExtensions

    <Extension>
    Public Function Split(aString As String, aSeparator As String, anOptions As StringSplitOptions) As String()
        Return aString.Split(New String() {aSeparator}, anOptions)
    End Function

    <Extension>
    Public Function Split(aString As String, aSeparator As Char, anOptions As StringSplitOptions) As String()
        Return aString.Split(New Char() {aSeparator}, anOptions)
    End Function

    ''' <summary>
    ''' The items in their order, each kept only where its key has not been seen before.
    ''' </summary>
    <Extension>
    Public Function DistinctBy(Of TSource, TKey)(aSource As IEnumerable(Of TSource), aKeySelector As Func(Of TSource, TKey)) As IEnumerable(Of TSource)
        Dim lSeen As New HashSet(Of TKey)
        Return aSource.Where(Function(x) lSeen.Add(aKeySelector(x))).ToList()
    End Function

    <Extension>
    Public Function AsReadOnly(Of TKey, TValue)(aDictionary As IDictionary(Of TKey, TValue)) As ReadOnlyDictionary(Of TKey, TValue)
        Return New ReadOnlyDictionary(Of TKey, TValue)(aDictionary)
    End Function

End Module
