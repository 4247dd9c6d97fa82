/*
 * Reads and writes BER-encoded ASN.1 with single-byte tags. For reading, ReadHeader decodes one
 * tag and length at Position into Tag, ContentLength and the IsIndefinite and IsEndMarker flags,
 * and the typed readers build on it. CreateCursor and SkipEndMarker walk nested elements through a
 * child that shares Data and hands its Position back; ParseElements and ParseAll instead split an
 * element into child copies. For writing, each buffer appends to its own ByteSink, BeginContext
 * and CloseContext patch placeholder lengths, and GetEncodedChunk wraps the output in writeTag.
 * Only the parameterless constructor and Reset create that sink.
 */
using System;
using System.IO;
using System.Text;

namespace nsoftware.IPWorksBLE.Cryptography{
internal sealed class BerBuffer
{
	protected internal byte[] Data = EmptyBytes.h;
	protected internal int Position = 0;
	/// <summary>
	/// seekOffset and seekIndex cache the last SeekToElement result: the offset reached after
	/// skipping seekIndex elements from the start of Data.
	/// </summary>
	private int seekOffset = 0;
	private int seekIndex = 0;
	/// <summary>
	/// Reads stop here. It starts at Data.Length, and CreateCursor narrows it to a definite
	/// element's content end.
	/// </summary>
	protected internal int DataLimit = 0;
	protected internal int Tag = 0;
	protected internal int ContentLength = 0;
	protected internal bool IsIndefinite = false;
	/// <summary>
	/// True for a cursor created inside an indefinite-length element. There, HasNextElement accepts
	/// any header that is not an end-of-contents pair instead of checking a content bound.
	/// </summary>
	protected internal bool InIndefiniteScope = false;
	protected internal bool IsEndMarker = false;
	private int writeTag = 0;
	private ByteSink output = null;
	protected internal BerBuffer Parent = null;
	internal bool AllowDefiniteLength = true;
	/// <summary>
	/// Position of nested indefinite content within this writer's output, set by WriteChunk. A
	/// non-zero value makes GetEncodedChunk use indefinite length.
	/// </summary>
	internal int ContentOffset = 0;
	/// <summary>
	/// Output offsets where BeginContext wrote a tag. CloseContext pops them in reverse order.
	/// </summary>
	private ObjectList contextStack = new ObjectList();
	/// <summary>
	/// Filled by ParseElements only for constructed elements; otherwise it stays null, which
	/// GetChildCount reports as zero.
	/// </summary>
	private ObjectList children = null;
	/// <summary>
	/// A child cursor inherits indefinite scope from the indefinite flag of its parent's most
	/// recently read header.
	/// </summary>
	internal BerBuffer(byte[] data, int tag, BerBuffer parent)
	{
		Data = data;
		writeTag = tag;
		InIndefiniteScope = parent.IsIndefinite;
		DataLimit = data.Length;
		Parent = parent;
	}
	internal BerBuffer(byte[] data, int tag)
	{
		Data = data;
		writeTag = tag;
		DataLimit = data.Length;
	}
	internal BerBuffer(byte[] data)
	{
		Data = data;
		DataLimit = data.Length;
	}
	/// <summary>
	/// Clears the read state and the context stack and starts a fresh output sink, leaving the
	/// buffer ready for writing.
	/// </summary>
	internal void Reset()
	{
		output = new ByteSink();
		Data = EmptyBytes.h;
		writeTag = 0;
		Parent = null;
		Position = 0;
		seekOffset = 0;
		seekIndex = 0;
		DataLimit = 0;
		Tag = 0;
		ContentLength = 0;
		contextStack.Clear();
	}
	internal int GetWriteTag()
	{
		return writeTag;
	}
	internal int GetTag()
	{
		return Tag;
	}
	internal byte[] GetData()
	{
		return Data;
	}
	internal bool IsAtEnd()
	{
		return !HasNextElement();
	}
	/// <summary>
	/// Peeks at the next header and afterwards restores Position, ContentLength and Tag, so it can
	/// be called before any read. It answers false at DataLimit, at an end-of-contents pair, or
	/// when the header runs out of bytes (error 447); other decode errors propagate. Inside
	/// indefinite scope any other header counts; otherwise the content must also fit within Data.
	/// </summary>
	protected internal bool HasNextElement()
	{
		int savedPosition = Position;
		int savedLength = ContentLength;
		int savedTag = Tag;
		bool result;
		try
		{
			if (Position < DataLimit)
			{
				ReadHeader();
				if (IsEndMarker)
				{
					result = false;
				}
				else if (InIndefiniteScope)
				{
					result = true;
				}
				else
				{
					result = Position + ContentLength - 1 < Data.Length;
				}
			}
			else
			{
				result = false;
			}
		}
		catch (BleException ex)
		{
			if (ex.ErrorCode() == 447)
			{
				result = false;
			}
			else
			{
				throw ex;
			}
		}
		Position = savedPosition;
		ContentLength = savedLength;
		Tag = savedTag;
		return result;
	}
	/// <summary>
	/// Drops the bytes before Position. With Position 3 and DataLimit 10, Data becomes the 7 bytes
	/// that followed, and Position returns to 0.
	/// </summary>
	internal void TrimConsumed()
	{
		DataLimit -= Position;
		var oldData = Data;
		Data = new byte[DataLimit];
		BufferUtil.H(oldData, Position, Data, 0, DataLimit);
		Position = 0;
	}
	/// <summary>
	/// Replaces Data with the content of the element at Position, so later reads see its inner
	/// elements from offset 0. The seek caches are reset because the old offsets no longer apply.
	/// </summary>
	internal void NarrowToElement()
	{
		ReadHeader();
		if (Position + ContentLength > Data.Length)
		{
			throw new BleException(447, "No more data.");
		}
		var content = new byte[ContentLength];
		BufferUtil.H(Data, Position, content, 0, ContentLength);
		Data = content;
		DataLimit = ContentLength;
		seekIndex = seekOffset = Position = 0;
	}
	/// <summary>
	/// Joins the components with dots. The mask widens each int as unsigned, so -1 prints as
	/// 4294967295 rather than with a minus sign.
	/// </summary>
	internal static string FormatOid(int[] oid)
	{
		var builder = new StringBuilder();
		{
			var count = oid.Length;
			for (var i = 0; i < count; i++)
			{
				builder.Append(4294967295u & oid[i]);
				if (i < count - 1)
				{
					builder.Append('.');
				}
			}
		}
		return builder.ToString();
	}
	/// <summary>
	/// Returns the next whole element, header included. It is copied from the start of Data up to
	/// the end reached by SeekToElement(1), and TrimConsumed then drops those bytes. Seek and
	/// header state are cleared so the following element again starts at offset 0. Returns null
	/// when no element remains.
	/// </summary>
	internal byte[] ReadPrimitiveBytes()
	{
		if (HasNextElement())
		{
			SeekToElement(1);
			var element = new byte[seekOffset];
			BufferUtil.H(Data, 0, element, 0, element.Length);
			TrimConsumed();
			seekOffset = Position;
			seekIndex = 0;
			Tag = 0;
			ContentLength = 0;
			writeTag = 0;
			return element;
		}
		else
		{
			return null;
		}
	}
	/// <summary>
	/// Wraps the content of the next element in a new buffer tagged with that element's tag, so its
	/// inner elements can be read.
	/// </summary>
	internal BerBuffer ReadNestedBuffer()
	{
		return new BerBuffer(ReadBytes(), Tag);
	}
	internal BerBuffer ReadIndexedBuffer(int index)
	{
		return new BerBuffer(ReadBytesAt(index), Tag);
	}
	/// <summary>
	/// index counts the elements skipped from the start of Data, not from Position.
	/// </summary>
	internal int ReadIntegerWithLength(int index)
	{
		SeekToElement(index);
		return ReadInteger();
	}
	/// <summary>
	/// Decodes a two's-complement INTEGER into an int. Content longer than four bytes is accepted
	/// only if the extra leading bytes are zero. The start value of -1 or 0 sign-extends from the
	/// first remaining byte. For content FF 7F: -1, then (-256|0xFF) = -1, then (-256|0x7F) = -129.
	/// </summary>
	internal int ReadInteger()
	{
		ReadHeader();
		int value;
		if (ContentLength > 4)
		{
			for (var i = 0; i < ContentLength - 4; i++)
			{
				if (ReadByte() != 0)
				{
					throw new BleException(446, "Error decoding.");
				}
			}
		}
		value = ((PeekByte() & 128) != 0) ? -1 : 0;
		var byteCount = ContentLength > 4 ? 4 : ContentLength;
		for (var i = 0; i < byteCount; i++)
		{
			value = (value << 8) | ReadByte();
		}
		return value;
	}
	internal byte[] ReadBytesAt(int index)
	{
		SeekToElement(index);
		return ReadBytes();
	}
	// used in the parser to get a parser level
	protected internal BerBuffer CreateCursor()
	{
		// Reading the header here leaves this buffer's Position at the content start. It stays
		// there until SkipEndMarker copies the cursor's Position back.
		ReadHeader();
		BerBuffer cursor = null;
		cursor = new BerBuffer(Data, Tag, this);
		cursor.Position = Position;
		// A definite element bounds the cursor at its content end. An indefinite one leaves
		// DataLimit at Data.Length and relies on the end-of-contents pair instead.
		if (!IsIndefinite)
		{
			cursor.DataLimit = Position + ContentLength;
		}
		return cursor;
	}
	// used in the parser to skip the EOC component
	protected internal void SkipEndMarker()
	{
		// The cursor must already have read all of its elements; otherwise decoding fails with
		// error 446.
		if (!IsAtEnd())
		{
			throw new BleException(446, "Error decoding.");
		}
		// In indefinite scope the two end-of-contents bytes are stepped over here, because
		// HasNextElement only peeked at them.
		if (InIndefiniteScope)
		{
			Position += 2;
		}
		// Copying Position back moves the parent past the whole constructed element, so the parent
		// can read the next sibling.
		if (Parent != null)
		{
			Parent.Position = Position;
		}
	}
	/// <summary>
	/// Returns an element's content and moves past it. Definite content is copied directly, failing
	/// with 447 if it runs past Data. Indefinite content is read as segments through a cursor, and
	/// the segments are concatenated. SkipEndMarker then leaves this buffer after the
	/// end-of-contents pair.
	/// </summary>
	internal byte[] ReadBytes()
	{
		ReadHeader();
		if (!IsIndefinite)
		{
			if (Position + ContentLength > Data.Length)
			{
				throw new BleException(447, "No more data.");
			}
			var content = new byte[ContentLength];
			BufferUtil.H(Data, Position, content, 0, ContentLength);
			Position += ContentLength;
			return content;
		}
		else
		{
			if ((Tag | 32) == 0)
			{
				throw new BleException(446, "Error decoding.");
			}
			// Steps back over the two-byte indefinite header (the tag and 0x80) so that
			// CreateCursor can read it again.
			Position -= 2;
			var cursor = CreateCursor();
			var collected = new ByteBuffer();
			while (!cursor.IsAtEnd())
			{
				collected.z(cursor.ReadBytes());
			}
			cursor.SkipEndMarker();
			return collected.Y();
		}
	}
	// BitString
	internal byte[] ReadBitString()
	{
		// The first content byte is the count of unused trailing bits and must be 0 to 7. It is
		// stripped, so content 00 A0 returns the single byte A0, and content 00 alone returns an
		// empty array.
		var content = ReadBytes();
		if (ContentLength == 0 || content[0] > 7)
		{
			throw new BleException(446, "Error decoding.");
		}
		if (content.Length == 1) return EmptyBytes.h;
		var bits = new byte[content.Length - 1];
		BufferUtil.H(content, 1, bits, 0, bits.Length);
		return bits;
	}
	internal int[] ReadOidAt(int index)
	{
		SeekToElement(index);
		return ReadOidArray();
	}
	internal string ReadOidString()
	{
		return FormatOid(ReadOidArray());
	}
	/// <summary>
	/// Decodes an OBJECT IDENTIFIER. Subidentifiers are base-128, with bit 7 marking continuation,
	/// and are stored from slot 1 so that slot 0 stays free. The first subidentifier holds both
	/// leading arcs, split as value/40 and value%40. Content 2A 86 48 gives 42, then
	/// (6&lt;&lt;7)+72 = 840, and finally 1.2.840. Empty content returns a single 0.
	/// </summary>
	internal int[] ReadOidArray()
	{
		int value;
		var count = 1;
		var components = new int[255];
		ReadHeader();
		if (ContentLength == 0)
		{
			return new int[1];
		}
		var remaining = ContentLength;
		while (remaining > 0)
		{
			value = 0;
			int current;
			do
			{
				current = ReadByte();
				// Refuses a subidentifier before another 7-bit shift would push set bits out of 32
				// bits.
				if ((value & 4261412864L) != 0)
				{
					throw new BleException(446, "Error decoding: subidentifier too long.");
				}
				value = (int)((value << 7) + (current & (-129)));
				remaining--;
			}
			while ((current & 128) != 0);
			// components has 255 slots including the reserved slot 0, so at most 254
			// subidentifiers fit.
			if (count == 255)
			{
				throw new BleException(446, "Error decoding: MaxObjID value (" + 255 + ") has been reached.");
			}
			components[count++] = value;
		}
		var oid = new int[count];
		BufferUtil.H(components, 0, oid, 0, count);
		value = oid[1];
		oid[0] = (int)(value / 40);
		oid[1] = (int)(value % 40);
		return oid;
	}
	internal string ReadOidStringAt(int index)
	{
		return FormatOid(ReadOidAt(index));
	}
	/// <summary>
	/// Only single-byte tags are read. The high-tag-number form, with all five low bits set, raises
	/// error 305.
	/// </summary>
	internal void ReadHeader()
	{
		Tag = ReadByte();
		if ((Tag & 31) == 31)
		{
			throw new BleException(305, "Unsupported version.");
		}
		ReadLength();
	}
	/// <summary>
	/// Fills ContentLength from the short form, one byte below 0x80, or from the long form, 0x80
	/// plus up to four big-endian bytes (82 01 F4 gives 500). A lone 0x80 sets IsIndefinite and
	/// leaves ContentLength unchanged.
	/// </summary>
	internal void ReadLength()
	{
		var lengthByte = ReadByte();
		// If the tag and length bytes are both zero once bit 0x20 is masked off, the header is
		// taken as the end-of-contents marker and nothing more is read.
		IsEndMarker = ((Tag & (-33)) == 0) && ((lengthByte & (-33)) == 0);
		if (IsEndMarker) return;
		if ((lengthByte & 128) > 0)
		{
			lengthByte = (byte)(lengthByte & (-129));
			IsIndefinite = (lengthByte == 0);
			if (IsIndefinite) return;
			if (lengthByte > 4)
			{
				throw new BleException(446, "Error decoding.");
			}
			ContentLength = 0;
			for (var i = 0; i < lengthByte; i++)
			{
				ContentLength = (ContentLength << 8) | ReadByte();
			}
		}
		else
		{
			ContentLength = lengthByte;
			IsIndefinite = false;
		}
		// Four length bytes with the top bit set overflow into a negative int and are refused
		// here.
		if (ContentLength < 0)
		{
			throw new BleException(446, "Error decoding.");
		}
	}
	/// <summary>
	/// PeekByte and ReadByte both fail with error 447 at DataLimit, which HasNextElement treats as
	/// no further element.
	/// </summary>
	protected internal int PeekByte()
	{
		if (Position < DataLimit)
		{
			return Data[Position] & 255;
		}
		else
		{
			throw new BleException(447, "No more data.");
		}
	}
	internal int ReadByte()
	{
		if (Position < DataLimit)
		{
			return Data[Position++] & 255;
		}
		else
		{
			throw new BleException(447, "No more data.");
		}
	}
	/// <summary>
	/// Moves Position to the start of element number index (0-based), counted from offset 0 of
	/// Data. Moving forward continues from the cached element, so seeking 2 and then 3 skips just
	/// one more header. A smaller index restarts from offset 0. Each skip reads a header and jumps
	/// over its ContentLength.
	/// </summary>
	internal void SeekToElement(int index)
	{
		if (index < seekIndex)
		{
			seekIndex = seekOffset = 0;
		}
		Position = seekOffset;
		while (seekIndex < index)
		{
			ReadHeader();
			Position += ContentLength;
			seekIndex++;
		}
		seekOffset = Position;
	}
	/// <summary>
	/// Starts an empty writer with no write tag, so GetEncodedChunk returns the written bytes
	/// unwrapped until a tag is set.
	/// </summary>
	internal BerBuffer()
	{
		output = new ByteSink();
	}
	/// <summary>
	/// Collects each run of digits as one component and skips everything else, so "1.2.840" and "1
	/// 2 840" both give {1, 2, 840}. Each run is parsed as a long and cast to int. Up to 255
	/// components fit.
	/// </summary>
	internal static int[] ParseOid(string text)
	{
		var components = new int[255];
		var count = 0;
		var start = 0;
		var end = 0;
		var length = text.Length;
		while (end < length)
		{
			start = end;
			while (start < length && !char.IsDigit(text[start]))
			{
				start++;
			}
			end = start;
			while (end < length && char.IsDigit(text[end]))
			{
				end++;
			}
			if (!(start == end))
			{
				components[count++] = (int)(long.Parse((DataUtil.vv(text, start, end)))); 
			}
		}
		var oid = new int[count];
		BufferUtil.H(components, 0, oid, 0, count);
		return oid;
	}
	internal void SetWriteTag(int tag)
	{
		writeTag = tag;
	}
	/// <summary>
	/// Appends a chunk from a nested writer. A non-zero chunk offset is rebased by the output
	/// length before the append, so ContentOffset stays relative to this writer's own output.
	/// </summary>
	internal void WriteChunk(BerChunk chunk)
	{
		if (chunk.Offset > 0)
		{
			ContentOffset = chunk.Offset + (int)(output.S());
		}
		try
		{
			output.QU(chunk.Bytes);
		}
		catch (IOException ex)
		{
			throw new BleException(ex);
		}
	}
	internal void WriteRaw(byte[] bytes)
	{
		try
		{
			output.QU(bytes);
		}
		catch (IOException ex)
		{
			throw new BleException(ex);
		}
	}
	internal void WriteOctetString(byte[] value)
	{
		WriteTaggedBytes(value, 4);
	}
	internal void WriteInteger(int value)
	{
		WriteIntegerWithTag(value, 2);
	}
	/// <summary>
	/// Explicit tagging: the INTEGER is written whole inside an element opened with the given tag
	/// byte, and EndContext fills in that element's length.
	/// </summary>
	internal void WriteTaggedInteger(int tag, int value)
	{
		BeginContext(tag);
		WriteInteger(value);
		EndContext();
	}
	/// <summary>
	/// BOOLEAN content is one byte: 0xFF for true and 0 for false.
	/// </summary>
	internal void WriteBooleanWithTag(bool value, int tag)
	{
		try
		{
			WriteHeader(output, tag, 1);
			output.QU(value ? 255 : 0);
		}
		catch (IOException ex)
		{
			throw new BleException(ex);
		}
	}
	internal void WriteBoolean(bool value)
	{
		WriteBooleanWithTag(value, 1);
	}
	internal void WriteTaggedBoolean(int tag, bool value)
	{
		BeginContext(tag);
		WriteBoolean(value);
		EndContext();
	}
	internal void WriteBytesAs(byte[] value, int tag)
	{
		WriteTaggedBytes(value, tag);
	}
	// NULL value has no data associated with it
	internal void WriteNull()
	{
		WriteEmptyElement(5);
	}
	internal void WriteOidWithTag(string oid, int tag)
	{
		WriteOidComponents(ParseOid(oid), tag);
	}
	internal void WriteOid(string oid)
	{
		WriteOidComponents(ParseOid(oid), 6);
	}
	internal void SetSequenceTag()
	{
		writeTag = 48;
	}
	/// <summary>
	/// Writes the fewest two's-complement bytes. While the top nine bits are all zero or all one,
	/// the leading byte is redundant and is dropped by shifting left. 127 shrinks to 7F, 128 stops
	/// at two bytes 00 80, and -1 becomes FF. The remaining bytes are then emitted from the top,
	/// one per shift.
	/// </summary>
	internal void WriteIntegerWithTag(int value, int tag)
	{
		uint mask = (4286578688u);
		var byteCount = 4;
		while (((value & mask) == 0 || (value & mask) == mask) && byteCount > 1)
		{
			byteCount--;
			value <<= 8;
		}
		try
		{
			WriteHeader(output, tag, byteCount);
		}
		catch (IOException ex)
		{
			throw new BleException(ex);
		}
		mask = (4278190080u);
		while (byteCount > 0)
		{
			output.QU((byte)((uint)(value & mask) >> 24));
			value <<= 8;
			byteCount--;
		}
	}
	/// <summary>
	/// A null value fails with error 445; an empty array writes a zero-length element.
	/// </summary>
	internal void WriteTaggedBytes(byte[] value, int tag)
	{
		if (value == null)
		{
			throw new BleException(445, "Error encoding.");
		}
		try
		{
			WriteHeader(output, tag, value.Length);
			output.QU(value);
		}
		catch (IOException ex)
		{
			throw new BleException(ex);
		}
	}
	internal void WriteUnsignedInteger(byte[] value)
	{
		WriteUnsignedIntegerWithTag(value, 2);
	}
	/// <summary>
	/// Treats value as a big-endian magnitude. A 0x00 byte is prefixed when the first byte has its
	/// top bit set and there is more than one byte, so 80 01 is written as 00 80 01 and is not read
	/// back as negative.
	/// </summary>
	internal void WriteUnsignedIntegerWithTag(byte[] value, int tag)
	{
		if (value == null)
		{
			throw new BleException(445, "Error encoding.");
		}
		var needsPadding = value.Length > 1 && ((value[0] & 255) >= 128);
		try
		{
			WriteHeader(output, tag, value.Length + (needsPadding ? 1 : 0));
			if (needsPadding) output.QU(0);
			output.QU(value);
		}
		catch (IOException ex)
		{
			throw new BleException(ex);
		}
	}
	// BitString
	internal void WriteBitStringWithTag(byte[] bits, int tag)
	{
		// Prefixes an unused-bits byte of 0, so whole bytes are encoded. Null or empty input is
		// refused with error 445.
		if ((bits == null) || (bits.Length == 0))
		{
			throw new BleException(445, "Error encoding.");
		}
		var content = new byte[bits.Length + 1];
		content[0] = 0;
		BufferUtil.H(bits, 0, content, 1, bits.Length);
		WriteTaggedBytes(content, tag);
	}
	/// <summary>
	/// Unlike WriteBitStringWithTag, value must already start with its unused-bits count (0 to 7),
	/// and it is written as is.
	/// </summary>
	internal void WriteBitString(byte[] value, int tag)
	{
		if ((value == null) || ((value.Length == 0) || (value[0] > 7)))
		{
			throw new BleException(445, "Error encoding.");
		}
		WriteTaggedBytes(value, tag);
	}
	/// <summary>
	/// Writes a tag with zero length and no content.
	/// </summary>
	internal void WriteEmptyElement(int tag)
	{
		try
		{
			WriteHeader(output, tag, 0);
		}
		catch (IOException ex)
		{
			throw new BleException(ex);
		}
	}
	/// <summary>
	/// Does the reverse of ReadOidArray. The first two arcs share one byte as 40*first+second, or
	/// the byte is a single 0 when fewer than two arcs are given. Each further component below 127
	/// is one byte. Larger ones are split into 7-bit groups from the highest non-zero group down,
	/// and every group but the last has bit 7 set. 840 becomes 86 48, from the groups 6 and 72.
	/// </summary>
	private void WriteOidComponents(int[] oid, int tag)
	{
		var count = oid.Length;
		var index = 0;
		uint component;
		uint mask;
		uint probe;
		int shift, probeShift;

		var encoded = new ByteSink();
		if (count < 2)
		{
			encoded.QU(0);
			index++;
		}
		else
		{
			encoded.QU(40 * oid[0] + oid[1]);
			index += 2;
		}
		while (index < count)
		{
			component = (uint)oid[index++];
			if ((0 <= component) && (component < 127))
			{
				encoded.QU(component);
			}
			else
			{
				mask = 127;
				shift = 0;
				probe = 127;
				probeShift = 0;
				// Finds the highest non-zero 7-bit group by probing shifts 0, 7, 14, 21 and 28.
				// The probe becomes 0 once it is shifted out of 32 bits, which ends the loop.
				while (probe != 0)
				{
					if ((component & probe) != 0)
					{
						mask = probe;
						shift = probeShift;
					}
					probe <<= 7;
					probeShift += 7;
				}
				while (mask != 127)
				{
					// The top group at shift 28 holds only four bits, so its mask shifted down by
					// 7 is only four bits wide. It is widened here to the full group at shift 21.
					if (mask == 31457280)
					{
						mask = 266338304;
					}
					encoded.QU(((component & mask)) >> shift | 128);
					mask >>= 7;
					shift -= 7;
				}
				encoded.QU(component & mask);
			}
		}
		var content = encoded.H();
		try
		{
			WriteHeader(output, tag, content.Length);
			output.QU(content);
		}
		catch (IOException ex)
		{
			throw new BleException(ex);
		}
	}
	/// <summary>
	/// Appends a finished child writer. Its output is wrapped in a definite-length header with the
	/// child's writeTag, or copied bare when the child has no tag.
	/// </summary>
	internal void WriteChild(BerBuffer child)
	{
		try
		{
			if (child.writeTag != 0)
			{
				WriteHeader(output, child.writeTag, (int)child.output.S());
			}
			output.QU(child.output.H());
		}
		catch (IOException ex)
		{
			throw new BleException(ex);
		}
	}
	private static void WriteHeader(ByteSink sink, int tag, int length)
	{
		sink.QU(tag);
		WriteLengthBytes(sink, length);
	}
	/// <summary>
	/// Used when the content length is not known in advance; GetEncodedChunk appends the matching
	/// end-of-contents pair.
	/// </summary>
	private static void WriteIndefiniteHeader(ByteSink sink, int tag)
	{
		// form and class is literal
		sink.QU(tag);
		// indefinite length
		sink.QU(128);
	}
	private static void WriteLengthBytes(ByteSink sink, int length)
	{
		// short length
		if (length < 128)
		{
			sink.QU(length);
			return;
		}
		// Long form: count the significant bytes, then write 0x80 plus that count, followed by the
		// bytes big-endian. For example, 300 gives 82 01 2C.
		var byteCount = 0;
		for (var i = 0; i < 4; i++)
			if (length >> 8 * i != 0)
				byteCount = i + 1;
		sink.QU(byteCount | 128);
		for (var i = byteCount; i > 0; i--)
			sink.QU((uint)((length >> 8 * (i - 1)) & 255));
	}
	internal void SetAllowDefiniteLength(bool allow)
	{
		AllowDefiniteLength = allow;
	}
	internal byte[] GetEncodedBytes()
	{
		var chunk = GetEncodedChunk();
		return chunk.Bytes;
	}
	/// <summary>
	/// Produces this writer's final bytes. With a writeTag the output is wrapped: in indefinite
	/// length when a nested chunk recorded an offset or definite length is disallowed, in definite
	/// length otherwise. Without a writeTag the bytes pass through with ContentOffset unchanged,
	/// for the receiving writer to rebase in WriteChunk.
	/// </summary>
	internal BerChunk GetEncodedChunk()
	{
		var chunk = new BerChunk();
		if (writeTag != 0)
		{
			var encoded = new ByteSink();
			try
			{
				if (ContentOffset > 0 || !AllowDefiniteLength)
				{
					WriteIndefiniteHeader(encoded, writeTag);
					// The 2 accounts for the tag and 0x80 header bytes now in front of the
					// content. Because the offset is at least 2, the end-of-contents pair below is
					// always added in the indefinite case.
					chunk.Offset = ContentOffset + 2;
				}
				else
				{
					WriteHeader(encoded, writeTag, (int)output.S());
				}
				encoded.QU(output.H());
				if (chunk.Offset != 0)
				{
					encoded.QU(new byte[2]);
				}
				chunk.Bytes = encoded.H();
			}
			catch (IOException ex)
			{
				throw new BleException(ex);
			}
		}
		else
		{
			chunk.Bytes = output.H();
			chunk.Offset = ContentOffset;
		}
		return chunk;
	}
	public static bool IsWellFormed(byte[] data)
	{
		return CheckWellFormed(data, false);
	}
	/// <summary>
	/// True when data holds one complete element starting at offset 0 and ending exactly at the end
	/// of data. With allowTrailing, bytes after that element are allowed.
	/// </summary>
	public static bool CheckWellFormed(byte[] data, bool allowTrailing)
	{
		var start = 0;
		var length = data.Length;
		var tag = new int[1];
		var contentStart = new int[1];
		var contentEnd = new int[1];
		var elementStart = new int[1];
		var elementEnd = new int[1];
		if (!ScanElement(data, start, length, tag, contentStart, contentEnd, elementStart, elementEnd))
			return false;
		if (allowTrailing)
			return elementStart[0] == start && !(elementEnd[0] > length);
		else
			return elementStart[0] == start && elementEnd[0] == length;
	}
	/// <summary>
	/// Locates one element within data[start, end) and reports the tag, content range and element
	/// range through one-slot arrays, returning false instead of throwing. A 00 00 pair is a
	/// complete two-byte element. Indefinite constructed content ends at the first child that is
	/// exactly 00 00. Indefinite primitive content ends at the first pair of bytes that are zero
	/// apart from bit 0x20.
	/// </summary>
	private static bool ScanElement(byte[] data, int start, int end, int[] tag, int[] contentStart, int[] contentEnd, int[] elementStart, int[] elementEnd)
	{
		var index = start;
		var length = 0;
		var indefinite = false;
		// Fewer than two bytes cannot hold a header.
		if (end - start < 2) return false;
		elementStart[0] = index;
		tag[0] = data[index++] & 255;
		var lengthByte = data[index++] & 255;
		if (tag[0] == 0 && lengthByte == 0)
		{
			contentStart[0] = index;
			contentEnd[0] = index;
			elementEnd[0] = index;
			return true;
		}
		if ((lengthByte & 128) > 0)
		{
			lengthByte = (ushort)(lengthByte & (-129));
			// Long-form lengths of more than four bytes are refused, matching ReadLength.
			if (lengthByte > 4) return false;
			if (lengthByte == 0) indefinite = true;
			else
			{
				if (index + lengthByte > end) return false;
				for (var i = 0; i < lengthByte; i++)
				{
					length = (length << 8) | data[index++] & 255;
				}
			}
		}
		else
		{
			length = lengthByte;
		}
		if (length < 0) return false;
		contentStart[0] = index;
		if (indefinite)
		{
			if ((tag[0] & 32) == 32)
			{
				var childTag = new int[1];
				var childContentStart = new int[1];
				var childContentEnd = new int[1];
				var childStart = new int[1];
				var childEnd = new int[1];
				{
					var position = index;
					var limit = end;
					while (position < limit)
					{
						if (ScanElement(data, position, limit, childTag, childContentStart, childContentEnd, childStart, childEnd))
						{
							if (childTag[0] != 0 || childEnd[0] - childStart[0] != 2)
							{
								position = childEnd[0];
								continue;
							}
							contentEnd[0] = childEnd[0] - 2;
							elementEnd[0] = childEnd[0];
							return true;
						}
						break;
					}
				}
				return false;
			}
			{
				var scan = index;
				while (scan < end - 1)
				{
					var first = data[scan];
					var second = data[scan + 1];
					if (((first & (-33)) == 0) && ((second & (-33)) == 0))
					{
						contentEnd[0] = scan;
						elementEnd[0] = scan + 2;
						return true;
					}
					else
					{
						scan++;
						continue;
					}
				}
			}
			return false;
		}
		if (index + length > end)
		{
			return false;
		}
		contentEnd[0] = index + length;
		elementEnd[0] = index + length;
		return true;
	}
	/// <summary>
	/// Splits the element at Position into children. The element must end exactly at DataLimit,
	/// else error 446. For a constructed tag (bit 0x20), each direct child becomes a new buffer
	/// holding a copy of its complete encoding, with Tag already set, ready for its own
	/// ParseElements.
	/// </summary>
	public void ParseElements()
	{
		var tag = new int[1];
		var contentStart = new int[1];
		var contentEnd = new int[1];
		var elementStart = new int[1];
		var elementEnd = new int[1];
		if (!LocateElement(Position, DataLimit, tag, contentStart, contentEnd, elementStart, elementEnd))
			throw new BleException(446, "No more data.");
		if (elementEnd[0] != DataLimit) throw new BleException(446, "Too much data.");
		this.Tag = tag[0];
		if ((this.Tag & 32) == 32)
		{
			this.children = new ObjectList();
			{
				var position = contentStart[0];
				var limit = contentEnd[0];
				while (position < limit)
				{
					if (!LocateElement(position, limit, tag, contentStart, contentEnd, elementStart, elementEnd))
						throw new BleException(446, "No more data.");
					var child = new BerBuffer(DataUtil.u(this.Data, elementStart[0], elementEnd[0] - elementStart[0]));
					child.Tag = tag[0];
					children.Add(child);
					position = elementEnd[0];
				}
			}
		}
	}
	// ASN.1 parser
	public void ParseAll()
	{
		// Parses this level, then each child recursively, so the whole tree is split before any
		// lookup.
		ParseElements();
		for (var i = 0; i < GetChildCount(); i++)
			GetChild(i).ParseAll();
	}
	public int GetChildCount()
	{
		if (children == null)
			return 0;
		else
			return (int)(children.Count);
	}
	public BerBuffer GetChild(int index)
	{
		return (BerBuffer)(children[index]);
	}
	/// <summary>
	/// Returns the first direct child with the given tag, or null. Before ParseElements has run
	/// there are no children, so the result is null.
	/// </summary>
	public BerBuffer FindChildByTag(int tag)
	{
		for (var i = 0; i < GetChildCount(); i++)
		{
			if (GetChild(i).GetTag() == tag) return GetChild(i);
		}
		return null;
	}
	/// <summary>
	/// Does the same scan as ScanElement over this buffer's Data. It differs in that a length field
	/// longer than four bytes, or a negative length, throws error 446 instead of returning false.
	/// </summary>
	private bool LocateElement(int start, int end, int[] tag, int[] contentStart, int[] contentEnd, int[] elementStart, int[] elementEnd)
	{
		var index = start;
		var length = 0;
		var indefinite = false;
		elementStart[0] = index;
		tag[0] = Data[index++] & 255;
		var lengthByte = Data[index++] & 255;
		if (tag[0] == 0 && lengthByte == 0)
		{
			contentStart[0] = index;
			contentEnd[0] = index;
			elementEnd[0] = index;
			return true;
		}
		if ((lengthByte & 128) > 0)
		{
			lengthByte = (byte)(lengthByte & (-129));
			if (lengthByte > 4) throw new BleException(446, "Error decoding.");
			if (lengthByte == 0) indefinite = true;
			else
			{
				for (var i = 0; i < lengthByte; i++)
				{
					length = length << 8 | (Data[index++] & 255);
				}
			}
		}
		else
		{
			length = lengthByte;
		}
		if (length < 0) throw new BleException(446, "Error decoding.");
		contentStart[0] = index;
		if (indefinite)
		{
			if ((tag[0] & 32) == 32)
			{
				var childTag = new int[1];
				var childContentStart = new int[1];
				var childContentEnd = new int[1];
				var childStart = new int[1];
				var childEnd = new int[1];
				{
					var position = index;
					var limit = end;
					while (position < limit)
					{
						if (LocateElement(position, limit, childTag, childContentStart, childContentEnd, childStart, childEnd))
						{
							if (childTag[0] != 0 || childEnd[0] - childStart[0] != 2)
							{
								position = childEnd[0];
								continue;
							}
							contentEnd[0] = childEnd[0] - 2;
							elementEnd[0] = childEnd[0];
							return true;
						}
						break;
					}
				}
				return false;
			}
			{
				var scan = index;
				while (scan < end - 1)
				{
					var first = Data[scan];
					var second = Data[scan + 1];
					if (((first & (-33)) == 0) && ((second & (-33)) == 0))
					{
						contentEnd[0] = scan;
						elementEnd[0] = scan + 2;
						return true;
					}
					else
					{
						scan++;
						continue;
					}
				}
			}
			return false;
		}
		if (index + length > end)
		{
			return false;
		}
		contentEnd[0] = index + length;
		elementEnd[0] = index + length;
		return true;
	}

