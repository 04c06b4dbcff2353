/*
 * Converts between 1-based row, column and layer indices and linear cell ids, and reads grid sizes
 * and cell ids from geodatabase tables. CreateHash_CellIDToIndex uses GetCellIds to map each
 * CellID to its position in K, I, J order.
 */
using System;
using System.Collections;
using ESRI.ArcGIS.Geodatabase;
using System.Windows.Forms;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
	internal class GridUtils
	{
		/// <summary>
		/// Takes NROW, NCOL and NLAY from whichever row the unfiltered search returns first, so the
		/// table is expected to describe a single grid.
		/// </summary>
		public static void GetNumIJK(ITable a_table, out int a_ni, out int a_nj, out int a_nk)
		{
			IQueryFilter t_qf = new QueryFilterClass();
			t_qf.WhereClause = "";
			ICursor t_cursor = a_table.Search(t_qf, true);
			IRow t_grid = t_cursor.NextRow();
			a_ni = System.Convert.ToInt32(t_grid.get_Value(a_table.FindField("NROW")));
			a_nj = System.Convert.ToInt32(t_grid.get_Value(a_table.FindField("NCOL")));
			a_nk = System.Convert.ToInt32(t_grid.get_Value(a_table.FindField("NLAY")));
		}

		public static void CellIdToIJK(int a_cellId, int a_numI, int a_numJ, int a_numK, ref int a_i, ref int a_j, ref int a_k)
		{
			// Column varies fastest, then row, then layer. In a grid with 3 rows and 4 columns, id
			// 15 gives j = 14%4+1 = 3, i = (14/4)%3+1 = 1 and k = 14/12+1 = 2.
			a_j = (a_cellId - 1) % (a_numJ) + 1;
			a_i = ((a_cellId - 1) / (a_numJ)) % a_numI + 1;
			a_k = ((a_cellId - 1) / (a_numI * a_numJ)) + 1;
		}

		public static void CellIJKToId(int a_i, int a_j, int a_k, int a_numI, int a_numJ, ref int a_cellId)
		{
			// Inverse of CellIdToIJK: (i=1, j=3, k=2) in a 3 by 4 grid gives 12 + 0 + 3 = 15.
			a_cellId = (a_k - 1) * a_numI * a_numJ + (a_i - 1) * a_numJ + a_j;
		}

		public static Hashtable CreateHash_CellIDToIndex(IFeatureClass a_cell2D)
		{
			Int32[] t_cellIds;
			GetCellIds(a_cell2D, out t_cellIds);
			Hashtable t_hashTable = new Hashtable(t_cellIds.GetLength(0));
			for (int i = 0; i < t_cellIds.GetLength(0); ++i)
			{
				// A repeated CellID makes Hashtable.Add throw.
				t_hashTable.Add(t_cellIds[i], i);
			}
			return t_hashTable;
		}

		public static Boolean GetCellIds(IFeatureClass a_cell2D, out Int32[] a_ids)
		{
			try
			{
				int t_idxCellId = a_cell2D.Fields.FindField("CellID");
				IQueryFilter t_queryFilter = new QueryFilterClass();
				t_queryFilter.WhereClause = "";
				ITableSort t_sortFilter = new TableSortClass();
				t_sortFilter.Fields = "K, I, J";
				t_sortFilter.QueryFilter = t_queryFilter;
				t_sortFilter.Table = a_cell2D as ITable;
				t_sortFilter.Sort(null);

				// Sized with the same empty filter the sort uses, so each sorted row gets one
				// slot.
				a_ids = new Int32[a_cell2D.FeatureCount(t_queryFilter)];
				ICursor t_myCursor = t_sortFilter.Rows;
				IRow t_feature = t_myCursor.NextRow();
				int t_counter = 0;
				while (t_feature != null)
				{
					a_ids[t_counter] = (int)t_feature.get_Value(t_idxCellId);
					++t_counter;
					t_feature = t_myCursor.NextRow();
				}
				return true;
			}
			catch (System.Exception)
			{
				// Any failure, including a CellID value that cannot be unboxed as int, gives a
				// null array and false.
				a_ids = null;
				return false;
			}
		}
	}
}
