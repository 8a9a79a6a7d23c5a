/*
 * Stores a growable sequence of T as a list of fixed-size blocks, so growing it appends a new
 * block instead of reallocating and copying one huge array. An index is split into a block number
 * (index >> m_blockPower) and an offset in that block (index & m_blockMask). This only works while
 * every block except the last is full, and Add, AddRange and the resize paths all fill the last
 * block before appending another. Insert is built from Shift, which opens a gap, followed by Write
 * or SetRange, which fill it. Those bulk routines walk the blocks chunk by chunk and pass each
 * chunk to the DynamicArray range operations.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace aldeVio
{
	/// <summary>
	/// An array of all types that is optimized for large arrays.
	/// 
	/// This is needed for huge paths and rings in order to avoid reallocating the whole memory.
	/// 
	/// </summary>
	public partial class BlockArray<T> : CloneableObject
	{
		/// <summary>
		/// The list of blocks. Get and Set find an element by shift and mask, which is correct only
		/// while every block before the last holds exactly 1 &lt;&lt; m_blockPower elements.
		/// </summary>
		private DynamicArray<DynamicArray<T>> m_blocks;
		/// <summary>
		/// Total number of logical elements across all blocks.
		/// </summary>
		private int m_size;
		/// <summary>
		/// Base-2 log of the block size. Every use asserts it is at least 10, so a full block holds
		/// at least 1024 elements.
		/// </summary>
		private int m_blockPower;
		/// <summary>
		/// Used as index &amp; m_blockMask to get the offset inside a block, so it must equal (1
		/// &lt;&lt; m_blockPower) - 1.
		/// </summary>
		private int m_blockMask;

		private int _BlockSize()
		{
			Debug.Assert(m_blockPower >= 10);
			return 1 << m_blockPower;
		}

		/// <summary>
		/// Returns the smallest res from 1 to 30 with blockSize &lt;= 1 &lt;&lt; res, so 1000 and
		/// 1024 both give 10 and 1025 gives 11. Anything above 1 &lt;&lt; 30 falls out of the loop
		/// and gets 30.
		/// </summary>
		private int _IntLog2(int blockSize)
		{
			int res = 1;

			do
			{
				if (blockSize <= 1 << res)
				{
					return res;
				}

				res++;
			} while (res < 31);

			return 30;
		}

		/// <summary>
		/// Runs before the first element is stored. It creates the block list if it is null and
		/// makes sure there is at least one block to append into, starting with a small capacity of
		/// 4.
		/// </summary>
		private void _InitImpl()
		{
			Debug.Assert(m_size == 0);

			if (m_blocks == null)
			{
				m_blocks = new DynamicArray<DynamicArray<T>>(1);
			}

			if (m_blocks.Size() == 0)
			{
				var firstBlock = new DynamicArray<T>(4);
				m_blocks.Add(firstBlock);
			}
		}

		private void _AddFirstBlock()
		{
			var firstBlock = new DynamicArray<T>(4);
			m_blocks.Add(firstBlock);
		}

		/// <summary>
		/// Called when the last block is full, so the existing blocks hold m_size elements and the
		/// new block's starting capacity is sized from that.
		/// </summary>
		private void _AddBlock()
		{
			int oldSize = m_size;
			// The new block's capacity is a quarter of what is stored. With block power 10 and one
			// full block (1024 elements), 1280 - 1024 gives 256.
			int capacity = oldSize * 5 / 4 - m_blocks.Size() * _BlockSize();
			Debug.Assert(capacity > 0);

			Debug.Assert(m_blockPower >= 10);
			var exponent = m_blockPower;
			// The capacity is capped only past 1.25 blocks. Five full blocks give 1280, which is
			// kept, while six give 1536, which becomes 1024.
			if (capacity > (1 << exponent) * 5 / 4)
            {
				Debug.Assert(m_blockPower >= 10);
				capacity = 1 << m_blockPower;
			}

			var block = new DynamicArray<T>(capacity);
			m_blocks.Add(block);
		}

		private void _RemoveLastBlock()
		{
			m_blocks.RemoveLast();
		}

		public int MaxSize()
		{
			return int.MaxValue;
		}

		/// <summary>
		/// Sets the logical size to size. New elements come from a plain block resize with no fill
		/// value.
		/// </summary>
		public void Resize(int size)
		{
			if (size < 0)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}

			if (m_size == 0)
			{
				_InitImpl();
			}
			
			Debug.Assert(m_blockPower >= 10);
			var exp = m_blockPower;
			// Counts the blocks needed, rounding up. For example, 2500 with power 10 gives (2500 +
			// 1023) >> 10 = 3.
			var blockCount = size + (1 << exp) - 1 >> exp;

			// When the block count does not change, only the last block changes length. For 2500
			// elements that is 2500 - (2 << 10) = 452. Any other count goes through _ResizeImpl.
			if (blockCount == m_blocks.Size())
			{
                m_blocks.GetLast().Resize(size - (blockCount - 1 << m_blockPower));
				m_size = size;
			}
			else
			{
				_ResizeImpl(size, default(T), false);
			}
		}

		public void Resize(int size, T defaultValue)
		{
			if (size < 0)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}

			if (m_size == 0)
			{
				_InitImpl();
			}

			Debug.Assert(m_blockPower >= 10);
			var exp = m_blockPower;
			var blockCount = size + (1 << exp) - 1 >> exp;

			if (blockCount == m_blocks.Size())
			{
				m_blocks.GetLast().Resize(size - (blockCount - 1 << m_blockPower), defaultValue);
				m_size = size;
			}
			else
			{
				_ResizeImpl(size, defaultValue, true);
			}
		}

		/// <summary>
		/// Rounds size up to a whole number of blocks before resizing. With power 10, 2500 becomes
		/// 3072 and 0 stays 0.
		/// </summary>
		public void ResizeRounded(int size)
		{
			if (size < 0)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}
			{
				Debug.Assert(m_blockPower >= 10);
				var exp = m_blockPower;
				Resize(size + (1 << exp) - 1 >> exp << exp);
			}
		}

		public void ResizeRounded(int size, T defaultValue)
		{
			if (size < 0)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}
			{
				Debug.Assert(m_blockPower >= 10);
				var exp = m_blockPower;
				Resize(size + (1 << exp) - 1 >> exp << exp, defaultValue);
			}
		}

		/// <summary>
		/// Appends one value. When the last block already holds a full block, a new one is added
		/// first, which keeps every earlier block full.
		/// </summary>
		public void Add(T value)
		{
			if (m_size == 0)
			{
				_InitImpl();
			}

			var block = m_blocks.GetLast();

			Debug.Assert(m_blockPower >= 10);
			int blockSize = 1 << m_blockPower;
			if (block.Size() == blockSize)
			{
				_AddBlock();
				block = m_blocks.GetLast();
			}

			block.Add(value);
			m_size++;
		}

		/// <summary>
		/// Appends count elements of another BlockArray, walking its blocks and handing each
		/// block's slice to the DynamicArray overload.
		/// </summary>
		public void AddRange(BlockArray<T> src, int srcStartIndex,
			int count, bool bForward, int stride)
		{
			// A reversed copy works in groups of stride elements, so count must be a whole number
			// of groups.
			if (!bForward && ((count % stride) != 0))
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}
			int srcBlockPower = src.m_blockPower;
			int startSrcBlock = srcStartIndex >> srcBlockPower;
			int currentSrcBlock;
			int lastSrcBlock = 0;
			int lastSrcIndex = 0;
			if (bForward)
				currentSrcBlock = startSrcBlock;
			else
			{
				// A backward copy starts at the block holding the last source element,
				// srcStartIndex + count - 1, and moves toward lower blocks. lastSrcIndex is that
				// element's offset within its block.
				currentSrcBlock = (count + srcStartIndex - 1) >> srcBlockPower;
				lastSrcBlock = currentSrcBlock;
				lastSrcIndex = count + (srcStartIndex - (currentSrcBlock << srcBlockPower)) - 1;
			}
			int leftCount = count;
			for (; leftCount != 0;)
			{
				Debug.Assert(leftCount > 0);

				int currentSrcStartIndex;
				// Only the block holding srcStartIndex starts mid-block. Later blocks in either
				// direction start at offset 0.
				if (currentSrcBlock == startSrcBlock)
				{
					// the block has to start from the indicated "srcStartIndex", for the other blocks currentSrcStartIndex == 0.
					currentSrcStartIndex = srcStartIndex - (currentSrcBlock << src.m_blockPower);
				}
				else
				{
					currentSrcStartIndex = 0;
				}

				DynamicArray<T> srcBlock = src.m_blocks.Get(currentSrcBlock);
				int n1 = srcBlock.Size() - currentSrcStartIndex;
				int n = n1;
				if (bForward)
				{
					if (n > leftCount)
					{
						n = leftCount;
					}
				}
				else if (currentSrcBlock == lastSrcBlock)
				{
					n = lastSrcIndex - currentSrcStartIndex + 1;
				}
				AddRange(srcBlock, currentSrcStartIndex, n, bForward, stride);
				leftCount -= n;
				if (bForward)
					++currentSrcBlock;
				else
				{
					--currentSrcBlock;
				}
			}
		}

		/// <summary>
		/// Appends count elements of a DynamicArray. Each step fills whatever room is left in the
		/// last block and adds a block whenever it is full.
		/// </summary>
		public void AddRange(DynamicArray<T> src,
			int srcStartIndex, int count, bool bForward, int stride)
		{
			if (m_size == 0)
			{
				_InitImpl();
			}

			if (bForward)
			{
				int currentSrcStartIndex = srcStartIndex;
				for (int leftCount = count; leftCount > 0;)
				{
					var block = m_blocks.GetLast();
					Debug.Assert(m_blockPower >= 10);
					int blockCapacity = 1 << m_blockPower;
					if (block.Size() == blockCapacity)
					{
						_AddBlock();
					}
					block = m_blocks.GetLast();
					Debug.Assert(m_blockPower >= 10);
					int blockCapacity_ = 1 << m_blockPower;
					int n = Math.Min(leftCount, blockCapacity_ - block.Size());
					// Forward copies pass stride 1, so stride is used only on the backward branch.
					block.Add(src, currentSrcStartIndex, n, true, 1);
					leftCount -= n;
					currentSrcStartIndex = n + currentSrcStartIndex;
					m_size += n;
				}
			}
			else
			{				
				// Chunks are taken from the end of the source range toward its start: the cursor
				// begins one past the range and drops by n before each block Add, which gets
				// bForward and stride.
				int currentSrcStartIndex = srcStartIndex + count;
				for (int leftCount = count; leftCount > 0;)
				{
					var block = m_blocks.GetLast();

					Debug.Assert(m_blockPower >= 10);
					int blockCapacity = 1 << m_blockPower;
					if (block.Size() == blockCapacity)
					{
						_AddBlock();
					}

					block = m_blocks.GetLast();

					Debug.Assert(m_blockPower >= 10);
					int blockCapacity_ = 1 << m_blockPower;

					int n = Math.Min(leftCount, blockCapacity_ - block.Size());

					currentSrcStartIndex -= n;
					block.Add(src, currentSrcStartIndex, n, bForward, stride);
					leftCount -= n;
					m_size += n;
				}
			}
		}

		/// <summary>
		/// Removes count elements at startIndex by copying the following elements down over them.
		/// The last excessSpace elements are not copied.
		/// </summary>
		public void Erase(int startIndex, int count, int excessSpace)
		{
			if (count == 0)
			{
				return;
			}

			if (startIndex > m_size - 1)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.index_out_of_bounds);
			}

			int blockPower = m_blockPower; 
			int dstBlock = startIndex >> blockPower; //shift left and shift right -->perf.
			int srcBlock = (count + startIndex) >> blockPower;

			int dstIndex = startIndex - (dstBlock << blockPower);
			int srcIndex = startIndex - (srcBlock << blockPower) + count;

			int size = m_size;
			// When the erased range reaches the end, nothing follows it, so only m_size is
			// lowered.
			if (count + startIndex >= size)
            {
				m_size = size - count;
				return;
			}
			DynamicArray<T> dstBlockArray = m_blocks.Get(dstBlock);
			DynamicArray<T> srcBlockArray = m_blocks.Get(srcBlock);		

			// srcLeft is the room left in the destination block and dstLeft is what remains in the
			// source block. n1 is the number of elements that must move.
			int srcLeft = dstBlockArray.Size() - dstIndex;
			int dstLeft = srcBlockArray.Size() - srcIndex;
			int n1 = m_size - startIndex - count - excessSpace;
			if (n1 != 0)
				while (true)
				{
					// Each pass copies the smaller of the two remainders, then advances whichever
					// block ran out, or both. For example, with power 10 and size 3000, erasing
					// 100 at 1000 first copies 24 elements from block 1 offset 76 to block 0
					// offset 1000, then continues from block 1 offset 100 into block 1 offset 0.
					int n = srcLeft < dstLeft ? srcLeft : dstLeft;
					if (n1 < n)
						n = n1;
					dstBlockArray.SetRange(dstIndex, n, srcBlockArray, srcIndex, true, 1);
					if ((n1 -= n) == 0)
						break;
					if (srcLeft < dstLeft)
					{
						dstBlock++;
						dstBlockArray = m_blocks.Get(dstBlock);
						dstIndex = 0;
						srcIndex = n + srcIndex;
						srcLeft = dstBlockArray.Size();
						dstLeft -= n;
					}
					else if (srcLeft == dstLeft)
					{
						dstBlock++;
						dstBlockArray = m_blocks.Get(dstBlock);
						srcBlock++;
						srcBlockArray = m_blocks.Get(srcBlock);
						dstIndex = 0;
						srcIndex = 0;
						srcLeft = dstBlockArray.Size();
						dstLeft = srcBlockArray.Size();
					}
					else
					{
						srcBlock++;
						srcBlockArray = m_blocks.Get(srcBlock);
						dstIndex = n + dstIndex;
						srcIndex = 0;
						srcLeft -= n;
						dstLeft = srcBlockArray.Size();
					}
				}

			m_size -= count;
		}

		/// <summary>
		/// Reverses the range [start, start + count) in groups of stride, clipping the range to the
		/// end of the array. Out-of-range input throws.
		/// </summary>
		public void Reverse(int start, int count, int stride)
		{
			int size = m_size;
			if (start < size && count >= 0)
			{
				if ((count % stride) != 0)
				{
					if (GeometryException.m_assertOnException)
						Debug.Assert(false);
					throw new GeometryException(GeometryException.Reason.invalid_argument);
				}
				int last = count + start - 1;

				if (last >= size)
                {
					last = size - 1;
				}

				if (last - start > 1)
				{
					int blockPower = m_blockPower;
					int dstBlock = start >> blockPower; //shift left and shift right -->perf.
					int srcBlock = last >> blockPower;
					// The names are crossed: srcIndex is the offset in the front block
					// (dstBlockArray), and dstIndex is the offset in the back block
					// (srcBlockArray).
					int srcIndex = start - (dstBlock << blockPower);
					int dstIndex = last - (srcBlock << blockPower);
					DynamicArray<T> dstBlockArray = m_blocks.Get(dstBlock);
					DynamicArray<T> srcBlockArray = m_blocks.Get(srcBlock);
					if (dstBlock < srcBlock)
					{
						do
						{
							int dstLeft = dstBlockArray.Size() - srcIndex;
							int srcLeft = dstIndex + 1;
                            // While the two ends sit in different blocks, it swaps the longest run
                            // that fits both: the front run from srcIndex and the back run ending
                            // at dstIndex. For example, with power 10, start 1000 and count 100,
                            // 24 elements at block 0 offset 1000 are swapped with block 1 offsets
                            // 52..75.
                            int n = dstLeft < srcLeft ? dstLeft : srcLeft;
                            int dstIndex2 = dstIndex - n;
							dstBlockArray.Swap(srcIndex, n, srcBlockArray,
								dstIndex2 + 1, false, stride);
							srcIndex = n + srcIndex;
							dstIndex = dstIndex2;
							if (srcIndex == dstBlockArray.Size())
							{
								++dstBlock;
								dstBlockArray = m_blocks.Get(dstBlock);
								srcIndex = 0;
							}
							if (dstIndex == -1)
							{
								--srcBlock;
								srcBlockArray = m_blocks.Get(srcBlock);
								dstIndex = srcBlockArray.Size() - 1;
							}
						} while (dstBlock < srcBlock);
					}
					// Once both ends are in the same block, what is left between them is reversed
					// inside that block. In the example above, that is block 1 offsets 0..51.
					if (dstBlock == srcBlock)
						dstBlockArray.Reverse(srcIndex,
							dstIndex - srcIndex + 1, stride);
				}
			}
			else
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.index_out_of_bounds);
			}
		}
		
		/// <summary>
		/// Opens a gap of count elements at start by moving the used elements [start, size -
		/// excessSpace) up by count. The array grows only when excessSpace is smaller than count;
		/// otherwise part of the excess space is used up.
		/// </summary>
		public void Shift(int start, int count, int excessSpace)
		{
			int origSize = m_size;
			if (start > origSize)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.index_out_of_bounds);
			}
			int blockPower = m_blockPower;
			// Finds the block and offset of the last used element, origSize - excessSpace - 1.
			// When there is none, this is -1 and srcBlock becomes negative, which skips the copy
			// loop.
			int srcBlock = (-1 - excessSpace + origSize) >> blockPower; //shift left and shift right -->perf.
			int dstBlock = start >> blockPower;
			int srcIndex = origSize - (srcBlock << blockPower) - excessSpace - 1;
			int dstIndex = start - (dstBlock << blockPower);

			int newSize;
			if (excessSpace < count)
			{
				Resize(origSize - excessSpace + count);
				origSize = m_size;
				newSize = origSize;
			}
			else
			{
				newSize = origSize - excessSpace + count; //never overflow
			}

			if (start <= (srcBlock << blockPower) + srcIndex)
			{
				int blockPower_ = m_blockPower;
				int srcBlock_ = newSize - 1 >> blockPower_;
				int srcIndex_ = newSize - (srcBlock_ << blockPower_) - 1;
				// The names are crossed here too: dstBlockArray holds the elements being read, and
				// srcBlockArray, at srcBlock_/srcIndex_, is where they are written, starting from
				// newSize - 1.
				DynamicArray<T> dstBlockArray = (srcBlock < 0)
					? (DynamicArray<T>)null : m_blocks.Get(srcBlock);
				DynamicArray<T> srcBlockArray = m_blocks.Get(srcBlock_);
				if (srcBlock >= 0)
					while (srcBlock != dstBlock || srcIndex != dstIndex - 1)
					{
						if (srcIndex == -1)
						{
							Debug.Assert(srcBlock > 0);
							--srcBlock;
							dstBlockArray = m_blocks.Get(srcBlock);
							srcIndex = dstBlockArray.Size() - 1;
						}
						if (srcIndex_ == -1)
						{
							Debug.Assert(srcBlock_ > 0);
							--srcBlock_;
							srcBlockArray = m_blocks.Get(srcBlock_);
							srcIndex_ = srcBlockArray.Size() - 1;
						}
						// n2 is the room in the write block and n3 is the number of readable
						// elements, which is capped at start in the start's own block. Each chunk
						// takes the smaller of the two.
						int n2 = (srcIndex_ + 1);
						int n3 = srcIndex + 1;
						if (srcBlock == dstBlock)
							n3 = n3 - dstIndex;
						int n = n2 < n3 ? n2 : n3;
						int srcIndex2 = srcIndex - n;
						int srcIndex2_ = srcIndex_ - n;
						srcBlockArray.SetRange(srcIndex2_ + 1, n,
							dstBlockArray, srcIndex2 + 1, true, 1);
						srcIndex = srcIndex2;
						srcIndex_ = srcIndex2_;
					}
			}
		}

		/// <summary>
		/// Overwrites count elements from start with elements of src. It walks the destination from
		/// its last position back to start. A forward copy reads src from its end downward; a
		/// backward copy reads src upward from srcStart.
		/// </summary>
		public void Write(int start,
			BlockArray<T> src,
			int srcStart,
			int count,
			bool bForward,
			int stride)
		{
			int dstBlockPower = m_blockPower;
			int dstBlock = (start + count - 1) >> dstBlockPower;
			int dstIndex = count + (start - (dstBlock << dstBlockPower)) - 1;
			int srcBlockPower = src.m_blockPower;
			// Despite its name, srcStartBlock is the destination block holding start, computed
			// with this array's block power.
			int srcStartBlock = start >> dstBlockPower;
			int dstStartIndex = start - (srcStartBlock << dstBlockPower);
			int currentSrcBlock;
			int currentSrcIndex;
			if (bForward)
				currentSrcIndex = count + srcStart - 1;
			else
			{
				currentSrcIndex = srcStart;
			}
			currentSrcBlock = currentSrcIndex >> srcBlockPower;
			int srcStartBlock_ = srcStart >> srcBlockPower;
			int srcIndex = currentSrcIndex - (currentSrcBlock << srcBlockPower);
			int srcStartIndex_ = srcStart - (srcStartBlock_ << srcBlockPower);
			DynamicArray<T> srcBlockArray = src.m_blocks.Get(currentSrcBlock);
			DynamicArray<T> dstBlockArray = m_blocks.Get(dstBlock);
			int blockSize = srcBlockArray.Size();
			for (; ; )
			{
				if (dstBlock == srcStartBlock && dstIndex == dstStartIndex - 1)
					break;
				if (bForward)
				{
					if (srcIndex == -1)
					{
						--currentSrcBlock;
						srcBlockArray = src.m_blocks.Get(currentSrcBlock);
						blockSize = srcBlockArray.Size();
						srcIndex = blockSize - 1;
					}
				}
				else
				{
					if (srcIndex == blockSize)
					{
						++currentSrcBlock;
						srcBlockArray = src.m_blocks.Get(currentSrcBlock);
						blockSize = srcBlockArray.Size();
						srcIndex = 0;
					}
				}

				if (dstIndex == -1)
				{
					--dstBlock;
					dstBlockArray = m_blocks.Get(dstBlock);
					dstIndex = dstBlockArray.Size() - 1;
				}
				int n2 = dstIndex + 1;
				// Each chunk is limited by the room back to start in the current destination block
				// and by what is left in the current source block. For example, with power 10,
				// writing 100 elements at 1000 first fills block 1 offsets 0..75 from src 24..99,
				// then block 0 offsets 1000..1023 from src 0..23.
				int n3 = bForward ? srcIndex + 1 : blockSize - srcIndex;
				int n2_ = n3;
				if (dstBlock == srcStartBlock)
					n2 = n2 - dstStartIndex;
				if (bForward && currentSrcBlock == srcStartBlock_)
					n2_ = n3 - srcStartIndex_;
				int n = n2 < n2_ ? n2 : n2_;
				int srcIndex2;
				if (bForward)
					srcIndex2 = srcIndex - n + 1;
				else
					srcIndex2 = srcIndex;
				int dstIndex2 = dstIndex - n;
				dstBlockArray.SetRange(dstIndex2 + 1, n, srcBlockArray, srcIndex2,
					bForward, stride);
				dstIndex = dstIndex2;
				if (bForward)
                {
					srcIndex -= n;
				}
                else
                {
					srcIndex = n + srcIndex;
				}
			}
		}

		/// <summary>
		/// Same walk as the BlockArray overload. A plain array has no blocks, so each chunk is
		/// limited only by the destination block.
		/// </summary>
		public void Write(int start, T[] src, int srcStart, int count,
			bool bForward, int stride)
		{
			int dstBlockPower = m_blockPower;
			int dstBlock = (start + count - 1) >> dstBlockPower;
			int dstIndex = count + (start - (dstBlock << dstBlockPower)) - 1;
			int startBlock = start >> dstBlockPower;
			int currentSrcIndex;
			int startIndex = start - (startBlock << dstBlockPower);
			if (!bForward)
				currentSrcIndex = srcStart;
			else
			{
				currentSrcIndex = count + srcStart - 1;
			}
			DynamicArray<T> dstBlockArray = m_blocks.Get(dstBlock);
			for (; ; )
			{
				if (dstBlock == startBlock && dstIndex == startIndex - 1)
					break;
				if (dstIndex == -1)
				{
					--dstBlock;
					dstBlockArray = m_blocks.Get(dstBlock);
					dstIndex = dstBlockArray.Size() - 1;
				}
				int n = dstIndex + 1;
				if (dstBlock == startBlock)
					n -= startIndex;
				int srcIndex;
				if (bForward)
					srcIndex = currentSrcIndex - n + 1;
				else
					srcIndex = currentSrcIndex;
				int dstIndex2 = dstIndex - n;
				dstBlockArray.SetRange(dstIndex2 + 1, n, src, srcIndex, bForward, stride);
				dstIndex = dstIndex2;
				if (bForward)
					currentSrcIndex -= n;
				else
				{
					currentSrcIndex = n + currentSrcIndex;
				}
			}
		}

		/// <summary>
		/// Fills a range that spans more than one block, block by block from the last one back to
		/// the block holding start.
		/// </summary>
		private void _SetRangeImpl(int start, int count, T value)
		{
			int blockPower = m_blockPower;
			int firstBlock = start >> blockPower;
			int droppedIndex = start + count - 1;
			int lastBlock = droppedIndex >> blockPower; //shift left and shift right -->perf.
		int mask = m_blockMask;
			int firstIndex = mask & start;
			int lastIndex = mask & droppedIndex;
			DynamicArray<T> block = m_blocks.Get(lastBlock);
			for (; ; )
			{
				if (lastBlock == firstBlock && lastIndex == firstIndex - 1)
					break;
				if (lastIndex == -1)
				{
					--lastBlock;
					block = m_blocks.Get(lastBlock);
					lastIndex = block.Size() - 1;
				}
				int elementCount = lastIndex + 1;
				if (lastBlock == firstBlock)
					elementCount -= firstIndex;
				int dstIndex = lastIndex - elementCount;
				block.SetRange(dstIndex + 1, elementCount, value);
				lastIndex = dstIndex;
			}
		}

		public void SetRange(int start, int count, T value)
		{
			Debug.Assert(start >= 0 && start + count <= m_size);
			if (count != 0)
			{
				int blockPower = m_blockPower;
				int block = start >> blockPower;
				int iInBlock = m_blockMask & start;
				Debug.Assert(blockPower >= 10);
				// The fast path applies when the range ends within the block holding start. For
				// example, with power 10, start 1000 and count 24 stays in block 0, but count 25
				// does not.
				if (iInBlock + count <= 1 << m_blockPower)
				{
					m_blocks.Get(block).SetRange(iInBlock, count, value);
				}
				else
				{
					_SetRangeImpl(start, count, value);
				}
			}
		}

		/// <summary>
		/// Inserts part of src at start by first shifting to make room and then writing. Count is
		/// clamped to the elements available after srcStart.
		/// </summary>
		public void Insert(int start,
			BlockArray<T> src,
			int srcStart,
			int count,
			bool bForward,
			int stride,
			int excessSpace)
		{
			if (start > m_size)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.index_out_of_bounds);
			}

			int n = src.m_size;
			if (srcStart >= n)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.index_out_of_bounds);
			}

			if (srcStart + count > n)
            {
				count = n - srcStart;
			}

			Shift(start, count, excessSpace);
			// When inserting from itself, the Shift has already moved any source elements at or
			// after start up by count. A source range that straddles start throws, and at that
			// point the array is already shifted.
			if (this == src) // self append!
			{
				if (srcStart >= start)
                {
					srcStart = count + srcStart;
				}
				else if (srcStart + count > start)
				{
					if (GeometryException.m_assertOnException)
						Debug.Assert(false);
					throw new GeometryException(GeometryException.Reason.not_implemented);
				}
			}
			Write(start, src, srcStart, count, bForward, stride);
		}

		/// <summary>
		/// Opens a gap of count at start and fills it with value.
		/// </summary>
		public void Insert(int start, T value,
			int count, int excessSpace)
		{
			if (start > m_size)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.index_out_of_bounds);
			}
			Shift(start, count, excessSpace);
			SetRange(start, count, value);
		}

		/// <summary>
		/// Opens a gap at start and copies count array elements into it.
		/// </summary>
		public void Insert(int start, T[] src, int srcStart,
			int count, bool bForward, int stride,
			int excessSpace)
		{
			if (start > m_size)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.index_out_of_bounds);
			}
			Shift(start, count, excessSpace);
			Write(start, src, srcStart, count, bForward, stride);
		}

		/// <summary>
		/// Drops the last element and removes the last block once it is empty, so the next append
		/// reaches a block with room. It does nothing when there are no blocks.
		/// </summary>
		public void RemoveLast()
		{				
			if (m_blocks?.IsEmpty() == false)
			{
				var block = m_blocks.GetLast();
				block.RemoveLast();
				if (block.Size() == 0)
				{
					m_blocks.RemoveLast();
				}
				m_size--;
			}
		}

		public int GetBlockSize()
		{
			Debug.Assert(m_blockPower >= 10);
			return 1 << m_blockPower;
		}

		public int GetBlockPower()
		{
			return m_blockPower;
		}

		public int GetBlockMask()
		{
			return m_blockMask;

		}

		public int GetBlockElementCount(int block)
		{
			return m_blocks.Get(block).Size();
		}

		public int GetBlockCount()
		{
			return m_blocks == null ? 0 : m_blocks.Size();
		}

		public T Get(int block, int indexInBlock)
		{
			return m_blocks.Get(block).Get(indexInBlock);
		}	

		/// <summary>
		/// Locates an element by shift and mask. For example, with power 10, index 2500 is block 2,
		/// offset 452.
		/// </summary>
		public T Get(int index)
		{			
			Debug.Assert(index >= 0 && index < m_size);
			return m_blocks.Get(index >> m_blockPower).Get(m_blockMask & index);
		}

		public void Set(int block, int indexInBlock, T value)
		{
			m_blocks.Get(block).Set(indexInBlock, value);
		}

		public void Set(int index, T value)
		{
			Debug.Assert(index >= 0 && index < m_size);
			m_blocks.Get(index >> m_blockPower).Set(m_blockMask & index, value);
		}

		public int Size()
		{
			return m_size;
		}		

		/// <summary>
		/// Exchanges all four fields so each array keeps a consistent size, power and mask.
		/// Swapping with itself does nothing.
		/// </summary>
		public void Swap(BlockArray<T> other)
		{
			if (this != other)
			{
				var tmp = m_blocks;
				m_blocks = other.m_blocks;
				other.m_blocks = tmp;
				int tmpInt = other.m_blockPower;
				other.m_blockPower = m_blockPower;
				m_blockPower = tmpInt;
				int tmpInt2 = other.m_blockMask;
				other.m_blockMask = m_blockMask;
				m_blockMask = tmpInt2;
				int tmpInt3 = other.m_size;
				other.m_size = m_size;
				m_size = tmpInt3;
			}
		}

		/// <summary>
		/// Builds a new array from the same block size and gives it a new block list holding each
		/// block's own Clone, then copies the size.
		/// </summary>
		public override Object Clone()
		{
			int blockPower = m_blockPower;
			Debug.Assert(blockPower >= 10);
			int blockSize = 1 << blockPower;
			var dstBlockArray = new BlockArray<T>(blockSize);
			var blocks = m_blocks;
			if (blocks != null)
			{
				int blockCount = blocks.Size();
				var newBlocks =
					new DynamicArray<DynamicArray<T>>(blockCount);
				for (int i = 0; i < blockCount; i++)
				{
					newBlocks.Add((DynamicArray<T>)m_blocks.Get(i).Clone());
				}
				dstBlockArray.m_blocks = newBlocks;
			}
			dstBlockArray.m_size = m_size;
			return dstBlockArray;
		}

		/// <summary>
		/// Copies at most maxsize leading elements. Whole blocks are cloned, and the final partial
		/// block is cut with RestrictedClone. For example, with power 10 and 2500 elements, 2 full
		/// blocks are cloned plus one of 452.
		/// </summary>
		public BlockArray<T> RestrictedClone(int maxsize)
		{
			int blockPower = m_blockPower;
			Debug.Assert(blockPower >= 10);
			int blockSize = 1 << blockPower;
			var res = new BlockArray<T>(blockSize);

			int newSize = Math.Min(m_size, maxsize);

			if (m_blocks != null)
			{
				Debug.Assert(m_blockPower >= 10);
				var exp = m_blockPower;
				int eqBlockCount = newSize / (1 << exp);
				Debug.Assert(m_blockPower >= 10);
				int lastBlockSize = newSize - (1 << m_blockPower) * eqBlockCount;
				var newBlocks = new DynamicArray<DynamicArray<T>>(
					(lastBlockSize > 0 ? 1 : 0) + eqBlockCount);
				for (int i = 0; i < eqBlockCount; i++)
				{
					newBlocks.Add((DynamicArray<T>)m_blocks.Get(i).Clone());
				}
				if (lastBlockSize > 0)
				{
					newBlocks.Add(m_blocks.Get(eqBlockCount).RestrictedClone(lastBlockSize));
				}

				res.m_blocks = newBlocks;
			}
			res.m_size = newSize;

			return res;
		}

		/// <summary>
		/// Trims the block list and, when there are fewer than 3 blocks, also trims the last block.
		/// </summary>
		public void TrimExcess()
		{
			var blocks = m_blocks;
			if (blocks != null)
			{
				blocks.TrimExcess();
				if (m_blocks.Size() < 3)
				{
					m_blocks.GetLast().TrimExcess();
				}
			}
		}

		/// <summary>
		/// Empties the block list and resets the size. When there is no list, nothing changes.
		/// </summary>
		public void Clear()
		{
			var blocks = m_blocks;
			if (blocks != null)
			{
				blocks.Clear();
				m_size = 0;
			}
		}

		public int EstimateMemoryOverhead()
		{
			return 0;		
		}


		/// <summary>
		/// Handles resizes that change the block count, which Resize guarantees.
		/// </summary>
		private void _ResizeImpl(int size, T defaultValue, bool bUseDefaultValue)
		{
			Debug.Assert(m_blockPower >= 10);
			var exp = m_blockPower;
			var blockCount_ = size + (1 << exp) - 1 >> exp;

			Debug.Assert(blockCount_ != m_blocks.Size());

			// Shrinking removes whole blocks from the end, then cuts the new last block to the
			// remainder. A target of 0 removes every block.
			if (blockCount_ <= m_blocks.Size())
			{
				int i = m_blocks.Size() - 1;
				if (i >= blockCount_)
                {
					do
					{
						m_size -= m_blocks.GetLast().Size();
						m_blocks.Remove(i);
						--i;
					} while (i >= blockCount_);
				}

				Debug.Assert(blockCount_ == m_blocks.Size());
				if (blockCount_ > 0)
				{
					Debug.Assert(m_blockPower >= 10);
					int lastBlockSize = (size - ((1 << m_blockPower) * (blockCount_ - 1)));

					if (bUseDefaultValue)
					{
						m_blocks.GetLast().Resize(lastBlockSize, defaultValue);
					}
					else
					{
						m_blocks.GetLast().Resize(lastBlockSize);
					}
				}
			}
			else
			{
				// Growing fills the current last block to a full block, adds full blocks up to
				// blockCount_ - 1, then appends a final block holding the remainder. For example,
				// going from 1500 to 5000 elements with power 10 fills block 1, adds 2 full
				// blocks, then adds one of 904.
				var block = m_blocks.GetLast();
				Debug.Assert(m_blockPower >= 10);
				block.SetCapacity(1 << m_blockPower);
				if (bUseDefaultValue)
				{
					Debug.Assert(m_blockPower >= 10);
					block.Resize(1 << m_blockPower, defaultValue);
				}
				else
				{
					Debug.Assert(m_blockPower >= 10);
					block.Resize(1 << m_blockPower);
				}
				int numAdds = m_blocks.Size();
				int numBlocks = blockCount_ - 1;
				// The guard is needed because the do-while always runs at least once.
				if (numAdds < numBlocks)
				{
					int nAdds = numBlocks - numAdds;
					do
					{
						Debug.Assert(m_blockPower >= 10);
						DynamicArray<T> newBlock = new DynamicArray<T>(1 << m_blockPower);
						m_blocks.Add(newBlock);
						Debug.Assert(m_blockPower >= 10);
						newBlock.SetCapacity(1 << m_blockPower);
						if (bUseDefaultValue)
						{
							Debug.Assert(m_blockPower >= 10);
							newBlock.Resize(1 << m_blockPower, defaultValue);
						}
						else
						{
							Debug.Assert(m_blockPower >= 10);
							newBlock.Resize(1 << m_blockPower);
						}
						--nAdds;
					} while (nAdds > 0);
				}
				Debug.Assert(m_blockPower >= 10);
				// When size is an exact multiple of the block size, the remainder is a full block.
				// For example, 4096 gives 1024, so the appended last block is full.
				int lastBlockSize_ = (size - ((1 << m_blockPower) * (blockCount_ - 1)));
				if (lastBlockSize_ > 0)
				{
					var lastBlock = new DynamicArray<T>(lastBlockSize_);
					m_blocks.Add(lastBlock);
					if (bUseDefaultValue)
					{
						lastBlock.Resize(lastBlockSize_, defaultValue);
					}
					else
					{
						lastBlock.Resize(lastBlockSize_);
					}
				}
			}		
			m_size = size;
		}
	}
};
