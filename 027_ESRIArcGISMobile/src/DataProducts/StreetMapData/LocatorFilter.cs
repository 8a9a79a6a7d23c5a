/*
 * Describes one filter of a street map locator: its name, the characters it accepts, its current
 * text and its location type, with calls to add or remove input. The getters return fixed values:
 * an empty array, an empty string and Address.
 */
namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
	public class LocatorFilter
	{
	    public LocatorFilter(){}

		public char[] AvailableCharacters
		{ 
			get 
			{
				return new char[]{};
			}
		}

		public string CurrentFilter
		{
            get { return ""; }
        }

		public string Name
		{
            set { ;}
		}

		public LocationType LocationType
		{
			get
			{
                return LocationType.Address;
			}
		}

		public void AppendToFilter(string text) {  }
		public void AppendToFilter(char character) {  }
		public void RemoveAllCharacters() {  }
		public void RemoveLastCharacters() {  }

		public void Dispose() {  }
		protected virtual void Dispose(bool disposing) {  }
	}
}
