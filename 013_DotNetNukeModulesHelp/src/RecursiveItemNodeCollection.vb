''' <summary>
''' Typed list of the child nodes of one tree node. OnInsert runs before every add or insert: it
''' rejects other types, sets each item's Parent to the owning node (when one was given) and sets
''' its Order to the insert index. Insert then renumbers every item, while Remove leaves the Order
''' of later items as it was. Count(True) and both FindChild overloads walk the whole subtree
''' depth-first through each child's ChildNodes.
''' </summary>
Public Class RecursiveItemNodeCollection
    Inherits CollectionBase

    Private m_myParent As RecursiveItemNode

    Public Sub New(ByVal parent As RecursiveItemNode)
        m_myParent = parent
    End Sub

    ''' <summary>
    ''' Default property. With recursive False it gives the number of direct children. With True
    ''' each child counts as one plus its own recursive count, so children A (with 3 descendants)
    ''' and B give 2 + 3 = 5.
    ''' </summary>
    Default Public ReadOnly Property Count(ByVal recursive As Boolean) As Integer
        Get
            If Not recursive Then
                Return List.Count
            End If

            Dim total As Integer = 0
            Dim theChild As RecursiveItemNode
            For Each theChild In List
                total = total + 1 + theChild.ChildNodes(True)
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' Pre-order search: a node is tested before its descendants and before later siblings, so the
    ''' first match wins; returns Nothing when no node has the id.
    ''' </summary>
    Public Function FindChild(ByVal id As Integer) As RecursiveItemNode
        For Each member As RecursiveItemNode In List
            If member.Id = id Then
                Return member
            End If
            Dim foundNode As RecursiveItemNode = member.ChildNodes.FindChild(id)
            If Not (foundNode Is Nothing) Then
                Return foundNode
            End If
        Next
        Return Nothing
    End Function

    Public Function FindChild(ByVal name As String) As RecursiveItemNode
        For Each member As RecursiveItemNode In List
            ' Names are matched without regard to case, by lowercasing both sides.
            If (member.Name.ToLower = name.ToLower) Then
                Return member
            End If
            Dim foundNode As RecursiveItemNode = member.ChildNodes.FindChild(name)
            If Not (foundNode Is Nothing) Then
                Return foundNode
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Searches direct children only; if several share the id, the last one is removed, and False
    ''' is returned when none matches.
    ''' </summary>
    Public Function Remove(ByVal id As Integer) As Boolean
        Dim results As Boolean
        Dim current As Integer = 0
        Dim index As Integer = -1
        For current = 0 To List.Count - 1
            Dim childNode As RecursiveItemNode = CType(List.Item(current), RecursiveItemNode)
            If childNode.Id = id Then
                index = current
            End If
        Next
        If index >= 0 Then
            List.RemoveAt(index)
            results = True
        End If
        Return results
    End Function

    Protected Overrides Sub OnInsert(ByVal Index As Integer, ByVal value As Object)
        If Not (TypeOf value Is RecursiveItemNode) Then
            Throw New System.ArgumentException("This collection can only store objects that inherit from - " & GetType(RecursiveItemNode).Name.ToString)
        End If
        If Not (m_myParent Is Nothing) Then
            DirectCast(value, RecursiveItemNode).Parent = m_myParent
        End If
        ' Index is the position being inserted at, so a plain Add sets Order to the count before
        ' the add, for example 0 for the first item.
        DirectCast(value, RecursiveItemNode).Order = Index
    End Sub

    Public Shadows Sub Add(ByVal item As RecursiveItemNode)
        Dim oldID As Integer = item.Order
        MyBase.List.Add(item)
        If item.Order = oldID Then
        End If
    End Sub

    Public Shadows Sub Insert(ByVal index As Integer, ByVal item As RecursiveItemNode)
        MyBase.List.Insert(index, item)
        ' Inserting shifts the later items, so every Order is rewritten to match its index.
        Me.ReIndex()
    End Sub

    Public Sub ReIndex()
        Dim x As Integer
        For x = 0 To List.Count - 1
            DirectCast(List(x), RecursiveItemNode).Order = x

        Next
    End Sub
End Class
