' Places each value of a named parameter in a worksheet by starting from a fixed cell and moving
' it by rule-based offsets. ExcelExportParameter holds the start cell, the sheet name and an
' ordered list of ParameterExportRule objects. Each rule shifts the row or the column by an amount
' scaled from the lap, stint or stint-lap number. WriteValueToWorksheet adds the rule offsets to
' the start cell and queues the result on the shared LiveExcelExportWriter instance. SaveToXML and
' LoadFromXML persist these settings, and LoadFromXML also turns flat direction and increment
' elements into rules. ExcelExportProfileParameter adds an ItemID and a deep Clone.
Imports System.ComponentModel
Imports System.Xml
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers

Public Class ExcelExportParameter

  Public Enum eDataEntryDirection
    <EnumDescriptionAttribute("Vertical")> Vertical
    <EnumDescriptionAttribute("Horizontal")> Horizontal
  End Enum

  Public Enum eIncrementMode
    <EnumDescriptionAttribute("None")> None
    <EnumDescriptionAttribute("Lap Number")> LapNumber
    <EnumDescriptionAttribute("Stint Number")> StintNumber
    <EnumDescriptionAttribute("Stint Lap Number")> StintLapNumber
  End Enum

  Public Property ParameterName As String = "LapTime"
  ''' <summary>
  ''' The name of the worksheet to be written to
  ''' </summary>
  Public Property WorksheetName As String = "Sheet1"
  ''' <summary>
  ''' The starting column index to write data to
  ''' </summary>
  Public Property InitialOffsetColumn As Integer = 1
  ''' <summary>
  ''' The starting row index to write data to
  ''' </summary>
  Public Property InitialOffsetRow As Integer = 1

  Public Property Enabled As Boolean = True

  ''' <summary>
  ''' Rules are applied in list order and their offsets add up; with an empty list every value lands
  ''' on the initial cell.
  ''' </summary>
  Public Property ListOfRules As New BindingList(Of ParameterExportRule)

  Public Sub New()

  End Sub

  ''' <summary>
  ''' With anAddDefault the list gets one rule with the rule defaults (Vertical, LapNumber, scale
  ''' 1), so each lap moves the value one row down.
  ''' </summary>
  Public Sub New(anAddDefault As Boolean)
    If anAddDefault Then
      ListOfRules.Add(New ParameterExportRule)
    End If
  End Sub
  ''' <summary>
  ''' Returns the linear offset term for the given value
  ''' </summary>
  ''' <param name="aLapNumber"></param>
  ''' <param name="aStintNumber"></param>
  Private Function GetLinearTerm(aLapNumber As Integer, aStintNumber As Integer, aStintLapNumber As Integer, aRule As ParameterExportRule) As Integer
    Select Case aRule.IncrementMode
      Case eIncrementMode.LapNumber
        Return (aLapNumber - 1) * aRule.IncrementScale
      Case eIncrementMode.None
        Return 0
      Case eIncrementMode.StintLapNumber
        Return (aStintLapNumber - 1) * aRule.IncrementScale
      Case eIncrementMode.StintNumber
        Return (aStintNumber) * aRule.IncrementScale
      Case Else
        Return 0
    End Select


  End Function
  ''' <summary>
  ''' Method to handle writing the given string value to the given worksheetname
  ''' </summary>
  ''' <param name="aLapNumber"></param>
  ''' <param name="aStintNumber"></param>
  ''' <param name="aMessageValue"></param>
  ''' <param name="aWorkbookName"></param>
  Public Sub WriteValueToWorksheet(aLapNumber As Integer, aStintNumber As Integer, aStintLapNumber As Integer, aMessageValue As String, aWorkbookName As String, aControlID As Guid)

    Dim tmpRow As Integer = 0
    Dim tmpCol As Integer = 0

    tmpRow = InitialOffsetRow
    tmpCol = InitialOffsetColumn

    ' iterate through rules and calculate offsets
    For Each tmpRule In ListOfRules
      ' Vertical rules move the row and any other direction moves the column. With an initial row
      ' 2 and column 1, a Vertical LapNumber rule with scale 1 and a Horizontal StintNumber rule
      ' with scale 2, lap 4 in stint 1 gives row 5 and column 3.
      If tmpRule.DataEntryDirection = eDataEntryDirection.Vertical Then
        tmpRow += GetLinearTerm(aLapNumber, aStintNumber, aStintLapNumber, tmpRule)
      Else
        tmpCol += GetLinearTerm(aLapNumber, aStintNumber, aStintLapNumber, tmpRule)
      End If
    Next

    ' A negative row or column, for example from a negative scale or lap 0, drops the value
    ' without queuing anything, while zero is still queued. The element is queued with retry on
    ' and empty strings for the macro name and parameter name.
    If tmpRow >= 0 AndAlso tmpCol >= 0 Then
      LiveExcelExportWriter.Instance.AddElementToWrite(New ExcelExportElementToWrite(aWorkbookName, tmpRow, tmpCol, WorksheetName, aMessageValue, aControlID, True, "", ""))
    End If

  End Sub

  ''' <summary>
  ''' Computes the same cell as the first overload, but can write to a sheet named after the session
  ''' and passes a macro name and a parameter name on to the queued element.
  ''' </summary>
  Public Sub WriteValueToWorksheet(aLapNumber As Integer, aStintNumber As Integer, aStintLapNumber As Integer, aMessageValue As String, aWorkbookName As String, aControlID As Guid, aSessionName As String, aUseSessionWorksheet As Boolean, aVBAFunctionToCallAfterACellHasBeenWrittenTo As String, aParameterName As String)

    Dim tmpRow As Integer = 0
    Dim tmpCol As Integer = 0

    tmpRow = InitialOffsetRow
    tmpCol = InitialOffsetColumn

    ' iterate through rules and calculate offsets
    For Each tmpRule In ListOfRules
      If tmpRule.DataEntryDirection = eDataEntryDirection.Vertical Then
        tmpRow += GetLinearTerm(aLapNumber, aStintNumber, aStintLapNumber, tmpRule)
      Else
        tmpCol += GetLinearTerm(aLapNumber, aStintNumber, aStintLapNumber, tmpRule)
      End If
    Next

    If tmpRow >= 0 AndAlso tmpCol >= 0 Then
      ' When aUseSessionWorksheet is set, aSessionName replaces the configured WorksheetName as
      ' the target sheet.
      If aUseSessionWorksheet Then
        LiveExcelExportWriter.Instance.AddElementToWrite(New ExcelExportElementToWrite(aWorkbookName, tmpRow, tmpCol, aSessionName, aMessageValue, aControlID, True, aVBAFunctionToCallAfterACellHasBeenWrittenTo, aParameterName))
      Else
        LiveExcelExportWriter.Instance.AddElementToWrite(New ExcelExportElementToWrite(aWorkbookName, tmpRow, tmpCol, WorksheetName, aMessageValue, aControlID, True, aVBAFunctionToCallAfterACellHasBeenWrittenTo, aParameterName))
      End If


    End If

  End Sub

  ''' <summary>
  ''' Writes only the scalar settings and a ListOfRules container, never the flat
  ''' DataEntryDirection, Increment or Row/Column elements. Because of this, a file saved here is
  ''' reloaded only through the ListOfRules branch of LoadFromXML.
  ''' </summary>
  Public Sub SaveToXML(ByVal aParentElem As XmlElement)
    Dim tmpSafeDoc As XmlDocument = aParentElem.OwnerDocument
    XMLHelperFunctions.WriteToXML(tmpSafeDoc, "ParameterName", Me.ParameterName, aParentElem)
    XMLHelperFunctions.WriteToXML(tmpSafeDoc, "WorksheetName", Me.WorksheetName, aParentElem)
    XMLHelperFunctions.WriteToXML(tmpSafeDoc, "InitialOffsetColumn", CStr(Me.InitialOffsetColumn), aParentElem)
    XMLHelperFunctions.WriteToXML(tmpSafeDoc, "InitialOffsetRow", CStr(Me.InitialOffsetRow), aParentElem)
    XMLHelperFunctions.WriteToXML(tmpSafeDoc, "Enabled", CStr(Me.Enabled), aParentElem)

    ' Each rule gets its own ParameterExportRule child, created from the owner document and kept
    ' in list order so offsets sum the same way after reloading.
    Dim tmpElemRules As XmlElement = tmpSafeDoc.CreateElement("ListOfRules")
    For Each tmpRule In Me.ListOfRules
      Dim tmpElemRule As XmlElement = tmpSafeDoc.CreateElement("ParameterExportRule")
      tmpRule.SaveToXML(tmpElemRule)
      tmpElemRules.AppendChild(tmpElemRule)
    Next
    aParentElem.AppendChild(tmpElemRules)

  End Sub

  ''' <summary>
  ''' Reads child elements by name and ignores any name it does not know. Settings missing from the
  ''' XML keep their current values.
  ''' </summary>
  Public Sub LoadFromXML(ByVal aParentElem As XmlElement)
    Dim tmpIncrement As Integer
    ' These locals gather the flat elements so they can be turned into rules once all children
    ' have been read.
    Dim tmpDirection As eDataEntryDirection = eDataEntryDirection.Horizontal
    Dim tmpHaveDirection As Boolean = False
    Dim tmpPrImcMode As eIncrementMode = eIncrementMode.None
    Dim tmpSecIncMode As eIncrementMode = eIncrementMode.None
    Dim tmpPrIncScale As Integer = 1
    Dim tmpSecIncScale As Integer = 1
    Dim tmpHaveRules = False
    For Each tmpIXmlNode As XmlElement In aParentElem.ChildNodes
      Select Case tmpIXmlNode.Name
        Case "ParameterName"
          Me.ParameterName = tmpIXmlNode.InnerText
        Case "WorksheetName"
          Me.WorksheetName = tmpIXmlNode.InnerText
        Case "DataEntryDirection"
          tmpDirection = CType(CInt(tmpIXmlNode.InnerText), eDataEntryDirection)
          tmpHaveDirection = True
        Case "InitialOffsetColumn"
          Me.InitialOffsetColumn = CInt(tmpIXmlNode.InnerText)
        Case "InitialOffsetRow"
          Me.InitialOffsetRow = CInt(tmpIXmlNode.InnerText)
        Case "Increment"
          tmpIncrement = CInt(tmpIXmlNode.InnerText)
          ' Increment alone also counts as having a direction, so the default Horizontal applies
          ' when only Increment is present.
          tmpHaveDirection = True
        Case "RowIncrement"
          tmpPrIncScale = CInt(tmpIXmlNode.InnerText)
          tmpHaveRules = True
        Case "RowIncrementMode"
          tmpPrImcMode = CType(CInt(tmpIXmlNode.InnerText), eIncrementMode)
          tmpHaveRules = True
        Case "ColumnIncrement"
          tmpSecIncScale = CInt(tmpIXmlNode.InnerText)
          tmpHaveRules = True
        Case "ColumnIncrementMode"
          tmpSecIncMode = CType(CInt(tmpIXmlNode.InnerText), eIncrementMode)
          tmpHaveRules = True
        Case "Enabled"
          Me.Enabled = CBool(tmpIXmlNode.InnerText)
        Case "ListOfRules"
          ' The rules loaded here are cleared again below whenever any flat direction or increment
          ' element was also present, so flat elements take precedence no matter where they
          ' appear.
          Me.ListOfRules.Clear()
          Dim tmpElemParameterRules As XmlElement = tmpIXmlNode
          For Each tmpParamRuleXmlNode As XmlElement In tmpElemParameterRules.ChildNodes
            If tmpParamRuleXmlNode.Name = "ParameterExportRule" Then
              Dim tmpParamRule As New ParameterExportRule
              tmpParamRule.LoadFromXML(tmpParamRuleXmlNode)
              Me.ListOfRules.Add(tmpParamRule)
            End If
          Next

      End Select
    Next

    ' A flat direction overrides any Row/Column mode that was read, giving a single LapNumber rule
    ' scaled by Increment. Vertical produces a row rule and Horizontal a column rule. For example,
    ' DataEntryDirection 0 with Increment 2 gives one Vertical LapNumber rule with scale 2. If
    ' Increment is missing, the scale is 0 and every lap writes to the same cell.
    If tmpHaveDirection Then
      tmpHaveRules = True
      If tmpDirection = eDataEntryDirection.Vertical Then
        tmpSecIncScale = tmpIncrement
        tmpPrImcMode = eIncrementMode.LapNumber
        tmpPrIncScale = tmpIncrement
        tmpSecIncMode = eIncrementMode.None
      ElseIf tmpDirection = eDataEntryDirection.Horizontal Then
        tmpSecIncScale = tmpIncrement
        tmpPrImcMode = eIncrementMode.None
        tmpPrIncScale = tmpIncrement
        tmpSecIncMode = eIncrementMode.LapNumber
      End If
    End If

    ' Row settings become a Vertical rule and Column settings a Horizontal rule. A mode of None
    ' drops that rule, so two None modes leave the list empty.
    If tmpHaveRules Then
      ' clear rules, so that they will only be replaced with the ones added for this
      Me.ListOfRules.Clear()
      If tmpPrImcMode <> eIncrementMode.None Then
        Dim tmpRule As New ParameterExportRule
        tmpRule.DataEntryDirection = eDataEntryDirection.Vertical
        tmpRule.IncrementMode = tmpPrImcMode
        tmpRule.IncrementScale = tmpPrIncScale
        Me.ListOfRules.Add(tmpRule)
      End If
      If tmpSecIncMode <> eIncrementMode.None Then
        Dim tmpRule As New ParameterExportRule
        tmpRule.DataEntryDirection = eDataEntryDirection.Horizontal
        tmpRule.IncrementMode = tmpSecIncMode
        tmpRule.IncrementScale = tmpSecIncScale
        Me.ListOfRules.Add(tmpRule)
      End If
    End If


  End Sub

