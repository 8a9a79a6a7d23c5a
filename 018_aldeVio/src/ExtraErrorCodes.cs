/*
 * Integer error codes, starting at 700, for iteration limits that were exceeded.
 */
namespace aldeVio
{
	internal enum ExtraErrorCodes
	{
        CrackAndClusterIterationExceeded = 700,
        PlanesweepCrackingIterationExceeded = 701 //for planesweep cracking
	}

}
