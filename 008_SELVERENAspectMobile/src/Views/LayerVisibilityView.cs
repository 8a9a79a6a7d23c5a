/*
 * Shows the map layer visibility screen as one scrolling detail list bound to its view model. When
 * the view model attaches, the menu items and the all-layers and all-labels boxes are bound, and
 * the ObjectLayers and BasemapLayers lists are registered. A Reset of either list rebuilds its
 * rows. Object-layer rows sit at the top of the list and the basemap section follows them. Item
 * names end in a tag suffix, so RemoveItems can find and dispose one section without touching the
 * other.
 */
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.ViewModels;
using Resco.Controls.DetailView;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using Resco.Controls.CommonControls;
using System;
using System.ComponentModel;
using System.Drawing;

namespace SELVEREN.Aspect.Mobile.Views
{
	public partial class LayerVisibilityView : OrientationAwareForm
	{
		/// <summary>
		/// Tags end item names, as in "Roads_Labels", and mark which section an item belongs to.
		/// </summary>
		const string BasemapTag = "Basemap";
		const string LabelsTag = "Labels";
		const string VisibilityTag = "Visibility";
		#region Constructors.

		public LayerVisibilityView()
		{
			InitializeComponent();
			Componentize();
		}

		#endregion Constructors.

		#region Protected methods.

		protected override void OnViewModelAttached()
		{
			menuItemApply.BindCommand(this, "SaveLayerVisiblityCommand");
			menuItemCancel.BindCommand(this, "ResetLayerVisibilityCommand");

			checkBoxAllLabels.BindToValue(this, BindingMode.OneWayToSource, "AllLabelsVisible");
			// Enabled changes run through Invoke so they happen on the check box's own thread,
			// whatever thread raises the binding.
			var invokeEnableAllLabelsCheckBox = new Action(() => checkBoxAllLabels.Invoke(new Action(() => checkBoxAllLabels.Enabled = true)));
			var invokeDisableAllLabelsCheckBox = new Action(() => checkBoxAllLabels.Invoke(new Action(() => checkBoxAllLabels.Enabled = false)));
			checkBoxAllLayers.BindToValue(this, BindingMode.OneWayToSource, "AllLayersVisible").WithTrigger(false, invokeDisableAllLabelsCheckBox, invokeEnableAllLabelsCheckBox);

			RegisterBindingList<MapLayerExViewModel>("ObjectLayers", OnObjectLayersListChanged);
			RegisterBindingList<MapLayerViewModel>("BasemapLayers", OnBasemapLayersListChanged);
			
			base.OnViewModelAttached();
		}

		#endregion Protected methods.

		#region Private methods.

		private ItemCheckBox GetCheckBox()
		{
			var itemCheckBox = new ItemCheckBox
			{
				ItemBorder = ItemBorder.None,
				ThreeState = false
			};
			// The bottom border set here replaces the None given in the initializer.
			itemCheckBox.ItemBorder = ItemBorder.Bottom;
			itemCheckBox.Height = 20;
			itemCheckBox.TextFont = new Font("Tahoma", 10F, FontStyle.Regular);
			itemCheckBox.QuickChange = true;
			itemCheckBox.LineAlign = VerticalAlignment.Middle;
			itemCheckBox.CheckBoxLocation = RescoCheckBoxLocation.Position;
			return itemCheckBox;
		}

		private void RemoveItems(params string[] tags)
		{
			// Walking backwards keeps the indices of unvisited items valid after each RemoveAt.
			for (int i = detailViewMapLayers.Items.Count - 1; i >= 0; i--)
			{
				Item item = detailViewMapLayers.Items[i];
				foreach (string tag in tags)
				{
					// An item matches on its exact name, such as the "Basemap" header, or on the
					// suffix, such as "Roads_Basemap"; the break stops a second removal of the
					// same index.
					if (item.Name == tag || (item.Name != null && item.Name.EndsWith("_" + tag)))
					{
						detailViewMapLayers.Items.RemoveAt(i);
						item.Dispose();
						break;
					}
				}
			}
		}

