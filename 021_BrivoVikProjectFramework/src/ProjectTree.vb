' Keeps one main AdvTree and a list of mirror AdvTrees in step with each other and with a folder
' of files on disk under the base path. Project objects that are open are held in memory and found
' by their InMemoryID GUID. Each node's Tag decides how it is treated: a ProjectTreeFolder maps to
' a directory, a ProjectTreeNodeItem to one object file, and a ProjectTreeTitleItem or the string
' "NO_FOLDER" groups nodes without adding a path segment. Most edits are made on the main tree and
' then repeated on each mirror by following the same index path, so every tree must keep the same
' shape and child order. The main tree is written and read as XML through its own Save and Load,
' with handlers that serialize node tags. The constructor attaches the event handlers, and
' Destructor has to be called to detach them again.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.WinForms.Helpers
Imports NLog


''' <summary>
''' Folder and item nodes created here share a single tag instance across the main and mirror trees.
''' A change to FileLoaded, InMemoryId or the file name on one node therefore shows up in every tree
''' at once.
''' </summary>
Public Class ProjectTree

#Region "Type Definitions"
	''' <summary>
	''' Every RaiseEvent in this class passes True for aUseFastSave.
	''' </summary>
	Public Delegate Sub ProjectSaveRequiredEventHandler(aUseFastSave As Boolean)
#End Region

#Region "Properties"
#Region "Events"
	''' <summary>
	''' Raised after a drag-and-drop of a file or folder is handled, and after a rename edit
	''' succeeds, so the host can save the project file that holds the tree layout.
	''' </summary>
	Public Event ProjectSaveRequired As ProjectSaveRequiredEventHandler
#End Region

#Region "Variables"
	''' <summary>
	''' Each error call passes a fixed identifier string followed by a readable message.
	''' </summary>
	Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

	''' <summary>
	''' The authoritative tree. Only this tree is serialized, and other trees are located against it
	''' by index path.
	''' </summary>
	Private myMainTree As AdvTree
	''' <summary>
	''' Trees whose nodes copy the main tree node for node. Methods here address their nodes with
	''' the same index lists, so any structural change has to be applied to all of them in the same
	''' order.
	''' </summary>
	Private myTrees As New List(Of AdvTree)
	Private myTreeName As String
	''' <summary>
	''' Root directory on disk. Folder and item paths are built beneath it from node texts or tag
	''' names.
	''' </summary>
	Private myBasefilepath As String
	Private myFactory As IProjectFactory
	''' <summary>
	''' Objects that are open in memory, searched one by one by InMemoryID. The list is created in
	''' CommonConstructor, so it is Nothing until the constructor has run.
	''' </summary>
	Private myListOfLoadedObjects As List(Of IProjectObject)

	''' <summary>
	''' Nothing in this file assigns these two flags after initialization, so every new node is
	''' given CheckBoxVisible = False.
	''' </summary>
	Private showCheckBoxesNodeItem As Boolean = False
	Private showCheckBoxesFolder As Boolean = False
#End Region

