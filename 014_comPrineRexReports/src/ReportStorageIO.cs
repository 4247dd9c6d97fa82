using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Reads and writes one element's storage in a .gwr stream: [int ElementCode][serialized storage].
	/// </summary>
	internal static class ReportStorageIO
	{
		public static object Load(FileStream fs)
		{
			BinaryFormatter f = new BinaryFormatter();
			f.Binder = new ReportDataBinder();
			return f.Deserialize(fs);
		}

		public static void Save(FileStream fs, ReportElements code, IReportData storage)
		{
			BinaryWriter bw = new BinaryWriter(fs);
			bw.Write((int)code);
			new BinaryFormatter().Serialize(fs, storage);
		}
	}
}
