/*
 * Runs spatial-predicate bytecode on a single shared machine. A static table maps each opcode from
 * 1 to 28 to a handler bound to s_pMachine, and every handler works on that instance's fields.
 * Handlers that take an operand byte read it at codebase[icd] and advance icd past it. They leave
 * a 0/1 result in truth and report errors through rc. Dimension ops push values onto an int stack
 * that the compare ops pop. Shape ops test the 3x3 dims matrix, where -1 marks an empty entry, or,
 * when bUseHybridRel is nonzero, the per-cell matrices in pHybridRel chosen by the dim1/dim2 pair.
 */
using System;

namespace SolriRo
{
	internal class RUNTIME_INFO
	{
		/// <summary>
		/// The one instance that every table entry is bound to; all evaluation state lives on it,
		/// so every run shares its fields.
		/// </summary>
		public static RUNTIME_INFO s_pMachine = null;
		/// <summary>
		/// Handler table indexed by opcode; slot 0 is null, so opcode 0 has no handler.
		/// </summary>
		public static RUNTIME_INFO_Op[] s_pOps = null;

		static RUNTIME_INFO()
		{
			s_pMachine = new RUNTIME_INFO();
			// There are 29 slots so that opcodes 1–28 index directly; the order below is the
			// opcode numbering, so reordering it changes the meaning of existing bytecode.
			s_pOps = new RUNTIME_INFO_Op[29];
			s_pOps[0] = null;
			s_pOps[ 1] = new RUNTIME_INFO_Op(s_pMachine.push_point_dim_);
			s_pOps[ 2] = new RUNTIME_INFO_Op(s_pMachine.push_linear_dim_);
			s_pOps[ 3] = new RUNTIME_INFO_Op(s_pMachine.push_area_dim_);
			s_pOps[ 4] = new RUNTIME_INFO_Op(s_pMachine.push_nil_);
			s_pOps[ 5] = new RUNTIME_INFO_Op(s_pMachine.push_truth_);
			s_pOps[ 6] = new RUNTIME_INFO_Op(s_pMachine.compare_EQ_);
			s_pOps[ 7] = new RUNTIME_INFO_Op(s_pMachine.compare_GE_);
			s_pOps[ 8] = new RUNTIME_INFO_Op(s_pMachine.compare_GT_);
			s_pOps[ 9] = new RUNTIME_INFO_Op(s_pMachine.compare_NE_);
			s_pOps[10] = new RUNTIME_INFO_Op(s_pMachine.compare_LE_);
			s_pOps[11] = new RUNTIME_INFO_Op(s_pMachine.compare_LT_);
			s_pOps[12] = new RUNTIME_INFO_Op(s_pMachine.test_nonexclusive_);
			s_pOps[13] = new RUNTIME_INFO_Op(s_pMachine.branch_if_true_);
			s_pOps[14] = new RUNTIME_INFO_Op(s_pMachine.branch_if_false_);
			s_pOps[15] = new RUNTIME_INFO_Op(s_pMachine.shape_contain_);
			s_pOps[16] = new RUNTIME_INFO_Op(s_pMachine.shape_identical_);
			s_pOps[17] = new RUNTIME_INFO_Op(s_pMachine.shape_in_);
			s_pOps[18] = new RUNTIME_INFO_Op(s_pMachine.shape_touch_);
			s_pOps[19] = new RUNTIME_INFO_Op(s_pMachine.shape_cross_);
			s_pOps[20] = new RUNTIME_INFO_Op(s_pMachine.shape_overlap_);
			s_pOps[21] = new RUNTIME_INFO_Op(s_pMachine.shape_disjoint_);
			s_pOps[22] = new RUNTIME_INFO_Op(s_pMachine.shape_intersect_);
			s_pOps[23] = new RUNTIME_INFO_Op(s_pMachine.shape_relate_);
			s_pOps[24] = new RUNTIME_INFO_Op(s_pMachine.topoform_);
			s_pOps[25] = new RUNTIME_INFO_Op(s_pMachine.dim_);
			s_pOps[26] = new RUNTIME_INFO_Op(s_pMachine.dim2_);
			s_pOps[27] = new RUNTIME_INFO_Op(s_pMachine.negate_truth_);
			s_pOps[28] = new RUNTIME_INFO_Op(s_pMachine.return_truth_);

		}

		/// <summary>
		/// Returns the shared instance the table's delegates act on, so a caller can fill codebase,
		/// stack, dims and the other fields before running ops.
		/// </summary>
		public static RUNTIME_INFO GetMachine()
		{
			return s_pMachine;
		}

