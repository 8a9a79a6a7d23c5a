/*
 * Coded-value domain kept as a table of Code and Value rows. Validate is a primary-key lookup of
 * the proposed value.
 */
using System;
using System.Data;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    [Serializable]
    [DesignerCategory("code"), DesignTimeVisible(false)]
    public sealed class CodedValueDomain : DataTable, IDomain
    {
        internal CodedValueDomain(string name, Type codeType)
            : base(name)
        {
            Columns.Add("Code", codeType);
            Columns.Add("Value", typeof(string));

            // Making Code the primary key is what lets Rows.Contains find a row by its code.
            PrimaryKey = new DataColumn[] { Columns[0] };
        }

        #region IDomain Members

        public bool Validate(object proposedValue)
        {
            return Rows.Contains(proposedValue);
        }

        #endregion
    }
}
