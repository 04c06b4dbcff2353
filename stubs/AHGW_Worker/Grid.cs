// Stand-in for the native worker library AHGW_Worker.dll: what its grid, table and view
// functions share. The MODFLOW grid as the callers number it (rows I from the top, IJ and IJK),
// field lookup and values of the stand-in's tables, and the geometries of the stand-in taken to
// and from NetTopologySuite (through their well-known text) for the computations.
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;
using NetTopologySuite.Geometries;
using IGeometry = ESRI.ArcGIS.Geometry.IGeometry;

namespace AHGW_Worker
{
    /// <summary>A MODFLOW grid placed on the map: the origin is the lower-left corner of cell
    /// (NROW, 1), rows run along the x' axis turned counter-clockwise by the angle in degrees,
    /// DELR holds the NCOL column widths and DELC the NROW row heights (row 1 at the top).</summary>
    internal sealed class MfGrid
    {
        internal readonly double X0, Y0, Cos, Sin;
        internal readonly double[] Delr, Delc;
        internal int NRow { get { return Delc.Length; } }
        internal int NCol { get { return Delr.Length; } }

        internal MfGrid(double x0, double y0, double angle, double[] delr, double[] delc)
        {
            X0 = x0; Y0 = y0; Delr = delr; Delc = delc;
            Cos = Math.Cos(angle * Math.PI / 180.0);
            Sin = Math.Sin(angle * Math.PI / 180.0);
        }

        /// <summary>The map point at u along the rows and v along the columns from the origin.</summary>
        internal Coordinate Map(double u, double v)
        {
            return new CoordinateZ(X0 + u * Cos - v * Sin, Y0 + u * Sin + v * Cos, 0);
        }

        /// <summary>The grid frame (u, v) of a map point.</summary>
        internal void Local(double x, double y, out double u, out double v)
        {
            double dx = x - X0, dy = y - Y0;
            u = dx * Cos + dy * Sin;
            v = -dx * Sin + dy * Cos;
        }

        /// <summary>The extent of cell (i, j), 1-based, in the grid frame.</summary>
        internal void CellFrame(int i, int j, out double u0, out double u1, out double v0, out double v1)
        {
            u0 = 0;
            for (int c = 0; c < j - 1; c++) u0 += Delr[c];
            u1 = u0 + Delr[j - 1];
            v0 = 0;
            for (int r = NRow - 1; r > i - 1; r--) v0 += Delc[r];
            v1 = v0 + Delc[i - 1];
        }

        /// <summary>The ring of cell (i, j): lower left, upper left, upper right, lower right (clockwise).</summary>
        internal Coordinate[] CellRing(int i, int j)
        {
            double u0, u1, v0, v1;
            CellFrame(i, j, out u0, out u1, out v0, out v1);
            return Ring(u0, u1, v0, v1);
        }

        internal Coordinate[] Ring(double u0, double u1, double v0, double v1)
        {
            return new[] { Map(u0, v0), Map(u0, v1), Map(u1, v1), Map(u1, v0), Map(u0, v0) };
        }

        internal Coordinate CellCentre(int i, int j)
        {
            double u0, u1, v0, v1;
            CellFrame(i, j, out u0, out u1, out v0, out v1);
            return Map((u0 + u1) / 2, (v0 + v1) / 2);
        }

        internal static int IJ(int i, int j, int ncol) { return (i - 1) * ncol + j; }
        internal static int IJK(int i, int j, int k, int nrow, int ncol) { return (k - 1) * nrow * ncol + (i - 1) * ncol + j; }
    }

    internal static class Data
    {
        static readonly GeometryFactory Factory = new GeometryFactory();

        /// <summary>The index of the first of the names the class has, or -1.</summary>
        internal static int Field(IClass c, params string[] names)
        {
            if (c == null) return -1;
            foreach (string name in names)
            {
                int idx = c.FindField(name);
                if (idx >= 0) return idx;
            }
            return -1;
        }

