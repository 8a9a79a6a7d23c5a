/*
 * Holds one integer constant, s_ActiveSgShapeString, with value 5678.
 */
namespace SolriRo {
	internal class SgGlobals
	{
		public const int s_ActiveSgShapeString = 5678;
	}
}
