/*
 * Checks the byte-list and byte-array extension methods of Core.Extensions with xUnit facts. The
 * facts cover words and double words written and read back in little-endian order, windows-1250
 * text with and without a zero terminator, and splitting an array into fixed-size chunks. The
 * reads that take the index by ref are checked for how far they move it.
 */
using System.Collections.Generic;
using System.Linq;
using Core.Extensions;
using Xunit;

namespace CoreExtensions.Tests
{
	public class CollectionExtensionsTests
	{
		[Fact]
		public void WordsAndDoubleWordsAreWrittenAndReadLittleEndian()
		{
			var record = new List<byte>();
			record.AddWord(0x1234);
			record.AddDWord(0x12345678);
			record.AddWord(-2);
			var data = record.ToArray();

			Assert.Equal(new byte[] { 0x34, 0x12, 0x78, 0x56, 0x34, 0x12, 0xFE, 0xFF }, data);
			var index = 0;
			Assert.Equal(0x1234, data.GetWord(ref index));
			Assert.Equal(0x12345678, data.GetDWord(ref index));
			Assert.Equal(6, index);
			Assert.Equal(-2, data.GetWord(index));
			// Reading a double word at 0 takes the bytes 34 12 78 56, so the value is 0x56781234,
			// which is neither of the written values.
			Assert.Equal(0x56781234, data.GetDWord(0));
		}

		[Fact]
		public void PolishTextGoesToSingleBytesAndBack()
		{
			var record = new List<byte>();
			record.AddText("Łąka źróbek");
			record.Add(0);
			record.AddText("ĄĆĘŃÓŚŻ");
			var data = record.ToArray();

			Assert.Equal(new byte[] { 0xA3, 0xB9, 0x6B, 0x61, 0x20, 0x9F }, data.Take(6).ToArray());
			Assert.Equal(19, data.Length);
			var index = 0;
			Assert.Equal("Łąka źróbek", data.GetAsciiZ(ref index));
			// Index 12 is the 11 characters plus the zero terminator that was read.
			Assert.Equal(12, index);
			Assert.Equal("ĄĆĘŃÓŚŻ", data.GetText(ref index, 7));
			Assert.Equal(19, index);
		}

		[Fact]
		public void GetAsciiZWithoutTerminatorReturnsEmptyAndKeepsIndex()
		{
			var data = new byte[] { 0x41, 0x00, 0x42, 0x43 };
			var index = 2;

			Assert.Equal("", data.GetAsciiZ(ref index));
			Assert.Equal(2, index);
		}

		[Fact]
		public void GetTextWithIndexTrimsZeroPaddingButAdvancesByFullLength()
		{
			var data = new byte[] { 0x6B, 0xB3, 0x00, 0x00, 0x41 };
			var index = 0;

			Assert.Equal("kł", data.GetText(ref index, 4));
			Assert.Equal(4, index);
			// Without a ref index, the zero padding stays in the string.
			Assert.Equal("kł\0\0", data.GetText(0, 4));
		}

		[Fact]
		public void SplitKeepsShortLastChunk()
		{
			var chunks = Enumerable.Range(1, 10).ToArray().Split(4).Select(c => c.ToArray()).ToList();

			Assert.Equal(new[] { 4, 4, 2 }, chunks.Select(c => c.Length));
			Assert.Equal(new[] { 9, 10 }, chunks[2]);
		}
	}
}
