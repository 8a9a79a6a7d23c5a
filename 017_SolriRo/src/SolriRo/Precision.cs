/*
 * Precision levels: HIGH equals 64-bit, BASIC equals 32-bit, and DEFAULT is 0.
 */
namespace SolriRo {

	public enum Precision
	{
		_SG_PRECISION_HIGH = 64,
		_SG_PRECISION_BASIC = 32,
		_SG_PRECISION_64_BIT = 64,
		_SG_PRECISION_32_BIT = 32,
		_SG_PRECISION_DEFAULT = 0
	}
}
