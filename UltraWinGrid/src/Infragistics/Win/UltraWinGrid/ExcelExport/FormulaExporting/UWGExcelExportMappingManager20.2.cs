/*
 * Keeps the bookkeeping an Excel export needs to turn grid formulas into worksheet formulas. As
 * cells and summaries are written, MapWorksheetCell records where each export-layout cell or
 * summary landed, marks its row as exported and collects the ones that carry a formula. Later
 * lookups translate between print-layout and real grid rows, columns and summary values, caching
 * each answer in dictionaries. They also resolve calc references to single worksheet cells or to
 * ranges, and a range that is not one column of consecutive rows goes to a hidden worksheet
 * manager. Per-column cell maps live in CellMappingsManager, CellInfo and SummaryInfo serve as
 * value-equal keys, and WorksheetCellRangeInfo gathers cells and checks whether they form one
 * region.
 */
using System;
using System.Collections.Generic;
using Infragistics.Win.CalcEngine;
using Infragistics.Win.UltraWinGrid;
using Infragistics.Shared;
using Infragistics.Win;
using Infragistics.Documents.Excel;

namespace Infragistics.Win.UltraWinGrid.ExcelExport.FormulaExporting
{
	#region FormulaExportException Class

	/// <summary>
	/// Carries, besides the message, the kind of export failure and the formula text that caused
	/// it; InvalidFormula can be replaced after construction.
	/// </summary>
	internal class FormulaExportException : System.Exception
	{

		#region Member Variables

		private FormulaExportErrorType error;
		private string invalidFormula;

		#endregion Member Variables

		#region Constructor

		public FormulaExportException(FormulaExportErrorType error, string errorText, string invalidFormula) : base(errorText)
		{
			this.error = error;
			this.invalidFormula = invalidFormula;
		}

		#endregion Constructor

		#region Properties

		public FormulaExportErrorType Error
		{
			get { return this.error; }
		}

		public string InvalidFormula
		{
			get { return this.invalidFormula; }
			set { this.invalidFormula = value; }
		}

		#endregion Properties
	}

	#endregion FormulaExportException Class

	#region MappingManager Class

	/// <summary>
	/// Built from the export (print) layout and the target workbook; every collection it holds is
	/// created on first use through its property, so a map that is never needed is never allocated.
	/// </summary>
	internal class MappingManager
	{

		#region Constants

		public const string HIDDEN_WORKSHEET_BASE_NAME = "Calc_Helper";

		#endregion Constants

		#region Member Variables

		private UltraGridLayout exportLayout;
		private CellMappingsManager cellMappingsManager;

		// Data Member mapping between summary settings and worksheet cells
		private Dictionary<SummaryInfo, WorksheetCellInfo> summaryMappings = null;

		// Data member mapping between summary values and worksheet cells
		private Dictionary<SummaryValue, WorksheetCellInfo> summaryValueMappings = null;

		// Data Member to keep track of columns with formula during export
		private List<CellInfo> formulaTargetCells = null;
		private List<SummaryInfo> formulaTargetSummaryCells = null;

		// Data Member to cache formula tokens
		private Dictionary<IUltraCalcFormula, IUltraCalcFormulaToken[]> formulaTokens = null;

		// Dictionaries to cache mappings between print layout rows/columns and real rows/columns
		private Dictionary<UltraGridRow, UltraGridRow> realRowsToExportRows;
		private Dictionary<UltraGridRow, UltraGridRow> exportRowToRealRows;

		// Dictionaries to cache mappings between print layout columns and summary values/real columns and summary values
		private Dictionary<UltraGridColumn, UltraGridColumn> exportColumnsToRealColumns;
		private Dictionary<SummaryValue, SummaryValue> exportSummaryValueToRealSummaryValue;

		// directionary stores all of the named references we have created to the worksheet cells
		private Dictionary<NamedReferenceConstant, NamedReference> namedReferences = null;

		// dictionary to keep track of cancelled formulas (via BeforeExcelExportFormulaTargetEventArgs.Cancel)
		private Dictionary<IFormulaTargetInfo, bool> cancelledFormulas = null;

		// dictionary to keep track of rows/columns that were not hidden in the source UltraGrid or were otherwise
		// modifed (e.g. grouped) such that we exported them.
		private Dictionary<UltraGridRow, bool> exportedRows = null;

		private Workbook workbook;

		private HiddenWorksheetManager hiddenWorksheetManager;

		#endregion Member Variables

		#region Constructor

		public MappingManager(UltraGridLayout exportLayout, Workbook workbook)
		{
			this.exportLayout = exportLayout;
			this.workbook = workbook;
		}

		#endregion Constructor

		#region Properties

		/// <summary>
		/// Records targets whose formula export was cancelled. Because CellInfo and SummaryInfo
		/// override Equals, a freshly built key for the same column and row finds the existing
		/// entry.
		/// </summary>
		private Dictionary<IFormulaTargetInfo, bool> CancelledFormulas
		{
			get
			{
				if (this.cancelledFormulas == null)
				{
					this.cancelledFormulas = new Dictionary<IFormulaTargetInfo, bool>();
				}

				return this.cancelledFormulas;
			}
		}

