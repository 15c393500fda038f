/*
 * Carries upload inputs: one document id defaulting to -1, a list of ids created empty by the
 * constructor, and script text.
 */
namespace DotNetNuke.Professional.DocumentLibrary
{
    using System.Collections;

    /// <summary>
    /// FileUploader input parameters
    /// </summary>
    public class FileUploaderParameters
    {
        public int DocumentId = -1;

        public ArrayList DocumentsIds;

        public string JavaScript = "";

        public FileUploaderParameters()
        {
            DocumentsIds = new ArrayList();
        }
    }
}
