#Region " Namespaces "
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.UI.WebControls
#End Region
''' <summary>
''' Turns a flat category collection into a RecursiveCategoryItem tree, then copies that tree into
''' the nodes of a DorvatorTree control, leaving out hidden categories unless the viewer is an
''' admin.
''' </summary>
Public Class RecursiveHelper

    Function ConvertListToRecursiveItem(ByVal list As CategoryInfoCollection) As RecursiveCategoryItem
        ' The synthetic root uses Null.NullInteger as its id, so categories whose Parent is
        ' Null.NullInteger attach directly to it.
        Dim root As New RecursiveCategoryItem(Null.NullInteger, "root", "root", 0, False, Nothing)
        AddCategoryItemsToRecursiveItem(root, list)
        Return root
    End Function
    Private Sub AddCategoryItemsToRecursiveItem(ByRef root As RecursiveCategoryItem, ByVal items As CategoryInfoCollection)
        ' Built in a single pass in collection order, so the collection is expected to list each
        ' parent before its children. A Parent that cannot be found raises an exception.
        For Each itm As CategoryInfo In items
            Dim parent As RecursiveCategoryItem = CType(root.Find(itm.Parent), RecursiveCategoryItem)
            If IsNothing(parent) Then Throw New Exception("Parent item not found")

            Dim newItem As New RecursiveCategoryItem(itm.CategoryID, itm.Name, itm.Description, itm.Order, itm.Visible, itm)

            parent.ChildNodes.Add(newItem)
        Next
    End Sub

    Sub ConvertRecursiveItemToTreeNode(ByRef Tree As DotNetNuke.UI.WebControls.DorvatorTree, ByVal rootItem As RecursiveCategoryItem, ByVal IsAdmin As Boolean)

        ' Existing nodes are cleared first, so the tree always reflects only rootItem. A Nothing
        ' rootItem leaves the tree empty.
        Tree.TreeNodes.Clear()
        If Not IsNothing(rootItem) Then
            For Each itm As RecursiveCategoryItem In rootItem.ChildNodes
                Dim item As New TreeNode(itm.Name)
                item.Key = itm.Id.ToString
                item.ToolTip = itm.Description

                ' A hidden top-level node is not added, but AddNode still fills its children in
                ' beneath it. That whole branch therefore stays out of the tree.
                If itm.IsVisible Or IsAdmin Then Tree.TreeNodes.Add(item)

                AddNode(item, itm, IsAdmin)
            Next
        End If
    End Sub
    Private Sub AddNode(ByRef parentNode As TreeNode, ByVal item As RecursiveCategoryItem, ByVal IsAdmin As Boolean)

        If Not IsNothing(parentNode) AndAlso Not IsNothing(item) Then
            For Each itm As RecursiveCategoryItem In item.ChildNodes

                ' A hidden category and all its descendants are skipped unless IsAdmin is True.
                If itm.IsVisible Or IsAdmin Then
                    Dim node As New TreeNode(itm.Name)
                    node.Key = itm.Id.ToString
                    node.ToolTip = itm.Description
                    parentNode.TreeNodes.Add(node)
                    AddNode(node, itm, IsAdmin)
                End If

            Next
        End If

    End Sub

End Class
