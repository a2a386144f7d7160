// The caller's part of PdfExporter80: exports a repository document to PDF, or imports a PDF into a
// repository folder and prints what the repository then holds for the new document.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using LFSO80Lib;
using PdfExporter80;
using PdfExporter80.Importing;

static class Program
{
    /// <summary>
    /// Options go in any order after the first three arguments, each as a name and a value, except
    /// --certstore, which takes no value; --layers, --metadata and --permissions take comma-joined
    /// enum names.
    /// </summary>
    const string Usage =
        "export REPOSITORY DOCUMENT_PATH OUTPUT.pdf [--layers Text,Image,Annotations] [--pages 1,2]\n" +
        "       [--redaction Apply|Indicate|Omit] [--annotations PDFAnnotation|RenderAnnotation]\n" +
        "       [--metadata DublinCore,LfFieldData|None] [--watermark TEXT]\n" +
        "       [--user-password PW] [--owner-password PW] [--permissions AllowPrinting,AllowCopy,...]\n" +
        "       [--pkcs12 FILE.p12 --pkcs12-password PW | --certstore] [--reason TEXT] [--location TEXT]\n" +
        "import REPOSITORY FOLDER_PATH VOLUME FILE.pdf";

    /// <summary>
    /// Returns 2 when the arguments don't fit the usage and 0 after a finished export or import.
    /// </summary>
    static int Main(string[] args)
    {
        // An export needs at least the verb, the repository, the document path and the output
        // file; an import needs exactly those five arguments.
        if (args.Length < 4 || (args[0] != "export" && args[0] != "import") || (args[0] == "import" && args.Length != 5))
        {
            Console.Error.WriteLine(Usage);
            return 2;
        }
        // The repository is looked up by name on the local server, and a connection is made before
        // any entry, volume or search is used.
        LFDatabase db = new LFApplicationClass().GetServerByName("localhost").GetDatabaseByName(args[1]);
        new LFConnectionClass().Create(db);
        if (args[0] == "import")
            return Import(db, args[2], args[3], args[4]);

        // Each "--name value" pair is stored under the name without dashes, and a later pair with
        // the same name replaces an earlier one: "--pages 1,2 --certstore" gives pages = "1,2" and
        // certstore = "". Names that no option below reads are kept but have no effect.
        Dictionary<string, string> o = new Dictionary<string, string>();
        for (int i = 4; i < args.Length; i++)
            o[args[i].TrimStart('-')] = args[i] == "--certstore" ? "" : args[++i];
        ExportOptions options = new ExportOptions();
        if (o.ContainsKey("layers")) options.SetLayers(Parse<DocumentLayers>(o["layers"]));
        // "2,1,2" gives pages 2, 1 and 2 in that order; int.Parse throws on anything that is not a
        // number.
        if (o.ContainsKey("pages")) options.SetPagesToExport(o["pages"].Split(',').Select(int.Parse).ToArray());
        if (o.ContainsKey("redaction")) options.SetRedactionOption(Parse<RedactionOptions>(o["redaction"]));
        if (o.ContainsKey("annotations")) options.AnnotationOption = Parse<AnnotationOptions>(o["annotations"]);
        if (o.ContainsKey("metadata")) options.SetMetadataOptions(Parse<MetaDataOptions>(o["metadata"]));
        if (o.ContainsKey("watermark")) options.SetWatermarkText(o["watermark"]);
        // Encryption is set as soon as either password is given; without --permissions,
        // PdfPermissions.None is passed, and a missing password is passed as null.
        if (o.ContainsKey("user-password") || o.ContainsKey("owner-password"))
            options.SetEncryptionOptions(new EncryptionOptions(o.ContainsKey("permissions") ? Parse<PdfPermissions>(o["permissions"]) : PdfPermissions.None,
                Get(o, "user-password"), Get(o, "owner-password")));
        // --pkcs12 takes precedence over --certstore when both are given, and a missing
        // --pkcs12-password becomes an empty string.
        PdfSigner signer = o.ContainsKey("pkcs12") ? PdfSigner.GetPKCS12Signer(File.OpenRead(o["pkcs12"]), Get(o, "pkcs12-password") ?? "")
            : o.ContainsKey("certstore") ? PdfSigner.GetWinCertSigner() : null;
        if (signer != null)
        {
            signer.SignatureReason = Get(o, "reason");
            signer.SignatureLocation = Get(o, "location");
            options.SetSigner(signer);
        }
        // The path must name a document, since the entry is cast to ILFDocument.
        ILFDocument doc = (ILFDocument)db.GetEntryByPath(args[2]);
        // The whole PDF is built in memory and then written in one call, replacing any file
        // already at that path.
        File.WriteAllBytes(args[3], new PdfExporter(options).ExportPages(doc));
        Console.WriteLine("Exported " + args[2] + " to " + args[3]);
        return 0;
    }

    /// <summary>
    /// Imports the file into the folder on the named volume, then finds the new document with a
    /// search and prints its path, its fields, and each page's words and annotation counts.
    /// </summary>
    static int Import(LFDatabase db, string folderPath, string volume, string file)
    {
        using (Stream pdf = File.OpenRead(file))
            new PdfImporter((ILFFolder)db.GetEntryByPath(folderPath), db.GetVolumeByName(volume)).ImportToLf(pdf);

        // The new document is the folder's newest entry, the last hit in ID order.
        LFSearch search = (LFSearch)db.CreateSearch();
        search.Command = "{LF:Lookin=\"" + folderPath + "\", Subfolders=N}";
        search.BeginSearch(true);
        ILFCollection hits = search.GetSearchHits();
        // The collection is 1-based, so index Count is the last hit.
        ILFDocument doc = (ILFDocument)((ILFSearchHit)hits[hits.Count]).Entry;
        Console.WriteLine("Imported " + file + " as " + ((ILFEntry)doc).FullPath);
        ILFFieldData fields = (ILFFieldData)doc.FieldData;
        for (int i = 1; i <= fields.FieldCount; i++)
            Console.WriteLine("  field " + fields.get_FieldName(i) + " = " + fields.get_FieldByIndexAsString(i));
        ILFDocumentPages pages = (ILFDocumentPages)doc.Pages;
        for (int p = 1; p <= pages.Count; p++)
        {
            ILFPage page = (ILFPage)pages[p];
            // Words are joined with no separator, because each word's Text carries its own
            // delimiter, as in the tests, where a page reads back as "abc def ghijk ".
            Console.WriteLine("  page " + p + " words: " + string.Join("", Enumerable.Range(1, page.Text.WordCount).Select(w => ((ILFWord)page.Text.get_Word(w)).Text)));
            // Enum.GetValues lists a value once for each name it has, so Distinct keeps a type
            // that has two names from being printed twice.
            foreach (Annotation_Type type in Enum.GetValues(typeof(Annotation_Type)).Cast<Annotation_Type>().Distinct())
                if (page.get_AnnotationCount(type) > 0)
                    Console.WriteLine("  page " + p + " annotations: " + page.get_AnnotationCount(type) + " " + type);
        }
        return 0;
    }

    /// <summary>
    /// Matching ignores case, and a comma-joined list such as "Text,Image" gives the flags ORed
    /// together; an unknown name throws ArgumentException.
    /// </summary>
    static T Parse<T>(string value)
    {
        return (T)Enum.Parse(typeof(T), value, true);
    }

    /// <summary>
    /// A missing option gives null instead of throwing.
    /// </summary>
    static string Get(Dictionary<string, string> o, string key)
    {
        string value;
        return o.TryGetValue(key, out value) ? value : null;
    }
}
