/*
 * Splits integers into single bytes and joins bytes back into integers, high byte first.
 */
using System;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Splits numbers into the bytes the meter's Atmel firmware sends and joins them again, most significant byte first.
    /// </summary>
    public class EEPROMhelper
    {
        public static byte ATMEL_HI(short value)
        {
            // For 0x1234 this gives 0x12; the mask keeps one byte even when a negative value
            // shifts in sign bits.
            return (byte)((value >> 8) & 0xff);
        }

        public static byte ATMEL_LOW(short value)
        {
            return (byte)(value & 0xff);
        }

        public static int ATMEL_INT(byte hi, byte low)
        {
            // For example, hi 0x12 and low 0x34 give 0x1234.
            return (hi << 8) | low;
        }

        public static long ATMEL_LONG(byte highest, byte nexthighest, byte secondlowest, byte lowest)
        {
            // Each byte is widened to long before shifting, so a highest byte of 0x80 yields
            // 0x80000000 as a positive number.
            return ((long)highest << 24) | ((long)nexthighest << 16) | ((long)secondlowest << 8) | lowest;
        }

        public static byte ATMEL_32NEXTHIGHEST(int value)
        {
            return (byte)((value >> 16) & 0xff);
        }

        public static byte ATMEL_32SECONDLOWEST(int value)
        {
            return (byte)((value >> 8) & 0xff);
        }

        public static byte ATMEL_32LOWEST(int value)
        {
            return (byte)(value & 0xff);
        }
    }
}
