/*
 * Counts the bytes one parse level has consumed and links to its enclosing level through Parent.
 */
namespace nsoftware.IPWorksBLE.Cryptography{
internal sealed class AsnParseFrame
{
	public long BytesConsumed;
    public AsnParseFrame Parent = null;
    public AsnParseFrame Sibling = null;
}
}
