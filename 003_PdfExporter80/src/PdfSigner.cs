using System;
using System.Linq;
using iTextSharp.text.pdf;
using System.IO;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;

namespace PdfExporter80
{
    /// <summary>
    /// Represents an object to perform PDF document signing
    /// </summary>
    public abstract class PdfSigner
    {
        /// <summary>
        /// The reason to be embedded in the signed document
        /// </summary>
        public string SignatureReason;
        /// <summary>
        /// The signature location to be embedded in the signed document
        /// </summary>
        public string SignatureLocation;

        /// <summary>
        /// Signs the provided PDF source document and places it in the destination stream
        /// </summary>
        /// <param name="sourceFile">PDF source document</param>
        /// <param name="destinationFile">PDF destination document</param>
        public abstract void Sign(Stream sourceFile, Stream destinationFile);
        
        /// <summary>
        /// Construct a signer that uses a PKCS12 key to sign a document. The key store should be provided.
        /// </summary>
        /// <param name="keystoreStream">The PKCS12 key store to use for signing</param>
        /// <param name="password">Key store password</param>
        /// <returns>The PKCS12 signer</returns>
        public static PdfSigner GetPKCS12Signer(Stream keystoreStream, string password)
        {
            return new PKCS12Signer(keystoreStream, password);
        }

        /// <summary>
        /// Construct a signer that uses a certificate registered with windows to sign a document.
        /// </summary>
        /// <returns>The Windows certificate signer</returns>
        public static PdfSigner GetWinCertSigner()
        {
            return new WindowsCertSigner();
        }
    }

    /// <summary>
    /// A class to use a key from a PKCS12 key store to sign the PDF document
    /// </summary>
    internal class PKCS12Signer : PdfSigner
    {
        private Pkcs12Store m_store;

        /// <summary>
        /// Constructs a Pkcs12 PDF signer using the provided key store and password
        /// </summary>
        /// <param name="keystoreStream">PKCS12 key store</param>
        /// <param name="password">Key store password</param>
        public PKCS12Signer(Stream keystoreStream, string password)
        {
            // The password cannot be null here, because ToCharArray is called on it.
            m_store = new Pkcs12StoreBuilder().Build();
            m_store.Load(keystoreStream, password.ToCharArray());
        }

        /// <summary>
        /// Signs the PDF source document using a key from the key store, and writes it out to the destination document
        /// </summary>
        public override void Sign(Stream sourceFile, Stream destinationFile)
        {
            PdfReader reader = new PdfReader(sourceFile);
            // '\0' keeps the PDF version of the source document.
            PdfStamper stamper = PdfStamper.CreateSignature(reader, destinationFile, '\0');

            PdfSignatureAppearance appearance = stamper.SignatureAppearance;

            // find the first key entry and use it
            string alias = null;
            // If no entry is a key entry, alias keeps the last alias seen and is not null, so the
            // check below only catches an empty store.
            foreach (string al in m_store.Aliases)
            {
                alias = al;
                if (m_store.IsKeyEntry(alias))
                    break;
            }

            if (alias == null)
                throw new Exception("Unable to find appropriate entry in key store");
                        
            var pk = m_store.GetKey(alias).Key;
            X509CertificateEntry[] ce = m_store.GetCertificateChain(alias);
            Org.BouncyCastle.X509.X509Certificate[] chain = new Org.BouncyCastle.X509.X509Certificate[ce.Length];
            for (int k = 0; k < ce.Length; ++k)
                chain[k] = ce[k].Certificate;

            // The key and the chain both come from the same alias.
            appearance.SetCrypto(pk, chain, null, PdfSignatureAppearance.SelfSigned);
            appearance.Reason = SignatureReason;
            appearance.Location = SignatureLocation;

            // Places a visible field named "sig" on page 1, at 10,10 to 250,150 in PDF points.
            appearance.SetVisibleSignature(
                new iTextSharp.text.Rectangle(10, 10, 250, 150), //positioning rect
                1, //page
                "sig"
                );

            stamper.Close();
        }
    }

