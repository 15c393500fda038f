Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Modules

''' <summary>
''' Tutorial categories, kept per category module.
''' </summary>
Public Class CategoryController

    ''' <summary>
    ''' The module's categories that are not deleted, parents before children; top-level ones have
    ''' Parent = Null.NullInteger.
    ''' </summary>
    Public Function CategoryListActive(ByVal moduleId As Integer) As CategoryInfoCollection
        Dim categories As New CategoryInfoCollection
        For Each category As CategoryInfo In CBO.FillCollection(DataProvider.Instance().ExecuteReader("Help_GetCategoriesActive", moduleId), GetType(CategoryInfo))
            categories.Add(category)
        Next
        Return categories
    End Function

    Public Function CategoryGet(ByVal categoryId As Integer) As CategoryInfo
        Return CType(CBO.FillObject(DataProvider.Instance().ExecuteReader("Help_GetCategory", categoryId), GetType(CategoryInfo)), CategoryInfo)
    End Function

    ''' <summary>
    ''' The modules on the page that can hold the categories (items with ModuleID and ModuleTitle).
    ''' </summary>
    Public Function GetCategoryModules(ByVal tabId As Integer) As ArrayList
        Return New ArrayList(New ModuleController().GetTabModules(tabId).Values)
    End Function

End Class
