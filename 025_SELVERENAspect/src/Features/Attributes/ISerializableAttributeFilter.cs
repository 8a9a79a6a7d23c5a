/*
 * A serializable filter that applies to one attribute, named by AttributeName.
 */
namespace SELVEREN.Aspect.Features.Attributes
{
    public interface ISerializableAttributeFilter : ISerializableFilter
    {
        string AttributeName { get; }
    }
}
