/*
 * Converts between a filter's serializable form and a live filter bound to project storage.
 */
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes
{
    public interface ISerializableFilter
    {
        IAttributeFilter GetAttributeFilter(IProjectStorage storage);

        ISerializableFilter GetSerializableFilter();
    }
}
