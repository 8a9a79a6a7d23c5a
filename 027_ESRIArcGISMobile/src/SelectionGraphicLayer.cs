/*
 * A map graphic layer for selected features. SelectionSymbol sets how they are drawn, and
 * SelectedGeometries exposes the collection of geometries the layer holds.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;


using Microsoft.CompactFramework.Design;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile
{
	[DesktopCompatible(true)]
	public partial class SelectionGraphicLayer : MapGraphicLayer
	{
		public SelectionGraphicLayer()
		{

		}

		/// <summary>
		/// The designer shows the symbol's members expanded and serializes its content, not a
		/// reference.
		/// </summary>
		[Category("Appearance")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Description("Determins how all selected features are going to be rendered on the map.")]
		[TypeConverter("System.ComponentModel.ExpandableObjectConverter, System, Version=2.0.0.0, Culture=neutral")]
		public PointPaintOperation SelectionSymbol
		{
			set { ; }
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Collection<Geometry> SelectedGeometries
		{
			// Returns the layer's own collection, not a copy, so callers add and remove selections
			// directly.
			get { return this.selectedGeometries; }
		}

		protected override void Dispose(bool disposing)
		{
			;
		}

		protected internal override void Draw(Display display)
		{
			;
		}
	}
}