		private CellMappingsManager CellMappingsManager
		{
			get
			{
				if (this.cellMappingsManager == null)
				{
					this.cellMappingsManager = new CellMappingsManager();
				}

				return this.cellMappingsManager;
			}
		}

		private Dictionary<UltraGridRow, bool> ExportedRows
		{
			get
			{
				if (this.exportedRows == null)
				{
					this.exportedRows = new Dictionary<UltraGridRow, bool>();
				}

				return this.exportedRows;
			}
		}

		private Dictionary<UltraGridRow, UltraGridRow> ExportRowToRealRows
		{
			get
			{
				if (this.exportRowToRealRows == null)
				{
					this.exportRowToRealRows = new Dictionary<UltraGridRow, UltraGridRow>();
				}

				return this.exportRowToRealRows;
			}
		}

		private Dictionary<UltraGridColumn, UltraGridColumn> ExportColumnsToRealColumns
		{
			get
			{
				if (this.exportColumnsToRealColumns == null)
				{
					this.exportColumnsToRealColumns = new Dictionary<UltraGridColumn, UltraGridColumn>();
				}

				return this.exportColumnsToRealColumns;
			}
		}

		private Dictionary<SummaryValue, SummaryValue> ExportSummaryValueToRealSummaryValue
		{
			get
			{
				if (this.exportSummaryValueToRealSummaryValue == null)
				{
					this.exportSummaryValueToRealSummaryValue = new Dictionary<SummaryValue, SummaryValue>();
				}

				return this.exportSummaryValueToRealSummaryValue;
			}
		}

		/// <summary>
		/// Filled by MapWorksheetCell with every mapped cell whose column has a non-empty formula.
		/// </summary>
		internal List<CellInfo> FormulaTargetCells
		{
			get
			{
				if (formulaTargetCells == null)
				{
					formulaTargetCells = new List<CellInfo>();
				}
				return formulaTargetCells;
			}
		}

		private List<SummaryInfo> FormulaTargetSummaryCells
		{
			get
			{
				if (formulaTargetSummaryCells == null)
				{
					formulaTargetSummaryCells = new List<SummaryInfo>();
				}
				return formulaTargetSummaryCells;
			}
		}

		private Dictionary<IUltraCalcFormula, IUltraCalcFormulaToken[]> FormulaTokens
		{
			get
			{
				if (formulaTokens == null)
				{
					formulaTokens = new Dictionary<IUltraCalcFormula, IUltraCalcFormulaToken[]>();
				}
				return formulaTokens;
			}
		}

		/// <summary>
		/// Reads the field rather than the property, so asking does not create an empty list.
		/// </summary>
		public bool HasFormulaTargetCells
		{
			get
			{
				return this.formulaTargetCells != null && this.formulaTargetCells.Count > 0;
			}
		}

		public bool HasFormulaTargetSummaryCells
		{
			get
			{
				return this.formulaTargetSummaryCells != null && this.formulaTargetSummaryCells.Count > 0;
			}
		}

		private HiddenWorksheetManager HiddenWorksheetManager
		{

			get
			{
				if (this.hiddenWorksheetManager == null)
				{
					this.hiddenWorksheetManager = new HiddenWorksheetManager(this, workbook);
				}

				return this.hiddenWorksheetManager;
			}
		}

		private Dictionary<NamedReferenceConstant, NamedReference> NamedReferences
		{
			get
			{
				if (this.namedReferences == null)
				{
					this.namedReferences = new Dictionary<NamedReferenceConstant, NamedReference>();
				}

				return this.namedReferences;
			}
		}

		private Dictionary<UltraGridRow, UltraGridRow> RealRowsToExportRows
		{
			get
			{
				if (this.realRowsToExportRows == null)
				{
					this.realRowsToExportRows = new Dictionary<UltraGridRow, UltraGridRow>();
				}

				return this.realRowsToExportRows;
			}
		}

		private Dictionary<SummaryInfo, WorksheetCellInfo> SummaryMappings
		{
			get
			{
				if (summaryMappings == null)
				{
					summaryMappings = new Dictionary<SummaryInfo, WorksheetCellInfo>();
				}
				return summaryMappings;
			}
		}

		private Dictionary<SummaryValue, WorksheetCellInfo> SummaryValueMappings
		{
			get
			{
				if (summaryValueMappings == null)
				{
					summaryValueMappings = new Dictionary<SummaryValue, WorksheetCellInfo>();
				}
				return summaryValueMappings;
			}
		}

		/// <summary>
		/// One comparer instance is shared by every manager and by WorksheetCellRangeInfo; it
		/// orders cells by row index only.
		/// </summary>
		private static WorksheetCellComparer worksheetCellComparer = null;
		internal static WorksheetCellComparer WorksheetCellComparer
		{
			get
			{
				if (worksheetCellComparer == null)
				{
					worksheetCellComparer = new WorksheetCellComparer();
				}

				return worksheetCellComparer;
			}
		}

		#endregion Properties

		#region Static Methods

