/*
 * Converts between comma-separated text and scale-bar unit-label objects for design-time property
 * editing. ConvertFrom splits the text and uses the part count to pick a type: three parts build
 * metric labels, four build US customary labels. Both are created by reflection from an assembly
 * that the designer's type resolution service locates. ConvertTo turns a value back into text, or
 * into an InstanceDescriptor for code serialization.
 */
using System;
using System.ComponentModel.Design.Serialization;
using System.ComponentModel;
using System.Reflection;
using System.ComponentModel.Design;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class ScaleBarUnitLabelsConverter : ExpandableObjectConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            if (sourceType == typeof(string))
            {
              return true;
            }
            return base.CanConvertFrom(context, sourceType);
        }

        public override bool CanConvertTo(ITypeDescriptorContext context, Type sourceType)
        {
          // Accepting InstanceDescriptor lets designer code serialization ask this converter how
          // to recreate the object.
          if (sourceType == typeof(InstanceDescriptor))
          {
            return true;
          }
          return base.CanConvertTo(context, sourceType);
        }

        public override String ToString()
        {
            // Returns the converter's class name, not any converted value.
            return GetType().Name;
        }

        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
        {
            if (value is string)
            {
                string[] values = { };
                int numOfParams = 0;
                try
                {
                    // Parts are kept as split, untrimmed, so "km, m, cm" gives three parts and the
                    // last two keep their leading spaces.
                    values = ((string)value).Split(',');
                    numOfParams = values.Length;

                    // This needs a non-null context that provides the service; otherwise the
                    // exception is caught and becomes an ArgumentException below.
                    ITypeResolutionService typeRes = (ITypeResolutionService)context.GetService(typeof(ITypeResolutionService));
                    AssemblyName assemblyForScaleBarNames = new AssemblyName("ESRI.ArcGIS.Mobile");
                    Assembly assemblyForScaleBar = typeRes.GetAssembly(assemblyForScaleBarNames);
                    if (numOfParams == 3)
                    {
                        Object metricUnits = assemblyForScaleBar.CreateInstance("ESRI.ArcGIS.Mobile.MetricUnitLabels");
                        Type type = metricUnits.GetType();
                        PropertyInfo propInfo = type.GetProperty("Kilometer");
                        // The parts fill Kilometer, Meter and Centimeter in that order, e.g.
                        // "km,m,cm" sets Kilometer to "km".
                        propInfo.SetValue(metricUnits, values[0], null);
                        propInfo = type.GetProperty("Meter");
                        propInfo.SetValue(metricUnits, values[1], null);
                        propInfo = type.GetProperty("Centimeter");
                        propInfo.SetValue(metricUnits, values[2], null);

                        return metricUnits;
                    }
                    else if (numOfParams == 4)
                    {
                        Object uscostumaryUnits = assemblyForScaleBar.CreateInstance("ESRI.ArcGIS.Mobile.USCustomaryUnitLabels");
                        Type type = uscostumaryUnits.GetType();
                        // Four parts fill Miles, Yards, Feet and Inches in order, e.g.
                        // "mi,yd,ft,in".
                        PropertyInfo propInfo = type.GetProperty("Miles");
                        propInfo.SetValue(uscostumaryUnits, values[0], null);
                        propInfo = type.GetProperty("Yards");
                        propInfo.SetValue(uscostumaryUnits, values[1], null);
                        propInfo = type.GetProperty("Feet");
                        propInfo.SetValue(uscostumaryUnits, values[2], null);
                        propInfo = type.GetProperty("Inches");
                        propInfo.SetValue(uscostumaryUnits, values[3], null);

                        return uscostumaryUnits;
                    }
                    // Any other count, such as an empty string (one part) or two parts, goes to
                    // the base, and any exception it throws is swallowed by the catch below.
                    return base.ConvertFrom(context, culture, value);
                }
                catch
                {
                }

                // Every failure in the try block ends here as a bare ArgumentException, without
                // the original exception.
                throw new ArgumentException(); 
            }
            return base.ConvertFrom(context, culture, value);
        }

        /// <summary>
        /// A request for an InstanceDescriptor gets one built on the parameterless constructor;
        /// every other non-null value becomes its ToString text.
        /// </summary>
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(InstanceDescriptor) && value != null)
            {
              // The descriptor passes no arguments and is marked incomplete, so the serializer
              // also writes the object's properties separately.
              return new InstanceDescriptor(value.GetType().GetConstructor(Type.EmptyTypes), null, false);
            }
            if (value == null)
            {
              return base.ConvertTo(context, culture, value, destinationType);
            }
            return value.ToString();
        }
    }
}
