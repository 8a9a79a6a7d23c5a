/*
 * Carries a part key plus the name and value of one catalog attribute to event subscribers, all
 * set once in the constructor and read-only afterwards.
 */
using System;
using SELVEREN.Aspect.DataStorage;


namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class PartCatalogAttributeValueChangedEventArgs : EventArgs
    {
        public PartCatalogAttributeValueChangedEventArgs(Key partKey, string attributeName, string attributeValue)
        {
            PartKey = partKey;
            AttributeName = attributeName;
            AttributeValue = attributeValue;
        }

        public Key PartKey { get; private set; }
        public string AttributeName { get; private set; }
        public string AttributeValue { get; private set; }
    }
}
