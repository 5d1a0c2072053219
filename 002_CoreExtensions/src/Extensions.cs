/*
 * Extension methods that build and parse byte buffers: writers append words, dwords and encoded
 * text to a List<byte> through EndianBitConverter.Little, and readers pull the same values back
 * out of a byte[]. The ref-index readers advance the cursor past what they read, so a parser can
 * call them in sequence over one record. The plain-index overloads leave position tracking to the
 * caller. All text goes through one shared CentralEuropeanEncoding instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Core.Extensions
{
	public enum Endianness
	{
		LittleEndian
	}

	public static class CollectionExtensions
	{
		static readonly CentralEuropeanEncoding CentralEuropeanEncoding = new CentralEuropeanEncoding();

		public static IEnumerable<IEnumerable<T>> Split<T>(this T[] array, int size)
		{
			// Float division rounds the chunk count up: 5 items with size 2 give 2.5, so i runs 0,
			// 1, 2 and the last chunk holds one item.
			for (var i = 0; i < (float)array.Length / size; i++)
			{
				yield return array.Skip(i * size).Take(size);
			}
		}
		public static void AddWord(this List<byte> data, short value)
		{
			byte[] tmp = new byte[2];
			EndianBitConverter.Little.CopyBytes(value, tmp, 0);
			data.AddRange(tmp);
		}

		public static void AddDWord(this List<byte> data, int value)
		{
			byte[] tmp = new byte[4];
			EndianBitConverter.Little.CopyBytes(value, tmp, 0);
			data.AddRange(tmp);
		}

		public static short GetWord(this byte[] data, int index)
		{
			return EndianBitConverter.Little.ToInt16(data, index);
		}
		
		public static short GetWord(this byte[] data, ref int index)
		{
			short tempword = EndianBitConverter.Little.ToInt16(data, index);
			index += 2;
			return tempword;
		}

		public static int GetDWord(this byte[] data, int index)
		{
			return EndianBitConverter.Little.ToInt32(data, index);
		}

		public static int GetDWord(this byte[] data, ref int index)
		{
			int tempdword = EndianBitConverter.Little.ToInt32(data, index);
			index += 4;
			return tempdword;
		}

		public static byte[] GetBytes(this byte[] data, ref int index, int length)
		{
			byte[] newBytes = new byte[length];
			Array.Copy(data, index, newBytes, 0, length);
			index += length;
			return newBytes;
		}

		public static string GetAsciiZ(this byte[] data, ref int index)
		{
			int nextNil = Array.IndexOf(data, (byte)0x00, index);

			// With no zero byte at or after index, the result is empty and index is left
			// unchanged.
			if (nextNil == -1)
				return string.Empty;
			int len = nextNil - index;
			string res = CentralEuropeanEncoding.GetString(data, index, len);
			// The extra 1 moves index past the zero terminator, so the next read starts on the
			// following field.
			index += len + 1;

			return res;
		}

		public static void AddText(this List<byte> data, string message)
		{
			var encoded = CentralEuropeanEncoding.GetBytes(message);
			data.AddRange(encoded);
		}

		public static string GetText(this byte[] data, ref int index, int length)
		{
			string value = CentralEuropeanEncoding.GetString(data, index, length);
			index += length;
			// Only this cursor overload strips trailing zero padding; the fixed-index GetText
			// returns the decoded string as is.
			return value.TrimEnd('\0');
		}

		public static string GetText(this byte[] data, int index, int length)
		{
			return CentralEuropeanEncoding.GetString(data, index, length);
		}

		public static void CopyFrom(this byte[] destination, byte[] source, int index)
		{
			// Writes all of source into destination starting at index, so destination needs room
			// for source.Length bytes from there.
			Array.Copy(source, 0, destination, index, source.Length);
		}
	}
}
