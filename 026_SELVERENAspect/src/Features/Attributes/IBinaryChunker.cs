using System;

namespace SELVEREN.Aspect.Features.Attributes
{
	/// <summary>
	/// Reads a binary resource in chunks in order to prevent OutOfMemoryException.
	/// </summary>
	public interface IBinaryChunker : IDisposable
	{
		/// <summary>
		/// Fills a buffer with the next chunk of data.
		/// </summary>
		/// <param name="buffer">the buffer to fill</param>
		/// <returns>the number of bytes read to fill the buffer</returns>
		int FillNextChunk(byte[] buffer);
	}
}