		/// <summary>
		/// The GetGrid overloads walk from cell to column, from row to band, from band to layout
		/// and from layout to its grid. The last step uses an as-cast, so a layout whose grid is
		/// not an UltraGrid yields null, as does a null cell, column, row or layout.
		/// </summary>
		public static UltraGrid GetGrid(UltraGridCell cell)
		{
			if (cell == null)
				return null;

			return GetGrid(cell.Column);
		}

		public static UltraGrid GetGrid(UltraGridColumn column)
		{
			if (column == null)
				return null;

			return GetGrid(column.Layout);
		}

		public static UltraGrid GetGrid(UltraGridRow row)
		{
			if (row == null)
				return null;

			return GetGrid(row.Band);
		}

		/// <summary>
		/// Reaches the grid through the summary value's parent rows collection and that
		/// collection's band.
		/// </summary>
		private UltraGrid GetGrid(SummaryValue exportSummaryValue)
		{
			return this.GetGrid(exportSummaryValue.ParentRows);
		}

		private UltraGrid GetGrid(RowsCollection rowsCollection)
		{
			return GetGrid(rowsCollection.Band);
		}

		public static UltraGrid GetGrid(UltraGridBand band)
		{
			return GetGrid(band.Layout);
		}

		public static UltraGrid GetGrid(UltraGridLayout ultraGridLayout)
		{

			if (ultraGridLayout == null)
				return null;

			return GetGrid(ultraGridLayout.Grid);
		}

		public static UltraGrid GetGrid(UltraGridBase ultraGridBase)
		{
			return ultraGridBase as UltraGrid;
		}

		/// <summary>
		/// Finds the real-grid summary value for a print-layout one by translating both its
		/// settings and its parent rows to the real grid, then scanning the real rows' summary
		/// values for the one using the translated settings; returns null if none does. Unlike
		/// GetRealGridSummaryValue it matches by settings rather than by position, and it does not
		/// cache.
		/// </summary>
		private static SummaryValue GetSummaryValueFromExportSummaryValue(SummaryValue exportSummaryValue)
		{
			
			SummarySettings summarySettingsForExport = exportSummaryValue.SummarySettings;

			UltraGrid grid = (UltraGrid)summarySettingsForExport.Band.Layout.Grid;
			SummarySettings realSummarySettings = grid.GetSummarySettingsFromPrintSummarySettings(summarySettingsForExport);

			RowsCollection realRows = grid.GetRowsFromPrintRows(exportSummaryValue.ParentRows, true);

			SummaryValue summaryValue = null;
			foreach (SummaryValue currentSummaryValue in realRows.SummaryValues)
			{
				if (currentSummaryValue.SummarySettings == realSummarySettings)
				{
					summaryValue = currentSummaryValue;
					break;
				}
			}

			return summaryValue;
		}

		#endregion Static Methods

		#region Methods

		#region Public Methods

		/// <summary>
		/// Empties only the list of formula target cells so a later pass starts with none; the
		/// cell-to-worksheet mappings and exported-row records are kept.
		/// </summary>
		public void ClearFormulaTargetCells()
		{
			if ( this.FormulaTargetCells != null )
				this.FormulaTargetCells.Clear( );
		}

		public void ClearFormulaTargetSummaryCells()
		{
			if (this.FormulaTargetSummaryCells != null)
				this.FormulaTargetSummaryCells.Clear();
		}

		/// <summary>
		/// Translates a real cell to its print-layout counterpart by mapping the row first, then
		/// picking the cell by the column's Key rather than by the real column object.
		/// </summary>
		public UltraGridCell GetExportCell(UltraGridCell realGridCell)
		{

			UltraGridRow realRow = this.GetExportRow(realGridCell.Row);

			return realRow.Cells[realGridCell.Column.Key];
		}

		/// <summary>
		/// Returns the cached print row if there is one. Otherwise it asks the grid for the
		/// matching row in the export layout and caches the pair in both directions, so
		/// GetRealGridRow is answered from the cache too. Returns null when the row's grid is not
		/// an UltraGrid.
		/// </summary>
		public UltraGridRow GetExportRow( UltraGridRow realGridRow )
		{
			UltraGridRow exportGridRow;
			bool hasExportGridRow = this.RealRowsToExportRows.TryGetValue(realGridRow, out exportGridRow);
			if (hasExportGridRow)
				return exportGridRow;

			UltraGrid grid = MappingManager.GetGrid(realGridRow);

			if (grid == null)
				return null;
			
			exportGridRow = grid.GetPrintRowFromRow(realGridRow, exportLayout, true);

			this.ExportRowToRealRows[exportGridRow] = realGridRow;
			this.RealRowsToExportRows[realGridRow] = exportGridRow;

			return exportGridRow;
		}

		/// <summary>
		/// Targets never passed to SetIsFormulaCancelled report false.
		/// </summary>
		public bool GetIsFormulaCancelled(IFormulaTargetInfo formulaTargetInfo)
		{
			bool isCancelled = false; ;
			bool hasIsCancelled = this.CancelledFormulas.TryGetValue(formulaTargetInfo, out isCancelled);
			return isCancelled;
		}

		public CellInfo[] GetFormulaTargetCells()
		{
			return this.FormulaTargetCells.ToArray();
		}

