/*
 * Gives each test its own folder under the system temp path. The folder is created when the object
 * is built and deleted recursively on Dispose, with any error ignored. WriteXmlLocation writes an
 * XML location log into that folder and returns the log's full path.
 */
using System;
using System.IO;

namespace Shared.Tests
{
    /// <summary>Temp folders and location files the tests write for themselves.</summary>
    public sealed class TempDir : IDisposable
    {
        public readonly string Path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "prtest_" + Guid.NewGuid().ToString("N"));
        public TempDir() { Directory.CreateDirectory(Path); }
        public string File(string name) { return System.IO.Path.Combine(Path, name); }
        public void Dispose() { try { Directory.Delete(Path, true); } catch { } }

        /// <summary>An XML location log (.loc) with a CO2 (sensor 4) and a temperature (sensor 0) column, one row a minute.</summary>
        public string WriteXmlLocation(string name, double[] co2, double[] temp, string start = "2024-01-15 10:00:00")
        {
            string rows = "";
            // Row i gets the offset e = i*60, so three values give 0, 60 and 120. temp needs at
            // least as many values as co2. The invariant culture keeps 1.5 from being written as
            // 1,5, which would break the comma-separated pair.
            for (int i = 0; i < co2.Length; i++)
                rows += "<r e=\"" + (i * 60) + "\">" + co2[i].ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + temp[i].ToString(System.Globalization.CultureInfo.InvariantCulture) + "</r>";
            string xml = "<location name=\"" + System.IO.Path.GetFileNameWithoutExtension(name) + "\" site=\"Site\">" +
                "<header startdatetime=\"" + start + "\" deviceid=\"D1\" pid=\"P1\"><columns>" +
                "<column label=\"CO2\" unit=\"4\" sensor=\"4\" dec=\"0\" width=\"6\"/>" +
                "<column label=\"Temp\" unit=\"1\" sensor=\"0\" dec=\"1\" width=\"6\"/>" +
                "</columns></header><data>" + rows + "</data></location>";
            string path = File(name);
            // name may include subfolders, so the log's own directory is created first.
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path));
            System.IO.File.WriteAllText(path, xml);
            return path;
        }
    }
}
