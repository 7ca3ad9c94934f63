Imports BeldeVel.ReportGeneration.MathChannels
Imports BeldeVel.ReportGeneration.Globals
Imports BeldeVel.Core.NETStandard.Helpers
Imports Newtonsoft.Json

''' <summary>
''' Typed front end over AddAtLevel. Each Add method passes the item's alias and IDs, then its
''' ancestors' aliases and ID arrays as two lists in matching order (session, then category, then
''' car), plus the level being added.
''' </summary>
Public Class BrivoVikReportUIInterface
    Inherits ReportUIInterface


    ''' <summary>
    ''' Sessions are top level, so no ancestor aliases or IDs are passed.
    ''' </summary>
    Public Sub AddSession(aSessionAlias As String, aSessionID() As String)
        MyBase.AddAtLevel(aSessionAlias, aSessionID, Nothing, Nothing, eItemLevel.Session)
    End Sub

    Public Sub AddCategory(aCategoryAlias As String, aSessionAlias As String, aSessionIDs() As String, aCategoryIDs() As String)
        ' {aSessionIDs}.ToList builds a one-element list holding the whole session ID array,
        ' matching the single session alias.
        MyBase.AddAtLevel(aCategoryAlias, aCategoryIDs, {aSessionAlias}, {aSessionIDs}.ToList, eItemLevel.Category)
    End Sub


    Public Sub AddCar(aCarAlias As String, aSessionAlias As String, aSessionIDs() As String, aCarIDs() As String)
        MyBase.AddAtLevel(aCarAlias, aCarIDs, {aSessionAlias}, {aSessionIDs}.ToList, eItemLevel.Car)
    End Sub


    ''' <summary>
    ''' Places a car under a category. Both ancestor lists run session then category, with the
    ''' single category ID wrapped into its own array so each list has two entries.
    ''' </summary>
    Public Sub AddCar(aCarAlias As String, aSessionAlias As String, aSessionIDs() As String, aCategoryAlias As String, aCategoryID As String, aCarID As String)
        MyBase.AddAtLevel(aCarAlias, {aCarID}, {aSessionAlias, aCategoryAlias}, New List(Of String())() From {aSessionIDs, New String() {aCategoryID}}, eItemLevel.Car)
    End Sub


    ''' <summary>
    ''' Ancestors run session then car. For example, driver "D" under car "C" {"12"} in session "S"
    ''' {"r1"} passes aliases {"S","C"} and IDs [{"r1"},{"12"}].
    ''' </summary>
    Public Sub AddDriver(aDriverAlias As String, aDriverID As String(), aCarAlias As String, aCarID As String(), aSessionAlias As String, aSessionID As String())
        MyBase.AddAtLevel(aDriverAlias, aDriverID, {aSessionAlias, aCarAlias}, {aSessionID, aCarID}.ToList, eItemLevel.Driver)
    End Sub

    ''' <summary>
    ''' A category ID equal to "" (VB's = also treats Nothing as equal to "") routes to the
    ''' session/car overload. Otherwise three ancestors are passed in session, category, car order,
    ''' each single ID wrapped in a one-element array.
    ''' </summary>
    Public Sub AddDriver(aDriverAlias As String, aDriverID As String, aCarAlias As String, aCarID As String, aCategoryAlias As String, aCategoryID As String, aSessionAlias As String, aSessionID As String)
        If aCategoryID = "" Then
            AddDriver(aDriverAlias, {aDriverID}, aCarAlias, {aCarID}, aSessionAlias, {aSessionID})
        Else
            MyBase.AddAtLevel(aDriverAlias, {aDriverID}, {aSessionAlias, aCategoryAlias, aCarAlias}, {{aSessionID}.ToArray, {aCategoryID}.ToArray, {aCarID}.ToArray}.ToList, eItemLevel.Driver)

        End If
    End Sub

    ''' <summary>
    ''' Returns the Cartesian product of the inner lists. Each result list takes one couple from
    ''' every inner list, in the outer list's order.
    ''' </summary>
    Public Shared Function GetAllPermutationsOfLists(aList As List(Of List(Of AliasValueCouple)))
        Return AllPermutations_Recurse(aList, 0)
    End Function


    ''' <summary>
    ''' Recurses down to the last inner list, whose items each become a one-item list. Every earlier
    ''' level then prefixes each of its items to every list built below it.
    ''' </summary>
    Private Shared Function AllPermutations_Recurse(anOriginalList As List(Of List(Of AliasValueCouple)), aLevelOfRecursion As Integer) As List(Of List(Of AliasValueCouple))
        If aLevelOfRecursion = anOriginalList.Count - 1 Then

            Dim xReturnedList As New List(Of List(Of AliasValueCouple))
            ' For [[a,b],[c,d]], this base case at level 1 yields [[c],[d]].
            For Each xItem As AliasValueCouple In anOriginalList(aLevelOfRecursion)
                Dim xListForItem As New List(Of AliasValueCouple)
                xListForItem.Add(xItem)
                xReturnedList.Add(xListForItem)
            Next

            Return xReturnedList
        Else
            Dim xDownStreamList As List(Of List(Of AliasValueCouple)) = AllPermutations_Recurse(anOriginalList, aLevelOfRecursion + 1)

            Dim xReturnedList As New List(Of List(Of AliasValueCouple))

            ' The outer loop over this level's items keeps the product ordered: level 0 on
            ' [[a,b],[c,d]] gives [a,c],[a,d],[b,c],[b,d]. An empty inner list anywhere makes the
            ' whole result empty.
            For Each xTopItem As AliasValueCouple In anOriginalList(aLevelOfRecursion)

                For Each xDownStreamListItem In xDownStreamList
                    ' A new list is built per combination, so the downstream lists shared between
                    ' combinations are only read, never changed.
                    Dim xListForItem As New List(Of AliasValueCouple)
                    xListForItem.Add(xTopItem)
                    xListForItem.AddRange(xDownStreamListItem)

                    xReturnedList.Add(xListForItem)
                Next


            Next
            Return xReturnedList
        End If
    End Function
End Class

''' <summary>
''' Collection of alias/value couples in which one alias may repeat with different values.
''' GetAllDuplicatedAliases gives such repeats distinct names.
''' </summary>
Public Class AliasSet
    Public Property DuplicatedAliases As New List(Of String)
    Public Property ListOfCouples As New List(Of AliasValueCouple)

    Public Sub AddNewCouple(anAliasName As String, aValue() As String)
        ListOfCouples.Add(New AliasValueCouple(anAliasName, aValue))
    End Sub

    ''' <summary>
    ''' The first couple with a matching alias wins; returns Nothing when the alias is absent.
    ''' </summary>
    Public Function GetValueForAlias(anAlias As String) As String()
        For Each xCouple As AliasValueCouple In ListOfCouples
            If xCouple.AliasName = anAlias Then
                Return xCouple.Value
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True only when every couple passed in is already present by both alias and value. A
    ''' single missing couple gives False, and an empty input gives True.
    ''' </summary>
    Public Function ContainsDuplicate(aListOfAliasCouples As List(Of AliasValueCouple)) As Boolean
        For Each xCouple As AliasValueCouple In aListOfAliasCouples
            If ListOfCouples.Contains(xCouple, New AliasValueCouple_CompleteComparer) = False Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Adds only couples not already present by alias and value. Repeats within the input are also
    ''' skipped, because each accepted couple joins ListOfCouples before the next one is checked.
    ''' </summary>
    Public Sub AddRangeOfCouplesWithoutDuplication(aListOfCouples As List(Of AliasValueCouple))
        For Each xNewCouple As AliasValueCouple In aListOfCouples
            If ListOfCouples.Contains(xNewCouple, New AliasValueCouple_CompleteComparer) = False Then
                ListOfCouples.Add(xNewCouple)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Renames each alias used by more than one couple by appending an index, changes the couples
    ''' in place, and returns the mappings applied.
    ''' </summary>
    Public Function GetAllDuplicatedAliases() As List(Of RenameMapping)
        ' Seeds the counter with one entry per alias name, so every name has a key before counting
        ' starts.
        Dim xCorrectedSet As List(Of AliasValueCouple) = ListOfCouples.Distinct(New AliasValueCouple_AliasNameComparer).ToList
        Dim xAliasCount As New Dictionary(Of String, Integer)

        For Each xUniqueItem As AliasValueCouple In xCorrectedSet
            xAliasCount.Add(xUniqueItem.AliasName, 0)
        Next

        For Each xOriginalItem As AliasValueCouple In ListOfCouples
            xAliasCount(xOriginalItem.AliasName) += 1
        Next

        ' Keeps only aliases seen more than once. The loop runs over the distinct list, not the
        ' dictionary, so removing keys during it is allowed.
        For Each xUniqueItem As AliasValueCouple In xCorrectedSet
            If xAliasCount(xUniqueItem.AliasName) <= 1 Then
                xAliasCount.Remove(xUniqueItem.AliasName)
            End If
        Next
        Dim xRenameMap As New List(Of RenameMapping)
        For Each xDuplicatedAlias In xAliasCount.Keys

            Dim xInstanceCount As Integer = xAliasCount(xDuplicatedAlias)
            Dim xAllValues As List(Of String()) = GetAllValuesForAlias(xDuplicatedAlias)

            ' Index i follows the order of couples in ListOfCouples. For A{1}, B{3}, A{2} the
            ' counts are A=2 and B=1, so B is dropped, A{1} becomes A0 and A{2} becomes A1.
            For i As Integer = 0 To xInstanceCount - 1
                xRenameMap.Add(New RenameMapping(xDuplicatedAlias, xDuplicatedAlias & i, xAllValues(i)))
            Next

        Next

        ' Applies each mapping to couples with the original name and equal values. All mappings
        ' are built before any rename, so renaming cannot change the counts used.
        For Each xRename As RenameMapping In xRenameMap
            For Each xListItem As AliasValueCouple In Me.ListOfCouples
                If xListItem.AliasName = xRename.OriginalAliasName AndAlso StringArrayComparer.Compare(xListItem.Value, xRename.Value) Then
                    xListItem.AliasName = xRename.NewAliasName
                End If
            Next
        Next


        Return xRenameMap

    End Function

    Private Function GetAllValuesForAlias(anAlias As String) As List(Of String())
        Dim xReturnedList As New List(Of String())
        For Each xCouple As AliasValueCouple In ListOfCouples
            If xCouple.AliasName = anAlias Then
                xReturnedList.Add(xCouple.Value)
            End If
        Next
        Return xReturnedList
    End Function

End Class

Public Class RenameMapping
    Public Property OriginalAliasName As String
    Public Property NewAliasName As String
    Public Property Value As String()

    Public Sub New(anOriginalAliasName As String, aNewAliasName As String, aValue As String())
        OriginalAliasName = anOriginalAliasName
        NewAliasName = aNewAliasName
        Value = aValue
    End Sub

End Class

''' <summary>
''' Pairs a mutable alias name with an array of values. AliasName is rewritten in place by
''' AliasSet.GetAllDuplicatedAliases.
''' </summary>
Public Class AliasValueCouple
    Public Property AliasName As String

    Public Property Value As String()

    Public Sub New()

    End Sub

    Public Sub New(anAliasName As String, aValue As String())
        AliasName = anAliasName
        Value = aValue
    End Sub

    ''' <summary>
    ''' Formats as "Alias: car; Value: {1, 2}", with no separator after the last value.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim xValueString As String = "{"

        For i As Integer = 0 To Me.Value.Count - 1

            xValueString &= Value(i)
            If i <> Me.Value.Count - 1 Then
                xValueString &= ", "
            End If
        Next

        xValueString &= "}"


        Return "Alias: " & Me.AliasName & "; Value: " & xValueString
    End Function
End Class

''' <summary>
''' Treats couples as equal by alias name alone. Hashing on name length keeps equal names in the
''' same hash bucket.
''' </summary>
Public Class AliasValueCouple_AliasNameComparer
    Implements IEqualityComparer(Of AliasValueCouple)

    Public Overloads Function Equals(x As AliasValueCouple, y As AliasValueCouple) As Boolean Implements IEqualityComparer(Of AliasValueCouple).Equals
        Return x.AliasName = y.AliasName
    End Function

    Public Overloads Function GetHashCode(obj As AliasValueCouple) As Integer Implements IEqualityComparer(Of AliasValueCouple).GetHashCode
        Return obj.AliasName.Length
    End Function
End Class

Public Class AliasValueCouple_CompleteComparer
    Implements IEqualityComparer(Of AliasValueCouple)

    ''' <summary>
    ''' Couples are equal only when alias, value count and every value by position all match. The
    ''' count check runs first, so the loop covers both arrays completely.
    ''' </summary>
    Public Overloads Function Equals(x As AliasValueCouple, y As AliasValueCouple) As Boolean Implements IEqualityComparer(Of AliasValueCouple).Equals
        If x.AliasName <> y.AliasName Then
            Return False
        End If
        If x.Value.Count <> y.Value.Count Then
            Return False
        End If


        For i As Integer = 0 To Math.Min(x.Value.Count, y.Value.Count) - 1
            If x.Value(i) <> y.Value(i) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Hashes on alias length plus value count. Couples equal under Equals share both lengths, so
    ''' they always hash alike.
    ''' </summary>
    Public Overloads Function GetHashCode(obj As AliasValueCouple) As Integer Implements IEqualityComparer(Of AliasValueCouple).GetHashCode
        Return obj.AliasName.Length + obj.Value.Length
    End Function
End Class
