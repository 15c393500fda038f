Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Modules.Help
Imports Xunit

' The category tree that the edit page shows is built from the category list by RecursiveHelper.
Public Class RecursiveHelperTests

    ''' <summary>
    ''' Each row is {id, parent id}, and the name is "Category " followed by the id.
    ''' Null.NullInteger as the parent makes a top-level category.
    ''' </summary>
    Private Shared Function Categories(ParamArray rows()() As Integer) As CategoryInfoCollection
        Dim list As New CategoryInfoCollection()
        For Each row In rows
            list.Add(New CategoryInfo(row(0), "Category " & row(0), "", "", "", "", "", 1, 0, 0, row(1), True, False))
        Next
        Return list
    End Function

    <Fact>
    Public Sub ConvertListToRecursiveItem_NestsChildrenUnderTheirParents()
        ' Categories 1 and 4 are top level, 2 sits under 1, and 3 under 2. That gives two direct
        ' children and four nodes in all.
        Dim root = New RecursiveHelper().ConvertListToRecursiveItem(Categories({1, Null.NullInteger}, {2, 1}, {3, 2}, {4, Null.NullInteger}))

        Assert.Equal(2, root.ChildNodes(False))
        Assert.Equal(4, root.ChildNodes(True))
        Assert.Equal("Category 3", root.Find(3).Name)
        Assert.Same(root.Find(2), root.Find(3).Parent)
    End Sub

    <Fact>
    Public Sub ConvertListToRecursiveItem_RefusesAChildBeforeItsParent()
        ' Category 2 names parent 1 before category 1 is in the list, so the conversion throws.
        ' Parents have to come first.
        Dim ex = Assert.Throws(Of Exception)(Function() New RecursiveHelper().ConvertListToRecursiveItem(Categories({2, 1}, {1, Null.NullInteger})))

        Assert.Equal("Parent item not found", ex.Message)
    End Sub

End Class
