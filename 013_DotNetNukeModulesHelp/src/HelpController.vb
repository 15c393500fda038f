Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data

''' <summary>
''' Tutorials, their categories and their view order within each category.
''' </summary>
Public Class HelpController

    Public Function [Get](ByVal tutorialId As Integer) As TutorialInfo
        Return CType(CBO.FillObject(DataProvider.Instance().ExecuteReader("Help_GetTutorial", tutorialId), GetType(TutorialInfo)), TutorialInfo)
    End Function

    ''' <summary>
    ''' Returns the new tutorial's id.
    ''' </summary>
    Public Function Add(ByVal tutorial As TutorialInfo) As Integer
        Return CInt(DataProvider.Instance().ExecuteScalar("Help_AddTutorial", tutorial.ModuleID, tutorial.Title, tutorial.ProductImage, tutorial.Featured, tutorial.KeyWords, tutorial.DownloadName, tutorial.ShortDesc, tutorial.Archive, tutorial.Description))
    End Function

    Public Sub Update(ByVal tutorial As TutorialInfo)
        DataProvider.Instance().ExecuteNonQuery("Help_UpdateTutorial", tutorial.TutorialID, tutorial.ModuleID, tutorial.Title, tutorial.ProductImage, tutorial.Featured, tutorial.KeyWords, tutorial.DownloadName, tutorial.ShortDesc, tutorial.Archive, tutorial.Description)
    End Sub

    Public Sub Delete(ByVal tutorialId As Integer)
        DataProvider.Instance().ExecuteNonQuery("Help_DeleteTutorial", tutorialId)
    End Sub

    ''' <summary>
    ''' The tutorials of a category in view order; ViewOrder is the tutorial's order in that category.
    ''' </summary>
    Public Function List(ByVal categoryId As Integer) As ArrayList
        Return CBO.FillCollection(DataProvider.Instance().ExecuteReader("Help_ListTutorials", categoryId), GetType(TutorialInfo))
    End Function

    ''' <summary>
    ''' Tutorials whose title, descriptions or key words contain the text.
    ''' </summary>
    Public Function SearchTutorials(ByVal searchText As String) As ArrayList
        Return CBO.FillCollection(DataProvider.Instance().ExecuteReader("Help_SearchTutorials", searchText), GetType(TutorialInfo))
    End Function

    Public Function TutorialCategoryList(ByVal tutorialId As Integer) As Integer()
        Return CBO.FillCollection(Of Integer)(DataProvider.Instance().ExecuteReader("Help_GetTutorialCategories", tutorialId)).ToArray()
    End Function

    Public Sub TutorialAddToCategory(ByVal tutorialId As Integer, ByVal categoryId As Integer, ByVal viewOrder As Integer)
        DataProvider.Instance().ExecuteNonQuery("Help_AddTutorialToCategory", tutorialId, categoryId, viewOrder)
    End Sub

    Public Sub TutorialDeleteCategory(ByVal tutorialId As Integer, ByVal categoryId As Integer)
        DataProvider.Instance().ExecuteNonQuery("Help_DeleteTutorialCategory", tutorialId, categoryId)
    End Sub

    Public Sub UpdateViewOrder(ByVal tutorial As TutorialInfo, ByVal categoryId As Integer)
        DataProvider.Instance().ExecuteNonQuery("Help_UpdateTutorialViewOrder", tutorial.TutorialID, categoryId, tutorial.ViewOrder)
    End Sub

    ''' <summary>
    ''' The tutorial after tutorialId in the list, or Nothing at the end or when it is not listed.
    ''' </summary>
    Public Function NextTutorialID(ByVal tutorialId As Integer, ByVal list As ArrayList) As TutorialInfo
        Dim index As Integer = IndexOf(tutorialId, list)
        If index >= 0 AndAlso index < list.Count - 1 Then
            Return CType(list(index + 1), TutorialInfo)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The tutorial before tutorialId in the list, or Nothing at the start or when it is not listed.
    ''' </summary>
    Public Function PreviousTutorialID(ByVal tutorialId As Integer, ByVal list As ArrayList) As TutorialInfo
        Dim index As Integer = IndexOf(tutorialId, list)
        If index > 0 Then
            Return CType(list(index - 1), TutorialInfo)
        End If
        Return Nothing
    End Function

    Private Shared Function IndexOf(ByVal tutorialId As Integer, ByVal list As ArrayList) As Integer
        If list IsNot Nothing Then
            For i As Integer = 0 To list.Count - 1
                If CType(list(i), TutorialInfo).TutorialID = tutorialId Then
                    Return i
                End If
            Next
        End If
        Return -1
    End Function

End Class
