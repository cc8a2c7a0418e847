/*
 * Reads big-endian numbers from byte arrays. On a little-endian machine each method copies just
 * the needed bytes, reversed, into a fresh array and passes it to BitConverter at index 0. On a
 * big-endian machine it reads the input array in place.
 */
using System;

namespace iExplorer.mbdbdump {
	class BigEndianBitConverter {
		/// <summary>
		/// Returns a new array of count bytes holding inArray from offset onward, back to front,
		/// and leaves the input unchanged. For example, bytes 01 02 become 02 01, so ToUInt16
		/// yields 0x0102 = 258.
		/// </summary>
		private static byte[] ReverseBytes(byte[] inArray, int offset, int count) {
			int highCtr = count;
			byte[] temp = new byte[count];
			for (int i = offset; i < offset + count; i++)
				temp[--highCtr] = inArray[i];

			return temp;
		}
		public static Int16 ToInt16(byte[] value, int startIndex) {
			if (BitConverter.IsLittleEndian)
				return BitConverter.ToInt16(ReverseBytes(value, startIndex, 2), 0);
			else
				return BitConverter.ToInt16(value, startIndex);
		}

		public static UInt16 ToUInt16(byte[] value, int startIndex) {
			if (BitConverter.IsLittleEndian)
				return BitConverter.ToUInt16(ReverseBytes(value, startIndex, 2), 0);
			else
				return BitConverter.ToUInt16(value, startIndex);
		}

		public static Int32 ToInt32(byte[] value, int startIndex) {
			if (BitConverter.IsLittleEndian)
				return BitConverter.ToInt32(ReverseBytes(value, startIndex, 4), 0);
			else
				return BitConverter.ToInt32(value, startIndex);
		}

		public static UInt32 ToUInt32(byte[] value, int startIndex) {
			if (BitConverter.IsLittleEndian)
				return BitConverter.ToUInt32(ReverseBytes(value, startIndex, 4), 0);
			else
				return BitConverter.ToUInt32(value, startIndex);
		}

		public static Int64 ToInt64(byte[] value, int startIndex) {
			if (BitConverter.IsLittleEndian)
				return BitConverter.ToInt64(ReverseBytes(value, startIndex, 8), 0);
			else
				return BitConverter.ToInt64(value, startIndex);
		}

		/// <summary>
		/// The four bytes are reversed like the integers, so they are read as a big-endian IEEE 754
		/// single.
		/// </summary>
		public static float ToFloat32(byte[] value, int startIndex) {
			if (BitConverter.IsLittleEndian)
				return BitConverter.ToSingle(ReverseBytes(value, startIndex, 4), 0);
			else
				return BitConverter.ToSingle(value, startIndex);
		}

		public static double ToFloat64(byte[] value, int startIndex) {
			if (BitConverter.IsLittleEndian)
				return BitConverter.ToDouble(ReverseBytes(value, startIndex, 8), 0);
			else
				return BitConverter.ToDouble(value, startIndex);
		}
	}
}
