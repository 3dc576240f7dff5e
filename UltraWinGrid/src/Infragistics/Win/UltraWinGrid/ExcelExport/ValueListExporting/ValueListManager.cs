/*
 * Turns grid value lists into Excel list validation rules. Each distinct value list with at least
 * one item gets its item texts written down one column of a hidden helper worksheet, plus a rule
 * whose values formula points at that column. The rule is cached, so the same list reuses it.
 * Columns are handed out left to right, and when the workbook's column limit is reached a fresh
 * hidden worksheet is started.
 */
using System.Collections.Generic;
using Infragistics.Win.CalcEngine;
using Infragistics.Shared;
using Infragistics.Documents.Excel;
using Infragistics.Win.UltraWinGrid.ExcelExport.FormulaExporting;

namespace Infragistics.Win.UltraWinGrid.ExcelExport.ValueListExporting
{
	#region ValueListManager Class

	internal class ValueListManager
	{

		#region Constants

		public const string HIDDEN_WORKSHEET_BASE_NAME = "ValueList_Helper";

		#endregion Constants

		#region Member Variables

		private Workbook workbook = null;
		private Dictionary<IValueList, ListDataValidationRule> listValidationRules = null;

		Worksheet hiddenWorkSheet = null;
		int lastUsedColumn = -1;

		#endregion Member Variables

		#region Constructor

		internal ValueListManager(Workbook workbook)
		{
			this.workbook = workbook;
		}

		#endregion Constructor

		#region Methods

		#region Public Methods

		/// <summary>
		/// Null or empty lists get null and are not cached.
		/// </summary>
		public ListDataValidationRule GetListDataValidationRule(IValueList valueList)
		{
			if (valueList == null || valueList.ItemCount <= 0)
				return null;

			ListDataValidationRule listValidationRule = null;
			bool hasListValidationRule = this.ListValidationRules.TryGetValue(valueList, out listValidationRule);
			if (!hasListValidationRule)
			{
				listValidationRule = this.BuildListDataValidationRule(valueList);
				this.ListValidationRules[valueList] = listValidationRule;
			}

			return listValidationRule;
		}

		#endregion Public Methods

		#region Private Methods

		/// <summary>
		/// Advances to the next free column, starting from 0 because the counter begins at -1. At
		/// the workbook's column limit it wraps to 0 and drops the current sheet, so the next
		/// access creates another.
		/// </summary>
		void BumpLastColumnUsed()
		{ 
			++lastUsedColumn;
			if (lastUsedColumn >= this.workbook.MaxColumnCount)
			{
				lastUsedColumn = 0;
				this.hiddenWorkSheet = null;
			}
		}

		/// <summary>
		/// Items land in rows 0 to ItemCount-1 of the chosen column; for example, three items fill
		/// rows 0 to 2. The loop runs at least once because callers pass only non-empty lists, so
		/// the hidden sheet field is set before the region is built from it. Invalid entries are
		/// accepted without an error message.
		/// </summary>
		ListDataValidationRule BuildListDataValidationRule(IValueList valueList)
		{
			this.BumpLastColumnUsed();

			int currentColumn = this.lastUsedColumn;

			for (int i = 0; i < valueList.ItemCount; i++)
			{
				this.HiddenWorkSheet.Rows[i].SetCellValue(currentColumn, valueList.GetText(i));
			}

			ListDataValidationRule listValidationRule = new ListDataValidationRule();
			WorksheetRegion valueRegion = new WorksheetRegion(this.hiddenWorkSheet, 0, currentColumn, valueList.ItemCount - 1, currentColumn);
			string valueRegionString = valueRegion.ToString(this.workbook.CellReferenceMode, true);
			string valuesFormula = string.Format("={0}", valueRegionString);
			listValidationRule.SetValuesFormula(valuesFormula, null);

			listValidationRule.ShowErrorMessageForInvalidValue = false;

			return listValidationRule;
		}

		/// <summary>
		/// Tries the base name, then the base name with _1, _2 and so on appended, until no
		/// worksheet has it.
		/// </summary>
		string GetHiddenWorkSheetName()
		{
			string targetName = ValueListManager.HIDDEN_WORKSHEET_BASE_NAME;
			int nameInc = 0;
			while (workbook.Worksheets.Exists(targetName))
			{
				nameInc++;
				targetName = string.Format("{0}_{1}", ValueListManager.HIDDEN_WORKSHEET_BASE_NAME, nameInc.ToString());
			}
			return targetName;
		}

		#endregion Private Methods
		#endregion Methods

		#region Properties

		/// <summary>
		/// Creates the sheet on first use with a unique name and hides it.
		/// </summary>
		private Worksheet HiddenWorkSheet
		{
			get
			{
				if (this.hiddenWorkSheet == null)
				{
					string workSheetName = GetHiddenWorkSheetName();
					this.hiddenWorkSheet = this.workbook.Worksheets.Add(workSheetName);
					this.hiddenWorkSheet.DisplayOptions.Visibility = WorksheetVisibility.Hidden;
				}

				return this.hiddenWorkSheet;
			}
		}

		private Dictionary<IValueList, ListDataValidationRule> ListValidationRules
		{
			get
			{
				if (this.listValidationRules == null)
				{
					this.listValidationRules = new Dictionary<IValueList, ListDataValidationRule>();
				}

				return this.listValidationRules;
			}
		}

		#endregion Properties
	}

	#endregion ValueListManager Class

}
