using System;
using System.Xml;
using System.IO;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Settings XML is stored encrypted with a fixed key; a plain .xml file met on load is
    /// converted to .sxm and the plaintext copy is deleted.
    /// </summary>
    public class SecureXML
    {
        private const string _enc1 = "YOUR_ENCRYPTION_KEY";

        public SecureXML()
        {
        }

        public static XmlDocument Decrypt(string file)
        {
            XmlDocument xd = null;
            try
            {
                string decdata = "";
                // A path containing ".xml" after its first character is treated as plaintext: it
                // is loaded, rewritten encrypted beside it with the .sxm extension, then deleted.
                if (file.IndexOf(".xml") > 0)
                {
                    //data converted or created with garrelio currently so just convert it
                    //and delete the xml one.   DO not use wolfcore APIs in utilities!
                    xd = new XmlDocument();
                    xd.Load(file);
                    FileInfo fi = new FileInfo(file);
                    // The read-only flag is cleared first so that Delete does not fail on a
                    // read-only file.
                    if (Encrypt(DirectoryRelated.RemoveExt(file) + ".sxm", xd))//change extension
                    {
                        fi.Attributes = FileAttributes.Normal;//remove read only
                        fi.Delete();
                    }
                    return xd;
                }

                if (File.Exists(file))
                {
                    //newly encrypyed file already exists just decrypted and return the xml doc
                    decdata = SecureData.DecryptData(FileRelated.ReadTextFromFile(file), _enc1);
                }
                else
                {
                    // With no encrypted file present, a plaintext file of the same base name is
                    // migrated instead; if neither exists, null is returned.
                    string orig = DirectoryRelated.RemoveExt(file) + ".xml";
                    if (File.Exists(orig))
                    {
                        //does not exist but a plaintext one does, so process it and create one
                        xd = new XmlDocument();
                        xd.Load(orig);
                        FileInfo fi = new FileInfo(orig);
                        if (Encrypt(file, xd))//and re-encrypt one in new format
                        {
                            fi.Attributes = FileAttributes.Normal;//remove read only
                            fi.Delete();
                        }

                        return xd;
                    }
                    return null;
                }

                xd = new XmlDocument();
                xd.LoadXml(decdata);
                return xd;
            }
            catch (Exception )
            {
                // Any failure, including a corrupt file or a wrong key, gives null rather than an
                // exception, so callers must check for null.
                return null;//failure, file could not be read  (secure file or there yet)
            }
        }

        public static bool Encrypt(string file, XmlDocument doc)
        {
            try
            {
                // Encrypts the whole document text; a failure to encrypt or write returns false.
                string encdata = SecureData.EncryptData(doc.OuterXml, _enc1);
                return FileRelated.WriteTextFile(file, encdata, false);
            }
            catch
            {
                return false;
            }
        }

    }

}
