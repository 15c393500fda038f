Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Entities.Modules.Communications
Imports DotNetNuke.Modules.Help
Imports TestSupport
Imports Xunit

' The site tests and these share the Help tables: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Module communication from the platform's relay on: a category module on the page sends a category, and
' the Help module lists its tutorials.
Public Class HelpCommunicationTests
    Implements IDisposable

    ''' <summary>
    ''' Gives the inherited control fields real instances, because nothing builds them from page
    ''' markup here; the communication handler writes its heading and tutorial list into them.
    ''' </summary>
    Private Class HelpView
        Inherits Help
        Public Sub New()
            lstTutorials = New DataList()
            pnlList = New Panel()
            pnlDetail = New Panel()
            lblCategoryName = New Label()
            lblCategoryDescription = New Label()
            cmdRefresh = New ImageButton()
        End Sub
        Public ReadOnly Property Titles As String()
            Get
                ' The list is read back from lstTutorials.DataSource as an ArrayList of
                ' TutorialInfo, in the order it was bound, so the test can compare titles against
                ' view order.
                Return CType(lstTutorials.DataSource, ArrayList).Cast(Of TutorialInfo)().Select(Function(t) t.Title).ToArray()
            End Get
        End Property
        Public ReadOnly Property Heading As String
            Get
                Return lblCategoryName.Text
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A bare control that implements IModuleCommunicator so the relay can hook its event; Send
    ''' raises that event with the given sender name and value.
    ''' </summary>
    Private Class CategoryModule
        Inherits Control
        Implements IModuleCommunicator
        Public Event ModuleCommunication As ModuleCommunicationEventHandler Implements IModuleCommunicator.ModuleCommunication
        Public Sub Send(ByVal sender As String, ByVal value As Object)
            RaiseEvent ModuleCommunication(Me, New ModuleCommunicationEventArgs With {.Sender = sender, .Value = value})
        End Sub
    End Class

    ''' <summary>
    ''' "T" plus eight hex digits of a new GUID, such as "T1a2b3c4d". xUnit makes a new instance for
    ''' each test, so each test gets its own marker. It serves as the category name, the title
    ''' prefix and the keywords, which lets the rows of this instance be found and searched.
    ''' </summary>
    Private ReadOnly marker As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly categoryId As Integer
    Private ReadOnly tutorialIds As New List(Of Integer)

    Public Sub New()
        ' The test's configuration file plays the site's web.config for the platform's data provider.
        Dim config = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}, ConfigurationUserLevel.None)
        ' The entry is removed and added again, so that it ends up holding
        ' SiteDatabase.ConnectionString.
        config.ConnectionStrings.ConnectionStrings.Remove("SiteSqlServer")
        config.ConnectionStrings.ConnectionStrings.Add(New ConnectionStringSettings("SiteSqlServer", SiteDatabase.ConnectionString))
        config.Save()
        ' Without this refresh, ConfigurationManager would keep serving the section it has already
        ' cached instead of the file just saved.
        ConfigurationManager.RefreshSection("connectionStrings")

        ' The category's ModuleID is -1, and its id is read back by the unique marker name.
        SiteDatabase.Execute("INSERT INTO Help_Categories (CategoryGUID, ModuleID, Name, Description) VALUES (UUID(), -1, @p0, 'Scratch category')", marker)
        categoryId = CInt(SiteDatabase.Scalar("SELECT CategoryID FROM Help_Categories WHERE Name = @p0", marker))
        Dim controller As New HelpController()
        ' Tutorials are inserted as Second, First, Other, so insertion order differs from view
        ' order: First gets view order 1 and Second gets 2. Other joins no category but still
        ' carries the marker keyword.
        For Each title In {"Second", "First", "Other"}
            Dim id = controller.Add(New TutorialInfo With {.ModuleID = -1, .Title = marker & " " & title, .ShortDesc = "Short", .Description = "Long", .KeyWords = marker})
            tutorialIds.Add(id)
            If title <> "Other" Then controller.TutorialAddToCategory(id, categoryId, If(title = "First", 1, 2))
        Next
    End Sub

    ''' <summary>
    ''' Runs after each test. It deletes the three tutorials through the controller and then the
    ''' category by its id.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id In tutorialIds
            Call New HelpController().Delete(id)
        Next
        SiteDatabase.Execute("DELETE FROM Help_Categories WHERE CategoryID = @p0", categoryId)
    End Sub

    <Fact>
    Public Sub CategoryCommunication_ListsThatCategoryInViewOrder()
        Dim help As New HelpView()
        Dim categories As New CategoryModule()
        Dim relay As New ModuleCommunicate()
        relay.LoadCommunicator(categories)
        relay.LoadCommunicator(help)

        ' The value sent is the category id read in the constructor.
        categories.Send("DotNetNuke.Modules.Help", categoryId)

        Assert.Equal(marker, help.Heading)
        ' Other is absent because it was never put in the category. First comes before Second even
        ' though it was inserted later, so the list follows view order.
        Assert.Equal({marker & " First", marker & " Second"}, help.Titles)
    End Sub

    <Fact>
    Public Sub SearchTutorials_MatchesKeyWordsAcrossCategories()
        ' What the search branch of OnModuleCommunication lists; its heading comes from the site's resources.
        Dim controller As New HelpController()

        ' The count is 3, not 2, because Other matches on keywords although it is in no category.
        Assert.Equal(3, controller.SearchTutorials(marker).Count)
        Assert.Empty(controller.SearchTutorials(marker & "-none"))
    End Sub

End Class