		public SummaryInfo[] GetFormulaTargetSummaryCells()
		{
			return this.FormulaTargetSummaryCells.ToArray();
		}

		/// <summary>
		/// Tokenizes each formula object once; later calls return the same cached array.
		/// </summary>
		public IUltraCalcFormulaToken[] GetFormulaTokens(IUltraCalcFormula ultraCalcFormula)
		{
			IUltraCalcFormulaToken[] formulaTokens;
			bool hasFormulaTokens = this.FormulaTokens.TryGetValue(ultraCalcFormula, out formulaTokens);
			if ( hasFormulaTokens )
			{
				return formulaTokens;
			}
			else
			{
				formulaTokens = ultraCalcFormula.GetTokens();
				this.FormulaTokens[ultraCalcFormula] = formulaTokens;
				return formulaTokens;
			}
		}

		/// <summary>
		/// Creates at most one workbook-level name per constant within this manager. The name
		/// starts as the constant's text; while the workbook already has that name, a space and a
		/// counter are appended, so the candidates run name, name 0, name 1 and so on until one is
		/// free. The name's formula is an equals sign followed by the constant's integer value.
		/// </summary>
		public NamedReference GetNamedReference(NamedReferenceConstant namedReferenceConstant)
		{
			NamedReference namedReference;
			bool hasReference = this.NamedReferences.TryGetValue(namedReferenceConstant, out namedReference);
			if ( hasReference )
				return namedReference;

			String targetName = namedReferenceConstant.ToString();
			int nameInc = 0;
			while ( this.workbook.NamedReferences.Find(targetName) != null )
			{
				targetName = string.Format("{0} {1}", namedReferenceConstant.ToString(), nameInc.ToString());
				++nameInc;
			}

			string formula = string.Format("={0}", (int)namedReferenceConstant);

			namedReference = this.workbook.NamedReferences.Add( targetName, formula );
			this.NamedReferences[namedReferenceConstant] = namedReference;
			return namedReference;
		}

		/// <summary>
		/// Maps the row through the row cache but the column straight through the grid, then
		/// indexes the real row's cells by the real column.
		/// </summary>
		public UltraGridCell GetRealGridCell( UltraGridCell exportGridCell )
		{
			UltraGridRow realRow = this.GetRealGridRow( exportGridCell.Row );
			UltraGrid grid = (UltraGrid)realRow.Band.Layout.Grid;
			UltraGridColumn realColumn = grid.GetColumnFromPrintColumn( exportGridCell.Column );

			UltraGridCell realGridCell = realRow.Cells [ realColumn ];
			return realGridCell;
		}

		/// <summary>
		/// Caches only the export-to-real direction; returns null without caching when the column's
		/// grid is not an UltraGrid.
		/// </summary>
		public UltraGridColumn GetRealGridColumn(UltraGridColumn exportLayoutColumn)
		{
			UltraGridColumn realColumn;
			bool hasRealColumn = this.ExportColumnsToRealColumns.TryGetValue(exportLayoutColumn, out realColumn);
			if (hasRealColumn)
				return realColumn;

			// To get the original grid the column band must not be null
			UltraGrid grid = MappingManager.GetGrid(exportLayoutColumn);

			if (grid == null)
				return null;

			realColumn = grid.GetColumnFromPrintColumn(exportLayoutColumn);
			
			// populate the dictionaries
			this.ExportColumnsToRealColumns[exportLayoutColumn] = realColumn;

			return realColumn;
		}

		/// <summary>
		/// Mirror of GetExportRow: consults the cache, otherwise asks the grid for the real row and
		/// stores the pair both ways.
		/// </summary>
		public UltraGridRow GetRealGridRow(UltraGridRow exportGridRow)
		{
			UltraGridRow realRow;
			bool hasRealRow = this.ExportRowToRealRows.TryGetValue(exportGridRow, out realRow);
			if ( hasRealRow )
				return realRow;

			// To get the original grid the row band,layout must not be null
			UltraGrid grid = MappingManager.GetGrid(exportGridRow);

			if (grid == null)
				return null;

			realRow = grid.GetRowFromPrintRow(exportGridRow);
			// populate the dictionaries
			this.ExportRowToRealRows[exportGridRow] = realRow;
			this.RealRowsToExportRows[realRow] = exportGridRow;

			return realRow;
		}

		/// <summary>
		/// Assumes a print summary value sits at the same index among its parent rows' summary
		/// values as its real counterpart does among the real parent rows. For example, the third
		/// export summary value in a rows collection maps to the third real one. The result is
		/// cached.
		/// </summary>
		public SummaryValue GetRealGridSummaryValue(SummaryValue exportSummaryValue)
		{

			SummaryValue summaryValue;
			bool hasSummaryValue = this.ExportSummaryValueToRealSummaryValue.TryGetValue(exportSummaryValue, out summaryValue);
			if (hasSummaryValue)
				return summaryValue;

			UltraGrid grid = this.GetGrid(exportSummaryValue);

			if (grid == null)
				return null;

			RowsCollection exportParentRows = exportSummaryValue.ParentRows;
			RowsCollection realParentRows = grid.GetRowsFromPrintRows(exportParentRows, true);
			int exportSummaryValueIndex = exportParentRows.SummaryValues.IndexOf(exportSummaryValue);
			summaryValue = realParentRows.SummaryValues[exportSummaryValueIndex];

			// populate the dictionaries
			this.ExportSummaryValueToRealSummaryValue[exportSummaryValue] = summaryValue;

			return summaryValue;
		}

