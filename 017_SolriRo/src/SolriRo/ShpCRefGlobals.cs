/*
 * Holds one integer constant, s_ActiveCoordRefString, with value 1234.
 */
namespace SolriRo {
	internal class ShpCRefGlobals
	{
		public const int s_ActiveCoordRefString = 1234;
	}
}
