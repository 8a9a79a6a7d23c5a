using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
	/// <summary>
	/// Represents a composite symbol that is part of a renderer.
	/// </summary>
	public class CompositeSymbol : Symbol, IEnumerable<Symbol>
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="CompositeSymbol"/> class with default settings.
		/// </summary>
		public CompositeSymbol()
		{
			// Symbols starts as an empty list, so the draw methods can loop over it without a null
			// check until Dispose sets it to null.
			Symbols = new List<Symbol>();
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="CompositeSymbol"/> class with the specified symbols.
		/// </summary>
		/// <param name="symbols">The symbols of the composite symbol.</param>
		public CompositeSymbol(params Symbol[] symbols)
			: this()
		{
			// A null or empty array leaves the list empty. Null entries are added as they are and
			// throw NullReferenceException when drawn or disposed.
			if (null == symbols || symbols.Length == 0)
			{
				return;
			}
			foreach (var symbol in symbols)
			{
				Symbols.Add(symbol);
			}
		}

		/// <summary>
		/// Gets the symbols in the composite symbol.
		/// </summary>
		/// <value>The symbols of the composite symbol.</value>
		public IList<Symbol> Symbols
		{
			get; private set;
		}

		/// <summary>
		/// Gets the size (in pixels) of an unclipped fringe around this composite symbol.
		/// </summary>
		/// <value>The fringe size.</value>
		public override int FringeSize
		{
			// Returns the base value only; the fringe sizes of the inner symbols are not taken
			// into account.
			get { return base.FringeSize; }
		}

		/// <summary>
		/// Draws the supplied geometry with this composite symbol.
		/// </summary>
		/// <param name="mapSurface">The mapSurface to which the composite symbol is drawn.</param>
		/// <param name="geometry">The geometry to draw with the composite symbol.</param>
		public override void Draw(MapSurface mapSurface, IGeometry geometry)
		{
			// Inner symbols draw one after another in list order, first to last.
			foreach (var symbol in Symbols)
			{
				symbol.Draw(mapSurface, geometry);
			}
		}

		/// <summary>
		/// Draws a point geometry with this symbol.
		/// </summary>
		/// <overloads>Draws the specified geometry on the map.</overloads>
		/// <param name="mapSurface">The map surface to which the composite symbol is drawn</param>
		/// <param name="coordinate">The point <see cref="Coordinate" /> to draw.</param>
		public override void DrawPoint(MapSurface mapSurface, Coordinate coordinate)
		{
			foreach (var symbol in Symbols)
			{
				symbol.DrawPoint(mapSurface, coordinate);
			}
		}

		/// <summary>
		/// Draws a multipoint geometry with this symbol.
		/// </summary>
		/// <overloads>Draws the specified geometry on the map.</overloads>
		/// <param name="mapSurface">The map surface to which the composite symbol is drawn</param>
		/// <param name="coordinates">The point set of  <see cref="Coordinate"/> to draw.</param>
		public override void DrawMultipoint(MapSurface mapSurface, ICollection<Coordinate> coordinates)
		{
			foreach (var symbol in Symbols)
			{
				symbol.DrawMultipoint(mapSurface, coordinates);
			}
		}

		/// <overloads>Draws the specified line on the device context by using each symbol.</overloads>
		/// <summary>
		/// Draws a line geometry with this symbol.
		/// </summary>
		/// <overloads>Draws the specified geometry on the map.</overloads>
		/// <param name="mapSurface">The map surface to which the composite symbol is drawn</param>
		/// <param name="coordinate1">The first point <see cref="Coordinate"/> to draw.</param>
		/// <param name="coordinate2">The second point <see cref="Coordinate"/> to draw.</param>
		public override void DrawLine(MapSurface mapSurface, Coordinate coordinate1, Coordinate coordinate2)
		{
			foreach (var symbol in Symbols)
			{
				symbol.DrawLine(mapSurface, coordinate1, coordinate2);
			}
		}

		/// <summary>
		/// Draws a line that consists of an array of 'widthPoints' points. The line is drawn with the width of this composite symbol.
		/// </summary>
		/// <overloads>Draws the specified geometry on the map.</overloads>
		/// <param name="mapSurface">The map surface to which the composite symbol is drawn</param>
		/// <param name="coordinates">The <see cref="ICollection{Coordinate}"/> containing the line coordinates.</param>
		public override void DrawLine(MapSurface mapSurface, ICollection<Coordinate> coordinates)
		{
			// Fewer than two coordinates cannot form a line, so nothing is drawn. The check is
			// done once here rather than by each inner symbol.
			if (coordinates == null)
			{
				return;
			}
			if (coordinates.Count < 2)
			{
				return;
			}
			foreach (var symbol in Symbols)
			{
				symbol.DrawLine(mapSurface, coordinates);
			}
		}

		/// <summary>
		/// Draws the specified area by using the settings indicated by the <see cref="Symbol"/>.
		/// These points are connected in the order supplied by <paramref name="points"/>.
		/// If necessary, the last point is connected to the first.
		/// </summary>
		/// <overloads>Draws the specified geometry on the map.</overloads>
		/// <param name="mapSurface">The map surface to which the composite symbol is drawn</param>
		/// <param name="coordinates">The <see cref="ICollection{Coordinate}"/> used to draw the area.</param>
		public override void DrawArea(MapSurface mapSurface, ICollection<Coordinate> coordinates)
		{
			// An area needs at least three coordinates, so smaller collections draw nothing.
			if (coordinates == null)
			{
				return;
			}
			if (coordinates.Count < 3)
			{
				return;
			}
			foreach (var symbol in Symbols)
			{
				symbol.DrawArea(mapSurface, coordinates);
			}
		}

		/// <overloads>
		/// Draws the specified text or a given <see cref="BoundingGeometry"/> defined within a geometry.
		/// </overloads>
		/// <summary>
		/// Draws the specified given Text, clipping it against the <see cref="BoundingGeometry"/>.
		/// </summary>
		/// <overloads>
		/// Draws the specified text or a given <see cref="BoundingGeometry"/> defined within a geometry.
		/// </overloads>
		/// <param name="mapSurface">The map surface to which the composite symbol is drawn</param>
		/// <param name="coordinate">The <see cref="Coordinate"/> of the text.</param>
		/// <param name="text">The text drawn.</param>
		/// <seealso cref="BoundingGeometry"/>
		public override void DrawText(MapSurface mapSurface, Coordinate coordinate, string text)
		{
			foreach (var symbol in Symbols)
			{
				symbol.DrawText(mapSurface, coordinate, text);
			}
		}

		/// <summary>
		/// Disposes out all unmanaged objects.
		/// </summary>
		/// <param name="disposing">
		///		Indicates whether the object is being disposed.
		///		When true, the method can access other objects.</param>
		protected override void Dispose(bool disposing)
		{
			// Inner symbols are disposed only on an explicit dispose, not from a finalizer.
			// Symbols is then set to null, so a second call returns early, and any later draw or
			// enumeration throws NullReferenceException.
			if (!disposing)
			{
				return;
			}

			if (null == Symbols)
			{
				return;
			}

			foreach (var symbol in Symbols)
			{
				symbol.Dispose();
			}

			Symbols = null;
		}

		#region IEnumerable<Symbol> Members

		/// <summary>
		/// Returns an enumerator that iterates through the collection.
		/// </summary>
		/// <remarks>
		/// Will give access to the inner <see cref="Symbols"/>. This will let the user add and remove symbols from the <see cref="CompositeSymbol"/>.
		/// </remarks>
		/// <returns>A <see cref="IEnumerator{Symbol}"/> that can be used to iterate through the collection.</returns>
		public IEnumerator<Symbol> GetEnumerator()
		{
			// Enumerates the live list. Adding or removing symbols while enumerating makes the
			// List enumerator throw InvalidOperationException.
			foreach (var symbol in Symbols)
			{
				yield return symbol;
			}
		}

		#region IEnumerable Members

		/// <summary>
		/// Returns an enumerator that iterates through a collection.
		/// </summary>
		/// <remarks>
		/// Will give access to the inner <see cref="Symbols"/>. This will let the user add and remove symbols from the <see cref="CompositeSymbol"/>.
		/// </remarks>
		/// <returns>An <see cref="IEnumerator"/> object that can be
		/// used to iterate through the collection.</returns>
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		#endregion

		#endregion
	}
}
