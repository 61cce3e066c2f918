// Stand-in for O2S.Components.PDFView4NET, the PDF viewer's document. A plain stand-in: it only keeps the file it names.
namespace O2S.Components.PDFView4NET
{
    public class PDFDocument
    {
        public string FilePath { get; set; }

        /// <summary>Kept as given; this stand-in has no licensed and unlicensed modes.</summary>
        public string SerialNumber { get; set; }
    }
}
