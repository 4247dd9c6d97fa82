/*
 * Loads sensor definitions from two XML files in one directory and copies them into collections
 * the caller supplies. The constructor first reads optional per-user color overrides keyed by
 * sensor code. It then reads the sensor code list, recording each number and name, an optional
 * default color, and comma-separated aliases. CloneToSensors is called after construction to
 * append all of that data into the caller's tables.
 */
using System;
using System.IO;
using System.Collections;
using System.Drawing;
using System.Xml;

namespace com.PrineRex.Shared.Sensors
{
	public class SensorsList
	{
      private SensorUnitLookupTable _sensors = new SensorUnitLookupTable();
      private Hashtable _sensorcolorsXML = new Hashtable();
      private Hashtable _sensorcolorsUSER = new Hashtable();
      /// <summary>
      /// _akacodes and _akaaliases are parallel lists: index i of one belongs with index i of the
      /// other, so a sensor with aliases "a,b" adds its number twice.
      /// </summary>
      private ArrayList _akacodes = new ArrayList();
      private ArrayList _akaaliases = new ArrayList();
      /// <summary>
      /// File names are appended directly to this path, so it needs a trailing directory separator.
      /// </summary>
      private string _path = "";

      public Hashtable UserSensorColors { get { return _sensorcolorsUSER; } }
      public SensorsList(string path)
      {
         _path = path;
         try
         {
            if (File.Exists(_path + "usersensorcolors.xml"))
            {
               var xdoc = new System.Xml.XmlDocument();
               xdoc.Load(_path + "usersensorcolors.xml");
               foreach (XmlElement xel in xdoc.DocumentElement.ChildNodes)
               {
                  // Each element is handled on its own, so a missing attribute, a bad integer or a
                  // duplicate code (Hashtable.Add throws) skips only that element.
                  try
                  {
                     string fsensorname = xel.Attributes["sensorname"].Value;
                     int fsensorcode = int.Parse(xel.Attributes["sensorcode"].Value);
                     string fcolorname = xel.Attributes["colorname"].Value;
                     string fcolordata = xel.Attributes["colorrgb"].Value;
                     UserSensorColor usc = new UserSensorColor();
                     usc.sensor = fsensorcode; usc.sensorname = fsensorname;
                     // A non-empty color name takes precedence, and colorrgb is then ignored.
                     if (fcolorname.Length > 0)
                     {
                        usc.colorname = fcolorname;
                        usc.color = Color.FromName(fcolorname);
                        usc.isvalid = true;
                     }
                     else
                     {
                        // Expects "#RRGGBB". For example, "#FF8000" gives the substrings FF, 80
                        // and 00, which parse to 255, 128 and 0. A shorter value is kept but
                        // marked invalid.
                        if (fcolordata.Length > 6)
                        {
                           int red = int.Parse(fcolordata.Substring(1, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
                           int green = int.Parse(fcolordata.Substring(3, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
                           int blue = int.Parse(fcolordata.Substring(5, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
                           usc.colordata = fcolordata;
                           usc.color = Color.FromArgb(red, green, blue);
                           usc.isvalid = true;
                        }
                        else { usc.isvalid = false; }
                     }
                     // The entry is stored even when isvalid is false, so callers must check that
                     // flag.
                     _sensorcolorsUSER.Add(fsensorcode, usc);
                  }
                  catch { }
               }
            }
         }
         catch { }

         // sensorcodes.xml is required. A missing file or an element without num or name clears
         // _sensors, but the colors and aliases gathered so far stay.
         try
         {
            var xdoc = new System.Xml.XmlDocument();
            xdoc.Load(_path + "sensorcodes.xml");
            foreach (XmlElement xel in xdoc.DocumentElement.SelectNodes("*"))
            {
               string num = xel.Attributes["num"].Value;
               string name = xel.Attributes["name"].Value;
               string alias = "";
               // When the alias attribute is absent, the lookup fails, the catch handles it, and
               // alias stays empty.
               try { alias = xel.Attributes["alias"].Value; }
               catch { }
               try
               {
                  if (xel.HasAttribute("color"))
                  {
                     try
                     {
                        string fcolordata = xel.Attributes["color"].Value;
                        Color fcolor = Color.Black;
                        // A value starting with "#" is parsed as hex, like in the user file; any
                        // other value is treated as a color name. If the parse fails, only the
                        // color is skipped.
                        if (fcolordata.StartsWith("#"))
                        {
                           int red = int.Parse(fcolordata.Substring(1, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
                           int green = int.Parse(fcolordata.Substring(3, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
                           int blue = int.Parse(fcolordata.Substring(5, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
                           fcolor = Color.FromArgb(red, green, blue);
                        }
                        else
                        {
                           fcolor = Color.FromName(fcolordata);
                        }
                        _sensorcolorsXML.Add(int.Parse(num), fcolor);
                     }
                     catch { }
                  }
               }
               catch { }
               // The sensor is added whether or not its color was read.
               _sensors.AddAsStrings(num, name);
               if (alias.Length > 0)
               {
                  // Tokens are not trimmed, so "a, b" gives the alias " b".
                  string[] atoks = alias.Split(',');
                  foreach (string atok in atoks)
                  {
                     _akacodes.Add(num);
                     _akaaliases.Add(atok);
                  }
               }
            }
         }
         catch
         {
            _sensors.Clear();
         }

      }



      /// <summary>
      /// Appends to the given collections rather than replacing them. A key already present in
      /// either target Hashtable is skipped by the catch.
      /// </summary>
      public void CloneToSensors(ref SensorUnitLookupTable sensors, ref ArrayList akaaliases, ref ArrayList akacodes, ref Hashtable sensorcolorsXML, ref Hashtable sensorcolorsUSER)
      {
         foreach (Object key in _sensorcolorsXML.Keys)
         {
            try
            {
               Color c=(Color)_sensorcolorsXML[key];
               sensorcolorsXML.Add(key, c);
            }
            catch { }
         }
         foreach (Object key in _sensorcolorsUSER.Keys)
         {
            try
            {
               UserSensorColor c = (UserSensorColor)_sensorcolorsUSER[key];
               sensorcolorsUSER.Add(key, c);
            }
            catch { }
         }

         int a = 0;
         a = 0;
         // Aliases and codes are copied in the same order, which keeps the parallel lists aligned.
         for (; a < _akaaliases.Count; a++) { akaaliases.Add(_akaaliases[a]); }
         a = 0;
         for (; a < _akacodes.Count; a++) { akacodes.Add(_akacodes[a]); }
         a = 0;
         for (; a < _sensors.Count; a++) { sensors.Add(_sensors.GetAt(a)); }
      }

 	}
 
 }