    /// <summary>
    /// A class to use a key from a certificate registered with windows to sign a PDF document
    /// </summary>
    internal class WindowsCertSigner : PdfSigner
    {
        /// <summary>
        /// Signs the PDF source document using the first certificate in the store that can sign, and writes it out to the destination document
        /// </summary>
        public override void Sign(Stream sourceFile, Stream destinationFile)
        {
            // Uses the default store (the current user's My store) and takes the first
            // certificate with a private key whose key usage, if it has one, allows signing. A
            // store with no such certificate throws here.
            X509Store store = new X509Store();
            store.Open(OpenFlags.ReadOnly);
            X509Certificate2 cert = store.Certificates.Cast<X509Certificate2>().First(c => c.HasPrivateKey
                && c.Extensions.OfType<X509KeyUsageExtension>().All(u => (u.KeyUsages & (X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.NonRepudiation)) != 0));

            // Whichever provider holds the key, it is never passed on; SignMsg signs with the
            // certificate.
            RSA key = cert.GetRSAPrivateKey();

            X509CertificateParser parser = new X509CertificateParser();
            // Only the end certificate goes into the chain given to iTextSharp.
            Org.BouncyCastle.X509.X509Certificate[] chain = new Org.BouncyCastle.X509.X509Certificate[1] { parser.ReadCertificate(cert.RawData) };
                        
            PdfReader reader = new PdfReader(sourceFile);
            PdfStamper stamper = PdfStamper.CreateSignature(reader, destinationFile, '\0');
            PdfSignatureAppearance appearance = stamper.SignatureAppearance;

            // A null key with WINCER_SIGNED means the signature bytes are made outside iTextSharp
            // and handed to Close below.
            appearance.SetCrypto(null, chain, null, PdfSignatureAppearance.WincerSigned);
            appearance.Reason = SignatureReason;
            appearance.Location = SignatureLocation;

            appearance.SignDate = DateTime.Now;
            appearance.SetVisibleSignature(
                new iTextSharp.text.Rectangle(100, 100, 200, 200), //positioning rect
                1, //page
                null
                );
            
            appearance.Acro6Layers = true;  //need for auto sig validation for PDFTron and iTextSharp
            appearance.Render = PdfSignatureAppearance.SignatureRender.NameAndDescription; //need for auto sig validation for iTextSharp

            // extra code needed to display correct Name, Reason, and Location in Adobe
            PdfSignature dic = new PdfSignature(PdfName.AdobePpkms, PdfName.AdbePkcs7Detached);
            
            dic.Date = new PdfDate(appearance.SignDate);
            dic.Name = PdfPkcs7.GetSubjectFields(chain[0]).GetField("CN");
            if (appearance.Reason != null)
               dic.Reason = appearance.Reason;
            if (appearance.Location != null)
               dic.Location = appearance.Location;
             appearance.CryptoDictionary = dic;

            // calculate size of PdfPKCS7 object as 2 * Contents + 2
            int estimatedSize = 4000;
            var exclIntervals = new System.util.NullValueDictionary<PdfName, int>();
            exclIntervals[PdfName.Contents] = estimatedSize * 2 + 2;
            // After PreClose the byte ranges are fixed, and RangeStream gives every byte except
            // the reserved /Contents.
            appearance.PreClose(exclIntervals);

            // appearance.RangeStream contains the bytes that the signature covers

            // perform the signature: a detached CMS signature over appearance.RangeStream, digested with SHA-256
            var signedBytes = new MemoryStream();
            var stream = appearance.RangeStream;
            int storedBytes = 0;
            var bufferBytes = new byte[8192];

            while ((storedBytes = stream.Read(bufferBytes, 0, 8192)) > 0)
            {
                signedBytes.Write(bufferBytes, 0, storedBytes);
            }

            byte[] encodedSig = SignMsg(signedBytes.ToArray(), cert, true);

            // create padded signature block of size estimatedSize
            var padded = new byte[estimatedSize];

            // If the encoded signature is longer than estimatedSize, Array.Copy throws. Shorter
            // signatures are padded with trailing zeros.
            Array.Copy(encodedSig, 0, padded, 0, encodedSig.Length);

            var dic2 = new PdfDictionary();
            dic2.Put(PdfName.Contents, new PdfString(padded).SetHexWriting(true));

            appearance.Close(dic2);  //close the document

            return;
        }

        private static byte[] SignMsg(byte[] msg, X509Certificate2 signerCert, bool detached)
        {
            // The signed bytes are the content; a detached CMS message carries only their SHA-256
            // digest, not the bytes.
            ContentInfo contentInfo = new ContentInfo(msg);
            SignedCms signedCms = new SignedCms(contentInfo, detached);
            CmsSigner cmsSigner = new CmsSigner(signerCert);
            cmsSigner.DigestAlgorithm = new Oid("2.16.840.1.101.3.4.2.1");
            cmsSigner.IncludeOption = X509IncludeOption.EndCertOnly;
            // Sign the CMS/PKCS #7 message.
            signedCms.ComputeSignature(cmsSigner, true);
            return signedCms.Encode();
        }
    }
}
