' Provides the shared state and bookkeeping for averages computed from database rows. It stores
' the query settings (id and value columns, table expression and the paired subject-id filter
' arrays), the sort direction, and the last average and worst value. Subclasses implement
' ReceiveData to handle select results, which are matched to this receiver through ClientID and
' TransactionIDList. They compute results through one of the CalculateXBestLapsAverage overloads,
' which store them via SetAverage. Reset and HandleRecipientDeregistration both drop the waiting
' flag and the holding list together, so pending database state is discarded as one unit.
Imports System.Data.Common
Imports Meta.Numerics
Imports Meta.Numerics.Statistics
Imports BeldeVel.Core.NETStandard

Public MustInherit Class AbstractBaseAverge(Of IdType)
    Implements ISelectStatementReceiver

#Region "member variables"

    ''' <summary>
    ''' Direction decides which end of the data counts as worst: with Ascending smaller values are
    ''' better, so the worst value is the maximum; with Descending it is the minimum.
    ''' </summary>
    Private myDirection As ComponentModel.ListSortDirection = ComponentModel.ListSortDirection.Ascending

    Protected myComponentName As String
    ''' <summary>
    ''' Double.MaxValue marks that no average has been computed yet; SpeedTrapResultsInfo compares
    ''' against it to decide whether a reported average is valid.
    ''' </summary>
    Private myAverage As Double = Double.MaxValue
    Private myWorstValue As Double = Double.MaxValue
    Protected myDbInbox As SelectResultInbox
    Protected myIdColumnName As String
    Protected myValueColumnName As String
    Protected myTableName As String
    ''' <summary>
    ''' Paired by position with mySubjectId: column i is filtered by value i, e.g. "CarID" with a
    ''' car id, as the callers in this document build them, so both arrays must keep the same length
    ''' and order.
    ''' </summary>
    Protected mySubjectIdColumn() As String
    Protected mySubjectId() As String
    Protected myWaitingForDatabase As Boolean = False
    Protected myDatabaseHoldingList As New List(Of XBestItemStructure(Of IdType))
    Protected myTransactionIDList As New List(Of Guid)

    Protected myFunctionEvaluator As BaseFunctionEvaluator
    ''' <summary>
    ''' A new GUID per instance, so each receiver has its own identity exposed through ClientID.
    ''' </summary>
    Protected myClientID As Guid = System.Guid.NewGuid

#End Region

#Region "database connection functions"

    Public MustOverride Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean Implements ISelectStatementReceiver.ReceiveData

    Public ReadOnly Property Name As String
        Get
            Return myComponentName
        End Get
    End Property


#End Region

#Region "properties"
    Public ReadOnly Property Average As Double
        Get
            Return myAverage
        End Get
    End Property

    Public ReadOnly Property WaitingForDatabase As Boolean
        Get
            Return myWaitingForDatabase
        End Get
    End Property

    Public ReadOnly Property WorstValue As Double
        Get
            Return myWorstValue
        End Get
    End Property

    Public ReadOnly Property Direction As ComponentModel.ListSortDirection
        Get
            Return myDirection
        End Get
    End Property

#End Region

#Region "constructors"
    Public Sub New(ByVal aComponentName As String, ByVal anIdColumnName As String, ByVal aValueColumnName As String, ByVal aTableName As String, ByVal aSubjectId() As String, ByVal aSubjectIdColumn() As String, aDbInbox As SelectResultInbox, ByVal aDirection As ComponentModel.ListSortDirection)

        myComponentName = aComponentName
        myIdColumnName = anIdColumnName
        myValueColumnName = aValueColumnName
        myTableName = aTableName
        mySubjectId = aSubjectId
        mySubjectIdColumn = aSubjectIdColumn
        myDbInbox = aDbInbox
        myDirection = aDirection

    End Sub
#End Region

#Region "average calculations"

    ''' <summary>
    ''' On an empty sample both results stay -1, and that -1 is still stored through SetAverage.
    ''' Example: speeds 300, 310 and 320 with Descending give a mean of 310 and a worst value of
    ''' 300.
    ''' </summary>
    Protected Overridable Function CalculateXBestLapsAverage(ByVal aSample As Sample) As Double

        Dim resultAverage As Double = -1
        Dim resultWorstValue As Double = -1

        If aSample.Any Then

            resultAverage = aSample.Mean

            If myDirection = ComponentModel.ListSortDirection.Ascending Then
                resultWorstValue = aSample.Max
            Else
                resultWorstValue = aSample.Min
            End If

        End If

        SetAverage(resultAverage, resultWorstValue)

        Return resultAverage

    End Function

    ''' <summary>
    ''' On an empty list this returns Double.MaxValue without calling SetAverage, so the previously
    ''' stored Average and WorstValue remain. Example: 90, 92 and 97 with Ascending sum to 279,
    ''' giving 279 / 3 = 93 and a worst value of 97.
    ''' </summary>
    Protected Function CalculateXBestLapsAverage(ByVal aList As List(Of Double)) As Double


        If aList.Count <= 0 Then
            Return Double.MaxValue
        Else

            Dim tmp As Double = 0
            For Each Item As Double In aList
                tmp += Item
            Next

            Dim resultAverage As Double = tmp / aList.Count

            ' IIf evaluates both Max and Min before choosing one; both are safe here because the
            ' list is known to be non-empty.
            SetAverage(resultAverage, CDbl(IIf(myDirection = ComponentModel.ListSortDirection.Ascending, aList.Max, aList.Min)))
            Return resultAverage

        End If

    End Function

#End Region

#Region "common transaction handling"

    ''' <summary>
    ''' use this to register our request and know which statement result is for us
    ''' </summary>
    Public ReadOnly Property TransactionIDList As List(Of Guid) Implements ISelectStatementReceiver.TransactionIDList
        Get
            ' Returns the field itself rather than a copy, so ids that callers add here are the
            ' ones the receiver is matched against.
            Return myTransactionIDList
        End Get
    End Property


#End Region

#Region "dequeue handling"

    Public Sub HandleRecipientDeregistration() Implements ISelectStatementReceiver.HandleRecipientDeregistration

        ' Mirrors Reset, so a deregistered receiver no longer reports that it is waiting and holds
        ' no buffered items.
        myWaitingForDatabase = False
        myDatabaseHoldingList.Clear()

    End Sub

#End Region

#Region "common updates"

    ''' <summary>
    ''' Only swaps the filter arrays; it neither clears pending state nor recalculates.
    ''' </summary>
    Public Sub UpdateSubjectIDAndColumn(ByVal aSubjectId() As String, ByVal aSubjectIdColumn() As String)
        mySubjectId = aSubjectId
        mySubjectIdColumn = aSubjectIdColumn
    End Sub

    Public Overridable Sub Reset()
        myWaitingForDatabase = False
        myDatabaseHoldingList.Clear()
    End Sub

    Public ReadOnly Property ClientID As Guid Implements ISelectStatementReceiver.ClientID
        Get
            Return myClientID
        End Get
    End Property

#End Region

#Region "set average"

    ''' <summary>
    ''' The only place in this class that writes Average and WorstValue.
    ''' </summary>
    Protected Sub SetAverage(ByVal anAverage As Double, ByVal aWorstValue As Double)

        myAverage = anAverage
        myWorstValue = aWorstValue

    End Sub

#End Region


End Class
