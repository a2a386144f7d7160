/*
 * Holds the settings for a PDF export and for its encryption in public fields, exposed to COM with
 * fixed GUIDs and no class interface, so COM callers reach the classes only through IExportOptions
 * and IEncryptionOptions. ExportOptions gathers encryption, redaction, annotation, layer,
 * metadata, page selection, signer and watermark settings, and EncryptionOptions holds a
 * permission set with user and owner passwords. Each setter assigns its field, except the int[]
 * overload of SetPagesToExport, which rebuilds the page list.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace PdfExporter80
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("BBD6596C-DC1C-3677-BA39-D8D44E03D69C")]
    public class ExportOptions : IExportOptions
    {
        public IEncryptionOptions encOptions;
        public RedactionOptions RedactionOption;
        public AnnotationOptions AnnotationOption;
        /// <summary>
        /// Layers and metadata start as All, and no constructor changes them, so they stay All
        /// until a setter or a direct field write changes them.
        /// </summary>
        public DocumentLayers Layers = DocumentLayers.All;
        public MetaDataOptions MetadataOptions = MetaDataOptions.All;
        /// <summary>
        /// Null until a SetPagesToExport overload runs; the List overload stores the caller's own
        /// list, so later changes the caller makes to it show up here.
        /// </summary>
        public List<int> PagesToExport;
        public PdfSigner Signer;
        public string WatermarkText;

        /// <summary>
        /// Leaves AnnotationOption, PagesToExport, Signer and WatermarkText at their defaults; the
        /// three-argument overload sets AnnotationOption as well.
        /// </summary>
        public ExportOptions(EncryptionOptions enc, RedactionOptions redactionOption)
        {
            encOptions = enc;
            RedactionOption = redactionOption;
        }

        public ExportOptions(EncryptionOptions enc, RedactionOptions redactionOption, AnnotationOptions annOption)
        {
            encOptions = enc;
            RedactionOption = redactionOption;
            AnnotationOption = annOption;
        }

        public ExportOptions()
        {
        }

        public void SetEncryptionOptions(IEncryptionOptions encryptOptions)
        {
            encOptions = encryptOptions;
        }

        public void SetRedactionOption(RedactionOptions redactOptions)
        {
            RedactionOption = redactOptions;
        }

        public void SetLayers(DocumentLayers docLayers)
        {
            Layers = docLayers;
        }

        public void SetPagesToExport(List<int> Pages)
        {
            PagesToExport = Pages;
        }

        public void SetSigner(PdfSigner pdfSigner)
        {
            Signer = pdfSigner;
        }

        public void SetMetadataOptions(MetaDataOptions metaOptions)
        {
            MetadataOptions = metaOptions;
        }

        public void SetWatermarkText(string Text)
        {
            WatermarkText = Text;
        }

        /// <summary>
        /// An existing list is cleared and reused rather than replaced, so a list handed in earlier
        /// through the List overload is emptied and refilled as well.
        /// </summary>
        public void SetPagesToExport(int[] Pages)
        {
            if (PagesToExport == null)
                PagesToExport = new List<int>();
            else
                PagesToExport.Clear();
            // A C# int[] always has lower bound 0, so Insert at ii appends in order; for example
            // {3, 5} gives the list [3, 5]. A null array throws here, after the list has already
            // been cleared.
            for (int ii = Pages.GetLowerBound(0); ii <= Pages.GetUpperBound(0); ii++)
            {
                PagesToExport.Insert(ii, Pages[ii]);
            }
        } 
    }

    [ClassInterface(ClassInterfaceType.None)]
    [Guid("FE2D6C5E-8AF5-3DBD-B5F2-0FF978885C94")]
    public class EncryptionOptions : IEncryptionOptions
    {
        public PdfPermissions permissions;
        public string userPassword;
        public string ownerPassword;

        /// <summary>
        /// Grants every permission and leaves both passwords null.
        /// </summary>
        public EncryptionOptions()
        {
            permissions = PdfPermissions.All;
        }

        public EncryptionOptions(PdfPermissions perm, string userpw, string ownerpw)
        {
            permissions = perm;
            userPassword = userpw;
            ownerPassword = ownerpw;
        }       

        public PdfPermissions GetPermissions()
        {
            return permissions;
        }

        public void SetPermissions(PdfPermissions perm)
        {
            permissions = perm;
        }

        public String GetUserPassword()
        {
            return userPassword;
        }

        public void SetUserPassword(String userpw)
        {
            userPassword = userpw;
        }

        public String GetOwnerPassword()
        {
            return ownerPassword;
        }

        public void SetOwnerPassword(String ownerpw)
        {
            ownerPassword = ownerpw;
        }
    }
}
