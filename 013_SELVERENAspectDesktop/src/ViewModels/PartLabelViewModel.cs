/*
 * Presents a FeatureLabel for editing: Value reads and writes the label's text directly, and
 * IDataErrorInfo flags an empty text as an error on the Value column.
 */
using System;

using GalaSoft.MvvmLight;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class PartLabelViewModel : ViewModelBase, System.ComponentModel.IDataErrorInfo
    {
        public PartLabelViewModel(SELVEREN.Aspect.Features.FeatureLabel featureLabel)
        {
            if (featureLabel == null)
            {
                throw new ArgumentNullException("featureLabel");
            }

            FeatureLabel = featureLabel;
            // DisplayedValue is a snapshot of the text at construction and does not follow later
            // edits made through Value.
            DisplayedValue = FeatureLabel.Text;
        }

        public string DisplayedValue { get; private set; }

        public SELVEREN.Aspect.Features.FeatureLabel FeatureLabel { get; private set; }

        public string Value
        {
            get { return FeatureLabel.Text; }
            set
            {
                // The change notification is raised on every set, even when the text is unchanged.
                FeatureLabel.Text = value;
                RaisePropertyChanged("Value");
            }
        }

        public string this[string columnName]
        {
            get
            {
                if ("Value".Equals(columnName) && string.IsNullOrEmpty(FeatureLabel.Text))
                {
                    return "Enter a value for the label.";
                }

                return null;
            }
        }

        public string Error
        {
            // An empty string means no object-level error; only the per-column error is reported.
            get { return string.Empty; }
        }
    }
}
