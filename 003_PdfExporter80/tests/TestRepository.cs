/*
 * Gives the tests a single way into repository T. Open points LFSO80_DATA at the TestData folder
 * beside the test binaries, then opens and connects to T on the local server. Document, Export,
 * Words and Image build on Open and on that folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using iTextSharp.text.pdf;
using LFSO80Lib;
using PdfExporter80;
using PdfExporter80.Importing;

// The tests share the process-wide LFSO80_DATA, the loaded repository and the certificate store.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace PdfExporter80.Tests
{
    /// <summary>
    /// The tests' own repository T (TestData/T.xml) for the stand-in of the repository server.
    /// </summary>
    static class TestRepository
    {
        public static readonly string Folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData");

        public static LFDatabase Open()
        {
            Environment.SetEnvironmentVariable("LFSO80_DATA", Folder);
            LFDatabase db = new LFApplicationClass().GetServerByName("localhost").GetDatabaseByName("T");
            new LFConnectionClass().Create(db);
            return db;
        }

        public static ILFDocument Document(string path = @"\Docs\Doc")
        {
            return (ILFDocument)Open().GetEntryByPath(path);
        }

        /// <summary>
        /// Exports the default document, \Docs\Doc, with the given options.
        /// </summary>
        public static byte[] Export(ExportOptions options)
        {
            return new PdfExporter(options).ExportPages(Document());
        }

        public static List<string> Words(PdfReader reader, int page)
        {
            // Gives the page's words as ContentParser finds them, without delimiters.
            return ContentParser.ExtractText(reader, reader.GetPageN(page)).Select(t => t.Text).ToList();
        }

        public static iTextSharp.text.Image Image(string name)
        {
            return iTextSharp.text.Image.GetInstance(File.ReadAllBytes(Path.Combine(Folder, name)));
        }
    }
}
