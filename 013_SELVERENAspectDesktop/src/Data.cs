/*
 * Holds the descriptive fields of one part as plain strings with public setters. The unit cost is
 * kept as text, so no number parsing or validation happens here.
 */
namespace SELVEREN.Aspect.Desktop
{
    public class Data
    {
        public Data(string partLabel, string partType, string partManufacturer, string partDescription, string partUnitCost)
        {
            this.PartLabel = partLabel;
            this.PartType = partType;
            this.PartManufacturer = partManufacturer;
            this.PartDescription = partDescription;
            this.PartUnitCost = partUnitCost;
        }

        public string PartLabel { get; set; }

        public string PartType { get; set; }


        public string PartManufacturer { get; set; }


        public string PartDescription { get; set; }


        public string PartUnitCost { get; set; }
    }
}
