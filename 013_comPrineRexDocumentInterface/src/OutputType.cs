namespace com.PrineRex.DocumentInterface
{
	/// <summary>
	/// File types a report document saves as.
	/// </summary>
	public enum OutputType
	{
		Text,
		Word,
		RTF,
		Pdf,
		tunedwithoutwatermark,
		Rtf = RTF
	}
}
