''' <summary>
''' Keeps one dictionary in which each ID, and each description text, is a key whose value is a
''' description with every invalid file-name character replaced by a hyphen. The two-argument
''' GetCategoryDescription registers a new pair or rebinds an existing ID and returns the stored
''' text. The one-argument overload only reads the dictionary. Both constructors start empty, and
''' ResetDictionary clears all pairs.
''' </summary>
Public Class CategoryAlias
    Protected myCategoryDictionary As Dictionary(Of String, String)
    Public Sub New()
        myCategoryDictionary = New Dictionary(Of String, String)
        myCategoryDictionary.Clear()
    End Sub

    Public Sub New(ByVal aFilePathOfCorrelationFile As String)
        myCategoryDictionary = New Dictionary(Of String, String)
        myCategoryDictionary.Clear()
    End Sub

    Public Sub ResetDictionary()
        myCategoryDictionary.Clear()
    End Sub

    Protected Sub AddNewCategoryToCategoryList(ByVal aCategoryDesc As String)
    End Sub

    Public Function GetCategoryDescription(ByVal anID As String, ByVal aDescription As String) As String

        ' Or evaluates both sides, so a Nothing ID or description throws. Whitespace-only input
        ' returns "Unknown" and adds nothing.
        If anID.Trim = "" Or aDescription.Trim = "" Then
            Return "Unknown"
        Else

            Dim lDescription As String = ""

            ' First make sure orignal description is correlated to the ID...
            If Not myCategoryDictionary.TryGetValue(anID, lDescription) Then

                ' Ensure the ID is registered with the new description...
                If Not myCategoryDictionary.TryGetValue(aDescription, lDescription) Then

                    ' Ensure that both are added to dictionary...
                    myCategoryDictionary.Add(aDescription, ReplaceInvalidChars(aDescription))
                    ' When the ID and the description are the same string, the key was just added,
                    ' and adding it again would throw a duplicate-key exception.
                    If anID <> aDescription Then myCategoryDictionary.Add(anID, ReplaceInvalidChars(aDescription))
                    Return ReplaceInvalidChars(aDescription)
                Else
                    ' The description is already a key, so the ID is bound to that entry's stored
                    ' text rather than to the raw description.
                    myCategoryDictionary.Add(anID, ReplaceInvalidChars(lDescription))
                End If
            Else

                ' The raw text is compared with the stored, already hyphenated text. For example,
                ' "a/b" is stored as "a-b", so they differ. The lookup below then finds key "a/b"
                ' with value "a-b", which equals the current value, and nothing changes.
                If aDescription <> lDescription Then
                    Dim lDesc As String = ""

                    If myCategoryDictionary.TryGetValue(aDescription, lDesc) Then
                        If lDesc <> lDescription Then
                            myCategoryDictionary.Remove(anID)
                            lDescription = ReplaceInvalidChars(lDesc)
                            myCategoryDictionary.Add(anID, lDescription)
                        End If
                    Else
                        ' The ID is rebound to the new text, but unlike the first-time branch, the
                        ' description itself is not added as a key.
                        myCategoryDictionary.Remove(anID)
                        lDescription = ReplaceInvalidChars(aDescription)
                        myCategoryDictionary.Add(anID, lDescription)
                    End If
                End If
            End If


            ' When this call replaced the ID's entry, this returns the new value, as do later
            ' calls.
            Return lDescription

        End If

    End Function

    ''' <summary>
    ''' The text is split on each invalid character and joined with "-", so each such character
    ''' becomes one hyphen; for example, "a/b" gives "a-b". The result has no invalid characters, so
    ''' a second call returns it unchanged.
    ''' </summary>
    Public Function ReplaceInvalidChars(ByVal filename As String) As String
        Return String.Join("-", filename.Split(System.IO.Path.GetInvalidFileNameChars()))
    End Function


    Public Function GetCategoryDescription(ByVal anID As String) As String


        ' This overload only reads the dictionary and never registers anything. An unknown or
        ' blank ID gives "Unknown".
        If anID.Trim = "" Then
            Return "Unknown"
        Else

            Dim lDescription As String = ""

            ' First make sure orignal description is correlated to the ID...
            If Not myCategoryDictionary.TryGetValue(anID, lDescription) Then
                Return "Unknown"
            Else
                Return lDescription
            End If

        End If

    End Function

End Class