#Region "Getters and Setters"

	''' <summary>
	''' Returns the live list. Adding to it directly skips the handler wiring that AddNewTree does.
	''' </summary>
	Public ReadOnly Property Trees() As List(Of AdvTree)
		Get
			Return myTrees
		End Get
	End Property

	Public ReadOnly Property MainTree() As AdvTree
		Get
			Return myMainTree
		End Get
	End Property

	''' <summary>
	''' The setter only changes the stored root. Nothing on disk is moved.
	''' </summary>
	Public Property BaseFilePath() As String
		Get
			Return myBasefilepath
		End Get
		Set(ByVal value As String)
			myBasefilepath = value
		End Set
	End Property

	Public Property TreeName() As String
		Get
			Return myTreeName
		End Get
		Set(ByVal value As String)
			myTreeName = value
		End Set
	End Property

	Private ReadOnly Property TreeFolderPath() As String
		Get
			' Trailing backslashes are trimmed, so a base path of "C:\p\" with tree name "T" gives
			' "C:\p\T" and not "C:\p\\T".
			Return myBasefilepath.TrimEnd("\"c) & "\" & myTreeName
		End Get
	End Property

#End Region
#End Region

#Region "Constructors and Destructors"
	''' <summary>
	''' trees and treesTagContainers are paired by index, so treesTagContainers needs at least
	''' trees.Count entries. Each mirror is filled with a deep copy of the main tree's first root
	''' node, which means aMainTree should already contain its nodes when this runs.
	''' </summary>
	Public Sub New(ByVal aMainTree As AdvTree, aMainTreeTagContainer As TreeTagContainer, ByVal trees As List(Of AdvTree),
				   treesTagContainers As List(Of TreeTagContainer),
				   ByVal treeName As String, ByVal factory As IProjectFactory, treeBasePath As String)
		myMainTree = aMainTree
		myMainTree.Tag = aMainTreeTagContainer
		myTrees.Clear()
		' Mirrors are added before myFactory and myTreeName are set. This works only because
		' AddNewTree uses neither of them.
		For i = 0 To trees.Count - 1
			Me.AddNewTree(trees(i), treesTagContainers(i))
		Next
		myTreeName = treeName
		myFactory = factory

		myBasefilepath = treeBasePath
		' Has to run before any add, open or load call, because it creates the loaded-object list.
		CommonConstructor()
	End Sub
	''' <summary>
	''' Only the main tree receives the serialize handlers, and it receives no expand or collapse
	''' handler. Mirrors get their handlers in AddNewTree.
	''' </summary>
	Private Sub CommonConstructor()
		AddHandler myMainTree.SerializeNode, AddressOf NodeSerializing
		AddHandler myMainTree.DeserializeNode, AddressOf NodeDeserializing
		AddHandler myMainTree.CellEditEnding, AddressOf HandleNodeEndEdit
		AddHandler myMainTree.NodeDragFeedback, AddressOf HandleNodeDragFeedback
		AddHandler myMainTree.BeforeNodeDrop, AddressOf HandleBeforeNodeDrop
		AddHandler myMainTree.AfterNodeDrop, AddressOf HandleAfterNodeDrop

		myListOfLoadedObjects = New List(Of IProjectObject)
	End Sub

	''' <summary>
	''' Detaches every handler this class added and empties each mirror's node collection. The main
	''' tree keeps its nodes and myTrees keeps its entries. Removing a handler that was never
	''' attached does nothing, so trees added without expand handlers cause no error here.
	''' </summary>
	Public Sub Destructor()
		RemoveHandler myMainTree.SerializeNode, AddressOf NodeSerializing
		RemoveHandler myMainTree.DeserializeNode, AddressOf NodeDeserializing
		RemoveHandler myMainTree.CellEditEnding, AddressOf HandleNodeEndEdit
		RemoveHandler myMainTree.NodeDragFeedback, AddressOf HandleNodeDragFeedback
		RemoveHandler myMainTree.BeforeNodeDrop, AddressOf HandleBeforeNodeDrop
		RemoveHandler myMainTree.AfterNodeDrop, AddressOf HandleAfterNodeDrop
		For Each tree As AdvTree In myTrees
			RemoveHandler tree.CellEditEnding, AddressOf HandleNodeEndEdit
			RemoveHandler tree.NodeDragFeedback, AddressOf HandleNodeDragFeedback
			RemoveHandler tree.BeforeNodeDrop, AddressOf HandleBeforeNodeDrop
			RemoveHandler tree.AfterNodeDrop, AddressOf HandleAfterNodeDrop
			RemoveHandler tree.AfterExpand, AddressOf HandleAfterNodeExpand
			RemoveHandler tree.AfterCollapse, AddressOf HandleAfterNodeExpand
			tree.Nodes.Clear()
		Next
	End Sub

#End Region

#Region "Save Functions"
	''' <summary>
	''' Writes a ProjectTree element holding a TreeName element followed by the main tree's own XML.
	''' AdvTree.Save raises SerializeNode for each node, and NodeSerializing stores the tag there.
	''' </summary>
	Public Sub Save(ByVal xmlWriter As XmlTextWriter)
		xmlWriter.WriteStartElement("ProjectTree")
		xmlWriter.WriteElementString("TreeName", myTreeName)
		myMainTree.Save(xmlWriter)
		xmlWriter.WriteEndElement()
	End Sub

	''' <summary>
	''' Reads forward until it meets a TreeName or AdvTree element and skips anything else one node
	''' at a time. Once the AdvTree element is loaded the loop ends, so nothing after it is read. A
	''' reader with no AdvTree element runs to EOF and loads no nodes.
	''' </summary>
	Public Sub Load(ByVal xmlReader As XmlTextReader)
		While Not xmlReader.EOF
			Select Case xmlReader.Name
				Case "TreeName"
					' ReadElementContentAsString moves the reader past the element, so no extra
					' Read call is needed in this branch.
					TreeName = xmlReader.ReadElementContentAsString()
				Case "AdvTree"
					myMainTree.Load(xmlReader)
					' Reopens the objects that were marked as loaded when the tree was saved. Each
					' one gets its saved InMemoryId again, so ReturnObject and FindObject still
					' resolve the ids that the restored tags hold.
					LoadPreviouslyOpenedObjects(myMainTree.Nodes)
					Exit While
				Case Else
					xmlReader.Read()
			End Select
		End While

	End Sub

	''' <summary>
	''' Recursion goes only into ProjectTreeFolder children. Items whose parent is a title node or a
	''' "NO_FOLDER" node are not reached from the top level.
	''' </summary>
	Private Sub LoadPreviouslyOpenedObjects(ByVal tree As NodeCollection)
		For Each node As Node In tree
			If TypeOf node.Tag Is ProjectTreeNodeItem Then
				Dim temp As ProjectTreeNodeItem = CType(node.Tag, ProjectTreeNodeItem)
				If temp.FileLoaded Then
					' When a load fails the error is logged and the object is left out of the
					' list, but the tag keeps FileLoaded = True. OpenExistingObject then finds no
					' match for the id and loads the file again under a new id.
					Dim tempObject As IProjectObject = myFactory.CreateNewObject(temp.ObjectType)
					Try
						tempObject.Load(GetNodeFilePath(node))
						tempObject.Name = node.Text
						tempObject.InMemoryID = temp.InMemoryId
						Me.myListOfLoadedObjects.Add(tempObject)
					Catch ex As Exception
						logger.Error(ex, "{1FF40203-D76D-4F28-AB26-2160AF1CEC91}", "Error loading previously opened project objects")
					End Try
				End If
			ElseIf TypeOf node.Tag Is ProjectTreeFolder Then
				LoadPreviouslyOpenedObjects(node.Nodes)
			End If
		Next

	End Sub

	''' <summary>
	''' Serializes only nodes whose DataKey equals the runtime type of their tag. The tag is written
	''' with XmlSerializer, with no XML declaration and with empty namespaces, and the text is
	''' stored as the inner text of the node's custom element.
	''' </summary>
	Private Sub NodeSerializing(ByVal sender As Object, ByVal e As SerializeNodeEventArgs)
		If NodeContainsData(e.Node) Then
			Using memstream As New MemoryStream
				Using sr As New StreamReader(memstream)

					Dim xmlwsettings As New XmlWriterSettings
					xmlwsettings.OmitXmlDeclaration = True
					Dim xw As XmlWriter = XmlWriter.Create(memstream, xmlwsettings)
					Dim xn As New XmlSerializerNamespaces
					xn.Add("", "")
					Dim t As Type = CType(e.Node.DataKey, Type)

					Dim serializer As XmlSerializer = New XmlSerializer(t)
					serializer.Serialize(xw, e.Node.Tag, xn)

					' The stream is rewound so the reader starts at the serialized text and not at
					' its end.
					memstream.Position = 0
					e.CustomXmlElement.InnerText = sr.ReadToEnd
				End Using
			End Using
		End If
	End Sub

	''' <summary>
	''' Works in reverse of NodeSerializing. The type is resolved from DataKeyString, the inner text
	''' is deserialized into a new tag, and DataKey is set back to that Type so NodeContainsData
	''' accepts the node on the next save. A type name that Type.GetType cannot resolve returns
	''' Nothing, and the node is then left as it was loaded.
	''' </summary>
	Private Sub NodeDeserializing(ByVal sender As Object, ByVal e As SerializeNodeEventArgs)
		If Not IsNothing(e.Node.DataKey) And Not IsNothing(e.Node.Tag) Then
			Dim t As Type = Type.GetType(e.Node.DataKeyString, False, False)

			If Not IsNothing(t) Then
				Dim serializer As XmlSerializer = New XmlSerializer(t)
				Using memstream As New MemoryStream
					Using sw As New StreamWriter(memstream)

						sw.Write(e.CustomXmlElement.InnerText)
						sw.Flush()
						memstream.Position = 0

						e.Node.Tag = serializer.Deserialize(memstream)
						e.Node.DataKey = t

						' Context menus and fonts are not part of the serialized tag, so they are
						' rebuilt here. Items and folders ask the factory for a menu, and title
						' nodes are given a bold style.
						If TypeOf e.Node.Tag Is ProjectTreeNodeItem Then
							e.Node.ContextMenu = myFactory.GetContextMenu(CType(e.Node.Tag, ProjectTreeNodeItem).ObjectType)

						ElseIf TypeOf e.Node.Tag Is ProjectTreeFolder Then
							e.Node.ContextMenu = myFactory.GetFolderContextMenu(CType(e.Node.Tag, ProjectTreeFolder).FolderID)

						ElseIf TypeOf e.Node.Tag Is ProjectTreeTitleItem Then
							Dim elementstyle1 As New ElementStyle()
							elementstyle1.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)
							e.Node.Style = elementstyle1
						End If
					End Using
				End Using
			End If
		End If
	End Sub

	''' <summary>
	''' Requires exact type equality. A tag of a derived type whose DataKey holds the base type is
	''' skipped and its tag is not written.
	''' </summary>
	Private Function NodeContainsData(ByVal node As Node) As Boolean
		Dim result As Boolean = False
		If Not IsNothing(node) Then
			If Not IsNothing(node.Tag) And Not IsNothing(node.DataKey) Then
				If node.DataKey.Equals(node.Tag.GetType) Then
					result = True
				End If
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' name must include its extension. Candidates are tried in the node's directory as name, then
	''' name(1), name(2) and so on, with no space before the parenthesis, and the first file that
	''' does not exist wins. The result has no extension: with "Plan.xml" and "Plan(1).xml" taken,
	''' the call returns "Plan(1)".
	''' </summary>
	Private Function IncrementFileName(ByVal node As DevComponents.AdvTree.Node, ByVal name As String) As String
		Dim increment As Integer = 0
		Dim candidatePath As String
		Try
			' Invalid file-name characters are removed before probing, so the name that is
			' returned may differ from the one passed in even when no file clashes.
			If Not FileHelperFunctionsWinForms.FilenameIsOK(name) Then
				name = FileHelperFunctionsWinForms.RemoveInvalidFileNameChars(name)
			End If
			Do
				If increment <> 0 Then
					candidatePath = Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(Me.MyPath(node), Path.GetFileNameWithoutExtension(name) & "(" & increment & ")" & Path.GetExtension(name))
				Else
					candidatePath = Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(Me.MyPath(node), Path.GetFileName(name))
				End If
				If Not Microsoft.VisualBasic.FileIO.FileSystem.FileExists(candidatePath) Then
					Exit Do
				End If
				increment += 1
			Loop
			Return Path.GetFileNameWithoutExtension(candidatePath)
		Catch ex As Exception
			' On any exception the possibly cleaned input is returned, extension included.
			logger.Error(ex, "{D6075570-1102-4159-8286-D34F56F9B5E4}", "Error in ProjectTree.IncrementFileName")
		End Try
		Return name
	End Function
	''' <summary>
	''' Uses a space before the counter, unlike IncrementFileName: with "Data" already present the
	''' result is "Data (1)". Only directories are checked, and the last path segment is returned.
	''' </summary>
	Private Function IncrementFolderName(ByVal node As DevComponents.AdvTree.Node, ByVal name As String) As String
		Dim increment As Integer = 0
		Dim candidatePath As String
		Do
			If increment <> 0 Then
				candidatePath = Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(Me.MyPath(node), name & " (" & increment & ")")
			Else
				candidatePath = Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(Me.MyPath(node), name)
			End If
			If Not Microsoft.VisualBasic.FileIO.FileSystem.DirectoryExists(candidatePath) Then
				Exit Do
			End If
			increment += 1
		Loop
		Return Path.GetFileName(candidatePath)
	End Function

	''' <summary>
	''' Creates a new object of objectType, saves it to a file in the target folder and adds an item
	''' node there in every tree. The extension comes from the factory. Unless forceOverwrite is
	''' set, the name is made unique with IncrementFileName.
	''' </summary>
	Public Function AddNewObject(ByVal objectName As String, ByVal anIndexList As List(Of Integer), ByVal objectType As Type, ByVal forceOverwrite As Boolean) As DevComponents.AdvTree.Node
		Dim localIndexList = ProjectUtilities.GetNewIndexList(myMainTree, anIndexList)

		' The index list is walked from a root node of the main tree down to the folder that will
		' receive the new node.
		Dim node As DevComponents.AdvTree.Node = myMainTree.Nodes(localIndexList(0))

		For i As Integer = 1 To localIndexList.Count - 1
			node = node.Nodes(localIndexList(i))
		Next

		Dim fileExtension As String = myFactory.GetFileExtensionForProjectObject(objectType)

		If Not forceOverwrite Then
			objectName = Me.IncrementFileName(node, objectName & fileExtension)
		End If

		' One id links the tag, the in-memory object and later lookups through ReturnObject and
		' FindObject.
		Dim newProjectObjectInMemoryID As Guid = Guid.NewGuid
		Dim nodeItem As New ProjectTreeNodeItem(objectType, newProjectObjectInMemoryID, objectName, fileExtension)



		Dim newTreeObject As IProjectObject = myFactory.CreateNewObject(objectType)
		newTreeObject.InMemoryID = newProjectObjectInMemoryID

		' The object is registered before it is saved. A failed save is only logged, so the object
		' and its node still exist even if no file was written.
		myListOfLoadedObjects.Add(newTreeObject)

		'Ensure file can be created
		Dim filePath As String = Path.Combine(Me.MyPath(node), objectName & fileExtension)
		newTreeObject.Name = objectName

		' The file path is the folder's MyPath directory plus name and extension. The directory is
		' not created here, unlike in ImportObjectFromFile.
		Try
			newTreeObject.Save(filePath)
		Catch ex As Exception
			logger.Error(ex, "{A92518FC-48F4-4E85-BAED-5B3E5DBC4746}", "Error saving project object")
		End Try

		' The tag records the type the factory actually created, which can differ from the
		' requested objectType.
		nodeItem.ObjectType = newTreeObject.GetType


		Dim newNode As New Node(objectName)
		newNode.ContextMenu = Me.myFactory.GetContextMenu(objectType)
		newNode.CheckBoxVisible = showCheckBoxesNodeItem
		newNode.Image = myFactory.GetImageForObject(objectType)
		newNode.DataKey = nodeItem.GetType
		' DataKey is set to the tag's Type so NodeSerializing will write this tag when the tree is
		' saved.
		newNode.Tag = nodeItem

		node.Nodes.Add(newNode)
		node.Expand()

		' The index list is mapped again for each tree because GetNewIndexList takes the tree as
		' an argument. Every mirror node receives the same nodeItem instance.
		For Each advTree In Me.myTrees
			localIndexList = ProjectUtilities.GetNewIndexList(advTree, anIndexList)
			Dim newNodeInTree As New Node(objectName)
			newNodeInTree.ContextMenu = Me.myFactory.GetContextMenu(objectType)
			newNodeInTree.CheckBoxVisible = showCheckBoxesNodeItem
			newNodeInTree.Image = myFactory.GetImageForObject(objectType)
			newNodeInTree.DataKey = nodeItem.GetType
			newNodeInTree.Tag = nodeItem


			node = advTree.Nodes(localIndexList(0))
			For i As Integer = 1 To localIndexList.Count - 1
				node = node.Nodes(localIndexList(i))
			Next
			node.Nodes.Add(newNodeInTree)
			node.Expand()
		Next
		Return newNode
	End Function

	''' <summary>
	''' Copies an external file into the target folder and registers it as a new item in every tree.
	''' It returns the loaded object, or Nothing when the source cannot be opened for writing, the
	''' folder cannot be created, or the load fails.
	''' </summary>
	Public Function ImportObjectFromFile(ByVal aFilePath As String, ByVal anObjectType As Type, ByVal anIndexList As List(Of Integer)) As IProjectObject
		If Not FileHelperFunctionsWinForms.FileCanBeOpenedForWrite(aFilePath) Then

			Return Nothing
		End If
		Dim localIndexList = ProjectUtilities.GetNewIndexList(myMainTree, anIndexList)
		Dim aNode As DevComponents.AdvTree.Node = myMainTree.Nodes(localIndexList(0))
		For i As Integer = 1 To localIndexList.Count - 1
			aNode = aNode.Nodes(localIndexList(i))
		Next

		' The source file name with its extension goes in, and a unique name without extension
		' comes back, so "Plan.xml" becomes "Plan" or "Plan(1)".
		Dim anObjectName As String = Me.IncrementFileName(aNode, Path.GetFileName(aFilePath))
		' Path.GetExtension keeps the leading dot. GetNodeFilePath trims dots from the stored
		' extension for nested items, so the file resolves either way.
		Dim anObjectExtension As String = Path.GetExtension(aFilePath)

		Dim newProjectObjectInMemoryID As Guid = Guid.NewGuid

		Dim anObjectTreeNodeTagItem As New ProjectTreeNodeItem(anObjectType, newProjectObjectInMemoryID, anObjectName, anObjectExtension)
		Dim anObjectFolder = Me.MyPath(aNode)
		If Not Directory.Exists(anObjectFolder) Then
			Try
				Directory.CreateDirectory(anObjectFolder)
			Catch ex As Exception
				logger.Error(ex, "{D6D053C6-9899-4585-881D-C8C21FB54F1E}", "Error creating project directory with path " & anObjectFolder)
				Return Nothing
			End Try
		End If
		Dim anObjectFileSource = Path.Combine(anObjectFolder, anObjectName & anObjectExtension)
		' File.Copy throws when the destination exists. The unique name chosen above avoids that
		' case as long as nothing else writes to the folder in between.
		File.Copy(aFilePath, anObjectFileSource)

		'Ensure file can be loaded
		Dim loadedObject As IProjectObject = myFactory.CreateNewObject(anObjectType)
		Dim canBeLoaded As Boolean
		Try
			' The object is loaded from aFilePath, the original source file, and not from the copy
			' just made.
			canBeLoaded = loadedObject.Load(aFilePath)
		Catch ex As Exception
			canBeLoaded = False
			logger.Error(ex, "{15CCC472-1819-4EBB-91CF-DFA29A4D3CF7}", "Error loading project object")
		End Try
		' When the load fails, Nothing is returned but the copy already made stays on disk and no
		' node is added.
		If loadedObject Is Nothing Or Not canBeLoaded Then
			Return Nothing
		End If

		'Add object to loaded objects
		loadedObject.Name = anObjectName
		' The object takes the id stored in the tag, so the node and the object can find each
		' other.
		loadedObject.InMemoryID = newProjectObjectInMemoryID
		myListOfLoadedObjects.Add(loadedObject)


		Dim newNode As New Node(anObjectName)
		newNode.ContextMenu = Me.myFactory.GetContextMenu(anObjectType)
		newNode.CheckBoxVisible = showCheckBoxesNodeItem
		newNode.Image = myFactory.GetImageForObject(anObjectType)
		newNode.DataKey = anObjectTreeNodeTagItem.GetType
		newNode.Tag = anObjectTreeNodeTagItem

		aNode.Nodes.Add(newNode)
		aNode.Expand()


		For Each advTree In Me.myTrees
			localIndexList = ProjectUtilities.GetNewIndexList(advTree, anIndexList)
			Dim newNodeInTree As New Node(anObjectName)
			newNodeInTree.ContextMenu = Me.myFactory.GetContextMenu(anObjectType)
			newNodeInTree.CheckBoxVisible = showCheckBoxesNodeItem
			newNodeInTree.Image = myFactory.GetImageForObject(anObjectType)
			newNodeInTree.DataKey = anObjectTreeNodeTagItem.GetType
			newNodeInTree.Tag = anObjectTreeNodeTagItem


			aNode = advTree.Nodes(localIndexList(0))
			For i As Integer = 1 To localIndexList.Count - 1
				aNode = aNode.Nodes(localIndexList(i))
			Next
			aNode.Nodes.Add(newNodeInTree)
			aNode.Expand()
		Next


		Return loadedObject
	End Function

	''' <summary>
	''' Same flow as the overload that takes a type, except that the caller provides the object. Its
	''' runtime type decides the extension, menu and image, and the object is renamed and given a
	''' new InMemoryID before it is saved.
	''' </summary>
	Public Function AddNewObject(objectName As String, ByVal anIndexList As List(Of Integer), ByVal newObject As IProjectObject, ByVal forceOverwrite As Boolean) As DevComponents.AdvTree.Node
		Dim aList = ProjectUtilities.GetNewIndexList(myMainTree, anIndexList)

		Dim node As DevComponents.AdvTree.Node = myMainTree.Nodes(aList(0))

		For i As Integer = 1 To aList.Count - 1
			node = node.Nodes(aList(i))
		Next

		Dim fileExtension As String = myFactory.GetFileExtensionForProjectObject(newObject.GetType)
		If Not forceOverwrite Then
			objectName = Me.IncrementFileName(node, objectName & fileExtension)
		End If


		Dim newProjectObjectInMemoryID As Guid = Guid.NewGuid
		Dim nodeItem As New ProjectTreeNodeItem(newObject.GetType, newProjectObjectInMemoryID, objectName, fileExtension)


		newObject.Name = objectName

		'Store the object in memory
		newObject.InMemoryID = newProjectObjectInMemoryID
		' Added to the loaded list before the save is tried. A save failure is only logged, and
		' the node is still created in every tree.
		myListOfLoadedObjects.Add(newObject)

		'Ensure file can be created
		Dim filePath As String = Path.Combine(Me.MyPath(node), objectName & fileExtension)

		Try
			newObject.Save(filePath)
		Catch ex As Exception
			logger.Error(ex, "{D9342709-D267-4AC8-A971-A184FED61349}", "Error saving project object")
		End Try


		Dim newNode As New Node(objectName)
		newNode.ContextMenu = Me.myFactory.GetContextMenu(newObject.GetType)
		newNode.CheckBoxVisible = Me.showCheckBoxesNodeItem
		newNode.Image = myFactory.GetImageForObject(newObject.GetType)
		newNode.DataKey = nodeItem.GetType
		newNode.Tag = nodeItem


		node.Nodes.Add(newNode)

		node.Expand()

		' Each mirror node receives the same nodeItem, so later state changes are seen in all
		' trees.
		For Each advtree In Me.myTrees
			aList = ProjectUtilities.GetNewIndexList(advtree, anIndexList)


			Dim newNodeTree As New Node(objectName)
			newNodeTree.ContextMenu = Me.myFactory.GetContextMenu(newObject.GetType)
			newNodeTree.CheckBoxVisible = Me.showCheckBoxesNodeItem
			newNodeTree.Image = myFactory.GetImageForObject(newObject.GetType)
			newNodeTree.DataKey = nodeItem.GetType
			newNodeTree.Tag = nodeItem


			node = advtree.Nodes(aList(0))
			For i As Integer = 1 To aList.Count - 1
				node = node.Nodes(aList(i))
			Next

			node.Nodes.Add(newNodeTree)

			node.Expand()
		Next
		Return newNode

	End Function

	''' <summary>
	''' Returns the loaded object for an item node, loading it from disk first when needed.
	''' </summary>
	Public Function OpenExistingObject(anode As Node) As IProjectObject
		Dim returnVal As Object = Nothing
		Return OpenExistingObject(anode, returnVal, False)
	End Function

	''' <summary>
	''' When the tag is already marked loaded and its id is in the list, that object is returned.
	''' Otherwise the file is loaded, a new GUID is issued and the tag is marked loaded with that
	''' GUID. Non-item nodes, a missing file, a factory returning Nothing and a load exception all
	''' return Nothing and leave the tag as it was.
	''' </summary>
	Private Function OpenExistingObject(ByVal anode As Node, ByRef aReturnObject As Object, ByVal useReturnObject As Boolean) As IProjectObject

		If TypeOf anode.Tag Is ProjectTreeNodeItem Then

			Dim treeItem As ProjectTreeNodeItem = CType(anode.Tag, ProjectTreeNodeItem)

			'Check if file already loaded
			If treeItem.FileLoaded Then
				' If the id is not found, for example after a reload failed, execution falls
				' through and the file is loaded again under a fresh id.
				Dim idOfLoadedFile = treeItem.InMemoryId

				'Find object in loaded objects collection
				For Each loadedObject In myListOfLoadedObjects
					If loadedObject.InMemoryID = idOfLoadedFile Then
						Return loadedObject
					End If
				Next
			End If
			'Load File
			Dim filePath As String = GetNodeFilePath(anode)

			'Load file
			If Not File.Exists(filePath) Then
				' A missing file leaves FileLoaded and InMemoryId unchanged.
				Return Nothing
			End If

			Dim newObject As IProjectObject = myFactory.CreateNewObject(treeItem.ObjectType)
			If newObject Is Nothing Then
				Return Nothing
			End If
			Try
				newObject.Load(filePath)
			Catch ex As Exception
				logger.Error(ex, "{2A833EFD-32A6-47CF-92EB-A6EE9F6D4473}", "Error loading project object: " & filePath)
				Return Nothing
			End Try
			newObject.Name = anode.Text

			Dim newID As Guid = Guid.NewGuid()
			newObject.InMemoryID = newID
			' The tag is shared with the mirror trees, so the node counts as open in all of them.
			treeItem.FileLoaded = True
			treeItem.InMemoryId = newID

			myListOfLoadedObjects.Add(newObject)

			Return newObject


		End If

		Return Nothing
	End Function
	''' <summary>
	''' Only marks the tag. FindObject and ReturnObject find anId only if an object with that id is
	''' already in the loaded list.
	''' </summary>
	Public Sub SetNodeAsOpened(ByVal aNode As Node, anId As Guid)
		If TypeOf aNode.Tag Is ProjectTreeNodeItem Then
			Dim treeItem As ProjectTreeNodeItem = CType(aNode.Tag, ProjectTreeNodeItem)

			treeItem.FileLoaded = True
			treeItem.InMemoryId = anId
		End If
	End Sub
	''' <summary>
	''' Linear search that returns the first loaded object with a matching id. It behaves the same
	''' as ReturnObject.
	''' </summary>
	Public Function FindObject(ByVal id As Guid) As IProjectObject
		For Each loadedObject In myListOfLoadedObjects
			If loadedObject.InMemoryID = id Then
				Return loadedObject
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' aProjectPathString is a backslash-separated list of folder node texts, read relative to
	''' aRootNode. For example, "Models\Sub" with aName "Plan" goes down into child "Models", then
	''' "Sub", then opens the item child whose text is "Plan". If a folder with a matching name
	''' leads nowhere, the search goes on with its later siblings.
	''' </summary>
	Public Function OpenObjectUsingProjectPath(ByVal aProjectPathString As String, ByVal aName As String, ByVal anObjectType As Type, aRootNode As Node) As IProjectObject
		If aProjectPathString <> "" Then 'Not at node return path
			Dim aNextName As String
			If aProjectPathString.Contains("\") Then
				aNextName = aProjectPathString.Substring(0, aProjectPathString.IndexOf("\"))
			Else
				aNextName = aProjectPathString
			End If

			'Find next level folder, but ensure it is not the end node
			For Each node As DevComponents.AdvTree.Node In aRootNode.Nodes

				' Any non-item child counts as a folder here, so title and "NO_FOLDER" nodes also
				' match a path segment by their text.
				If Not TypeOf node.Tag Is ProjectTreeNodeItem AndAlso node.Text = aNextName Then
					Dim result As IProjectObject
					If aProjectPathString.Contains("\") Then
						result = OpenObjectUsingProjectPath(aProjectPathString.Substring(aProjectPathString.IndexOf("\") + 1), aName, anObjectType, node)
					Else
						result = OpenObjectUsingProjectPath("", aName, anObjectType, node)
					End If
					If result IsNot Nothing Then
						Return result
					End If
				End If
			Next

		Else 'at correct point in tree
			For Each node As DevComponents.AdvTree.Node In aRootNode.Nodes
				If TypeOf node.Tag Is ProjectTreeNodeItem Then
					If node.Text = aName Then
						' The first item child whose text equals aName is opened through
						' OpenExistingObject, so an object that is already loaded is reused.
						Return OpenExistingObject(node)
					End If
				End If
			Next
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Same traversal as OpenObjectUsingProjectPath, but it returns the item node without opening
	''' anything.
	''' </summary>
	Public Function GetTreeNodeUsingProjectPath(ByVal aProjectPathString As String, ByVal aName As String, ByVal anObjectType As Type, aRootNode As Node) As Node
		If aProjectPathString <> "" Then 'Not at node return path
			Dim aNextName As String
			If aProjectPathString.Contains("\") Then
				aNextName = aProjectPathString.Substring(0, aProjectPathString.IndexOf("\"))
			Else
				aNextName = aProjectPathString
			End If

			'Find next level folder, but ensure it is not the end node
			For Each node As DevComponents.AdvTree.Node In aRootNode.Nodes

				If Not TypeOf node.Tag Is ProjectTreeNodeItem AndAlso node.Text = aNextName Then
					Dim result As Node
					If aProjectPathString.Contains("\") Then
						result = GetTreeNodeUsingProjectPath(aProjectPathString.Substring(aProjectPathString.IndexOf("\") + 1), aName, anObjectType, node)
					Else
						result = GetTreeNodeUsingProjectPath("", aName, anObjectType, node)
					End If
					If result IsNot Nothing Then
						Return result
					End If
				End If
			Next

		Else 'at correct point in tree
			For Each node As DevComponents.AdvTree.Node In aRootNode.Nodes
				If TypeOf node.Tag Is ProjectTreeNodeItem Then
					If node.Text = aName Then
						Return node
					End If
				End If
			Next
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Does nothing unless the object is loaded. The node is looked up in the main tree by the
	''' object's id. A failed save is logged and the close still goes ahead.
	''' </summary>
	Public Sub CloseObject(objectId As Guid, Optional saveBeforeClosing As Boolean = True)
		Dim objectToClose As IProjectObject = ReturnObject(objectId)
		If objectToClose Is Nothing Then
			Return
		End If

		' When no node carries the id, the object stays in the loaded list.
		Dim closedNode = ReturnNode(objectId)

		'Close the object specified
		If Not closedNode Is Nothing Then
			'Find the project tree node item associated with this object
			Dim projectTreeObject As ProjectTreeNodeItem = CType(closedNode.Tag, ProjectTreeNodeItem)

			If saveBeforeClosing Then
				Try
					objectToClose.Save(GetNodeFilePath(closedNode))
				Catch ex As Exception
					logger.Error(ex, "{36167C10-715C-4A44-B3E4-F5A2E3140960}", "Error saving project object")
				End Try
			End If

			' Clearing the tag's id sets it to Guid.Empty. Because the tag is shared, every tree
			' sees the item as closed.
			myListOfLoadedObjects.Remove(objectToClose)
			projectTreeObject.FileLoaded = False
			projectTreeObject.InMemoryId = Nothing
		End If
	End Sub

	''' <summary>
	''' Removes a loaded object's node from every tree, drops the object from memory and deletes its
	''' file. Any exception is logged and not rethrown. An id that is not loaded, or that has no
	''' node, returns at once.
	''' </summary>
	Public Sub DeleteObject(objectId As Guid)
		Try


			Dim objectToDelete As IProjectObject = ReturnObject(objectId)
			If objectToDelete Is Nothing Then
				Return
			End If

			Dim objectPath As String = ""

			Dim aNode = ReturnNode(objectId)
			If aNode Is Nothing Then
				Return
			End If

			Dim node As ProjectTreeNodeItem = CType(aNode.Tag, ProjectTreeNodeItem)
			' The index path is taken before anything is removed, because mirror nodes are found
			' by position and removing the main node first would not change the path stored here.
			Dim localIndexList = ProjectUtilities.GenerateNodeIndexList(aNode)
			aNode = ProjectUtilities.GetTreeNodeFromIndexList(Me.MainTree, localIndexList)
			If Not aNode Is Nothing Then
				objectPath = GetNodeFilePath(aNode)
				aNode.Remove()
			End If
			For Each tree In Me.myTrees
				aNode = ProjectUtilities.GetTreeNodeFromIndexList(tree, localIndexList)
				If Not aNode Is Nothing Then aNode.Remove()
			Next

			myListOfLoadedObjects.Remove(objectToDelete)

			' objectPath stays "" when the main node was not found, and File.Exists then returns
			' False, so no delete is attempted.
			If System.IO.File.Exists(objectPath) Then
				Try
					System.IO.File.Delete(objectPath)
				Catch ex As Exception
					logger.Error(ex, "{0CF84FC5-6548-44A2-979E-8F18928433C7}", "Error deleting project file at " & objectPath)
				End Try
			End If
		Catch ex As Exception
			logger.Error(ex, "{4C4B9334-CE6D-4CC3-AB62-31A598BD6A15}", "Error in DeleteObject")
		End Try
	End Sub

	''' <summary>
	''' An item that is not loaded, either with an empty id or with no object in memory, is removed
	''' from every tree and its file deleted right here. A loaded item goes through the id overload,
	''' which also drops it from memory. selectedNode may come from any tree, since it is mapped to
	''' the main tree by index path.
	''' </summary>
	Public Sub DeleteObject(selectedNode As Node)
		If CType(selectedNode.Tag, ProjectTreeNodeItem).InMemoryId = Guid.Empty OrElse ReturnObject(CType(selectedNode.Tag, ProjectTreeNodeItem).InMemoryId) Is Nothing Then

			Dim objectPath As String
			Dim node As ProjectTreeNodeItem = CType(selectedNode.Tag, ProjectTreeNodeItem)
			Dim localIndexList = ProjectUtilities.GenerateNodeIndexList(selectedNode)
			Dim aNode = ProjectUtilities.GetTreeNodeFromIndexList(Me.MainTree, localIndexList)
			If Not aNode Is Nothing Then
				objectPath = GetNodeFilePath(aNode)
				aNode.Remove()
			End If
			For Each tree In Me.myTrees
				aNode = ProjectUtilities.GetTreeNodeFromIndexList(tree, localIndexList)
				If Not aNode Is Nothing Then
					aNode.Remove()
				End If
			Next

			' If the main node was not found, objectPath is Nothing and File.Exists returns False.
			' A failing delete in this branch is not caught and reaches the caller.
			If IO.File.Exists(objectPath) Then
				IO.File.Delete(objectPath)
			End If
		Else

			Me.DeleteObject(CType(selectedNode.Tag, ProjectTreeNodeItem).InMemoryId)
		End If

	End Sub

	''' <summary>
	''' Goes backwards because each deletion removes a child from the collection being indexed.
	''' Folder children go to DeleteFolderNode, which removes only that one node, so their
	''' directories and mirror copies are left as they are.
	''' </summary>
	Public Sub DeleteAllChildItems(ByVal selectedNode As Node)
		For i As Integer = selectedNode.Nodes.Count - 1 To 0 Step -1
			Dim current As Node = selectedNode.Nodes(i)
			If TypeOf current.Tag Is ProjectTreeNodeItem Then
				Me.DeleteObject(current)
			ElseIf TypeOf current.Tag Is ProjectTreeFolder Then
				Me.DeleteFolderNode(current)
			End If
		Next
	End Sub

	''' <summary>
	''' The node is found in the main tree by id, so only a loaded object can be found this way.
	''' </summary>
	Public Function RenameObject(objectId As Guid, rename As CellEditEventArgs) As String
		Dim aNode As DevComponents.AdvTree.Node = ReturnNode(objectId)

		Return RenameObject(aNode, rename)
	End Function

	Public Function RenameObject(objectId As Guid, aNewName As String) As String
		Dim aNode As Node = ReturnNode(objectId)
		Return RenameObject(aNode, aNewName)
	End Function

	''' <summary>
	''' Returns Nothing on success and a message otherwise. The caller treats Nothing as success,
	''' because Nothing equals "" in a VB string comparison. Any extension typed by the user is
	''' dropped and the stored extension is applied again.
	''' </summary>
	Public Function RenameObject(aNode As Node, rename As CellEditEventArgs) As String
		Dim existingNameMsg = "The file can not be renamed, because there is another file with that name"
		Dim desiredName As String = Path.GetFileNameWithoutExtension(rename.NewText)
		' This check has to be done here since the file name does not change in the actual file system until the parent node is saved.
		If desiredName.Any(Function(f) (Path.GetInvalidFileNameChars().Contains(f))) OrElse desiredName.Length = 0 Then
			' Cancel is not set in this branch. HandleNodeEndEdit cancels the edit whenever a
			' message comes back.
			Return "Please select a fileName without following characters: [\\/*\[\]:?"
		Else
			Dim anExtension As String = Path.GetExtension(CType(aNode.Tag, ProjectTreeNodeItem).ObjectFileExtension)
			Dim anObjectTag As ProjectTreeNodeItem = CType(aNode.Tag, ProjectTreeNodeItem)

			Dim oldFilePath = Me.GetNodeFilePath(aNode)
			Dim newFilePath As String = Path.GetDirectoryName(oldFilePath).TrimEnd("\"c) & "\" & desiredName & anExtension

			' Typing "Plan.txt" over an item named "Plan" gives the desired name "Plan" and the
			' same path, so this message is returned.
			If oldFilePath = newFilePath Then
				Return existingNameMsg
			End If

			' A rename that changes only case is first moved to a temporary GUID name. On a
			' case-insensitive file system, moving straight to the new case would target the file
			' itself.
			If oldFilePath.ToLower = newFilePath.ToLower Then
				'Needs to be done to allow renaming when file exists but differing only by case
				Dim filePath As String = Path.GetDirectoryName(oldFilePath)
				Dim tempFileName As String = Guid.NewGuid.ToString()
				File.Move(oldFilePath, Path.Combine(filePath, tempFileName))
				oldFilePath = Path.Combine(filePath, tempFileName)
			ElseIf oldFilePath <> newFilePath Then
				If Microsoft.VisualBasic.FileIO.FileSystem.FileExists(newFilePath) Then
					rename.Cancel = True
					Return existingNameMsg
				End If
			End If

			' If the old file does not exist, nothing is renamed and Nothing is still returned, so
			' the edit goes through on the tree only.
			If File.Exists(oldFilePath) Then


				' The file moves before any tree or tag state changes. If the move throws, the
				' tag, the node texts and the object name stay unchanged.
				File.Move(oldFilePath, Path.Combine(Path.GetDirectoryName(oldFilePath), desiredName & anExtension))
				'The above move will not take place on the memory image until it is closed if you call rename. It might also
				'fail if there is another file with the same filename

				anObjectTag.ObjectFileName = desiredName
				' The edited cell's node may belong to a mirror tree. The main node and the other
				' mirror nodes are updated below.
				rename.Cell.Parent.Text = desiredName
				Dim projectObject = FindObject(anObjectTag.InMemoryId)

				If Not projectObject Is Nothing Then
					projectObject.Name = desiredName
				End If

				' Each tree's matching node is renamed so that all trees keep the same texts.
				Dim mainNode = ProjectUtilities.GetMainTreeNodeFromOtherTreeNode(myMainTree, aNode)
				If Not mainNode Is Nothing Then
					mainNode.Text = desiredName
				End If
				For Each tree As AdvTree In Me.myTrees
					mainNode = ProjectUtilities.GetMainTreeNodeFromOtherTreeNode(tree, aNode)
					If Not mainNode Is Nothing Then
						mainNode.Text = desiredName
					End If
				Next
			End If
			Return Nothing
		End If
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
	End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

	''' <summary>
	''' Renames from code, not from a cell edit. The stored extension text is removed wherever it
	''' occurs in aNewName, so with ".xml", "Plan.xml" becomes "Plan". Nothing is done when the path
	''' is unchanged or the old file is missing. The method always returns Nothing.
	''' </summary>
	Public Function RenameObject(ByVal aNode As Node, aNewName As String) As String
		Dim anExtension As String = Path.GetExtension(CType(aNode.Tag, ProjectTreeNodeItem).ObjectFileExtension)
		Dim newObjectFileName = aNewName.Replace(anExtension, "")
		Dim anObjectTag As ProjectTreeNodeItem = CType(aNode.Tag, ProjectTreeNodeItem)

		Dim oldFilePath = Me.GetNodeFilePath(aNode)
		Dim newFilePath As String = Path.GetDirectoryName(oldFilePath).TrimEnd("\"c) & "\" & newObjectFileName & anExtension

		' A clash is resolved by counting up and not by refusing: if "Plan.xml" already exists in
		' the parent folder, the item becomes "Plan(1)".
		If oldFilePath <> newFilePath AndAlso File.Exists(oldFilePath) Then
			'check if the file name is altered by increment.......
			newObjectFileName = Me.IncrementFileName(aNode.Parent, newObjectFileName & anExtension)

			File.Move(oldFilePath, Path.Combine(Path.GetDirectoryName(oldFilePath), newObjectFileName & anExtension))
			anObjectTag.ObjectFileName = newObjectFileName
			aNode.Text = newObjectFileName
			Dim projectObject As IProjectObject = Me.FindObject(anObjectTag.InMemoryId)
			If Not projectObject Is Nothing Then
				projectObject.Name = newObjectFileName
			End If

			Dim mainNode = ProjectUtilities.GetMainTreeNodeFromOtherTreeNode(myMainTree, aNode)
			If Not mainNode Is Nothing Then
				mainNode.Text = newObjectFileName
			End If
			For Each tree As AdvTree In Me.myTrees
				mainNode = ProjectUtilities.GetMainTreeNodeFromOtherTreeNode(tree, aNode)
				If Not mainNode Is Nothing Then
					mainNode.Text = newObjectFileName
				End If
			Next
		End If

		Return Nothing
	End Function

	''' <summary>
	''' The node is found in the main tree by id. If none is found, SaveNode receives Nothing and
	''' does nothing.
	''' </summary>
	Public Sub SaveId(id As Guid)
		Dim anode As Node = ReturnNode(id)

		SaveNode(anode)

	End Sub

	''' <summary>
	''' The tag's SaveObject is handed the loaded object for the node's id, which is Nothing when
	''' the item is not open, together with the node's file path.
	''' </summary>
	Public Sub SaveNode(ByVal anode As Node)
		If Not anode Is Nothing Then
			With CType(anode.Tag, ProjectTreeNodeItem)
				Dim objectToSave As IProjectObject = ReturnObject(CType(anode.Tag, ProjectTreeNodeItem).InMemoryId)
				.SaveObject(objectToSave, Me.GetNodeFilePath(anode))
			End With
		End If

	End Sub

	''' <summary>
	''' Visits every item under folders, title nodes and "NO_FOLDER" nodes from the main tree's
	''' roots down.
	''' </summary>
	Public Sub SaveAll()
		'Save all from main to the last node
		RecursiveSaveAll(MainTree.Nodes)
	End Sub

	''' <summary>
	''' Opens every item. The collected list is thrown away, so the only lasting effect is that the
	''' objects are added to the loaded list.
	''' </summary>
	Public Sub LoadAll()
		'Open all from main to the last node
		RecursiveOpenAll(MainTree.Nodes, New List(Of IProjectObject))
	End Sub

	Public Sub SaveAllModified()

		'Save all from main to the last node
		RecursiveSaveAllModified(MainTree.Nodes)
	End Sub

	''' <summary>
	''' The list is also cleared after the walk, which drops objects whose nodes were not reached.
	''' Nothing is saved.
	''' </summary>
	Public Sub CloseAll_NoSave()
		RecursiveCloseAll_NoSave(MainTree.Nodes)
		myListOfLoadedObjects.Clear()
	End Sub

	''' <summary>
	''' Marks each loaded item as closed and removes every list entry with its id. The removal runs
	''' backwards so RemoveAt does not skip entries. Unlike CloseObject, the tag's InMemoryId is
	''' left unchanged.
	''' </summary>
	Public Sub RecursiveCloseAll_NoSave(ByVal nodeCol As NodeCollection)
		For Each node As DevComponents.AdvTree.Node In nodeCol

			If TypeOf node.Tag Is ProjectTreeFolder Or
			  TypeOf node.Tag Is ProjectTreeTitleItem Then
				RecursiveCloseAll_NoSave(node.Nodes)
			ElseIf TypeOf node.Tag Is String Then
				If node.Tag = "NO_FOLDER" Then
					RecursiveCloseAll_NoSave(node.Nodes)
				End If
			ElseIf TypeOf node.Tag Is ProjectTreeNodeItem Then
				Dim anObject As ProjectTreeNodeItem = CType(node.Tag, ProjectTreeNodeItem)
				If anObject.FileLoaded Then

					For i As Integer = myListOfLoadedObjects.Count - 1 To 0 Step -1
						If myListOfLoadedObjects(i).InMemoryID = anObject.InMemoryId Then
							myListOfLoadedObjects.RemoveAt(i)
						End If
					Next

					anObject.FileLoaded = False
				End If


			End If
		Next
	End Sub

	''' <summary>
	''' Each item's tag saves the object returned by ReturnObject, which is Nothing for items that
	''' are not open.
	''' </summary>
	Public Sub RecursiveSaveAll(ByVal nodeCol As NodeCollection)
		For Each node As DevComponents.AdvTree.Node In nodeCol

			If TypeOf node.Tag Is ProjectTreeFolder Or
			   TypeOf node.Tag Is ProjectTreeTitleItem Then
				RecursiveSaveAll(node.Nodes)
			ElseIf TypeOf node.Tag Is String Then
				Select Case node.Tag
					Case "NO_FOLDER"
						RecursiveSaveAll(node.Nodes)
				End Select

			ElseIf TypeOf node.Tag Is ProjectTreeNodeItem Then
				CType(node.Tag, ProjectTreeNodeItem).SaveObject(ReturnObject(CType(node.Tag, ProjectTreeNodeItem).InMemoryId), GetNodeFilePath(node))
			End If
		Next
	End Sub

	''' <summary>
	''' Saves only loaded objects whose UpdatedSinceOpen is set. Recursion goes only into
	''' ProjectTreeFolder nodes, so items under title or "NO_FOLDER" nodes are not reached. The
	''' modified flag is not reset here.
	''' </summary>
	Public Sub RecursiveSaveAllModified(ByVal nodeCol As NodeCollection)
		For Each node As DevComponents.AdvTree.Node In nodeCol

			If TypeOf node.Tag Is ProjectTreeFolder Then
				RecursiveSaveAllModified(node.Nodes)

			ElseIf TypeOf node.Tag Is ProjectTreeNodeItem Then
				Dim modifiedObject As IProjectObject = ReturnObject(CType(node.Tag, ProjectTreeNodeItem).InMemoryId)
				If modifiedObject IsNot Nothing AndAlso modifiedObject.UpdatedSinceOpen Then

					CType(node.Tag, ProjectTreeNodeItem).SaveObject(ReturnObject(CType(node.Tag, ProjectTreeNodeItem).InMemoryId), GetNodeFilePath(node))
				End If
			End If
		Next
	End Sub

#End Region

#Region "UpdateTree Startup"

	''' <summary>
	''' The node's object has to be loaded. Otherwise ReturnObject returns Nothing and the
	''' assignment throws.
	''' </summary>
	Public Sub HasBeenModified(ByVal anode As DevComponents.AdvTree.Node)
		ReturnObject(CType(anode.Tag, ProjectTreeNodeItem).InMemoryId).UpdatedSinceOpen = True
	End Sub

#End Region

#Region "Drag and drop handling"

	''' <summary>
	''' A drop is allowed only onto a folder, and only when the nearest non-empty FolderID above the
	''' dragged node's parent equals the one above the target, with "" never counting as a match.
	''' For example, a node from a subfolder of a folder with ID "X" may go into any folder under
	''' "X", but not into one under "Y" or onto a title node.
	''' </summary>
	Private Sub HandleNodeDragFeedback(ByVal sender As Object, ByVal e As TreeDragFeedbackEventArgs)

		If Not e.ParentNode Is Nothing AndAlso e.ParentNode.Tag IsNot Nothing AndAlso TypeOf (e.ParentNode.Tag) Is ProjectTreeFolder Then
			Dim firstID = Me.GetFirstDragDropID(e.DragNode.Parent)
			Dim secondID = Me.GetFirstDragDropID(e.ParentNode)

			If firstID = secondID AndAlso firstID <> "" Then
				e.AllowDrop = True
			Else
				e.AllowDrop = False
			End If
		Else
			e.AllowDrop = False
		End If
	End Sub

	''' <summary>
	''' Walks upward while tags are ProjectTreeFolder and returns the first non-empty FolderID. It
	''' returns "" at the first ancestor that is not a folder, or at the root.
	''' </summary>
	Private Function GetFirstDragDropID(aParentNode As Node) As String
		If Not aParentNode Is Nothing AndAlso Not aParentNode.Tag Is Nothing AndAlso TypeOf aParentNode.Tag Is ProjectTreeFolder Then
			Dim folderTag As ProjectTreeFolder = CType(aParentNode.Tag, ProjectTreeFolder)
			If folderTag.FolderID <> "" Then
				Return folderTag.FolderID
			Else
				Return Me.GetFirstDragDropID(aParentNode.Parent)
			End If
		End If
		Return ""
	End Function

	''' <summary>
	''' Does all the drop work itself and then cancels the control's own drop, so every tree is
	''' changed the same way.
	''' </summary>
	Private Sub HandleBeforeNodeDrop(ByVal sender As Object, ByVal e As TreeDragDropEventArgs)
		'Code to handle the before drop or drop and copy of this node
		'Will be called before a node is dropped in its new location.

		'This code will also be called if a node is dropped on itself, so we must
		'Ensure otherwise so as not to break the dragged object


		If Not e.IsCopy AndAlso e.Node.Parent Is e.NewParentNode Then
			' Dropping a node back onto its own parent without copying is cancelled. Otherwise the
			' dragged object would be renamed and moved onto itself.
			e.Cancel = True
		Else
			For Each sourceNode In e.Nodes

				' The branch is chosen from e.Node, the node being dragged, and that choice is
				' applied to every node in e.Nodes.
				If TypeOf e.Node.Tag Is ProjectTreeFolder Then
					Me.HandleBeforeNodeDrop_Folder(sender, e, sourceNode)
				ElseIf TypeOf e.Node.Tag Is ProjectTreeNodeItem Then
					Me.HandleBeforeNodeDrop_File(sender, e, sourceNode)
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Saves the source first so the file on disk is current, then copies or moves it into the
	''' target folder's directory under a unique name and repeats the change in every tree. Finally
	''' it renames the tag, sorts the target and asks for a project save.
	''' </summary>
	Private Sub HandleBeforeNodeDrop_File(sender As Object, e As TreeDragDropEventArgs, sourceNode As Node)

		Me.SaveNode(sourceNode)

		Dim sourceSystemPath As String = Me.GetNodeFilePath(sourceNode)

		Dim destinSystemPath As String = Me.GetNodeFilePath(e.NewParentNode)
		Dim newLongName As String = Path.GetFileNameWithoutExtension(sourceSystemPath)
		Dim extension As String = Path.GetExtension(sourceSystemPath)

		If e.IsCopy Then
			' Copies are named "Copy of " followed by the original name, before the check for
			' uniqueness.
			newLongName = "Copy of " & newLongName
		End If

		Dim formString As String = Path.Combine(destinSystemPath, newLongName.ToString() & extension)
		Dim increment As Integer = 1
		Dim returnVal As String = newLongName
		' A counter with a space is appended until the file is free. If "Plan.xml" and "Plan
		' (1).xml" exist in the target, a moved "Plan" becomes "Plan (2)".
		While File.Exists(formString)

			returnVal = newLongName & " (" & increment & ")"
			formString = Path.Combine(destinSystemPath, returnVal & extension)
			increment += 1
		End While

		newLongName = returnVal

		If e.IsCopy Then
			Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(sourceSystemPath, formString)
		Else
			Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(sourceSystemPath, formString)
		End If

		' Both index paths are taken before any tree changes, so they describe positions in the
		' unchanged shape that every tree still shares.
		Dim sourceNodeId As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(sourceNode)
		Dim destinNodeId As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(e.NewParentNode)

		Dim existNewObj As ProjectTreeNodeItem = Nothing

		If e.IsCopy Then
			' A copy gets a cloned tag under the new name. All trees' copies share that one clone,
			' just as the original nodes share theirs.
			existNewObj = CType(sourceNode.Tag, ProjectTreeNodeItem).Clone
			existNewObj.ObjectFileName = newLongName

		End If

		' Source and target are both resolved in a tree before that tree is changed, so removing
		' the source cannot shift the target's index path.
		Dim oldNode As DevComponents.AdvTree.Node = ProjectUtilities.GetTreeNodeFromIndexList(myMainTree, sourceNodeId)
		Dim newNode As DevComponents.AdvTree.Node = ProjectUtilities.GetTreeNodeFromIndexList(myMainTree, destinNodeId)


		Dim elementstyle1 As New ElementStyle()
		' Copies are given a regular font, so a bold active-node style is not carried over.
		elementstyle1.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Regular)
		If Not oldNode Is Nothing Then
			If e.IsCopy Then

				Dim newNodeItem = oldNode.DeepCopy
				newNodeItem.Text = newLongName
				newNodeItem.Tag = existNewObj
				newNodeItem.Style = elementstyle1
				newNode.Nodes.Add(newNodeItem)

			Else
				oldNode.Text = newLongName
				' On a move the same node object is taken out of its old parent and added to the
				' new one.
				oldNode.Parent.Nodes.Remove(oldNode)
				newNode.Nodes.Add(oldNode)
			End If

		End If


		newNode.Expand()


		For Each tree As AdvTree In myTrees
			oldNode = ProjectUtilities.GetTreeNodeFromIndexList(tree, sourceNodeId)
			newNode = ProjectUtilities.GetTreeNodeFromIndexList(tree, destinNodeId)

			If Not oldNode Is Nothing Then
				If e.IsCopy Then
					Dim newNodeItem = oldNode.DeepCopy
					newNodeItem.Text = newLongName
					newNodeItem.Tag = existNewObj
					newNodeItem.Style = elementstyle1
					newNode.Nodes.Add(newNodeItem)

				Else
					oldNode.Text = newLongName
					oldNode.Parent.Nodes.Remove(oldNode)
					newNode.Nodes.Add(oldNode)

				End If

			End If
			newNode.Expand()

		Next

		' On a move the shared tag takes the new name. A loaded object is saved again to the moved
		' file and renamed. A failure here is shown to the user as well as logged.
		If Not e.IsCopy Then


			Dim pTreeNode = CType(sourceNode.Tag, ProjectTreeNodeItem)
			pTreeNode.ObjectFileName = newLongName
			If pTreeNode.FileLoaded Then
				Dim existingProjectObject = FindObject(pTreeNode.InMemoryId)
				If Not existingProjectObject Is Nothing Then
					Try
						existingProjectObject.Save(formString)
						existingProjectObject.Name = newLongName
					Catch ex As Exception
						MessageBox.Show(ex.Message(), "Error saving project item. Please check you have enough space on your disk.",
										MessageBoxButtons.OK, MessageBoxIcon.Error)
						logger.Error(ex, "{A16CF155-A259-466A-BE6C-80DBCD924C51}", "Error saving project item")
					End Try
				End If
			End If

		End If

		' The target is sorted in every tree with a new ProjectTreeSorter, not the factory's
		' sorter that HandleNodeEndEdit uses.
		Dim mySorter As IComparer = New ProjectTreeSorter
		Me.SortNodes(mySorter, e.NewParentNode)

		' Cancels the drop that AdvTree would do itself, since the nodes have already been placed
		' above.
		e.Cancel = True

		RaiseEvent ProjectSaveRequired(True)
	End Sub

	''' <summary>
	''' Saves every item inside the folder first, then copies or moves the whole directory under a
	''' unique name, repeats the change in every tree, and on a copy gives the new subtree its own
	''' tags.
	''' </summary>
	Private Sub HandleBeforeNodeDrop_Folder(sender As Object, e As TreeDragDropEventArgs, sourceNode As Node)

		Me.RecursiveSaveAll(sourceNode.Nodes)

		Dim sourceSystemPathA As String = Me.GetNodeFilePath(sourceNode)
		' Null characters and trailing backslashes are removed so the last split segment is the
		' folder name: "C:\p\Models\" gives "Models".
		Dim sourceSystemPath = sourceSystemPathA.Trim(vbNullChar).TrimEnd("\"c)

		Dim destinSystemPath As String = Me.GetNodeFilePath(e.NewParentNode)
		Dim sourceFolderName As String = ""
		Dim newLongName As String = sourceFolderName
		'full code to get foldername
		Dim splittedPath As String() = sourceSystemPath.Split(New String() {"\"}, StringSplitOptions.None) ' String split

		If splittedPath IsNot Nothing AndAlso splittedPath.Count > 0 Then
			sourceFolderName = splittedPath(splittedPath.Count - 1)
			newLongName = sourceFolderName
		Else
			e.Cancel = True
			Return
		End If

		If e.IsCopy Then
			newLongName = "Copy of " & newLongName
		End If

		Dim formString As String = Path.Combine(destinSystemPath, newLongName)
		Dim increment As Integer = 1
		Dim returnVal As String = newLongName
		' Unique naming works as for files: with "Data" and "Data (1)" present in the target, a
		' moved "Data" becomes "Data (2)".
		While Directory.Exists(formString)

			returnVal = newLongName & " (" & increment & ")"
			formString = Path.Combine(destinSystemPath, returnVal)
			increment += 1
		End While

		newLongName = returnVal

		If e.IsCopy Then
			Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(sourceSystemPath, formString)
		Else
			Microsoft.VisualBasic.FileIO.FileSystem.MoveDirectory(sourceSystemPath, formString)
		End If

		Dim sourceNodeId As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(sourceNode)
		Dim destinNodeId As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(e.NewParentNode)

		Dim existNewObj As ProjectTreeFolder = Nothing


		If e.IsCopy Then

			existNewObj = CType(sourceNode.Tag, ProjectTreeFolder).Clone
			existNewObj.FolderName = newLongName

		End If

		Dim oldNode As DevComponents.AdvTree.Node = ProjectUtilities.GetTreeNodeFromIndexList(myMainTree, sourceNodeId)
		Dim newNode As DevComponents.AdvTree.Node = ProjectUtilities.GetTreeNodeFromIndexList(myMainTree, destinNodeId)
		' Holds the main tree's copy so RecursiveObjectCloner can start from it once every tree
		' has its copy.
		Dim newNodeFolderLink As DevComponents.AdvTree.Node = Nothing
		If Not oldNode Is Nothing Then
			If e.IsCopy Then

				Dim newNodeFolder = oldNode.DeepCopy
				newNodeFolderLink = newNodeFolder
				newNodeFolder.Text = newLongName

				newNodeFolder.Tag = existNewObj
				newNode.Nodes.Add(newNodeFolder)

			Else
				oldNode.Text = newLongName
				oldNode.Parent.Nodes.Remove(oldNode)
				newNode.Nodes.Add(oldNode)


			End If
		End If
		newNode.Expand()


		For Each tree As AdvTree In myTrees
			oldNode = ProjectUtilities.GetTreeNodeFromIndexList(tree, sourceNodeId)
			newNode = ProjectUtilities.GetTreeNodeFromIndexList(tree, destinNodeId)

			If Not oldNode Is Nothing Then
				If e.IsCopy Then
					Dim newNodeTree = oldNode.DeepCopy

					newNodeTree.Text = newLongName
					newNodeTree.Tag = existNewObj
					newNode.Nodes.Add(newNodeTree)

				Else
					oldNode.Text = newLongName
					oldNode.Parent.Nodes.Remove(oldNode)
					newNode.Nodes.Add(oldNode)

				End If

			End If
			newNode.Expand()

		Next

		' A copy gets fresh tags for all its descendants. On a move, the shared folder tag takes
		' the new name, which PathBuilder reads.
		If e.IsCopy Then
			Me.RecursiveObjectCloner(newNodeFolderLink)
		Else
			CType(sourceNode.Tag, ProjectTreeFolder).FolderName = newLongName

		End If

		Dim mySorter As IComparer = New ProjectTreeSorter
		Me.SortNodes(mySorter, e.NewParentNode)

		e.Cancel = True

		RaiseEvent ProjectSaveRequired(True)
	End Sub

	''' <summary>
	''' Drops are completed and cancelled in HandleBeforeNodeDrop, so this handler has nothing left
	''' to do.
	''' </summary>
	Private Sub HandleAfterNodeDrop(ByVal sender As Object, ByVal e As TreeDragDropEventArgs)
	End Sub

	''' <summary>
	''' After DeepCopy, gives each descendant of the copied main-tree folder a cloned tag and puts
	''' the same clone on the matching node of every mirror. The copy then no longer shares tags
	''' with the original, while the trees still share tags with each other.
	''' </summary>
	Private Sub RecursiveObjectCloner(ByVal folder As DevComponents.AdvTree.Node)
		For Each node As DevComponents.AdvTree.Node In folder.Nodes


			If TypeOf node.Tag Is ProjectTreeFolder Then

				Dim mynewObjecttag As ProjectTreeFolder = CType(node.Tag, ProjectTreeFolder).Clone
				node.Tag = mynewObjecttag
				For Each tree As AdvTree In Me.myTrees
					Dim treeNode As Node = ProjectUtilities.GetOtherTreeNodeFromMainTreeNode(tree, node)
					If Not treeNode Is Nothing Then
						treeNode.Tag = mynewObjecttag
					End If
				Next

				Me.RecursiveObjectCloner(node)
			ElseIf TypeOf node.Tag Is ProjectTreeNodeItem Then
				Dim mynewObjecttag As ProjectTreeNodeItem = CType(node.Tag, ProjectTreeNodeItem).Clone
				node.Tag = mynewObjecttag
				For Each tree As AdvTree In Me.myTrees
					Dim treeNode As Node = ProjectUtilities.GetOtherTreeNodeFromMainTreeNode(tree, node)
					If Not treeNode Is Nothing Then
						treeNode.Tag = mynewObjecttag
					End If
				Next
			End If
		Next
	End Sub

#End Region

#Region "Create Folder, DeleteFolder, RenameFolder"

	''' <summary>
	''' Adds a folder node to every tree and creates its directory on disk. A non-empty
	''' aDragDropBlockID has to be unused by the folders GetFolderNodeById can find; if it is taken,
	''' Nothing is returned and nothing is created. The name is made unique with
	''' IncrementFolderName.
	''' </summary>
	Public Function AddNewFolder(objectFileName As String, ByVal anIndexList As List(Of Integer), ByVal aChildSortMode As ProjectFolderChildSortMode, ByVal aContextMenu As ContextMenuStrip, Optional ByVal aDragDropBlockID As String = "", Optional ByVal aDragDropEnabledForChildren As Boolean = True) As DevComponents.AdvTree.Node
		If aDragDropBlockID <> "" Then
			If Not Me.GetFolderNodeById(aDragDropBlockID) Is Nothing Then
				Return Nothing
			End If
		End If

		Dim localIndexList = ProjectUtilities.GetNewIndexList(myMainTree, anIndexList)

		Dim node As DevComponents.AdvTree.Node = myMainTree.Nodes(localIndexList(0))
		For i As Integer = 1 To localIndexList.Count - 1
			node = node.Nodes(localIndexList(i))
		Next

		objectFileName = Me.IncrementFolderName(node, objectFileName)

		Dim folderItem As New ProjectTreeFolder(objectFileName, aChildSortMode, aDragDropBlockID)

		Dim baseFilePath As String = myBasefilepath


		Dim newNode As New DevComponents.AdvTree.Node
		newNode.CheckBoxVisible = showCheckBoxesFolder


		newNode.Tag = folderItem
		newNode.DataKey = folderItem.GetType
		newNode.Text = objectFileName
		newNode.ContextMenu = aContextMenu
		newNode.Image = My.Resources.Folder_Close_16
		newNode.ImageExpanded = My.Resources.Folder_Open_16

		newNode.DragDropEnabled = aDragDropEnabledForChildren

		' The node has to be in the tree before the directory is created, because AuxPathBuilder
		' builds the relative path by walking up the node's parents.
		node.Nodes.Add(newNode)
		node.Expand()

		' For Title > A > new folder "B" with base "C:\p", this creates "C:\p\A\B". Title and
		' "NO_FOLDER" nodes add no path segment.
		IO.Directory.CreateDirectory(baseFilePath.TrimEnd("\"c) & "\" & Me.AuxPathBuilder(newNode, ""))
		Dim returnNode As Node = newNode

		For Each advtree In Me.myTrees


			localIndexList = ProjectUtilities.GetNewIndexList(advtree, anIndexList)

			newNode = New DevComponents.AdvTree.Node
			newNode.CheckBoxVisible = showCheckBoxesFolder


			' Every tree's new folder node shares folderItem, so FolderName and FolderID changes
			' are seen everywhere.
			newNode.Tag = folderItem
			newNode.DataKey = folderItem.GetType
			newNode.Text = objectFileName
			newNode.ContextMenu = aContextMenu
			newNode.Image = My.Resources.Folder_Close_16
			newNode.ImageExpanded = My.Resources.Folder_Open_16

			newNode.DragDropEnabled = aDragDropEnabledForChildren


			node = advtree.Nodes(localIndexList(0))
			For i As Integer = 1 To localIndexList.Count - 1
				node = node.Nodes(localIndexList(i))
			Next
			node.Nodes.Add(newNode)
			node.Expand()

		Next

		Return returnNode

	End Function

	''' <summary>
	''' Returns Nothing on success, or a message when the top folder is protected, a check made only
	''' when firstCall is True. Subfolders are emptied depth first, item files are deleted through
	''' DeleteObject(Node), empty subdirectories are removed, and on the first call the folder's
	''' directory is deleted recursively and its node removed.
	''' </summary>
	Public Function DeleteFolder(ByVal folder As DevComponents.AdvTree.Node, firstCall As Boolean) As String
		'return null if it is successful

		If TypeOf folder.Tag Is ProjectTreeManagementItem AndAlso CType(folder.Tag, ProjectTreeManagementItem).BlockAllMod And firstCall Then
			Return "This is folder is protected and can not be deleted"
		End If

		Dim fileCount = 0
		Dim folderCount = 0

		Dim fileArray() As DevComponents.AdvTree.Node = Nothing
		Dim folderArray() As DevComponents.AdvTree.Node = Nothing

		' Children are gathered into arrays first, because removing nodes while the For Each walks
		' the same collection would break the enumeration.
		For Each node As DevComponents.AdvTree.Node In folder.Nodes

			If TypeOf node.Tag Is ProjectTreeFolder Then
				DeleteFolder(node, False)
				ReDim Preserve folderArray(folderCount)
				folderArray(folderCount) = node
				folderCount += 1
			ElseIf TypeOf node.Tag Is ProjectTreeNodeItem Then
				ReDim Preserve fileArray(fileCount)
				fileArray(fileCount) = node
				fileCount += 1
			End If
		Next

		For i = 0 To fileCount - 1
			' DeleteObject(Node) removes item nodes from every tree. Folder nodes below are
			' removed only from the tree that holds folder.
			Me.DeleteObject(fileArray(i))
		Next
		For i = 0 To folderCount - 1
			If Directory.Exists(Me.MyPath(folderArray(i))) Then
				' A Directory.Delete without the recursive flag throws when the directory is not
				' empty. Inner levels were emptied before this call.
				Directory.Delete(Me.MyPath(folderArray(i)))
			End If
			folderArray(i).Remove()
		Next
		If firstCall Then
			Dim pathA = Me.MyPath(folder)
			If Directory.Exists(pathA) Then
				Directory.Delete(pathA, True)
			End If
			folder.Remove()
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Removes only this node. No directory or file is changed, and copies of the node in other
	''' trees stay.
	''' </summary>
	Public Sub DeleteFolderNode(aNode As Node)
		If Not aNode Is Nothing Then
			aNode.Remove()
		End If
	End Sub

	''' <summary>
	''' Returns "" on success or when the path does not change, and a message when the folder is
	''' protected, the name is taken or the rename fails. The directory is renamed before any node
	''' text or tag changes, so a failure leaves the tree as it was.
	''' </summary>
	Public Function RenameFolder(anode As Node, ByVal newName As CellEditEventArgs) As String
		Dim existingFolderMsg = "A folder already exists with the same name"
		If TypeOf anode.Tag Is ProjectTreeManagementItem AndAlso CType(anode.Tag, ProjectTreeManagementItem).BlockAllMod Then
			Return "This is folder is protected and can not be renamed"
		End If

		Dim oldFolderPath As String = Me.MyPath(anode)
		' The new path sits in the parent's directory. For a folder directly under a title node,
		' MyPath of the title gives the base path.
		Dim folderPath As String = IO.Path.Combine(Me.MyPath(anode.Parent), newName.NewText)

		If folderPath <> oldFolderPath Then
			If Microsoft.VisualBasic.FileIO.FileSystem.DirectoryExists(folderPath) Then
				newName.Cancel = True
				Return existingFolderMsg
			End If
			Try
				' RenameDirectory takes only the new name, not a full path. An invalid name raises
				' ArgumentException, which is turned into a message.
				Microsoft.VisualBasic.FileIO.FileSystem.RenameDirectory(oldFolderPath, newName.NewText)
			Catch ex As ArgumentException
				Return newName.NewText & " is not a valid folder name."
			Catch ex As Exception
				Return ex.Message
			End Try
			anode.Text = newName.NewText
			Me.AuxFolderRename(anode, newName.NewText)
			CType(anode.Tag, ProjectTreeFolder).FolderName = newName.NewText
		End If
		Return ""
	End Function

	''' <summary>
	''' Sets this folder's FolderName to NewBasePath, then sets each descendant folder's FolderName
	''' to its own node text. PathBuilder reads FolderName while GetNodeFilePath and MyPath read
	''' node text, so this keeps both in agreement.
	''' </summary>
	Private Sub AuxFolderRename(anode As Node, NewBasePath As String)
		CType(anode.Tag, ProjectTreeFolder).FolderName = NewBasePath
		If Not anode.HasChildNodes Then
			Return
		End If

		For Each node As Node In anode.Nodes
			If TypeOf node.Tag Is ProjectTreeFolder Then
				Me.AuxFolderRename(node, node.Text)
			End If
		Next
	End Sub

	''' <summary>
	''' Moves a folder's directory on disk only and renames e.Node to the chosen name. Nodes are not
	''' moved and mirrors are not touched. Source and target have to share the nearest management
	''' ID, found by GetFolderParentId, which requires a management ancestor above both. Dropping
	''' onto the same parent returns Nothing.
	''' </summary>
	Public Function DragAndDropFolder(ByVal e As TreeDragDropEventArgs) As String


		Dim tag As ProjectTreeManagementItem = TryCast(e.Node.Tag, ProjectTreeManagementItem)

		If Me.GetFolderParentId(e.Node.Parent) <> Me.GetFolderParentId(e.NewParentNode) Then
			e.Cancel = True
			Return "Folder can not be moved to a diferent base folder"
		ElseIf e.Node.Parent Is e.NewParentNode Then
			Return Nothing
		Else

			Dim verificator As Integer = 0
			Dim sourceFolderPath As String = Me.MyPath(e.Node)
			Dim destinationFolderPath As String
			'Ensuring the moved folder has a unique name
			Do
				' A bare number is appended with no space: if "Data" exists in the target, "Data1"
				' is tried next.
				If verificator <> 0 Then
					destinationFolderPath = Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(Me.MyPath(e.NewParentNode), Path.GetFileName(sourceFolderPath)) & verificator
				Else
					destinationFolderPath = Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(Me.MyPath(e.NewParentNode), Path.GetFileName(sourceFolderPath))
				End If
				If Not Microsoft.VisualBasic.FileIO.FileSystem.DirectoryExists(destinationFolderPath) Then
					Exit Do
				End If
				verificator += 1
			Loop

			e.Node.Text = Path.GetFileName(destinationFolderPath)
			Microsoft.VisualBasic.FileIO.FileSystem.CreateDirectory(destinationFolderPath)

			' The overwrite flag is set, and the destination directory was created just above.
			Microsoft.VisualBasic.FileIO.FileSystem.MoveDirectory(sourceFolderPath, destinationFolderPath, True)

			Return Nothing
		End If
	End Function
	''' <summary>
	''' Copies a folder's directory on disk only. No node is added or renamed. A protected folder,
	''' or one whose nearest management ID differs from the target's, is refused with a message and
	''' the drop is cancelled.
	''' </summary>
	Public Function DragCopyAndDropFolder(ByVal e As TreeDragDropEventArgs) As String
		If TypeOf e.Node.Tag Is ProjectTreeManagementItem AndAlso CType(e.Node.Tag, ProjectTreeManagementItem).BlockAllMod Then
			e.Cancel = True
			Return "This folder is not allowed to be move from its original place"
		End If


		Dim verificator As Integer = 0
		Dim sourceFolderPath As String
		Dim destinationFolderPath As String

		If Me.GetFolderParentId(e.Node.Parent) <> Me.GetFolderParentId(e.NewParentNode) Then
			e.Cancel = True
			Return "Folder can not be moved to a diferent base folder"
		Else
			sourceFolderPath = Me.MyPath(e.Node)
			'Ensuring the moved folder has a unique name
			Do
				' The original name is tried first and then "Copy of " plus the name plus a
				' counter, so with "Data" taken the copy becomes "Copy of Data 1".
				If verificator <> 0 Then
					destinationFolderPath = Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(Me.MyPath(e.NewParentNode), "Copy of " & e.Node.Text & " " & verificator)
				Else
					destinationFolderPath = Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(Me.MyPath(e.NewParentNode), e.Node.Text)
				End If
				If Not Microsoft.VisualBasic.FileIO.FileSystem.DirectoryExists(destinationFolderPath) Then

					Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(sourceFolderPath, destinationFolderPath)
					Exit Do
				End If
				verificator += 1
			Loop

			Return Nothing
		End If
	End Function

	''' <summary>
	''' Changes only this node. Changes on mirror nodes reach the other trees through
	''' HandleAfterNodeExpand, but changes on main tree nodes do not.
	''' </summary>
	Public Sub ExpandFolder(ByVal folder As Node)
		folder.Expand()
	End Sub

	Public Sub CollapseFolder(ByVal folder As Node)
		folder.Collapse()
	End Sub

	Public Sub ExpandAllFolder(ByVal folder As Node)
		folder.ExpandAll()
	End Sub

	Public Sub CollapseAllFolder(ByVal folder As Node)
		folder.CollapseAll()
	End Sub

#End Region

#Region "Return Information functions (Objects and Nodes)"

	''' <summary>
	''' Linear search that returns the first loaded object with the id.
	''' </summary>
	Public Function ReturnObject(ByVal objectId As Guid) As IProjectObject

		For Each projectObject In myListOfLoadedObjects
			If projectObject.InMemoryID = objectId Then
				Return projectObject
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Searches only the main tree. The If expression returns foundNode whether or not it is
	''' Nothing.
	''' </summary>
	Public Function ReturnNode(ByVal objectId As Guid) As DevComponents.AdvTree.Node
		Dim foundNode As DevComponents.AdvTree.Node = Me.FindNode(objectId, Me.myMainTree.Nodes)
		Return If(foundNode IsNot Nothing, foundNode, Nothing)
	End Function
	''' <summary>
	''' Works with a mirror tree as well, since mirror nodes carry the same item tags.
	''' </summary>
	Public Function ReturnNode(ByVal objectId As Guid, ByVal aTree As AdvTree) As DevComponents.AdvTree.Node
		Dim foundNode As DevComponents.AdvTree.Node = Me.FindNode(objectId, aTree.Nodes)
		Return If(foundNode IsNot Nothing, foundNode, Nothing)
	End Function

	''' <summary>
	''' Depth-first search through folder, title and "NO_FOLDER" nodes for the first item whose tag
	''' holds the id. Closed items have Guid.Empty as their id, so searching for Guid.Empty can
	''' match one of them.
	''' </summary>
	Private Function FindNode(ByVal id As Guid, ByVal Nodes As DevComponents.AdvTree.NodeCollection) As DevComponents.AdvTree.Node
		For Each Node As DevComponents.AdvTree.Node In Nodes
			If TypeOf Node.Tag Is ProjectTreeFolder Or
			   TypeOf Node.Tag Is ProjectTreeTitleItem Or
			   (TypeOf Node.Tag Is String AndAlso Node.Tag = "NO_FOLDER") Then
				Dim result As Object = Nothing
				result = Me.FindNode(id, Node.Nodes)
				If TypeOf Node.Tag Is ProjectTreeManagementItem Then
					If result IsNot Nothing Then
						Return CType(result, DevComponents.AdvTree.Node)
					End If
				Else
					If result IsNot Nothing Then
						Return CType(result, DevComponents.AdvTree.Node)
					End If
				End If

			ElseIf TypeOf Node.Tag Is ProjectTreeNodeItem Then
				Dim objectTag As ProjectTreeNodeItem = CType(Node.Tag, ProjectTreeNodeItem)
				If objectTag.InMemoryId = id Then
					Return Node
				End If

			End If
		Next
		Return Nothing
	End Function

	Public Function ReturnFolderNode(folderName As String) As DevComponents.AdvTree.Node

	End Function
	''' <summary>
	''' Depth-first match on ProjectTreeFolder.FolderName that descends only through folder nodes.
	''' </summary>
	Private Function ReturnFolderNode(aFolderName As String, ByVal Nodes As DevComponents.AdvTree.NodeCollection) As DevComponents.AdvTree.Node
		For Each Node As DevComponents.AdvTree.Node In Nodes
			If TypeOf Node.Tag Is ProjectTreeFolder Then
				If CType(Node.Tag, ProjectTreeFolder).FolderName = aFolderName Then
					Return Node
				Else
					Dim result = Me.ReturnFolderNode(aFolderName, Node.Nodes)
					If result IsNot Nothing Then
						Return result
					End If
				End If
			End If
		Next
		Return Nothing
	End Function

	Public Function ReturnSpecialNodeByName(stringId As String) As Object

	End Function

#End Region

#Region "Try to implement here"

	''' <summary>
	''' Walks up from myFolder itself to the nearest node whose tag is a ProjectTreeManagementItem
	''' and returns its ManagementID. With no such ancestor the walk reaches Nothing and throws.
	''' </summary>
	Public Function GetFolderParentId(myFolder As Node) As String
		If TypeOf myFolder.Tag Is ProjectTreeManagementItem Then

			Return CType(myFolder.Tag, ProjectTreeManagementItem).ManagementID

		Else
			Return GetFolderParentId(myFolder.Parent)
		End If
	End Function

	Public Function GetMainFolderId(myElement As Node) As Guid
		Dim myFolder As ProjectTreeManagementItem = TryCast(myElement.Tag, ProjectTreeManagementItem)
		Return Me.GetMainFolderId(myElement.Parent)

	End Function

	Public Function GetMainNodeById(myGuiId As Guid, nodeCol As NodeCollection) As DevComponents.AdvTree.Node
		For Each node As Node In nodeCol
			If TypeOf node.Tag Is ProjectTreeManagementItem Then
				Return Me.GetMainNodeById(myGuiId, node.Nodes)
			ElseIf TypeOf node.Tag Is ProjectTreeFolder Then
				Return Me.GetMainNodeById(myGuiId, node.Nodes)
			End If
		Next
	End Function

	''' <summary>
	''' Adds item nodes to myList in depth-first order and returns that same list. It descends into
	''' every plain folder, but into a management node only when its ManagementID equals myType. A
	''' tag that passes both tests is handled by the management branch, because that branch is
	''' checked first.
	''' </summary>
	Public Function GetAllChildrenOfAType(aNode As Node, myType As String, myList As List(Of Node)) As List(Of Node)
		For Each node As Node In aNode.Nodes


			If TypeOf node.Tag Is ProjectTreeNodeItem Then
				myList.Add(node)

			ElseIf TypeOf node.Tag Is ProjectTreeManagementItem Then

				If CType(node.Tag, ProjectTreeManagementItem).ManagementID = myType Then
					myList = Me.GetAllChildrenOfAType(node, myType, myList)
				End If

			ElseIf TypeOf node.Tag Is ProjectTreeFolder Then

				myList = Me.GetAllChildrenOfAType(node, myType, myList)

			End If


		Next

		Return myList
	End Function

	''' <summary>
	''' Every child's tag is cast to ProjectTreeManagementItem, so every child must carry one. When
	''' no child matches, the function ends without a Return and gives Nothing.
	''' </summary>
	Public Function GetMainNodeOfAType(aNode As Node, myType As String) As Node
		For Each node As Node In aNode.Nodes
			If CType(node.Tag, ProjectTreeManagementItem).ManagementID = myType Then
				Return node
			End If
		Next
	End Function

	''' <summary>
	''' Codes: 0 for a management item, 1 for a folder, 2 for an item, 3 for anything else. The
	''' folder test comes first, so a tag that passes it returns 1 even if a later test would also
	''' match.
	''' </summary>
	Public Function GetElementType(myNode As Node) As Integer

		Select Case True
			Case TypeOf myNode.Tag Is ProjectTreeFolder
				Return 1
			Case TypeOf myNode.Tag Is ProjectTreeManagementItem
				Return 0
			Case TypeOf myNode.Tag Is ProjectTreeNodeItem
				Return 2
			Case Else
				Return 3
		End Select
	End Function

	Public Function IsBeforeMainFolder(myNode As Node) As Boolean
		If myNode.Parent Is Nothing Then
			Return True
		ElseIf TypeOf myNode.Tag Is ProjectTreeManagementItem Then
			Dim aParentMainNode = myNode.Parent
			Return True
		Else
			Return Me.IsBeforeMainFolder(myNode.Parent)
		End If
	End Function

	''' <summary>
	''' Builds the directory from the parent's chain of node texts plus the tag's FolderName. That
	''' member is read late-bound, so the tag must expose FolderName at run time.
	''' </summary>
	Public Function MyPath(objectId As Guid, myNode As Node) As String

		Return Microsoft.VisualBasic.FileIO.FileSystem.CombinePath(FolderPathBuilder(myNode, ""), myNode.Tag.FolderName)

	End Function

	''' <summary>
	''' Returns the directory that holds myFolder, built from ancestor node texts. The climb stops
	''' at the root or at a child of a title or "NO_FOLDER" node. For base "C:\p" and Title &gt; A
	''' &gt; B, FolderPathBuilder(B, "") gives "C:\p\A", and a folder directly under the title gives
	''' "C:\p".
	''' </summary>
	Public Function FolderPathBuilder(myFolder As Node, path As String) As String
		If myFolder.Parent Is Nothing Then
			If path = "" Then
				Return myBasefilepath
			Else
				Return myBasefilepath.TrimEnd("\"c) & "\" & path
			End If
		ElseIf TypeOf myFolder.Parent.Tag Is ProjectTreeTitleItem Or (TypeOf myFolder.Parent.Tag Is String AndAlso myFolder.Parent.Tag = "NO_FOLDER") Then
			If path = "" Then
				Return myBasefilepath
			Else
				Return myBasefilepath.TrimEnd("\"c) & "\" & path
			End If
		Else
			If path = "" Then
				Return Me.FolderPathBuilder(myFolder.Parent, myFolder.Parent.Text)

			Else
				Return Me.FolderPathBuilder(myFolder.Parent, myFolder.Parent.Text.TrimEnd("\"c) & "\" & path)

			End If

		End If


	End Function

	''' <summary>
	''' Searches every top node for the item with objectId and returns its path, built from the base
	''' path, the FolderName of each folder tag and the item node's ToString, with no extension. It
	''' returns "" when the id is not found.
	''' </summary>
	Public Function MyPath(objectId As Guid, myNode As NodeCollection) As String
		Dim result As String = ""
		For Each node As Node In myNode
			result = Me.PathBuilder(objectId, node, myBasefilepath.TrimEnd("\"c))
			If result <> "" Then
				Return result
			End If
		Next
		Return ""
	End Function
	''' <summary>
	''' Finds aNode by reference and includes the tree name as the first segment under the base
	''' path. Only folder nodes are descended into, so items under title nodes are not found, and
	''' the result is then Nothing.
	''' </summary>
	Public Function MyPath(ByVal aNode As Node, myNode As NodeCollection) As String
		Dim result As String = Nothing
		For Each node As Node In myNode
			result = Me.PathBuilder(aNode, node, myBasefilepath.TrimEnd("\"c) & "\" & myTreeName)
			If result <> Nothing Then
				Return result
			End If
		Next
		Return Nothing
	End Function
	''' <summary>
	''' Gives a node's directory from node texts: the base path, then each ancestor up to the
	''' first one that sits under a title, NO_FOLDER or root node, then the node itself unless
	''' it is a title or NO_FOLDER node. Title &gt; folder A &gt; folder B gives base\A\B.
	''' </summary>
	Public Function MyPath(ByVal myNode As Node) As String
		If TypeOf myNode.Tag Is ProjectTreeTitleItem Or (TypeOf myNode.Tag Is String AndAlso myNode.Tag = "NO_FOLDER") Then
			Return Me.FolderPathBuilder(myNode, "")
		End If
		Return Me.FolderPathBuilder(myNode, "").TrimEnd("\"c) & "\" & myNode.Text
	End Function
	''' <summary>
	''' Not found is signalled with "". The caller's check "result &lt;&gt; Nothing" treats "" as
	''' not found too, because Nothing equals "" in a VB string comparison.
	''' </summary>
	Private Function PathBuilder(ByVal objectId As Guid, myNode As Node, ByVal path As String) As String
		If TypeOf myNode.Tag Is ProjectTreeNodeItem Then
			If CType(myNode.Tag, ProjectTreeNodeItem).InMemoryId = objectId Then
				path = path + "\" + myNode.ToString
				Return path
			Else
				Return ""
			End If
		Else
			' Folder levels add their tag's FolderName, not their node text. Title and "NO_FOLDER"
			' levels pass the path on without adding a segment.
			If TypeOf myNode.Tag Is ProjectTreeFolder Then
				For Each node As Node In myNode.Nodes
					Dim result = Me.PathBuilder(objectId, node, path.TrimEnd("\"c) & "\" & CType(myNode.Tag, ProjectTreeFolder).FolderName)
					If result <> Nothing Then
						Return result
					End If
				Next
			ElseIf TypeOf myNode.Tag Is ProjectTreeTitleItem Or (TypeOf myNode.Tag Is String AndAlso myNode.Tag = "NO_FOLDER") Then
				For Each node As Node In myNode.Nodes
					Dim result = Me.PathBuilder(objectId, node, path)
					If result <> Nothing Then
						Return result
					End If
				Next
			End If
			Return ""
		End If
	End Function

	''' <summary>
	''' Only ProjectTreeFolder nodes are searched below, each adding its FolderName.
	''' </summary>
	Private Function PathBuilder(nodeToFind As Node, myNode As Node, ByVal path As String) As String
		If TypeOf myNode.Tag Is ProjectTreeNodeItem Then
			If nodeToFind Is myNode Then
				path = path + "\" + myNode.ToString
				Return path
			Else
				Return Nothing
			End If
		Else
			If TypeOf myNode.Tag Is ProjectTreeFolder Then
				For Each node As Node In myNode.Nodes
					Dim result = Me.PathBuilder(nodeToFind, node, path.TrimEnd("\"c) & "\" & CType(myNode.Tag, ProjectTreeFolder).FolderName)
					If result <> Nothing Then
						Return result
					End If
				Next
			End If
			Return Nothing
		End If
	End Function


	''' <summary>
	''' Builds the path relative to the base path from node texts, from the root down to anode,
	''' leaving out title and "NO_FOLDER" nodes. For Title &gt; A &gt; B it returns "A\B". Because
	''' And evaluates both sides, every node on the chain must have a non-Nothing tag or ToString
	''' throws.
	''' </summary>
	Public Function AuxPathBuilder(anode As Node, ByVal path As String) As String
		If anode.Parent Is Nothing Then
			If path = "" And Not (TypeOf anode.Tag Is String And CType(anode.Tag, Object).ToString = "NO_FOLDER") And Not TypeOf anode.Tag Is ProjectTreeTitleItem Then
				path = anode.Text

			ElseIf Not (TypeOf anode.Tag Is String And CType(anode.Tag, Object).ToString = "NO_FOLDER") And Not TypeOf anode.Tag Is ProjectTreeTitleItem Then
				path = anode.Text.TrimEnd("\"c) & "\" & path
			End If
			Return path
		Else
			If path = "" And Not (TypeOf anode.Tag Is String And CType(anode.Tag, Object).ToString = "NO_FOLDER") And Not TypeOf anode.Tag Is ProjectTreeTitleItem Then
				path = Me.AuxPathBuilder(anode.Parent, anode.Text)
			ElseIf Not (TypeOf anode.Tag Is String And CType(anode.Tag, Object).ToString = "NO_FOLDER") And Not TypeOf anode.Tag Is ProjectTreeTitleItem Then
				path = Me.AuxPathBuilder(anode.Parent, anode.Text.TrimEnd("\"c) & "\" & path)
			End If

			' A non-root call that builds nothing, for example on a title node, returns Nothing
			' instead of "".
			If path <> "" Then
				Return path
			Else
				Return Nothing
			End If
		End If
	End Function

#End Region

#Region "MasterProject Functions"

	Public Function CreateProjectItemInfoList() As List(Of ProjectItemInfo)
		Dim result As New List(Of ProjectItemInfo)

		Return result
	End Function

	''' <summary>
	''' Collects a ProjectItemInfo for each item below folder and management nodes. Each folder
	''' level appends its node's ToString to currentFilePath. For example, ("root", folder A holding
	''' item Plan) adds ("Plan", "root\A\Plan").
	''' </summary>
	Private Function CreateProjectItemInfoList(ByVal currentFilePath As String, ByVal aNode As DevComponents.AdvTree.Node, ByVal aList As List(Of ProjectItemInfo)) As List(Of ProjectItemInfo)

		If TypeOf (aNode.Tag) Is ProjectTreeFolder Or TypeOf (aNode.Tag) Is ProjectTreeManagementItem Then
			For Each node As Node In aNode.Nodes
				Me.CreateProjectItemInfoList(currentFilePath.TrimEnd("\"c) & "\" & aNode.ToString, node, aList)
			Next
		ElseIf TypeOf (aNode.Tag) Is ProjectTreeNodeItem Then

			Dim NodeTag As ProjectTreeNodeItem = CType(aNode.Tag, ProjectTreeNodeItem)
			aList.Add(New ProjectItemInfo(aNode.ToString, currentFilePath.TrimEnd("\"c) & "\" & aNode.ToString))
		End If

		Return aList
	End Function

#End Region

#Region "Typo functions ... see later"
	''' <summary>
	''' The result of OpenExistingObject is added even when it is Nothing, so aList can hold Nothing
	''' entries for items that failed to open.
	''' </summary>
	Public Sub RecursiveOpenAll(ByVal nodeCol As NodeCollection, ByVal aList As ICollection(Of IProjectObject))
		For Each node As DevComponents.AdvTree.Node In nodeCol

			If TypeOf node.Tag Is ProjectTreeFolder Or
			  TypeOf node.Tag Is ProjectTreeTitleItem Then
				RecursiveOpenAll(node.Nodes, aList)
			ElseIf TypeOf node.Tag Is String Then
				If node.Tag = "NO_FOLDER" Then
					RecursiveOpenAll(node.Nodes, aList)
				End If
			ElseIf TypeOf node.Tag Is ProjectTreeNodeItem Then
				aList.Add(OpenExistingObject(node))
			End If
		Next
	End Sub

#End Region

#Region "Trees control functions"
	''' <summary>
	''' The new tree's nodes are replaced by a deep copy of the main tree's first root node only.
	''' The tree then gets edit, drag and expand/collapse handlers, and expand/collapse changes on
	''' it are copied to the other trees.
	''' </summary>
	Public Sub AddNewTree(ByVal aNewTree As AdvTree, aTreeTagContainer As TreeTagContainer)
		aNewTree.Nodes.Clear()

		If Me.myMainTree.Nodes.Count > 0 Then
			aNewTree.Nodes.Add(Me.myMainTree.Nodes(0).DeepCopy)
		End If

		aNewTree.Tag = aTreeTagContainer

		Me.myTrees.Add(aNewTree)

		AddHandler aNewTree.CellEditEnding, AddressOf HandleNodeEndEdit
		AddHandler aNewTree.NodeDragFeedback, AddressOf HandleNodeDragFeedback

		AddHandler aNewTree.BeforeNodeDrop, AddressOf HandleBeforeNodeDrop
		AddHandler aNewTree.AfterNodeDrop, AddressOf HandleAfterNodeDrop

		AddHandler aNewTree.AfterExpand, AddressOf HandleAfterNodeExpand
		AddHandler aNewTree.AfterCollapse, AddressOf HandleAfterNodeExpand
	End Sub
	''' <summary>
	''' The caller has to supply nodes that match the main tree's shape. No expand or collapse
	''' handlers are attached here, so expanding in this tree is not copied elsewhere.
	''' </summary>
	Public Sub AddNewTreeWithoutCopy(ByVal aNewTree As AdvTree, aTreeTagContainer As TreeTagContainer)
		aNewTree.Tag = aTreeTagContainer

		Me.myTrees.Add(aNewTree)

		AddHandler aNewTree.CellEditEnding, AddressOf HandleNodeEndEdit
		AddHandler aNewTree.NodeDragFeedback, AddressOf HandleNodeDragFeedback
		AddHandler aNewTree.BeforeNodeDrop, AddressOf HandleBeforeNodeDrop
		AddHandler aNewTree.AfterNodeDrop, AddressOf HandleAfterNodeDrop
	End Sub

	''' <summary>
	''' Only removes the tree from the list. Its handlers stay attached, so edits and drops in it
	''' still reach this class.
	''' </summary>
	Public Sub RemoveTree(ByVal aTree As AdvTree)
		Me.myTrees.Remove(aTree)
	End Sub

#End Region

#Region "Context Menu handling"

	''' <summary>
	''' The same menu instance is assigned to the addressed node in every tree.
	''' </summary>
	Public Sub AddContextMenuToItem(ByVal anIndexList As List(Of Integer), aContextMenu As ContextMenuStrip)
		Dim localIndexList = ProjectUtilities.GetNewIndexList(myMainTree, anIndexList)

		Dim node As DevComponents.AdvTree.Node = myMainTree.Nodes(localIndexList(0))

		For i As Integer = 1 To localIndexList.Count - 1
			node = node.Nodes(localIndexList(i))
		Next

		node.ContextMenu = aContextMenu

		For Each tree As AdvTree In Me.myTrees

			localIndexList = ProjectUtilities.GetNewIndexList(tree, anIndexList)
			node = tree.Nodes(localIndexList(0))

			For i As Integer = 1 To localIndexList.Count - 1
				node = node.Nodes(localIndexList(i))
			Next
			node.ContextMenu = aContextMenu
		Next

	End Sub

#End Region

#Region "Edit Node Handler functions"

	''' <summary>
	''' Handles a finished cell edit in any tree. The edited node is mapped by index path to the
	''' main tree, the folder or item is renamed there, and on success the text is copied to every
	''' mirror, the parent is re-sorted and a save is requested. A node that is neither a folder nor
	''' an item keeps errorString "" and goes straight to the success branch.
	''' </summary>
	Private Sub HandleNodeEndEdit(sender As Object, e As CellEditEventArgs)
		If e.Cell.Text <> e.NewText Then

			Dim myTree As AdvTree = CType(sender, AdvTree)
			Dim aNode As DevComponents.AdvTree.Node = e.Cell.Parent
			If Not aNode Is Nothing Then
				Dim aNodeLocalIndexList = ProjectUtilities.GenerateNodeIndexList(aNode)
				Dim LOC_aNode = ProjectUtilities.GetTreeNodeFromIndexList(myMainTree, aNodeLocalIndexList)
				If LOC_aNode Is Nothing Then
					e.Cancel = True
					Exit Sub
				Else
					Dim errorString As String = ""
					If TypeOf LOC_aNode.Tag Is ProjectTreeFolder Then

						errorString = RenameFolder(LOC_aNode, e)
					ElseIf TypeOf LOC_aNode.Tag Is ProjectTreeNodeItem Then

						errorString = RenameObject(LOC_aNode, e)
					End If

					' Both renamers may return Nothing on success. Nothing equals "" in this
					' comparison, so it counts as success.
					If errorString = "" Then

						For Each tree As AdvTree In Me.myTrees

							Dim node As DevComponents.AdvTree.Node = ProjectUtilities.GetTreeNodeFromIndexList(tree, aNodeLocalIndexList)
							If Not node Is Nothing Then
								node.Text = e.NewText
							End If

						Next
						' The sort uses the factory's sorter and runs in every tree through
						' SortNodes, so child order stays the same across trees.
						SortNodes(myFactory.GetProjectTreeSorter, aNode.Parent)
						RaiseEvent ProjectSaveRequired(True)

					Else
						MessageBox.Show(errorString)
						' Cancelling makes the edited cell keep its old text.
						e.Cancel = True

					End If
				End If

			End If

		End If
	End Sub

#End Region

#Region "Sort Node functions"

	''' <summary>
	''' aBaseNode may come from any tree. Its index path is used to find and sort the same node in
	''' the main tree and in each mirror, and the shared comparer keeps every tree's child order
	''' identical, which later index-path lookups rely on.
	''' </summary>
	Public Sub SortNodes(ByVal aComparer As IComparer, aBaseNode As DevComponents.AdvTree.Node)
		Dim localList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(aBaseNode)
		Dim mainNode = ProjectUtilities.GetTreeNodeFromIndexList(Me.MainTree, localList)
		If Not mainNode Is Nothing Then
			mainNode.Nodes.Sort(aComparer)
		End If
		For Each tree In myTrees
			Dim node = ProjectUtilities.GetTreeNodeFromIndexList(tree, localList)
			If Not node Is Nothing Then
				node.Nodes.Sort(aComparer)
			End If
		Next
	End Sub

#End Region

#Region "Add Title Item"

	''' <summary>
	''' Adds a bold, non-draggable title node under the node at anIndexList in every tree, unless a
	''' folder or title that GetFolderOrTitleNodeById can find already uses anId. Each tree gets its
	''' own ProjectTreeTitleItem instance, unlike items and folders, which share tags. anIndexList
	''' is used as given, without passing through GetNewIndexList.
	''' </summary>
	Public Sub AddEmptyNodeToTree(text As String, anIndexList As List(Of Integer), anImage As Image, anId As String)

		If Me.GetFolderOrTitleNodeById(anId) Is Nothing Then

			Dim aNewNode As Node
			Dim elementstyle1 As New ElementStyle()
			elementstyle1.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)
			Dim aNodeInTree As Node
			'Add the group title to the main tree
			aNodeInTree = ProjectUtilities.GetTreeNodeFromIndexList(myMainTree, anIndexList)
			If Not aNodeInTree Is Nothing Then
				aNewNode = New Node(text)
				aNewNode.Tag = New ProjectTreeTitleItem(text, anId)
				aNewNode.DataKey = GetType(ProjectTreeTitleItem)
				aNewNode.Style = elementstyle1
				aNewNode.Image = anImage
				aNewNode.DragDropEnabled = False
				aNodeInTree.Nodes.Add(aNewNode)

			End If

			'Add the group title to the other trees
			For Each atree In Me.myTrees
				aNodeInTree = ProjectUtilities.GetTreeNodeFromIndexList(atree, anIndexList)
				If Not aNodeInTree Is Nothing Then
					aNewNode = New Node(text)
					aNewNode.Tag = New ProjectTreeTitleItem(text, anId)
					aNewNode.DataKey = GetType(ProjectTreeTitleItem)
					aNewNode.Style = elementstyle1
					aNewNode.Image = anImage
					aNewNode.DragDropEnabled = False
					aNodeInTree.Nodes.Add(aNewNode)

				End If
			Next
		End If
	End Sub
#End Region

#Region "Make Pointer Project"

	Public Function GetItemProjectPath(ByVal itemPath As String, aNode As Node) As String
		'Get path to item in tree from the current node.

		If itemPath.Contains("\") Then
			'return path
			If TypeOf aNode.Tag Is ProjectTreeNodeItem Then
				' "*****" marks not found. Any result containing it counts as failure at every
				' level.
				Return "*****"
			ElseIf TypeOf aNode.Tag Is ProjectTreeFolder Then
				Dim nextName As String
				nextName = itemPath.Substring(0, itemPath.IndexOf("\"))
				If aNode.Text = nextName Then
					' The matched folder consumes one path segment, and its children are searched
					' with the rest. Title and other non-folder nodes pass the full path down
					' without consuming a segment.
					Dim remainingPath As String = itemPath.Substring(itemPath.IndexOf("\") + 1)
					For Each childNode As Node In aNode.Nodes
						Dim result As String = GetItemProjectPath(remainingPath, childNode)
						If Not result.Contains("*****") Then
							' Each level puts its own node text in front. For Title "T" > folder
							' "A" > item "Plan" with itemPath "A\Plan", the result is "T\A\Plan".
							Return aNode.Text.TrimEnd("\"c) & "\" & result
						End If
					Next
				End If
				Return "*****"
			Else
				For Each childNode As Node In aNode.Nodes
					Dim result As String = GetItemProjectPath(itemPath, childNode)
					If Not result.Contains("*****") Then
						Return aNode.Text.TrimEnd("\"c) & "\" & result
					End If
				Next
				Return "*****"
			End If
		ElseIf TypeOf aNode.Tag Is ProjectTreeNodeItem AndAlso aNode.Text = itemPath Then
			Return aNode.Text
		ElseIf TypeOf aNode.Tag Is String And CType(aNode.Tag, Object).ToString = "NO_FOLDER" Or TypeOf aNode.Tag Is ProjectTreeTitleItem Then
			For Each childNode As Node In aNode.Nodes
				Dim result As String = GetItemProjectPath(itemPath, childNode)
				If Not result.Contains("*****") Then
					Return aNode.Text.TrimEnd("\"c) & "\" & result
				End If
			Next
			Return "*****"
		Else
			Return "*****"
		End If

	End Function

	''' <summary>
	''' Returns the full path on disk of a folder or item, using folder node texts and the item
	''' tag's file name and extension. For base "C:\p" and Title &gt; A &gt; item "Plan" with
	''' extension ".xml" the result is "C:\p\A\Plan.xml". Tags of any other kind give "".
	''' </summary>
	Public Function GetNodeFilePath(ByVal aNode As Node) As String

		If TypeOf aNode.Tag Is ProjectTreeFolder Then
			' A folder with no parent returns only its own text, because the base path is added
			' only through a title or "NO_FOLDER" ancestor.
			If aNode.Parent Is Nothing Then
				Return aNode.Text
			Else
				Return Me.GetNodeFilePath(aNode.Parent).TrimEnd("\"c) & "\" & aNode.Text
			End If
		ElseIf TypeOf aNode.Tag Is String And CType(aNode.Tag, Object).ToString = "NO_FOLDER" Or TypeOf aNode.Tag Is ProjectTreeTitleItem Then
			If aNode.Parent Is Nothing Then
				Return Me.myBasefilepath
			Else
				Return Me.GetNodeFilePath(aNode.Parent)
			End If
		ElseIf TypeOf aNode.Tag Is ProjectTreeNodeItem Then
			If aNode.Parent Is Nothing Then
				Return CType(aNode.Tag, ProjectTreeNodeItem).ObjectFileName & "." & CType(aNode.Tag, ProjectTreeNodeItem).ObjectFileExtension
			Else
				' Dots are trimmed from the stored extension, so ".xml" and "xml" both give
				' "Plan.xml".
				Return Me.GetNodeFilePath(aNode.Parent).TrimEnd("\"c) & "\" & CType(aNode.Tag, ProjectTreeNodeItem).ObjectFileName & "." & CType(aNode.Tag, ProjectTreeNodeItem).ObjectFileExtension.Trim("."c)
			End If
		Else
			Return ""
		End If

	End Function

	''' <summary>
	''' Attached only to mirror trees. The sender's expansion state is copied to the matching main
	''' node and to every other mirror.
	''' </summary>
	Public Sub HandleAfterNodeExpand(sender As Object, e As AdvTreeNodeEventArgs)
		Dim aNodeLocalIndexList = ProjectUtilities.GenerateNodeIndexList(e.Node)
		If Not aNodeLocalIndexList Is Nothing Then
			Dim mainNode = ProjectUtilities.GetTreeNodeFromIndexList(Me.MainTree, aNodeLocalIndexList)
			If Not mainNode Is Nothing Then
				mainNode.Expanded = e.Node.Expanded
				For Each tree In Me.myTrees
					If Not tree Is sender Then
						Dim treeNode As Node = ProjectUtilities.GetTreeNodeFromIndexList(tree, aNodeLocalIndexList)
						If Not treeNode Is Nothing Then
							' The handlers are detached while Expanded is set. Otherwise the
							' target tree would raise the event again and bounce the change back
							' between trees.
							RemoveHandler tree.AfterExpand, AddressOf HandleAfterNodeExpand
							RemoveHandler tree.AfterCollapse, AddressOf HandleAfterNodeExpand
							treeNode.Expanded = e.Node.Expanded
							AddHandler tree.AfterExpand, AddressOf HandleAfterNodeExpand
							AddHandler tree.AfterCollapse, AddressOf HandleAfterNodeExpand
						End If
					End If
				Next
			End If
		End If
	End Sub

#End Region

#Region "Active Item Handling"

	''' <summary>
	''' Records the node as active for anActiveString in its tag and gives it a bold font in the
	''' main tree and every mirror. Other nodes active for the same string are left alone, so
	''' ClearActiveNode has to be called first to keep a single active node. Every mirror must
	''' contain the node, because the lookup result is used without a Nothing check.
	''' </summary>
	Public Sub SetNodeAsActive(ByVal aNode As Node, ByVal anActiveString As String)
		If Not aNode Is Nothing Then
			If Not aNode.Tag Is Nothing Then
				If TypeOf aNode.Tag Is ProjectTreeNodeItem Then
					SetValueInNodeActiveList(True, anActiveString, CType(aNode.Tag, ProjectTreeNodeItem))
					Dim newStyle As New ElementStyle
					newStyle.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)
					Dim masterNode = ProjectUtilities.GetMainTreeNodeFromOtherTreeNode(Me.myMainTree, aNode)
					masterNode.Style = newStyle
					Dim nodeLocalIndexList = ProjectUtilities.GenerateNodeIndexList(aNode)
					For Each tree In Me.myTrees
						Dim treeNode = ProjectUtilities.GetTreeNodeFromIndexList(tree, nodeLocalIndexList)
						treeNode.Style = newStyle
					Next
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Goes through every descendant whatever its tag. SetNodeToInactive changes only items that
	''' are active for anActiveString.
	''' </summary>
	Public Sub ClearActiveNode(ByVal aParentNode As Node, ByVal anActiveString As String)
		For Each node As Node In aParentNode.Nodes
			Me.SetNodeToInactive(node, anActiveString)
			Me.ClearActiveNode(node, anActiveString)
		Next
	End Sub


	''' <summary>
	''' Only items that ProjectUtilities reports as active for this string are changed. Their entry
	''' is switched off and their font goes back to regular in every tree.
	''' </summary>
	Public Sub SetNodeToInactive(ByVal aNode As Node, ByVal anActiveString As String)
		If Not aNode Is Nothing Then
			If Not aNode.Tag Is Nothing Then
				If TypeOf aNode.Tag Is ProjectTreeNodeItem AndAlso ProjectUtilities.IsNodeActive(aNode, anActiveString) Then
					SetValueInNodeActiveList(False, anActiveString, CType(aNode.Tag, ProjectTreeNodeItem))
					Dim newStyle As New ElementStyle
					newStyle.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Regular)
					Dim masterNode = ProjectUtilities.GetMainTreeNodeFromOtherTreeNode(Me.myMainTree, aNode)
					masterNode.Style = newStyle
					Dim nodeLocalIndexList = ProjectUtilities.GenerateNodeIndexList(aNode)
					For Each tree In Me.myTrees
						Dim treeNode = ProjectUtilities.GetTreeNodeFromIndexList(tree, nodeLocalIndexList)
						treeNode.Style = newStyle
					Next
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Updates the first entry with the same activity ID. A new entry is added only when
	''' activating, so deactivating an ID the tag never had adds nothing.
	''' </summary>
	Private Sub SetValueInNodeActiveList(ByVal aValue As Boolean, ByVal anActiveIDString As String, ByVal aTag As ProjectTreeNodeItem)
		For Each activeInfo As ActiveNodeInformation In aTag.ActiveNodeInformationList
			If activeInfo.ActivityID = anActiveIDString Then
				activeInfo.IsActive = aValue
				Exit Sub
			End If
		Next
		If aValue Then
			aTag.ActiveNodeInformationList.Add(New ActiveNodeInformation(aValue, anActiveIDString))
		End If
	End Sub

	''' <summary>
	''' Depth first, returns the first item whose list has an active entry for anActiveString. Every
	''' non-item node is searched.
	''' </summary>
	Public Function GetActiveNode(ByVal aParentNode As Node, ByVal anActiveString As String) As Node

		For Each node As Node In aParentNode.Nodes
			If TypeOf node.Tag Is ProjectTreeNodeItem Then
				Dim activeInfo As ProjectTreeNodeItem = CType(node.Tag, ProjectTreeNodeItem)
				For Each activeIDString As ActiveNodeInformation In activeInfo.ActiveNodeInformationList
					If activeIDString.ActivityID = anActiveString AndAlso activeIDString.IsActive Then
						Return node
					End If
				Next

			Else
				Dim activeNode = Me.GetActiveNode(node, anActiveString)
				If activeNode IsNot Nothing Then
					Return activeNode
				End If

			End If

		Next
		Return Nothing
	End Function
#End Region

#Region "Get Node From Tree"

	''' <summary>
	''' Looks only at folder IDs in the main tree. AddNewFolder uses it to refuse duplicate
	''' drag-drop block IDs.
	''' </summary>
	Public Function GetFolderNodeById(anId As String) As Node
		Return Me.GetFolderNodeWithId(anId, myMainTree.Nodes, False)
	End Function

	''' <summary>
	''' Same search, with title IDs also matched. AddEmptyNodeToTree uses it to refuse duplicate
	''' title IDs.
	''' </summary>
	Public Function GetFolderOrTitleNodeById(anId As String) As Node
		Return Me.GetFolderNodeWithId(anId, myMainTree.Nodes, True)
	End Function


	''' <summary>
	''' The search goes down only through nodes that fit neither matching branch. A folder's
	''' children are never searched, and a title's children are searched only when
	''' anIncludeTitleNodes is False. Because of this, nested folders below another folder are not
	''' found.
	''' </summary>
	Private Function GetFolderNodeWithId(anId As String, aNodeCollection As NodeCollection, anIncludeTitleNodes As Boolean) As Node
		For Each node As Node In aNodeCollection
			If TypeOf node.Tag Is ProjectTreeFolder Then
				Dim folderTag As ProjectTreeFolder = CType(node.Tag, ProjectTreeFolder)
				If folderTag.FolderID = anId Then
					Return node
				End If
			ElseIf anIncludeTitleNodes AndAlso TypeOf node.Tag Is ProjectTreeTitleItem Then
				Dim titleTag As ProjectTreeTitleItem = CType(node.Tag, ProjectTreeTitleItem)
				If titleTag.TitleItemId = anId Then
					Return node
				End If
			ElseIf node.Nodes.Count > 0 Then
				Dim result As Node = GetFolderNodeWithId(anId, node.Nodes, anIncludeTitleNodes)
				If result IsNot Nothing Then
					Return result
				End If
			End If
		Next
		Return Nothing
	End Function

#End Region


End Class
