namespace com.PrineRex.DocumentInterface
{
	/// <summary>
	/// Text styles of report documents. Stored inside report templates: names and order stay as they are.
	/// </summary>
	public enum FontType
	{
		Normal,
		Heading1,
		Heading2,
		Heading3,
		Small,
		Heading,
		Heading4,
		Heading16,
		Heading20,
		HeadingSuper,
		SubHeading,
		Paragraph,
		BodyText,
		Italic,
		EmphasisS2,
		EmphasisS3,
		head1,
		head2,
		head3,
		NORMAL = Normal,
		HEADING2 = Heading2,
		HEADING4 = Heading4
	}
}
