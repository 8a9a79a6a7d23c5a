/*
 * Delegate with no parameters and no return value.
 */
namespace SolriRo {
	public delegate void RUNTIME_INFO_Op();
}