		/// <summary>
		/// Cell mappings are keyed by export-layout cells, so a cell from the real grid is first
		/// translated to its export cell.
		/// </summary>
		public WorksheetCellInfo GetWorksheetCellInfo(UltraGridCell cell)
		{
			if (!cell.Band.Layout.IsExportLayout)
			{
				cell = this.GetExportCell(cell);
			}

			return this.GetWorksheetCellInfo(cell.Column, cell.Row);
		}

		public WorksheetCellInfo GetWorksheetCellInfo(UltraGridColumn gridColumn, UltraGridRow gridRow)
		{
			return this.GetWorksheetCellInfo(new CellInfo(gridColumn, gridRow));
		}

		/// <summary>
		/// A cell that was never mapped still gets a location if its column is hidden, because the
		/// hidden worksheet manager supplies one. Any other unmapped cell yields
		/// WorksheetCellInfo.Empty.
		/// </summary>
		public WorksheetCellInfo GetWorksheetCellInfo(CellInfo cellInfo)
		{
			WorksheetCellInfo worksheetCellInfo;
			bool hasWorksheetCellInfo = this.CellMappingsManager.TryGetWorksheetCellInfo( cellInfo, out worksheetCellInfo );
			if (hasWorksheetCellInfo)
				return worksheetCellInfo;

			if ( cellInfo.GridColumn.Hidden )
			{
				worksheetCellInfo = this.HiddenWorksheetManager.GetHiddenWorksheetCellInfo( cellInfo );
			}
			else
			{
				worksheetCellInfo = WorksheetCellInfo.Empty;
			}

			return worksheetCellInfo;
		}

		/// <summary>
		/// Gets the worksheet cells referenced by the IUltraCalcReference.
		/// </summary>
		/// <param name="reference"></param>
		/// <returns></returns>
		public WorksheetCellRangeInfo GetWorksheetCells(IUltraCalcReference reference)
		{
			// Non-enumerable references give null rather than an empty range.
			if ( !reference.IsEnumerable )
				return null;

			List<UltraGridCell> cells = new List<UltraGridCell>();

			foreach (IUltraCalcReference subReference in reference.References)
			{
				UltraGridCell gridCell = subReference.Context as UltraGridCell;
				if (gridCell != null)
				{
					// Keeps only cells from the export layout or from the grid's display layout
					// whose row was exported, so references to rows the export skipped drop out of
					// the range.
					if (gridCell.Band.Layout == this.exportLayout || gridCell.Band.Layout == this.exportLayout.Grid.DisplayLayout)
					{
						if (WasRowExported(gridCell.Row))
						{
							cells.Add(gridCell);
						}
					}
				}
			}

			return this.GetWorksheetCells(cells);
		}

		/// <summary>
		/// Decides whether the cells can be referenced in place: they must all share one grid
		/// column and, after sorting by worksheet row, have consecutive row indices. For example
		/// rows 4, 5, 6 pass, while 4, 6 or 4, 4 fail. Passing cells are copied into a new range in
		/// row order; otherwise the located cells go to the hidden worksheet manager together with
		/// the first cell's column. An empty list counts as contiguous and yields an empty range.
		/// </summary>
		public WorksheetCellRangeInfo GetWorksheetCells(List<UltraGridCell> cells)
		{
			bool areContiguous = true;
			UltraGridColumn exportColumn = null;
			List<WorksheetCellInfo> worksheetCells = new List<WorksheetCellInfo>();
			foreach (UltraGridCell cell in cells)
			{
				WorksheetCellInfo worksheetCell = GetWorksheetCellInfo(cell);
				worksheetCells.Add(worksheetCell);
				if (areContiguous)
				{
					if (exportColumn == null)
					{
						exportColumn = cell.Column;
					}
					else
					{
						if (exportColumn != cell.Column)
						{
							areContiguous = false;
						}
					}
				}
			}


			if (areContiguous && worksheetCells.Count > 0)
			{
				worksheetCells.Sort(WorksheetCellComparer);
				int lastRowIndex = worksheetCells[0].RowIndex;
				for (int i = 1; i < worksheetCells.Count; i++)
				{
					WorksheetCellInfo cellToCheck = worksheetCells[i];
					if (cellToCheck.RowIndex != lastRowIndex + 1)
					{
						areContiguous = false;
						break;
					}
					lastRowIndex = cellToCheck.RowIndex;
				}
			}

			WorksheetCellRangeInfo cellRangeInfo;
			if (areContiguous)
			{
				cellRangeInfo = new WorksheetCellRangeInfo(cells.Count);
				foreach (WorksheetCellInfo cell in worksheetCells)
				{
					cellRangeInfo.AddWorksheetCellInfo(cell);
				}
			}
			else
			{
				// Need to put these on a hidden worksheet in a single column
				cellRangeInfo = this.HiddenWorksheetManager.GetHiddenWorksheetCells(exportColumn, worksheetCells);
			}

			return cellRangeInfo;
		}

