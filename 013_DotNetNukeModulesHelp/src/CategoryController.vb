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
        categories.AddRange(CBO.FillCollection(Of CategoryInfo)(DataProvider.Instance().ExecuteReader("Help_GetCategoriesActive", moduleId)))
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
