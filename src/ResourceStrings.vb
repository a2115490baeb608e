''' <summary>
''' The string table. The one- and two-letter members are hidden strings: each returns its own name
''' in brackets.
''' </summary>
Public Class ResourceStrings
    ' The licence key is not part of this source: a new value for every run.
    Private Shared ReadOnly mActivationKey As String = Guid.NewGuid().ToString()
    ''' <summary>
    ''' Commons1.Activate sets its flag only when the pass equals this value. The value is a new
    ''' Guid on each run, so only a pass read from this function in the same process matches.
    ''' </summary>
    Public Shared Function ActivationKey() As String
        Return mActivationKey
    End Function

    ' Hidden strings
    Public Shared Function R() As String
        Return "[R]"
    End Function
    Public Shared Function H() As String
        Return "[H]"
    End Function
    Public Shared Function g() As String
        Return "[g]"
    End Function
    Public Shared Function BI() As String
        Return "[BI]"
    End Function
    Public Shared Function BJ() As String
        Return "[BJ]"
    End Function
    Public Shared Function BK() As String
        Return "[BK]"
    End Function
    Public Shared Function BL() As String
        Return "[BL]"
    End Function
    Public Shared Function BM() As String
        Return "[BM]"
    End Function
    Public Shared Function BN() As String
        Return "[BN]"
    End Function
    Public Shared Function BO() As String
        Return "[BO]"
    End Function
    Public Shared Function BP() As String
        Return "[BP]"
    End Function
    Public Shared Function BQ() As String
        Return "[BQ]"
    End Function
    Public Shared Function BR() As String
        Return "[BR]"
    End Function
    Public Shared Function BS() As String
        Return "[BS]"
    End Function
    Public Shared Function BT() As String
        Return "[BT]"
    End Function
    Public Shared Function BU() As String
        Return "[BU]"
    End Function
    Public Shared Function BV() As String
        Return "[BV]"
    End Function
    Public Shared Function BW() As String
        Return "[BW]"
    End Function

    ' Fixed columns
    Public Shared Function HandleColumnName() As String
        ' Name and header are separate functions with equal text, so the internal name can change
        ' without changing what the user sees, and the reverse.
        Return "Handle"
    End Function
    Public Shared Function HandleColumnHeader() As String
        Return "Handle"
    End Function
    Public Shared Function DrawingColumnName() As String
        Return "Drawing"
    End Function
    Public Shared Function DrawingColumnHeader() As String
        Return "Drawing"
    End Function
    Public Shared Function LayoutColumnName() As String
        Return "Layout"
    End Function
    Public Shared Function LayoutColumnHeader() As String
        Return "Layout"
    End Function
    Public Shared Function EffectiveNameColumn() As String
        ' Reuses cs_DwgData.blockNameColumn, so both classes yield "Block Name" for the block
        ' column.
        Return BrimeBex.cs_DwgData.blockNameColumn
    End Function

    ' Column kinds
    Public Shared Function NoMatchValue() As String
        ' Text of a cell whose block lacks the column's attribute; NoValueTooltip holds the
        ' matching explanation.
        Return "N/A"
    End Function
    Public Shared Function NoValueTooltip() As String
        Return "This block has no such attribute"
    End Function
    Public Shared Function LocationPrefix() As String
        Return "Prompt: "
    End Function
    Public Shared Function WildcardAll() As String
        Return "*"
    End Function
    ''' <summary>
    ''' "~" is the first character shared by PositionPrefix "~#" and DynPropPrefix "~*". A tag
    ''' starting with it is one of the two kinds, and the second character tells which.
    ''' </summary>
    Public Shared Function PosDynPropPrefix() As String
        Return "~"
    End Function
    Public Shared Function PositionPrefix() As String
        ' Matches the start of Constants.PositionX, PositionY and PositionZ.
        Return "~#"
    End Function
    Public Shared Function DynPropPrefix() As String
        ' Same text as Constants.ASTERIX.
        Return "~*"
    End Function
    Public Shared Function ModelSpace() As String
        ' In parentheses, like Constants.LayoutTabPrefix "Layout (".
        Return "(Model)"
    End Function
    Public Shared Function LayoutTooltip() As String
        Return "Not in model space: "
    End Function
    Public Shared Function MLeaderDisplayPrefix() As String
        ' Differs from MLeaderPrefix only in letter case, so a case-sensitive comparison must use
        ' the right one of the two.
        Return "[MLeader] "
    End Function
    Public Shared Function MLeaderPrefix() As String
        Return "[MLEADER] "
    End Function
    Public Shared Function ClonedBrefPrefix() As String
        Return "Copy of "
    End Function
    Public Shared Function FormatDigit() As String
        ' "#" is the .NET custom-format placeholder for an optional digit.
        Return "#"
    End Function

    ' Separators
    Public Shared Function SemiColon() As String
        Return ";"
    End Function
    Public Shared Function ColumnWidthSeparator() As String
        ' ColumnWidthSeparator and ColonSeparator are both ":" but kept as separate functions, so
        ' either can change alone.
        Return ":"
    End Function
    Public Shared Function ColonSeparator() As String
        Return ":"
    End Function
    Public Shared Function Blank() As String
        Return ""
    End Function

    ' Number format: a precision such as "0.01" becomes the format "0.##"
    Public Shared Function DefaultPrecision() As String
        ' A precision of 0.01 means two decimal places.
        Return "0.01"
    End Function
    Public Shared Function PrecisionInvalidMarker() As String
        ' A single "-", kept apart from any number text.
        Return "-"
    End Function
    Public Shared Function ZeroText() As String
        Return "0"
    End Function
    Public Shared Function PrecisionMarkerFrom() As String
        Return "1"
    End Function
    Public Shared Function DecimalMarkerFrom() As String
        Return "#."
    End Function
    Public Shared Function DecimalMarkerTo() As String
        ' A format starting "#." writes 0.5 as ".5". Replacing "#." by "0." keeps the leading
        ' zero, so "0.##" writes 0.5 as "0.5" and 12.345 as "12.35".
        Return "0."
    End Function
    Public Shared Function IntegerFormat() As String
        ' The .NET format "0" rounds to a whole number, e.g. 12.7 becomes "13".
        Return "0"
    End Function

    ' Line breaks
    Public Shared Function LineBreakA() As String
        ' LineBreakA is CR+LF; LineBreakB and LineBreakPlain are both a bare LF, so both break
        ' styles can be matched.
        Return vbCrLf
    End Function
    Public Shared Function LineBreakB() As String
        Return vbLf
    End Function
    Public Shared Function LineBreakPlain() As String
        Return vbLf
    End Function
    Public Shared Function MTextLineBreak() As String
        ' Same text as Constants.BackSlash, and different from Constants.MLineBreakCode "\P".
        Return "\N"
    End Function

    ' Load
    Public Shared Function LogSeparator() As String
        ' Forty dashes, longer than ReportSeparatorLine.
        Return "----------------------------------------"
    End Function
    Public Shared Function ErrorOpeningDwg() As String
        ' Prefix; the drawing path or exception message is appended.
        Return "Could not open the drawing: "
    End Function
    Public Shared Function ErrorLoadingDwg() As String
        Return "Could not load the drawing: "
    End Function
    Public Shared Function ExceptionError() As String
        Return "Error: "
    End Function
    Public Shared Function DwgUnloaded() As String
        Return "The drawing was not loaded."
    End Function
    Public Shared Function DwgNotFound() As String
        Return "The drawing file does not exist."
    End Function
    Public Shared Function DwgUnloadedSummary() As String
        ' Short forms of DwgUnloaded and DwgNotFound, for one-line summaries.
        Return "not loaded"
    End Function
    Public Shared Function DwgNotFoundSummary() As String
        Return "file not found"
    End Function
    Public Shared Function LoadedBrefs() As String
        ' Starts with a space so it follows a count: 3 gives "3 block references loaded", and
        ' LoadedBref gives "1 block reference loaded".
        Return " block references loaded"
    End Function
    Public Shared Function LoadedBref() As String
        Return " block reference loaded"
    End Function
    Public Shared Function LoadedNoBrefs() As String
        ' Has no leading space because it stands alone, without a count in front.
        Return "no block references loaded"
    End Function
    Public Shared Function MessagesReleased() As String
        Return "Messages while loading the drawings:"
    End Function
    Public Shared Function ErrorLoadingRows() As String
        ' Prefix for the exception message.
        Return "Error while filling the rows: "
    End Function
    Public Shared Function Cancelled() As String
        Return "Cancelled."
    End Function
    Public Shared Function ReloadFromCad() As String
        Return "Reload the drawings to see their current state."
    End Function

    ' Apply
    Public Shared Function NoDrawingActive() As String
        Return "No drawing is active."
    End Function
    Public Shared Function ApplyCancelled() As String
        Return "Apply cancelled."
    End Function
    Public Shared Function ApplyStarted() As String
        Return "Applying changes..."
    End Function
    Public Shared Function ApplyEnded() As String
        Return "Changes applied."
    End Function
    Public Shared Function DrawingNotFound() As String
        Return "These drawings could not be opened:"
    End Function

    ' Grid
    Public Shared Function ConstColumnNotHidable() As String
        Return "A constant attribute column cannot be hidden."
    End Function
    Public Shared Function NoBrefDataOnRow() As String
        Return "The row holds no block reference."
    End Function
    Public Shared Function AllowedValuesTitle() As String
        Return "Allowed values"
    End Function
    Public Shared Function HideColumnsMenuName() As String
        ' Name and Text are kept apart: the name is a fixed key for finding the menu item, while
        ' the text is what the user reads.
        Return "HideColumnsMenuItem"
    End Function
    Public Shared Function HideColumnsMenuText() As String
        Return "Hide columns"
    End Function
    Public Shared Function HideRowsMenuName() As String
        Return "HideRowsMenuItem"
    End Function
    Public Shared Function HideRowsMenuText() As String
        Return "Hide rows"
    End Function
    Public Shared Function RestoreOriginalsMenuName() As String
        Return "RestoreOriginalsMenuItem"
    End Function
    Public Shared Function RestoreOriginalsMenuText() As String
        Return "Restore original values"
    End Function

    ' Import
    Public Shared Function ImportStarted() As String
        Return "Importing data..."
    End Function
    Public Shared Function ImportDwgError() As String
        Return "Could not import into the drawing: "
    End Function
    Public Shared Function MLeaderNotSearched() As String
        Return "Multileaders were not loaded for this drawing."
    End Function
    Public Shared Function ImportRowPrefix() As String
        ' Read in sequence, the import texts fit as "Row 12: no block reference with handle 2F".
        Return "Row "
    End Function
    Public Shared Function ImportHandleNotFound() As String
        Return ": no block reference with handle "
    End Function
    Public Shared Function ImportNameMismatch() As String
        ' Begins with a space so it follows a block name and is followed by a row number, e.g.
        ' "ABC differs from the block name on row 12".
        Return " differs from the block name on row "
    End Function
    Public Shared Function ImportTagNotFound() As String
        Return "No such attribute: "
    End Function
    Public Shared Function ImportRowsLoaded() As String
        ' Follows a count, as in "40 rows imported".
        Return " rows imported"
    End Function
    Public Shared Function ImportFailedRowsHeader() As String
        Return "Rows not imported:"
    End Function
    Public Shared Function ImportMismatchHeader() As String
        Return "Block names that differ:"
    End Function
    Public Shared Function ImportMissingTagsHeader() As String
        Return "Attributes not found:"
    End Function
    Public Shared Function ReportSeparatorLine() As String
        ' Twenty dashes, under the report headers.
        Return "--------------------"
    End Function
    Public Shared Function ReportRowSeparator() As String
        ' ReportRowSeparator and ReportListSeparator are both ", " but separate, so each list can
        ' change its separator alone.
        Return ", "
    End Function
    Public Shared Function ReportListSeparator() As String
        Return ", "
    End Function
End Class
