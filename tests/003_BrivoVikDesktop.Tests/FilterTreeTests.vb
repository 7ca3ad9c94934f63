Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls.Filtering
Imports DevComponents.AdvTree
Imports Xunit

''' <summary>
''' A display's filter bar: the tree of classes, cars and class leaders that FilterTree builds from
''' the session's categories and checks as the filter selects.
''' </summary>
Public Class FilterTreeTests

    ''' <summary>
    ''' A session with GT3 (cars 7 and 12) and LMP2 (car 22); the filter has seen both classes.
    ''' </summary>
    Private Shared Function NewFilter() As FilterObject
        ' No class and no car is selected yet; each test adds to ListOfCategories and ListOfCars
        ' what it needs.
        Dim aFilter As New FilterObject()
        Dim aGT3 As New FilterObjectCategory("GT3")
        aGT3.Cars.Add(New FilterObjectCar("7"))
        aGT3.Cars.Add(New FilterObjectCar("12"))
        Dim aLMP2 As New FilterObjectCategory("LMP2")
        aLMP2.Cars.Add(New FilterObjectCar("22"))
        aFilter.CurrentSessionCategories.Add(aGT3)
        aFilter.CurrentSessionCategories.Add(aLMP2)
        aFilter.ListOfKnownCategories.Add("GT3")
        aFilter.ListOfKnownCategories.Add("LMP2")
        Return aFilter
    End Function

    Private Shared Function CarNode(aTree As FilterTree, aCategory As String, aCar As String) As Node
        ' Finds the class node by its text among the top nodes, then the car node by its text
        ' beneath it; Single throws if either is missing or shown twice.
        Return aTree.Nodes.Cast(Of Node).Single(Function(n) n.Text = aCategory).Nodes.Cast(Of Node).Single(Function(n) n.Text = aCar)
    End Function

    <Fact>
    Public Sub TheTreeShowsClassesCarsAndLeadersCheckedAsTheFilterSelects()
        Dim aFilter As FilterObject = NewFilter()
        aFilter.ListOfCategories.Add("LMP2")
        aFilter.ListOfCars.Add("7")

        Dim aTree As New FilterTree(aFilter)

        Dim aTopNodes As List(Of Node) = aTree.Nodes.Cast(Of Node).ToList()
        ' The session's classes come first, in the order they were added, then a Class Leaders
        ' node with one "<class>-Leader" child per class.
        Assert.Equal({"GT3", "LMP2", "Class Leaders"}, aTopNodes.Select(Function(n) n.Text).ToArray())
        Assert.Equal({"GT3-Leader", "LMP2-Leader"}, aTopNodes(2).Nodes.Cast(Of Node).Select(Function(n) n.Text).ToArray())
        ' Only car 7 of GT3 is selected, so the GT3 node and car 12 stay unchecked, while
        ' selecting LMP2 as a class checks both it and its car 22.
        Assert.False(aTopNodes(0).Checked)
        Assert.True(CarNode(aTree, "GT3", "7").Checked)
        Assert.False(CarNode(aTree, "GT3", "12").Checked)
        Assert.True(aTopNodes(1).Checked)
        Assert.True(CarNode(aTree, "LMP2", "22").Checked)
    End Sub

    <Fact>
    Public Sub AClassTheFilterHasNotSeenIsAddedSelectedAndFullyChecked()
        Dim aFilter As FilterObject = NewFilter()
        Dim aLMP3 As New FilterObjectCategory("LMP3")
        aLMP3.Cars.Add(New FilterObjectCar("31"))
        aFilter.CurrentSessionCategories.Add(aLMP3)

        Dim aTree As New FilterTree(aFilter)

        ' LMP3 was missing from ListOfKnownCategories, so building the tree adds it there and to
        ' the selected classes.
        Assert.Contains("LMP3", aFilter.ListOfKnownCategories)
        Assert.Contains("LMP3", aFilter.ListOfCategories)
        Assert.True(aTree.Nodes.Cast(Of Node).Single(Function(n) n.Text = "LMP3").Checked)
        Assert.True(CarNode(aTree, "LMP3", "31").Checked)
        ' GT3's car 7 stays unchecked because ListOfCars is empty here.
        Assert.False(CarNode(aTree, "GT3", "7").Checked)
    End Sub

    <Fact>
    Public Sub CheckingACarPutsItInTheFilterAndClassLeadersIsNoClass()
        Dim aFilter As FilterObject = NewFilter()
        Dim aTree As New FilterTree(aFilter)

        CarNode(aTree, "GT3", "12").Checked = True

        ' Checking the node writes only that car to ListOfCars; Class Leaders and its "-Leader"
        ' children never end up in the filter's lists.
        Assert.Equal({"12"}, aFilter.ListOfCars.ToArray())
        Assert.DoesNotContain("Class Leaders", aFilter.ListOfCategories)
        Assert.DoesNotContain(aFilter.ListOfCars, Function(c) c.EndsWith("-Leader"))
    End Sub

End Class
