/*
 * Builds the list of electrochemical sensor names and finds each sensor's specification file. When
 * SensorTips.IsV2() holds, names come from a sensor-tips category; otherwise they are the .rtf
 * file names in RootPath.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Windows.Forms;

using com.PrineRex.Utilities;
using com.PrineRex.Shared;

namespace com.PrineRex.Reports
{
	public class ElectroChemicalSensors
	{
		const string SensorSpecCategory = "Sensor Specifications for";

		private string _path = "";
		public ElectroChemicalSensors()
		{
			_path = RootPath;

			// Any exception is caught below, so construction still succeeds and List keeps
			// whatever was assigned, possibly null.
			try
			{
				if ( SensorTips.IsV2() ) {
					com.PrineRex.Shared.SensorTips.SensorTipsV2 tips = new com.PrineRex.Shared.SensorTips.SensorTipsV2( SensorTips.RootPath );
					_electros = tips.GetSensorsForCategory( SensorSpecCategory );

					for ( int i = 0; i < _electros.Length; i++ ) {
						_electros[i] = com.PrineRex.Shared.SensorTips.SensorTipsV2.ExpandAlternateName( _electros[i] );
					}
				}
				else {
					String[] items = Directory.GetFiles( _path, "*.rtf" );
					if ( items == null )
						return;

					_electros = new string[items.Length];
					for ( int i = 0; i < items.Length; i++ ) {
						string name = DirectoryRelated.RemovePath( items[i] );
						_electros[i] = DirectoryRelated.RemoveExt( name );
					}
				}
			}
			catch { }
		}

		public string[] List {
			get { return _electros; }
		}

		static public string RootPath {
			get {
				string path = Environment.GetFolderPath( Environment.SpecialFolder.Personal );
				path += @"\PrineRex\Advanced Report Generator\Sensors\";
				// The registry value overrides the Documents-folder default, and a trailing
				// backslash is then ensured.
				path = (string)RegistryRelated.GetRENTALIXRegistryItem( "Directory:Sensors", path );
				if ( !path.EndsWith( @"\" ) )
					path += @"\";
				return path;
			}
		}

		private string[] _electros;

		public string GetSpecPath( string sensor )
		{
			if ( SensorTips.IsV2() ) {
				string sn = "";
				// Text after the first hyphen becomes the upper-cased serial, so "ABC-x12" gives
				// "X12"; without a hyphen it stays empty.
				if ( sensor.Contains( "-" ) ) {
					int index = sensor.IndexOf( "-" );
					sn = sensor.Substring( index + 1 ).ToUpper();
				}
				return new com.PrineRex.Shared.SensorTips.SensorTipsV2( SensorTips.RootPath ).GetSensorTipPath( SensorSpecCategory, sensor, -1, sn );
			}

			// The folder was captured at construction, so this matches the names listed then.
			return _path + sensor + ".rtf";
		}
	}
}
