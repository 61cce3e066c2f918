/*
 * Merges PDF files into one: AddFile queues source paths, Execute copies every page of each queued
 * file, in queue order, into a newly created DestinationFile through iTextSharp's PdfCopy, and
 * DeleteTempFiles must only run after Execute, since it deletes the very files Execute reads.
 */
using System.Collections.Generic;
using System.IO;
using iTextSharp.text;
using iTextSharp.text.pdf;

namespace PDFCreation
{
    /// <summary>
    /// Concatenates PDF files, in the order they were added, into DestinationFile.
    /// </summary>
    public class MergeEx
    {
        private List<string> files = new List<string>();

        public string DestinationFile { get; set; }

        public void AddFile(string fileName)
        {
            files.Add(fileName);
        }

        public void Execute()
        {
            Document document = new Document();
            // FileMode.Create replaces any existing DestinationFile, and the finally block closes
            // this stream even when a source file fails to read.
            FileStream fs = new FileStream(DestinationFile, FileMode.Create);
            try
            {
                PdfCopy copy = new PdfCopy(document, fs);
                document.Open();
                foreach (string fileName in files)
                {
                    PdfReader reader = new PdfReader(fileName);
                    // PdfReader numbers pages from 1, so the loop runs up to NumberOfPages
                    // inclusive.
                    for (int page = 1; page <= reader.NumberOfPages; page++)
                    {
                        copy.AddPage(copy.GetImportedPage(reader, page));
                    }
                    copy.FreeReader(reader);
                    reader.Close();
                }
                document.Close();
            }
            finally
            {
                fs.Close();
            }
        }

        // Deletes the added files only; the merged DestinationFile stays for the caller.
        public void DeleteTempFiles()
        {
            foreach (string fileName in files)
            {
                File.Delete(fileName);
            }
        }
    }
}
