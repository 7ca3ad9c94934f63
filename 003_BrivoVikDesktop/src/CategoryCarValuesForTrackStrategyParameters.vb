' Provides a pair of editable grids, one keyed by category and one by car number, that hold values
' of type T for a strategy parameter. Grid edits, row deletions, XML loads and bulk updates all
' feed one path: the rows are gathered into a fresh StrategyParameterContainer and compared with
' the last one sent. ParameterCollectionChanged is raised only when that comparison finds a
' difference. The _isUpdating flag keeps bulk list rebuilds from raising an event for each removed
' row, so each rebuild ends in a single notification. Subclasses shape validation, parsing and
' defaults by overriding the protected functions.
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.WinFormsControls
Imports System.ComponentModel

Public Class CategoryCarValuesForTrackStrategyParameters(Of T)


	Public Event ParameterCollectionChanged As EventHandler(Of CarCategoryValueChangedEventArgs(Of T))



	Private myCarList As New BindingList(Of KeyValuePair(Of T))

	Private myCategoryList As New BindingList(Of KeyValuePair(Of T))
	Private myParameterColumnName As String

	''' <summary>
	''' Snapshot of the last container sent to listeners. Change detection compares the live grids
	''' against it, and it starts as an empty container built on the default value.
	''' </summary>
	Private myLastSentContainer As StrategyParameterContainer(Of T) = New StrategyParameterContainer(Of T)(GetDefaultValue())

	Public ReadOnly Property LastSentContainer As StrategyParameterContainer(Of T)
		Get
			Return myLastSentContainer
		End Get
	End Property

	Private _isUpdating As Boolean = False '   SO we don't raise an event when we refresh the list from a load

	''' <summary>
	''' Runs only the designer setup, so the grids stay unbound and no handlers are attached. The
	''' other constructor does that wiring.
	''' </summary>
	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

	End Sub

	''' <param name="aParameterColumnName">Header for column containing value column in both the category and car dgvs.</param>
	Public Sub New(ByVal aParameterColumnName As String, ByVal aTitle As String)

		' This call is required by the designer.
		InitializeComponent()

		lbl_Title.Text = aTitle
		myParameterColumnName = aParameterColumnName

		myCategoryList.AllowNew = True
		myCategoryList.AllowRemove = True
		myCategoryList.AllowEdit = True
		' Binding the list makes the grid generate Key and Value columns, which fire ColumnAdded.
		' Those columns are only renamed if the handler is attached before they are created.
		dgv_CategoryValues.DataSource = myCategoryList

		AddHandler dgv_CategoryValues.CellValidating, AddressOf HandleDGVCellValidating
		AddHandler dgv_CategoryValues.RowValidated, AddressOf HandleRowValidated
		AddHandler dgv_CategoryValues.RowsRemoved, AddressOf HandleRowRemoved

		AddHandler dgv_CategoryValues.KeyDown, AddressOf HandleKeyDown


		'need to set header text
		AddHandler dgv_CategoryValues.ColumnAdded, AddressOf HandleCategoryColumnAdded


		myCarList.AllowNew = True
		myCarList.AllowRemove = True
		myCarList.AllowEdit = True
		dgv_CarValues.DataSource = myCarList

		AddHandler dgv_CarValues.CellValidating, AddressOf HandleDGVCellValidating
		AddHandler dgv_CarValues.RowValidated, AddressOf HandleRowValidated
		AddHandler dgv_CarValues.RowsRemoved, AddressOf HandleRowRemoved

		AddHandler dgv_CarValues.KeyDown, AddressOf HandleKeyDown

		AddHandler dgv_CarValues.ColumnAdded, AddressOf HandleCarColumnAdded

	End Sub

	Private Sub HandleCategoryColumnAdded(ByVal sender As Object, ByVal e As DataGridViewColumnEventArgs)

		If e.Column.DataPropertyName = "Key" Then
			e.Column.HeaderText = "Category"
		ElseIf e.Column.DataPropertyName = "Value" Then
			e.Column.HeaderText = myParameterColumnName
		End If

	End Sub

	Private Sub HandleCarColumnAdded(ByVal sender As Object, ByVal e As DataGridViewColumnEventArgs)

		If e.Column.DataPropertyName = "Key" Then
			e.Column.HeaderText = "Car #"
		ElseIf e.Column.DataPropertyName = "Value" Then
			e.Column.HeaderText = myParameterColumnName
		End If

	End Sub

	''' <summary>
	''' On Delete outside edit mode, asks for confirmation and then removes each distinct row that
	''' has a selected cell. For example, three cells selected across two rows remove two rows. The
	''' placeholder new row is skipped, and each removal fires RowsRemoved.
	''' </summary>
	Private Sub HandleKeyDown(sender As Object, e As KeyEventArgs)

		Dim aDGV As DataGridView = sender
		'Handle Delete Key
		If Not aDGV.IsCurrentCellInEditMode AndAlso e.KeyCode = Keys.Delete AndAlso aDGV.SelectedCells.Count > 0 Then
			If MessageBox.Show("Are you sure you want to delete the selected rows?", "Confirm delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) = DialogResult.Yes Then
				Dim selectedRows As New List(Of DataGridViewRow)
				For Each cell As DataGridViewCell In aDGV.SelectedCells
					' Several selected cells can share a row, so each row is collected only once.
					If Not selectedRows.Contains(cell.OwningRow) Then
						selectedRows.Add(cell.OwningRow)
					End If
				Next
				For Each row As DataGridViewRow In selectedRows
					If row.IsNewRow = False Then
						aDGV.Rows.RemoveAt(row.Index)
					End If
				Next
			End If
		End If

	End Sub

	''' <summary>
	''' Shared by both grids. It enforces unique keys within the grid being edited and screens
	''' values through StringValueIsValid.
	''' </summary>
	Private Sub HandleDGVCellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)

		Dim aCurrentColumn = CType(sender, DataGridView).Columns(e.ColumnIndex)
		If aCurrentColumn.DataPropertyName = "Key" Then
			'Validate the name column, such that the new value isn't the same as any other driver value
			Dim aNewKeyValue As String = e.FormattedValue.ToString
			Dim aCurrentRow As KeyValuePair(Of T) = CType(sender, DataGridView).Rows(e.RowIndex).DataBoundItem

			'Is this the new always present row?
			'Check to see if the name is the same as the existing name, unless it is blank
			If Not String.IsNullOrEmpty(aNewKeyValue) AndAlso (From aItem In CType(CType(sender, DataGridView).DataSource, BindingList(Of KeyValuePair(Of T))) Where aItem.Key = aNewKeyValue AndAlso Not aItem Is aCurrentRow).Count > 0 AndAlso aCurrentRow IsNot Nothing Then
				'There is an existing Name, we shouldn't allow this.
				CType(sender, DataGridView).Rows(e.RowIndex).ErrorText = "Each ID must be unique"
				e.Cancel = True
			Else
				'We will allow this
				CType(sender, DataGridView).Rows(e.RowIndex).ErrorText = String.Empty
			End If
		ElseIf aCurrentColumn.DataPropertyName = "Value" Then
			' An invalid value does not cancel the edit. Instead, the editor text is replaced with
			' "0", so the cell commits zero.
			If Not StringValueIsValid(e.FormattedValue.ToString) Then

				Dim aDGV As DataGridView = CType(sender, DataGridView)

				If aDGV.EditingControl IsNot Nothing Then
					aDGV.EditingControl.Text = "0"
				End If

			End If
		End If


	End Sub

	Protected Overridable Function StringValueIsValid(ByVal aValue As String) As Boolean
		Return True
	End Function

	Private Sub HandleRowRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs)
		' Skipped while lists are being cleared during a load or update, because each of those
		' paths raises one event of its own when it finishes.
		If Not _isUpdating Then
			RaiseParameterCollectionChangedEvent(GetParameterContainer, False)
		End If
	End Sub

	Private Sub HandleRowValidated(sender As Object, e As DataGridViewCellEventArgs)
		RaiseParameterCollectionChangedEvent(GetParameterContainer, False)
	End Sub

	''' <summary>
	''' Rows whose key is Nothing or whose value fails IsValueValid are left out. For example, a
	''' half-filled row still awaiting its key never reaches listeners.
	''' </summary>
	Private Function GetParameterContainer() As StrategyParameterContainer(Of T)

		Dim aContainer = New StrategyParameterContainer(Of T)(GetDefaultValue)
		For Each aKVPairItemDouble As KeyValuePair(Of T) In myCategoryList
			If aKVPairItemDouble.Key IsNot Nothing AndAlso IsValueValid(aKVPairItemDouble.Value) Then aContainer.AddCategoryValue(aKVPairItemDouble.Key, aKVPairItemDouble.Value)
		Next
		For Each aKVPairItemDouble As KeyValuePair(Of T) In myCarList
			If aKVPairItemDouble.Key IsNot Nothing AndAlso IsValueValid(aKVPairItemDouble.Value) Then aContainer.AddCarValue(aKVPairItemDouble.Key, aKVPairItemDouble.Value)
		Next

		Return aContainer

	End Function

	''' <summary>
	''' The base versions accept every value and return T's default; subclasses narrow them.
	''' </summary>
	Protected Overridable Function IsValueValid(ByVal aValue As T) As Boolean
		Return True
	End Function

	Protected Overridable Function ParseValue(ByVal aStringValue As String) As T
		Return Nothing
	End Function

	Protected Overridable Function GetDefaultValue() As T
		Return Nothing
	End Function

	''' <summary>
	''' Makes the current grid contents the new baseline, so no event fires until the rows differ
	''' from what they are now.
	''' </summary>
	Public Sub ResetLastSentContainer()
		'If I have records for a key not represented in my current list I should remove it here?  No that is not the responsibility of this routine.  
		Dim aStratParamContainer As StrategyParameterContainer(Of T) = GetParameterContainer()
		myLastSentContainer = aStratParamContainer
	End Sub

	Private Sub RaiseParameterCollectionChangedEvent(aContainer As StrategyParameterContainer(Of T), Optional ByVal aForce As Boolean = False)
		' When there is no snapshot, or when forced, the event is raised with a freshly built
		' container and the snapshot is left unchanged.
		If (myLastSentContainer Is Nothing) OrElse aForce Then
			'Special case of no object
			'Raise the event
			RaiseEvent ParameterCollectionChanged(Me, New CarCategoryValueChangedEventArgs(Of T) With {
								.ParameterContainer = GetParameterContainer()
								})
		Else
			Dim aPresentContainer As StrategyParameterContainer(Of T) = GetParameterContainer()
			' Equal containers mean listeners already hold this state, so nothing is sent.
			If aPresentContainer.Equals(myLastSentContainer) Then
				'No change do nothing
			Else
				'There is a difference send
				myLastSentContainer = aPresentContainer
				RaiseEvent ParameterCollectionChanged(Me, New CarCategoryValueChangedEventArgs(Of T) With {
								.ParameterContainer = myLastSentContainer
								})
			End If
		End If
	End Sub

	''' <summary>
	''' Writes a CategoryList element and a CarList element under anElem, and each pair writes its
	''' own content into a KeyValuePair child. LoadFromXML reads this same layout back.
	''' </summary>
	Public Sub SaveToXML(ByVal anElem As Xml.XmlElement)
		''This list consists of just one type
		Dim aListElement As Xml.XmlElement = anElem.OwnerDocument.CreateElement("CategoryList")
		anElem.AppendChild(aListElement)
		For Each anItem In myCategoryList
			Dim aDriverElement As Xml.XmlElement = anElem.OwnerDocument.CreateElement("KeyValuePair")
			aListElement.AppendChild(aDriverElement)
			anItem.SaveToXML(aDriverElement)
		Next

		Dim aBestQualLapElement As Xml.XmlElement = anElem.OwnerDocument.CreateElement("CarList")
		anElem.AppendChild(aBestQualLapElement)

		For Each aKVPAIR In myCarList
			Dim aKVPairElem As Xml.XmlElement = anElem.OwnerDocument.CreateElement("KeyValuePair")
			aBestQualLapElement.AppendChild(aKVPairElem)
			aKVPAIR.SaveToXML(aKVPairElem)

		Next

	End Sub

	Public Sub LoadFromXML(ByVal anElem As Xml.XmlElement)
		' Only CategoryList and CarList are read. A list whose element is absent keeps its current
		' rows.
		For Each aChild As Xml.XmlElement In anElem.ChildNodes
			Select Case aChild.Name
				Case "CategoryList"
					_isUpdating = True
					myCategoryList.Clear()
					For Each anKVPChild As Xml.XmlElement In aChild.ChildNodes
						Select Case anKVPChild.Name
							Case "KeyValuePair"
								Dim aVal = New KeyValuePair(Of T)
								aVal.LoadFromXML(anKVPChild)
								' Keeps the first pair for any repeated key and drops later ones.
								' For example, two saved pairs keyed "12" load as one row.
								If Not myCategoryList.Any(Function(x) x.Key = aVal.Key) Then
									myCategoryList.Add(aVal)
								End If
						End Select
					Next
					_isUpdating = False
				Case "CarList"
					_isUpdating = True
					myCarList.Clear()
					For Each anKVPChild As Xml.XmlElement In aChild.ChildNodes
						Select Case anKVPChild.Name
							Case "KeyValuePair"
								Dim aVal = New KeyValuePair(Of T)
								aVal.LoadFromXML(anKVPChild)
								If Not myCarList.Any(Function(x) x.Key = aVal.Key) Then myCarList.Add(aVal)
						End Select
					Next
					_isUpdating = False
			End Select
		Next
		' A single notification covers the whole load, and it is sent only if the result differs
		' from the last snapshot.
		RaiseParameterCollectionChangedEvent(GetParameterContainer()) 'Classes will recalculate there and population when they receive this event
	End Sub

	Public Sub UpdateValues(categoryLooKup As Dictionary(Of String, T), carLooKup As Dictionary(Of String, T))

		' A Nothing lookup leaves that grid as it is. Dictionary keys are already unique, so no
		' duplicate check is needed here.
		If categoryLooKup IsNot Nothing Then
			_isUpdating = True
			myCategoryList.Clear()
			For Each aKVP As KeyValuePair(Of String, T) In categoryLooKup
				Dim aHHKeyValuePair = New KeyValuePair(Of T)(aKVP.Key, aKVP.Value)
				myCategoryList.Add(aHHKeyValuePair)
			Next
			_isUpdating = False
		End If

		If carLooKup IsNot Nothing Then
			_isUpdating = True
			myCarList.Clear()
			For Each aKVP As KeyValuePair(Of String, T) In carLooKup
				Dim aKeyValuePair = New KeyValuePair(Of T)(aKVP.Key, aKVP.Value)
				myCarList.Add(aKeyValuePair)
			Next
			_isUpdating = False
		End If

		RaiseParameterCollectionChangedEvent(GetParameterContainer()) 'Classes will recalculate there and population when they receive this event

	End Sub

End Class
