/*
 * Carries a catalog feature selection: the part key, its category values and the additional info
 * fields. The constructor stores the list references as passed, and the properties cannot be
 * reassigned from outside.
 */
using System;
using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Catalog
{
  public class CatalogFeatureSelectedEventArgs : EventArgs
  {
    public CatalogFeatureSelectedEventArgs(Key partKey, IList<CatalogAttributeValue> categoryValues, IList<InFieldAttribute> additionalInfoFields)
    {
      PartKey = partKey;
      AdditionalInfoFields = additionalInfoFields;
      CategoryValues = categoryValues;
    }

    public IList<InFieldAttribute> AdditionalInfoFields { get; private set; }

    public IList<CatalogAttributeValue> CategoryValues { get; private set; }

    public Key PartKey { get; private set; }
  }
}
