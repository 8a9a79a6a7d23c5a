/*
 * Holds editable project details on top of ItemInfoViewModel's name handling. Each setter raises a
 * change notification by property name. The indexer adds required-field checks for Location and
 * CreatedBy after the base checks.
 */
using System;
using SELVEREN.Aspect.Properties;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class ProjectInfoViewModel : ItemInfoViewModel
    {
        private string _createdBy;
        private DateTime _creationDate;
        private string _jobNumber;
        private string _location;
        private string _notes;
      
        public ProjectInfoViewModel(Predicate<string> isNameUniquePredicate, string name, string location, string createdBy, string jobNumber, string notes, DateTime creationDate)
            : base(isNameUniquePredicate, name)
        {
            // The base constructor has already received the predicate before this check runs,
            // because the initializer is called first.
            if (isNameUniquePredicate == null)
                throw new ArgumentNullException("isNameUniquePredicate");

            // Values are assigned through the properties, so each raises its change notification
            // during construction.
            Location = location;
            CreatedBy = createdBy;
            Notes = notes;
            JobNumber = jobNumber;
            CreationDate = creationDate;
        }

        public string CreatedBy
        {
            get { return _createdBy; }
            // The string passed must match the property name exactly, or bound views will not
            // refresh.
            set { _createdBy = value; RaisePropertyChanged("CreatedBy"); }
        }

        public DateTime CreationDate
        {
            get { return _creationDate; }
            set { _creationDate = value; RaisePropertyChanged("CreationDate"); }
        }

        public string JobNumber
        {
            get { return _jobNumber; }
            set { _jobNumber = value; RaisePropertyChanged("JobNumber"); }
        }

        public string Location
        {
            get { return _location; }
            set { _location = value; RaisePropertyChanged("Location"); }
        }

        public string Notes
        {
            get { return _notes; }
            set { _notes = value; RaisePropertyChanged("Notes"); }
        }
        
        /// <summary>
        /// A base error wins. For example, "Location" with an empty Location and no base error
        /// returns "Please enter a location.", and a whitespace-only Location passes.
        /// </summary>
        public override string this[string columnName]
        {
            get
            {
                string error = base[columnName];
                if (!string.IsNullOrEmpty(error)) return error;

                switch (columnName)
                {
                    case "Location":
                        if (string.IsNullOrEmpty(Location))
                        {
                            return "Please enter a location.";
                        }
                        break;
                    case "CreatedBy":
                        if (string.IsNullOrEmpty(CreatedBy))
                        {
                            return "Please enter a creator name.";
                        }
                        break;
                }
                // Here error is the base result, which is null or empty, so it means the value is
                // valid.
                return error;
            }
        }
    }
}