		/// <summary>
		/// Summary lookups are plain dictionary reads: an unmapped summary gives
		/// WorksheetCellInfo.Empty, with no hidden-worksheet fallback.
		/// </summary>
		internal WorksheetCellInfo GetWorksheetCellInfo( SummaryInfo summaryInfo )
		{
			WorksheetCellInfo worksheetCellInfo;
			bool hasWorksheetCellInfo = SummaryMappings.TryGetValue(summaryInfo, out worksheetCellInfo);
			if (!hasWorksheetCellInfo)
			{
				return WorksheetCellInfo.Empty;
			}
			return worksheetCellInfo;
		}

		/// <summary>
		/// Keyed by the real-grid summary value that MapWorksheetCell derived, so a caller holding
		/// the grid's own summary value finds its location here.
		/// </summary>
		internal WorksheetCellInfo GetWorksheetCellInfo(SummaryValue summaryValue)
		{
			WorksheetCellInfo worksheetCellInfo;
			bool hasWorksheetCellInfo = SummaryValueMappings.TryGetValue(summaryValue, out worksheetCellInfo);
			if (!hasWorksheetCellInfo)
			{
				return WorksheetCellInfo.Empty;
			}
			return worksheetCellInfo;
		}

		/// <summary>
		/// Must run for a cell before its location, its formula or its row's exported state can be
		/// found. It stores the mapping, adds the cell to the formula targets when its column has a
		/// non-empty formula, and marks the row as exported. Mapping the same cell twice overwrites
		/// the location but adds a second formula target entry.
		/// </summary>
		public void MapWorksheetCell(UltraGridColumn gridColumn, UltraGridRow gridRow, WorksheetCellInfo workSheetCellInfo)
		{
			CellInfo cellInfo = new CellInfo(gridColumn, gridRow);

			this.CellMappingsManager.MapWorksheetCell( cellInfo, workSheetCellInfo );

			// Track formula columns as we go along so we can
			// recalculate when we are done
			if (gridColumn.Formula != null && gridColumn.Formula.Length > 0)
			{
				FormulaTargetCells.Add(cellInfo);
			}

			// record that the row was exported.  When we are asked for a WorksheetCellInfo of a cell
			// check to see if the row was in fact exported.
			this.ExportedRows[gridRow] = true;
		}

		/// <summary>
		/// Stores the location under two keys: the print-layout SummaryInfo and, when one can be
		/// found, the matching real-grid summary value. It then lists the summary as a formula
		/// target if its settings carry a non-empty formula.
		/// </summary>
		public void MapWorksheetCell(SummaryInfo summaryInfo, WorksheetCellInfo worksheetCellInfo)
		{
			// The SummaryInfo needs to match up with the case where
			// the user examines the SummaryValue in the UltraGrid and
			// invokes GetWorksheetCellInfo
			SummaryMappings[summaryInfo] = worksheetCellInfo;

			// Get the SummaryValue from the real layout that corresponds to the 
			// SummaryValue from the print layout
			SummaryValue exportSummaryValue = summaryInfo.SummaryValue;
			SummaryValue summaryValue = GetSummaryValueFromExportSummaryValue(exportSummaryValue);
			if (summaryValue != null)
			{
				SummaryValueMappings[summaryValue] = worksheetCellInfo;
			}

			SummarySettings summarySettings = summaryInfo.SummaryValue.SummarySettings;
			
			// Track formula columns as we go along so we can
			// recalculate when we are done
			if (summarySettings.Formula != null && summarySettings.Formula.Length > 0)
			{
				FormulaTargetSummaryCells.Add(summaryInfo);
			}			
		}

		/// <summary>
		/// After this call GetIsFormulaCancelled returns true for this target or any key equal to
		/// it.
		/// </summary>
		public void SetIsFormulaCancelled( IFormulaTargetInfo formulaTargetInfo)
		{
			this.CancelledFormulas[formulaTargetInfo] = true;
		}

		/// <summary>
		/// Exported state is recorded against export-layout rows, so a real row is translated
		/// first; rows never passed to MapWorksheetCell report false.
		/// </summary>
		public bool WasRowExported( UltraGridRow row )
		{
			if (!row.Band.Layout.IsExportLayout)
			{
				row = GetExportRow( row );
			}

			bool wasRowExported, hasWasRowExportedKey;
			hasWasRowExportedKey = this.ExportedRows.TryGetValue(row, out wasRowExported);
			return hasWasRowExportedKey && wasRowExported;
		}

		#endregion Public Methods

		#region Private Methods
		#endregion Private Methods
		#endregion Methods

	}

	#endregion MappingManager Class

	#region CellMappingsManager Class

	/// <summary>
	/// Splits cell mappings into one dictionary per grid column. Each dictionary is created on the
	/// first lookup or store for that column, so looking up an unseen column leaves an empty
	/// dictionary behind.
	/// </summary>
	internal class CellMappingsManager
	{
		#region Member Variables

		private Dictionary<UltraGridColumn, Dictionary<CellInfo, WorksheetCellInfo>> columnMappings = null;

