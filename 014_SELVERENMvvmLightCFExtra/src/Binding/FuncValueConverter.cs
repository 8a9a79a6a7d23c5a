using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding {

	/// <summary>
	/// Implements IValueConverter with two supplied delegates. FromSource maps a TTarget value to
	/// TSource through the first delegate, and ToSource maps a TSource value to TTarget through the
	/// second. Both delegates are required at construction, so neither method can reach a null
	/// delegate.
	/// </summary>
	public class FuncValueConverter<TSource, TTarget> : IValueConverter<TSource, TTarget> {

		private readonly Func<TTarget, TSource> _fromSourceConverter;
		private readonly Func<TSource, TTarget> _toSourceConverter;

		public FuncValueConverter (Func<TTarget, TSource> fromSourceConverter, Func<TSource, TTarget> toSourceConverter) {
			if (fromSourceConverter == null) {
				throw new ArgumentNullException("fromSourceConverter");
			}
			if (toSourceConverter == null) {
				throw new ArgumentNullException("toSourceConverter");
			}
			_fromSourceConverter = fromSourceConverter;
			_toSourceConverter = toSourceConverter;
		}

		#region IValueConverter<TSource,TTarget> Members

		public TSource FromSource (TTarget value) {
			return _fromSourceConverter(value);
		}

		public TTarget ToSource (TSource value) {
			return _toSourceConverter(value);
		}

		#endregion

	}

}