		private void LoadBasemapLayers(System.Collections.Generic.IEnumerable<MapLayerViewModel> layers)
		{
			detailViewMapLayers.SuspendLayout();
			detailViewMapLayers.SuspendRedraw();

			// Existing basemap header and rows are removed and disposed; the object-layer rows
			// stay, so the basemap header and rows are added after them.
			RemoveItems(BasemapTag);

			detailViewMapLayers.Items.Add(new Item { Name = BasemapTag, Text = "Basemaps", TextFont = new Font("Tahoma", 10F, FontStyle.Bold) });
			foreach (var layer in layers)
			{
				var visibilityCheckBox = GetCheckBox();
				visibilityCheckBox.Name = string.Format("{0}_{1}", layer.Name, BasemapTag);
				visibilityCheckBox.Text = layer.Name;
				visibilityCheckBox.Checked = layer.Visible;
				detailViewMapLayers.Items.Add(visibilityCheckBox);
				visibilityCheckBox.BindToChecked(this, BindingMode.OneWayToSource, layer, "Visible");
			}
		 
			detailViewMapLayers.ResumeLayout();
			detailViewMapLayers.ResumeRedraw();
		}

		private void LoadObjectLayers( System.Collections.Generic.IEnumerable<MapLayerExViewModel> layers )
		{
			detailViewMapLayers.SuspendLayout();
			detailViewMapLayers.SuspendRedraw();

			RemoveItems(VisibilityTag, LabelsTag);
			int index = 0;
			foreach (var layer in layers)
			{
				var visibilityCheckBox = GetCheckBox();
				visibilityCheckBox.Name = string.Format("{0}_{1}", layer.Name, VisibilityTag);
				// Each layer gives two items on one line: a narrow, unlabelled visibility box and,
				// with NewLine false, the label box that carries the indented layer name.
				visibilityCheckBox.ItemWidth = 51;
				visibilityCheckBox.Checked = layer.Visible;
				
				var labelCheckBox = GetCheckBox();
				labelCheckBox.Name = string.Format("{0}_{1}", layer.Name, LabelsTag);
				labelCheckBox.Text = string.Format("     {0}", layer.Name);
				labelCheckBox.NewLine = false;
				labelCheckBox.Checked = layer.ShowLabels;
				
				// Inserting from index 0 keeps object rows ahead of the basemap section; with two
				// layers they fill items 0 to 3.
				detailViewMapLayers.Items.Insert(index++, visibilityCheckBox);
				detailViewMapLayers.Items.Insert(index++, labelCheckBox);
			   
				var invokeEnableLabelCheckBox = new Action(() => detailViewMapLayers.Invoke(new Action(() => labelCheckBox.Enabled = true)));
				var invokeDisableLabelCheckBox = new Action(() => detailViewMapLayers.Invoke(new Action(() => labelCheckBox.Enabled = false)));
				// The Enabled change for this row's label box is marshalled through Invoke on the
				// detail view.
				visibilityCheckBox.BindToChecked(this, BindingMode.OneWayToSource, layer, "Visible").WithTrigger(true, invokeEnableLabelCheckBox, invokeDisableLabelCheckBox);

				labelCheckBox.BindToChecked(this, BindingMode.OneWayToSource, layer, "ShowLabels");
			}

			detailViewMapLayers.ResumeLayout();
			detailViewMapLayers.ResumeRedraw();
		}

		private void OnBasemapLayersListChanged(BindingListChangedEventArgs args)
		{
			var layers = args.List as BindingList<MapLayerViewModel>;
			if (layers == null)
			{
				return;
			}

			switch (args.ListChangedArgs.ListChangedType)
			{
				case ListChangedType.Reset:
					// With no basemaps, no "Basemaps" header or rows are built.
					if (layers.Count > 0)
					{
						LoadBasemapLayers(layers);
					}

					break;

				default:
					break;
			}
		}

		private void OnObjectLayersListChanged(BindingListChangedEventArgs args)
		{
			var layers = args.List as BindingList<MapLayerExViewModel>;
			if (layers == null)
			{
				return;
			}

			switch (args.ListChangedArgs.ListChangedType)
			{
				case ListChangedType.Reset:
					// Object rows are rebuilt on Reset even when the list is empty; other change
					// types are ignored.
					LoadObjectLayers(layers);
					break;

				default:
					break;
			}
		}

		private void OnViewLoad(object sender, EventArgs e)
		{
			ForcePortrait();
		}

		#endregion Private methods.
	}
}
