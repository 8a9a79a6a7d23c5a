/*
 * Base view model for naming an item: the name is stripped of characters not allowed in file names
 * or paths as it is set, and IDataErrorInfo validation on ItemName rejects a blank name or a
 * changed name that the supplied predicate reports as taken.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Text.RegularExpressions;

using GalaSoft.MvvmLight;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public abstract class ItemInfoViewModel : ViewModelBase, IDataErrorInfo
    {
        private readonly Predicate<string> _isNameUniquePredicate;
        private readonly string _savedName;

        private string _invalidCharacters;
        private string _name;

        /// <summary>
        /// The predicate is required; the initial name is also kept as the saved name, and a
        /// current name equal to it skips the duplicate check.
        /// </summary>
        protected ItemInfoViewModel(Predicate<string> isNameUniquePredicate, string name)
        {
            if (isNameUniquePredicate == null)
            {
                throw new ArgumentNullException("isNameUniquePredicate");
            }

            _isNameUniquePredicate = isNameUniquePredicate;
            ItemName = name;

            _savedName = name;
        }

        public string Error
        {
            get { return string.Empty; }
        }

        public string ItemName
        {
            get { return _name; }
            set
            {
                _name = RemoveInvalidCharacters(value);
                RaisePropertyChanged("ItemName");
            }
        }

        /// <summary>
        /// Returns null when valid; any column other than ItemName is never reported invalid.
        /// </summary>
        public virtual string this[string columnName]
        {
            get
            {
                string result = null;

                switch (columnName)
                {
                    case "ItemName":
                        if (string.IsNullOrEmpty(ItemName.Trim()))
                        {
                            result = "Please enter a project name.";
                        }
                        else if (ItemName != _savedName && _isNameUniquePredicate(ItemName))
                        {
                            // Only verify unique project names for a changed name, or else
                            // the OK button will always be disabled for an existing project
                            // since that project's name is always unique.
                            result = "A project with the specified name already exists.";
                        }
                        break;
                }

                return result;
            }
        }

        /// <summary>
        /// The pattern is a regex character class of both invalid-character sets, escaped and built
        /// once per instance; for example "a/b" becomes "ab". The name must not be null, as
        /// Regex.Replace rejects null input.
        /// </summary>
        private string RemoveInvalidCharacters(string fileName)
        {
            if (_invalidCharacters == null)
            {
                _invalidCharacters = "[" + Regex.Escape(new string(Path.GetInvalidFileNameChars()) +
                    new string(Path.GetInvalidPathChars())) +
                    "]";
            }

            return Regex.Replace(fileName, _invalidCharacters, string.Empty);
        }
    }
}