        internal static bool IsNull(object v) { return v == null || v is DBNull; }

        internal static int Int(object v, int otherwise = 0)
        {
            if (IsNull(v)) return otherwise;
            try { return Convert.ToInt32(v, System.Globalization.CultureInfo.InvariantCulture); }
            catch (Exception) { return otherwise; }
        }

        internal static double Dbl(object v, double otherwise = 0)
        {
            if (IsNull(v)) return otherwise;
            try { return Convert.ToDouble(v, System.Globalization.CultureInfo.InvariantCulture); }
            catch (Exception) { return otherwise; }
        }

        /// <summary>The value of a row's field, or null where the field is missing.</summary>
        internal static object Get(IRowBuffer row, int idx)
        {
            return idx < 0 ? null : row.get_Value(idx);
        }

        /// <summary>Sets a row's field where the table has it.</summary>
        internal static void Set(IRowBuffer row, int idx, object value)
        {
            if (idx >= 0) row.set_Value(idx, value);
        }

        /// <summary>Every row of a table (a new row object each).</summary>
        internal static IEnumerable<IRow> Rows(ITable table, IQueryFilter filter = null)
        {
            ICursor cursor = table.Search(filter, false);
            for (IRow row = cursor.NextRow(); row != null; row = cursor.NextRow())
                yield return row;
        }

        /// <summary>Every feature of a class passing the filter.</summary>
        internal static IEnumerable<IFeature> Features(IFeatureClass fc, IQueryFilter filter = null)
        {
            IFeatureCursor cursor = fc.Search(filter, false);
            for (IFeature f = cursor.NextFeature(); f != null; f = cursor.NextFeature())
                yield return f;
        }

        /// <summary>Deletes every row of a table.</summary>
        internal static void Clear(ITable table)
        {
            table.DeleteSearchedRows(null);
        }

        /// <summary>Whether the class's shape field holds Z values.</summary>
        internal static bool HasZ(IFeatureClass fc)
        {
            int idx = fc.FindField(fc.ShapeFieldName);
            if (idx < 0) return false;
            IGeometryDef def = fc.Fields.get_Field(idx).GeometryDef;
            return def != null && def.HasZ;
        }

        /// <summary>The computational geometry of a stand-in geometry (null when empty).</summary>
        internal static Geometry Nts(IGeometry g)
        {
            if (g == null || g.IsEmpty) return null;
            return ESRI.ArcGIS.Geometry.NtsGeometry.ToNts(g);
        }

        /// <summary>The stand-in shape of a computed geometry for a feature class: of its shape
        /// type, with Z where it has Z (the computed geometries are built of CoordinateZ).</summary>
        internal static IGeometry Shape(Geometry g, IFeatureClass fc)
        {
            return ESRI.ArcGIS.Geometry.NtsGeometry.FromNts(g, fc.ShapeType, HasZ(fc));
        }

        internal static Polygon Polygon(Coordinate[] ring)
        {
            return Factory.CreatePolygon(ring);
        }

        internal static Point Point(Coordinate c)
        {
            return Factory.CreatePoint(c);
        }

        internal static GeometryFactory Geometries { get { return Factory; } }

        /// <summary>The table's rows by the integer key field (the last row of a key wins).</summary>
        internal static Dictionary<int, IRow> ByKey(ITable table, int keyIdx)
        {
            var map = new Dictionary<int, IRow>();
            if (table == null || keyIdx < 0) return map;
            foreach (IRow row in Rows(table))
            {
                object k = row.get_Value(keyIdx);
                if (!IsNull(k)) map[Int(k)] = row;
            }
            return map;
        }

        internal static void Message(IGPMessages messages, string text)
        {
            if (messages != null) messages.AddMessage(text);
        }

        internal static bool Fail(IGPMessages messages, string text)
        {
            if (messages != null) messages.AddError(2, text);
            return false;
        }
    }
}
