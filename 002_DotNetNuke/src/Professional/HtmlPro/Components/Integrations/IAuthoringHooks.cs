namespace DotNetNuke.Professional.HtmlPro.Components.Integrations
{
    /// <summary>
    /// Told when the HTML module's content is saved or rolled back; implementations are found in bin at run time.
    /// </summary>
    public interface IAuthoringHooks
    {
        void OnContentSaved(ContentDto content);

        void OnContentRollbacked(ContentDto content);
    }
}