		/// <summary>
		/// Bytecode being run; branch targets are absolute offsets stored in one byte, so they
		/// reach only offsets 0–255.
		/// </summary>
		public byte[] codebase;
		/// <summary>
		/// Index into codebase of the next byte to read; handlers that take an operand advance it.
		/// </summary>
		public int icd;
		/// <summary>
		/// Bit flags read by shape_identical_ (0x40) and topoform_ (0x25).
		/// </summary>
		public int mask;
		/// <summary>
		/// Result register, normally 0 or 1; branches and push_truth_ read it.
		/// </summary>
		public int truth;
		/// <summary>
		/// Cleared to 0 by return_truth_.
		/// </summary>
		public int active;
		/// <summary>
		/// Error code, 0 while no error; -2000 marks stack and dimension-pair errors, and -2007 and
		/// -2052 come from hybrid overlap and relate. Compare ops leave truth unchanged once rc is
		/// nonzero.
		/// </summary>
		public int rc;
		/// <summary>
		/// Operand stack whose capacity the caller fixes; popped values stay in the array, which
		/// the compare ops rely on.
		/// </summary>
		public int[] stack;
		/// <summary>
		/// Count of used slots, which is also the index of the next free slot.
		/// </summary>
		public int istack;
		/// <summary>
		/// Dimensions of the two shapes; the hybrid ops switch on dim1 &lt;&lt; 4 | dim2, so dim1 =
		/// 1, dim2 = 2 gives key 18.
		/// </summary>
		public int dim1;
		public int dim2;
		/// <summary>
		/// 3x3 matrix of intersection dimensions, -1 where empty; the non-hybrid shape ops and
		/// dim2_ read it.
		/// </summary>
		public int[,] dims;
		/// <summary>
		/// Nonzero routes the shape ops to their *_hybrid_ versions, which read pHybridRel.
		/// </summary>
		public int bUseHybridRel;
		/// <summary>
		/// Eight cells: bit 0x8000 of mask[n] marks cell n present, and sectdims[n] is that cell's
		/// 3x3 matrix.
		/// </summary>
		public SgsHybridRelation pHybridRel;
		public RUNTIME_INFO()
		{
		}

		/// <summary>
		/// Writes at istack, then advances it; istack must be below stack.Length on entry for the
		/// write to land.
		/// </summary>
		public void push_(int value)
		{
			stack[istack] = value;
			istack++;
			if (istack > stack.Length)
			{
				rc = -2000;
			}
		}

		/// <summary>
		/// Removing more values than are present sets rc to -2000 and leaves istack unchanged;
		/// values are not cleared, so the popped slots can still be read.
		/// </summary>
		public void pop_(int count)
		{
			if (istack - count < 0) // underflow
			{
				rc = -2000;
			}
			else
			{
				istack -= count;
			}
		}

		/// <summary>
		/// The push_*_dim_ ops push 0, 1 or 2, and push_nil_ pushes -1, the same codes dims uses
		/// for dimensions and empty entries.
		/// </summary>
		public void push_point_dim_()
		{
			push_(0);
		}

		public void push_linear_dim_()
		{
			push_(1);
		}

		public void push_area_dim_()
		{
			push_(2);
		}

		public void push_nil_()
		{
			push_(-1);
		}

		/// <summary>
		/// Pushes the current truth so that a later compare or test_nonexclusive_ can use it.
		/// </summary>
		public void push_truth_()
		{
			push_(truth);
		}

		/// <summary>
		/// Each compare pops two values but reads slots 0 and 1, not the two top slots. It
		/// therefore compares the first value pushed against the second only when those were the
		/// only two on the stack. Example: push_area_dim_ then push_nil_ leaves 2 and -1, and
		/// compare_GT_ sets truth to 1.
		/// </summary>
		public void compare_EQ_()
		{
			pop_(2);
			if (rc == 0)		
			{
				truth = (stack[0] == stack[1]) ? 1 : 0;
			}
		}

		public void compare_GE_()
		{
			pop_(2);
			if (rc == 0)		
			{
				truth = (stack[0] >= stack[1]) ? 1 : 0;
			}
		}

		public void compare_GT_()
		{
			pop_(2);
			if (rc == 0)		
			{
				truth = (stack[0] > stack[1]) ? 1 : 0;
			}
		}

		public void compare_NE_()
		{
			pop_(2);
			if (rc == 0)		
			{
				truth = (stack[0] != stack[1]) ? 1 : 0;
			}
		}

		public void compare_LE_()
		{
			pop_(2);
			if (rc == 0)		
			{
				truth = (stack[0] <= stack[1]) ? 1 : 0;
			}
		}

		public void compare_LT_()
		{
			pop_(2);
			if (rc == 0)		
			{
				truth = (stack[0] < stack[1]) ? 1 : 0;
			}
		}

		/// <summary>
		/// Pops one value and XORs truth with slot 0; with 0/1 values this flips truth when the
		/// popped value is 1.
		/// </summary>
		public void test_nonexclusive_()
		{
			pop_(1);
			if (rc == 0)
			{
				truth ^= stack[0];
			}
		}

		/// <summary>
		/// The operand byte is an absolute jump target copied into icd; when the branch is not
		/// taken, icd just skips it. branch_if_false_ is the same with the test reversed.
		/// </summary>
		public void branch_if_true_()
		{
			if (truth != 0)
			{
				icd = codebase[icd];
			}
			else
			{
				icd ++;
			}
		}

		public void branch_if_false_()
		{
			if (truth == 0)
			{
				icd = codebase[icd];
			}
			else
			{
				icd++;
			}
		}

