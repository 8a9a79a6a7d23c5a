/*
 * Values are 0, 1 and 2, not bit flags, so Bold and Italic cannot be combined.
 */
namespace SELVEREN.Aspect.Features
{
    public enum LabelFontStyle
    {
        Regular,
        Bold,
        Italic
    }
}
