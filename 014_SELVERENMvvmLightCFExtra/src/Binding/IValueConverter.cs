namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// Determines how to convert between a target and source value.
    /// </summary>
    /// <typeparam name="TTarget">The target/source type.</typeparam>
    /// <typeparam name="TSource">The source/target type.</typeparam>
    public interface IValueConverter<TTarget, TSource>
    {
        /// <summary>
        /// Converts from the target value into the source value.
        /// </summary>
        /// <param name="value">The target value.</param>
        /// <returns>The source value.</returns>
        TTarget FromSource(TSource value);

        /// <summary>
        /// Converts from the source value into the target value.
        /// </summary>
        /// <param name="value">The source value.</param>
        /// <returns>The target value.</returns>
        TSource ToSource(TTarget value);
    }
}
