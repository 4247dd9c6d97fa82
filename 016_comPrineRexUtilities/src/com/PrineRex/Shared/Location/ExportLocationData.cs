/*
 * Exports a location data file and its notes to files that share one destination base name. If the
 * source is not empty and has fewer than 10000 rows, the table is read and written as a CSV. Each
 * note then becomes a calibration report, the event lines or table statistics; if none of those
 * applies and copying is requested, the note file itself is copied. Each path written goes into a
 * list that ExportedFiles returns as a string array. A CSV failure is logged, stored in
 * _lasterror, and the export continues; any other exception makes the export return false.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Collections;
using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;
using System.IO;

namespace com.PrineRex.Shared.Location
{
    public class ExportLocationData
    {
        /// <summary>
        /// Only the CSV failure path sets this. The export never resets it, so after a later
        /// successful call it can still hold an older message.
        /// </summary>
        public string _lasterror = "";
        private WolfErrorLog _errorlog;
        /// <summary>
        /// A new list is created at the start of each export call, so it lists only the files from
        /// the most recent call.
        /// </summary>
        private ArrayList _exportedfiles;

        /// <summary>
        /// error may be null, and every log call checks for that before logging.
        /// </summary>
        public ExportLocationData(WolfErrorLog error)
        {
            _errorlog = error;
        }
        public string[]ExportedFiles
        {
            get { return StringRelated.ArrayListToStringArray(_exportedfiles); }
        }
        /// <summary>
        /// Returns true once all notes have been processed, even if the CSV write or a note copy
        /// failed. The base name gets a suffix for each output: "C:\out\site1" gives
        /// "C:\out\site1.csv" and "C:\out\site1_Events.txt". largefileskipped is true when the
        /// source has 10000 or more rows.
        /// </summary>
        public bool ExportLocationCSVandHumanReadableNotes(string source, string destnamenoext,
                                                           bool copystandardnotes, out bool largefileskipped)
        {
            largefileskipped = false;

            try
            {
                _exportedfiles = new ArrayList();
                DataTable locationdata = null;


                

                // For an empty source the table is never loaded, so locationdata stays null and no
                // statistics file can be written, but the notes are still exported.
                if (!FileRelated.IsEmptyFile(source))
                {
                    Location testforsize = new Location();
                    // The row count is checked before the full read, so a source with 10000 or
                    // more rows is never loaded.
                    int numrows = testforsize.PeekNumRows(source);

                    if (numrows < 10000)
                    {
                        locationdata = testforsize.SafeReadSingleDataTable(source);
                        string csvdestfile = destnamenoext + ".csv";
                        // This inner try stops a CSV failure from ending the export before the
                        // notes are handled.
                        try
                        {

                            DataRelated.ExportToCSVForAttachment(locationdata, csvdestfile);
                            _exportedfiles.Add(csvdestfile);
                        }
                        catch (Exception ex)
                        {
                            if (_errorlog != null)
                            {
                                _errorlog.Log(WolfErrorLog.ErrorMessageLevel.Error,
                                              "Error exporting to CSV: " + csvdestfile, ex);
                            }
                            _lasterror = "Error writing CSV " + csvdestfile;
                        }
                    }
                    else { largefileskipped = true; }
                }
                Notes note = new Notes(source);
                ArrayList ll = note.GetAllNoteTagData();
                // The items come from an ArrayList and are cast to NoteTagData here; an item of
                // another type throws, and the method returns false.
                foreach (NoteTagData ntd in ll)
                {
                    string p = note.Path(ntd.Type);
                    bool added = false;
                    if (ntd.Type == Notes.NoteType.Calibration)
                    {
                        CalibrationInfo ci = new CalibrationInfo(p);
                        string report = ci.ExportFullCalibrationReport(false);
                        // A null or empty report writes nothing and leaves added false, so the raw
                        // note can still be copied instead.
                        if (report != null && report.Length > 0)
                        {
                            string destfile = destnamenoext + "_Calibration.txt";

                            // Any earlier output is deleted before it is written again with append
                            // set to false.
                            FileInfo fi = new FileInfo(destfile);
                            if (fi.Exists)
                            {
                                fi.Delete();
                            }

                            FileRelated.WriteTextFile(destfile, report, false);
                            _exportedfiles.Add(destfile);
                            added = true;
                        }
                    }

                    if (ntd.Type == Notes.NoteType.Event)
                    {
                        Events ee = new Events(p);
                        string[] exportedevents = ee.Lines;
                        string destfile = destnamenoext + "_Events.txt";
                        FileInfo fi = new FileInfo(destfile);
                        if (fi.Exists)
                        {
                            fi.Delete();
                        }
                        FileRelated.WriteTextFile(destfile, exportedevents, false);
                        _exportedfiles.Add(destfile);
                        added = true;
                    }

                    if (ntd.Type == Notes.NoteType.Stats)
                    {
                        // Statistics need the table read in this same call. For empty or too-large
                        // sources this step is skipped, and the note falls through to the copy
                        // step.
                        if (locationdata != null)
                        {
                            string[] stats = DataRelated.Statistics(locationdata);
                            if (stats != null)
                            {
                                string destfile = destnamenoext + "_Statistics.txt";
                                FileInfo fi = new FileInfo(destfile);
                                if (fi.Exists)
                                {
                                    fi.Delete();
                                }
                                FileRelated.WriteTextFile(destfile, stats, false);
                                _exportedfiles.Add(destfile);
                                added = true;
                            }
                        }
                    }

                    if ((!added) && (copystandardnotes))
                    {
                        // The note keeps its own file name and goes into the destination folder:
                        // base "C:\out\site1" with a note at "d\x.nte" gives "C:\out\x.nte".
                        string destfile = Path.GetDirectoryName(destnamenoext + ".txt") + "\\" + Path.GetFileName(ntd.NotePath);
                        try
                        {
                            File.Copy(ntd.NotePath, destfile, true);
                            _exportedfiles.Add(destfile);
                        }
                        catch
                        {
                            // Do not blow up.  We don't have to produce output.
                        }

                    }

                }
                return true;

            }

            catch (Exception ex)
            {
                if (_errorlog != null)
                {
                    _errorlog.Log(WolfErrorLog.ErrorMessageLevel.Error, "Un", ex);
                }
            }
            // Reached only after the outer catch has handled an exception.
            return false;

        }

    }
}
