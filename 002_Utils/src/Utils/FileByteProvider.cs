using System;
using System.IO;

namespace Utils
{
	/// <summary>
	/// The bytes of a file, read as they are asked for (the file may be large, and another
	/// program may be writing it). Dispose closes the file.
	/// </summary>
	public class FileByteProvider : IDisposable
	{
		readonly FileStream stream;

		public string FilePath { get; }

		public FileByteProvider(string filePath)
		{
			FilePath = filePath;
			stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete);
		}

		public long Length => stream.Length;

		/// <summary>Up to count bytes from offset into buffer; how many there were (fewer at the end of the file, 0 past it).</summary>
		public int Read(long offset, byte[] buffer, int count)
		{
			if (offset < 0 || offset >= stream.Length)
				return 0;
			stream.Position = offset;
			int total = 0;
			while (total < count)
			{
				int n = stream.Read(buffer, total, count - total);
				if (n == 0)
					break;
				total += n;
			}
			return total;
		}

		public void Dispose()
		{
			stream.Dispose();
		}
	}
}
