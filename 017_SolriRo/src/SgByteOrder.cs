/// <summary>
/// Byte-order flag: little-endian is 1 and big-endian is 0.
/// </summary>
internal enum SgByteOrder
{
	eSgLittleEndian = 1,
	eSgBigEndian = 0
}
