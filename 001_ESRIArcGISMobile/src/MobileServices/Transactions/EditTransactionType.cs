/*
 * Kinds of feature edit a transaction records, and a callback signature that takes an abort flag.
 */
namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
    #region EditTransactionType

    internal enum EditTransactionType
    {
        DeleteFeature = 0,
        ModifyFeature = 1,
        AddNewFeature = 2
    }

    #endregion

    internal delegate void TransactionCallbackDelegate(bool abort);
}
