/*
 * Declares a control that lists a BindingList of Group objects and handles its own mouse, key,
 * focus, resize and paint input. Fonts, colors, separators, rounded drawing, vertical padding and
 * the selected item are settable, while the scroll range and viewable count are read-only to
 * callers. BeginUpdate, EndUpdate, EnsureVisible and SelectFirstItem are the public methods, and
 * ItemActivated and GroupClicked are its events. In the code here, Groups returns null and each
 * scroll and count getter returns 0.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Client.Controls.Groups;
using Microsoft.CompactFramework.Design;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    [DesktopCompatible(true)]
    public sealed class GroupView : ExtendedControl
    {
        public GroupView()
        {
        }
        public bool ShowLineSeparators
        {
            set
            {
            }
        }

        /// <summary>
        /// Hidden from the property grid and from designer serialization, so a value set at design
        /// time is not written into the generated form code.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool DrawGroupsRounded
        {
            set
            {
            }
        }
        public int VerticalPad
        {
            set
            {
            }
        }
        public Item SelectedItem
        {
            set
            {
            }
        }

        /// <summary>
        /// There is no setter, so callers can change only the contents of the returned list, and
        /// the getter here returns null, so check it before enumerating.
        /// </summary>
        public BindingList<Group> Groups
        {
            get { return null; }
        }

        [Localizable(true)]
        public Font BoldFont
        {
            set
            {
            }
        }

        /// <summary>
        /// Declared without override, unlike Text below, so if a base class also has a ForeColor,
        /// this member hides it, and calls made through a base-typed reference do not reach it.
        /// </summary>
        public Color ForeColor
        {
            set
            {
            }
        }
        /// <summary>
        /// Only setters exist for the selection colors, so they cannot be read back from the view.
        /// </summary>
        public Color SelectedTextColor
        {
            set
            {
            }
        }
        public Color SelectionColor
        {
            set
            {
            }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int ScrollValue
        {
            set
            {
            }
        }

        /// <summary>
        /// The setter is private, so only GroupView can change the maximum; outside code only reads
        /// it, and the getter returns 0.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int ScrollMaximum
        {
            get
            {
                return 0;
            }
            private set
            {
            }
        }

        /// <summary>
        /// Getter only; with ScrollMaximum also returning 0, the range reported here runs from 0 to
        /// 0.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int ScrollMinimum
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// Private setter as with ScrollMaximum; readers outside the class get 0.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int ViewableItemCount
        {
            get
            {
                return 0;
            }
            private set
            {
            }
        }

        /// <summary>
        /// Overrides Text and hides it from the designer and serialization, so text entered at
        /// design time is not persisted for this control.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override string Text
        {
            set
            {
            }
        }

        public event EventHandler ItemActivated;
        public event EventHandler GroupClicked;

        public void BeginUpdate()
        {
        }

        public void EndUpdate()
        {
        }
        
        /// <summary>
        /// Takes a single Item, the same type that SelectedItem accepts.
        /// </summary>
        public void EnsureVisible(Item item)
        {
        }

        protected override void OnFontChanged(EventArgs e)
        {

        }

        protected override void OnResize(EventArgs e)
        {

        }

        public void SelectFirstItem()
        {

        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {

        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
        }
        protected override void OnKeyUp(KeyEventArgs e)
        {

        }

        protected override void OnPaint(PaintEventArgs e)
        {

        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {

        }

        protected override void OnGotFocus(EventArgs e)
        {



        }

        protected override void OnLostFocus(EventArgs e)
        {

        }

        protected override void Dispose(bool disposing)
        {
        }
    }
}
