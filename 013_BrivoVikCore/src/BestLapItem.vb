' Tracks the best lap, by lowest or by highest value, and a best rolling lap made from the latest
' time of each sector. BestLapItem takes candidate laps through SetBestTime and keeps the lap
' number, driver, lap ID, stint ID and sector details of the current best. It can also query the
' lap table through a SelectResultInbox. The fastest qualifying lap then arrives asynchronously in
' ReceiveData, which raises UpdateRequired. BestRollingLapItem keeps one time per sector name and
' sums them whenever every sector has a value.
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

''' <summary>
''' Holds one best-lap record and acts as the receiver of its own database selects. The transaction
''' IDs and the client ID are exposed through the receiver interface so that results can be routed
''' back to ReceiveData.
''' </summary>
Public Class BestLapItem
    Implements ISelectStatementReceiver


    ''' <summary>
    ''' Current best value. It starts at Double.MaxValue for lowest-is-best items and
    ''' Double.MinValue for highest-is-best items, so any positive candidate beats it.
    ''' </summary>
    Private myValue As Double = Double.MaxValue
    Private myMaxIsBest As Boolean = False
    Private myBestIn As Integer = 0
    ''' <summary>
    ''' Set to Double.MaxValue by the seven-argument SetBestTime, which has no elapsed time to
    ''' store; BestLapElapsedTime reports that state as 0.
    ''' </summary>
    Private myBestLapElapsedTime As Double= 0   
    Private myBestBy As String = ""
    Private myBestID As Guid
    Private myStintID As Guid

    ''' <summary>
    ''' Nothing until a best lap with sector details is stored or the Add methods create it. It is
    ''' cleared by every reset or forced update.
    ''' </summary>
    Private myBestSectorsInformation As BestLapBestSectorsInformation

    Public Function GetBestLapBestSectorsInformation() As BestLapBestSectorsInformation
        Return myBestSectorsInformation
    End Function

    ''' <summary>
    ''' Lazily creates the container, then files the sector under track sectors or non-track sectors
    ''' according to isOnTrack.
    ''' </summary>
    Public Sub AddSectorForBestLap(sectorTime As Double, sectorName As String, isOnTrack As Boolean, aBestLapExtraInfo As BestLapExtraInfo)
        If myBestSectorsInformation Is Nothing Then myBestSectorsInformation = New BestLapBestSectorsInformation()

        If isOnTrack Then
            myBestSectorsInformation.SectorTimesFromBestLap.Add(New BestSectorTimeInfo(sectorName, sectorTime, aBestLapExtraInfo))
        Else
            myBestSectorsInformation.NonTrackSectorsFromBestLap.Add(New BestSectorTimeInfo(sectorName, sectorTime, aBestLapExtraInfo))
        End If

    End Sub

    ''' <summary>
    ''' Speed traps reuse BestSectorTimeInfo, with the speed in the time slot and an empty
    ''' extra-info object.
    ''' </summary>
    Public Sub AddSpeedTrapForBestLap(trapSpeed As Double, trapName As String)
        If myBestSectorsInformation Is Nothing Then myBestSectorsInformation = New BestLapBestSectorsInformation()
        myBestSectorsInformation.SpeedTrapsFromBestLap.Add(New BestSectorTimeInfo(trapName, trapSpeed, New BestLapExtraInfo())) 
    End Sub

    Public Event UpdateRequired(aBestLapItem As BestLapItem)

    Public ReadOnly Property BestTime As Double
        Get
            ' A highest-is-best item that has not yet received a value still holds MinValue. It
            ' reports MaxValue, the same "no best yet" value that lowest-is-best items use.
            If myValue = Double.MinValue Then
                Return Double.MaxValue
            End If

            Return myValue
        End Get
    End Property


    Public ReadOnly Property BestLapIn As Integer
        Get
            Return myBestIn
        End Get
    End Property

    Public ReadOnly Property BestLapElapsedTime As Double
        Get
            If myBestLapElapsedTime = Double.MaxValue Then
                Return 0
            End If

            Return myBestLapElapsedTime
        End Get

    End Property

    Public ReadOnly Property BestLapID As Guid
        Get
            Return myBestID
        End Get
    End Property

    Public ReadOnly Property BestLapBy As String
        Get
            Return myBestBy
        End Get
    End Property

    Public ReadOnly Property BestLapStintID() As Guid
        Get
            Return myStintID
        End Get
    End Property

    ''' <summary>
    ''' The ID columns and ID values are paired by index. Each pair becomes one equality condition
    ''' in the WHERE clause of the database query.
    ''' </summary>
    Private myIDColumns() As String = New String() {}
    Private myIDValues() As String = New String() {}
    Private myColumnNames() As String = New String() {}
    Private myAliases() As String = New String() {}
    Private myColmnNameTypes() As Type = New Type() {}

    Private myDBInbox As SelectResultInbox

    Private myName As String = ""

    Public Sub New()
        myMaxIsBest = False
        myValue = Double.MaxValue
    End Sub

    ''' <summary>
    ''' Only this constructor enables database queries. The column, type and alias arrays are
    ''' parallel, and ReceiveData reads results by these positions: 0 becomes BestLapBy, 1 the lap
    ''' number, 2 the time, and so on up to 7, the stint ID.
    ''' </summary>
    Public Sub New(anIDColumns() As String, anIDValues() As String, anIDColumnName As String, aDBInbox As SelectResultInbox, aName As String)
        myMaxIsBest = False
        myValue = Double.MaxValue
        myIDColumns = anIDColumns
        myIDValues = anIDValues 

        myName = aName

        myColumnNames = New String() {anIDColumnName, "LapNumber", "Laptime", "DriverID AS DID", "CarID AS CID", "CategoryID AS CatID", "LapID", "StintID"}
        myColmnNameTypes = New Type() {GetType(String), GetType(Integer), GetType(Double), GetType(String), GetType(String), GetType(String), GetType(String), GetType(Guid)}
        myAliases = New String() {anIDColumnName, "LapNumber", "Laptime", "DID", "CID", "CatID", "LapID", "StintID"}
            myDBInbox = aDBInbox
    End Sub

    ''' <summary>
    ''' The direction is fixed here. Reset later restores the start value that matches it.
    ''' </summary>
    Public Sub New(aMaxIsBest As Boolean)
        myMaxIsBest = aMaxIsBest
        If myMaxIsBest Then
            myValue = Double.MinValue
        Else
            myValue = Double.MaxValue
        End If

    End Sub  

    ''' <summary>
    ''' Overwrites only the value and clears the IDs and sectors. The lap number, driver and elapsed
    ''' time keep whatever they held before.
    ''' </summary>
    Public Sub ForceUpdate(ByVal aBestTime As Double)
        myValue = aBestTime
        myBestID = Guid.Empty
        myStintID = Guid.Empty
        myBestSectorsInformation = Nothing
    End Sub

    Public Sub ForceUpdate(ByVal aBestTime As Double, aBestIn As Integer, aBestLapElapsedTime As Double, ByVal anUpdateFromDatabase As Boolean)
        myValue = aBestTime
        myBestIn = aBestIn
        myBestLapElapsedTime = aBestLapElapsedTime
        myBestSectorsInformation = Nothing

        ' The fetched lap replaces aBestTime only if its time is equal or lower, because
        ' ReceiveData accepts aTime <= myValue.
        If anUpdateFromDatabase Then
            If Not myDBInbox Is Nothing Then
                Dim aTransactionID As Guid = Guid.NewGuid
                Dim aWhereString As String = ""
                Dim aParameterList As New List(Of GenericParameter)
                If myIDColumns.Count > 0 Then

                    ' Joins all but the last ID column with " AND " and appends the last one
                    ' alone. For example, columns {SessionID, CarID} give "SessionID=@a123 AND
                    ' CarID=@a456". Each name is a random parameter bound to the ID value at the
                    ' same index.
                    For a As Integer = 0 To myIDColumns.Count - 2
                        Dim aParameterName As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next().ToString
                        Dim aParameterValue As String = myIDValues(a).ToString
                        aParameterList.Add(New GenericParameter(aParameterName, aParameterValue))
                        aWhereString = aWhereString & myIDColumns(a).ToString & "=" & aParameterName & " AND "
                    Next
                    Dim aParameterName2 As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next().ToString
                    Dim aParameterValue2 As String = myIDValues(myIDValues.Count - 1).ToString
                    aParameterList.Add(New GenericParameter(aParameterName2, aParameterValue2))
                    aWhereString &= myIDColumns(myIDColumns.Count - 1).ToString & "=" & aParameterName2
                End If
                ' myAllowFirstLapAsBest comes from the most recent SetBestTime call. Pit laps, in
                ' laps, out laps, track-limit laps and non-positive times are always excluded, and
                ' lap 1 is admitted only if it is not an in lap.
                If myAllowFirstLapAsBest = True Then
                    aWhereString &= " AND ((Pit=0 AND InLap=0 AND OutLap=0)  OR (LapNumber=1 And InLap=0)) AND Laptime>0 AND TrackLimits=0"
                Else
                    aWhereString &= " AND Pit=0 AND InLap=0 AND OutLap=0 AND Laptime>0 AND TrackLimits=0"
                End If 
                ' The query asks for one row ordered by ascending lap time, so the single row
                ' returned is the fastest qualifying lap.
                Dim aMessage As New DB_SubmitSelectMessage(myClientID, aTransactionID, "LapTable JOIN CompetitorTable ON LapTable.CarID=CompetitorTable.ID", myColumnNames, myColmnNameTypes, aWhereString, Me, 1, "LapTime ASC", myAliases, Nothing, aParameterList)
                ' The ID is recorded before submission so that the result can be matched to this
                ' receiver when it arrives.
                myTransactionIDList.Add(aTransactionID)
                myDBInbox.SubmitSelectStatement(Me, aMessage)
            End If
        End If
    End Sub

    Public Sub ForceDatabaseUpdate()
        If Not myDBInbox Is Nothing Then
            ' The value is reset to MaxValue so that whatever row comes back is accepted by the
            ' aTime <= myValue test in ReceiveData.
            myValue = Double.MaxValue
            myBestSectorsInformation = Nothing
            Dim aWhereString As String = ""
            Dim aParameterList As New List(Of GenericParameter) 
            Dim aTransactionID As Guid = Guid.NewGuid

            If myIDColumns.Count > 0 Then
                For a As Integer = 0 To myIDColumns.Count - 2
                    Dim aParameterName As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next().ToString
                    Dim aParameterValue As String = myIDValues(a).ToString
                    aParameterList.Add(New GenericParameter(aParameterName, aParameterValue))
                    aWhereString = aWhereString & myIDColumns(a).ToString & "=" & aParameterName & " AND "
                Next
                Dim aParameterName2 As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next().ToString
                Dim aParameterValue2 As String = myIDValues(myIDValues.Count - 1).ToString
                aParameterList.Add(New GenericParameter(aParameterName2, aParameterValue2))
                aWhereString &= myIDColumns(myIDColumns.Count - 1).ToString & "=" & aParameterName2
            End If  

            If myAllowFirstLapAsBest = True Then
                aWhereString &= " AND ((Pit=0 AND InLap=0 AND OutLap=0)  OR (LapNumber=1 And InLap=0)) AND Laptime>0 AND TrackLimits=0"
            Else
                ' Unlike ForceUpdate, this branch also excludes lap 1 explicitly with LapNumber >
                ' 1.
                aWhereString &= " AND Pit=0 AND InLap=0 AND OutLap=0 AND Laptime>0 AND TrackLimits=0 AND LapNumber > 1"
            End If
            Dim aMessage As New DB_SubmitSelectMessage(myClientID, aTransactionID, "LapTable JOIN CompetitorTable ON LapTable.CarID=CompetitorTable.ID", myColumnNames, myColmnNameTypes, aWhereString, Me, 1, "LapTime ASC", myAliases, Nothing, aParameterList)
            myTransactionIDList.Add(aTransactionID)
            myDBInbox.SubmitSelectStatement(Me, aMessage) 
        End If

    End Sub

    ''' <summary>
    ''' Replaces the ID pairs that later database queries use. It does not touch the stored best.
    ''' </summary>
    Public Sub UpdateSubjectIDAndColumn(anIDColumns() As String, anIDValues() As String) 
        myIDColumns = anIDColumns
        myIDValues = anIDValues 
    End Sub

    ''' <summary>
    ''' Restores the direction-specific start value and clears all the details of the best lap.
    ''' </summary>
    Public Sub Reset()
        If myMaxIsBest Then
            myValue = Double.MinValue
        Else
            myValue = Double.MaxValue
        End If

        myBestIn = 0
        myBestLapElapsedTime = 0
        myBestBy = ""  
        myBestID = Guid.Empty
        myStintID = Guid.Empty
        myBestSectorsInformation = Nothing
    End Sub

    Public Sub SetBestByDriver(ByVal bestBy As String)
        myBestBy = bestBy
    End Sub

    Private myAllowFirstLapAsBest As Boolean = False

    ''' <summary>
    ''' Records the first-lap setting even when the lap is rejected, which changes the filter of
    ''' later database queries. Lap numbers below 1 are always refused, and lap 1 is refused unless
    ''' first laps are allowed. The candidate must be positive and strictly better; for example,
    ''' with a best of 92.5, a lap of 91.8 is stored and a lap of 92.5 returns False.
    ''' </summary>
    Public Function SetBestTime(ByVal aNewTime As Double, ByVal aBestIn As Integer, ByVal aBestBy As String, ByVal aLapID As Guid, aStintID As Guid, anAllowFirstLapAsBest As Boolean, extraInfo As BestLapExtraInfo, Optional bestSectorsInformation As BestLapBestSectorsInformation = Nothing) As Boolean
        myAllowFirstLapAsBest = anAllowFirstLapAsBest

        If aBestIn < 1 Then

            Return False
        ElseIf aBestIn = 1 AndAlso anAllowFirstLapAsBest = False Then
            Return False
        ElseIf myMaxIsBest Then
            If aNewTime > 0 AndAlso aNewTime > myValue Then
                myValue = aNewTime
                myBestIn = aBestIn
                myBestBy = aBestBy
                myBestID = aLapID
                myStintID = aStintID

                ' Replaced even with Nothing, so a new best without sector details discards the
                ' previous sector details.
                myBestSectorsInformation = bestSectorsInformation

                Return True
            Else
                Return False
            End If
        Else
            If aNewTime > 0 AndAlso aNewTime < myValue Then
                myValue = aNewTime
                ' This overload has no elapsed time, so the value is marked as unknown and
                ' BestLapElapsedTime reports 0.
                myBestLapElapsedTime = Double.MaxValue
                myBestIn = aBestIn
                myBestBy = aBestBy
                myBestID = aLapID
                myStintID = aStintID

                myBestSectorsInformation = bestSectorsInformation

                Return True
            Else
                Return False
            End If
        End If
    End Function


    Public Function SetBestTime(ByVal aNewTime As Double, ByVal aBestIn As Integer, aBestLapElapsedTime As Double, ByVal aBestBy As String, ByVal aLapID As Guid, aStintID As Guid, anAllowFirstLapAsBest As Boolean, extraInfo As BestLapExtraInfo, Optional bestSectorsInformation As BestLapBestSectorsInformation = Nothing) As Boolean
        myAllowFirstLapAsBest = anAllowFirstLapAsBest

        If aBestIn < 1 Then
            Return False
        ElseIf aBestIn = 1 AndAlso anAllowFirstLapAsBest = False Then
            Return False
        ElseIf myMaxIsBest Then
            If aNewTime > 0 AndAlso aNewTime > myValue Then
                myValue = aNewTime
                myBestIn = aBestIn
                myBestLapElapsedTime = aBestLapElapsedTime
                myBestBy = aBestBy
                myBestID = aLapID
                myStintID = aStintID

                myBestSectorsInformation = bestSectorsInformation

                Return True
            Else
                Return False
            End If
        Else
            ' An equal time on the same lap number is also accepted, which lets a resend of that
            ' lap refresh its elapsed time and IDs. For example, with a best of 92.5 on lap 7, a
            ' lap of 92.5 on lap 7 is stored and a lap of 92.5 on lap 9 is not. The
            ' highest-is-best branch has no such tie case.
            If aNewTime > 0 AndAlso (aNewTime < myValue OrElse (aNewTime = myValue AndAlso aBestIn = myBestIn)) Then
                myValue = aNewTime
                myBestIn = aBestIn
                myBestLapElapsedTime = aBestLapElapsedTime
                myBestBy = aBestBy
                myBestID = aLapID
                myStintID = aStintID

                myBestSectorsInformation = bestSectorsInformation

                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Makes the same checks as the seven-argument SetBestTime without changing any state. Equal
    ''' times always return False here.
    ''' </summary>
    Public Function IsBestTime(ByVal aNewTime As Double, ByVal aBestIn As Integer, anAllowFirstLapAsBest As Boolean) As Boolean
        If aBestIn < 1 Then
            Return False
        ElseIf aBestIn = 1 AndAlso anAllowFirstLapAsBest = False Then
            Return False
        ElseIf myMaxIsBest Then
            If aNewTime > 0 AndAlso aNewTime > myValue Then
                Return True
            Else
                Return False
            End If
        Else
            If aNewTime > 0 AndAlso aNewTime < myValue Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Sub HandleRecipientDeregistration() Implements ISelectStatementReceiver.HandleRecipientDeregistration

    End Sub

    Public Property DriverFromDatabase() As String = ""

    Public Property CarFromDatabase() As String = ""

    Public Property CategoryFromDatabase() As String = ""

    ''' <summary>
    ''' DataStruct is indexed by column and then by row, and only row 0 is read. The
    ''' database-derived driver, car and category are stored even when the row does not beat the
    ''' current best.
    ''' </summary>
    Public Function ReceiveData(ByVal message As DB_SelectStatementResultMessage) As Boolean Implements ISelectStatementReceiver.ReceiveData
        If Not (message.DataStruct Is Nothing) Then
            Dim aSessionID As String = message.DataStruct(0)(0)
            Dim aNewBestLap As Integer = message.DataStruct(1)(0)
            Dim aTime As Double = message.DataStruct(2)(0)
            Dim aDriverID As String = message.DataStruct(3)(0)
            DriverFromDatabase = aDriverID
            Dim aCarID As String = message.DataStruct(4)(0)
            CarFromDatabase = aCarID
            Dim aCategoryID As String = message.DataStruct(5)(0)
            CategoryFromDatabase = aCategoryID
            Dim aLapID As String = message.DataStruct(6)(0)
            Dim aStintID As Guid = message.DataStruct(7)(0)

            ' Ties are accepted. Only the value, lap number, BestLapBy, stint ID and lap ID
            ' change; the elapsed time and sectors stay as set by the forced update.
            If aTime <= myValue Then
                myBestBy = aSessionID
                myBestIn = aNewBestLap
                myValue = aTime
                myStintID = aStintID
                ' If the lap ID text does not parse, TryParse leaves myBestID as Guid.Empty.
                Guid.TryParse(aLapID,myBestID) 
                RaiseEvent UpdateRequired(Me)
            End If
        Else
            ' An empty result still raises the event, so listeners refresh after a query even when
            ' nothing was found. A row that is worse than the current best raises nothing.
            RaiseEvent UpdateRequired(Me)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Every submitted query adds an ID here, and nothing in this class removes one.
    ''' </summary>
    Private myTransactionIDList As New List(Of Guid)
    Public ReadOnly Property TransactionIDList() As List(Of Guid) Implements ISelectStatementReceiver.TransactionIDList
        Get
            Return myTransactionIDList
        End Get
    End Property

    ''' <summary>
    ''' A new identity is created for each instance and sent with each select message.
    ''' </summary>
    Private myClientID As Guid = Guid.NewGuid
    Public ReadOnly Property ClientID() As Guid Implements ISelectStatementReceiver.ClientID
        Get
            Return myClientID
        End Get
    End Property
