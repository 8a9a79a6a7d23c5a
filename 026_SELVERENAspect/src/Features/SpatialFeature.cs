using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features
{
    /// <summary>
    /// Tracks a working geometry against a copy taken at the last save, so edits can be detected
    /// and reverted; saving requires the feature type and the feature key to exist before tags and
    /// labels can be stored against it.
    /// </summary>
    public class SpatialFeature : Feature<SpatialFeatureType>
    {
        #region Private Fields

        private Geometry _currentGeometry;
        private bool _geometryChanged;
        private Geometry _savedGeometry;

        #endregion Private Fields

        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="SpatialFeature"/> class.
        /// </summary>
        /// <param name="catalogFeature"> The catalog feature which defines the feature. </param>
        /// <param name="partKey"> The part key which uniquely identifies the feature. </param>
        /// <param name="geometry"> The geometry of the feature. </param>
        /// <exception cref="ArgumentNullException"> <paramref name="catalogFeature"/> is <see langword="null"/> . </exception>
        public SpatialFeature(SpatialFeatureType catalogFeature, Key partKey, Geometry geometry) : base(catalogFeature)
        {
            FeatureType = catalogFeature;
            Key = partKey;
            _currentGeometry = geometry;
            if (_currentGeometry != null)
            {
                // Every in-place edit of the live geometry raises this event, which is what makes
                // HasEdits true; with no geometry nothing is tracked until the setter assigns one.
                _currentGeometry.GeometryChanged += OnGeometryChanged;

                // Make a copy of the original geometry. We must create a separate copy and not just store a reference because otherwise
                // changes to the geometry will also be reflected in the saved geometry
                byte[] esriShapeBits = _currentGeometry.ExportToEsriShape();
                _savedGeometry = Geometry.CreateFromEsriShape(esriShapeBits);
            }
        }

        #endregion Public Constructors

        #region Public Properties

        /// <summary>
        /// Gets or sets the geometry of the part.
        /// </summary>
        public Geometry Geometry
        {
            get { return _currentGeometry; }
            set
            {
                // Assigning the instance already held is a no-op, so the handler is not attached
                // twice and HasEdits is not raised.
                if (ReferenceEquals(_currentGeometry, value))
                {
                    return;
                }
                if (_currentGeometry != null)
                {
                    _currentGeometry.GeometryChanged -= OnGeometryChanged;
                }
                _currentGeometry = value;
                // Assigning null leaves no handler attached. This includes RevertGeometry when no
                // snapshot exists, as when the feature was built with a null geometry and never saved.
                if (_currentGeometry != null)
                {
                    _currentGeometry.GeometryChanged += OnGeometryChanged;
                }
                _geometryChanged = true;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this part has changes that have not yet been saved.
        /// </summary>
        public bool HasEdits
        {
            get { return _geometryChanged; }
        }

        #endregion Public Properties

        #region Operators Overloads

        /// <summary>
        /// Determines if two instances of a <see cref="SpatialFeature"/> are equal.
        /// </summary>
        /// <param name="left">A <see cref="Feature{T}"/> to the left of the comparison operator.</param>
        /// <param name="right">A <see cref="Feature{T}"/> to the right of the comparison operator.</param>
        /// <returns><see langword="true"/> if <paramref name="left"/> is equal to <paramref name="right"/>; otherwise <see langword="false"/>.</returns>
        public static bool operator ==(SpatialFeature left, SpatialFeature right)
        {
            return Equals(left, right);
        }

        /// <summary>
        /// Determines if two instances of a <see cref="SpatialFeature"/> are not equal.
        /// </summary>
        /// <param name="left">A <see cref="Feature{T}"/> to the left of the comparison operator.</param>
        /// <param name="right">A <see cref="Feature{T}"/> to the right of the comparison operator.</param>
        /// <returns><see langword="true"/> if <paramref name="left"/> is not equal to <paramref name="right"/>; otherwise <see langword="false"/>.</returns>
        public static bool operator !=(SpatialFeature left, SpatialFeature right)
        {
            return !Equals(left, right);
        }

        #endregion Operators Overloads

        #region Public Methods

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            return Equals(obj as SpatialFeature);
        }

        public override int GetHashCode()
        {
            // Combines the base hash with the geometry instance hash, whereas Equals compares
            // geometries by EquivalentTo. Two features that Equals calls equal can still hash
            // differently when they hold separate but equivalent geometry objects.
            return (base.GetHashCode()*397) ^ (_currentGeometry != null ? _currentGeometry.GetHashCode() : 0);
        }

        /// <summary>
        /// Deletes this part from the project.
        /// </summary>
        /// <param name="projectStorage"> The project in which the part is stored. </param>
        /// <exception cref="InvalidOperationException"> The part has not been saved to the data store. </exception>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        public void Delete(IProjectStorage projectStorage)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            // Either condition counts as unsaved: a feature type still marked new, or a key whose
            // Id is zero.
            if (FeatureType.IsNew || Key.Id == 0)
            {
                throw new InvalidOperationException("The part has not been saved to the data store.");
            }
            projectStorage.Remove(this);
        }

        /// <summary>
        /// Determines whether the specified spatial feature is equal to this spatial feature.
        /// </summary>
        /// <param name="other">The spatial featuer to compare with this spatial feature.</param>
        /// <returns>
        /// TRUE if other is not null and the geometries of the two spatial features are equal.
        /// </returns>
        /// <exception cref="Geometry.GeometryException">
        /// One of the geometries is not of an acceptable type.
        /// </exception>
        public bool Equals(SpatialFeature other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            Boolean geomsAreEqual = false;
            // Both null counts as equal geometry; if only one side is null the flag stays false
            // and the features are never equal.
            if ((Geometry == null) && (other.Geometry == null))
                geomsAreEqual = true;
            if ((Geometry != null) && (other.Geometry != null))
                geomsAreEqual = other.Geometry.EquivalentTo(Geometry);
                      
            return (base.Equals(other) && geomsAreEqual);
        }

        /// <summary>
        /// Gets a data tag for a principal feature.
        /// </summary>
        /// <param name="projectStorage"> The project in which the feature is stored.</param>
        /// <param name="metaTagName"> The meta tag name. </param>
        /// <returns> A data tag containing the specified name if it exists; otherwise <see langword="null"/> . </returns>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        /// <exception cref="ArgumentNullException"> <paramref name="metaTagName"/> is <see langword="null"/> . </exception>
        public FeatureAttribute GetDataTag(IProjectStorage projectStorage, string metaTagName)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            // The name is passed on unchecked; this method only guards the storage argument.
            return projectStorage.GetAttributeByName(Key, metaTagName);
        }

        public T GetDataTag<T>(IProjectStorage projectStorage, string metaTagName) where T : FeatureAttribute
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            return projectStorage.GetAttributeByName<T>(Key, metaTagName);
        }

        /// <summary>
        /// Gets a list of data tag for a part.
        /// </summary>
        /// <param name="projectStorage"> The project in which the part is stored. </param>
        /// <param name="attributeType"> The meta tag type. </param>
        /// <returns> A list of data tags with the specified type; otherwise an empty list when the type cannot be found for the specified part. </returns>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        public IList<FeatureAttribute> GetDataTag(IProjectStorage projectStorage, AttributeType attributeType)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            return projectStorage.GetAttributeListByType(Key, attributeType);
        }

        /// <summary>
        /// Gets a list of data tag for a part.
        /// </summary>
        /// <param name="projectStorage"> The project in which the part is stored. </param>
        /// <param name="attributeType"> The meta tag type. </param>
        /// <returns> A list of data tags with the specified type; otherwise an empty list when the type cannot be found for the specified part. </returns>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        public IList<T> GetDataTag<T>(IProjectStorage projectStorage, AttributeType attributeType) where T : FeatureAttribute
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            return projectStorage.GetAttributeListByType<T>(Key, attributeType);
        }

        /// <summary>
        /// Gets a total list of data tags for a part.
        /// </summary>
        /// <param name="projectStorage"> The project in which the part is stored. </param>
        /// <returns> A list of data tags for the specified part; otherwise an empty list when there are data tags for the specified part. </returns>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        public IList<FeatureAttribute> GetDataTags(IProjectStorage projectStorage)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            return projectStorage.GetAttributeListForFeature(Key);
        }

        /// <summary>
        /// Gets a total list of data tags for a part.
        /// </summary>
        /// <param name="projectStorage"> The project in which the part is stored. </param>
        /// <returns> A list of data tags for the specified part; otherwise an empty list when there are data tags for the specified part. </returns>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        public IList<T> GetDataTags<T>(IProjectStorage projectStorage) where T : FeatureAttribute
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            return projectStorage.GetAttributeListForFeature<T>(Key);
        }

       /// <summary>
        /// Removes a data tag from a part. The data tag is only removed when it has already been saved to the project.
        /// </summary>
        /// <param name="projectStorage"> The project in which the part is stored. </param>
        /// <param name="dataTag"> The meta tag to be deleted. </param>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        /// <exception cref="ArgumentNullException"> <paramref name="dataTag"/> is <see langword="null"/> . </exception>
        /// <exception cref="InvalidOperationException"> The part has not been saved to the data store. </exception>
        /// <exception cref="InvalidOperationException"> The meta tag does not belong to this part. </exception>
        public void RemoveDataTag<T>(IProjectStorage projectStorage, T dataTag) where T : FeatureAttribute
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            if (dataTag == null)
            {
                throw new ArgumentNullException("dataTag");
            }
            // The message says "added" but this is a removal; the guard requires the feature to be
            // stored before any tag operation.
            if (Key == Key.Empty)
            {
                throw new InvalidOperationException("The part must be saved to the data store before meta tags can be added.");
            }
            // Key comparison keeps a tag belonging to another feature from being removed through
            // this one.
            if (dataTag.PartKey != Key)
            {
                throw new InvalidOperationException("The meta tag does not belong to this part.");
            }
            projectStorage.Remove(dataTag);
        }

        /// <summary>
        /// Removes a data tag from a part. The data tag is only removed when it has already been saved to the project.
        /// </summary>
        /// <param name="projectStorage"> The project in which the part is stored. </param>
        /// <param name="attribute"> The meta tag to be deleted. </param>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        /// <exception cref="ArgumentNullException"> <paramref name="attribute"/> is <see langword="null"/> . </exception>
        /// <exception cref="InvalidOperationException"> The part has not been saved to the data store. </exception>
        /// <exception cref="InvalidOperationException"> The meta tag does not belong to this part. </exception>
        public void RemoveDataTag(IProjectStorage projectStorage, FeatureAttribute attribute)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            if (attribute == null)
            {
                throw new ArgumentNullException("attribute");
            }
            if (Key == Key.Empty)
            {
                throw new InvalidOperationException("The part must be saved to the data store before meta tags can be added.");
            }
            if (attribute.PartKey != Key)
            {
                throw new InvalidOperationException("The meta tag does not belong to this part.");
            }
            projectStorage.Remove(attribute);
        }

        /// <summary>
        /// Reverts the part's geometry to it's geometry at 
        /// the time of the last save.
        /// </summary>
        public void RevertGeometry()
        {
            // Assigning through the property detaches the handler from the edited geometry and
            // attaches it to a copy of the snapshot, so edits made after a revert leave the
            // snapshot untouched. The flag is cleared afterwards because the setter has just set it.
            Geometry = _savedGeometry != null ? Geometry.CreateFromEsriShape(_savedGeometry.ExportToEsriShape()) : null;
            _geometryChanged = false;
        }

        /// <summary>
        /// Saves the part.
        /// </summary>
        /// <param name="projectStorage"> The project in which to save the part. </param>
        /// <exception cref="InvalidOperationException"> The part geometry has more than 499 vertices. </exception>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        public void Save(IProjectStorage projectStorage)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            if (Geometry is Polygon || Geometry is Polyline)
            {
                int totalVertices = Geometry.Parts.Sum(part => part.Count);

                // Polygons and polylines only: vertex counts are summed across all parts, so a
                // two-part polygon with 300 and 200 points (500 in total) is refused even though
                // each part alone is under the limit. The check runs before anything is written,
                // so a refused save leaves the store, the key and the saved snapshot untouched.
                if (totalVertices > 499)
                {
                    throw new InvalidOperationException("Part geometry has too many vertices to be saved");
                }
            }

            // The feature type must be stored before the feature that refers to it.
            if (FeatureType.IsNew)
            {
                FeatureType.Save(projectStorage);
            }
            // An empty key means the feature was never stored; Add issues the key, and tags and
            // labels can only be saved after that.
            if (Key == Key.Empty)
            {
                Key partKey = projectStorage.Add(this);
                Key = partKey;
            }
            else
            {
                projectStorage.Modify(this);
            }
            // Snapshot taken only after the store accepted the write, through an Esri shape round
            // trip so later edits to the live geometry do not reach it. If Add or Modify throws,
            // the old snapshot and the edit flag stay as they were and RevertGeometry still
            // returns to the last successful save.
            _savedGeometry = Geometry != null ? Geometry.CreateFromEsriShape(Geometry.ExportToEsriShape()) : null;
            _geometryChanged = false;
        }

        /// <summary>
        /// Saves the data tag for a part.
        /// </summary>
        /// <param name="projectStorage"> The project to save changed to. </param>
        /// <param name="dataTag"> The meta tag to save. </param>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        /// <exception cref="ArgumentNullException"> <paramref name="dataTag"/> is <see langword="null"/> . </exception>
        /// <exception cref="InvalidOperationException"> The part has not been saved to the data store. </exception>
        /// <exception cref="InvalidOperationException"> The meta tag does not belong to this part. </exception>
        public void SaveAttribute<T>(IProjectStorage projectStorage, T dataTag) where T : FeatureAttribute
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            if (dataTag == null)
            {
                throw new ArgumentNullException("dataTag");
            }
            if (Key == Key.Empty)
            {
                throw new InvalidOperationException("The part must be saved to the data store before meta tags can be added.");
            }
            // A tag with an empty part key is new. It is stored against this feature first, and
            // only afterwards given a copy of the key, so a failed Add leaves it still marked new.
            if (dataTag.PartKey == Key.Empty)
            {
                projectStorage.Add(this, dataTag);
                dataTag.PartKey = new Key(Key.Id, Key.ClientId);
            }
            else
            {
                // An existing tag may only be updated through the feature it belongs to.
                if (dataTag.PartKey != Key)
                {
                    throw new InvalidOperationException("The meta tag does not belong to this part.");
                }
                projectStorage.Modify(dataTag);
            }
            // Marked clean only after the Add or Modify call returns, so an exception from the
            // store leaves the tag dirty.
            dataTag.MakeClean();
        }

        /// <summary>
        /// Saves the data tag for a part.
        /// </summary>
        /// <param name="projectStorage"> The project to save changed to. </param>
        /// <param name="attribute"> The meta tag to save. </param>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        /// <exception cref="ArgumentNullException"> <paramref name="attribute"/> is <see langword="null"/> . </exception>
        /// <exception cref="InvalidOperationException"> The part has not been saved to the data store. </exception>
        /// <exception cref="InvalidOperationException"> The meta tag does not belong to this part. </exception>
        public void SaveAttribute(IProjectStorage projectStorage, FeatureAttribute attribute)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            if (attribute == null)
            {
                throw new ArgumentNullException("attribute");
            }
            if (Key == Key.Empty)
            {
                throw new InvalidOperationException("The part must be saved to the data store before meta tags can be added.");
            }
            // Same order as the generic overload: store first, then assign a copy of the key, then
            // mark clean.
            if (attribute.PartKey == Key.Empty)
            {
                projectStorage.Add(this, attribute);
                attribute.PartKey = new Key(Key.Id, Key.ClientId);
            }
            else
            {
                if (attribute.PartKey != Key)
                {
                    throw new InvalidOperationException("The meta tag does not belong to this part.");
                }
                projectStorage.Modify(attribute);
            }
            attribute.MakeClean();
        }
        
        /// <summary>
        /// Saves the data tag for a part.
        /// </summary>
        /// <param name="projectStorage"> The project to save changed to. </param>
        /// <param name="label"> The meta tag to save. </param>
        /// <exception cref="ArgumentNullException"> <paramref name="projectStorage"/> is <see langword="null"/> . </exception>
        /// <exception cref="ArgumentNullException"> <paramref name="label"/> is <see langword="null"/> . </exception>
        /// <exception cref="InvalidOperationException"> The part has not been saved to the data store. </exception>
        /// <exception cref="InvalidOperationException"> The meta tag does not belong to this part. </exception>
        public void SaveLabel(IProjectStorage projectStorage, FeatureLabel label)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            if (label == null)
            {
                throw new ArgumentNullException("label");
            }
            if (Key == Key.Empty)
            {
                throw new InvalidOperationException("The part must be saved to the data store before a label can be added.");
            }
            // Unlike the tag methods, the label is neither given the feature key nor marked clean
            // here; a new label keeps an empty key after Add, so saving it again goes through Add
            // once more.
            if (label.FeatureKey == Key.Empty)
            {
                projectStorage.Add(this, label);
            }
            else
            {
                if (label.FeatureKey != Key)
                {
                    throw new InvalidOperationException("The label does not belong to this part.");
                }
                projectStorage.Modify(label);
            }
        }

        #endregion Public Methods

        #region Private Methods

        private void OnGeometryChanged(object sender, GeometryChangedEventArgs e)
        {
            _geometryChanged = true;
            // An edit that empties the shape drops the current geometry to null, but the handler
            // stays attached to the emptied object. After this, Save skips the vertex check,
            // stores a null snapshot, and Equals treats this feature as equal to another one whose
            // geometry is also null.
            if (_currentGeometry != null && _currentGeometry.IsEmpty)
                    _currentGeometry = null;
        }

        #endregion Private Methods
    }
}
