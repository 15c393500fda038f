namespace DotNetNuke.Professional.HtmlPro.Components.Integrations
{
    /// <summary>
    /// The content handed to <see cref="IAuthoringHooks"/>.
    /// </summary>
    public class ContentDto
    {
        public string Content { get; set; }

        public int ModuleId { get; set; }

        public string Title { get; set; }

        public int PortalId { get; set; }

        public int AuthorUserId { get; set; }
    }
}
