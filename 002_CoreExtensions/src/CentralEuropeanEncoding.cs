using System.Text;

namespace Core.Extensions
{
	/// <summary>
	/// Text in the Central European code page, windows-1250: one byte for each character,
	/// Polish letters included.
	/// </summary>
	public class CentralEuropeanEncoding
	{
		private readonly Encoding _codePage = Encoding.GetEncoding(1250);

		public byte[] GetBytes(string text)
		{
			return _codePage.GetBytes(text);
		}

		public string GetString(byte[] bytes, int index, int count)
		{
			return _codePage.GetString(bytes, index, count);
		}
	}
}
