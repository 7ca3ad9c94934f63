''' <summary>
''' Holds a function name, its parameters and the alias map used to resolve alias parameters.
''' Hashing and equality both use resolved parameter values, so two calls that differ only in alias
''' names can compare equal.
''' </summary>
Public Class BaseFunctionEvaluatorContainer

    Protected myFunctionName As String
    Protected myParameterManager As ParameterManager
    Protected myAliasDictionary As Dictionary(Of String, String())
    ''' <summary>
    ''' Computed once in the constructor. Later changes to the parameter manager or alias dictionary
    ''' do not reach the hash.
    ''' </summary>
    Private myHashCode As Integer

    Public ReadOnly Property FunctionName As String
        Get
            Return myFunctionName
        End Get
    End Property

    Public ReadOnly Property ParamManager As ParameterManager
        Get
            Return myParameterManager
        End Get
    End Property

    Public ReadOnly Property AliasDictionary As Dictionary(Of String, String())
        Get
            Return myAliasDictionary
        End Get
    End Property

    Public Overloads Overrides Function GetHashCode() As Integer
        Return myHashCode
    End Function

    Public Overloads Overrides Function ToString() As String
        Dim tmpString As String = myFunctionName & "("
        For i As Integer = 0 To myParameterManager.NumberOfParameters - 1
            tmpString &= myParameterManager.GetRawParameterByIndex(i) & ","
        Next

        'remove trailing comma
        tmpString = tmpString.Trim(",") & ")"

        ' With raw parameters 'a' and 'b', Average gives "Average('a','b') " followed by the hash.
        ' With no parameters it gives "Average() " and the hash.
        Return tmpString & " " & GetHashCode()
    End Function

    Public Sub New(aFunctionName As String, aParamManager As ParameterManager, anAliasDictionary As Dictionary(Of String, String()))
        myFunctionName = aFunctionName
        myParameterManager = aParamManager
        myAliasDictionary = anAliasDictionary

        ' Must run after the three fields are set, because GetHashingString reads the name, the
        ' parameters and the alias dictionary. String hash codes are randomized per process on
        ' .NET, so this value must not be stored or compared across runs.
        myHashCode = GetHashingString().GetHashCode()
    End Sub


    ''' <summary>
    ''' Returns the string used for hashing. This is the function name and the values or hash codes of all the parameters appended
    ''' </summary>
    ''' <returns></returns>
    Public Function GetHashingString() As String
        ' Parameter contributions are joined without separators, so values "ab","c" and "a","bc"
        ' build the same string. Equals still tells such calls apart.
        Dim calcString As String = ""

        'add function name
        calcString = FunctionName

        'loop over the parameters and add the hash code
        For i As Integer = 0 To ParamManager.NumberOfParameters - 1
            Dim aParam = ParamManager.GetParameterByIndex(i)
            If TypeOf aParam Is AliasParameter Then
                'use the actual parameter only
                Dim aliasParam = CType(aParam, AliasParameter)
                Dim aliasValuesList As String() = New String() {}
                ' An alias that is not in the dictionary adds nothing to the string.
                If myAliasDictionary.TryGetValue(aliasParam.AliasValue, aliasValuesList) Then
                    For j As Integer = 0 To aliasValuesList.Count - 1
                        calcString &= aliasValuesList(j)
                    Next
                End If
            ElseIf TypeOf aParam Is ValueParameter Then
                'for value parameters, only take the values as other elements will hash out to the same string, 
                'e.g. 'Average' is the same as 'average' as the function name is recorded
                calcString &= CType(ParamManager.GetParameterByIndex(i), ValueParameter).Value.Trim(Chr(&H27)) 'remove quotes
            Else
                ' Expression parameters add the nested evaluator's hash code, so the hash follows
                ' the whole expression tree.
                calcString &= ParamManager.GetParameterByIndex(i).GetHashCode
            End If
        Next
        Return calcString
    End Function

    ''' <summary>
    ''' Two containers are equal when they have the same name and the same parameter count. Each
    ''' position must then match in one of these ways: equal raw literal, equal resolved alias list,
    ''' equal nested evaluator, or an alias that resolves to a single entry equal to the unquoted
    ''' literal.
    ''' </summary>
    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        'make sure it is a baseFunctionEvaluatorContainer
        If obj Is Nothing OrElse GetType(BaseFunctionEvaluatorContainer).IsAssignableFrom(obj.GetType) = False Then
            Return False
        End If

        'db1-4428 if the name doesn't match then it's definitely not equal
        Dim objContainer As BaseFunctionEvaluatorContainer = obj
        If FunctionName <> obj.FunctionName Then
            Return False
        End If

        If ParamManager.NumberOfParameters <> obj.ParamManager.NumberOfParameters Then
            Return False
        End If

        For i As Integer = 0 To ParamManager.NumberOfParameters - 1
            Dim aParam = ParamManager.GetParameterByIndex(i)
            Dim aObjParam = objContainer.ParamManager.GetParameterByIndex(i)

            Dim aliasParam As AliasParameter
            Dim aliasParamList As String() = New String() {}

            Dim aliasObjParam As AliasParameter
            Dim aliasObjParamList As String() = New String() {}

            If aParam.GetType = aObjParam.GetType Then
                'they are the same type
                If TypeOf aParam Is AliasParameter Then
                    'this is an alias parameter, compare the real values in the dictionaries
                    'get the values
                    aliasParam = aParam
                    aliasObjParam = aObjParam
                    ' If both aliases are missing from their dictionaries, nothing is compared and the
                    ' position counts as matching.
                    Dim foundParam As Boolean = myAliasDictionary.TryGetValue(aliasParam.AliasValue, aliasParamList)
                    Dim foundObjParam As Boolean = objContainer.AliasDictionary.TryGetValue(aliasObjParam.AliasValue, aliasObjParamList)
                    If foundParam <> foundObjParam Then
                        Return False
                    End If
                    If foundParam AndAlso foundObjParam Then
                        'make sure each item is the same
                        'db1-4189 check that the lists are the same length first, otherwise sequence equal returns true if the first bit is the same
                        If aliasParamList.Count <> aliasObjParamList.Count Then
                            Return False
                        Else
                            If aliasParamList.SequenceEqual(aliasObjParamList) Then
                                Continue For
                            Else
                                Return False
                            End If
                        End If
                    End If

                ElseIf TypeOf aParam Is ValueParameter Then
                    ' Raw strings are compared here, quotes included, while the hashing string
                    ' strips the quotes.
                    If aParam.RawString = aObjParam.RawString Then
                        Continue For
                    Else
                        Return False
                    End If

                ElseIf TypeOf aParam Is ExpressionParameter Then
                    If CType(aParam, ExpressionParameter).FunctionEvaluator.Equals(CType(aObjParam, ExpressionParameter).FunctionEvaluator) Then
                        Continue For
                    Else
                        Return False
                    End If

                Else
                    ' Only alias, value and expression parameters are handled. Any other parameter
                    ' type throws here until it is given its own branch.
                    Throw New InvalidOperationException("Unknown parameter type")
                End If

            Else
                'not the same type, check if one is an alias that hashes out to a value parameter, otherwise error
                If TypeOf aParam Is AliasParameter AndAlso TypeOf aObjParam Is ValueParameter Then
                    'compare the alias with the value
                    If Not CompareAliasParameterWithValueParameter(CType(aParam, AliasParameter), CType(aObjParam, ValueParameter), myAliasDictionary) Then
                        Return False
                    Else
                        Continue For
                    End If
                ElseIf TypeOf aObjParam Is AliasParameter AndAlso TypeOf aParam Is ValueParameter Then
                    'compare the alias with the value
                    If Not CompareAliasParameterWithValueParameter(CType(aObjParam, AliasParameter), CType(aParam, ValueParameter), objContainer.AliasDictionary) Then
                        Return False
                    Else
                        Continue For
                    End If
                Else
                    Return False
                End If
            End If

        Next

        'scream thru all the elements and they are all the same
        Return True

    End Function

    ''' <summary>
    ''' An alias matches a literal only when it resolves to exactly one entry equal to the literal
    ''' with its single quotes trimmed. An alias mapped to {"Lap"} matches 'Lap'. One mapped to
    ''' {"Lap","Sector"} never matches.
    ''' </summary>
    Private Function CompareAliasParameterWithValueParameter(anAliasParam As AliasParameter, aValueParam As ValueParameter, anAliasDictionary As Dictionary(Of String, String()))

        'we have a function from the page with an alias parameter, get it from the dictionary, the function entered in the dialog has a value parameter
        Dim tmpString As String = anAliasParam.AliasValue
        Dim tmpList As String() = New String() {}
        If anAliasDictionary.TryGetValue(tmpString, tmpList) Then
            'should only be one item, compare to the literal
            If tmpList.Count = 1 Then
                If tmpList(0) = aValueParam.Value.Trim(Chr(&H27)) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            'alias not found
            Return False
        End If

    End Function


End Class
