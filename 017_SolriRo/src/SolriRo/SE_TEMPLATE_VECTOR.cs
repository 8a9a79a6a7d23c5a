/*
 * An integer ray value paired with its sine and cosine.
 */
namespace SolriRo {
	internal struct SE_TEMPLATE_VECTOR
	{
		public int rayvalue;
		public double sine;
		public double cosine;
	}
}
