/*
 * Filter tree node with a multi-filter parent; it builds an IAttributeFilter and reports IsSlow.
 */
using System.ComponentModel;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public interface IFilterNode : INotifyPropertyChanged
	{
		IEditableMultiFilter Parent { get; }
		IAttributeFilter GetAttributeFilter();
		bool IsSlow { get; }
	}
}
