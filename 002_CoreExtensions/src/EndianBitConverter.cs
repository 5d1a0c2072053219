namespace Core.Extensions
{
	/// <summary>
	/// Writes and reads words and double words in one byte order (<see cref="Endianness"/>),
	/// whatever the machine's own byte order.
	/// </summary>
	public sealed class EndianBitConverter
	{
		/// <summary>
		/// <see cref="Endianness.LittleEndian"/>: the lowest byte comes first.
		/// </summary>
		public static readonly EndianBitConverter Little = new EndianBitConverter();

		private EndianBitConverter()
		{
		}

		public void CopyBytes(short value, byte[] buffer, int index)
		{
			CopyBytes(value, 2, buffer, index);
		}

		public void CopyBytes(int value, byte[] buffer, int index)
		{
			CopyBytes(value, 4, buffer, index);
		}

		public short ToInt16(byte[] value, int startIndex)
		{
			return (short)FromBytes(value, startIndex, 2);
		}

		public int ToInt32(byte[] value, int startIndex)
		{
			return FromBytes(value, startIndex, 4);
		}

		private static void CopyBytes(int value, int bytes, byte[] buffer, int index)
		{
			for (var i = 0; i < bytes; i++)
				buffer[index + i] = (byte)(value >> (8 * i));
		}

		private static int FromBytes(byte[] buffer, int startIndex, int bytes)
		{
			var result = 0;
			for (var i = bytes - 1; i >= 0; i--)
				result = (result << 8) | buffer[startIndex + i];
			return result;
		}
	}
}
