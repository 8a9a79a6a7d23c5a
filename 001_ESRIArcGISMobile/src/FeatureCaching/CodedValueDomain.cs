using System;
using System.ComponentModel;
using System.Data;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// A coded value domain (or the subtypes) of a feature source: one row per code, with the
    /// code in the first column and its label in the second.
    /// </summary>
    [Serializable]
    [DesignerCategory("code"), DesignTimeVisible(false)]
    public sealed class CodedValueDomain : DataTable, IDomain
    {
        internal CodedValueDomain(string name, Type codeType)
            : base(name)
        {
            Columns.Add("Code", codeType);
            Columns.Add("Value", typeof(string));
            // The code is the primary key, so duplicate codes are rejected and Validate finds a
            // code by key.
            PrimaryKey = new DataColumn[] { Columns[0] };
        }

        /// <summary>
        /// True when the value is one of the codes (not a label).
        /// </summary>
        public bool Validate(object proposedValue)
        {
            return proposedValue != null && proposedValue != DBNull.Value && Rows.Contains(proposedValue);
        }
    }
}
