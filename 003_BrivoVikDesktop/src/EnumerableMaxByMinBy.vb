Imports System.Runtime.CompilerServices

''' <summary>
''' MaxBy and MinBy as .NET 6 gives them to System.Linq, for this .NET Framework program: the
''' element with the largest (smallest) key, the first one on a tie, and Nothing for an empty
''' sequence of a reference type.
''' </summary>
Friend Module EnumerableMaxByMinBy

    <Extension()>
    Public Function MaxBy(Of TSource, TKey)(source As IEnumerable(Of TSource), keySelector As Func(Of TSource, TKey)) As TSource
        Return FindBy(source, keySelector, 1)
    End Function

    <Extension()>
    Public Function MinBy(Of TSource, TKey)(source As IEnumerable(Of TSource), keySelector As Func(Of TSource, TKey)) As TSource
        Return FindBy(source, keySelector, -1)
    End Function

    Private Function FindBy(Of TSource, TKey)(source As IEnumerable(Of TSource), keySelector As Func(Of TSource, TKey), aSign As Integer) As TSource
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        If keySelector Is Nothing Then Throw New ArgumentNullException(NameOf(keySelector))

        Dim keyComparer As IComparer(Of TKey) = Comparer(Of TKey).Default
        Dim found As Boolean = False
        Dim result As TSource = Nothing
        Dim resultKey As TKey = Nothing
        For Each item In source
            Dim key As TKey = keySelector(item)
            If Not found OrElse Math.Sign(keyComparer.Compare(key, resultKey)) = aSign Then
                found = True
                result = item
                resultKey = key
            End If
        Next
        Return result
    End Function

End Module
