/*
 * List entry that pairs a key name with the text shown to the user, both read-only from outside.
 */
namespace SELVEREN.Aspect.Mobile.ViewModels
{
    public class SimpleListItem
    {
        public SimpleListItem(string name, string displayName)
        {
            Name = name;
            DisplayName = displayName;
        }

        public string Name { get; private set; }

        public string DisplayName { get; private set; }
    }
}
