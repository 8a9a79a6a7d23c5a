/*
 * Holds one horizon outline as point pairs in coord, with integer kind, inclusive and replicate
 * flags. nump is read from the first element of an array as the number of horizons in it. setCoord
 * and copyTo give each horizon its own coordinate array.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeHorizon
	{
		internal int nump;
		internal int kind;
		internal int inclusive;
		internal int replicate;
		internal int size;
		internal double[,] coord;

		public PeHorizon ()
		{
			this.nump = 0;
			this.kind = 0;
			this.inclusive = 0;
			this.replicate = 0;
			this.size = 0;
			this.coord = null;
		}

		public void setKind (int k)
		{
			this.kind = k;
		}

		public void setInclusive(int i)
		{
			this.inclusive = i;
		}

		public void setReplicate(int r)
		{
			this.replicate = r;
		}

		/// <summary>
		/// Copies the first size rows into a new size-by-2 array, so size must not exceed the
		/// source's row count. A null source clears coord and sets size to 0.
		/// </summary>
		public void setCoord (double[,] coord, int size)
		{
			int i;

			if (coord == null)
			{
				this.coord = null;
				this.size = 0;
			}
			else
			{
				this.size = size;
				this.coord = new double[this.size,2];
				for (i = 0; i < this.size; ++i)
				{
					this.coord[i,0] = coord[i,0];
					this.coord[i,1] = coord[i,1];
				}
			}
			return;
		}

		public void copyTo (PeHorizon newHorizon)
		{
			if (newHorizon == null)
			{
				newHorizon = new PeHorizon();
			}
			newHorizon.inclusive = this.getInclusive();
			newHorizon.kind = this.getKind();
			newHorizon.nump = this.getNump();
			newHorizon.replicate = this.getReplicate();
			newHorizon.setCoord(this.coord, this.size);
		}

		public static void Delete (PeHorizon[] horizon)
		{
			int i, num;

			if (horizon != null)
			{
				// Only the first nump entries lose their coordinates, with the count taken from
				// horizon[0].
				num = horizon[0].nump;
				for (i = 0; i < num; ++i)
				{
					horizon[i].coord = null;
				}
			}
		}
      
      public int getNump() { return nump; }
      public int getKind() { return kind; }
      public int getInclusive() { return inclusive; }
      public int getReplicate() { return replicate; }
      public int getSize() { return size; }
      public double[,] getCoord() { return coord; }
	}
}
