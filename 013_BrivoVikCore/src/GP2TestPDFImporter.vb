' Imports timing PDFs for test and race sessions. Text is pulled from each page with iTextSharp
' and matched line by line against regular expressions for driver headings and lap rows, filling
' the inherited car list through GetImportCar and AddLap. A single-file import reads only the
' sector analysis, then aligns each car's first lap to the earliest starter. A race import instead
' overwrites first laps from a second file and can attach pit stops from a third. Both paths then
' call SetElapsedTime, order the laps and pass them with a fixed three-sector track to
' GetHHMessages; ReadSectorList must fill myListOfCars before any of the later steps touch it.
Imports System.IO
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser
Imports System.Text
Imports System.Text.RegularExpressions
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers.Standings
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.DataImport.Implementation.Timing

<DataImporterAttribute("{AF0D09CE-0C66-4989-8401-D90FB64E09E7}", "Formula 2 Offcial Tests", "1.0.0")> _
Partial Public Class GP2TestPDFImporter
	Inherits AbstractCSVImporter
	Implements IDataImporter

	''' <summary>
	''' Timed sessions offer one PDF entry, and only this entry passes True as the third constructor
	''' argument.
	''' </summary>
	Public ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
		Get
			Dim lDesc(0) As Object
			lDesc(0) = New ProtocolFileDescription("Sector Analysis", "PDF|*.pdf", True)
			Return lDesc
		End Get
	End Property

	''' <summary>
	''' The order of these entries matches the path indices StartCSVRead_MultipleFiles reads: 0
	''' sectors, 1 first laps, 2 pit stops.
	''' </summary>
	Public ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
		Get
			Dim lDesc(2) As Object
			lDesc(0) = New ProtocolFileDescription("Sector Analysis", "PDF|*.pdf")
			lDesc(1) = New ProtocolFileDescription("Race History", "PDF|*.pdf")
			lDesc(2) = New ProtocolFileDescription("Pit Stop Summary", "PDF|*.pdf")
			Return lDesc
		End Get
	End Property

	Public Overloads Function StartDataImport(ByVal aFilePaths() As String, ByVal aStartNewSession As Boolean, ByVal aSessionType As eSessionType, ByVal aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
		Dim lImportData As DataImportResult

		' A race import reads several files in order: sector analysis first, the first-lap list
		' second and an optional pit stop summary third. Imports with a single file read only
		' the first path.
		If aFilePaths.Length > 1 Then
			' aMergeSessions is only forwarded on the single-file path.
			lImportData = Me.StartCSVRead_MultipleFiles(aFilePaths.ToList, aStartNewSession, aSessionType)
		Else
			lImportData = Me.StartCSVRead(aFilePaths(0), aStartNewSession, aSessionType, aMergeSessions)
		End If

		Return lImportData
	End Function

	Public Function StartCSVRead(ByVal aFilePath As String, ByVal aCreateNewSession As Boolean, ByVal aSessionType As eSessionType, ByVal aMergeSessions As Boolean) As DataImportResult
		Call ReadSectorList(aFilePath)

		' After sorting, index 0 is the earliest starter and serves as the reference for every
		' other car's first lap.
		myListOfCars = myListOfCars.OrderBy(Function(x) x.StartTime).ToList
		If myListOfCars.Count > 0 AndAlso myListOfCars(0).ListOfLaps.Count > 0 Then
			Dim lStartTime As Double = myListOfCars(0).StartTime
			Dim lLapTime As Double = myListOfCars(0).ListOfLaps(0).LapTime
			For i As Integer = 1 To myListOfCars.Count - 1
				If myListOfCars(i).ListOfLaps.Count > 0 Then
					Dim lSecondCarLapTime As Double = myListOfCars(i).ListOfLaps(0).LapTime
					' Example: reference start 100 with first lap 90, this car starts at 105 with
					' lap 92, so the target is 90 + 5 = 95 and the difference is 3.
					Dim lTargetLapTime As Double = lLapTime + (myListOfCars(i).StartTime - lStartTime)

					' That is how long we have to extend the first sector of the second car
					Dim lDifferenceBetweenLaps As Double = lTargetLapTime - lSecondCarLapTime
					' The whole difference goes into the first sector, so the sectors still add up
					' to the new lap time; this needs at least one sector on the first lap.
					myListOfCars(i).ListOfLaps(0).ListOfSectors(0).SectorTime += lDifferenceBetweenLaps
					myListOfCars(i).ListOfLaps(0).LapTime = lTargetLapTime

				End If
			Next
		End If
		' Runs after the first-lap changes so it works on the adjusted times.
		Call Me.SetElapsedTime(myListOfCars)

		Dim lLaps As List(Of ImportLap) = Me.GetOrderedListOfLaps(myListOfCars)

		Dim lRes = New DataImportResult()
		' The PDF file name without its extension is passed as the first argument.
		lRes.TimingMessages = GetHHMessages(Path.GetFileNameWithoutExtension(aFilePath), myListOfCars, lLaps, Me.CreateDefault3SectorTrack(), aCreateNewSession, aSessionType)

		Return lRes
	End Function
	Public Function StartCSVRead_MultipleFiles(ByVal aListOfFilePaths As List(Of String), ByVal aStartNewSession As Boolean, ByVal aSessionType As eSessionType) As DataImportResult
		Call ReadSectorList(aListOfFilePaths(0))
		' The second path is read only for its first-lap list.
		Dim lListOfFirstLapTimes As List(Of ImportLap) = Me.GetListOfFirstLapTimes(aListOfFilePaths(1))

		For Each lCar In myListOfCars

			For Each lFirstLap In lListOfFirstLapTimes
				' Each car takes the first entry with its ID; Exit For ignores later duplicates.
				If lCar.CarID = lFirstLap.CarID Then
					If lCar.ListOfLaps.Count > 0 Then
						lCar.ListOfLaps(0).LapTime = lFirstLap.LapTime
						If lCar.ListOfLaps(0).ListOfSectors.Count >= 3 Then
							' Example: lap 95.0 with sectors two and three of 30.0 and 32.5 gives
							' a first sector of 32.5.
							lCar.ListOfLaps(0).ListOfSectors(0).SectorTime = lFirstLap.LapTime - lCar.ListOfLaps(0).ListOfSectors(1).SectorTime - lCar.ListOfLaps(0).ListOfSectors(2).SectorTime
						End If
						' Moves the start back by the new first lap, e.g. 200 - 95 = 105.
						lCar.StartTime -= lCar.ListOfLaps(0).LapTime
					End If
					Exit For
				End If
			Next
		Next
		If aListOfFilePaths.Count > 2 Then
			Call Me.HandlePitStops(aListOfFilePaths(2))
		End If

		Call Me.SetElapsedTime(myListOfCars)

		Dim lLaps As List(Of ImportLap) = Me.GetOrderedListOfLaps(myListOfCars)
		Dim lRes = New DataImportResult()
		lRes.TimingMessages = GetHHMessages(Path.GetFileNameWithoutExtension(aListOfFilePaths(0)), myListOfCars, lLaps, Me.CreateDefault3SectorTrack(), aStartNewSession, aSessionType)
		Return lRes
	End Function

	''' <summary>
	''' Reads a pit stop summary in which each driver heading is followed by a team line and one
	''' stop line. It needs both following lines and a lap with that number already loaded.
	''' </summary>
	Private Sub HandlePitStops(ByVal aFilePath As String)
		Using lPDFReader = New PdfReader(aFilePath)
			For index = 1 To lPDFReader.NumberOfPages
				Dim lStrategy As ITextExtractionStrategy = New SimpleTextExtractionStrategy()
				Dim lCurrentText As String = PdfTextExtractor.GetTextFromPage(lPDFReader, index, lStrategy)

				lCurrentText = Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.UTF8, Encoding.UTF8.GetBytes(lCurrentText)))
				Dim lLines As String() = lCurrentText.Split(vbLf)
				Dim lActImportCar As ImportCar
				For lineIndex = 0 To lLines.Count - 1

					If IsNewCar(lLines(lineIndex).Trim()) Then
						' The car ID is the last space-separated token of the heading.
						Dim lCarID = lLines(lineIndex).Trim.Split(" ").Last
						lActImportCar = GetImportCar(lCarID)
						lActImportCar.TeamName = lLines(lineIndex + 1).Trim()
						' Tokens 1 to 3 hold lap number, clock time and stop length; token 0 is
						' not read.
						Dim lPitStopLine = lLines(lineIndex + 2).Trim().Split(" ")
						Dim lLapNumber As Integer = CInt(lPitStopLine(1))
						' The clock time is made relative to the car's start time.
						Dim lTime As Double = LapTimeStrings.ConvertTimeStringToDouble(lPitStopLine(2)) - lActImportCar.StartTime
						Dim lPitTime As Double = CDbl(lPitStopLine(3))
						' Lap numbers are 1-based, so lap 5 is ListOfLaps(4). This replaces any
						' marker ReadSectorList set there, and the out time is the in time plus
						' the stop length.
						lActImportCar.ListOfLaps(lLapNumber - 1).PitStop = New ImportPitStop(lCarID, lTime, lActImportCar.DriverName, lTime + lPitTime, lActImportCar.DriverName)
					End If
				Next
			Next
		End Using
	End Sub

	
	''' <summary>
	''' Builds the fixed track the importer uses: three sectors of 1000 each, chained by their
	''' second and third arguments as 3→1, 1→2 and 2→3.
	''' </summary>
	Protected Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
		Dim lSector1 As SectorInfo = New SectorInfo("S1", "3", "1", 1000, False, True)
		Dim lSector2 As SectorInfo = New SectorInfo("S2", "1", "2", 1000, False, False)
		Dim lSector3 As SectorInfo = New SectorInfo("S3", "2", "3", 1000, True, False)

		Dim lSectors As List(Of SectorInfo) = New List(Of SectorInfo)
		lSectors.Add(lSector1)
		lSectors.Add(lSector2)
		lSectors.Add(lSector3)

		Dim lSpeedTraps As List(Of SectorInfo) = New List(Of SectorInfo)
		Dim lPitlane As List(Of SectorInfo) = New List(Of SectorInfo)

		' All four traps go into the fourth list; the second list stays empty.
		Dim lSpeedTrap1 As SpeedTrapInfo = New SpeedTrapInfo("Speed1", 0)
		Dim lSpeedTrap2 As SpeedTrapInfo = New SpeedTrapInfo("Speed2", 1)
		Dim lSpeedTrap3 As SpeedTrapInfo = New SpeedTrapInfo("Speed3", 2)
		Dim lSpeedTrap4 As SpeedTrapInfo = New SpeedTrapInfo("Speed4", 3)

		Dim lacceleratorTraps As New List(Of SpeedTrapInfo)

		lacceleratorTraps.Add(lSpeedTrap1)
		lacceleratorTraps.Add(lSpeedTrap2)
		lacceleratorTraps.Add(lSpeedTrap3)
		lacceleratorTraps.Add(lSpeedTrap4)


		' A new Guid is created on every call, and 3000 equals the sum of the three sector values.
		Return New AdvTrackInformationMessage(lSectors, lSpeedTraps, lPitlane, lacceleratorTraps, New List(Of SectorInfo), Guid.NewGuid().ToString(), 3000, 3, "3", False)

	End Function
	
	''' <summary>
	''' Matches a lap number and eight times separated by single spaces. The first, third and fifth
	''' times may carry a minutes part, and an optional P may come before the last. The pattern is
	''' unanchored, so it can also match inside a longer line.
	''' </summary>
	Private Function IsNormalLap(ByVal aString As String) As Boolean
		'9 1:49.811 43.356 1:29.361 42.983 1:17.763 39.371 2:10.495 39.620 42.953 P 53.550
		Dim lGP2LapPattern = "\d{1,2}\s(\d{1,3}\:)?\d{1,3}\.\d{1,3}\s\d{1,3}\.\d{1,3}\s(\d{1,3}\:)?\d{1,3}\.\d{1,3}\s\d{1,3}\.\d{1,3}\s(\d{1,3}\:)?\d{1,3}\.\d{1,3}\s\d{1,3}\.\d{1,3}\s\d{1,3}\.\d{1,3}\sP?\s?\d{1,3}\.\d{1,3}"
		Return Regex.IsMatch(aString, lGP2LapPattern)
	End Function

	Private Function IsNewCar(ByVal aString As String) As Boolean
		' a line that only consists otf letters, 
		Dim lDriverPattern = "^(\s*[a-zA-Z]+){2,4}\s\d{1,2}$"

		' Because \s* may be empty, one word of two or more letters can fill the repetition, so a
		' line such as "Ab 12" also matches.
		Return Regex.IsMatch(aString, lDriverPattern)
	End Function

	''' <summary>
	''' Fills myListOfCars from a sector analysis PDF: driver headings select the current car, and
	''' each following lap row adds a lap to it.
	''' </summary>
	Private Sub ReadSectorList(ByVal aFilePath As String)

		Using lPDFReader = New PdfReader(aFilePath)
			For index = 1 To lPDFReader.NumberOfPages
				Dim lStrategy As ITextExtractionStrategy = New SimpleTextExtractionStrategy()
				Dim lCurrentText As String = PdfTextExtractor.GetTextFromPage(lPDFReader, index, lStrategy)

				Dim lCurrentEncodedText As String = Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.UTF8, Encoding.UTF8.GetBytes(lCurrentText)))

				Dim lLines As String() = lCurrentEncodedText.Split(vbLf)

				' Declared without an initializer, so under VB.NET rules it keeps the last car
				' from the previous page, and lap rows before the first heading on a page still go
				' to that car.
				Dim lActImportCar As ImportCar

				For lineIndex As Integer = 0 To lLines.Count - 1

					'Determine, if the current line is a driver line
					If IsNewCar(lLines(lineIndex).Trim()) Then
						'driver parts
						Dim lNumber = lLines(lineIndex).Trim.Split(" ").Last
						lActImportCar = GetImportCar(lNumber)
						' Names allowed by IsNewCar hold only letters, so Replace removes just the
						' number.
						lActImportCar.DriverName = lLines(lineIndex).Trim.Replace(lNumber, "").Trim()

					ElseIf lineIndex < lLines.Count - 1 AndAlso IsNewCar(lLines(lineIndex).Trim() & " " & lLines(lineIndex + 1).Trim()) Then
						' Handles a heading wrapped over two lines by joining it with the next
						' line before matching.
						Dim lDriverOverLaps = lLines(lineIndex).Trim & " " & lLines(lineIndex + 1).Trim
						Dim lNumber = lDriverOverLaps.Trim.Split(" ").Last
						lActImportCar = GetImportCar(lNumber)
						lActImportCar.DriverName = lDriverOverLaps.Trim.Replace(lNumber, "").Trim()
					ElseIf lActImportCar IsNot Nothing Then

						If IsNormalLap(lLines(lineIndex)) Then
							Dim lSplitLine = lLines(lineIndex).Trim.Split(" ")

							Dim lSectors As New List(Of Double)
							Dim lLaps As New List(Of Double)
							' Index 0 is never visited by the loop, so by default no token is
							' skipped; with a P, token 8 is skipped and token 9 takes the last lap
							' slot.
							Dim lPitIndex1 As Integer = 0
							Dim lPitIndex2 As Integer = 8
							If lLines(lineIndex).Contains("P") Then
								lPitIndex1 = 8
								lPitIndex2 = 9
							End If
							' Example without P: tokens 1, 3 and 4 become sectors, tokens 2, 6, 7
							' and 8 go to the lap list, and token 5 is dropped. Unparsable tokens
							' (NaN) are skipped.
							For splitIndex As Integer = 1 To lSplitLine.Length - 1
								Dim lTime As Double = LapTimeStrings.ConvertTimeStringToDouble(lSplitLine(splitIndex))
								If Not Double.IsNaN(lTime) AndAlso splitIndex <> lPitIndex1 Then
									If splitIndex = 2 OrElse splitIndex = 6 OrElse splitIndex = 7 OrElse splitIndex = lPitIndex2 Then
										lLaps.Add(lTime)
									ElseIf splitIndex = 1 OrElse splitIndex = 3 OrElse splitIndex = 4 Then
										lSectors.Add(lTime)
									End If
								End If
							Next
							lActImportCar.AddLap(lSectors, lLaps)
							If lLines(lineIndex).Contains("P") Then
								' Marks the lap just added with -1 for both times.
								lActImportCar.ListOfLaps(lActImportCar.ListOfLaps.Count - 1).PitStop = New ImportPitStop(lActImportCar.CarID, -1, lActImportCar.DriverName, -1, lActImportCar.DriverName)
							End If
						End If
					End If

				Next
			Next

		End Using

	End Sub
	''' <summary>
	''' Reads first-lap times from the page that holds a "LAP 1" line, one car ID and time per row.
	''' </summary>
	Private Function GetListOfFirstLapTimes(ByVal aFilePath As String) As List(Of ImportLap)
		Dim lListOfLapData As New List(Of ImportLap)
		Using lPDFReader = New PdfReader(aFilePath)
			For index = 1 To lPDFReader.NumberOfPages
				Dim lStrategy As ITextExtractionStrategy = New SimpleTextExtractionStrategy()
				Dim lCurrentText As String = PdfTextExtractor.GetTextFromPage(lPDFReader, index, lStrategy)

				Dim lCurrentEncodedText As String = Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.UTF8, Encoding.UTF8.GetBytes(lCurrentText)))

				Dim lLines As String() = lCurrentEncodedText.Split(vbLf)
				For lineindex = 0 To lLines.Length - 1
					' The comparison is exact, so surrounding spaces or a carriage return prevent
					' a match.
					If lLines(lineindex) = "LAP 1" Then
						' The line right after the heading is skipped.
						Dim lStartIndex = lineindex + 2
						For tempIndex = 0 To lLines.Length - lStartIndex - 1
							If lLines(tempIndex + lStartIndex) = "LAP 2" Then
								Return lListOfLapData
							End If
							Dim lSplitLine As String() = lLines(tempIndex + lStartIndex).Split(" ")
							' A row without a second token keeps the time -1.
							Dim lActLapTime As Double = -1
							If lSplitLine IsNot Nothing AndAlso lSplitLine.Count > 0 Then
								Dim lCarID As String = lSplitLine(0)
								If lSplitLine.Count > 1 Then
									lActLapTime = LapTimeStrings.ConvertTimeStringToDouble(lSplitLine(1))
								End If
								lListOfLapData.Add(New ImportLap(lCarID, lActLapTime))
							End If
						Next
						' Returns after the first page with "LAP 1", even if no "LAP 2" line ended
						' the list.
						Return lListOfLapData
					End If
				Next
			Next
		End Using
		' Returns an empty list when no page contains a "LAP 1" line.
		Return lListOfLapData
	End Function
End Class
