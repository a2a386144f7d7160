namespace PdfExporter80
{
    /// <summary>
	/// Set of bitmask values representing the various layers of information on a form to apply when exporting a form.
	/// </summary>
    /// <remarks>To combine values, use the bitwise OR operator "|".</remarks>
    [System.Flags]
    public enum DocumentLayers
    {
        /// <summary>
        /// No document data is to be exported.
        /// </summary>
        None        = 0x0000,
        /// <summary>
        /// The document text is to be included.
        /// </summary>
        Text        = 0x0001,
        /// <summary>
        /// The document images is to be included.
        /// </summary>
        Image       = 0x0002,
        /// <summary>
        /// The document annotations is to be included.
        /// </summary>
        Annotations = 0x0004,
        /// <summary>
        /// The entire document source is to be included.
        /// </summary>
        All         = ~0x00
    }
    /// <summary>
    /// Set of bitmask values representing the permissions to be applied to the encrypted document when exporting.
    /// </summary>
    /// <remarks>To combine values, use the bitwise OR operator "|".</remarks>
    [System.Flags]
    public enum PdfPermissions
    {
        /// <summary>
        /// Users are only allowed to view the document with no other permissions.
        /// </summary>
        None                      = 0x0000,
        /// <summary>
        /// Users are allowed to assemble the document.
        /// </summary>
        AllowAssembly             = 0x0400,
        /// <summary>
        /// Users are allowed to copy and extract text and graphics from the document.
        /// </summary>
        AllowCopy                 = 0x0010,
        /// <summary>
        /// Users are allowed to print the document in a degraded mode.
        /// </summary>
        AllowDegradedPrinting     = 0x0004,
        /// <summary>
        /// Users are allowed to fill in the forms on this document.
        /// </summary>
        AllowFillIn               = 0x0100,
        /// <summary>
        /// Users are allowed to modify the annotations of the documents.
        /// </summary>
        AllowModifyAnnotations    = 0x0020,
        /// <summary>
        /// Users are allowed to modify the contents of the document.
        /// </summary>
        AllowModifyContents       = 0x0008,
        /// <summary>
        /// Users are allowed to print the document.
        /// </summary>
        AllowPrinting             = 0x0804,
        /// <summary>
        /// Users are allowed to extract text and graphics ("read" the document) for use in accessibility tools.
        /// </summary>
        AllowScreenReaders        = 0x0200,
        /// <summary>
        /// Users are allowed to do all above defined operations.
        /// </summary>
        All                       = ~0x03
    }

    /// <summary>
    /// An enum representing the available modes to export annotations on forms.
    /// </summary>
    public enum AnnotationOptions
    {
        /// <summary>
        /// Export annotations as PDF annotations.
        /// </summary>
        PDFAnnotation,
        /// <summary>
        /// Export annotations as rendered text.
        /// </summary>
        RenderAnnotation
    }

    /// <summary>
    /// Sets how redacted regions are handled when exporting.
    /// </summary>
    public enum RedactionOptions
    {
        Apply,
        Indicate,
        Omit
    }

    /// <summary>
    /// Set of bitmask values representing the meta data to include when exporting a form.
    /// </summary>
    /// <remarks>To combine values, use the bitwise OR operator "|".</remarks>
    [System.Flags]
    public enum MetaDataOptions
    {
        /// <summary>
        /// No meta data is to be exported.
        /// </summary>
        None		= 0x000,
        /// <summary>
        /// A DublinCore XMP meta data stream is appended to the Exported PDF.
        /// </summary>
        DublinCore  = 0x001,
        /// <summary>
        /// The form data fields are exported as an XMP meta data stream in the Exported PDF.
        /// </summary>
        LfFieldData = 0x002,
        /// <summary>
        /// All meta data is to be exported.
        /// </summary>
        All = ~0x00
    }
}
