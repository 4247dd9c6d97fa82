/*
 * Unpacks a single packed file into a folder. UnZip reads the whole file and XORs it with a
 * repeating key. separateFiles then splits the bytes into records laid out as header marker, name
 * bytes, separator marker, content bytes, separator marker, checksum bytes and footer marker.
 * writeFile saves each record whose checksum matches. UnZip must run before writeFile, because
 * writeFile builds every output path from the _destinationPath that UnZip sets.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace FileUnzipApplication
{
    /// <summary>
    /// One parsed record. Each field holds the raw bytes found between two markers; validateFile
    /// reads Name as ASCII and reads the first four checksum bytes as a little-endian number.
    /// </summary>
    class fileData
    {
        public byte[] Name;
        public byte[] buffer;
        public byte[] checksum;
    }
    class FileUnzip
    {
        const string OUTPUT_FILE_HEADER = "$#$#";
        const string OUTPUT_FILE_FOOTER = "$@$@";
        const string OUTPUT_FILE_FIELD_SEPARATOR = "*#*#";
        /// <summary>
        /// decrypt applies the characters of this string in a cycle, one per input byte.
        /// </summary>
        string secretKey = "YOUR_FILE_KEY_HERE";
        /// <summary>
        /// Set by each UnZip call and always ends with a backslash, so writeFile can append a
        /// record name directly.
        /// </summary>
        string _destinationPath = "";
        /// <summary>
        /// Returns how many records were parsed, which can be more than were written, since
        /// writeFile skips some records. On any exception it shows a message box and returns -1.
        /// </summary>
        public int UnZip(string fileName, string temppath)
        {
            try
            {
                _destinationPath = temppath;
                if (false == _destinationPath.EndsWith(@"\"))
                   _destinationPath += @"\";

                // Read the file and convert it to Byte Array
                var originalFileBytes = File.ReadAllBytes(fileName);
                // now decrypt the bytes
                var originalBytes = decrypt(originalFileBytes);

                List<fileData> files;
                // separate the files from the decrypted data, or from the raw data if that fails
                try
                { 
                    // If parsing the decrypted bytes throws, the file's bytes are parsed again
                    // undecrypted. An exception from that second attempt goes to the outer catch.
                    files = separateFiles(originalBytes);
                }
                catch
                {
                    files = separateFiles(originalFileBytes);
                }
                foreach (var file in files)
                {
                    writeFile(file);
                }

                return files.Count();
            }
            catch (Exception e)
            {
                MessageBox.Show("Unable to open the file: " + e.Message);
            }

            return -1;
        }
 
        /// <summary>
        /// Skips a record without any notice if its checksum fails or its name resolves outside the
        /// destination folder.
        /// </summary>
        private void writeFile(fileData fdata)
        {
            string fileName;
            string path = _destinationPath;

            if (validateFile(fdata) == true)   // only write the file if successfully validated
            {
                fileName = Encoding.ASCII.GetString(fdata.Name, 0, fdata.Name.Length);

                fileName = path + fileName;
                if (!isInsideFolder(fileName, path))
                    return;
                if (!(Directory.Exists(path)))
                    Directory.CreateDirectory(path);
                File.WriteAllBytes(fileName, fdata.buffer);
            }
        }
        /// <summary>
        /// Both paths are resolved to full form first, and the folder is given a trailing backslash
        /// so that a sibling such as C:\out2 does not pass as inside C:\out. For example, folder
        /// C:\out\ with name C:\out\..\a.txt resolves to C:\a.txt and returns false. The length
        /// test rejects the folder itself.
        /// </summary>
        private static bool isInsideFolder(string fileName, string folder)
        {
            string fullFolder = Path.GetFullPath(folder);
            if (!fullFolder.EndsWith(@"\"))
                fullFolder += @"\";
            string fullName = Path.GetFullPath(fileName);
            return fullName.Length > fullFolder.Length &&
                   fullName.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// XOR is its own inverse, so the same routine would also encode. Byte i is XORed with key
        /// character i % keyLen; with a 4-character key, byte 5 uses key character 1.
        /// </summary>
        private byte[] decrypt(byte[] buffer)
        {
            int index = 0;
            int count = 0;
            byte[] output = new byte[buffer.Length];
            int keyLen = secretKey.Length;

            foreach (byte b in buffer)
            {
                output[index++] = (byte)(b ^ secretKey[count % keyLen]);
                count++;
            }

            return output;
        }


        /// <summary>
        /// Each pass reads one record starting at offset and then moves offset past that record's
        /// footer. For example, with the header at 0 and the first separator at 9, the name takes
        /// bytes 4 to 8, which is 9 - (0 + 4) = 5 bytes.
        /// </summary>
        private List<fileData> separateFiles(byte[] data)
        {
            int offset = 0;
            int nextLocation = 0;
            var Files = new List<fileData>();
            int nlen = 0;

            for (offset = 0; offset < data.Count(); )
            {
                // move past the header..

                nextLocation = findFormattingObjects(data, offset, OUTPUT_FILE_HEADER);

                // find the location of the field separator..
                int pos1 = findFormattingObjects(data, offset, OUTPUT_FILE_FIELD_SEPARATOR);
                try
                {
                    nlen = (pos1 - (nextLocation + OUTPUT_FILE_HEADER.Length));
                }
                catch { }

                var File = new fileData();

                File.Name = new byte[nlen];
                Buffer.BlockCopy(data, nextLocation + OUTPUT_FILE_HEADER.Length, File.Name, 0, nlen);

                nextLocation = pos1 + OUTPUT_FILE_FIELD_SEPARATOR.Length;
                int pos2 = findFormattingObjects(data, nextLocation, OUTPUT_FILE_FIELD_SEPARATOR);
                nlen = (pos2 - nextLocation);
                File.buffer = new byte[nlen];
                Buffer.BlockCopy(data, nextLocation, File.buffer, 0, nlen);

                nextLocation = pos2 + OUTPUT_FILE_FIELD_SEPARATOR.Length;
                int finalLocation = findFormattingObjects(data, nextLocation, OUTPUT_FILE_FOOTER);

                nlen = (finalLocation - nextLocation);
                File.checksum = new byte[nlen];
                Buffer.BlockCopy(data, nextLocation, File.checksum, 0, nlen);

                Files.Add(File);

                offset = finalLocation + OUTPUT_FILE_FOOTER.Length;
            }

            return Files;
        }

        /// <summary>
        /// Returns the index of the first place at or after offset where four bytes equal the first
        /// four characters of the marker, or -1 if there is none. Each marker is exactly four
        /// characters long.
        /// </summary>
        private int findFormattingObjects(byte[] data, int offset, string formatObject)
        {
            int matchingPattern = 0;

            for (matchingPattern = offset; matchingPattern < data.Count(); matchingPattern++)
            {
                if ((data[matchingPattern] == formatObject[0]) &&
                    (data[matchingPattern + 1] == formatObject[1]) &&
                    (data[matchingPattern + 2] == formatObject[2]) &&
                    (data[matchingPattern + 3] == formatObject[3]))
                {
                    return matchingPattern;
                }
            }
            return -1;
        }

        /// <summary>
        /// The stored value is compared with the sum of all content bytes, which wraps modulo 2^32.
        /// For example, content {1,2,3} sums to 6 and matches checksum bytes {6,0,0,0}.
        /// </summary>
        private bool validateFile(fileData File)
        {
            UInt32 SavedChecksum;
            UInt32 Checksum = 0;

            // convert the little endian data back into a 32-bit number
            SavedChecksum = (UInt32)File.checksum[0] + ((UInt32)File.checksum[1] << 8) + ((UInt32)File.checksum[2] << 16) + ((UInt32)File.checksum[3] << 24);

            foreach (byte b in File.buffer)
                Checksum += (UInt32)b;

            if (Checksum == SavedChecksum)
                return true;  // file is valid if checksums match
            return false;
        }

    }
}
