/*
 * Orders worksheet cell locations by row index alone, ignoring column and worksheet, for sorting
 * cells that share one column.
 */
using System;
using System.Collections.Generic;

namespace Infragistics.Win.UltraWinGrid.ExcelExport.FormulaExporting
{
	internal class WorksheetCellComparer : System.Collections.Generic.IComparer<WorksheetCellInfo>
	{
		#region IComparer<WorksheetCellInfo> Members

		public int Compare(WorksheetCellInfo x, WorksheetCellInfo y)
		{
			return x.RowIndex.CompareTo(y.RowIndex);
		}

		#endregion
	}
}
