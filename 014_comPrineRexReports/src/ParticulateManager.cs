/*
 * Finds the rich-text description file for a particle size parameter and returns its text.
 * RootPath starts from the user's Personal folder, lets a registry item replace that default and
 * makes sure the result ends in a backslash. GetParticleSizeDescription picks a file name from the
 * size in the parameter name and reads that file from RootPath.
 */
using System;
using System.IO;
using com.PrineRex.Utilities;


namespace com.PrineRex.Reports
{
	/// <summary>
	/// Specify the root path that contains the Particle sub-directory
	/// </summary>
	public class ParticulateManager
	{
        public ParticulateManager()
		{
		}

		public static string RootPath
		{
			get
			{ 
				string p = System.Environment.GetFolderPath( System.Environment.SpecialFolder.Personal );
				p += "\\PrineRex\\Advanced Report Generator\\Particle Sizes\\";
				p = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:ParticleSizes",p);
				// The trailing backslash is needed because a bare file name is appended to this
				// path, as in RootPath + "0.5.rtf".
				if(!p.EndsWith(@"\")){p += @"\";}
				return p;
			}
		}

		/// <summary>
		/// Returns null in these cases: the name lacks "dif" or "cum" in any case, the name holds
		/// none of the listed sizes, the file does not exist, or anything throws, including a null
		/// name.
		/// </summary>
		public static string GetParticleSizeDescription( string parametername )
		{
			try
			{
				string fn = null;

				//this text is only used for cumulative and differential
				if(parametername.ToLower().Contains("dif") || parametername.ToLower().Contains("cum"))
				{
					// Each match overwrites fn. When a name contains several of the listed sizes,
					// the one checked last wins.
					if(parametername.Contains("0.2")){fn = "0.2.rtf";}
					if(parametername.Contains("0.3")){fn = "0.3.rtf";}
					if(parametername.Contains("0.5")){fn = "0.5.rtf";}
					if(parametername.Contains("0.7")){fn = "0.7.rtf";}
					if(parametername.Contains("1.0")){fn = "1.0.rtf";}
					if(parametername.Contains("2.0")){fn = "2.0.rtf";}
					if(parametername.Contains("2.5")){fn = "2.5.rtf";}
					if(parametername.Contains("3.0")){fn = "3.0.rtf";}
					if(parametername.Contains("5.0")){fn = "5.0.rtf";}
					if(parametername.Contains("10.0")){fn = "10.0.rtf";}
					if(parametername.Contains("20.0")){fn = "20.0.rtf";}

					if(fn!=null)
					{
						string FullName = RootPath + fn;
						if(File.Exists(FullName))
						{
							return (FileRelated.ReadTextFromFile( FullName ));
						}
					}
				}
			}
			catch{}

			return null;
		}
	}
}
