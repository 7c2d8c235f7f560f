// Stands in for the viewer engine: the manager of the document it has loaded.
namespace Obretec.PageManager
{
    public class DocControlManager
    {
        public Document Document { get; private set; }

        public bool IsDocumentLoaded => Document != null;

        /// <summary>
        /// Hands the manager a document that has been loaded.
        /// </summary>
        public void Load(Document document)
        {
            Document = document;
        }
    }

    public class Document
    {
        /// <summary>
        /// The extension of the document's file, with its dot, such as ".pdf".
        /// </summary>
        public string FileExtension { get; set; }

        /// <summary>
        /// What the engine read of the document; a PDFDocInfo for a PDF.
        /// </summary>
        public object DocInfo { get; set; }
    }

    public class ViewerPage
    {
    }
}