	// Generates asn1 tag
	public void BeginContext(int tag)
	{
		// Records where the header starts and writes the tag with a 0x80 placeholder length byte.
		// CloseContext later either keeps it as indefinite length or overwrites it.
		PushContext((int)(output.S()));
		try
		{
			output.QU(new byte[] { (byte)tag, (byte)128 });
		}
		catch (Exception ex)
		{
			throw new BleException(ex);
		}
	}
	public void EndContext()
	{
		CloseContext(false);
	}
	/// <summary>
	/// Closes the most recent BeginContext. With useEndMarker, the 0x80 placeholder stays as
	/// indefinite length and 00 00 is appended. Otherwise the content length is patched in: below
	/// 128 it replaces the placeholder. Above that, the placeholder becomes 0x80 plus a byte count,
	/// and the big-endian length is inserted after it, so 300 bytes become 82 01 2C. Inner contexts
	/// close first, and the offsets still on the stack lie before the insertion, so they stay
	/// valid.
	/// </summary>
	public void CloseContext(bool useEndMarker)
	{
		var headerStart = PopContext();
		if (useEndMarker)
		{
			try
			{
				output.QU(new byte[] { 0, 0 });
			}
			catch (Exception ex)
			{
				throw new BleException(ex);
			}
			return;
		}
		var contentStart = headerStart + 2;
		var totalLength = (int)output.S();
		var contentLength = totalLength - contentStart;
		var encoded = output.H();
		if (contentLength < 128)
		{
			encoded[headerStart + 1] = (byte)contentLength;
		}
		else
		{
			var lengthBytes = new byte[4];
			var byteCount = 0;
			var remaining = contentLength;
			while (remaining > 0)
			{
				lengthBytes[3 - byteCount] = (byte)(remaining & 0xFF);
				remaining >>= 8;
				byteCount++;
			}
			encoded[headerStart + 1] = (byte)(byteCount | 128);
			var expanded = new byte[encoded.Length + byteCount];
			BufferUtil.H(encoded, 0, expanded, 0, headerStart + 2);
			BufferUtil.H(lengthBytes, 4 - byteCount, expanded, headerStart + 2, byteCount);
			BufferUtil.H(encoded, headerStart + 2, expanded, headerStart + 2 + byteCount, encoded.Length - headerStart - 2);
			encoded = expanded;
		}
		output.Y();
		try
		{
			output.QU(encoded);
		}
		catch (Exception ex)
		{
			throw new BleException(ex);
		}
	}
	public void BeginSequence()
	{
		BeginContext(48);
	}
	public void EndSequence()
	{
		EndSequenceWith(false);
	}
	public void EndSequenceWith(bool useEndMarker)
	{
		CloseContext(useEndMarker);
	}
	private void PushContext(int offset)
	{
		contextStack.Add(offset);
	}
	/// <summary>
	/// An unmatched close, with nothing on the stack, fails with error 445.
	/// </summary>
	private int PopContext()
	{
		if (!(contextStack.Count > 0))
			throw new BleException(445, "Asn encoding error.");
		var offset = (int)(ListExtensions.q(contextStack));
		contextStack.RemoveAt(contextStack.Count - 1);
		return offset;
	}
}
/// <summary>
/// Encoded bytes plus the content offset passed between nested writers. A non-zero Offset makes the
/// receiving writer use indefinite length.
/// </summary>
internal sealed class BerChunk
{
	internal byte[] Bytes;
	internal int Offset = 0;
}
}
