/*
 * Reads BER elements one after another from a byte array, starting at a given offset. ReadTag,
 * ReadLength and ReadElement all pull bytes forward through ReadBytes. ReadBytes checks the count
 * against the array end, adds it to the current frame and to every frame above it, and appends the
 * bytes to the capture buffer when one is set.
 */
namespace nsoftware.IPWorksBLE.Cryptography{

internal sealed class AsnParser
{
	private byte[] data = EmptyBytes.h;
	private int position = 0;
	private int length = 0;
	private AsnParseFrame currentFrame = null;
	private int[] frameOffsets = null;
	private ByteBuffer capture = null;
	public AsnParser(byte[] data, int offset)
	{
		this.data = data;
		position = offset;
		this.length = data.Length;
	}
	/// <summary>
	/// Running short raises error 447, the same code BerBuffer treats as no more data.
	/// </summary>
	private void EnsureAvailable(int count)
	{
		if (Remaining() < count)
			throw new BleException(447, "CAsnParser: no more ASN.1 data to read.");
	}
	private int Remaining()
	{
		return this.length - position;
	}
	private void Skip(int count)
	{
		ReadBytes(count);
	}
	private int ReadByteValue()
	{
		var bytes = ReadBytes(1);
		return bytes[0] & 255;
	}
	private byte[] ReadBytes(int count) 
	{
		EnsureAvailable(count);
		var bytes = DataUtil.u(this.data,this.position,count);
		this.position += count;
		AdvanceFrames(count);
		if (capture != null) capture.z(bytes);
		return bytes;
	}
	/// <summary>
	/// Finds the first 00 00 pair at or after Position, returns the bytes before it and steps past
	/// the pair. When there is no pair, it fails with error 446.
	/// </summary>
	private byte[] ReadUntilEndMarker() 
	{
		for (var i = position; i < length - 1; i++) 
		{
			if (data[i] == 0 && data[i + 1] == 0) 
			{
				var content = ReadBytes(i - position);
				Skip(2);
				return content;
			}
		}
		throw new BleException(446,"CAsnParser: Can not find the 0x00, 0x00.");
	}
	/// <summary>
	/// Adds the count to the current frame and to every frame reached through Parent, so each
	/// enclosing level sees the bytes its children used.
	/// </summary>
	private void AdvanceFrames(int count) 
	{
		for (var frame = currentFrame; frame != null; frame = frame.Parent) 
		{
			frame.BytesConsumed += count;
		}
	}
	public int GetPosition()
	{
		return position;
	}
	public int ReadTag()
	{
		return ReadByteValue();
	}
	/// <summary>
	/// In short form the byte itself is the length. In long form up to eight big-endian bytes
	/// follow, so 82 01 00 gives 256. A lone 0x80 returns -1 for indefinite length, and eight bytes
	/// that overflow into a negative long are refused.
	/// </summary>
	public long ReadLength()
	{
		var result = 0L;
		var lengthByte = ReadByteValue();
		if ((lengthByte & 128) > 0)
		{
			lengthByte &= 127;
			if (lengthByte == 0) return -1;
			if (lengthByte > 8)
			{
				throw new BleException(446,"CAsnParser: Invalid encoding for the element length.");
			}
			result = 0L;
			var lengthBytes = ReadBytes(lengthByte);
			for (var i = 0; i < lengthByte; i++)
			{
				result = (result << 8) | lengthBytes[i] & 255;
			}
		}
		else
		{
			result = lengthByte;
		}
		if (result < 0L)
		{
			throw new BleException(446,"CAsnParser: Invalid encoding for the element length.");
		}
		return result;
	}
	public bool IsAtEndOfContents()
	{
	    return (Remaining() >= 2) && (this.data[this.position] == 0) && (this.data[this.position + 1] == 0);
    }
	/// <summary>
	/// Returns only the content. An indefinite length is accepted only for primitive tags, whose
	/// content runs up to the end-of-contents pair. Constructed ones, with bit 0x20 set, fail.
	/// </summary>
	public byte[] ReadElement()
	{
		var tag = ReadByteValue();
		var elementLength = ReadLength();
		if (elementLength == -1)
		{
			if ((tag & 32) != 0) throw new BleException(446,"CAsnParser: Indefinite element contains children.");
			return ReadUntilEndMarker();
		}

		if (elementLength <= 2147483647)
			return ReadBytes((int)elementLength);
		throw new BleException(446,"CAsnParser: Element is too long (>0x7FFFFFFF).");
	}
}
}
