using System;

namespace SELVEREN.Aspect
{
	/// <summary>
	/// A class to make reserved guids easily accessible.
	/// </summary>
	public static class ReservedGuids
	{
		/// <summary>
		/// The base handheld PartsCatalog.
		/// </summary>
		public static Guid HandheldPartsCatalog
		{
			get
			{
				// A new Guid is built on each read; comparison is by value, so this does not
				// affect IsReserved.
				return new Guid(
					0x00000000,
					0x0000,
					0x0000,
					0x00,
					0x00,
					0x00,
					0x00,
					0x00,
					0x00,
					0x00,
					0x01
					);
			}
		}

		/// <summary>
		/// Returns true if the provided guid is a reserved guid for the framework.
		/// </summary>
		/// <param name="guid">The guid to check.</param>
		/// <returns>A value indicating whether the specified GUID is reserved.</returns>
		public static bool IsReserved( Guid guid )
		{
			// Only the handheld parts catalog guid is reserved; every other guid returns false.
			return guid == HandheldPartsCatalog;
		}
	}
}
