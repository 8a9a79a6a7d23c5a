/*
 * Holds one text string for binding and raises a Text change notification on every set, including
 * from the constructor and when the value is unchanged.
 */
using GalaSoft.MvvmLight;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class TextBlockViewModel : ViewModelBase
    {
        string _text;
        public TextBlockViewModel(string text)
        {
            Text = text;
        }
        public string Text
        {
            get { return _text; }
            set
            {
                _text = value;
                RaisePropertyChanged("Text");
            }
        }
        
    }
}
