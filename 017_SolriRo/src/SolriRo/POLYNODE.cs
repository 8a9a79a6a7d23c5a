/*
 * A node index plus type, used, level and spare byte fields.
 */
namespace SolriRo {
	internal struct POLYNODE
	{
		public int inode;
		public byte type;
		public byte used;
		public byte level;
		public byte not_used;
	}
}