		#endregion Member Variables

		#region Constructor

		public CellMappingsManager()
		{

		}

		#endregion Constructor

		#region Properties

		private Dictionary<UltraGridColumn, Dictionary<CellInfo, WorksheetCellInfo>> ColumnMappings
		{
			get
			{
				if (columnMappings == null)
				{
					columnMappings = new Dictionary<UltraGridColumn, Dictionary<CellInfo, WorksheetCellInfo>>();
				}
				return columnMappings;
			}
		}

		#endregion Properties

		#region Methods

		#region Public Methods

		public bool TryGetWorksheetCellInfo(CellInfo cellInfo, out WorksheetCellInfo worksheetCellInfo)
		{
			Dictionary<CellInfo, WorksheetCellInfo> map = GetCellMappings(cellInfo.GridColumn);
			return map.TryGetValue(cellInfo, out worksheetCellInfo);
		}

		public void MapWorksheetCell(CellInfo cellInfo, WorksheetCellInfo workSheetCellInfo)
		{
			Dictionary<CellInfo, WorksheetCellInfo> map = this.GetCellMappings(cellInfo.GridColumn);
			map[cellInfo] = workSheetCellInfo;
		}


		#endregion Public Methods

		#region Private Methods

		private Dictionary<CellInfo, WorksheetCellInfo> GetCellMappings(UltraGridColumn column)
		{
			Dictionary<CellInfo, WorksheetCellInfo> map;
			bool hasMap = this.ColumnMappings.TryGetValue(column, out map);
			if (hasMap)
				return map;

			map = new Dictionary<CellInfo, WorksheetCellInfo>();
			this.ColumnMappings[column] = map;

			return map;
		}

		#endregion Private Methods

		#endregion Methods
	}

	#endregion CellMappingsManager

	#region CellInfo Struct

	/// <summary>
	/// Value-type key for one grid cell. Two CellInfo values are equal when they hold the same
	/// column and row references, which lets separately built keys find the same dictionary
	/// entries.
	/// </summary>
	internal struct CellInfo : IFormulaTargetInfo
	{
		private readonly UltraGridColumn gridColumn;
		private readonly UltraGridRow gridRow;
		
		public CellInfo(UltraGridColumn gridColumn, UltraGridRow gridRow)
		{
			this.gridColumn = gridColumn;
			this.gridRow = gridRow;
		}

		public UltraGridColumn GridColumn
		{
			get { return this.gridColumn; }
		}

		public UltraGridRow GridRow
		{
			get { return this.gridRow; }
		}

		/// <summary>
		/// Reads the cell by indexing the row's cells with the stored column.
		/// </summary>
		public UltraGridCell GetCell()
		{
			return gridRow.Cells[gridColumn];
		}

		#region IFormulaTargetInfo Members

		/// <summary>
		/// The formula reported for the target is the column's formula, shared by every cell of
		/// that column.
		/// </summary>
		public string FormulaString
		{
			get { return this.gridColumn.Formula; }
		}

		#endregion

		#region Overriden methods

		public override bool Equals(object obj)
		{
			if ( !( obj is CellInfo ) )
				return false;

			CellInfo cellInfo = ( CellInfo ) obj;

			return this.gridColumn == cellInfo.gridColumn &&
				this.gridRow == cellInfo.gridRow;
		}

		/// <summary>
		/// Combines the column hash with the row hash shifted left 16 bits; equal CellInfo values
		/// always produce equal hashes because both come from the same references.
		/// </summary>
		public override int GetHashCode()
		{
			return this.GridColumn.GetHashCode() | ( this.gridRow.GetHashCode() << 16 );
		}

		#endregion Overriden methods
	}

	#endregion CellInfo Struct

	#region SummaryInfo Struct

	/// <summary>
	/// Value-type key for one summary cell, pairing a summary value with the summary row it was
	/// written in; its formula comes from the summary settings.
	/// </summary>
	internal struct SummaryInfo : IFormulaTargetInfo
	{
		private readonly SummaryValue summaryValue;
		private readonly UltraGridSummaryRow summaryRow;
		
		public SummaryInfo(SummaryValue summaryValue, UltraGridSummaryRow summaryRow)
		{
			this.summaryValue = summaryValue;
			this.summaryRow = summaryRow;
		}

		public SummaryValue SummaryValue
		{
			get { return this.summaryValue; }
		}

		public UltraGridSummaryRow SummaryRow
		{
			get { return this.summaryRow; }
		}

		#region IFormulaTargetInfo Members

		public string FormulaString
		{
			get { return this.summaryValue.SummarySettings.Formula; }
		}

		#endregion

		#region Overriden methods

		public override bool Equals(object obj)
		{
			if ( !( obj is SummaryInfo ) )
				return false;

			SummaryInfo summaryInfo = ( SummaryInfo ) obj;

			return this.summaryValue == summaryInfo.summaryValue &&
				this.summaryRow == summaryInfo.summaryRow;
		}

		/// <summary>
		/// When the summary row is null only the value's hash is used, so the row is never
		/// dereferenced.
		/// </summary>
		public override int GetHashCode()
		{
			if (this.summaryRow != null)
				return this.summaryValue.GetHashCode() | (this.summaryRow.GetHashCode() << 16);
			else
				return this.summaryValue.GetHashCode();
		}

