/*
 * Builds the calibration section of a report for a site, either by writing it into an IARGDocument
 * or by returning it as text. Both methods walk Site.LocationList and, for each location, read a
 * sibling .clx calibration file through Utilities.CalibrationInfo. RenderInfo first renders any
 * location notes, then merges equipment across locations so each distinct equipment line is
 * rendered once with the locations that use it. GetInfo uses location notes only when no .clx text
 * was found. After the location list is fetched, most RenderInfo errors are caught and logged at
 * LOW under CALINFO when a logger is given.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.IO;
using com.PrineRex.Utilities;
using com.PrineRex.DocumentInterface;
using com.PrineRex.FileLocation;

namespace com.PrineRex.Reports
{
    public class CalibrationInfo
    {
        public CalibrationInfo()
        {
             
        }

        /// <summary>
        /// Writes into doc and always returns an empty string, since values is never assigned, so
        /// callers rely on the document. Three phases run in order: note headings, gathering .clx
        /// equipment lines, then rendering them.
        /// </summary>
        public static string RenderInfo(IARGDocument doc, string site, ErrorLogger errorlogger)
        {
            StringCollection locations = Site.LocationList(site);
            string values="";

            try
            {
                // hadnote decides whether the second notes pass runs; it is set only when the
                // first pass writes something.
                bool hadnote = false;

                foreach (string l in locations)
                {
                    string loc = Site.TruePath(l);

                    Notes locnotes = new Notes(loc);
                    // Locations keep no calibration text note (Notes has no such type), so these
                    // note passes find nothing and the .clx summary below carries the calibration.
                    string txt = locnotes.GetNoteAsString(Notes.NoteType.None);

                    if (txt != null && txt.Length>0)
                    {
                        hadnote = true;
                        doc.AddHeading("Calibration for " + StringRelated.SensibleLocationName(loc) + ".", FontType.HEADING4);
                        doc.AddParagraph(txt, FontType.NORMAL);
                        doc.AddParagraphBreak();
                    }
                }

                // This pass runs only if the first wrote nothing, and it names its headings from
                // the location as listed rather than the TruePath result.
                if (!hadnote) //old way of n3 dirs
                {
                    foreach (string l in locations)
                    {
                        Notes locnotes = new Notes(Site.TruePath(l));
                        string txt = locnotes.GetNoteAsString(Notes.NoteType.None);
                        if (txt != null && txt.Length > 0)
                        {
                            doc.AddHeading("Calibration for " + StringRelated.SensibleLocationName(l) + ".", FontType.HEADING4);
                            doc.AddParagraph(txt, FontType.NORMAL);
                            doc.AddParagraphBreak();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
	            // A null logger is allowed throughout; errors are then dropped silently.
	            if (errorlogger != null)
                    errorlogger.Add("Error creating Calibration Info", ex, ErrorLogger.ErrorType.LOW, "CALINFO");                    
            }

            // eqlines and eqdescr are parallel lists (same index, same equipment), and equilocs
            // maps each equipment line to a comma-separated list of location names.
            ArrayList eqlines = new ArrayList();
            ArrayList eqdescr = new ArrayList();
            Hashtable equilocs = new Hashtable();

            try
            {
                foreach (string l in locations)
                {
                    // The .clx path is built from the location as listed: for example,
                    // C:\Data\Loc1.xyz becomes C:\Data\Loc1.clx, and a name with no extension gets
                    // .clx appended.
                    string calfile = Path.ChangeExtension(l, ".clx");
                    string locname = StringRelated.SensibleLocationName(l);
                    try
                    {
                        string[] lines;
                        string[] descr;
                        if (File.Exists(calfile))
                        {
                            // Only a true return from the export is used. lines and descr are read
                            // at the same index, so descr must be at least as long as lines.
                            if (new Utilities.CalibrationInfo(calfile).ExportFullCalibrationReport(out lines, out descr, true, true))
                            {
                                try
                                {
                                    if (lines != null)
                                    {
                                        for (int e = 0; e < lines.Length; e++)
                                        {
                                            // Duplicates are matched on exact line text, so the
                                            // first description seen for a line is kept and later
                                            // ones are dropped.
                                            if (!eqlines.Contains(lines[e])) //just bcoz they are the same model dudes doesnt mean they are independantly calibrated, check serial and date
                                            {
                                                eqlines.Add(lines[e]);
                                                eqdescr.Add(descr[e]);
                                            }
                                            
                                            //keep a track of which locations the equip is used in
                                            if (equilocs.Contains(lines[e]))
                                            {
                                                // Every occurrence appends the location name: a line
                                                // found in Loc1 and then Loc2 maps to "Loc1, Loc2",
                                                // and a line that appears twice in one location
                                                // lists that name twice.
                                                string locs = (string)equilocs[lines[e]];
                                                locs += ", ";
                                                locs += locname;
                                                equilocs[lines[e]] = locs;
                                            }
                                            else
                                            {
                                                equilocs.Add(lines[e], locname);
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    if (errorlogger != null)
                                        errorlogger.Add("Error creating Calibration Info(3) ", ex, ErrorLogger.ErrorType.LOW, "CALINFO");

                                    doc.AddParagraph("An error occured generating the calibration summary.", FontType.NORMAL);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        if (errorlogger != null)
                            errorlogger.Add("Error creating Calibration Info(2) ", ex, ErrorLogger.ErrorType.LOW, "CALINFO");

                        // Per-location failures put a visible notice in the document as well as
                        // logging, and the loop moves on to the next location.
                        doc.AddParagraph("An error occured generating the calibration summary for " + StringRelated.SensibleLocationName(l), FontType.NORMAL);
                    }
                }
            }
            catch (Exception ex)
            {
                if (errorlogger != null)
                    errorlogger.Add("Error creating Calibration Info(1) ", ex, ErrorLogger.ErrorType.LOW, "CALINFO");
            }

            //render to the doc
            try
            {
                string[] eml = StringRelated.ArrayListToStringArray(eqlines);
                string[] eml2 = StringRelated.ArrayListToStringArray(eqdescr);
                // A null conversion ends rendering with no equipment headings.
                if (eml == null || eml2 == null)
                    return values;

                for (int i = 0; i < eml.Length; i++)
                {
                    // Entries with a null line or a null description are skipped.
                    if (eml[i] != null && eml2[i] != null)
                    {
                        doc.AddHeading(eml[i], FontType.HEADING4);

                        try
                        {
                            // A line missing from equilocs renders with an empty location list
                            // instead of failing.
                            string locs = (string)equilocs[eml[i]];
                            if (locs == null)
                                locs = "";
                            // Each item renders as the equipment line heading (HEADING4), a
                            // NORMAL-font heading naming the locations, a break, the description
                            // and another break.
                            doc.AddHeading("Calibration used in " + locs, FontType.NORMAL);
                            doc.AddParagraphBreak();
                        }
                        catch (Exception ex)
                        {
                            if (errorlogger != null)
                                errorlogger.Add("Error creating Calibration Info(G) ", ex, ErrorLogger.ErrorType.LOW, "CALINFO");
                        }

                        doc.AddParagraph(eml2[i], FontType.NORMAL);
                        doc.AddParagraphBreak();
                    }
                }                
                return values;
            }
            catch (Exception ex)
            {
                if (errorlogger != null)
                    errorlogger.Add("Error creating Calibration Info(4) ", ex, ErrorLogger.ErrorType.LOW, "CALINFO");
            }
            return "";
        }

        /// <summary>
        /// Returns the full calibration text of every location's .clx file, joined with no
        /// separator. It fills equipmentlist with each distinct entry, compared by
        /// ArrayList.Contains. Here the .clx path comes from Site.TruePath, and exceptions are not
        /// caught.
        /// </summary>
        public static string GetInfo(string site, out ArrayList equipmentlist)
        {
            equipmentlist = new ArrayList();
            
            StringCollection locations = Site.LocationList(site);

            string values = "";
            foreach (string l in locations)
            {
                string calfile = Path.ChangeExtension(Site.TruePath(l), ".clx");
                if (File.Exists(calfile))
                {
                    Utilities.CalibrationInfo info = new Utilities.CalibrationInfo(calfile);
                    values += info.ExportFullCalibrationReport(false);                
                    
                    ArrayList slue = info.GetUniqueEquipment();
                    for (int e = 0; e < slue.Count; e++)
                    {
                        if (!equipmentlist.Contains(slue[e]))
                        {
                            equipmentlist.Add(slue[e]);
                        }
                    }
                }
            }

            //probably still nothing, so see if there is a n3 and its notes contain the info
            if (values == null || values.Length == 0)
            {
                // Notes are read only when no .clx produced any text, and the text of every
                // location that has some is appended.
                foreach (string l in locations)
                {
                    Notes info = new Notes(l);
                    string val = info.GetNoteAsString(Notes.NoteType.None);
                    if (val != null && val.Length > 0)
                    {
                        values += val;
                    }
                }
            }

            return values;
        }
    }
}
