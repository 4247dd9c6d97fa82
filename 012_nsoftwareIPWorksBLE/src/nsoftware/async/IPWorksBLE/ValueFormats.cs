/*
 * Enumerates value formats with implicit values counting up from 0 at vfUndefined, so inserting or
 * reordering a member renumbers every member after it.
 */
using nsoftware.IPWorksBLE.Cryptography;
using System.Runtime.CompilerServices;
namespace nsoftware.@async.IPWorksBLE
{
   public enum ValueFormats
   {
      vfUndefined,
      vfBoolean,
      vf2Bit,
      vfNibble,
      vfUInt8,
      vfUInt12,
      vfUInt16,
      vfUInt24,
      vfUInt32,
      vfUInt48,
      vfUInt64,
      vfUInt128,
      vfSInt8,
      vfSInt12,
      vfSInt16,
      vfSInt24,
      vfSInt32,
      vfSInt48,
      vfSInt64,
      vfSInt128,
      vfFloat32,
      vfFloat64,
      vfSFloat,
      vfFloat,
      vfDUInt16,
      vfUtf8Str,
      vfUtf16Str,
      vfStruct
   }
}