		#endregion Overriden methods
	}

	#endregion SummaryInfo Struct

	#region WorksheetCellRangeInfo Class

	/// <summary>
	/// Collects worksheet cell locations and tracks, as cells are added, whether they span more
	/// than one worksheet or column; the first cell added fixes the reference worksheet and column.
	/// </summary>
	internal class WorksheetCellRangeInfo
	{
		private int columnIndex = -1;
		List<WorksheetCellInfo> worksheetCellInfos = null;
		private bool hasCellsInMultipleWorksheets = false;
		private bool hasCellsInMultipleColumns = false;
		private Worksheet worksheet;

		public WorksheetCellRangeInfo() : this(0) { }

		/// <summary>
		/// A zero capacity leaves the list unallocated until the first add or read.
		/// </summary>
		public WorksheetCellRangeInfo( int initialCapacity )
		{
			if (initialCapacity != 0)
			{
				worksheetCellInfos = new List<WorksheetCellInfo>(initialCapacity);
			}
		}

		private List<WorksheetCellInfo> WorksheetCellInfos
		{
			get
			{
				if (worksheetCellInfos == null)
				{
					worksheetCellInfos = new List<WorksheetCellInfo>();
				}

				return worksheetCellInfos;
			}
		}

		public bool HasCellsInMultipleColumns
		{
			get { return this.hasCellsInMultipleColumns; }
		}

		public bool HasCellsInMultipleWorksheets
		{
			get { return this.hasCellsInMultipleWorksheets; }
		}

		/// <summary>
		/// Contiguous means one column and consecutive row indices after sorting; for example rows
		/// 2, 3, 4 qualify and rows 2, 4 do not. Reading this property sorts the stored list in
		/// place, and an empty range counts as contiguous.
		/// </summary>
		public bool IsContiguous
		{
			get
			{
				if (this.hasCellsInMultipleColumns)
					return false;

				if (worksheetCellInfos != null && worksheetCellInfos.Count > 0)
				{
					worksheetCellInfos.Sort(MappingManager.WorksheetCellComparer);
					int lastRowIndex = worksheetCellInfos[0].RowIndex;
					for (int i = 1; i < worksheetCellInfos.Count; i++)
					{
						WorksheetCellInfo cellToCheck = worksheetCellInfos[i];
						if (cellToCheck.RowIndex != lastRowIndex + 1)
						{
							return false;
						}
						lastRowIndex = cellToCheck.RowIndex;
					}
				}

				return true;
			}
		}

		public Worksheet Worksheet
		{
			get
			{
				return worksheet;
			}
		}

		#region Methods

		/// <summary>
		/// Once a second worksheet is seen, both flags are set and worksheet tracking stops,
		/// because cells on different sheets cannot share a column either. Column tracking stops
		/// after the first mismatch, and the cell is stored in every case.
		/// </summary>
		public void AddWorksheetCellInfo(WorksheetCellInfo worksheetCellInfo)
		{
			if (!this.hasCellsInMultipleWorksheets)
			{
				if (worksheet == null)
				{
					worksheet = worksheetCellInfo.Worksheet;
				}
				else
				{
					if (worksheetCellInfo.Worksheet != this.Worksheet)
					{
						this.hasCellsInMultipleWorksheets = true;
						this.hasCellsInMultipleColumns = true;
					}
				}
			}

			if (!this.hasCellsInMultipleColumns)
			{
				if (this.columnIndex == -1)
				{
					this.columnIndex = worksheetCellInfo.ColumnIndex;
				}
				else
				{
					if (worksheetCellInfo.ColumnIndex != this.columnIndex)
					{
						this.hasCellsInMultipleColumns = true;
					}
				}
			}

			WorksheetCellInfos.Add( worksheetCellInfo );
		}

		public WorksheetCellInfo[] GetWorksheetCellInfos()
		{
			return this.WorksheetCellInfos.ToArray();
		}

		/// <summary>
		/// Throws for non-contiguous cells and returns null for an empty range. Otherwise the
		/// region runs from the lowest to the highest row, on the worksheet of the first cell
		/// added.
		/// </summary>
		public WorksheetRegion GetWorksheetRegion()
		{
			if (!this.IsContiguous)
				throw new System.InvalidOperationException("Cannot create a WorksheetRegion for non-contiguous cells");

			if (this.WorksheetCellInfos.Count == 0)
				return null;

			this.WorksheetCellInfos.Sort(MappingManager.WorksheetCellComparer);

			WorksheetCellInfo firstCell = WorksheetCellInfos[0];
			WorksheetCellInfo lastCell = WorksheetCellInfos[WorksheetCellInfos.Count-1];
			WorksheetRegion wsRegion = new WorksheetRegion(this.Worksheet, firstCell.RowIndex, (int)firstCell.ColumnIndex , lastCell.RowIndex , (int)lastCell.ColumnIndex );
			return wsRegion;
		}

		#endregion Methods
	}

	#endregion WorksheetCellRangeInfo Class
}
