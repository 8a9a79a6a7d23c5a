using System;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// A class that defines the appearance of a layer in a <see cref="MobileCacheMapLayer"/> object.  Each <see cref="FeatureSource"/> object has a corresponding 
    /// layer definition.
    /// </summary>
    public sealed class MobileCacheMapLayerDefinition : IDisposable
    {
        private MobileCacheMapLayer _owner;
        /// <summary>
        /// Indexes both the native group layer and the owner's FeatureSources, so the two lists
        /// must stay in the same order.
        /// </summary>
        private int _index;

        internal MobileCacheMapLayerDefinition(MobileCacheMapLayer owner, int layerIndex)
        {
            _owner = owner;
            _index = layerIndex;
            // Each definition owns its own handle, which is released by Dispose or by the
            // finalizer.
            NativeHandle = NativeMethods.GroupMapLayer_GetMapLayer(owner.NativeHandle, layerIndex);
        }

        /// <summary>
        /// This method releases the handle to the native resource.
        /// </summary>
        ~MobileCacheMapLayerDefinition()
        {
            // Runs only if Dispose was not called, because Dispose suppresses finalization.
            NativeHandle.Close();
        }

        internal ESRI.ArcGIS.Mobile.CoreApi.MapLayerHandle NativeHandle { get; set; }

        /// <summary>
        /// Gets the corresponding Mobile Cache's <see cref="FeatureSource"/> object.
        /// </summary>
        public FeatureSource FeatureSource { get { return _owner.MobileCache.FeatureSources[_index]; } }

        /// <summary>
        /// Gets the name of the layer in the <see cref="FeatureSource"/>
        /// </summary>
        public string Name { get { return FeatureSource.Name; } }

        /// <summary>
        /// Gets whether the layer is visible by default.
        /// </summary>
        public bool DefaultVisibility { get { return FeatureSource.Schema.DefaultVisibility; } }

        /// <summary>
        /// Specifies whether the layer is drawn or not.  The default value
        /// of this property is determined when the Mobile Cache is created
        /// in ArcMap. To change the default value of the visibility in the
        /// CacheDefinition file, alter the Schema.DefaultVisibility property.
        /// </summary>
        /// <remarks>The default value is the value of FeatureSource.Schema.DefaultVisibility.  It can be changd in ArcMap's Cache Manager.</remarks>
        public bool Visibility
        {
            get
            {
                // Once the handle is closed, every getter returns a default (false, 0 or empty)
                // and every setter does nothing.
                if (NativeHandle.IsClosed) return false;
                else return NativeMethods.MapLayer_GetVisibility(NativeHandle);
            }
            set
            {
                if (NativeHandle.IsClosed) return;
                // An unchanged value makes no native call and raises no map notification.
                if (value == Visibility) return;
                NativeMethods.MapLayer_SetVisibility(NativeHandle, value);

                // Only a layer attached to a map notifies it. All setters raise the same
                // visibility-changed callback.
                if (_owner.Map != null)
                {
                    ((IIMap)_owner.Map).OnMapLayerVisibilityChanged();
                }
            }
        }

        /// <summary>
        /// Specifies the opacity of the layer when drawn.  Valid values range from [0..1].  
        /// This value defines the how opaque the colors
        /// are drawn.  A value of one draws features using fully opaque colors.  A value
        /// of zero will draw feautres in completely transparent colors.
        /// </summary>
        public double Opacity
        {
            // Native code stores transparency as a whole percent, so opacity = (100 -
            // transparency) / 100. For example, transparency 25 gives 0.75.
            get
            { 
                if (NativeHandle.IsClosed) return 0;
                else return (100 - NativeMethods.MapLayer_GetTransparency(NativeHandle)) / (double)100;
            }
            set
            {
                if (NativeHandle.IsClosed) return;
                // Values outside [0..1] are clamped first, so 1.5 is stored as 1 and -0.2 as 0.
                value = Math.Max(0, value);
                value = Math.Min(1, value);
                // The stored value has hundredths resolution, so a value like 0.333 never equals
                // the getter's result and always causes a set and a notification.
                if (value == Opacity) return;
                // Convert.ToInt16 rounds to the nearest integer rather than truncating. For
                // example, 0.4 is stored as transparency 60.
                NativeMethods.MapLayer_SetTransparency(NativeHandle, Convert.ToInt16(100 - (value * 100)));

                if (_owner.Map != null)
                {
                    ((IIMap)_owner.Map).OnMapLayerVisibilityChanged();
                }
            }
        }
    
        /// <summary>
        /// Specifies the minimum scale at which the layer will be drawn/visible.
        /// </summary>
        public double MinScale
        {
            get 
            {
                if (NativeHandle.IsClosed) return 0;
                else return NativeMethods.MapLayer_GetMinScale(NativeHandle);
            }
            set
            {
                if (NativeHandle.IsClosed) return;
                // Negative scales are clamped to 0. There is no upper limit and no check against
                // MaxScale.
                value = Math.Max(0, value);
                if (value == MinScale) return;
                NativeMethods.MapLayer_SetMinScale(NativeHandle, ref value);

                if (_owner.Map != null)
                {
                    ((IIMap)_owner.Map).OnMapLayerVisibilityChanged();
                }
            }
        }

        /// <summary>
        /// Specifies the maximum scale at which the layer will be drawn/visible.
        /// </summary>
        public double MaxScale
        {
            get
            {
                if (NativeHandle.IsClosed) return 0;
                else return NativeMethods.MapLayer_GetMaxScale(NativeHandle);
            }
            set
            {
                if (NativeHandle.IsClosed) return;
                // Negative scales are clamped to 0. There is no check against MinScale.
                value = Math.Max(0, value);
                if (value == MaxScale) return;
                NativeMethods.MapLayer_SetMaxScale(NativeHandle, ref value);

                if (_owner.Map != null)
                {
                    ((IIMap)_owner.Map).OnMapLayerVisibilityChanged();
                }
            }
        }    

        /// <summary>
        /// Specifies an SQL92 predicate that restricts which features should
        /// be drawn.  When assigning the predicate throws an 
        /// <see cref="ArgumentException"/>, if the SQL92 predicate is invalid.
        /// Unlike when the Mobile Cache is created from ArcMap, the valid SQL92 predicate
        /// for the MobileCacheSchema object does not include the FROM token.
        /// </summary>
        /// <remarks>
        /// Example SQL92 predicates to use with this property are as follows:
        /// <list type="bullet">
        /// <item>
        /// WHERE OWNER2 != 'CITY'
        /// </item>
        /// <item>
        /// WHERE ISLAND_NAME = 'DIAMOND HEAD' OR ISLAND_NAME = 'KALAUPAPA'
        /// </item>
        /// <item>
        /// WHERE shape.STSrid(AreaCode) = 4326 and ST_Dimension(AreaCode) = 2 
        /// and ST_Area(AreaCode) >= 10000 and ST_Area(AreaCode) <![CDATA[<]]>= 40000000
        /// </item>
        /// <item>
        /// WHERE Type LIKE 'School'
        /// </item>
        /// </list>
        /// </remarks>
        public string DisplayExpression
        {
            get
            {
                if (NativeHandle.IsClosed) return string.Empty;
                return NativeMethods.MapLayer_GetDisplayExpression(NativeHandle);
            }
            set
            {
                if (NativeHandle.IsClosed) return;
                // Null is sent to native code as an empty string. This setter has no equality
                // check, so every assignment reaches native code and notifies the map.
                if (value == null) value = string.Empty;
                NativeMethods.MapLayer_SetDisplayExpression(NativeHandle, value);

                if (_owner.Map != null)
                {
                    ((IIMap)_owner.Map).OnMapLayerVisibilityChanged();
                }
            }
        }

        /// <summary>
        /// Releases resources allocated by <code>MobileCacheMapLayerDefinition</code>.
        /// </summary>
        public void Dispose()
        {
            // After this call every property takes the closed-handle path.
            NativeHandle.Close();
            GC.SuppressFinalize(this);
        }
    }
}