		/// <summary>
		/// Hybrid Relation ops.
		/// </summary>
		public void shape_contain_()
		{
			// Operand bit 0x08 selects the test. When set, dims[0,2] and dims[1,2] must be empty;
			// when clear, dims[2,0] and dims[2,1] must be empty. Either way dims[1,1] must be
			// nonempty.
			if (bUseHybridRel != 0)
			{
				shape_contain_hybrid_();
			}
			else
			{
				if ((codebase[icd] & 8) != 0)
				{
					truth = (dims[1, 1] > -1 && dims[0, 2] == -1 && dims[1, 2] == -1) ? 1 : 0;
				}
				else
				{
					truth = (dims[1, 1] > -1 && dims[2, 0] == -1 && dims[2, 1] == -1) ? 1 : 0;
				}
				icd++;
			}
		}
		/// <summary>
		/// The key dim1 &lt;&lt; 4 | dim2 picks the cells to check; for example, dim1 = 1, dim2 = 0
		/// gives 16, which checks cells 5 then 2. Every present cell must pass the non-hybrid test,
		/// and the first failure ends the chain. Absent cells are skipped, so with none present
		/// truth stays 1. Keys 0, 2, 32 and 34 set rc to -2000, and other unlisted keys leave truth
		/// unchanged.
		/// </summary>
		public void shape_contain_hybrid_()
		{
			int[,] pCell = null;
			switch (dim1 << 4 | dim2)
			{
				case 0:
				case 2:
				case 32:
				case 34:
					truth = 0;
					rc = -2000;
					break;

				case 1:
					truth = 1;
					if ((pHybridRel.mask[5] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[5];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					if (truth != 0 && (pHybridRel.mask[1] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[1];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					break;

				case 16:
					truth = 1;
					if ((pHybridRel.mask[5] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[5];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					if (truth != 0 && (pHybridRel.mask[2] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[2];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					break;

				// Key 17 checks four cells in order: 5, 1, 2, then 0.
				case 17:
					truth = 1;
					if ((pHybridRel.mask[5] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[5];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					if (truth != 0 && (pHybridRel.mask[1] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[1];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					if (truth != 0 && (pHybridRel.mask[2] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[2];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					if (truth != 0 && (pHybridRel.mask[0] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[0];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					break;

				case 18:
					truth = 1;
					if ((pHybridRel.mask[3] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[3];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					if (truth != 0 && (pHybridRel.mask[6] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[6];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					break;

				case 33:
					truth = 1;
					if ((pHybridRel.mask[4] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[4];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					if (truth != 0 && (pHybridRel.mask[7] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[7];
						if ((codebase[icd] & 8) != 0)
						{
							truth = (pCell[1, 1] > -1 && pCell[0, 2] == -1 && pCell[1, 2] == -1) ? 1 : 0;
						}
						else
						{
							truth = (pCell[1, 1] > -1 && pCell[2, 0] == -1 && pCell[2, 1] == -1) ? 1 : 0;
						}
					}
					break;
			}
			icd ++;
		}

		public void shape_identical_()
		{
			if (bUseHybridRel != 0)
			{
				shape_identical_hybrid_();
			}
			else
			{
				// Non-hybrid identity is a precomputed flag, bit 0x40 of mask.
				truth = ((mask & 0x40) != 0) ? 1 : 0;
				icd++;
			}
		}

		/// <summary>
		/// Each present cell's own mask word must carry bit 0x40, and checking stops at the first
		/// cell without it; with no cells present, truth stays 1. Every key except 0, 2, 32 and 34
		/// takes the loop.
		/// </summary>
		public void shape_identical_hybrid_()
		{
			int pCell = 0;
			switch (dim1 << 4 | dim2)
			{
				case 0:
				case 2:
				case 32:
				case 34:
					truth = 0;
					rc = -2000;
					break;

				default:
					truth = 1;
					for (pCell = 0; pCell < 8; pCell++)
					{
						if ((pHybridRel.mask[pCell] & 0x8000) != 0)
						{
							truth = ((pHybridRel.mask[pCell] & 0x40) != 0) ? 1 : 0;
							if (truth == 0)
							{
								break;
							}
						}
					}
					break;
			}
			icd ++;
		}

		public void shape_in_()
		{
			if (bUseHybridRel != 0)
			{
				shape_in_hybrid_();
			}
			else
			{
				// Mirror of shape_contain_: with bit 0x08 set, the row-2 entries must be empty;
				// with it clear, the column-2 entries must be empty.
				if ((codebase[icd] & 8) != 0)
				{
					truth = (dims[1, 1] > -1 && dims[2, 0] == -1 && dims[2, 1] == -1) ? 1 : 0;
				}
				else
				{
					truth = (dims[1, 1] > -1 && dims[0, 2] == -1 && dims[1, 2] == -1) ? 1 : 0;
				}
				icd++;
			}
		}
		/// <summary>
		/// Reuses shape_contain_hybrid_ by rewriting the operand byte in place. Bits 0x0C are
		/// cleared, then 0x04 is set if 0x08 was set, or 0x08 is set otherwise, which flips the
		/// test. Example: operand 0x08 becomes 0x04, so contain takes its bit-clear branch. The
		/// saved byte goes back at pICD because the call has already advanced icd.
		/// </summary>
		public void shape_in_hybrid_()
		{
			byte shape = codebase[icd];
			int pICD = icd;
			codebase[icd] = (byte)(codebase[icd] & ~0x0C); 
			codebase[icd] = (byte)(codebase[icd] | (((shape & 8) != 0) ? 4 : 8));
			shape_contain_hybrid_();
			codebase[pICD] = shape;
		}

		public void shape_touch_()
		{
			if (bUseHybridRel != 0)
			{
				shape_touch_hybrid_();
			}
			else
			{
				// dims[1,1] must be empty while at least one of dims[0,0], dims[0,1] and dims[1,0]
				// is nonempty.
				truth = (dims[1, 1] == -1 && (dims[0, 0] > -1 || dims[0, 1] > -1 || dims[1, 0] > -1)) ? 1 : 0;
				icd++;
			}
		}

		/// <summary>
		/// Cells are OR-ed here. For keys 17, 18 and 33, the first present cell that passes sets
		/// truth to 1 and later cells are skipped. For keys 1 and 16 a single cell decides, and an
		/// absent cell gives 0. Keys 0, 2, 32 and 34 set rc to -2000.
		/// </summary>
		public void shape_touch_hybrid_()
		{
			int[,] pCell = null;
			switch (dim1 << 4 | dim2)
			{
				case 0:
				case 2:
				case 32:
				case 34:
					truth = 0;
					rc = -2000;
					break;

				case 1:
					if ((pHybridRel.mask[1] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[1];
						truth = (pCell[1, 1] == -1 && (pCell[0, 0] > -1 || pCell[0, 1] > -1 || pCell[1, 0] > -1)) ? 1 : 0;
					}
					else
					{
						truth = 0;
					}
					break; 

				case 16:
					if ((pHybridRel.mask[2] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[2];
						truth = (pCell[1, 1] == -1 && (pCell[0, 0] > -1 || pCell[0, 1] > -1 || pCell[1, 0] > -1)) ? 1 : 0;
					}
					else
					{
						truth = 0;
					}
					break; 

				case 17:
					truth = 0;
					if ((pHybridRel.mask[0] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[0];
						truth = (pCell[1, 1] == -1 && (pCell[0, 0] > -1 || pCell[0, 1] > -1 || pCell[1, 0] > -1)) ? 1 : 0;
					}
					if (truth == 0 && (pHybridRel.mask[1] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[1];
						truth = (pCell[1, 1] == -1 && (pCell[0, 0] > -1 || pCell[0, 1] > -1 || pCell[1, 0] > -1)) ? 1 : 0;
					}
					if (truth == 0 && (pHybridRel.mask[2] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[2];
						truth = (pCell[1, 1] == -1 && (pCell[0, 0] > -1 || pCell[0, 1] > -1 || pCell[1, 0] > -1)) ? 1 : 0;
					}
				break;

				case 18:
					truth = 0;
					if ((pHybridRel.mask[6] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[6];
						truth = (pCell[1, 1] == -1 && (pCell[0, 0] > -1 || pCell[0, 1] > -1 || pCell[1, 0] > -1)) ? 1 : 0;
					}
					if (truth == 0 && (pHybridRel.mask[3] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[3];
						truth = (pCell[1, 1] == -1 && (pCell[0, 0] > -1 || pCell[0, 1] > -1 || pCell[1, 0] > -1)) ? 1 : 0;
					}
					break;

				case 33:
					truth = 0;
					if ((pHybridRel.mask[7] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[7];
						truth = (pCell[1, 1] == -1 && (pCell[0, 0] > -1 || pCell[0, 1] > -1 || pCell[1, 0] > -1)) ? 1 : 0;
					}
					if (truth == 0 && (pHybridRel.mask[4] & 0x8000) != 0)
					{
						pCell = pHybridRel.sectdims[4];
						truth = (pCell[1, 1] == -1 && (pCell[0, 0] > -1 || pCell[0, 1] > -1 || pCell[1, 0] > -1)) ? 1 : 0;
					}
					break;
			} 
			icd ++;
		}

		public void shape_cross_()
		{
			if (bUseHybridRel != 0)
			{
				shape_cross_hybrid_();
			}
			else
			{
				// dims[1,1] must be nonempty and below the larger of dim1 and dim2; one of
				// dims[0,2] and dims[1,2], and one of dims[2,0] and dims[2,1], must also be
				// nonempty. Example: with dim1 = 1 and dim2 = 2, dims[1,1] = 1 passes the bound
				// and 2 fails it.
				truth = (dims[1, 1] > -1 && dims[1, 1] < ((dim1 < dim2) ? dim2 : dim1) &&
					((dims[0, 2] > -1 || dims[1, 2] > -1) && (dims[2, 0] > -1 || dims[2, 1] > -1))) ? 1 : 0;
				icd++;
			}
		}
		/// <summary>
		/// Each key combines flags from two or three cells, and an absent cell leaves its flags
		/// false or 0. Keys 0, 2, 32 and 34 set rc to -2000, and other unlisted keys leave truth
		/// unchanged.
		/// </summary>
		public void shape_cross_hybrid_()
		{
			int[,] pCell1 = null, pCell2 = null, pCell3 = null;
			bool bInt = false;
			switch (dim1 << 4 | dim2)
			{
				case 0:
				case 2:
				case 32:
				case 34:
					truth = 0;
					rc = -2000;
					break;

				// truth is 1 when cell 5 or cell 1 has a nonempty [1,1] and one of cell 5's [1,2]
				// or [2,1], or cell 1's [1,2], is nonempty. The sectdims entries are fetched
				// before the mask checks, and only the flags wait on them.
				case 1:
					pCell1 = pHybridRel.sectdims[5];
					pCell2 = pHybridRel.sectdims[1];
					bool bIE = false,
						bIBD = false,
						bEBD = false,
						bIBD2 = false; 

					if ((pHybridRel.mask[5] & 0x8000) != 0)
					{
						bIE = (pCell1[1, 1] > -1) ? true : false;
						bIBD = (pCell1[1, 2] > -1) ? true : false;
						bEBD =  (pCell1[2, 1] > -1) ? true : false;
					}
					if ((pHybridRel.mask[1] & 0x8000) != 0)
					{
						bInt = (pCell2[1, 1] > -1) ? true : false;
						bIBD2 = (pCell2[1, 2] > -1) ? true : false;
					}

					if (((bIE == true) || (bInt == true)) &&
						((bIBD == true) || (bEBD == true) || (bIBD2 == true)))
					{
						truth = 1;
					}
					else
					{
						truth = 0;
					}
					break;

				// Same shape as key 1, with cell 2 in place of cell 1 and its [2,1] in place of
				// [1,2].
				case 16:
					pCell1 = pHybridRel.sectdims[5];
					pCell3 = pHybridRel.sectdims[2];
					int bIBB, bEBB, bIEa, bEBa;
					bIBB = bEBB = bIEa = bEBa = 0;
			 
					if ((pHybridRel.mask[5] & 0x8000) != 0)
					{
						bIBB = (pCell1[1, 1] > -1) ? 1 : 0;
						bEBB = (pCell1[1, 2] > -1) ? 1 : 0;
						bIEa = (pCell1[2, 1] > -1) ? 1 : 0;
					}
					if ((pHybridRel.mask[2] & 0x8000) != 0)
					{
						bInt = (pCell3[1, 1] > -1) ? true : false;
						bEBa = (pCell3[2, 1] > -1) ? 1 : 0;
					}

					if (((bIBB == 1) || (bInt)) &&
						((bEBB == 1) || (bIEa == 1) || (bEBa == 1)))
					{
						truth = 1;
					}
					else
					{
						truth = 0;
					}

					break; 

				// truth = bCrossLL || (bIntLL && (bIBLL || bEBLL)). bCrossLL applies the
				// non-hybrid cross test to cell 0 with [1,1] required to be exactly 0.
				case 17:
					int[,] pCell4 = pHybridRel.sectdims[1];
					int[,] pCell5 = pHybridRel.sectdims[2];
					int[,] pCell6 = pHybridRel.sectdims[0];
					bool bIntLL, bCrossLL, bIBLL, bEBLL;
					bIntLL = bCrossLL = bIBLL = bEBLL = false;
					if ((pHybridRel.mask[1] & 0x8000) != 0)
					{
						bIntLL = (pCell4[1, 1] > -1) ? true : false;
						bIBLL = (pCell4[1, 2] > -1) ? true : false;
					}
					if ((pHybridRel.mask[2] & 0x8000) != 0)
					{
						// bIntLL stays true if cell 1 set it; otherwise it takes cell 2's [1,1].
						int AInb = (!bIntLL && pCell5[1, 1] <= -1) ? 0 : 1;
						bIntLL = AInb != 0;
						bEBLL = (pCell5[2, 1] > -1) ? true : false;
					}
					if ((pHybridRel.mask[0] & 0x8000) != 0)
					{
						bCrossLL = (pCell6[1, 1] > -1 && pCell6[1, 1] < 1 && 
							(pCell6[0, 2] > -1 || pCell6[1, 2] > -1) &&
							(pCell6[2, 0] > -1 || pCell6[2, 1] > -1)) ? true : false;
					}
					if (bCrossLL == false && (bIntLL == false || (bIBLL == false && 
						bEBLL == false)))
					{
						truth = 0;
					}
					else 
					{
						truth = 1;
					}

					break;

				// Since && binds tighter than ||, truth = bInt3 || ((bInt || bIBa) && (bEBa2 ||
				// bIBA)). bInt3 is the cross test on cell 6 with [1,1] at 0 or 1; only when it
				// fails do cell 6's [1,1] and [1,2] feed bIBa and bIBA.
				case 18:
					int[,] pCell8 = pHybridRel.sectdims[3];
					int[,] pCell9 = pHybridRel.sectdims[6];
					int bInt3 = 0,
						bIBa = 0,
						bEBa2 = 0,
						bIBA = 0; 
					if ((pHybridRel.mask[6] & 0x8000) != 0)
					{
						if (pCell9[1, 1] > -1 && pCell9[1, 1] < 2 && 
							(pCell9[0, 2] > -1 || pCell9[1, 2] > -1) && 
							(pCell9[2, 0] > -1 || pCell9[2, 1] > -1))
						{
							bInt3 = 1;
						}
						else
						{
							bInt3 = 0;
						}
						if (bInt3 == 0)
						{
							bIBa = (pCell9[1, 1] > -1) ? 1 : 0;
							bIBA = (pCell9[1, 2] > -1) ? 1 : 0;
						}
					}
					if ((pHybridRel.mask[3] & 0x8000) != 0)
					{
						bInt = (pCell8[1, 1] > -1) ? true : false;
						bEBa2 = (pCell8[1, 2] > -1) ? 1 : 0;
					}
					if (bInt3 == 0 && (bInt == false && bIBa == 0 || (bEBa2 == 0 && 
						bIBA == 0)))
					{
						truth = 0;
					}
					else 
					{
						truth = 1;
					}

					break; 

				// Follows key 18 with cells 7 and 4: truth = bInt1 || ((bInt2 || bIBA1) && (bEBA
				// || bEBa1)), where both cells contribute their [1,1] and [2,1].
				case 33:
					int[,] pCell10 = pHybridRel.sectdims[4];
					int[,] pCell11 = pHybridRel.sectdims[7];
					int bInt2 = 0, bEBA = 0, bEBa1 = 0, bIBA1 = 0, bInt1 = 0; 
					if ((pHybridRel.mask[7] & 0x8000) != 0)
					{
						if (pCell11[1, 1] > -1 && pCell11[1, 1] < 2 && (pCell11[0, 2] > -1 || 
							pCell11[1, 2] > -1) && (pCell11[2, 0] > -1 || pCell11[2, 1] > -1))
						{
							bInt1 = 1;
						}
						else
						{
							bInt1 = 0;
						}

						if (bInt1 == 0)
						{
							bIBA1 = (pCell11[1, 1] > -1) ? 1 : 0;
							bEBa1 = (pCell11[2, 1] > -1) ? 1 : 0;
						}
					}
					if ((pHybridRel.mask[4] & 0x8000) != 0)
					{
						bInt2 = (pCell10[1, 1] > -1) ? 1 : 0;
						bEBA = (pCell10[2, 1] > -1) ? 1 : 0;
					}
					if (bInt1 == 0 && (bInt2 == 0 && bIBA1 == 0 || (bEBA == 0 && bEBa1 == 0)))
					{
						truth = 0;
					}
					else 
					{
						truth = 1;
					}
					break; 

			} 
			icd ++;
		}

		public void shape_overlap_()
		{
			if (bUseHybridRel != 0)
			{
				shape_overlap_hybrid_();
			}
			else
			{
				// Needs dim1 equal to dim2, dims[1,1] equal to that dimension, and the same two
				// nonempty-entry conditions as cross. Example: two shapes of dimension 2 with
				// dims[1,1] = 1 give 0.
				truth = (dim1 == dim2 && dim1 == dims[1, 1] && (dims[0, 2] > -1 || dims[1, 2] > -1) && (dims[2, 0] > -1 || dims[2, 1] > -1)) ? 1 : 0;
				icd++;
			}
		}
		/// <summary>
		/// Only key 17 is evaluated. Keys 1, 16, 18 and 33 return truth 0 with rc -2007, and keys
		/// 0, 2, 32 and 34 return it with rc -2000.
		/// </summary>
		public void shape_overlap_hybrid_()
		{
			int[,] pCell1 = null;
			int[,] pCell2 = null;
			bool bEBA1 = false;
			switch (dim1 << 4 | dim2)
			{
				case 0:
				case 2:
				case 32:
				case 34:
					truth = 0;
					rc = -2000;
					break;

				case 1:
				case 16:
				case 18:
				case 33:
					truth = 0;
					rc = -2007;
					break;

				// truth = bEBA1 || (AInAA && (BInAA || nIntAA)). bEBA1 is the overlap test on cell
				// 0 with [1,1] equal to 1, and the others are cell 5's [1,1], [2,1] and [1,2]
				// being nonempty.
				case 17:
					pCell1 = pHybridRel.sectdims[5];
					pCell2 = pHybridRel.sectdims[0];
					int AInAA,
						BInAA,
						nIntAA;

					AInAA = BInAA = nIntAA = 0;
					if ((pHybridRel.mask[5] & 0x8000) != 0)
					{
						AInAA = (pCell1[1, 1] > -1) ? 1 : 0;
						BInAA = (pCell1[2, 1] > -1) ? 1 : 0;
						nIntAA = (pCell1[1, 2] > -1) ? 1 : 0;
					}
					if ((pHybridRel.mask[0] & 0x8000) != 0)
					{
						if (1 == pCell2[1, 1] && (pCell2[0, 2] > -1 || pCell2[1, 2] > -1) && 
							(pCell2[2, 0] > -1 || pCell2[2, 1] > -1))
						{
							bEBA1 = true;
						}
					}

					if (bEBA1 == false && (AInAA == 0 || (BInAA == 0 && nIntAA == 0)))
					{
						truth = 0;
					}
					else 
					{
						truth = 1;
					}
					break;
			} 
			icd ++;
		}

		public void shape_disjoint_()
		{
			if (bUseHybridRel != 0)
			{
				shape_disjoint_hybrid_();
			}
			else
			{
				// dims[1,1], dims[0,0], dims[0,1] and dims[1,0] must all be empty.
				truth = (dims[1, 1] == -1 && dims[0, 0] == -1 && dims[0, 1] == -1 && dims[1, 0] == -1) ? 1 : 0;
				icd++;
			}
		}

		/// <summary>
		/// Every present cell must pass the disjoint test, and the first failing cell stops the
		/// loop. truth starts at 0, so with no cells present the result is 0. The dim1/dim2 key is
		/// not checked.
		/// </summary>
		public void shape_disjoint_hybrid_()
		{
			int nCell = 0;
			truth = 0;
			for (nCell = 0; nCell < 8; nCell ++)
			{
				if ((pHybridRel.mask[nCell] & 0x8000) != 0)
				{
					int[,] pCell = pHybridRel.sectdims[nCell];
					truth = (pCell[1, 1] == -1 && pCell[0, 0] == -1 && pCell[0, 1] == -1 && pCell[1, 0] == -1) ? 1 : 0;
					if (truth == 0)
					{
						break;
					}
				}
			}
			icd ++;
		}

		public void shape_intersect_()
		{
			if (bUseHybridRel != 0)
			{
				shape_intersect_hybrid_();
			}
			else
			{
				// dim2_ consumes the operand byte and pushes the dimension it selects; truth
				// becomes 1 when that value is not -1. Slot 0 holds the pushed value only if the
				// stack was empty beforehand.
				dim2_();
				pop_(1);
				if (rc == 0)
				{
					truth = (stack[0] != -1) ? 1 : 0;
				}
			}
		}

		public void shape_intersect_hybrid_()
		{
			// Negating disjoint means a relation with no present cells counts as intersecting.
			shape_disjoint_hybrid_();
			truth = (truth == 0) ? 1 : 0;
		}

		/// <summary>
		/// Matches dims against a pattern in the operand bytes. Bit 0x40 of the first byte selects
		/// the 5-byte format of 3-bit codes over the 3-byte format of 2-bit codes, and it lies
		/// outside the bits either decoder reads. this.icd moves past the whole pattern at once,
		/// while the local icd walks it.
		/// </summary>
		public void shape_relate_()
		{
			int[,] dims = this.dims;
			int nChars = 0;
			int chrTo = 0;
			int nBits = 0;
			byte[,] chrScratch = new byte[3, 3];
			int icd = 0;
			bool bOldFormat = false;
			int i = 0;
			
			icd = this.icd;
			bOldFormat = (codebase[icd] & 64) <= 0 ? false : true;
			if (bOldFormat != false)
			{
				i = 5;
			}
			else
			{
				i = 3;
			}
			
			this.icd += i;
			// At most one cell may be present, and its matrix replaces the local dims; a second
			// one sets rc to -2052 and truth to 0, with icd already advanced. With no cells
			// present, the field dims is used.
			if (bUseHybridRel != 0)
			{
				int nCell, nNonNull = 0;
				for (nCell = 0; nCell < 8; nCell ++)
				{
					if ((pHybridRel.mask[nCell] & 0x8000) != 0)
					{
						nNonNull ++;
						dims = pHybridRel.sectdims[nCell];
						if (nNonNull > 1)
						{
							rc = -2052;
							truth = 0;
							return;
						}
					}
				}
			}
			if (bOldFormat != false)
			{
				// Each byte holds two 3-bit codes, low bits first, filling [0,1],[0,0], then
				// [1,0],[0,2], then [1,2],[1,1], then [2,1],[2,0], and finally [2,2]. Example: a
				// first byte of 0x38 sets [0,0] to 7 and [0,1] to 0.
				nChars = codebase[icd]; 
				chrScratch[0, 1] = (byte)(nChars & 0x07);
				nChars >>= 3;
				chrScratch[0, 0] = (byte)(nChars & 0x07);
				icd ++;
				nChars = codebase[icd];
				chrScratch[1, 0] = (byte)(nChars & 0x07);
				nChars >>= 3;
				chrScratch[0, 2] = (byte)(nChars & 0x07);
				icd ++;
				nChars = codebase[icd];
				chrScratch[1, 2] = (byte)(nChars & 0x07);
				nChars >>= 3;
				chrScratch[1, 1] = (byte)(nChars & 0x07);
				icd ++;
				nChars = codebase[icd];
				chrScratch[2, 1] = (byte)(nChars & 0x07);
				nChars >>= 3;
				chrScratch[2, 0] = (byte)(nChars & 0x07);
				icd ++;
				nChars = codebase[icd];
				chrScratch[2, 2] = (byte)(nChars & 0x07);
				nBits = 1;
				for (chrTo = 0; nBits != 0 && chrTo < 3; chrTo ++)
				{
					for (nChars = 0; nChars < 3; nChars ++)
					{
						// Code 7 needs a nonempty entry and 0 an empty one; 1, 2 and 4 need
						// dimension 0, 1 and 2. Codes 3, 5 and 6 match no case and leave nBits at
						// 1, so any value passes.
						switch (chrScratch[chrTo, nChars])
						{
							case 7:
								nBits = dims[chrTo, nChars] == -1 ? 0 : 1;									
								break;
							case 0:
								nBits = dims[chrTo, nChars] != -1 ? 0 : 1;									
								break;
							case 1:
								nBits = dims[chrTo, nChars] != 0 ? 0 : 1;
								break;
							case 2:
								nBits = dims[chrTo, nChars] != 1 ? 0 : 1;
								break;
							case 4:
								nBits = dims[chrTo, nChars] != 2 ? 0 : 1;
								break;
						}
						if (nBits == 0)
						{
							break;
						}
					}
				}
			}
			else
			{
				// One byte per row: the low two bits give column 2, the next two column 1 and the
				// next two column 0. Example: 0x19 gives codes 1, 2, 1 for columns 0, 1, 2.
				for (chrTo = 0; chrTo < 3; chrTo ++, icd ++)
				{
					nChars = codebase[icd];
					for (nBits = 2; nBits >= 0; nBits --, nChars >>= 2)
					{
						chrScratch[chrTo, nBits] = (byte)(nChars & 0x03);
					}
				}
				nBits = 1;
				for (chrTo = 0; nBits != 0 && chrTo < 3; chrTo ++)
				{
					for (nChars = 0; nChars < 3; nChars ++)
					{
						// Code 1 demands a nonempty entry and 2 an empty one, while 0 and 3 accept
						// anything. The inner break ends the row, and the outer condition on nBits
						// ends the scan.
						if ((chrScratch[chrTo, nChars] == 1 && dims[chrTo, nChars] == -1) ||
							(chrScratch[chrTo, nChars] == 2 && dims[chrTo, nChars] != -1))
						{
							nBits = 0;
							break;
						}
					}
				}
			}
			truth = nBits == 1 ? 1 : 0;
		}

		public void topoform_()
		{
			// truth is 1 only when none of mask bits 0x01, 0x04 and 0x20 is set; no operand byte
			// is read.
			truth = ((mask & 0x25) == 0) ? 1 : 0;
		}

		/// <summary>
		/// Returns the dimension of either rel_object_1 or rel_object_2.
		/// </summary>
		public void dim_()
		{
			// Bit 0x08 picks dim1, otherwise dim2. Low bits 1 subtract one and low bits 3 force 2,
			// while 0 and 2 keep the value. Example: operand 0x09 with dim1 = 2 pushes 1; with
			// dim1 = 0 it pushes -1.
			int nResult = (codebase[icd] & 8) == 0 ? dim2 : dim1;
			switch (codebase[icd] & 3)
			{
				case 1:
					nResult --;
					break; 
				case 3:
					nResult = 2;
					break;
			}
			icd ++;
			push_(nResult);
		}

		/// <summary>
		/// Returns the dimension of the intersection (or more complicated things).
		/// Dimension will either be -1, 0, 1, or 2.
		/// </summary>
		public void dim2_()
		{
			int iResult = 0;
			byte thisArg1;
			byte thisArg2;
			// Whichever nibble has bit 0x08 becomes thisArg1, or the high nibble when neither has
			// it. Its low bits pick rows (0 = rows 0 and 1, 1–3 = row 0–2), and thisArg2 picks
			// columns the same way. Combined choices take the largest entry. Example: 0x2A and
			// 0xA2 both read dims[1,1].
			int nDim_1 = codebase[icd] & 0x0F;
			int nDim_2 = codebase[icd] >> 4;
			thisArg1 = (byte)nDim_1;
			thisArg2 = (byte)nDim_2;
			icd ++;
			if ((thisArg1 & 8) == 0)
			{
				byte temp = thisArg1;
				thisArg1 = thisArg2;
				thisArg2 = temp;
			}
			
			switch (thisArg1 & 3)
			{
				case 0:
				// Each for (; true; ) loop runs once; the break after the inner switch leaves it.
				for (; true; )
				{
					switch (thisArg2 & 3)
					{
						case 0: 
							// The largest of the four top-left entries, which is -1 if all are
							// empty.
							iResult = dims[0,0];
							if (dims[0, 1] > iResult)
							{
								iResult = dims[0, 1];
							}
							if (dims[1, 0] > iResult)
							{
								iResult = dims[1, 0];
							}
							if (dims[1, 1] > iResult)
							{
								iResult = dims[1, 1];
							}
						break;
						case 1: 
							iResult = System.Math.Max(dims[0, 0], dims[1, 0]); 
						break;
						case 2: 
							iResult = System.Math.Max(dims[0, 1], dims[1, 1]); 
						break;
						case 3: 
							iResult = System.Math.Max(dims[0, 2], dims[1, 2]); 
						break;
					}
					break;
				}
				break;
	
				case 1:
				for (; true; )
				{
					switch (thisArg2 & 3)
					{
						case 0: 
							iResult = System.Math.Max(dims[0, 0], dims[0, 1]);
							break;
						case 1: 
							iResult = dims[0, 0]; 
						break;
						case 2: 
							iResult = dims[0, 1]; 
					break;
						case 3: 
							iResult = dims[0, 2]; 
					break;
					}
					break;
				}
				break;
				case 2:
				for (; true; )
				{
					switch (thisArg2 & 3)
					{
						case 0: 
							iResult = System.Math.Max(dims[1, 0], dims[1, 1]); 
							break;
						case 1: 
							iResult = dims[1, 0]; 
							break;
						case 2: 
							iResult = dims[1, 1]; 
							break;
						case 3: 
							iResult = dims[1, 2]; 
							break;
					}
					break;
				}
				break;
				case 3:
				for (; true; )
				{
					switch (thisArg2 & 3)
					{
						case 0: 
							iResult = System.Math.Max(dims[2, 0], dims[2, 1]); 
							break;
						case 1: 
							iResult = dims[2, 0]; 
							break;
						case 2: 
							iResult = dims[2, 1]; 
							break;
						case 3:
							iResult = dims[2, 2];
							break;
					}
					break;
				}
				break;
			}
			push_(iResult);
		}

		public void negate_truth_()
		{
			// Swaps 0 and 1, keeping truth in that range when it already is.
			truth = 1 - truth;
		}

		public void return_truth_()
		{
			// Only clears active; truth and rc are left in place as the outcome.
			active = 0;
		}
	}
}
