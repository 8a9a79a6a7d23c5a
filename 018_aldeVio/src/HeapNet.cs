/*
 * Keeps a binary heap in a DynamicArray, with the children of index i at 2i+1 and 2i+2, ordered by
 * a caller-supplied Comparison. MakeHeap orders an arbitrary array by sifting down every index
 * that has children. PushHeap appends an element and sifts it up, while PopHeap removes the root
 * and sifts the moved last element down through Heapify.
 */
using System;
using System.Diagnostics;

namespace aldeVio
{
	class HeapNet<T>
	{
		public static void MakeHeap(DynamicArray<T> v, Comparison<T> c)
		{
			int len = v.Size();
			// For len 7 the loop visits 2, 1 and 0, the only indices with children; for len 0 or 1
			// it does nothing.
			for (int parent = len >> 1; parent-- > 0;)
				Heapify(v, parent, c);
		}

		public static void PushHeap(DynamicArray<T> v, T element, Comparison<T> c)
		{
			v.Add(element);

			int hole = v.Size() - 1;
			if (hole > 0)
			{
				Debug.Assert(true);
				int parent = (hole - 1) >> 1;
				T elementParent = v.Get(parent);
				// Any negative comparison result moves an element, here and in Heapify.
				// Zero or a positive value counts as already in order.
				if (c(elementParent, element) < 0)
				{
					do
					{
						v.Set(hole, elementParent);
						hole = parent;
						if (parent == 0)
							break;
						Debug.Assert(parent > 0);
						parent = (parent - 1) >> 1;

						elementParent = v.Get(parent);
					} while (c(elementParent, element) < 0);
				}
			}

			// If the element never moved, it already sits in the last slot from Add, so no write
			// is needed.
			if (hole < v.Size() - 1)
				v.Set(hole, element);
		}

		public static T PopHeap(DynamicArray<T> v, Comparison<T> c)
		{
			if (v.Size() == 0)
			{
				if (GeometryException.m_assertOnException)
					Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.invalid_call);
			}

			T element = v.Get(0);
			T lastElement = v.Get(v.Size() - 1);

			// The last element refills the root so the array stays contiguous; with one element
			// the array ends up empty and Heapify is skipped.
			v.Set(0, lastElement);
			v.RemoveLast();

			if (v.Size() > 0)
				Heapify(v, 0, c);

			return element;
		}

		public static void Heapify(DynamicArray<T> v, int parent, Comparison<T> c)
		{
			while (true)
			{
				Debug.Assert(parent >= 0);
				int left = parent * 2 + 1;
				Debug.Assert(parent >= 0);
				int right = parent * 2 + 2;

				int len = v.Size();
				int swapElement = parent;

				T elementparent = v.Get(parent);
				T elementleft = default(T);
				T elementright = default(T);

				if (left <= len - 1)
				{
					elementleft = v.Get(left);
					if (c(elementparent, elementleft) < 0)
						swapElement = left;
				}

				if (right <= len - 1)
				{
					elementright = v.Get(right);
					// When both children outrank the parent, the higher of the two moves up:
					// parent 2, left 5, right 7 under ordinary comparison swaps with right.
					if (swapElement == left)
					{
						if (c(elementleft, elementright) < 0)
							swapElement = right;
					}
					else if (c(elementparent, elementright) < 0)
						swapElement = right;
				}

				if (swapElement == parent)
					break;

				if (swapElement == left)
				{
					v.Set(parent, elementleft);
					v.Set(left, elementparent);
				}
				else
				{
					v.Set(parent, elementright);
					v.Set(right, elementparent);
				}
				parent = swapElement;
			}
		}

		public static int ParentOf(int i)
		{
			Debug.Assert(i > 0);
			return (i - 1) >> 1;
		}

		public static int LeftOf(int i)
		{
			Debug.Assert(i >= 0);
			return (i << 1) + 1;
		}

		public static int RightOf(int i)
		{
			Debug.Assert(i >= 0);
			return (i << 1) + 2;
		}
	}
}
