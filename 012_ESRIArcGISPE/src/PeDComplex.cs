/* Contains PeDComplex complex number representation class. */


namespace ESRI.ArcGIS.PE {
/*
 *                                   CLASS
 *
 *                     Complex number with double parts
 */
internal class PeDComplex
{
	/// <summary>
	/// Mutable pair of parts; the default constructor gives 0 + 0i.
	/// </summary>
	internal double real;
	internal double imag;

	/*
	 *	Default Constructor.
	 */
	internal PeDComplex()
	{
		real = 0.0;
		imag = 0.0;
	}

	internal PeDComplex(double real, double imag)
	{
		this.real = real;
		this.imag = imag;
	}
}
} /* End Of Namespace */
