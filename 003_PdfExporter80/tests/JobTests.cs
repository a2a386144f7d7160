/*
 * Runs the export and import jobs end to end on the test repository. Each test exports \Docs\Doc
 * with some ExportOptions and reads the bytes back with iTextSharp's PdfReader to check pages,
 * image, text, metadata, encryption or signature. The two signing tests share AssertSigned. The
 * store test first points XDG_CONFIG_HOME at a new temporary folder, so the certificates it adds
 * go to a store of its own. The import test feeds an export back through PdfImporter into \In and
 * checks the document that comes out.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using iTextSharp.text.pdf;
using LFSO80Lib;
using PdfExporter80.Importing;
using Xunit;
using static PdfExporter80.Tests.TestRepository;

namespace PdfExporter80.Tests
{
    /// <summary>
    /// The jobs, as a caller runs them.
    /// </summary>
    public class JobTests
    {
        [Fact]
        public void ExportWritesPagesImageTextAndMetadata()
        {
            ExportOptions options = new ExportOptions();
            // With Omit, the redacted words stay in the text layer, so all three words come back
            // below.
            options.SetRedactionOption(RedactionOptions.Omit);
            PdfReader reader = new PdfReader(Export(options));
            // Page sizes are in points at 72 per inch: 400 px at 100 dpi is 4 in, or 288 pt, 300
            // px is 216 pt and 200 px is 144 pt.
            Assert.Equal(2, reader.NumberOfPages);
            // 400 x 300 and 200 x 300 pixels at 100 dpi.
            Assert.Equal(new[] { 288f, 216f, 144f, 216f }, new[] { reader.GetPageSize(1).Width, reader.GetPageSize(1).Height, reader.GetPageSize(2).Width, reader.GetPageSize(2).Height });
            // The page image is one bitmap stream, not tiles or layers.
            Assert.Single(ContentParser.ExtractBitmapStreams(reader.GetPageN(1)));
            Assert.Equal(new[] { "abc", "def", "ghijk" }, Words(reader, 1));
            string title;
            // The title comes out through the out parameter, and the ampersand checks that a field
            // value survives XML escaping.
            var fields = PdfXmpReader.ReadLfXmp(reader, out title);
            Assert.Equal("Doc", title);
            Assert.Equal(new[] { "F1=one", "F2=two & more" }, fields.Select(f => f.FieldName + "=" + f.FieldValue));
        }

        [Fact]
        public void EncryptedExportOpensOnlyWithTheUserPassword()
        {
            ExportOptions options = new ExportOptions();
            options.SetEncryptionOptions(new EncryptionOptions(PdfPermissions.AllowPrinting, "user", "owner"));
            byte[] pdf = Export(options);
            // Because a user password is set, the file can't be opened without one.
            Assert.Throws<BadPasswordException>(() => new PdfReader(pdf));
            PdfReader reader = new PdfReader(pdf, Encoding.ASCII.GetBytes("user"));
            Assert.True(reader.IsEncrypted());
            // Masking with printing and copying checks that printing is allowed and copying is
            // not, whatever other permission bits the writer sets.
            Assert.Equal(PdfPermissions.AllowPrinting, (PdfPermissions)reader.Permissions & (PdfPermissions.AllowPrinting | PdfPermissions.AllowCopy));
        }

        [Fact]
        public void Pkcs12SignerSignsTheWholeFile()
        {
            // signer.p12 in TestData is opened with the password "secret".
            AssertSigned(PdfSigner.GetPKCS12Signer(File.OpenRead(Path.Combine(Folder, "signer.p12")), "secret"));
        }

        [Fact]
        public void CurrentUserCertificateSignerSignsTheWholeFile()
        {
            // Mono's current user store "MY", in a configuration folder of the test's own: certmgr
            // imports the certificate with its key into "My". Mono lists "MY" in the folder's order,
            // so a certificate without a key is given a file name that comes first; it is passed over.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()));
            // With XDG_CONFIG_HOME set, the application data folder, and so Mono's certificate
            // folder, lies inside the new temporary folder.
            string certs = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "certs");
            // certmgr adds the certificate and its key from signer.p12 to the store "My"; the test
            // waits for it to finish before copying its files.
            Process.Start(new ProcessStartInfo("certmgr", "-add -c -p secret My \"" + Path.Combine(Folder, "signer.p12") + "\"") { UseShellExecute = false, RedirectStandardOutput = true }).WaitForExit();
            Directory.CreateDirectory(Path.Combine(certs, "MY"));
            foreach (string cer in Directory.GetFiles(Path.Combine(certs, "My")))
                File.Copy(cer, Path.Combine(certs, "MY", Path.GetFileName(cer)));
            // The keyless certificate is placed as 0.cer, 1.cer and so on, deleting each earlier
            // try, until the store lists it first, so GetWinCertSigner has to skip it to find the
            // keyed one.
            string noKey = null;
            for (int i = 0; noKey == null || FirstCertificateHasKey(); i++)
            {
                if (noKey != null)
                    File.Delete(noKey);
                noKey = Path.Combine(certs, "MY", i + ".cer");
                File.Copy(Path.Combine(Folder, "nokey.cer"), noKey);
            }
            // The store signer is also expected to hash with SHA256.
            PdfPkcs7 pkcs7 = AssertSigned(PdfSigner.GetWinCertSigner());
            Assert.Equal("SHA256", pkcs7.GetHashAlgorithm());
        }

        /// <summary>
        /// The parameterless X509Store is the current user's "My" store, and the first certificate
        /// it lists decides whether the loop above keeps going.
        /// </summary>
        static bool FirstCertificateHasKey()
        {
            X509Store store = new X509Store();
            store.Open(OpenFlags.ReadOnly);
            return store.Certificates[0].HasPrivateKey;
        }

        /// <summary>
        /// Exports with the signer and checks that there is exactly one signature, that it covers
        /// the whole file and verifies, and that it names the test certificate and the reason; the
        /// PKCS#7 object is returned for further checks.
        /// </summary>
        static PdfPkcs7 AssertSigned(PdfSigner signer)
        {
            signer.SignatureReason = "Approved";
            ExportOptions options = new ExportOptions();
            options.SetSigner(signer);
            AcroFields fields = new PdfReader(Export(options)).AcroFields;
            string name = fields.GetSignatureNames().Single();
            PdfPkcs7 pkcs7 = fields.VerifySignature(name);
            Assert.True(fields.SignatureCoversWholeDocument(name));
            Assert.True(pkcs7.Verify());
            Assert.Equal("PdfExporter80 Test", PdfPkcs7.GetSubjectFields(pkcs7.SigningCertificate).GetField("CN"));
            Assert.Equal("Approved", pkcs7.Reason);
            return pkcs7;
        }

        [Fact]
        public void ImportOfAnExportMakesTheDocumentAgain()
        {
            // Redactions are indicated and annotations rendered, so both are written as PDF
            // annotations that the import can read again.
            byte[] pdf = Export(new ExportOptions(null, RedactionOptions.Indicate, AnnotationOptions.RenderAnnotation));
            // The stamp's 16 x 8 image, a quarter turned, fills an 8 x 16 appearance.
            PdfDictionary stampAnnot = new PdfReader(pdf).GetPageN(1).GetAsArray(PdfName.Annots).ArrayList.Select(a => (PdfDictionary)PdfReader.GetPdfObject(a)).Single(a => PdfName.Stamp.Equals(a.Get(PdfName.Subtype)));
            // N is the normal appearance stream of the stamp.
            PdfDictionary appearance = (PdfDictionary)PdfReader.GetPdfObject(((PdfDictionary)PdfReader.GetPdfObject(stampAnnot.Get(PdfName.Ap))).Get(PdfName.N));
            Assert.Equal(new[] { 0f, 0f, 8f, 16f }, appearance.GetAsArray(PdfName.Bbox).ArrayList.Select(n => ((PdfNumber)n).FloatValue));
            LFDatabase db = Open();
            // The importer names the document from the exported title, so it lands at \In\Doc.
            new PdfImporter((ILFFolder)db.GetEntryByPath(@"\In"), db.GetVolumeByName("V")).ImportToLf(new MemoryStream(pdf));
            ILFDocument doc = (ILFDocument)db.GetEntryByPath(@"\In\Doc");
            ILFFieldData fields = (ILFFieldData)doc.FieldData;
            Assert.Equal("two & more", fields.get_FieldByIndexAsString(2));
            ILFDocumentPages pages = (ILFDocumentPages)doc.Pages;
            Assert.Equal(2, pages.Count);
            ILFPage page = (ILFPage)pages[1];
            // The import rebuilds the text layer, with each word keeping its trailing delimiter.
            Assert.Equal("abc def ghijk ", string.Concat(Enumerable.Range(1, page.Text.WordCount).Select(i => ((ILFWord)page.Text.get_Word(i)).Text)));
            // The two indicated redactions come back as burst markers.
            foreach (var expected in new[] { (Annotation_Type.Lf_Burst_Marker, 2), (Annotation_Type.Lf_Rectangle, 1), (Annotation_Type.Lf_Line, 1),
                (Annotation_Type.Lf_Sticky_Note, 1), (Annotation_Type.Lf_Vector, 1), (Annotation_Type.Lf_Attachment, 1),
                (Annotation_Type.Lf_StrikeThrough, 1), (Annotation_Type.Lf_Underline, 1), (Annotation_Type.Lf_Stamp, 1),
                (Annotation_Type.Lf_Textbox, 1), (Annotation_Type.Lf_Callout, 1) })
                Assert.Equal(expected.Item2, page.get_AnnotationCount(expected.Item1));
            LFRectangleAnnotation rect = (LFRectangleAnnotation)page.get_Annotation(Annotation_Type.Lf_Rectangle, 1);
            // The rectangle's position comes back in the stored image's coordinates, with its
            // style and thickness of 8 kept.
            Assert.Equal(new object[] { Line_Style.Line_Style_Dot, (short)8, 10, 160 }, new object[] { rect.LineStyle, rect.Thickness, rect.Rectangle.Left, rect.Rectangle.Bottom });
            LFLineAnnotation line = (LFLineAnnotation)page.get_Annotation(Annotation_Type.Lf_Line, 1);
            Assert.Equal(new object[] { Line_Ending.Line_Ending_Diamond, Line_Ending.Line_Ending_Arro_Open, 300, 250 }, new object[] { line.BeginStyle, line.EndStyle, line.EndPosition.x, line.EndPosition.y });
            Assert.Equal("note", ((LFStickyNote)page.get_Annotation(Annotation_Type.Lf_Sticky_Note, 1)).Text);
            Assert.Equal("look", ((LFCalloutAnnotation)page.get_Annotation(Annotation_Type.Lf_Callout, 1)).Text);
            Assert.Equal("a.png", ((ILFAttachmentAnnotation)page.get_Annotation(Annotation_Type.Lf_Attachment, 1)).Filename);
            // Masking keeps the low three bytes of the color, leaving out the top byte.
            Assert.Equal(255u, ((LFStampAnnotation)page.get_Annotation(Annotation_Type.Lf_Stamp, 1)).Color & 0xFFFFFF);
        }

        [Fact]
        public void LineStyleComesFromTheBorderStyle()
        {
            PdfDictionary bs = new PdfDictionary();
            bs.Put(PdfName.S, PdfName.S);
            Assert.Equal(Line_Style.Lf_Solid, Pdf.GetLineStyle(bs));
            bs.Put(PdfName.S, PdfName.D);
            bs.Put(PdfName.D, new PdfArray(new float[] { 3, 3 }));
            Assert.Equal(Line_Style.Lf_Solid_3, Pdf.GetLineStyle(bs));
            PdfDictionary be = new PdfDictionary();
            be.Put(PdfName.S, PdfName.C);
            bs.Put(new PdfName("BE"), be);
            bs.Put(PdfName.D, new PdfArray(new float[] { 2 }));
            Assert.Equal(Line_Style.Lf_Cloudy_2, Pdf.GetLineStyle(bs));
            // Pdf.ToString writes a name with its slash and gives null for null.
            Assert.Equal("/D", Pdf.ToString(bs.Get(PdfName.S)));
            Assert.Null(Pdf.ToString(null));
        }
    }
}
