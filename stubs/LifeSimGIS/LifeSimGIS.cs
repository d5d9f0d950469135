// Stand-in for the outside GIS libraries that Consequences Assist imports (namespaces LifeSimGIS and
// GDALAssist): only the points, polygons, shapefile reading and writing and projections its callers
// use, handing on to NetTopologySuite, NetTopologySuite.IO.Esri.Shapefile and ProjNET.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using GDALAssist;
using NetTopologySuite.Algorithm.Locate;
using NetTopologySuite.Features;
using NetTopologySuite.Geometries;
using NetTopologySuite.IO.Esri;
using NetTopologySuite.IO.Esri.Shapefiles.Writers;
using ProjNet.CoordinateSystems.Transformations;
using EsriShapefile = NetTopologySuite.IO.Esri.Shapefile;

namespace LifeSimGIS
{
    public class PointD
    {
        public double X { get; set; }
        public double Y { get; set; }
        public PointD(double x, double y) { X = x; Y = y; }
    }

    public class Extent
    {
        public double MinX { get; }
        public double MinY { get; }
        public double MaxX { get; }
        public double MaxY { get; }
        public Extent(double minX, double minY, double maxX, double maxY)
        {
            MinX = Math.Min(minX, maxX); MaxX = Math.Max(minX, maxX);
            MinY = Math.Min(minY, maxY); MaxY = Math.Max(minY, maxY);
        }
    }

    public abstract class Features
    {
        public Extent Extent { get; protected set; }
        internal abstract Geometry[] ToGeometries(GeometryFactory factory);
    }

    public class PointFeatures : Features
    {
        public List<PointD> Points { get; }

        public PointFeatures(PointD[] points) { Points = points.ToList(); }

        /// <summary>Moves every point from one projection into another.</summary>
        public void Reproject(Projection from, Projection to)
        {
            if (from.IsEqual(to)) return;
            var transform = new CoordinateTransformationFactory().CreateFromCoordinateSystems(from.CoordinateSystem, to.CoordinateSystem).MathTransform;
            foreach (PointD p in Points)
            {
                double x = p.X, y = p.Y;
                transform.Transform(ref x, ref y);
                p.X = x; p.Y = y;
            }
            if (Extent != null) CalculateExtent();
        }

        public void CalculateExtent()
        {
            Extent = Points.Count == 0 ? null : new Extent(Points.Min(p => p.X), Points.Min(p => p.Y), Points.Max(p => p.X), Points.Max(p => p.Y));
        }

        internal override Geometry[] ToGeometries(GeometryFactory factory) =>
            Points.Select(p => (Geometry)factory.CreatePoint(new Coordinate(p.X, p.Y))).ToArray();
    }

    public class PolygonFeatures : Features
    {
        private readonly Geometry[] _polygons;

        internal PolygonFeatures(Geometry[] polygons) { _polygons = polygons; }

        /// <summary>
        /// For each point, the index of the first polygon that holds it (its edge included), or -1.
        /// The raster size and cell arguments of the original's rasterised search are not needed.
        /// </summary>
        public int[] OptimizedPointInPolygonsGDI(PointFeatures points, int rasterWidth, int rasterHeight, int cellSize)
        {
            var locators = _polygons.Select(g => new IndexedPointInAreaLocator(g)).ToArray();
            int[] result = new int[points.Points.Count];
            for (int i = 0; i < result.Length; i++)
            {
                result[i] = -1;
                var c = new Coordinate(points.Points[i].X, points.Points[i].Y);
                for (int j = 0; j < locators.Length; j++)
                    if (locators[j].Locate(c) != Location.Exterior) { result[i] = j; break; }
            }
            return result;
        }

        internal override Geometry[] ToGeometries(GeometryFactory factory) => _polygons;
    }

    public class ShapefileReader
    {
        public enum ShapeTypeEnumerable { NullShape, Point, Polyline, Polygon, MultiPoint }

        private readonly string _path;
        public ShapeTypeEnumerable ShapeType { get; }

