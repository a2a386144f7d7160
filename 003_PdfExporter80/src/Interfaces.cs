using LFSO80Lib;

namespace PdfExporter80
{
    /// <summary>
    /// Defines the PdfExporter interface.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("87B90DDA-0198-3636-8E23-299C64975383")]
    public interface IPdfExporter
    {
       /// <summary>
        /// Creates a PDF file of the given document.
        /// </summary>
        /// <param name="doc">The LFDocumentObject object to create a document from.</param>
        /// <returns>Returns the pdf as a byte array.</returns>
        byte[] ExportPages(ILFDocument doc);
        /// <summary>
        /// Sets the list of options to use when exporting.
        /// </summary>
        /// <param name="options">The instance of the IExportOptions interface containing the user selected options.</param>
        void SetOptions(IExportOptions options);
    }

    /// <summary>
    /// Contains all the options for PDF exporting.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("22E38756-42B9-3B87-9B78-86DA9DA45EB6")]
    public interface IExportOptions
    {
        /// <summary>
        /// Sets options related to encryption.
        /// </summary>
        /// <param name="encryptOptions">Options related to encryption.</param>
        void SetEncryptionOptions(IEncryptionOptions encryptOptions);

        /// <summary>
        /// Sets how redactions are handled in the exported PDF.
        /// </summary>
        void SetRedactionOption(RedactionOptions redactOptions);

        /// <summary>
        /// Sets the Document layers to be exported.
        /// </summary>
        /// <param name="Layers"> The Document layers to be exported.</param>
        void SetLayers(DocumentLayers Layers);

        /// <summary>
        /// Sets the pages of the form to be exported.
        /// </summary>
        /// <param name="Pages"> An array of pages to export.</param>
        void SetPagesToExport(int[] Pages);

        /// <summary>
        /// Sets the signer to use when exporting a form.
        /// </summary>
        /// <param name="Signer">The Signer to use when exporting a form.</param>
        void SetSigner(PdfSigner Signer);

        /// <summary>
        /// Sets which metadata streams are added; values may be combined.
        /// </summary>
        void SetMetadataOptions(MetaDataOptions metaOptions);

        /// <summary>
        /// Sets the watermark text placed on the exported pages.
        /// </summary>
        void SetWatermarkText(string Text);
    }

    /// <summary>
    /// Contains all the options for PDF encryption.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("63148AFE-660C-341A-BD77-3C36D8054C3F")]
    public interface IEncryptionOptions
    {
        /// <summary>
	    /// Returns a bit mask of the permissions of the Pdf.
	    /// </summary>
        PdfPermissions GetPermissions();
        /// <summary>
        /// Sets the permissions of the Pdf
        /// </summary>
        /// <param name="perm">The permissions of the Pdf as a bitmask.</param>
        void SetPermissions(PdfPermissions perm);

        /// <summary>
        /// Retrieves the user password used when exporting the PDF.
        /// </summary>
        string GetUserPassword();
        /// <summary>
        /// Sets the user password used when exporting the PDF.
        /// </summary>
        /// <param name="userpw">The user password for the pdf.</param>
        void SetUserPassword(string userpw);

        /// <summary>
        /// Gets the owner password used when exporting a PDF.
        /// </summary>
        string GetOwnerPassword();
        /// <summary>
        /// Sets the Owner password used when exporting a PDF.
        /// </summary>
        /// <param name="ownerpw">The owner password of the pdf.</param>
        void SetOwnerPassword(string ownerpw);
    }
}
