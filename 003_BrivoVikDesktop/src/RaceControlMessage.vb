' Holds one race-control message for display, with its text, a race time and a time of day shifted
' by an hour offset and wrapped into one day. It also holds a dark/light colour pair taken from a
' car mentioned in the text or from track-status keywords. UpdateColouring splits the lowercased
' text into words, cleans them with CleanWords and passes them to SearchForRefCar, falling back to
' keyword matching when no reference car is found. Callers drive flashing by calling
' UpdateFlashTicker with an alternating flag; the two colour getters swap dark and light while
' that flag is set, which is allowed only in the first minute after creation.
Imports System.Text.RegularExpressions
Imports BrivoVik.Core.Definitions
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class RaceControlMessage

    Private myCreatedTime As Date
    Private myNewItemTimerTickFlag As Boolean = False
    Private myFlashCounter As Integer = 0
    ''' <summary>
    ''' Flashing window measured from myCreatedTime; CancelNewItemTick shifts the creation time back
    ''' by the same one minute so the window is already used up.
    ''' </summary>
    Private myDurationForNewItemFlashing As New TimeSpan(0, 1, 0)
    Public Property MessageTime As New TimeDataType
    Public Property MessageDayTime As New TimeDataType("MessageDayTime", New TimeDataTypeInitializationContainer With {.IsTimeOfDay = True, .IsTruncated = False})
    Public Property MessageOriginalDayTime As Double = Double.MinValue   '' just to keep track of the unchanged timedaytype, because when displayed the timezone changes will be added.
    Public Property MessageText As String
    Public Property BlackBackground As Boolean
    Public Property IsCarHighlighted As Boolean = False

    Private myDarkColour As Drawing.Color
    Private myLightColour As Drawing.Color

    Public Sub New(aMessageText As String,
                   aTimeReceived As Double,
                   aDayTimeReceived As Double,
                   ByVal aFlashForNew As Boolean,
                   aReferenceCars As String(),
                   aUICarManager As BasicUICarManager,
                   anIsBlackBackground As Boolean,
                   aDeltaTime As Double,
                   nDecimals As Integer)
        MyBase.New()
        ' Text and background mode must be set before UpdateColouring, which reads MessageText
        ' and, in the default case, BlackBackground.
        MessageText = aMessageText
        BlackBackground = anIsBlackBackground
        UpdateColouring(aReferenceCars, aUICarManager)
        MessageTime.SetTruncated(False)
        MessageTime.SetDisplayInSeconds(False)
        MessageTime.SetValue(aTimeReceived)

        UpdateMessageDayTimeWithDelta(aDayTimeReceived, aDeltaTime)
        MessageDayTime.SetDisplayInSeconds(False)
        MessageOriginalDayTime = aDayTimeReceived

        myCreatedTime = DateTime.Now
        UpdateNumberOfDecimals(nDecimals)
        ' Without flashing, the creation time is pushed back so UpdateFlashTicker always clears
        ' the flag.
        If aFlashForNew = False Then
            CancelNewItemTick()
        End If
    End Sub

    Public Sub UpdateNumberOfDecimals(nDecimals As Integer)
        MessageTime.SetNumberOfDecimals(nDecimals)
        MessageDayTime.SetNumberOfDecimals(nDecimals)
    End Sub

    ''' <summary>
    ''' The delta is in hours and the day time in seconds; for example 82800 + 3600 * 2 = 90000
    ''' wraps to 3600.
    ''' </summary>
    Public Sub UpdateMessageDayTimeWithDelta(anOriginalDayTime As Double, aDeltaTime As Double)
        Dim hours As Double = anOriginalDayTime + (3600 * aDeltaTime)
        Dim _24hours = 86400 '' 24 hours in seconds
        ' VB Mod keeps the sign of the dividend, so adding a day before the second Mod maps
        ' negatives into range: 1800 + 3600 * -1 = -1800, then (-1800 + 86400) Mod 86400 = 84600.
        hours = ((hours Mod _24hours) + _24hours) Mod _24hours
        MessageDayTime.SetValue(hours)
    End Sub

    ''' <summary>
    ''' Always resets the highlight first; a car match takes precedence over any keyword, and
    ''' keywords are matched against the lowercased text, so case does not matter.
    ''' </summary>
    Public Sub UpdateColouring(aReferenceCars As String(), aUICarManager As BasicUICarManager)

        IsCarHighlighted = False

        Dim lwr As String
        lwr = MessageText.ToLower
        Dim foundIndex As String = String.Empty
        ' With no reference cars the word search is skipped and only the keyword rules apply.
        If aReferenceCars.Count > 0 Then
            Dim words = Regex.Split(lwr, "\s+")
            CleanWords(words)


            foundIndex = SearchForRefCar(aReferenceCars, words)
        End If
        If Not String.IsNullOrEmpty(foundIndex) Then
            Dim col = aUICarManager.GetColourForCar(foundIndex)
            ' If the car has no colour, the existing colour pair is left unchanged and the message
            ' is not marked as highlighted.
            If col <> Color.Empty Then
                myDarkColour = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(col)
                myLightColour = col
                IsCarHighlighted = True
            End If
        Else
            '' safty car, FCY, green, red, ufcy etc stuff here (customizable)
            If lwr.Contains("yellow removed") OrElse lwr.Contains("slow zone removed") Then
                ' The branch order matters: "yellow removed" must be tested before plain "yellow",
                ' "virtual safety car" before "safety", and "prepare for fcy" before "fcy", or the
                ' more general keyword would win.
                myDarkColour = Color.Black
                myLightColour = Color.LightGreen

            ElseIf lwr.Contains("virtual safety car") Then
                ApplyTrackStatusColour(Enums.eTrackStatus.vsc)
            ElseIf lwr.Contains("prepare for fcy") Then
                ApplyTrackStatusColour(Enums.eTrackStatus.prepareForFUYC)
            ElseIf lwr.Contains("full course yellow") OrElse lwr.Contains("fcy") Then
                ApplyTrackStatusColour(Enums.eTrackStatus.fcy)

            ElseIf lwr.Contains("yellow") Then
                myDarkColour = Color.Black
                myLightColour = Color.Yellow
            ElseIf lwr.Contains("safety") Then
                ApplyTrackStatusColour(Enums.eTrackStatus.safetyCar)

            ElseIf lwr.Contains("slow zone") OrElse lwr.Contains("slowzone") OrElse lwr.Contains("next slow at") Then
                ApplyTrackStatusColour(Enums.eTrackStatus.sectionClosed)

            ElseIf lwr.Contains("code 120") Then
                ApplyTrackStatusColour(Enums.eTrackStatus.code120)
            ElseIf lwr.Contains("code 60") Then
                ApplyTrackStatusColour(Enums.eTrackStatus.code60)
            ElseIf lwr.Contains("green") Then
                ApplyTrackStatusColour(Enums.eTrackStatus.green)
            ElseIf lwr.Contains("chequered") OrElse lwr.Contains("checkered") Then
                ' Chequered reverses the usual pairing, giving a black background with white text
                ' when not flashing.
                myDarkColour = Color.White
                myLightColour = Color.Black
            ElseIf lwr.Contains("red flag") Then
                ApplyTrackStatusColour(Enums.eTrackStatus.red)
            Else
                ApplyDefaultColour()
            End If
        End If
    End Sub

    Private Sub ApplyTrackStatusColour(ByVal status As Enums.eTrackStatus)
        Dim col As Color = WinFormsControlsUserOptions.GetTrackStatusColour(status)
        ' Transparent means no colour is configured for that status, so the black/white default is
        ' used instead.
        If col = Color.Transparent Then
            ApplyDefaultColour()
            Exit Sub
        End If
        myLightColour = col
        myDarkColour = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(col)
    End Sub
    Private Sub ApplyDefaultColour()
        ' The light colour acts as the background when not flashing, so it follows the chosen
        ' background mode.
        If BlackBackground = True Then
            myDarkColour = Color.White
            myLightColour = Color.Black
        Else
            myDarkColour = Color.Black
            myLightColour = Color.White
        End If
    End Sub

    ''' <summary>
    ''' Cleans the array in place so the caller's words array is the one searched afterwards; "cars"
    ''' is folded into "car" so plural mentions trigger the car rule.
    ''' </summary>
    Private Sub CleanWords(aWords() As String)
        For idx As Integer = 0 To aWords.Count - 1
            Dim w As String = aWords(idx)
            w = w.Replace("#", "")
            w = w.Replace("<", "")
            w = w.Replace(">", "")
            w = w.Replace("-", "")
            w = w.Replace(",", "")
            w = w.Replace(".", "")
            w = w.Replace(":", "")
            w = w.Replace("&", "")
            w = w.Replace("and", "")
            If w = "cars" Then
                w = "car"
            End If
            aWords(idx) = w
        Next
    End Sub

    ''' <summary>
    ''' Returns the first reference car found, or an empty string; for "car 7 and 9", cleaning turns
    ''' "and" into an empty word, so only "7" is checked.
    ''' </summary>
    Public Function SearchForRefCar(aReferenceCars As String(), aWords() As String) As String
        For idx = 0 To aWords.Count - 1
            Dim w = aWords(idx)
            ' Only the first word can be a bare car number; for "5 minutes to go" the 5 is skipped
            ' as a duration.
            If idx = 0 AndAlso IsNumeric(w) Then
                ' A leading number followed by a time unit is a duration, not a car number.
                If idx < aWords.Count - 1 AndAlso (
                        aWords(idx + 1).StartsWith("second") OrElse
                        aWords(idx + 1).StartsWith("minute") OrElse
                        aWords(idx + 1) = "min" OrElse
                        aWords(idx + 1) = "sec") Then
                    Continue For
                Else
                    If aReferenceCars.Contains(w) Then
                        Return w
                    Else
                        ' A leading number that is not a reference car is treated like "car", so
                        ' "12 14 contact" goes on to test 14.
                        w = "car"
                    End If
                End If
            End If
            ' After a standalone "car", empty words are skipped and the first numeric word decides
            ' the result: a match returns it, a non-match ends the whole search with an empty
            ' string.
            If w = "car" Then
                For idx2 = idx + 1 To aWords.Count - 1
                    Dim following As String = aWords(idx2)
                    If Not String.IsNullOrEmpty(following) Then
                        If Not IsNumeric(following) Then
                            Exit For
                        Else
                            If aReferenceCars.Contains(following) Then
                                Return following
                            Else
                                Return String.Empty
                            End If
                        End If
                    End If
                Next
            ElseIf w.Contains("car") Then
                ' Handles joined forms such as "car7"; if that fails, later numeric words are
                ' tried one by one until a non-numeric word, and the search then continues with
                ' the next word instead of returning.
                Dim carNumber = w.Replace("car", "")
                If IsNumeric(carNumber) AndAlso aReferenceCars.Contains(carNumber) Then
                    Return carNumber
                Else
                    For idx2 = idx + 1 To aWords.Count - 1
                        Dim following As String = aWords(idx2)
                        If Not String.IsNullOrEmpty(following) Then
                            If Not IsNumeric(following) Then
                                Exit For
                            Else
                                If aReferenceCars.Contains(following) Then
                                    Return following
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Unlike UpdateColouring, this uses a plain case-sensitive substring test on the original
    ''' text, with no word splitting, and returns whether a highlight was applied.
    ''' </summary>
    Public Function UpdateColouringManually(aReferenceCar As String, aUICarManager As BasicUICarManager) As Boolean
        IsCarHighlighted = False
        If MessageText.Contains(aReferenceCar) = False Then
            Return False
        End If

        Dim col = aUICarManager.GetColourForCar(aReferenceCar)
        If col <> Color.Empty Then
            myDarkColour = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(col)
            myLightColour = col
            IsCarHighlighted = True
            Return True
        End If
        Return False
    End Function

    Public Sub CancelNewItemTick()
        ' Subtracting the full flashing window makes the elapsed time exceed the window on the
        ' next UpdateFlashTicker call.
        myCreatedTime = myCreatedTime.Subtract(New TimeSpan(0, 1, 0))
        myNewItemTimerTickFlag = False
    End Sub


    Public Sub UpdateFlashTicker(ByVal aFlag As Boolean)
        ' Once more than a minute has passed since creation, the flag stays false and the colours
        ' settle on light background and dark text.
        If System.DateTime.Now - myCreatedTime > myDurationForNewItemFlashing Then
            myNewItemTimerTickFlag = False
        Else
            myNewItemTimerTickFlag = aFlag
        End If
    End Sub

    Public Function GetBackgroundColour() As Drawing.Color
        ' While the flag is set, the dark and light colours swap roles, producing the flash.
        If myNewItemTimerTickFlag Then
            Return myDarkColour
        Else
            Return myLightColour
        End If
    End Function

    Public Function GetForegroundColour() As Drawing.Color
        If myNewItemTimerTickFlag Then
            Return myLightColour
        Else
            Return myDarkColour
        End If
    End Function


End Class
