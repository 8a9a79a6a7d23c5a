// Stand-in for the ArcGIS API for WPF (ESRI.ArcGIS.Client): the editor's commands over the map's
// graphics layers. Selection clearing and deletion work on the layers named in LayerIDs and report
// their changes through EditCompleted; the commands that need mouse input on a map (add, select,
// edit vertices) become the active command, reported through EditorActivated, until CancelActive.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace ESRI.ArcGIS.Client
{
    public class Editor : DependencyObject
    {
        private readonly ICommand _add;
        private readonly ICommand _select;
        private readonly ICommand _editVertices;
        private readonly ICommand _clearSelection;
        private readonly ICommand _deleteSelected;
        private readonly ICommand _cancelActive;

        public Editor()
        {
            _add = new EditorCommand(p => HasLayers(), p => Activate(EditAction.Add, p));
            _select = new EditorCommand(p => HasLayers(), p => Activate(EditAction.Select, p));
            _editVertices = new EditorCommand(p => HasLayers(), p => Activate(EditAction.EditVertices, p));
            _clearSelection = new EditorCommand(p => HasLayers(), p => ClearSelectedGraphics());
            _deleteSelected = new EditorCommand(p => GetSelected().Any(), p => DeleteSelectedGraphics());
            _cancelActive = new EditorCommand(p => ActiveAction != null, p => ActiveAction = null);
        }

        public event EventHandler<EditEventArgs> EditCompleted;
        public event EventHandler<CommandEventArgs> EditorActivated;

        public enum EditAction
        {
            Add,
            Select,
            ClearSelection,
            DeleteSelected,
            EditVertices,
            Move,
            Cancel,
        }

        public Map Map { get; set; }

        public IEnumerable<string> LayerIDs { get; set; }

        /// <summary>
        /// ContinuousMode and SelectionMode are only held in this stub and nothing here reads them,
        /// whereas the library uses them to keep a command active after each shape and to choose
        /// the draw mode used for selecting.
        /// </summary>
        public bool ContinuousMode { get; set; }

        public DrawMode SelectionMode { get; set; }

        /// <summary>The command waiting for map input, or null.</summary>
        public EditAction? ActiveAction { get; private set; }

        public object ActiveParameter { get; private set; }

        public ICommand Add { get { return _add; } }

        public ICommand Select { get { return _select; } }

        public ICommand EditVertices { get { return _editVertices; } }

        public ICommand ClearSelection { get { return _clearSelection; } }

        public ICommand DeleteSelected { get { return _deleteSelected; } }

        public ICommand CancelActive { get { return _cancelActive; } }

        private IEnumerable<GraphicsLayer> EditLayers()
        {
            if (Map == null || LayerIDs == null)
            {
                return Enumerable.Empty<GraphicsLayer>();
            }

            var ids = new HashSet<string>(LayerIDs);
            return Map.Layers.OfType<GraphicsLayer>().Where(l => l.ID != null && ids.Contains(l.ID)).ToList();
        }

        private bool HasLayers()
        {
            return EditLayers().Any();
        }

        private List<Change> GetSelected()
        {
            return EditLayers().SelectMany(l => l.Graphics.Where(g => g.Selected).Select(g => new Change(l, g))).ToList();
        }

        /// <summary>
        /// Unlike the ArcGIS API for WPF, where Add, Select and EditVertices go on to take a shape
        /// from mouse input on the Map, activation here only records the action and its parameter
        /// and raises EditorActivated; nothing here adds, selects or changes a graphic, and the
        /// command stays active until CancelActive clears it.
        /// </summary>
        private void Activate(EditAction action, object parameter)
        {
            ActiveAction = action;
            ActiveParameter = parameter;
            var handler = EditorActivated;
            if (handler != null)
            {
                handler(this, new CommandEventArgs(action, parameter));
            }
        }

        private void ClearSelectedGraphics()
        {
            var changes = GetSelected();
            foreach (var change in changes)
            {
                change.Graphic.UnSelect();
            }
            OnEditCompleted(EditAction.ClearSelection, changes);
        }

        private void DeleteSelectedGraphics()
        {
            var changes = GetSelected();
            foreach (var change in changes)
            {
                ((GraphicsLayer)change.Layer).Graphics.Remove(change.Graphic);
            }
            OnEditCompleted(EditAction.DeleteSelected, changes);
        }

        private void OnEditCompleted(EditAction action, IEnumerable<Change> changes)
        {
            var handler = EditCompleted;
            if (handler != null)
            {
                handler(this, new EditEventArgs(action, changes));
            }
        }

        public class Change
        {
            public Change(Layer layer, Graphic graphic)
            {
                Layer = layer;
                Graphic = graphic;
            }

            public Layer Layer { get; private set; }

            public Graphic Graphic { get; private set; }
        }

        public class CommandEventArgs : EventArgs
        {
            public CommandEventArgs(EditAction action, object commandParameter)
            {
                Action = action;
                CommandParameter = commandParameter;
            }

            public EditAction Action { get; private set; }

            public object CommandParameter { get; private set; }
        }

        public class EditEventArgs : EventArgs
        {
            public EditEventArgs(EditAction action, IEnumerable<Change> edits)
            {
                Action = action;
                Edits = edits;
            }

            public EditAction Action { get; private set; }

            public IEnumerable<Change> Edits { get; private set; }
        }

        private class EditorCommand : ICommand
        {
            private readonly Func<object, bool> _canExecute;
            private readonly Action<object> _execute;

            public EditorCommand(Func<object, bool> canExecute, Action<object> execute)
            {
                _canExecute = canExecute;
                _execute = execute;
            }

            public event EventHandler CanExecuteChanged
            {
                add { CommandManager.RequerySuggested += value; }
                remove { CommandManager.RequerySuggested -= value; }
            }

            public bool CanExecute(object parameter)
            {
                return _canExecute(parameter);
            }

            public void Execute(object parameter)
            {
                if (CanExecute(parameter))
                {
                    _execute(parameter);
                }
            }
        }
    }
}
