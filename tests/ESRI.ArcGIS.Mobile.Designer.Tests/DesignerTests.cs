using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using ESRI.ArcGIS.Mobile.MapActions;
using ESRI.ArcGIS.Mobile.MobileServices;
using Xunit;

namespace ESRI.ArcGIS.Mobile.Designer.Tests
{
    public class DesignerTests
    {
        private const string Designer = "ESRI.ArcGIS.Mobile.Designer.";

        [Fact]
        public void MapDesignerLinksACacheAndTheScaleBarAndOffersTheCollectionsOnItsSmartTag()
        {
            using (DesignHost host = new DesignHost())
            {
                Map map = host.Create<Map>();
                Assert.Equal(Designer + "MapDesigner", host.Host.GetDesigner(map).GetType().FullName);
                // A new map gets a new mobile cache, sited in the form, as its data source.
                MobileCache cache = Assert.IsType<MobileCache>(Assert.Single(map.DataSources));
                Assert.Same(host.Host.Container, cache.Site.Container);

                ScaleBar bar = host.Create<ScaleBar>();
                Assert.Same(map, bar.Map);

                // Mono's collection editor asks for its new item types while it is being made,
                // before it has a context, so the editors behind these items are not opened here.
                DesignerActionItemCollection items = ((ComponentDesigner)host.Host.GetDesigner(map)).ActionLists[0].GetSortedActionItems();
                Assert.Equal(new[] { "DataSources...", "MapActions...", "MapGraphicLayers..." },
                    items.OfType<DesignerActionMethodItem>().Where(item => item.IncludeAsDesignerVerb).Select(item => item.DisplayName));
            }
        }

        [Fact]
        public void MapActionAndScaleBarTakeTheDesignersAndConverterNamedForThem()
        {
            using (DesignHost host = new DesignHost())
            {
                ZoomInOutMapAction action = host.Create<ZoomInOutMapAction>();
                ScaleBar bar = host.Create<ScaleBar>();

                Assert.Equal(Designer + "MapActionDesigner", host.Host.GetDesigner(action).GetType().FullName);
                Assert.Equal(Designer + "ScaleBarDesigner", host.Host.GetDesigner(bar).GetType().FullName);
                // The action's designer keeps it out of the toolbox and shows its events.
                AttributeCollection attributes = TypeDescriptor.GetAttributes(action);
                Assert.Equal(ToolboxItemAttribute.None, attributes[typeof(ToolboxItemAttribute)]);
                Assert.Contains(typeof(EventsTab), ((PropertyTabAttribute)attributes[typeof(PropertyTabAttribute)]).TabClasses);
                // With no map on the form the scale bar stays unlinked; none is made for it.
                Assert.Null(bar.Map);

                // Unit labels typed in the property grid: three parts are metric, four US customary.
                PropertyDescriptor labels = TypeDescriptor.GetProperties(bar)["UnitLabels"];
                Assert.Equal(Designer + "ScaleBarUnitLabelsConverter", labels.Converter.GetType().FullName);
                ITypeDescriptorContext context = new PropertyContext(bar, labels);
                MetricUnitLabels metric = Assert.IsType<MetricUnitLabels>(labels.Converter.ConvertFrom(context, CultureInfo.InvariantCulture, "km,m,cm"));
                Assert.Equal(new[] { "km", "m", "cm" }, new[] { metric.Kilometer, metric.Meter, metric.Centimeter });
                USCustomaryUnitLabels us = Assert.IsType<USCustomaryUnitLabels>(labels.Converter.ConvertFrom(context, CultureInfo.InvariantCulture, "mi,yd,ft,in"));
                Assert.Equal(new[] { "mi", "yd", "ft", "in" }, new[] { us.Miles, us.Yards, us.Feet, us.Inches });
                Assert.Throws<ArgumentException>(() => labels.Converter.ConvertFrom(context, CultureInfo.InvariantCulture, "km,m"));
            }
        }

        [Fact]
        public void MobileServiceDesignerSplitsTheUrlAndBuildsItFromItsParts()
        {
            using (DesignHost host = new DesignHost())
            {
                MobileService service = host.Create<MobileService>();
                Assert.Equal(Designer + "MobileServiceDesigner", host.Host.GetDesigner(service).GetType().FullName);
                PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(service);

                properties["Url"].SetValue(service, "https://gis.example:8443/arcgis/services/Field/Roads/MapServer/MobileServer");
                Assert.Equal("gis.example:8443", properties["Server"].GetValue(service));
                Assert.Equal("arcgis", properties["ServerInstance"].GetValue(service));
                Assert.Equal("Field/Roads", properties["Service"].GetValue(service));
                Assert.Equal("https", properties["ServerScheme"].GetValue(service));

                properties["Server"].SetValue(service, "field-server");
                Assert.Equal("https://field-server/arcgis/services/Field/Roads/MapServer/MobileServer", properties["Url"].GetValue(service));

                // An address with no "services" part is kept as typed, and its parts are reset.
                properties["Url"].SetValue(service, "http://gis.example/arcgis/rest/Roads/MapServer/MobileServer");
                Assert.Equal("http://gis.example/arcgis/rest/Roads/MapServer/MobileServer", properties["Url"].GetValue(service));
                Assert.Equal("", properties["Server"].GetValue(service));
                Assert.Equal("", properties["Service"].GetValue(service));
                Assert.Equal("ArcGIS", properties["ServerInstance"].GetValue(service));
            }
        }

        /// <summary>
        /// What the property grid hands a converter: the component, its property and the host's
        /// services through the component's site.
        /// </summary>
        private sealed class PropertyContext : ITypeDescriptorContext
        {
            private readonly IComponent m_component;
            private readonly PropertyDescriptor m_property;
            public PropertyContext(IComponent component, PropertyDescriptor property) { m_component = component; m_property = property; }
            public IContainer Container { get { return m_component.Site.Container; } }
            public object Instance { get { return m_component; } }
            public PropertyDescriptor PropertyDescriptor { get { return m_property; } }
            public bool OnComponentChanging() { return true; }
            public void OnComponentChanged() { }
            public object GetService(Type serviceType) { return m_component.Site.GetService(serviceType); }
        }
    }
}
