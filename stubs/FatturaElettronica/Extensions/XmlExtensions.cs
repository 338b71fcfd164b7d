// Stands in for FatturaElettronica.Extensions of the FatturaElettronica library: ReadXml of a FatturaPA
// XML file and ReadXmlSigned of a CAdES-signed .p7m (DER, base64 or PEM), whose XML is the CMS content.
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography.Pkcs;
using System.Text;
using System.Xml.Linq;
using FatturaElettronica.Ordinaria;

namespace FatturaElettronica.Extensions
{
    public static class XmlExtensions
    {
        public static void ReadXml(this FatturaOrdinaria fattura, string fileName) =>
            fattura.Read(XDocument.Load(fileName));

        // validateSignature also checks the signer's signature (not the certificate chain).
        public static void ReadXmlSigned(this FatturaOrdinaria fattura, string fileName, bool validateSignature = true)
        {
            var bytes = File.ReadAllBytes(fileName);
            if (bytes.Length > 0 && bytes[0] != 0x30) // not a DER SEQUENCE: base64 text, PEM armour lines dropped
                bytes = Convert.FromBase64String(string.Concat(Encoding.ASCII.GetString(bytes).Split('\n')
                    .Where(l => !l.StartsWith("-----")).Select(l => l.Trim())));
            var cms = new SignedCms();
            cms.Decode(bytes);
            if (validateSignature) cms.CheckSignature(true);
            using (var ms = new MemoryStream(cms.ContentInfo.Content))
                fattura.Read(XDocument.Load(ms));
        }
    }
}
