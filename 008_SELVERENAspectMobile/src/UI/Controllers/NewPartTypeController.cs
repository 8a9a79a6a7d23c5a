/*
 * Controller for the new part type view. It validates the entered name and geometry choice, then
 * reuses or creates a part type in the current catalog's storage and closes the view.
 */
#region

using System;
using System.Windows.Forms;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Properties;
using MVCSharpCF.Core;
using Ninject;
using ESRI.ArcGIS.Mobile.Geometries;

#endregion

namespace SELVEREN.Aspect.Mobile.UI.Controllers
{
	public class NewPartTypeController : ControllerBase<INewPartTypeView>
	{
		#region Properties

		/// <summary>
		/// Setting the view also links the view back to this controller.
		/// </summary>
		public override INewPartTypeView View
		{
			get { return base.View; }
			set
			{
				base.View = value;
				base.View.Controller = this;
			}
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// A blank name or geometry shows a message and leaves the form open. The geometry string
		/// must be Point, Line or Polygon; Line maps to Polyline and any other value throws. A type
		/// already stored under that name is reused without saving, so its geometry type stays
		/// unchanged even if a different one was chosen.
		/// </summary>
		public void AddNewUserPartType(string partTypeName, string geometryType)
		{
			if(string.IsNullOrEmpty(partTypeName))
			{
				MessageBox.Show(
					"Enter a name for the " + Resources.MapObjectClassDisplayIdentifierLower + ".",
					Resources.ProductName);
				return;
			}

			if(string.IsNullOrEmpty(geometryType))
			{
				MessageBox.Show(
					"Select a geometry type to use when mapping the " + Resources.MapObjectIdentifierLower + ".",
					Resources.ProductName);
				return;
			}

			GeometryType geometryTypeEnum;
			switch(geometryType)
			{
				case "Point":
					geometryTypeEnum = GeometryType.Point;
					break;
				case "Line":
					geometryTypeEnum = GeometryType.Polyline;
					break;
				case "Polygon":
					geometryTypeEnum = GeometryType.Polygon;
					break;
				default:
					throw new InvalidOperationException("The specified geometry type is not supported.");
			}

			var catalogManager = Runner.NinjectKernel.Get<CatalogManager>();
			CatalogStorage catalogStorage = catalogManager.CurrentCatalog.Storage;

			var newUserPartType = catalogStorage.GetPartType(partTypeName) ??
				new CatalogFeatureType(partTypeName, geometryTypeEnum, ReservedGuids.HandheldPartsCatalog)
				{
					BrowserCategory1 = "Description",
					BrowserCategory2 = string.Format("{0} Number", Resources.MapObjectIdentifier),
					BrowserCategory3 = "Manufacturer"
				};

			if(!catalogStorage.DoesPartTypeExist(newUserPartType.Name))
			{
				newUserPartType.Save(catalogStorage);
			}

			View.CloseForm();
		}

		#endregion
	}
}
