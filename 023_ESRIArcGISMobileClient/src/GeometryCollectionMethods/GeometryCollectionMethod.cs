/*
 * Declares a base class for geometry collection methods, together with its completed and starting
 * event data. StartGeometryCollection takes the owning Feature, and OnStartGeometryCollection is
 * the virtual hook that subclasses override. NotifyCollectionCompleted and
 * NotifyCollectionCancelled are protected internal. The CollectionStarting and CollectionCompleted
 * events are static and shared by all instances, and the protected static Raise methods take the
 * sending method explicitly.
 */
using System;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Client.GeometryCollectionMethods
{
	public class GeometryCollectionMethod
	{
		public GeometryCollectionMethod()
		{
		}

		/// <summary>
		/// Static, so one handler receives completions from every collection method instance.
		/// </summary>
		public static event EventHandler<GeometryCollectionCompletedEventArgs> CollectionCompleted
		{
			add
			{
			}
			remove
			{
			}
		}

		public static event EventHandler<GeometryCollectionStartingEventArgs> CollectionStarting
		{
			add
			{
			}
			remove
			{
			}
		}

		public void StartGeometryCollection(Feature owningFeature)
		{
		}

		/// <summary>
		/// Called when the collection method is going to start
		/// </summary>
        protected virtual  void OnStartGeometryCollection()
		{
		}

		protected internal void NotifyCollectionCompleted()
		{
		}

		protected internal void NotifyCollectionCancelled()
		{
		}

		/// <summary>
		/// Static, so the sender is passed in as an argument rather than taken from this.
		/// </summary>
		protected static void RaiseCollectionCompleted(
			GeometryCollectionMethod sender,
			GeometryCollectionCompletedEventArgs e)
		{
		}

		protected static void RaiseCollectionStarting(
			GeometryCollectionMethod sender,
			GeometryCollectionStartingEventArgs e)
		{
		}
	}

	public class GeometryCollectionCompletedEventArgs : EventArgs
	{
		/// <summary>
		/// Returns false here, and Feature below returns null.
		/// </summary>
		public bool Cancelled
		{
			get
			{
				return false;
			}
		}

		public Feature Feature
		{
			get
			{
				return null;
			}
		}
	}

	public class GeometryCollectionStartingEventArgs : EventArgs
	{
		/// <summary>
		/// The starting event data is built from a Geometry and exposes it through Geometry, which
		/// returns null here.
		/// </summary>
		public GeometryCollectionStartingEventArgs (Geometry geometry)
		{
		}

		public Geometry Geometry
		{
			get
			{
				return null;
			}
		}
	}
}
