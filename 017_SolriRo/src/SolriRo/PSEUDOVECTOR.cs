/*
 * Wraps one double value, named vect, in a struct.
 */
namespace SolriRo {
	internal struct PSEUDOVECTOR
	{
		public double vect;
	}
}
