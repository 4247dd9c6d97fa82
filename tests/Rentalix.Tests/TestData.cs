/*
 * Gives each test its own uniquely named folder under the system temp path and deletes it, with
 * everything in it, on Dispose. WriteLocation builds an XML location log by string concatenation
 * and creates any subfolders named in the file name before writing.
 */
using System;
using System.Globalization;
using System.IO;

namespace Rentalix.Tests
{
    /// <summary>Temp folders and location files the tests write for themselves.</summary>
    public sealed class TempDir : IDisposable
    {
        /// <summary>
        /// A fresh GUID in 32-digit form keeps the folders of separate tests and runs apart.
        /// </summary>
        public readonly string Path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "rxtest_" + Guid.NewGuid().ToString("N"));
        public TempDir() { Directory.CreateDirectory(Path); }
        public string File(string name) { return System.IO.Path.Combine(Path, name); }
        /// <summary>
        /// Delete failures, such as a file still open, are swallowed, so disposal never throws.
        /// </summary>
        public void Dispose() { try { Directory.Delete(Path, true); } catch { } }

        /// <summary>An XML location log (.loc) with a CO2 and a temperature column, one row every step seconds.</summary>
        public string WriteLocation(string name, int rows, int step = 60, string site = "Site", double co2base = 600)
        {
            string data = "";
            for (int i = 0; i < rows; i++)
                data += "<r e=\"" + (i * step) + "\">" + (co2base + i).ToString(CultureInfo.InvariantCulture) + "," + (20 + (i % 5) * 0.5).ToString(CultureInfo.InvariantCulture) + "</r>";
            string xml = "<location name=\"" + System.IO.Path.GetFileNameWithoutExtension(name) + "\" site=\"" + site + "\">" +
                "<header startdatetime=\"2024-01-15 10:00:00\" deviceid=\"D1\" pid=\"P1\"><columns>" +
                "<column label=\"CO2\" unit=\"4\" sensor=\"4\" dec=\"0\" width=\"6\"/>" +
                "<column label=\"Temp\" unit=\"1\" sensor=\"0\" dec=\"1\" width=\"6\"/>" +
                "</columns></header><data>" + data + "</data></location>";
            string path = File(name);
            // The name may hold subfolders, as the device layout in the transfer tests does.
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path));
            System.IO.File.WriteAllText(path, xml);
            return path;
        }
    }
}
