/*
 * Builds and caches, for each grid band, a logical cell grid that says where each column's header,
 * value and summary sits, so an exporter can place rows into a sheet or document.
 * BuildReportInfoCache walks the layout's bands and picks one of three builders by band shape: row
 * layout, groups with levels, or a plain strip of columns. Each builder fills DocumentBandInfo
 * lists of DocumentHeaderInfo entries, which hold integer origins and spans, plus arrays of pixel
 * edges. Row-layout bands take their grid from the grid's design-info layout managers, copied and
 * compressed so that empty rows and columns disappear. Band lookups through GetDocumentBandInfo
 * read tables that BuildReportInfoCache fills, so it must run first;
 * ClearGridBagLayoutManagerCache, which also runs at the start of every build and in Dispose,
 * resets every table and the per-export header-tracking flags.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using Infragistics.Shared;
using Infragistics.Win;
using Infragistics.Win.Layout;
using Infragistics.Win.UltraWinGrid;
using Infragistics.Win.UltraWinGrid.Design;
using Infragistics.Win.UltraWinEditors;
using System.IO;

namespace Infragistics.Win.UltraWinGrid

{
    /// <summary>
    /// One instance can be reused across exports because each BuildReportInfoCache clears
    /// everything first. The cacheType chosen at construction only matters when summary layouts are
    /// copied: for Excel, summary layout items are swapped for their column or header objects.
    /// </summary>
    internal class GridExportCache : IDisposable
    {
        #region LayoutContainerCalcSize (Private Class)
        /// <summary>
        /// Container used only for measuring. GetBounds reports a rectangle anchored at (0,0) with
        /// the requested size, and PositionItem does nothing, so a GridBag manager asked for item
        /// dimensions against it computes row and column edges without moving any real element.
        /// </summary>
        internal class LayoutContainerCalcSize : ILayoutContainer
        {
            private Rectangle		containerRect = Rectangle.Empty;

            internal LayoutContainerCalcSize(Size size)
            {
                this.Initialize(size);
            }

            internal void Initialize(Size size)
            {
                this.Initialize(new Rectangle(new Point(0,0), size));
            }

            internal void Initialize(Rectangle rect)
            {
                this.containerRect = rect;
            }

            void ILayoutContainer.PositionItem(ILayoutItem item, Rectangle rect, object containerContext)
            {
            }

            /// <summary>
            /// The context argument is ignored; every query gets the same rectangle set by the last
            /// Initialize call.
            /// </summary>
            Rectangle ILayoutContainer.GetBounds(object containerContext)
            {
                return this.containerRect;
            }
        }
        #endregion // LayoutContainerCalcSize (Private Class)

        #region DocumentBandInfo (Private Class)
        /// <summary>
        /// One band's entries for a single placeholder kind (values, headers or summaries).
        /// OriginX/SpanX of each entry index into colDims, and OriginY/SpanY index logical rows.
        /// Add all entries before InitializeDims, which sorts them and derives width and group
        /// data. GetItemsInLogicalRow caches per row and never invalidates, so entries added after
        /// the first query are missing from its results.
        /// </summary>
        internal class DocumentBandInfo : List<DocumentHeaderInfo>
        {
            /// <summary>
            /// Pixel edges of the band's logical columns, starting at 0. Column i spans colDims[i]
            /// to colDims[i+1], so the array has one more element than there are columns. It stays
            /// null for a plain band with no visible column.
            /// </summary>
            private int[]	colDims;
            /// <summary>
            /// Pixel edges of header rows in the same form. Only header-placeholder infos get them;
            /// value and summary infos are initialized with null.
            /// </summary>
            private int[]	headerRowDims;
            private UltraGridBand	band;
            /// <summary>
            /// Set by CalculateBandWidth during InitializeDims and zero until then.
            /// </summary>
            private int		bandWidth;
			private List<UltraGridGroup> groupList;
            private GroupSortComparer groupSortComparer;
            /// <summary>
            /// Null until the GroupByConnectorsExtent getter first computes it; after that the
            /// stored value is reused.
            /// </summary>
            private int? groupByConnectorsExtent;

            /// <summary>
            /// Decides whether group-by connector space is reserved in the band width; only
            /// ColumnHeaders infos can reserve it.
            /// </summary>
            private GridExportCache.PlaceholderType placeholderType;

            /// <summary>
            /// -1 marks "not yet counted"; a real count is never negative, so the marker cannot
            /// collide with a result.
            /// </summary>
            private int groupByColumnCount = -1;
            
            // Cache this information to avoid having to re-build it for each summary row. It
            // can be very expensive to loop through all items looking for ones in a given row.
            //
            private Dictionary<int,List<DocumentHeaderInfo>> logicalRows;

            /// <summary>
            /// Span, in logical columns, of each visible group, filled by CalculateGroupSpan.
            /// Groups absent from it are treated as one column wide by GetGroupSpanX.
            /// </summary>
            private Dictionary<UltraGridGroup,int> groupSpans;

            /// <summary>
            /// Creating the object stores the band and kind only; no geometry exists until
            /// InitializeDims.
            /// </summary>
            public DocumentBandInfo(UltraGridBand band, GridExportCache.PlaceholderType placeholderType)
            {
                this.band = band;
                this.placeholderType = placeholderType;
            }

            /// <summary>
            /// Pixel width of an entry is the difference between colDims at its right and left
            /// edges. Example: with colDims {0, 80, 200, 260}, an entry at OriginX 1 with SpanX 2
            /// gives 260 - 80 = 180. A null entry gives 0; any non-null call needs colDims set by
            /// InitializeDims first.
            /// </summary>
            public int GetColumnWidth(DocumentHeaderInfo documentColumnInfo)
            {
                if (documentColumnInfo == null)
                {
                    return 0;
                }

                int start	= this.colDims[documentColumnInfo.OriginX];
                int end		= this.colDims[documentColumnInfo.OriginX + documentColumnInfo.SpanX];
                return end - start;
            }

            /// <summary>
            /// Returns the entries that cover a logical row, including ones that start above it and
            /// span down into it, ordered left to right. An entry with OriginY 0 and SpanY 2
            /// appears for rows 0 and 1 but not for row 2. The returned list is the cached
            /// instance, so a caller that changes it changes what later calls return.
            /// </summary>
            public List<DocumentHeaderInfo> GetItemsInLogicalRow(int logicalRow)
            {
                // The dictionary is created on first use, so an info that is never queried by row
                // holds no cache.
                if (this.logicalRows == null)
                    this.logicalRows = new Dictionary<int,List<DocumentHeaderInfo>>();

                List<DocumentHeaderInfo> list;

                // Return cached list if available.
                //
                if ( this.logicalRows.TryGetValue( logicalRow, out list ) )
                    return list;

                // Create a list and cache it.
                //
                list = new List<DocumentHeaderInfo>();

                foreach (GridExportCache.DocumentHeaderInfo documentHeaderInfo in this)
                {
                    // lastRow is exclusive: one past the entry's bottom logical row.
                    int lastRow	= documentHeaderInfo.OriginY + documentHeaderInfo.SpanY;

                    if (documentHeaderInfo.OriginY <= logicalRow && lastRow > logicalRow)
                    {
                        list.Add(documentHeaderInfo);
                    }
                }

                // The list is ordered by OriginX alone; List.Sort is not stable, so entries
                // sharing an OriginX have no guaranteed order.
                list.Sort(CompareOriginX);
                this.logicalRows[logicalRow] = list;

                return list;
            }

            /// <summary>
            /// Used only to order one logical row's entries left to right.
            /// </summary>
            private int CompareOriginX(DocumentHeaderInfo documentHeaderInfoX, DocumentHeaderInfo documentHeaderInfoY)
            {
                return documentHeaderInfoX.OriginX.CompareTo(documentHeaderInfoY.OriginX);
            }

            /// <summary>
            /// Must run after all entries are added. The width includes the group-by extent, Sort
            /// applies DocumentHeaderInfo.CompareTo (row, then column, then header visible
            /// position), and BuildGroupList reads the band's current groups. Calling it again
            /// re-sorts and rebuilds the group list, and it overwrites existing group spans.
            /// </summary>
            public void InitializeDims(int[] colDims, int[] headerRowDims)
            {
                this.colDims = colDims;
                this.headerRowDims = headerRowDims;
                this.CalculateBandWidth();
                this.Sort();
                this.BuildGroupList();
            }

            /// <summary>
            /// Groups with no recorded span count as one column. This is the case for every group
            /// under row layout styles other than None and GroupLayout, and for hidden groups.
            /// </summary>
            internal int GetGroupSpanX(UltraGridGroup group)
            {
                int groupSpanX;
                if (this.GroupSpans.TryGetValue(group, out groupSpanX))
                {
                    return groupSpanX;
                }
                return 1;
            }

            /// <summary>
            /// Hidden groups are left out of both the list and the span table. The remaining groups
            /// are ordered by header VisiblePosition, not by their index in the band's collection.
            /// </summary>
            private void BuildGroupList()
            {
                this.groupList = new List<UltraGridGroup>(this.band.Groups.Count);

                foreach (UltraGridGroup group in this.band.Groups)
                {
                    if (!group.Hidden)
                    {
                        this.groupList.Add(group);
                        this.CalculateGroupSpan(group);
                    }
                }

                // The capacity given above counts hidden groups too, so the list may end up
                // shorter than its capacity.
                this.groupList.Sort(this.MyGroupSortComparer);
            }

            private void CalculateBandWidth()
            {
                // Band extent measured from the row connector origin, plus any reserved group-by
                // connector space. For example, an extent of 500 with a 40-pixel connector extent
                // gives 540.
                this.bandWidth = this.band.GetExtent(BandOrigin.RowConnector);
                this.bandWidth += this.GroupByConnectorsExtent;
            }

            /// <summary>
            /// Only None and GroupLayout styles record a span; other styles return early, so
            /// GetGroupSpanX falls back to 1. Without row layout, a group's span is the largest
            /// count of visible columns on any one level. A group with three visible columns on
            /// level 0 and two on level 1 spans 3, and a group with no visible column gets 0.
            /// </summary>
            private void CalculateGroupSpan(UltraGridGroup group)
            {
                RowLayoutStyle rowLayoutStyle = this.band.RowLayoutStyle;
                switch (rowLayoutStyle)
                {
                    default:
                        return;
                    case RowLayoutStyle.None:
                    {
                        Dictionary<int, int> spanXLevelColumnCountTable = new Dictionary<int, int>();
                        
                        // Counts visible columns per level in a level-to-count table; hidden
                        // columns do not widen the group.
                        foreach (UltraGridColumn column in group.Columns)
                        {
                            if (!column.HiddenResolved)
                            {
                                int level = column.Level;
                                int currentColumnCount;
                                bool existedInDictionary;

                                existedInDictionary = spanXLevelColumnCountTable.TryGetValue(level, out currentColumnCount);
                                if (!existedInDictionary)
                                {
                                    currentColumnCount = 0;
                                }

                                currentColumnCount++;
                                spanXLevelColumnCountTable[level] = currentColumnCount;
                            }
                        }

                        // Takes the maximum over levels because the widest level sets how many
                        // logical columns the group needs.
                        int spanX = 0;
                        foreach ( int level in spanXLevelColumnCountTable.Keys )
                            spanX = Math.Max( spanX, spanXLevelColumnCountTable[level] );

                        this.GroupSpans[group] = spanX;
                        break;
                    }
                    case RowLayoutStyle.GroupLayout:
                        // With GroupLayout the span comes from the group's resolved row-layout
                        // info rather than from counting columns.
                        this.GroupSpans[group] = group.RowLayoutGroupInfo.SpanXResolved;
                        break;
                }
            }

            public int[] ColDims
            {
                get
                {
                    return this.colDims;
                }
            }

            public int[] HeaderRowDims
            {
                get
                {
                    return this.headerRowDims;
                }
            }

            public UltraGridBand Band
            {
                get
                {
                    return this.band;
                }
            }

            public int BandWidth
            {
                get
                {
                    return this.bandWidth;
                }
            }

            /// <summary>
            /// Counts the band's sorted columns that are group-by columns, once. Sorting changes
            /// made after the first read are not reflected.
            /// </summary>
            public int GroupByColumnCount
            {
                get
                {
                    if (this.groupByColumnCount == -1)
                    {
                        this.groupByColumnCount = 0;
                        foreach (UltraGridColumn column in this.band.SortedColumns)
                        {
                            if (column.IsGroupByColumn)
                            {
                                this.groupByColumnCount++;
                            }
                        }
                    }
                    return this.groupByColumnCount;
                }
            }

            public bool HasGroups
            {
                get 
                {
                    return this.groupList != null && this.groupList.Count > 0;
                }
            }

            /// <summary>
            /// Only header infos reserve room for group-by connectors, and only when the band does
            /// not fix its headers on top. Value and summary infos, and FixedOnTop headers, use 0.
            /// The value is computed once per instance.
            /// </summary>
            public int GroupByConnectorsExtent
            {
                get
                {
                    if (!this.groupByConnectorsExtent.HasValue)
                    {
                        if (this.placeholderType == GridExportCache.PlaceholderType.ColumnHeaders &&
                            this.band.HeaderPlacementResolved != HeaderPlacement.FixedOnTop)
                        {
                            this.groupByConnectorsExtent = this.band.CalcGroupByConnectorsExtent();
                        }
                        else
                        {
                            this.groupByConnectorsExtent = 0;
                        }
                    }
                    return this.groupByConnectorsExtent.Value;
                }
            }

            /// <summary>
            /// The setter replaces the list built by InitializeDims; HasGroups then reflects the
            /// new list.
            /// </summary>
            public List<UltraGridGroup> GroupList
            {
                get
                {
                    return this.groupList;
                }
                set
                {
                    this.groupList = value;
                }
            }

            /// <summary>
            /// Created on first use and kept, since group ordering may run more than once.
            /// </summary>
            private GroupSortComparer MyGroupSortComparer
            {
                get
                {
                    if (this.groupSortComparer == null)
                    {
                        this.groupSortComparer = new GroupSortComparer();
                    }
                    return this.groupSortComparer;
                }
            }

            public Dictionary<UltraGridGroup,int> GroupSpans
            {
                get
                {
                    if ( this.groupSpans == null )
                        this.groupSpans = new Dictionary<UltraGridGroup,int>();

                    return this.groupSpans;
                }
            }

            #region GroupSortComparer (Private Class)
            /// <summary>
            /// Orders groups by their header's VisiblePosition, ascending.
            /// </summary>
            private class GroupSortComparer : IComparer<UltraGridGroup>
            {
                int IComparer<UltraGridGroup>.Compare(UltraGridGroup x, UltraGridGroup y)
                {
                    return x.Header.VisiblePosition.CompareTo(y.Header.VisiblePosition);
                }
            }
            #endregion // GroupSortComparer (Private Class)
        }
        #endregion // DocumentBandInfo (Private Class)

        #region DocumentHeaderInfo (Private/Internal Class)
        /// <summary>
        /// Placement of one item in a band's logical grid. Origin and span count cells, not pixels.
        /// It carries the header (null for blanks) and, for row-layout bands, the layout item it
        /// came from. There are no setters, so a placement is fixed once created.
        /// </summary>
        internal class DocumentHeaderInfo : IComparable<DocumentHeaderInfo>
        {
            private int		originX;
            private int		originY;
            private int		spanX;
            private int		spanY;
            private DocumentHeaderInfoType documentColumnInfoType;
            private ILayoutItem layoutItem;
            private HeaderBase header;
            private Rectangle relativeRect;

            public DocumentHeaderInfo(HeaderBase header, int originX, int originY, int spanX, int spanY, DocumentHeaderInfoType documentColumnInfoType, ILayoutItem layoutItem)
            {
                this.originX = originX;
                this.originY = originY;
                this.spanX = spanX;
                this.spanY = spanY;
                this.documentColumnInfoType = documentColumnInfoType;
                this.layoutItem = layoutItem;
                this.header = header;
                // The rectangle is in grid units: origin (2,1) with span (1,2) gives Rectangle(2,
                // 1, 1, 2), not a pixel area.
                this.relativeRect = new Rectangle(this.originX, this.originY, this.spanX, this.spanY);
            }

            public int OriginX
            {
                get
                {
                    return this.originX;
                }
            }

            public int OriginY
            {
                get
                {
                    return this.originY;
                }
            }

            public int SpanX
            {
                get
                {
                    return this.spanX;
                }
            }

            public int SpanY
            {
                get
                {
                    return this.spanY;
                }
            }

            public Rectangle RelativeRect
            {
                get
                {
                    return this.relativeRect;
                }
            }

            /// <summary>
            /// Null for blank filler entries, which have no header; otherwise the header's column,
            /// which can itself be null for a group header.
            /// </summary>
            public UltraGridColumn Column
            {
                get
                {
                    if (this.header == null)
                    {
                        return null;
                    }
                    return this.header.Column;
                }
            }

            public DocumentHeaderInfoType DocumentHeaderInfoType
            {
                get
                {
                    return this.documentColumnInfoType;
                }
            }

            public ILayoutItem LayoutItem
            {
                get
                {
                    return this.layoutItem;
                }
            }

            public HeaderBase Header
            {
                get
                {
                    return this.header;
                }
            }

            /// <summary>
            /// Orders by OriginY, then OriginX, then the header's visible position, which puts
            /// entries in reading order with the top row first. When either side has no header,
            /// entries at the same origin compare equal.
            /// </summary>
            public int CompareTo(DocumentHeaderInfo other)
            {
                if (this.OriginY != other.OriginY)
                {
                    return this.OriginY.CompareTo(other.OriginY);
                }

                if (this.OriginX != other.originX)
                {
                    return this.OriginX.CompareTo(other.originX);
                }

                if (this.header == null || other.header == null)
                {
                    return 0;
                }
                return this.Header.VisiblePosition.CompareTo(other.Header.VisiblePosition);
            }
        }
        #endregion // DocumentHeaderInfo (Private/Internal Class)

        /// <summary>
        /// Selects which band table and which layout-manager cache a lookup uses.
        /// </summary>
        internal enum PlaceholderType
        {
            ColumnHeaders,
            Values,
            Summaries,
        }

        /// <summary>
        /// What an entry exports: a data cell, a header caption, a summary value, or an empty
        /// filler.
        /// </summary>
        internal enum DocumentHeaderInfoType
        {
            Cell,
            Header,
            Blank,
            Summary
        }

        /// <summary>
        /// Chosen once in the constructor. Excel changes how summary layout items are copied;
        /// Document leaves them as they are.
        /// </summary>
        internal enum CacheType
        {
            Excel,
            Document,
        }

        #region Private variables

        /// <summary>
        /// Value-row layout per band, filled by BuildReportInfoCache for every visible band that
        /// yields entries.
        /// </summary>
        private Dictionary<UltraGridBand, DocumentBandInfo> documentBandInfoTable = new Dictionary<UltraGridBand, DocumentBandInfo>();
        /// <summary>
        /// Header layout per band. Row-layout bands only get an entry when
        /// CanHaveVisibleGroupsOrColumnHeadersOnTop allows headers on top.
        /// </summary>
        private Dictionary<UltraGridBand, DocumentBandInfo> documentBandHeaderInfoTable = new Dictionary<UltraGridBand, DocumentBandInfo>();
        /// <summary>
        /// Summary layout per band, filled only by the group and plain builders. Row-layout bands
        /// keep their summary layouts in documentSummaryRowInfoTable instead.
        /// </summary>
        private Dictionary<UltraGridBand, DocumentBandInfo> documentSummaryInfoTable = new Dictionary<UltraGridBand, DocumentBandInfo>();
        /// <summary>
        /// Summary layouts built on demand and keyed by band plus display area context, using
        /// SummaryRowContext equality rather than reference equality.
        /// </summary>
        private Dictionary<SummaryRowContext, DocumentBandInfo> documentSummaryRowInfoTable = new Dictionary<SummaryRowContext, DocumentBandInfo>();
        /// <summary>
        /// Compressed layout managers keyed by band. The summaries table also holds entries keyed
        /// by summary row. Each table is created lazily and set back to null when the cache is
        /// cleared.
        /// </summary>
        private Hashtable columnHeaderGridBagLayoutManagersTable;
        private Hashtable valuesGridBagLayoutManagersTable;
        private Hashtable summariesGridBagLayoutManagersTable;
        private CacheType cacheType;
        /// <summary>
        /// Set by BuildReportInfoCache or the Layout setter and cleared to null with the rest of
        /// the cache.
        /// </summary>
        private UltraGridLayout exportLayout;

        // Depending on the settings, summary information will appear in only one or two places
        // in the sheet. Track the islands that have summary information when
        // SummaryDisplayAreaContext.GroupByRowsFooter is selected to determine if exporting should
        // have unique rows per group in the header placement or behave as if the 
        // SummaryDisplayAreaContext.GroupByRowsFooter was not selected. Grouping summaries should
        // appear in their own header only if there are more than one island with summary information.
        // (There does not need to be a new/exists header on it).
        private Dictionary<RowsCollection, bool> rowIslandsWithHeaders;

        // In the case of an internal group-by in which the group does not need to show its header again,
        // record the fact that its header was exported.
        private Dictionary<RowsCollection, bool> headersExportedForGroupIsland;

        // If PlaceHeadersOnTop is in use, track whether the headers have been exported
        // to ensure that non-group rows won't export them twice.
        private bool placedHeadersOnTop;

        #endregion // Private variables

        #region Constructor

        internal GridExportCache(CacheType cacheType)
        {
            // No cache is built here; BuildReportInfoCache must be called before any band lookup.
            this.cacheType = cacheType;
        }

        #endregion // Constructor

        #region Public properties
        /// <summary>
        /// Created on first access and dropped on clear, so a read after clearing returns a fresh
        /// empty table.
        /// </summary>
        internal Hashtable ColumnHeaderGridBagLayoutManagersTable
        {
            get
            {
                if (columnHeaderGridBagLayoutManagersTable == null)
                {
                    columnHeaderGridBagLayoutManagersTable = new Hashtable();
                }

                return columnHeaderGridBagLayoutManagersTable;
            }
        }

        public UltraGridLayout Layout
        {
            get
            {
                return exportLayout;
            }
            set
            {
                exportLayout = value;
            }
        }

        internal Hashtable SummariesGridBagLayoutManagersTable
        {
            get
            {
                if (summariesGridBagLayoutManagersTable == null)
                {
                    summariesGridBagLayoutManagersTable = new Hashtable();
                }

                return summariesGridBagLayoutManagersTable;
            }
        }

        internal Hashtable ValuesGridBagLayoutManagersTable
        {
            get
            {
                if (valuesGridBagLayoutManagersTable == null)
                {
                    valuesGridBagLayoutManagersTable = new Hashtable();
                }

                return valuesGridBagLayoutManagersTable;
            }
        }
        #endregion // Public properties

        #region BuildReportInfoCache
        /// <summary>
        /// Clears every cache first, so entries from an earlier layout never leak into this one.
        /// The layout is stored only after the clear, because the clear sets it back to null.
        /// </summary>
        internal void BuildReportInfoCache(UltraGridLayout layout)
        {
            this.ClearGridBagLayoutManagerCache();
            this.exportLayout = layout;
            
            // Bands are processed independently; each one replaces any existing entries under its
            // own key.
            foreach (UltraGridBand band in layout.Bands)
            {
                this.BuildReportInfoCache(band);
            }
        }

        /// <summary>
        /// Row layout takes precedence over groups. A hidden band gets no table entries, so a later
        /// GetDocumentBandInfo call for it throws KeyNotFoundException.
        /// </summary>
        private void BuildReportInfoCache(UltraGridBand band)
        {
            if (band.Hidden)
            {
                return;
            }
            if (band.UseRowLayout)
            {
                this.BuildReportInfoCacheForRowLayoutRow(band);
            }
            else if (band.Groups.Count > 0)
            {
                this.BuildReportInfoCacheForGroupsAndLevelsRow(band);
            }
            else
            {
                this.BuildReportInfoCacheForNormalRow(band);
            }
        }

        /// <summary>
        /// Builds one shared set of column edges from the right edges of every group-level slot on
        /// all levels, then maps each slot to the run of edges it covers, so slots on different
        /// levels line up in one grid. Returns without adding entries when the band has no visible
        /// column.
        /// </summary>
        private void BuildReportInfoCacheForGroupsAndLevelsRow(UltraGridBand band)
        {
            UltraGridColumn firstColumn = band.GetFirstVisibleCol(null, true);
            if (firstColumn == null)
            {
                return;
            }
            // Starts with the band's left edge at 0. The Contains check stops an edge that several
            // levels share from being added twice.
            List<int> tempColDims = new List<int>(band.Columns.Count);
            tempColDims.Add(0);

            int levelCount = band.LevelCount;
            firstColumn = firstColumn.GetRelatedVisibleColumn(VisibleRelation.First);
            GroupLevelColumnList[] groupLevelColumnArray = new GroupLevelColumnList[levelCount];
            for (int index = 0; index < levelCount; index++)
            {
                GroupLevelColumnList groupLevelColumnList = new GroupLevelColumnList(band, index);
                groupLevelColumnArray[index] = groupLevelColumnList;

                for (int i = 0; i < groupLevelColumnList.Count; i++)
                {
                    GroupLevelColumnInfo glci = groupLevelColumnList[i];
                    // Example: level 0 has right edges 100 and 250, level 1 has 50, 100 and 250;
                    // after sorting, the shared edges are {0, 50, 100, 250}.
                    int spacedByPixels = glci.RightEdge;
                    if (!tempColDims.Contains(spacedByPixels))
                    {
                        tempColDims.Add(spacedByPixels);
                    }
                }
            }
            // Sorting is required because the edge search below scans forward and assumes edges
            // ascend.
            tempColDims.Sort();

            DocumentBandInfo documentBandInfo = new DocumentBandInfo(band, GridExportCache.PlaceholderType.Values);
            DocumentBandInfo documentHeaderBandInfo = new DocumentBandInfo(band, GridExportCache.PlaceholderType.ColumnHeaders);
            DocumentBandInfo documentSummaryBandInfo = new DocumentBandInfo(band, GridExportCache.PlaceholderType.Summaries);

            // For GroupsAndLevels placement, the logical row ceases to mean anything, since each
            // row can have multiple levels of headers.
            for (int levelIndex = 0; levelIndex < groupLevelColumnArray.Length; levelIndex++)
            {
                int originX = 0;
                int originY = levelIndex;
                int spanY = 1;

                GroupLevelColumnList groupLevelColumnList = groupLevelColumnArray[levelIndex];
                for (int colIndex = 0; colIndex < groupLevelColumnList.Count; colIndex++)
                {
                    GroupLevelColumnInfo glci = groupLevelColumnList[colIndex];

                    // Each slot starts at originX and ends at the edge equal to its right edge.
                    // With edges {0, 50, 100, 250} and a slot ending at 100, the search starts at
                    // index 1 (50), stops at index 2, and spanX is 2 - 1 + 1 = 2. The search
                    // always ends because every right edge was added to the edge list above.
                    int nextOriginX = originX + 1;

                    int edgeIndex = nextOriginX;
                    while (tempColDims[edgeIndex] != glci.RightEdge)
                    {
                        edgeIndex++;
                    }
                    int spanX = edgeIndex - nextOriginX + 1;

                    HeaderBase header = glci.Column != null ? glci.Column.Header : null;
                    // The three entries share the same geometry. A slot without a column becomes a
                    // Blank in all three infos instead of a Cell, Header or Summary.
                    DocumentHeaderInfo dataDocumentHeaderInfo = new DocumentHeaderInfo(header, originX, originY, spanX, spanY, header != null ? GridExportCache.DocumentHeaderInfoType.Cell : GridExportCache.DocumentHeaderInfoType.Blank, null);
                    DocumentHeaderInfo headerDocumentHeaderInfo = new DocumentHeaderInfo(header, originX, originY, spanX, spanY, header != null ? GridExportCache.DocumentHeaderInfoType.Header : GridExportCache.DocumentHeaderInfoType.Blank, null);
                    DocumentHeaderInfo summaryDocumentHeaderInfo = new DocumentHeaderInfo(header, originX, originY, spanX, spanY, header != null ? GridExportCache.DocumentHeaderInfoType.Summary : GridExportCache.DocumentHeaderInfoType.Blank, null);

                    documentBandInfo.Add(dataDocumentHeaderInfo);
                    documentHeaderBandInfo.Add(headerDocumentHeaderInfo);
                    documentSummaryBandInfo.Add(summaryDocumentHeaderInfo);

                    // The next slot on this level starts at the edge where this one ended, so
                    // slots on a level never overlap.
                    originX = edgeIndex;
                }
            }

            int[] colDims = tempColDims.ToArray();
            // Value and summary infos get no header row edges; only the header info below receives
            // them.
            documentBandInfo.InitializeDims(colDims, null);
            documentSummaryBandInfo.InitializeDims(colDims, null);

            List<int> rowDims = new List<int>(band.LevelCount);
            // Header height is split evenly across levels with integer division. A height of 61
            // over 3 levels gives 20 each and edges {0, 20, 40, 60}, so the last pixel is dropped.
            int height = band.GetColumnHeaderHeight() / band.LevelCount;

            int accumulatedHeight = 0;
            rowDims.Add(accumulatedHeight);

            for (int rowNumber = 0; rowNumber < band.LevelCount; rowNumber++)
            {
                accumulatedHeight += height;
                rowDims.Add(accumulatedHeight);
            }
            documentHeaderBandInfo.InitializeDims(colDims, rowDims.ToArray());

            this.documentBandInfoTable[band] = documentBandInfo;
            this.documentBandHeaderInfoTable[band] = documentHeaderBandInfo;
            this.documentSummaryInfoTable[band] = documentSummaryBandInfo;
        }

        /// <summary>
        /// Value entries come from the cached, compressed cell-area manager. Each layout item's
        /// constraint gives its logical origin and span, and FillInBlanks then covers every cell
        /// nothing else occupies. Header entries are built the same way from the header manager,
        /// but only when the band can show headers on top, so the header table may lack this band.
        /// No band-level summary entry is made here.
        /// </summary>
        private void BuildReportInfoCacheForRowLayoutRow(UltraGridBand band)
        {
            // Build up column information.
            GridBagLayoutManager gridBagLayoutManager = this.GetCachedGridBagLayoutManager(band, GridExportCache.PlaceholderType.Values);

            // This call fetches the same cached manager again, so the item dimensions and the
            // constraints read below describe the same layout.
            GridBagLayoutItemDimensionsCollection layoutItemDimensions = this.GetLayoutItemDimensions(band, GridExportCache.PlaceholderType.Values);

            DocumentBandInfo documentBandInfo = new DocumentBandInfo(band, GridExportCache.PlaceholderType.Values);

            foreach (ILayoutItem layoutItem in layoutItemDimensions)
            {
                GridExportCache.DocumentHeaderInfoType documentHeaderInfoType;

                // Columns become cells and headers become captions. Any other item type is treated
                // as a cell unless it is skipped just below.
                if (layoutItem is UltraGridColumn)
                {
                    documentHeaderInfoType = GridExportCache.DocumentHeaderInfoType.Cell;
                }
                else if (layoutItem is HeaderBase)
                {
                    documentHeaderInfoType = GridExportCache.DocumentHeaderInfoType.Header;
                }
                // Group content items are not wanted as separate cells in the exported
                // document when looping through the cells to export.
                else
                {
				// Items whose runtime type name is GroupLayoutItemCellContent get no entry of
				// their own. Their cells are filled as blanks later unless something else covers
				// them.
				if (layoutItem.GetType().Name == "GroupLayoutItemCellContent") continue;

                    documentHeaderInfoType = GridExportCache.DocumentHeaderInfoType.Cell;
                }

                RowLayoutColumnInfo columnInfo = RowLayoutColumnInfo.GetRowLayoutColumnInfo(layoutItem);

                if (columnInfo != null)
                {
                    // Label position can blank an entry: with no label, a header becomes Blank;
                    // with label only, a cell becomes Blank. Other positions keep the type chosen
                    // above.
                    switch (columnInfo.LabelPositionResolved)
                    {
                        case LabelPosition.None:
                            if (documentHeaderInfoType == GridExportCache.DocumentHeaderInfoType.Header)
                                documentHeaderInfoType = GridExportCache.DocumentHeaderInfoType.Blank;
                            break;
                        case LabelPosition.LabelOnly:
                            if (documentHeaderInfoType == GridExportCache.DocumentHeaderInfoType.Cell)
                                documentHeaderInfoType = GridExportCache.DocumentHeaderInfoType.Blank;
                            break;
                    }
                }

                HeaderBase header = RowLayoutColumnInfo.GetHeaderFromLayoutItem(layoutItem);

                // The compressed manager holds GridBagConstraint instances created during copying,
                // so this cast yields a constraint for every item it contains.
                GridBagConstraint constraint = gridBagLayoutManager.LayoutItems.GetConstraint(layoutItem) as GridBagConstraint;

                DocumentHeaderInfo documentCellInfo = new DocumentHeaderInfo(header, constraint.OriginX, constraint.OriginY, constraint.SpanX, constraint.SpanY, documentHeaderInfoType, layoutItem);

                documentBandInfo.Add(documentCellInfo);
            }

            // Dimension arrays hold edges, so the number of logical rows and columns is one less
            // than their lengths.
            int rowCount = layoutItemDimensions.RowDims.Length - 1;
            int colCount = layoutItemDimensions.ColumnDims.Length - 1;
            this.FillInBlanks(documentBandInfo, colCount, rowCount);

            // Value infos keep only column edges; row heights for data rows come from
            // GetRowDimsForRow instead.
            documentBandInfo.InitializeDims(layoutItemDimensions.ColumnDims, null);

            this.documentBandInfoTable[band] = documentBandInfo;

            // Same test that HasVisibleGroupsOrColumnHeadersOnTop applies first, which keeps that
            // method from looking up a header entry this builder never created.
            if (this.CanHaveVisibleGroupsOrColumnHeadersOnTop(band))
            {


                // Build up headers information.
                gridBagLayoutManager = this.GetCachedGridBagLayoutManager(band, GridExportCache.PlaceholderType.ColumnHeaders);

                layoutItemDimensions = this.GetLayoutItemDimensions(band, GridExportCache.PlaceholderType.ColumnHeaders);

                documentBandInfo = new DocumentBandInfo(band, GridExportCache.PlaceholderType.ColumnHeaders);

                foreach (ILayoutItem layoutItem in layoutItemDimensions)
                {
                    HeaderBase header = RowLayoutColumnInfo.GetHeaderFromLayoutItem(layoutItem);

                    // Header-area items default to Header; only an explicit "no label" setting
                    // turns them Blank.
                    GridExportCache.DocumentHeaderInfoType documentHeaderInfoType = GridExportCache.DocumentHeaderInfoType.Header;
                    RowLayoutColumnInfo columnInfo = RowLayoutColumnInfo.GetRowLayoutColumnInfo(layoutItem);

                    if (columnInfo != null &&
                        columnInfo.LabelPositionResolved == LabelPosition.None)
                    {
                        documentHeaderInfoType = GridExportCache.DocumentHeaderInfoType.Blank;
                    }

                    GridBagConstraint constraint = gridBagLayoutManager.LayoutItems.GetConstraint(layoutItem) as GridBagConstraint;

                    DocumentHeaderInfo documentCellInfo = new DocumentHeaderInfo(header, constraint.OriginX, constraint.OriginY, constraint.SpanX, constraint.SpanY, documentHeaderInfoType, layoutItem);

                    documentBandInfo.Add(documentCellInfo);
                }

                rowCount = layoutItemDimensions.RowDims.Length - 1;
                colCount = layoutItemDimensions.ColumnDims.Length - 1;
                this.FillInBlanks(documentBandInfo, colCount, rowCount);

                // Header infos also store row edges, which GetRowDimsForHeader can return for
                // non-row-layout bands.
                documentBandInfo.InitializeDims(layoutItemDimensions.ColumnDims, layoutItemDimensions.RowDims);

                this.documentBandHeaderInfoTable[band] = documentBandInfo;
            }
        }

        /// <summary>
        /// One logical row with one 1x1 slot per visible column, in visible order, mirrored into
        /// value, header and summary infos. Column edges are running sums of cell widths: widths 80
        /// and 120 give {0, 80, 200}.
        /// </summary>
        private void BuildReportInfoCacheForNormalRow(UltraGridBand band)
        {
            UltraGridColumn firstColumn = band.GetFirstVisibleCol(null, true);

            List<int> tempColDims = new List<int>(band.Columns.Count);
            tempColDims.Add(0);

            int accumulatedWidth = 0;
            DocumentBandInfo documentBandInfo = new DocumentBandInfo(band, GridExportCache.PlaceholderType.Values);
            DocumentBandInfo headerDocumentBandInfo = new DocumentBandInfo(band, GridExportCache.PlaceholderType.ColumnHeaders);
            DocumentBandInfo summaryDocumentBandInfo = new DocumentBandInfo(band, GridExportCache.PlaceholderType.Summaries);

            int[] colDims = null;

            int index = 0;
            // With no visible column, the value and summary infos stay empty and never get
            // InitializeDims; the header info still gets it, with null column edges.
            if (firstColumn != null)
            {
                firstColumn = firstColumn.GetRelatedVisibleColumn(VisibleRelation.First);
                do
                {
                    DocumentHeaderInfo dataDocumentHeaderInfo = new DocumentHeaderInfo(firstColumn.Header, index, 0, 1, 1, GridExportCache.DocumentHeaderInfoType.Cell, null);
                    DocumentHeaderInfo headerDocumentHeaderInfo = new DocumentHeaderInfo(firstColumn.Header, index, 0, 1, 1, GridExportCache.DocumentHeaderInfoType.Header, null);
                    DocumentHeaderInfo summaryDocumentHeaderInfo = new DocumentHeaderInfo(firstColumn.Header, index, 0, 1, 1, GridExportCache.DocumentHeaderInfoType.Summary, null);

                    accumulatedWidth += firstColumn.CellSizeResolved.Width;
                    tempColDims.Add(accumulatedWidth);

                    documentBandInfo.Add(dataDocumentHeaderInfo);
                    headerDocumentBandInfo.Add(headerDocumentHeaderInfo);
                    summaryDocumentBandInfo.Add(summaryDocumentHeaderInfo);

                    // Moves to the next visible column; the loop ends when there is none, so index
                    // equals the visible column count afterward.
                    firstColumn = firstColumn.GetRelatedVisibleColumn(VisibleRelation.Next);
                    index++;

                } while (firstColumn != null);

                colDims = tempColDims.ToArray();
                documentBandInfo.InitializeDims(colDims, null);
                summaryDocumentBandInfo.InitializeDims(colDims, null);
            }

            // A single header row, spanning from 0 to the band's column header height.
            int[] rowDims = new int[2] { 0, band.GetColumnHeaderHeight() };
            headerDocumentBandInfo.InitializeDims(colDims, rowDims);

            this.documentBandInfoTable[band] = documentBandInfo;
            this.documentBandHeaderInfoTable[band] = headerDocumentBandInfo;
            this.documentSummaryInfoTable[band] = summaryDocumentBandInfo;
        }

        /// <summary>
        /// Builds a summary layout for a row-layout band. It starts from the summary row's own
        /// design-time manager, not a cached one, and compresses it without a partner layout. Width
        /// is the band extent alone, without group-by connector space. Header items become Header
        /// entries, everything else becomes Summary, and gaps become blanks.
        /// </summary>
        private DocumentBandInfo BuildReportInfoCacheForRowLayoutSummaryRow(UltraGridSummaryRow summaryRow)
        {
            UltraGridBand band = summaryRow.Band;
            IGridDesignInfo gridDesignInfo = band.Layout.Grid as IGridDesignInfo;

            // The cast result is used directly, so the grid must implement IGridDesignInfo.
            GridBagLayoutManager gridBagLayoutManager = gridDesignInfo.GetSummaryRowLayoutManager(summaryRow);

            GridBagLayoutManager compressedGridBagLayoutManager = this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, GridExportCache.PlaceholderType.Summaries);

            int bandWidth = band.GetExtent(BandOrigin.RowConnector);
            GridBagLayoutItemDimensionsCollection layoutItemDimensions = this.GetLayoutItemDimensions(compressedGridBagLayoutManager, bandWidth);

            DocumentBandInfo documentBandInfo = new DocumentBandInfo(band, GridExportCache.PlaceholderType.Summaries);

            foreach (ILayoutItem layoutItem in layoutItemDimensions)
            {
                GridExportCache.DocumentHeaderInfoType documentHeaderInfoType;

                if (layoutItem is HeaderBase)
                {
                    documentHeaderInfoType = GridExportCache.DocumentHeaderInfoType.Header;
                }
                else
                {
                    documentHeaderInfoType = GridExportCache.DocumentHeaderInfoType.Summary;
                }

                HeaderBase header = RowLayoutColumnInfo.GetHeaderFromLayoutItem(layoutItem);

                GridBagConstraint constraint = compressedGridBagLayoutManager.LayoutItems.GetConstraint(layoutItem) as GridBagConstraint;

                DocumentHeaderInfo documentCellInfo = new DocumentHeaderInfo(header, constraint.OriginX, constraint.OriginY, constraint.SpanX, constraint.SpanY, documentHeaderInfoType, layoutItem);

                documentBandInfo.Add(documentCellInfo);
            }

            int rowCount = layoutItemDimensions.RowDims.Length - 1;
            int colCount = layoutItemDimensions.ColumnDims.Length - 1;
            this.FillInBlanks(documentBandInfo, colCount, rowCount);

            // Summary infos keep column edges only; their row heights come from the row-dimension
            // helpers.
            documentBandInfo.InitializeDims(layoutItemDimensions.ColumnDims, null);

            return documentBandInfo;
        }

        /// <summary>
        /// Marks every cell an entry covers in a colCount x rowCount grid, then adds a 1x1 Blank
        /// for each unmarked cell; blanks are never merged. Example: in 3 columns by 2 rows, an
        /// entry at (0,0) spanning 2x1 and one at (0,1) spanning 3x1 leave only (2,0), which gets
        /// one blank. Any entry reaching outside the grid makes the indexing throw.
        /// </summary>
        private void FillInBlanks(DocumentBandInfo documentBandInfo, int colCount, int rowCount)
        {
            bool[,] filledInSpots = new bool[colCount, rowCount];

            foreach (DocumentHeaderInfo documentHeaderInfo in documentBandInfo)
            {
                int startCol = documentHeaderInfo.OriginX;
                int endCol = documentHeaderInfo.OriginX + documentHeaderInfo.SpanX;

                int startRow = documentHeaderInfo.OriginY;
                int endRow = documentHeaderInfo.OriginY + documentHeaderInfo.SpanY;

                for (int colIndex = startCol; colIndex < endCol; colIndex++)
                {
                    for (int rowIndex = startRow; rowIndex < endRow; rowIndex++)
                    {
                            filledInSpots[colIndex, rowIndex] = true;
                    }
                }
            }

            // Blanks are appended after the real entries; InitializeDims, which runs later, sorts
            // them into reading order.
            for (int colIndex = 0; colIndex < colCount; colIndex++)
            {
                for (int rowIndex = 0; rowIndex < rowCount; rowIndex++)
                {
                    if (!filledInSpots[colIndex, rowIndex])
                    {
                        DocumentHeaderInfo documentHeaderInfo = new DocumentHeaderInfo(null, colIndex, rowIndex, 1, 1, GridExportCache.DocumentHeaderInfoType.Blank, null);
                        documentBandInfo.Add(documentHeaderInfo);
                    }
                }
            }
        }
        #endregion // BuildReportInfoCache

        #region GetDocumentBandInfo
        /// <summary>
        /// Reads a table filled by BuildReportInfoCache and throws KeyNotFoundException when the
        /// band has no entry of that kind, such as a hidden band or a row-layout band's summaries.
        /// The default branch cannot be reached with the declared values; Debug.Fail reports it
        /// only in debug builds.
        /// </summary>
        public DocumentBandInfo GetDocumentBandInfo(UltraGridBand band, GridExportCache.PlaceholderType placeHolderType)
        {
            switch (placeHolderType)
            {
                case GridExportCache.PlaceholderType.Values:
                    return this.documentBandInfoTable[band];
                case GridExportCache.PlaceholderType.ColumnHeaders:
                    return this.documentBandHeaderInfoTable[band];
                case GridExportCache.PlaceholderType.Summaries:
                    return this.documentSummaryInfoTable[band];
                default:
                    Debug.Fail("Unknown placeHolderType!");
                    return this.documentBandInfoTable[band];
            }
        }

        /// <summary>
        /// Bands without row layout share one band-level summary info. Other styles build a summary
        /// layout per display area context on first request and reuse it for every summary row
        /// whose context matches.
        /// </summary>
        public DocumentBandInfo GetDocumentBandInfo(UltraGridSummaryRow summaryRow)
        {
            UltraGridBand band = summaryRow.Band;
            
            if (band.RowLayoutStyle == RowLayoutStyle.None)
            {
                return this.GetDocumentBandInfo(band, GridExportCache.PlaceholderType.Summaries);
            }
            else
            {
                DocumentBandInfo documentBandInfo;

                // A new key object is created on each call, so the lookup depends on
                // SummaryRowContext's Equals and GetHashCode rather than on identity.
                GridExportCache.SummaryRowContext summaryRowContext = new SummaryRowContext(summaryRow.SummaryDisplayAreaContext, summaryRow.Band);

                bool foundInCache = this.documentSummaryRowInfoTable.TryGetValue( summaryRowContext, out documentBandInfo );

                if (foundInCache)
                {
                    return documentBandInfo;
                }

                documentBandInfo = this.BuildReportInfoCacheForRowLayoutSummaryRow(summaryRow);

                this.documentSummaryRowInfoTable[summaryRowContext] = documentBandInfo;

                return documentBandInfo;
            }
        }
        #endregion // GetDocumentBandInfo
        #region GetLayoutItemDimensions
        /// <summary>
        /// Uses the same cached manager that the builders read constraints from, so positions and
        /// dimensions stay consistent.
        /// </summary>
        private GridBagLayoutItemDimensionsCollection GetLayoutItemDimensions(UltraGridBand band, GridExportCache.PlaceholderType placeholderType)
        {
            GridBagLayoutManager gridBagLayoutManager;
            gridBagLayoutManager = this.GetCachedGridBagLayoutManager(band, placeholderType);

            int bandWidth = band.GetExtent(BandOrigin.RowConnector);
            return this.GetLayoutItemDimensions(gridBagLayoutManager, bandWidth);
        }

        /// <summary>
        /// Height is the sum of the manager's row heights: rows of 20, 0 and 18 give 38. Width
        /// comes from the caller.
        /// </summary>
        private GridBagLayoutItemDimensionsCollection GetLayoutItemDimensions(GridBagLayoutManager gridBagLayoutManager, int bandWidth)
        {
            int bandHeight = 0;
            foreach (int rowHeight in gridBagLayoutManager.RowHeights)
            {
                bandHeight += rowHeight;
            }
            Size size = new Size(bandWidth, bandHeight);
            // This call to GetLayoutItemDimensions will need to be as efficient as possible.
            return this.GetLayoutItemDimensions(gridBagLayoutManager, size);
        }

        /// <summary>
        /// Measures a specific row at its actual height using a freshly built, uncached manager, so
        /// rows of different heights get their own edges.
        /// </summary>
        private GridBagLayoutItemDimensionsCollection GetLayoutItemDimensions(UltraGridRow row)
        {
            UltraGridBand band = row.Band;
            int bandWidth = band.GetExtent(BandOrigin.RowConnector);
            int rowHeight = row.Height;
            Size size = new Size(bandWidth, rowHeight);
            GridBagLayoutManager gridBagLayoutManager = this.GetGridBagLayoutManager(row);
            return this.GetLayoutItemDimensions(gridBagLayoutManager, size);
        }

        /// <summary>
        /// Asking the manager for item dimensions against the measure-only container returns item
        /// rectangles and row and column edges without placing anything.
        /// </summary>
        private GridBagLayoutItemDimensionsCollection GetLayoutItemDimensions(GridBagLayoutManager gridBagLayoutManager, Size rowSize)
        {
            LayoutContainerCalcSize layoutContainerCalcSize = new LayoutContainerCalcSize(rowSize);
            GridBagLayoutItemDimensionsCollection gridBagLayoutItemDimensionsCollection = gridBagLayoutManager.GetLayoutItemDimensions(layoutContainerCalcSize, null);
            return gridBagLayoutItemDimensionsCollection;
        }

        /// <summary>
        /// Returns pixel edges of a row's logical rows. Row layout measures the row itself. Group
        /// bands split the row height evenly across levels: a height of 60 with 3 levels gives {0,
        /// 20, 40, 60}. Summary rows use the fixed footer area height, and plain rows use a single
        /// span from 0 to the row height.
        /// </summary>
        internal int[] GetRowDimsForRow(UltraGridRow row)
        {
            UltraGridBand band = row.Band;

            if (band.UseRowLayout)
            {
                GridBagLayoutItemDimensionsCollection layoutItemDimensions =
                    this.GetLayoutItemDimensions(row);

                return layoutItemDimensions.RowDims;
            }
            // Checked before the summary case, so summary rows in a band with groups are split by
            // level using the row height, not the footer height.
            if (band.Groups.Count > 0)
            {
                List<int> rowDims = new List<int>(band.LevelCount);
                int height = row.Height / band.LevelCount;

                int accumulatedHeight = 0;
                rowDims.Add(accumulatedHeight);

                for (int rowNumber = 0; rowNumber < band.LevelCount; rowNumber++)
                {
                    accumulatedHeight += height;
                    rowDims.Add(accumulatedHeight);
                }

                return rowDims.ToArray();
            }
            if (row.IsSummaryRow)
            {
                UltraGridSummaryRow summaryRow = (UltraGridSummaryRow)row;
                SummaryValuesCollection summaryValues = summaryRow.ParentCollection.SummaryValues;
                int footerHeight = summaryValues.GetFixedFooterAreaHeight(summaryRow);

                return new int[] { 0, footerHeight };
            }
            return new int[] { 0, row.Height };
        }

        /// <summary>
        /// Row-layout bands measure the cached header manager again. Other bands return the edges
        /// stored when their header info was built, which requires that info to exist.
        /// </summary>
        internal int[] GetRowDimsForHeader(UltraGridBand band)
        {
            if (band.UseRowLayout)
            {
                GridBagLayoutItemDimensionsCollection layoutItemDimensions = this.GetLayoutItemDimensions(
                    band,
                    PlaceholderType.ColumnHeaders);

                return layoutItemDimensions.RowDims;
            }
            
            DocumentBandInfo documentBandInfo = this.GetDocumentBandInfo(band, GridExportCache.PlaceholderType.ColumnHeaders);
            return documentBandInfo.HeaderRowDims;
        }
        #endregion // GetLayoutItemDimensions

        #region GetGridBagLayoutManager and Helpers
        /// <summary>
        /// Clears the cache of GridBagLayoutManagers that have been pulled from the design time code.
        /// </summary>
        internal void ClearGridBagLayoutManagerCache()
        {
            // Besides the managers, this empties all band tables and resets the export-tracking
            // state. rowIslandsWithHeaders is emptied in place while headersExportedForGroupIsland
            // is dropped, so both read as empty afterward.
            this.columnHeaderGridBagLayoutManagersTable = null;
            this.valuesGridBagLayoutManagersTable = null;
            this.summariesGridBagLayoutManagersTable = null;
            this.documentBandInfoTable.Clear();
            this.documentBandHeaderInfoTable.Clear();
            this.documentSummaryInfoTable.Clear();
            this.documentSummaryRowInfoTable.Clear();
            if (this.rowIslandsWithHeaders != null)
            {
                this.rowIslandsWithHeaders.Clear();
            }
            this.exportLayout = null;
            this.headersExportedForGroupIsland = null;
            this.placedHeadersOnTop = false;
        }

        /// <summary>
        /// Picks the cache table for the placeholder kind and builds the compressed manager on a
        /// miss. A missing Hashtable key reads as null, which triggers the build.
        /// </summary>
        internal GridBagLayoutManager GetCachedGridBagLayoutManager(UltraGridBand band, GridExportCache.PlaceholderType placeholderType)
        {
            Hashtable gridBagLayoutManagersTable = null;
            switch (placeholderType)
            {
                case GridExportCache.PlaceholderType.ColumnHeaders:
                    gridBagLayoutManagersTable = this.ColumnHeaderGridBagLayoutManagersTable;
                    break;
                case GridExportCache.PlaceholderType.Values:
                    gridBagLayoutManagersTable = this.ValuesGridBagLayoutManagersTable;
                    break;
                case GridExportCache.PlaceholderType.Summaries:
                    gridBagLayoutManagersTable = this.SummariesGridBagLayoutManagersTable;
                    break;
                default:
                    throw new Exception("Internal: Unknown GridExportCache.PlaceholderType");
            }

            // A build that produces null is not stored, so it is attempted again on the next call.
            GridBagLayoutManager gridBagLayoutManager = gridBagLayoutManagersTable[band] as GridBagLayoutManager;
            if (gridBagLayoutManager == null)
            {
                gridBagLayoutManager = this.GetGridBagLayoutManager(band, placeholderType);
                gridBagLayoutManagersTable[band] = gridBagLayoutManager;
            }
            return gridBagLayoutManager;
        }

        /// <summary>
        /// Shares the summaries table with the band-keyed entries. Keys of the two kinds are
        /// different objects, so they do not collide.
        /// </summary>
        internal GridBagLayoutManager GetCachedGridBagLayoutManager(UltraGridSummaryRow summaryRow)
        {
            Hashtable gridBagLayoutManagersTable = this.SummariesGridBagLayoutManagersTable;
            GridBagLayoutManager gridBagLayoutManager = gridBagLayoutManagersTable[summaryRow] as GridBagLayoutManager;
            if (gridBagLayoutManager == null)
            {
                gridBagLayoutManager = this.GetGridBagLayoutManager(summaryRow);
                gridBagLayoutManagersTable[summaryRow] = gridBagLayoutManager;
            }
            return gridBagLayoutManager;
        }

        /// <summary>
        /// Picks the design-time manager for the placeholder and, where one applies, a partner
        /// manager to compress against. With separate labels, headers pair with the cell area and
        /// cells pair with the header area; with labels inside cells, headers use the cell area
        /// alone. Summaries always pair with the header area. Columns are kept in step unless the
        /// band is in card view, where rows are kept in step instead.
        /// </summary>
        internal GridBagLayoutManager GetGridBagLayoutManager(UltraGridBand band, GridExportCache.PlaceholderType placeholderType)
        {
            // The cast result is dereferenced without a check, so the grid must implement
            // IGridDesignInfo.
            IGridDesignInfo iGridDesignInfo = band.Layout.Grid as IGridDesignInfo;
            GridBagLayoutManager gridBagLayoutManager = null;
            GridBagLayoutManager parentGridBagLayoutManager = null;
            GridExportCache.PlaceholderType parentPlaceholderType = PlaceholderType.ColumnHeaders;
            switch (placeholderType)
            {
                case GridExportCache.PlaceholderType.ColumnHeaders:
                    switch (band.RowLayoutLabelStyle)
                    {
                        case RowLayoutLabelStyle.Separate:
                            gridBagLayoutManager = iGridDesignInfo.GetHeaderAreaGridBagLayoutManager(band);
                            parentGridBagLayoutManager = iGridDesignInfo.GetCellAreaGridBagLayoutManager(band);
                            parentPlaceholderType = GridExportCache.PlaceholderType.Values;
                            break;
                        case RowLayoutLabelStyle.WithCellData:
                            gridBagLayoutManager = iGridDesignInfo.GetCellAreaGridBagLayoutManager(band);
                            break;
                        default:
                            throw new Exception("Internal: RowLayoutLabelStyle");
                    }
                    break;
                case GridExportCache.PlaceholderType.Values:
                    gridBagLayoutManager = iGridDesignInfo.GetCellAreaGridBagLayoutManager(band);
                    switch (band.RowLayoutLabelStyle)
                    {
                        case RowLayoutLabelStyle.WithCellData:
                            break;
                        case RowLayoutLabelStyle.Separate:
                            parentGridBagLayoutManager = iGridDesignInfo.GetHeaderAreaGridBagLayoutManager(band);
                            parentPlaceholderType = GridExportCache.PlaceholderType.ColumnHeaders;
                            break;
                        default:
                            throw new Exception("Internal: RowLayoutLabelStyle");
                    }
                    break;
                case GridExportCache.PlaceholderType.Summaries:
                    gridBagLayoutManager = iGridDesignInfo.GetSummaryAreaGridBagLayoutManager(band);
                    parentGridBagLayoutManager = iGridDesignInfo.GetHeaderAreaGridBagLayoutManager(band);
                    parentPlaceholderType = GridExportCache.PlaceholderType.ColumnHeaders;
                    break;
                default:
                    throw new Exception("Internal: unknown GridExportCache.PlaceholderType");
            }

            // Only the values placeholder with labels inside cells has no partner; it gets plain
            // compression.
            if (parentGridBagLayoutManager == null)
            {
                gridBagLayoutManager = this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, placeholderType);
            }
            else
            {
                gridBagLayoutManager = this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, placeholderType, parentGridBagLayoutManager, parentPlaceholderType, !band.CardView);
            }
            return gridBagLayoutManager;
        }

        /// <summary>
        /// Per-row manager, compressed alone and not cached; GetLayoutItemDimensions(row) calls it
        /// each time.
        /// </summary>
        internal GridBagLayoutManager GetGridBagLayoutManager(UltraGridRow row)
        {
            UltraGridBand band = row.Band;
            IGridDesignInfo iGridDesignInfo = band.Layout.Grid as IGridDesignInfo;
            GridBagLayoutManager gridBagLayoutManager = null;
            gridBagLayoutManager = iGridDesignInfo.GetCellAreaGridBagLayoutManager(row);
            gridBagLayoutManager = this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, GridExportCache.PlaceholderType.Values);
            return gridBagLayoutManager;
        }

        /// <summary>
        /// Compressed alone; GetCachedGridBagLayoutManager(summaryRow) stores the result.
        /// </summary>
        internal GridBagLayoutManager GetGridBagLayoutManager(UltraGridSummaryRow summaryRow)
        {
            UltraGridBand band = summaryRow.Band;
            IGridDesignInfo iGridDesignInfo = band.Layout.Grid as IGridDesignInfo;
            GridBagLayoutManager gridBagLayoutManager = null;
            gridBagLayoutManager = iGridDesignInfo.GetSummaryRowLayoutManager(summaryRow);
            gridBagLayoutManager = this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, GridExportCache.PlaceholderType.Summaries);
            return gridBagLayoutManager;
        }

        /// <summary>
        /// Copies the manager with fresh constraints, then drops zero-height rows and zero-width
        /// columns. Null input gives null. The copy ensures the span and origin changes below never
        /// alter the design-time manager's constraints.
        /// </summary>
        private GridBagLayoutManager GetCompressedGridBagLayoutManager(GridBagLayoutManager gridBagLayoutManager, GridExportCache.PlaceholderType placeholderType)
        {
            if (gridBagLayoutManager == null)
            {
                return null;
            }
            Hashtable itemToConstraintTable = new Hashtable(gridBagLayoutManager.LayoutItems.Count);

            foreach (ILayoutItem layoutItem in gridBagLayoutManager.LayoutItems)
            {
                IGridBagConstraint constraint = gridBagLayoutManager.LayoutItems.GetConstraint(layoutItem) as IGridBagConstraint;
                GridBagConstraint gridBagConstraint = new GridBagConstraint(constraint.OriginX, constraint.OriginY, constraint.SpanX, constraint.SpanY, constraint.WeightX, constraint.WeightY, constraint.Anchor, constraint.Fill, constraint.Insets);
                itemToConstraintTable[layoutItem] = gridBagConstraint;
            }

            GridBagLayoutManager gridBagLayoutManager2 = new GridBagLayoutManager();

            foreach (ILayoutItem key in itemToConstraintTable.Keys)
            {
                ILayoutItem layoutItem = key;
                object constraint = itemToConstraintTable[key];
                // For Excel summaries each item is replaced by its column, or by its header when
                // it is a header or has no column, so later code sees grid objects rather than
                // summary layout items.
                if (this.cacheType == GridExportCache.CacheType.Excel &&
                    placeholderType == GridExportCache.PlaceholderType.Summaries)
                {
                    // Use the static methods for getting the column or header from a layout item.
                    ILayoutItem tempLayoutItem = layoutItem;

                    bool isLayoutItemHeader = tempLayoutItem is HeaderBase;

                    if (isLayoutItemHeader == false)
                        layoutItem = RowLayoutColumnInfo.GetColumnFromLayoutItem(tempLayoutItem);

                    // The UltraGridColumn can be null when the summary is for a header
                    // (i.e. ShowSummaryHeader == true )
                    if (layoutItem == null || isLayoutItemHeader)
                        layoutItem = RowLayoutColumnInfo.GetHeaderFromLayoutItem(tempLayoutItem);
                }

                gridBagLayoutManager2.LayoutItems.Add(layoutItem, constraint);
            }

            int rowOrigin = 0;
            // The layout is invalidated before RowHeights is read, so the heights reflect the
            // current constraints.
            gridBagLayoutManager2.InvalidateLayout();
            // The Length > 1 condition keeps at least one row even if every row has zero height.
            while (rowOrigin < gridBagLayoutManager2.RowHeights.Length && gridBagLayoutManager2.RowHeights.Length > 1)
            {
                if (gridBagLayoutManager2.RowHeights[rowOrigin] == 0)
                {
                    // After a removal, the next row shifts into the same index, so the index does
                    // not advance. It advances only when nothing changed, which stops the loop
                    // from repeating on a row with no items.
                    bool rowRemoved = RemoveGridBagLayoutRow(gridBagLayoutManager2, rowOrigin);
                    if (rowRemoved)
                    {
                        gridBagLayoutManager2.InvalidateLayout();
                        continue;
                    }
                    rowOrigin++;
                    continue;
                }
                rowOrigin++;
            }

            int colOrigin = 0;
            gridBagLayoutManager2.InvalidateLayout();
            // Columns have no minimum count, so a layout whose columns all have zero width ends up
            // with none.
            while (colOrigin < gridBagLayoutManager2.ColumnWidths.Length)
            {
                if (gridBagLayoutManager2.ColumnWidths[colOrigin] == 0)
                {
                    bool colRemoved = RemoveGridBagLayoutColumn(gridBagLayoutManager2, colOrigin);
                    if (colRemoved)
                    {
                        gridBagLayoutManager2.InvalidateLayout();
                        continue;
                    }
                    colOrigin++;
                    continue;
                }
                colOrigin++;
            }

            return gridBagLayoutManager2;
        }

        /// <summary>
        /// Compresses a copy of a manager in step with a copy of its partner, so their row or
        /// column indices still line up. With synchronizeColumns (not card view), a column is
        /// dropped only if it has zero width in both copies, then rows are compressed alone; card
        /// view does the reverse. If the counts in the kept-in-step dimension differ, it falls back
        /// to unsynchronized compression of the source. Null input gives null.
        /// </summary>
        private GridBagLayoutManager GetCompressedGridBagLayoutManager(GridBagLayoutManager gridBagLayoutManager, GridExportCache.PlaceholderType placeholderType, GridBagLayoutManager synchronizedGridBagLayoutManager, GridExportCache.PlaceholderType synchronizedPlaceholderType, bool synchronizeColumns)
        {
            if (gridBagLayoutManager == null)
            {
                return null;
            }
            if (synchronizedGridBagLayoutManager == null)
            {
                return null;
            }
            bool isAlwaysSynchronized = !synchronizeColumns;
            // Both sources are copied, so neither design-time manager is changed by the removals
            // below.
            GridBagLayoutManager clone = this.CopyLayoutManager(gridBagLayoutManager, placeholderType);
            GridBagLayoutManager clone2 = this.CopyLayoutManager(synchronizedGridBagLayoutManager, synchronizedPlaceholderType);
            // Paired rows require equal row counts to start with; otherwise indices cannot
            // correspond.
            if (isAlwaysSynchronized && clone.RowHeights.Length != clone2.RowHeights.Length)
            {
                return this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, placeholderType);
            }
            if (synchronizeColumns && clone.ColumnWidths.Length != clone2.ColumnWidths.Length)
            {
                return this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, placeholderType);
            }
            if (synchronizeColumns)
            {
                CompressGridBagLayoutManagerColumns(clone, clone2);
                if (synchronizeColumns && clone.ColumnWidths.Length != clone2.ColumnWidths.Length)
                {
                    return this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, placeholderType);
                }
                CompressGridBagLayoutManagerRows(clone, null);
                if (isAlwaysSynchronized && clone.RowHeights.Length != clone2.RowHeights.Length)
                {
                    return this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, placeholderType);
                }
            }
            else
            {
                CompressGridBagLayoutManagerRows(clone, clone2);
                if (isAlwaysSynchronized && clone.RowHeights.Length != clone2.RowHeights.Length)
                {
                    return this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, placeholderType);
                }
                CompressGridBagLayoutManagerColumns(clone, null);
                if (synchronizeColumns && clone.ColumnWidths.Length != clone2.ColumnWidths.Length)
                {
                    return this.GetCompressedGridBagLayoutManager(gridBagLayoutManager, placeholderType);
                }
            }
            return clone;
        }

        /// <summary>
        /// Walks columns left to right, removing zero-width ones. With a partner, a column is kept
        /// if the partner needs it, and removed from both when dropped. Example: widths {0, 40, 0}
        /// against a partner's {0, 0, 30} drop column 0 from both, leaving {40, 0} and {0, 30};
        /// column 1 stays because the partner has 30 there.
        /// </summary>
        private static void CompressGridBagLayoutManagerColumns(GridBagLayoutManager exportGridBagLayoutManager, GridBagLayoutManager synchronizedExportGridBagLayoutManager)
        {
            bool isSynchronized = synchronizedExportGridBagLayoutManager != null;

            int colOrigin = 0;
            while (colOrigin < exportGridBagLayoutManager.ColumnWidths.Length)
            {
                bool shouldRemoveColumn = exportGridBagLayoutManager.ColumnWidths[colOrigin] == 0;
                // The partner's widths are indexed by the same position, which is why callers
                // check that both have the same column count first.
                if (shouldRemoveColumn && isSynchronized && synchronizedExportGridBagLayoutManager.ColumnWidths[colOrigin] != 0)
                {
                    shouldRemoveColumn = false;
                }

                if (shouldRemoveColumn)
                {
                    bool colRemoved = RemoveGridBagLayoutColumn(exportGridBagLayoutManager, colOrigin);
                    if (isSynchronized)
                    {
                        // The partner drops the same index so the two stay aligned; its own result
                        // is not needed because the decision rests on the primary manager.
                        RemoveGridBagLayoutColumn(synchronizedExportGridBagLayoutManager, colOrigin);
                    }
                    // When nothing changed, the index advances to avoid looping forever on the
                    // same column.
                    if (colRemoved)
                    {
                        exportGridBagLayoutManager.InvalidateLayout();
                        if (isSynchronized)
                        {
                            synchronizedExportGridBagLayoutManager.InvalidateLayout();
                        }
                        continue;
                    }
                    colOrigin++;
                    continue;
                }
                colOrigin++;
            }
            // A final invalidation so callers reading widths or heights afterward see the
            // compressed layout.
            exportGridBagLayoutManager.InvalidateLayout();
            if (isSynchronized)
            {
                synchronizedExportGridBagLayoutManager.InvalidateLayout();
            }
        }

        /// <summary>
        /// The same walk for rows, keeping rows the partner needs and removing dropped rows from
        /// both. At least one row always remains in the primary manager.
        /// </summary>
        private static void CompressGridBagLayoutManagerRows(GridBagLayoutManager exportGridBagLayoutManager, GridBagLayoutManager synchronizedExportGridBagLayoutManager)
        {
            bool isSynchronized = synchronizedExportGridBagLayoutManager != null;

            int rowOrigin = 0;
            while (rowOrigin < exportGridBagLayoutManager.RowHeights.Length && exportGridBagLayoutManager.RowHeights.Length > 1)
            {
                bool shouldRemoveRow = exportGridBagLayoutManager.RowHeights[rowOrigin] == 0;
                if (shouldRemoveRow && isSynchronized && synchronizedExportGridBagLayoutManager.RowHeights[rowOrigin] != 0)
                {
                    shouldRemoveRow = false;
                }
                if (shouldRemoveRow)
                {
                    bool rowRemoved = RemoveGridBagLayoutRow(exportGridBagLayoutManager, rowOrigin);
                    if (isSynchronized)
                    {
                        RemoveGridBagLayoutRow(synchronizedExportGridBagLayoutManager, rowOrigin);
                    }
                    if (rowRemoved)
                    {
                        exportGridBagLayoutManager.InvalidateLayout();
                        if (isSynchronized)
                        {
                            synchronizedExportGridBagLayoutManager.InvalidateLayout();
                        }
                        continue;
                    }
                    rowOrigin++;
                    continue;
                }
                rowOrigin++;
            }
            exportGridBagLayoutManager.InvalidateLayout();
            if (isSynchronized)
            {
                synchronizedExportGridBagLayoutManager.InvalidateLayout();
            }
        }

        /// <summary>
        /// Removes one logical column by shrinking every item that spans it and shifting later
        /// items left. Example: removing column 2 turns an item at X 1 spanning 3 into span 2,
        /// moves an item at X 4 to X 3, and deletes an item at X 2 spanning 1. Returns false only
        /// when no item spans or follows the column.
        /// </summary>
        private static bool RemoveGridBagLayoutColumn(GridBagLayoutManager gridBagLayoutManager, int columnIndex)
        {
            bool dirty = false;
            // Items are collected first and removed after the loop, because removing them while
            // enumerating LayoutItems would break the enumeration.
            ArrayList needToRemove = new ArrayList();
            foreach (ILayoutItem item in gridBagLayoutManager.LayoutItems)
            {
                GridBagConstraint constraint = gridBagLayoutManager.LayoutItems.GetConstraint(item) as GridBagConstraint;

                if (constraint.OriginX <= columnIndex && columnIndex < (constraint.OriginX + constraint.SpanX))
                {
                    constraint.SpanX--;
                    dirty = true;

                    if (constraint.SpanX == 0 && !needToRemove.Contains(item))
                    {
                        needToRemove.Add(item);
                    }
                }
            }

            foreach (ILayoutItem outOfScopeLayoutItem in needToRemove)
            {
                gridBagLayoutManager.LayoutItems.Remove(outOfScopeLayoutItem);
            }

            // The shift runs after removal, so only surviving items are renumbered.
            foreach (ILayoutItem item in gridBagLayoutManager.LayoutItems)
            {
                GridBagConstraint constraint = gridBagLayoutManager.LayoutItems.GetConstraint(item) as GridBagConstraint;

                if (constraint.OriginX > columnIndex)
                {
                    constraint.OriginX--;
                    dirty = true;
                }
            }
            return dirty;
        }

        /// <summary>
        /// Same as the column case for rows. Here the shift runs before the deferred removal; items
        /// at zero span are removed either way, so the order does not change the result. The list
        /// is created only when some item actually reaches zero span.
        /// </summary>
        private static bool RemoveGridBagLayoutRow(GridBagLayoutManager gridBagLayoutManager, int rowIndex)
        {
            bool dirty = false;
            ArrayList needToRemove = null;
            foreach (ILayoutItem item in gridBagLayoutManager.LayoutItems)
            {
                GridBagConstraint constraint = gridBagLayoutManager.LayoutItems.GetConstraint(item) as GridBagConstraint;

                if (constraint.OriginY <= rowIndex && rowIndex < (constraint.OriginY + constraint.SpanY))
                {
                    constraint.SpanY--;
                    dirty = true;

                    if (constraint.SpanY == 0)
                    {
                        if (needToRemove == null)
                        {
                            needToRemove = new ArrayList();
                        }
                        needToRemove.Add(item);
                    }
                }
            }

            foreach (ILayoutItem item in gridBagLayoutManager.LayoutItems)
            {
                GridBagConstraint constraint = gridBagLayoutManager.LayoutItems.GetConstraint(item) as GridBagConstraint;

                if (constraint.OriginY > rowIndex)
                {
                    constraint.OriginY--;
                    dirty = true;
                }
            }


            if (needToRemove != null)
            {
                // Removes from the front until the list is empty, taking each item out of the
                // layout first.
                while (needToRemove.Count > 0)
                {
                    gridBagLayoutManager.LayoutItems.Remove( needToRemove[0] as ILayoutItem );
                    needToRemove.Remove(needToRemove[0]);
                }
                needToRemove = null;
            }

            return dirty;
        }

        /// <summary>
        /// Copies items and constraints into a new manager with fresh GridBagConstraint objects,
        /// applying the same Excel summary item swap as the compressing copy, but without removing
        /// anything. The copy can then be compressed without touching the source.
        /// </summary>
        private GridBagLayoutManager CopyLayoutManager(GridBagLayoutManager gridBagLayoutManager, GridExportCache.PlaceholderType placeholderType)
        {
            Hashtable itemToConstraintTable = new Hashtable(gridBagLayoutManager.LayoutItems.Count);

            foreach (ILayoutItem layoutItem in gridBagLayoutManager.LayoutItems)
            {
                IGridBagConstraint constraint = gridBagLayoutManager.LayoutItems.GetConstraint(layoutItem) as IGridBagConstraint;
                GridBagConstraint gridBagConstraint = new GridBagConstraint(constraint.OriginX, constraint.OriginY, constraint.SpanX, constraint.SpanY, constraint.WeightX, constraint.WeightY, constraint.Anchor, constraint.Fill, constraint.Insets);
                itemToConstraintTable[layoutItem] = gridBagConstraint;
            }

            GridBagLayoutManager gridBagLayoutManager2 = new GridBagLayoutManager();

            foreach (ILayoutItem key in itemToConstraintTable.Keys)
            {
                ILayoutItem layoutItem = key;
                object constraint = itemToConstraintTable[key];
                if (this.cacheType == GridExportCache.CacheType.Excel &&
                    placeholderType == GridExportCache.PlaceholderType.Summaries)
                {
                    // Use the static methods for getting the column or header from a layout item.
                    ILayoutItem tempLayoutItem = layoutItem;

                    bool isLayoutItemHeader = tempLayoutItem is HeaderBase;

                    if (isLayoutItemHeader == false)
                        layoutItem = RowLayoutColumnInfo.GetColumnFromLayoutItem(tempLayoutItem);

                    // The UltraGridColumn can be null when the summary is for a header
                    // (i.e. ShowSummaryHeader == true )
                    if (layoutItem == null || isLayoutItemHeader)
                        layoutItem = RowLayoutColumnInfo.GetHeaderFromLayoutItem(tempLayoutItem);
                }

                gridBagLayoutManager2.LayoutItems.Add(layoutItem, constraint);
            }

            gridBagLayoutManager2.InvalidateLayout();
            return gridBagLayoutManager2;
        }
        #endregion // GetGridBagLayoutManager and Helpers

        #region GetRendererImage
        /// <summary>
        /// Returns null when the cell's resolved editor is not an image renderer. Otherwise it asks
        /// the renderer for the image of the export value, using the grid's editor owner with the
        /// row as context. The stream and metafile outputs are discarded.
        /// </summary>
        internal static Image GetImageRendererImage(UltraGridRow gridRow, UltraGridColumn gridColumn, object exportValue)
        {
            EmbeddableImageRenderer embeddableImageRenderer = gridRow.GetEditorResolved(gridColumn) as EmbeddableImageRenderer;
            if (embeddableImageRenderer == null)
            {
                return null;
            }

            EmbeddableEditorOwnerBase embeddableEditorOwner;
            object ownerContext;
            GridExportCache.GetOwnerInfo(gridRow, gridColumn, out embeddableEditorOwner, out ownerContext);
            Stream imageStream;
            bool isMetafile;
            return embeddableImageRenderer.GetImage(
                exportValue,
                embeddableEditorOwner,
                ownerContext,
                out imageStream,
                out isMetafile);
        }

        /// <summary>
        /// Header version: uses the header's resolved editor, with the header as owner context.
        /// </summary>
        internal static Image GetImageRendererImage(HeaderBase header, object exportValue)
        {
            EmbeddableImageRenderer embeddableImageRenderer = header.EditorResolved as EmbeddableImageRenderer;
            if (embeddableImageRenderer == null)
            {
                return null;
            }

            EmbeddableEditorOwnerBase embeddableEditorOwner;
            object ownerContext;
            GridExportCache.GetOwnerInfo(header, out embeddableEditorOwner, out ownerContext);
            Stream imageStream;
            bool isMetafile;
            return embeddableImageRenderer.GetImage(
                exportValue,
                embeddableEditorOwner,
                ownerContext,
                out imageStream,
                out isMetafile);
        }

        /// <summary>
        /// Renders the cell's control container editor at the requested size, or returns null when
        /// the cell uses another editor.
        /// </summary>
        internal static Image GetControlContainerEditorImage(Size imageSize, UltraGridRow gridRow, UltraGridColumn gridColumn, object exportValue)
        {
            ControlContainerEditor embeddableImageRenderer = gridRow.GetEditorResolved(gridColumn) as ControlContainerEditor;
            if (embeddableImageRenderer == null)
            {
                return null;
            }

            EmbeddableEditorOwnerBase embeddableEditorOwner;
            object ownerContext;
            GridExportCache.GetOwnerInfo(gridRow, gridColumn, out embeddableEditorOwner, out ownerContext);
            return embeddableImageRenderer.GetRendererImage(
                imageSize,
                embeddableEditorOwner,
                ownerContext,
                null);
        }

        /// <summary>
        /// Header version of the control container render, with the header as owner context.
        /// </summary>
        internal static Image GetControlContainerEditorImage(Size imageSize, HeaderBase header, object exportValue)
        {
            ControlContainerEditor controlContainerEditor = header.EditorResolved as ControlContainerEditor;
            if (controlContainerEditor == null)
            {
                return null;
            }

            EmbeddableEditorOwnerBase embeddableEditorOwner;
            object ownerContext;
            GridExportCache.GetOwnerInfo(header, out embeddableEditorOwner, out ownerContext);
            return controlContainerEditor.GetRendererImage(
                imageSize,
                embeddableEditorOwner,
                ownerContext,
                null);
        }

        /// <summary>
        /// The owner comes from the grid's design-info interface, so the grid must implement it.
        /// The row itself is the context passed to editor calls.
        /// </summary>
        internal static void GetOwnerInfo(UltraGridRow gridRow, UltraGridColumn gridColumn, out EmbeddableEditorOwnerBase editorOwner, out object ownerContext)
        {
            IGridDesignInfo gridDesignInfo = gridRow.Band.Layout.Grid as IGridDesignInfo;

			editorOwner = gridDesignInfo.GetEditorOwner(gridRow, gridColumn);
            
            ownerContext = gridRow;
        }

        internal static void GetOwnerInfo(HeaderBase header, out EmbeddableEditorOwnerBase editorOwner, out object ownerContext)
        {
            IGridDesignInfo gridDesignInfo = header.Band.Layout.Grid as IGridDesignInfo;

			editorOwner = gridDesignInfo.GetEditorOwner(header);

            ownerContext = header;
        }
        #endregion // GetRendererImage

        #region IDisposable Members
        /// <summary>
        /// Dispose only clears the caches; the instance can still be rebuilt with
        /// BuildReportInfoCache afterward.
        /// </summary>
        public void Dispose()
        {
            this.ClearGridBagLayoutManagerCache();
        }
        #endregion // IDisposable Members

        #region Row Islands With Headers

        // Track whether there has been more than one row collection supported by
        // SummaryDisplayAreaContext.GroupByRowsFooter. Grouping summaries should
        // appear in their own header only if there are more than one island with
        // summary information.
        internal bool DoesIslandHaveHeader(RowsCollection rows)
        {
            // The first query for a rows collection returns false and records it; each later query
            // for the same collection returns true until the cache is cleared. The answer
            // therefore means "seen before", and every call records the island as a side effect.
            if (this.rowIslandsWithHeaders == null)
            {
                this.rowIslandsWithHeaders = new Dictionary<RowsCollection, bool>();
            }
            else
            {
                bool hasHeader = false;
                bool isIslandSaved = this.rowIslandsWithHeaders.TryGetValue(rows, out hasHeader);
                if (isIslandSaved && hasHeader)
                {
                    return true;
                }
            }
            this.rowIslandsWithHeaders[rows] = true;
            return false;
        }

        #endregion // Row Islands With Headers

        #region Headers Exported Per Group Island

        /// <summary>
        /// Created on first write. Reads go through IsHeaderExportedForGroupIsland, which does not
        /// create the dictionary.
        /// </summary>
        private Dictionary<RowsCollection, bool> HeadersExportedForGroupIsland
        {
            get
            {
                if (this.headersExportedForGroupIsland == null)
                {
                    this.headersExportedForGroupIsland = new Dictionary<RowsCollection, bool>();
                }
                return this.headersExportedForGroupIsland;
            }
        }

        /// <summary>
        /// False both for a collection never recorded and when nothing has been recorded since the
        /// last clear.
        /// </summary>
        internal bool IsHeaderExportedForGroupIsland(RowsCollection rows)
        {
            if (this.headersExportedForGroupIsland == null)
            {
                return false;
            }
            bool headerWasExported;
            bool isIslandSaved = this.headersExportedForGroupIsland.TryGetValue(rows, out headerWasExported);
            if (isIslandSaved)
            {
                return headerWasExported;
            }
            return false;
        }

        /// <summary>
        /// Marks the collection as exported. A record can only be removed by clearing the whole
        /// cache.
        /// </summary>
        internal void SetHeaderExportedForGroupIsland(RowsCollection rows)
        {
            this.HeadersExportedForGroupIsland[rows] = true;
        }

        #endregion // Headers Exported Per Group Island

        #region PlacedHeadersOnTop

        /// <summary>
        /// Set by callers, reset to false when the cache is cleared.
        /// </summary>
        internal bool PlacedHeadersOnTop
        {
            get
            {
                return this.placedHeadersOnTop;
            }
            set
            {
                this.placedHeadersOnTop = value;
            }
        }

        #endregion // PlacedHeadersOnTop

        #region HasVisibleGroupsOrColumnHeadersOnTop
        /// <summary>
        /// The CanHave check runs first, so row-layout bands that never got a header entry are
        /// rejected before the header table is read. Column headers need ColHeadersVisible and at
        /// least one entry, and blanks count as entries. Group headers need a visible group,
        /// GroupHeadersVisible, and a style other than ColumnLayout.
        /// </summary>
        public bool HasVisibleGroupsOrColumnHeadersOnTop(UltraGridBand band)
        {
            if (CanHaveVisibleGroupsOrColumnHeadersOnTop(band) == false)
                return false;

            GridExportCache.DocumentBandInfo documentBandInfo = this.GetDocumentBandInfo(band, GridExportCache.PlaceholderType.ColumnHeaders);
            bool hasVisibleColumnHeaders = band.ColHeadersVisible && documentBandInfo.Count > 0;
            bool hasVisibleGroupHeaders = documentBandInfo.HasGroups &&
                band.GroupHeadersVisible &&
                band.RowLayoutStyle != RowLayoutStyle.ColumnLayout;

            return hasVisibleGroupHeaders || hasVisibleColumnHeaders;
        }

        /// <summary>
        /// None and GroupLayout styles need some header kind visible. ColumnLayout needs column
        /// headers visible and labels kept separate from cells. GroupLayout also rejects labels
        /// inside cells. Any other style passes.
        /// </summary>
        private bool CanHaveVisibleGroupsOrColumnHeadersOnTop(UltraGridBand band)
        {
            switch (band.RowLayoutStyle)
            {
                case RowLayoutStyle.None:
                    if (band.GroupHeadersVisible == false && band.ColHeadersVisible == false)
                        return false;
                    break;

                case RowLayoutStyle.ColumnLayout:
                    if (band.RowLayoutLabelStyle == RowLayoutLabelStyle.WithCellData ||
                        band.ColHeadersVisible == false)
                    {
                        return false;
                    }
                    break;

                case RowLayoutStyle.GroupLayout:
                    if (band.GroupHeadersVisible == false && band.ColHeadersVisible == false)
                        return false;

                    if (band.RowLayoutLabelStyle == RowLayoutLabelStyle.WithCellData)
                        return false;
                    break;
            }

            return true;
        }
        #endregion // HasVisibleGroupsOrColumnHeadersOnTop

        #region GroupLevelColumnList (Private Class)
        /// <summary>
        /// Right edges, in pixels from the band's left, of the slots one level occupies across all
        /// visible groups: one slot per visible column on the level, plus one column-less slot for
        /// each group with nothing on that level. The constructor builds the list immediately,
        /// sorted by right edge.
        /// </summary>
        private class GroupLevelColumnList : List<GroupLevelColumnInfo>
        {
            private UltraGridBand band;
            private int level;

            internal GroupLevelColumnList(UltraGridBand band, int level)
            {
                this.band = band;
                this.level = level;

                this.BuildList();
            }

            /// <summary>
            /// The first visible column must exist and belong to a group, since its group is
            /// dereferenced at once. Example: a group 300 wide whose level holds columns 100 and 80
            /// wide yields edges 100 and 300, because the last column on a level absorbs the rest
            /// of the group width. accumulatedWidth carries over between groups, so later groups'
            /// edges continue from earlier ones.
            /// </summary>
            private void BuildList()
            {
                int accumulatedWidth = 0;
                UltraGridColumn currentColumn = band.GetFirstVisibleCol(null, true);
                UltraGridGroup currentGroup = currentColumn.Group;

                currentGroup = currentGroup.GetRelatedVisibleGroup(VisibleRelation.First);
                int cumulativeComparisonWidth;
                UltraGridColumn nextColumn;
                while (currentGroup != null)
                {
                    bool addedItem = false;
                    // Every visible column is rescanned for each group; only columns in this group
                    // and on this level contribute.
                    currentColumn = band.GetFirstVisibleCol(null, true);
                    cumulativeComparisonWidth = currentGroup.Width;

                    while (currentColumn != null)
                    {
                        nextColumn = currentColumn.GetRelatedVisibleColumn(VisibleRelation.Next);
                        if (currentColumn.Group == currentGroup && currentColumn.Level == this.level)
                        {
                            int currentWidth = currentColumn.CellSizeResolved.Width;
                            // A column followed by another in the same group and level takes its
                            // own width; the last one takes whatever group width remains, which
                            // aligns its edge with the group's right edge.
                            if (nextColumn != null && nextColumn.Group == currentGroup && nextColumn.Level == currentColumn.Level)
                            {
                                cumulativeComparisonWidth -= currentWidth;
                                accumulatedWidth += currentWidth;
                            }
                            else
                            {
                                accumulatedWidth += cumulativeComparisonWidth;
                            }
                            addedItem = true;
                            this.Add(new GroupLevelColumnInfo(currentColumn, accumulatedWidth));
                        }
                        currentColumn = nextColumn;
                    }

                    // A group with no column on this level still gets a slot spanning its full
                    // width, so every level covers every group.
                    if (!addedItem)
                    {
                        accumulatedWidth += cumulativeComparisonWidth;
                        this.Add(new GroupLevelColumnInfo(null, accumulatedWidth));
                    }

                    currentGroup = currentGroup.GetRelatedVisibleGroup(VisibleRelation.Next);

                    // Hidden groups are skipped so they add no slot and no width.
                    while (currentGroup != null && currentGroup.HiddenResolved)
                    {
                        currentGroup = currentGroup.GetRelatedVisibleGroup(VisibleRelation.Next);
                    }
                }
                // Sorting by right edge lets the edge builder treat each slot as ending at a
                // position in the shared edge list.
                this.Sort();
            }
        }
        #endregion // GroupLevelColumnList (Private Class)

        #region GroupLevelColumnInfo (Private Class)
        /// <summary>
        /// A level slot: its column (null for an empty group area) and its right edge, compared by
        /// right edge only.
        /// </summary>
        private class GroupLevelColumnInfo : IComparable<GroupLevelColumnInfo>
        {
            private UltraGridColumn column;
            private int rightEdge;

            public GroupLevelColumnInfo(UltraGridColumn column, int rightEdge)
            {
                this.column = column;
                this.rightEdge = rightEdge;
            }

            public UltraGridColumn Column
            {
                get
                {
                    return this.column;
                }
            }

            public int RightEdge
            {
                get
                {
                    return this.rightEdge;
                }
            }

            public int CompareTo(GroupLevelColumnInfo other)
            {
                return this.RightEdge.CompareTo(other.RightEdge);
            }
        }
        #endregion // GroupLevelColumnInfo (Private Class)

        #region SummaryRowContext (Internal Class)
        /// <summary>
        /// Cache key for row-layout summary layouts: summary rows of the same band whose display
        /// area contexts the held comparer treats as equal share one built layout.
        /// </summary>
        internal class SummaryRowContext
        {
            private SummaryDisplayAreaContext summaryDisplayAreaContext;
            private UltraGridBand band;
            /// <summary>
            /// Each key creates its own comparer, and equality is always checked through it rather
            /// than through the context's own Equals.
            /// </summary>
            private IEqualityComparer<SummaryDisplayAreaContext> equalityComparerWithoutGroupByRowContext = new SummaryDisplayAreaContext.EqualityComparerWithoutGroupByRowContext();

            internal SummaryRowContext(SummaryDisplayAreaContext summaryDisplayAreaContext, UltraGridBand band)
            {
                this.summaryDisplayAreaContext = summaryDisplayAreaContext;
                this.band = band;
            }

            /// <summary>
            /// Requires the same band instance, then defers to the comparer for the contexts.
            /// </summary>
            public override bool Equals(object obj)
            {
                SummaryRowContext other = obj as SummaryRowContext;
                if (other == null)
                {
                    return false;
                }
                if (other.band != band)
                {
                    return false;
                }
                return this.equalityComparerWithoutGroupByRowContext.Equals(other.summaryDisplayAreaContext, this.summaryDisplayAreaContext);
            }

            /// <summary>
            /// XORs the comparer's hash of the context with the band's hash, so keys equal under
            /// Equals hash alike as long as the comparer's hash agrees with its equality.
            /// </summary>
            public override int GetHashCode()
            {
                return this.equalityComparerWithoutGroupByRowContext.GetHashCode(this.summaryDisplayAreaContext) ^ this.band.GetHashCode();
            }
        }
        #endregion // SummaryRowContext (Internal Class)
    }
}