End Class

Public Class ParameterExportRule

  ''' <summary>
  ''' These defaults also apply to rules loaded from XML that lack an element.
  ''' </summary>
  Public Property DataEntryDirection As ExcelExportParameter.eDataEntryDirection = ExcelExportParameter.eDataEntryDirection.Vertical
  Public Property IncrementMode As ExcelExportParameter.eIncrementMode = ExcelExportParameter.eIncrementMode.LapNumber
  Public Property IncrementScale As Integer = 1

  ''' <summary>
  ''' Enum values are stored as their integer values, which LoadFromXML casts back without checking
  ''' the range.
  ''' </summary>
  Public Sub SaveToXML(ByVal aParentElem As XmlElement)
    Dim tmpSafeDoc As XmlDocument = aParentElem.OwnerDocument
    XMLHelperFunctions.WriteToXML(tmpSafeDoc, "DataEntryDirection", CStr(CInt(Me.DataEntryDirection)), aParentElem)
    XMLHelperFunctions.WriteToXML(tmpSafeDoc, "IncrementMode", CStr(CInt(Me.IncrementMode)), aParentElem)
    XMLHelperFunctions.WriteToXML(tmpSafeDoc, "IncrementScale", CStr(Me.IncrementScale), aParentElem)
  End Sub

  ''' <summary>
  ''' Any element that is absent keeps its constructor default, so a partial rule element still
  ''' yields a usable rule.
  ''' </summary>
  Public Sub LoadFromXML(ByVal aParentElem As XmlElement)

    For Each tmpIXmlNode As XmlElement In aParentElem.ChildNodes
      Select Case tmpIXmlNode.Name
        Case "DataEntryDirection"
          Me.DataEntryDirection = CType(CInt(tmpIXmlNode.InnerText), ExcelExportParameter.eDataEntryDirection)

        Case "IncrementMode"
          Me.IncrementMode = CType(CInt(tmpIXmlNode.InnerText), ExcelExportParameter.eIncrementMode)
        Case "IncrementScale"
          Me.IncrementScale = CInt(tmpIXmlNode.InnerText)

      End Select
    Next

  End Sub
  ''' <summary>
  ''' Copies all three settings into a new rule, so the copy can be changed without affecting the
  ''' source.
  ''' </summary>
  Public Function Clone() As ParameterExportRule
    Dim tmpResult As New ParameterExportRule
    tmpResult.IncrementMode = Me.IncrementMode
    tmpResult.DataEntryDirection = Me.DataEntryDirection
    tmpResult.IncrementScale = Me.IncrementScale
    Return tmpResult
  End Function

End Class

Public Class ExcelExportProfileParameter
  Inherits ExcelExportParameter

  Public Property ItemID As String = "1"

  Public Sub New()

  End Sub

  Public Sub New(anAddDefault As Boolean)
    MyBase.New(anAddDefault)
  End Sub

  ''' <summary>
  ''' Each rule is cloned rather than shared, so editing the copy's rules leaves the original's list
  ''' untouched.
  ''' </summary>
  Public Function Clone() As ExcelExportProfileParameter
    Dim tmpResult As New ExcelExportProfileParameter
    tmpResult.ItemID = ItemID
    tmpResult.WorksheetName = WorksheetName
    tmpResult.Enabled = Enabled
    tmpResult.InitialOffsetColumn = InitialOffsetColumn
    tmpResult.InitialOffsetRow = InitialOffsetRow
    tmpResult.ParameterName = ParameterName
    For Each tmpRule In ListOfRules
      tmpResult.ListOfRules.Add(tmpRule.Clone)
    Next
    Return tmpResult
  End Function

End Class
