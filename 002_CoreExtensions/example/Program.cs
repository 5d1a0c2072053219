using System;
using System.Collections.Generic;
using System.Linq;
using Core.Extensions;

namespace CoreExtensionsExample
{
	/// <summary>
	/// Builds a record of a word, a double word and a zero-terminated text from the command line,
	/// prints its bytes, reads it back and splits it into chunks of 8 bytes.
	/// Usage: CoreExtensionsExample.exe text number
	/// </summary>
	internal static class Program
	{
		private static int Main(string[] args)
		{
			Console.OutputEncoding = new System.Text.UTF8Encoding(false);
			if (args.Length != 2 || !int.TryParse(args[1], out var number))
			{
				Console.WriteLine("Użycie: CoreExtensionsExample.exe <tekst> <liczba>");
				return 1;
			}

			var record = new List<byte>();
			record.AddWord((short)number);
			record.AddDWord(number);
			record.AddText(args[0]);
			record.Add(0);
			var data = record.ToArray();
			Console.WriteLine("Rekord: " + BitConverter.ToString(data));

			var index = 0;
			Console.WriteLine("Word: " + data.GetWord(ref index));
			Console.WriteLine("DWord: " + data.GetDWord(ref index));
			var textIndex = index;
			Console.WriteLine("AsciiZ: " + data.GetAsciiZ(ref index));
			Console.WriteLine("Text: " + data.GetText(ref textIndex, data.Length - textIndex));

			foreach (var chunk in data.Split(8))
				Console.WriteLine("Część: " + BitConverter.ToString(chunk.ToArray()));
			return 0;
		}
	}
}