End Class


''' <summary>
''' Computes a rolling lap, the sum of the most recent time of each sector, and keeps the lowest
''' complete sum seen together with a copy of its sector times.
''' </summary>
Public Class BestRollingLapItem 

    Private myNumberOfSectors As Integer
    ''' <summary>
    ''' Keyed by sector name. Double.MaxValue marks a sector with no time yet.
    ''' </summary>
    Private myListOfSectors As Dictionary(Of String, Double) = new Dictionary(Of String, Double)()
    Private myCurrentBestRollingLap As Double = Double.MaxValue
    Private myCurrentBestRollingLapSectors As Dictionary(Of String, Double)
    Private myCurrentRollingLap As Double = Double.MaxValue

    Public Property DriverID As String = ""                                     
    Public ReadOnly Property CurrentBestRollingLap() As Double
        Get
            Return myCurrentBestRollingLap
        End Get
    End Property

    Public ReadOnly Property CurrentBestRollingLapSectors() As Dictionary(Of String, Double)
        Get
            Return myCurrentBestRollingLapSectors
        End Get
    End Property

    Public ReadOnly Property CurrentRollingLap() As Double
        Get
            Return myCurrentRollingLap
        End Get
    End Property

    ''' <summary>
    ''' Replaces the keys with the given sector names, each starting with no time. Duplicate names
    ''' make Dictionary.Add throw.
    ''' </summary>
    Public Sub SetNumberOfSectors(aListOfSectors As List(Of SectorTimeInfo))
        myNumberOfSectors = aListOfSectors.Count
        If Not myListOfSectors Is Nothing Then myListOfSectors.Clear()

        For Each aSectorTimeInfo As SectorTimeInfo In aListOfSectors
            myListOfSectors.Add(aSectorTimeInfo.SectorName, Double.MaxValue)
        Next
    End Sub

    Public Sub ResetSectorTimes()
        ' The keys are copied with ToList first, because assigning to the dictionary while
        ' enumerating its live Keys collection throws.
        myListOfSectors.Keys.ToList.ForEach(Sub(x) myListOfSectors(x) = Double.MaxValue)
    End Sub

    Public Function UpdateBestRollingLap(aSectorIndex As Integer, aSectorName As String, aSectorTime As Double) As Boolean
        ' After Reset(True), or before SetNumberOfSectors, the dictionary is empty. Every index
        ' then fails this test, and the exception below is thrown.
        If aSectorIndex < myListOfSectors.Count Then
            ' The indexer overwrites the time of an existing name or adds a new entry for an
            ' unknown one.
            myListOfSectors(aSectorName) = aSectorTime

            Dim aReturnValue As Boolean
            Dim aCalculatedRollingLap As Double = CalculateCurrentRollingLap()
            ' The current rolling lap keeps its last complete value while any sector is still
            ' missing.
            If aCalculatedRollingLap <> Double.MaxValue Then  myCurrentRollingLap = aCalculatedRollingLap
            If aCalculatedRollingLap < myCurrentBestRollingLap Then
                myCurrentBestRollingLap = aCalculatedRollingLap
                ' A copy is taken so that later sector updates do not alter the stored best
                ' sectors.
                myCurrentBestRollingLapSectors = new Dictionary(Of String, Double)(myListOfSectors)
                aReturnValue = True 
            Else
                aReturnValue = False 
            End If

            Return aReturnValue
        Else
            'This will happen always if the track information hasn't been initialized properly
            'We cannot calculate the rolling lap because we don't have all the information

            Throw New TrackInformationNotInitializedException("Track information not initialized in best rolling lap.")
        End If
    End Function

    Private Function CalculateCurrentRollingLap() As Double
        ' Any sector still at MaxValue means the lap is incomplete. For example, with S1=30.1,
        ' S2=31.4 and S3 missing, the result is MaxValue; once S3=29.0 arrives, the result is
        ' 90.5.
        If myListOfSectors.Values.ToList().Contains(Double.MaxValue) Then
            Return Double.MaxValue
        Else
            Return myListOfSectors.Values.ToList().Sum()
        End If
    End Function

    ''' <summary>
    ''' With resetSectors False, the sector times are kept, not cleared, so the next update can
    ''' produce a complete rolling lap at once from the older times.
    ''' </summary>
    Public Sub Reset( resetSectors As Boolean)
        If resetSectors Then myListOfSectors.Clear()
        myCurrentBestRollingLap = Double.MaxValue
        myCurrentBestRollingLapSectors = Nothing
        myCurrentRollingLap = Double.MaxValue 
    End Sub  
End Class