        public ShapefileReader(string path)
        {
            _path = path;
            NetTopologySuite.IO.Esri.ShapeType t = EsriShapefile.GetShapeType(path);
            if (t.IsPolygon()) ShapeType = ShapeTypeEnumerable.Polygon;
            else if (t.IsMultiPoint()) ShapeType = ShapeTypeEnumerable.MultiPoint;
            else if (t.IsPoint()) ShapeType = ShapeTypeEnumerable.Point;
            else if (t.IsPolyLine()) ShapeType = ShapeTypeEnumerable.Polyline;
            else ShapeType = ShapeTypeEnumerable.NullShape;
        }

        /// <summary>The callers read polygon shapefiles only.</summary>
        public Features ToFeatures()
        {
            if (ShapeType != ShapeTypeEnumerable.Polygon) throw new NotSupportedException("Only polygon shapefiles are read.");
            return new PolygonFeatures(EsriShapefile.ReadAllGeometries(_path));
        }
    }

    public class ShapefileWriter
    {
        private readonly string _path;

        public ShapefileWriter(string path) { _path = path; }

        /// <summary>
        /// Writes the features with one attribute row each (.shp, .shx, .dbf), and a .prj when a
        /// projection is given.
        /// </summary>
        public void WriteFeatures(Features features, DataTable table, Projection projection)
        {
            Geometry[] geometries = features.ToGeometries(new GeometryFactory());
            if (table != null && table.Rows.Count != geometries.Length)
                throw new ArgumentException("The table must have one row for each feature.");
            var shapeType = features is PointFeatures ? NetTopologySuite.IO.Esri.ShapeType.Point : NetTopologySuite.IO.Esri.ShapeType.Polygon;
            var options = new ShapefileWriterOptions(shapeType);
            // dBASE field names hold at most 10 characters: longer column names are cut, and a cut
            // name that repeats another ends in a digit instead.
            var fields = new Dictionary<DataColumn, string>();
            if (table != null)
                foreach (DataColumn column in table.Columns)
                {
                    string name = column.ColumnName.Length <= 10 ? column.ColumnName : column.ColumnName.Substring(0, 10);
                    for (int n = 1; fields.ContainsValue(name); n++) name = name.Substring(0, Math.Min(name.Length, 9)) + n;
                    fields[column] = name;
                    options.AddField(name, column.DataType);
                }
            if (projection != null) options.Projection = projection.ToWkt();
            using (var writer = EsriShapefile.OpenWrite(_path, options))
            {
                for (int i = 0; i < geometries.Length; i++)
                {
                    var attributes = new AttributesTable();
                    if (table != null)
                        foreach (DataColumn column in table.Columns)
                            attributes.Add(fields[column], table.Rows[i][column] is DBNull ? null : table.Rows[i][column]);
                    writer.Write(new Feature(geometries[i], attributes));
                }
            }
        }
    }
}

namespace GDALAssist
{
    using ProjNet.CoordinateSystems;

    public abstract class Projection
    {
        internal abstract CoordinateSystem CoordinateSystem { get; }

        public bool IsEqual(Projection other) => other != null && CoordinateSystem.EqualParams(other.CoordinateSystem);

        internal string ToWkt() => CoordinateSystem.WKT;
    }

    /// <summary>A projection named by its EPSG code: 4326, 3857 and the WGS 84 UTM zones (326xx, 327xx).</summary>
    public class EPSGProjection : Projection
    {
        private readonly CoordinateSystem _cs;
        public EPSGProjection(int code)
        {
            if (code == 4326) _cs = GeographicCoordinateSystem.WGS84;
            else if (code == 3857) _cs = ProjectedCoordinateSystem.WebMercator;
            else if (code > 32600 && code <= 32660) _cs = ProjectedCoordinateSystem.WGS84_UTM(code - 32600, true);
            else if (code > 32700 && code <= 32760) _cs = ProjectedCoordinateSystem.WGS84_UTM(code - 32700, false);
            else throw new NotSupportedException("EPSG code " + code + " is not known here.");
        }

        internal override CoordinateSystem CoordinateSystem => _cs;
    }
}
