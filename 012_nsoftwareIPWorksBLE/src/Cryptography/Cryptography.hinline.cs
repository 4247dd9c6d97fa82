/*
 * Appends bytes to a growing array and reads them back through one shared position, Cursor, while
 * Count holds how many bytes are valid. Integers of a given byte width go through an IntegerCodec,
 * which CreateCodec supplies as a DefaultIntegerCodec. A length-prefixed block is a 4-byte count
 * followed by the bytes. Writes advance Cursor and Count together, so Cursor must be moved back
 * before data just written can be read.
 */
using System;
using System.Runtime.CompilerServices;
using nsoftware.IPWorksBLE;

namespace nsoftware.IPWorksBLE.Cryptography {
internal sealed class PacketBuffer {
	public void WriteByteAt(int i, byte value) {
		Buffer[i] = value;
	}
	public int GetLength() {
		return Count;
	}
	public void CopyOut(int i, int j, byte[] data, int offset) {
		// The length is clamped to the bytes present from i and to the room left in data after
		// offset. Count 10, i 6, j 8 and 3 bytes of room copy 3 bytes; Cursor does not move.
		j = Math.Min((int)(Count - i), (int)j);
		j = Math.Min((int)(data.Length - offset), (int)j);
		Array.Copy(Buffer, i, data, offset, j);
	}
	protected internal byte[] Buffer = ComponentBase.gl;
	protected internal int Count = 0;
	public void Reset() {
		Buffer = ComponentBase.gl;
		Cursor = Count = 0;
	}
	public Byte[] ToArray() {
		// An exactly full array is returned itself, so the caller shares it with this buffer.
		if (Count == Buffer.Length) {
			return Buffer;
		}
		else {
			return ByteUtils.U(Buffer, 0, Count);
		}
	}
	protected internal IntegerCodec Codec = null;
	protected internal int Cursor = 0;
	protected internal void EnsureCapacity(int i) {
		// newHold is how far a write of i bytes at Cursor would run past the array's end, and only
		// the first Cursor bytes are copied over. With length 10, Cursor 8 and i 6, the shortfall
		// is 4. The new size is then 14 + 7 = 21 in exponential mode, or 14 otherwise.
		int newHold = Cursor + i - Buffer.Length;
		if (newHold > 0) {
			if (GrowExponentially) {
				byte[] newBuffer = new byte[Buffer.Length + (int)newHold + ((Buffer.Length + (int)newHold)/2)];
				Array.Copy(Buffer, 0, newBuffer, 0, Cursor);
				Buffer = newBuffer;
			}
			else {
				byte[] newBuffer = new byte[Buffer.Length + (int)newHold];
				Array.Copy(Buffer, 0, newBuffer, 0, Cursor);
				Buffer = newBuffer;
			}
		}
	}
	internal PacketBuffer() {
		Codec = CreateCodec();
	}
	protected internal IntegerCodec CreateCodec() {
		return new DefaultIntegerCodec();
	}
	public void WriteAll(byte[] data) {
		WriteBytes(data, 0, data.Length);
	}
	public void WriteBytes(byte[] data, int offset, int i) {
		EnsureCapacity(i);
		Array.Copy(data, offset, Buffer, Cursor, i);
		Cursor += i;
		Count += i;
	}
	public void WriteByteValue(int x) {
		WriteByte((byte)x);
	}
	public void WriteByte(byte x) {
		EnsureCapacity(1);
		Buffer[Cursor++] = x;
		Count++;
	}
	public void WriteInt32(int x) {
		WriteInteger(x, 4);
	}
	private void WriteInteger(long x, int i) {
		EnsureCapacity((int)i);
		Codec.WriteInteger(x, Buffer, Cursor, i);
		Cursor += i;
		Count += i;
	}
	public void WriteLengthPrefixed(byte[] data) {
		WriteBlock(data, 0, data.Length);
	}
	public void WriteBlock(byte[] data, int offset, int i) {
		// Room for the 4-byte prefix and the data is reserved at once, so the two writes below
		// need no further growth.
		EnsureCapacity((int)i + 4);
		WriteInt32((int)i);
		WriteBytes(data, offset, (int)i);
	}
	protected internal void CheckAvailable(int i) {
		// ReadBytes and ReadInteger fail here when fewer than i bytes remain past Cursor. ReadInto
		// instead returns fewer bytes.
		if ((int)(Cursor + i) > (int)Count) {
			throw new NativeException(0, "Packet too short.");
		}
	}
	public int ReadInto(byte[] data, int offset, int i) {
		// The count is clamped to the bytes left between Cursor and Count; the clamped count is
		// returned.
		i = Math.Min((int)(Count - Cursor), (int)i);
		Array.Copy(Buffer, Cursor, data, offset, i);
		Cursor += i;
		return i;
	}
	public byte[] ReadBytes(int i) {
		CheckAvailable(i);
		byte[] x = new byte[(int)i];
		this.ReadInto(x, 0, i);
		return x;
	}
	public long ReadInteger(int i) {
		CheckAvailable(i);
		long x = (long)Codec.ReadInteger(Buffer, Cursor, i);
		Cursor += i;
		return x;
	}
	public int ReadInt32() {
		return (int)ReadInteger(4);
	}
	public byte[] ReadLengthPrefixed() {
		return ReadBytes((int)ReadInt32());
	}
	public byte[] ReadBitField() {
		// The 32-bit value counts bits, rounded up to whole bytes: 9 bits read 2 bytes, and 16
		// bits also read 2.
		return ReadBytes((int)((ReadInt32() + 7) / 8));
	}
	protected internal bool GrowExponentially = false;
}
internal abstract class IntegerCodec {
	public abstract void WriteInteger(long x, byte[] data, int offset, int i);
	public abstract long ReadInteger(byte[] data, int offset, int i);
}
internal sealed class DefaultIntegerCodec: IntegerCodec {
	public override void WriteInteger(long x, byte[] data, int offset, int i) {
		ByteUtils.l(x, data, offset, i);
	}
	public override long ReadInteger(byte[] data, int offset, int i) {
		return ByteUtils.i(data, offset, i);
	}
}
}
