/*
 * Stores three ints and exposes them by position through an indexer, so code can loop over index 0
 * to 2 instead of naming each field.
 */
namespace SolriRo;


internal struct ThreeInts
{
    public int m_0;
    public int m_1;
    public int m_2;
    /// <summary>
    /// Indexes outside 0 to 2 read as 0, and writes to them have no effect; no exception is raised.
    /// </summary>
    public int this[int index]
    {
        get
        {
            int value = 0;
            switch (index)
            {
            case 0:
                value = this.m_0;
                break;
            case 1:
                value = this.m_1;
                break;
            case 2:
                value = this.m_2;
                break;
            }
            return value;
        }

        set
        {
            switch (index)
            {
            case 0:
                this.m_0 = value;
                break;
            case 1:
                this.m_1 = value;
                break;
            case 2:
                this.m_2 = value;
                break;
            }
        }
    }
}
