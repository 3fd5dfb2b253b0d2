' Builds a text report comparing the same database tables across several readers, with the first
' reader in the list as the baseline for every comparison. OnLoad starts BuildReport on a
' thread-pool task. BuildReport runs four sections in order: per-table row counts (which also
' collect ID-set mismatches), an ID-level diff, per-table checksums, and a row-level data diff for
' any table flagged by the ID or checksum checks. The worker touches the form only through
' SetStatus and ApplyReportText, which marshal onto the UI thread; ApplyReportText then colors the
' finished text. The versions table is filtered through s_ignoredVersionKeys during counting,
' checksumming and diffing.
Imports System.IO
Imports System.Text

Public Class frmReaderDiffReport

#Region "Private Fields"

    ''' <summary>
    ''' The list is kept as passed in, not copied. Index 0 is the baseline: table names, column
    ''' lists and every ID or hash comparison are taken from it.
    ''' </summary>
    Private ReadOnly _readers As List(Of cLightReader)


    ''' <summary>
    ''' Caps the diff entries written per table/reader pair in the data diff detail. The ID-level
    ''' section uses its own fixed limit of 150 IDs per direction.
    ''' </summary>
    Private Const MaxDiffRows As Integer = 100

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Only stores the readers and builds the controls; no reader is queried until OnLoad, so
    ''' constructing the form costs no database work.
    ''' </summary>
    Public Sub New(readers As List(Of cLightReader))
        _readers = readers
        InitForm()
    End Sub

#End Region

#Region "UI Setup"

    ' Keys that are per-session user state — deliberately see different data on each
    ' reader, so mismatches are expected and should not be flagged or diffed.
    Private Shared ReadOnly s_ignoredVersionKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "last_user_number",
        "more_user_data"
    }

    ' Tables whose row counts are expected to diverge between readers in active
    ' deployments (different devices generate different log/queue volumes).
    ' Only the ID-level deep diff skips these; the count summary and checksum always run.
    'NOTE: Versions are skipped here too because of the user data records.
    Private Shared ReadOnly s_skipIdDiff As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "activity_log",
        "activity_queue",
        "versions"
    }

    ''' <summary>
    ''' Builds every control in code rather than through a designer.
    ''' </summary>
    Private Sub InitForm()
        ' The title shows how many readers are being compared, e.g. "[3 readers]".
        Text = $"Reader Data Comparison Report  [{_readers.Count} readers]"
        Size = New Size(1000, 700)
        MinimumSize = New Size(700, 500)
        StartPosition = FormStartPosition.CenterParent

        ' Bottom toolbar
        Dim pnlBottom As New Panel() With {.Dock = DockStyle.Bottom, .Height = 38}
        btnCopy = New Button() With {.Text = "Copy to Clipboard", .Width = 140, .Location = New Point(5, 7), .Height = 24}
        btnSave = New Button() With {.Text = "Save Report...", .Width = 110, .Location = New Point(150, 7), .Height = 24}
        btnClose = New Button() With {.Text = "Close", .Width = 75, .Location = New Point(265, 7), .Height = 24}
        ' AutoSize is off with a fixed width, so long progress messages are clipped instead of
        ' pushing the label wider.
        lblStatus = New Label() With {.Text = "Generating report, please wait…", .AutoSize = False,
            .Location = New Point(350, 11), .Width = 600, .ForeColor = Color.DarkBlue}
        pnlBottom.Controls.AddRange({btnCopy, btnSave, btnClose, lblStatus})

        ' Report text area
        rtbReport = New RichTextBox() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .Font = New Font("Consolas", 9),
            .WordWrap = False,
            .ScrollBars = RichTextBoxScrollBars.Both,
            .BackColor = Color.White
        }

        ' The fill-docked text box is added before the bottom panel so the panel claims its strip
        ' first and the text box fills only what remains.
        Controls.Add(rtbReport)
        Controls.Add(pnlBottom)
    End Sub

#End Region

#Region "Report Generation (background thread)"

    ''' <summary>
    ''' Report building starts only after the base load has run, so the form is on screen and its
    ''' handle exists before the worker begins posting status updates.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The continuation runs only when BuildReport throws, and shows the innermost exception
        ' message. A successful run sets its own final status at the end of BuildReport.
        Task.Run(AddressOf BuildReport).ContinueWith(Sub(t) SetStatus("Report failed: " & t.Exception.GetBaseException().Message), TaskContinuationOptions.OnlyOnFaulted)
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. The per-table counts gathered in the first pass are kept in
    ''' tableCounts and reused to decide which tables get a checksum, so both sections cover the
    ''' same tables.
    ''' </summary>
    Private Sub BuildReport()
        Dim sb As New StringBuilder()
        Dim readers = _readers

        ' Pre-collect per-table counts for each reader: tableName -> List(Of Integer)
        ' We do this once so reports don't query twice.
        Dim tableCounts As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)

        ' -------------------------------------------------------------------
        ' Header
        ' -------------------------------------------------------------------
        sb.AppendLine("=== XPressEntry Reader Data Comparison Report ===")
        ' Local machine time, shown to the second.
        sb.AppendLine($"Generated : {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        sb.AppendLine($"Readers   : {readers.Count}")
        sb.AppendLine(New String("="c, 80))
        sb.AppendLine()

        ' -------------------------------------------------------------------
        ' PASS 1 – Table counts
        ' Gather counts and build column-header line
        ' -------------------------------------------------------------------
        sb.AppendLine("--- TABLE COUNT SUMMARY  (* = mismatch) ---")
        sb.AppendLine()

        ' Build the column headers
        Dim sbHeader As New StringBuilder()
        ' The table-name column is 28 characters wide. Each reader column is max(name length, 8) +
        ' 2 wide and right-aligned; for example, a reader named "R1" gets a 10-character column
        ' and a 15-character name gets 17.
        sbHeader.Append("Table".PadRight(28))
        For Each r In readers
            Dim w = Math.Max(r.Name.Length, 8) + 2
            sbHeader.Append(r.Name.PadLeft(w))
        Next
        sb.AppendLine(sbHeader.ToString())
        sb.AppendLine(New String("-"c, sbHeader.Length))

        ' Only tables the baseline reports are examined, so a table present only on other readers
        ' never appears in any section.
        Dim allTables = readers(0).GetTableNames()

        ' Tables whose ID sets differ between readers
        Dim idMismatchTables As New List(Of String)
        ' Per-table list of reader names whose ID set differs from the baseline
        Dim idMismatchMap As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        For Each tableName In allTables
            SetStatus($"Counting: {tableName} …")

            ' Special-case: versions table ignores the per-session keys,
            ' so filter those rows out before counting.
            Dim counts As New List(Of Integer)()
            For Each r In readers
                ' Versions is counted through GetFilteredVersionsCount so the per-session keys do
                ' not skew the comparison; that helper returns -1 when the reader has no such
                ' table.
                If String.Equals(tableName, "versions", StringComparison.OrdinalIgnoreCase) Then
                    counts.Add(GetFilteredVersionsCount(r))
                Else
                    counts.Add(r.GetTableCount(tableName))
                End If
            Next
            tableCounts(tableName) = counts

            ' Compare distinct count values across readers.
            Dim countDiffers = counts.Distinct().Count() > 1

            Dim sbRow As New StringBuilder()
            Dim rowLabel = tableName & If(countDiffers, " *", "")
            sbRow.Append(rowLabel.PadRight(28))
            For i = 0 To readers.Count - 1
                ' The same width formula as the header, so each count lines up under its reader's
                ' name.
                Dim w = Math.Max(readers(i).Name.Length, 8) + 2
                sbRow.Append(counts(i).ToString().PadLeft(w))
            Next
            sb.AppendLine(sbRow.ToString())

            ' ---------------------------------------------------------------
            ' PASS 2 (ID-level deep diff) – skipped for tables in s_skipIdDiff
            ' ---------------------------------------------------------------
            If s_skipIdDiff.Contains(tableName) Then
                ' Skipped tables still get a count row and a checksum, and they can still reach
                ' the data diff detail through a checksum mismatch; they just never enter
                ' idMismatchMap.
                Continue For
            End If

            ' Each other reader is compared only with the baseline. Two readers that differ from
            ' each other but each match the baseline are not reported. For example, baseline
            ' {1,2,3} against a reader with {1,2,4} lists that reader.
            Dim baseIDs = readers(0).GetTableIDSet(tableName)
            Dim differs As New List(Of String)
            For ri = 1 To readers.Count - 1
                Dim otherIDs = readers(ri).GetTableIDSet(tableName)
                If Not baseIDs.SetEquals(otherIDs) Then
                    differs.Add(readers(ri).Name)
                End If
            Next

            ' Only tables with at least one differing reader are recorded, mapped to the names of
            ' those readers.
            If differs.Count > 0 Then
                idMismatchTables.Add(tableName)
                idMismatchMap(tableName) = differs
            End If
        Next

        sb.AppendLine()

        ' -------------------------------------------------------------------
        ' ID-level diff for every table whose ID set differs (SetEquals),
        ' regardless of count
        ' -------------------------------------------------------------------
        sb.AppendLine("--- ID-LEVEL DIFF (all tables with ID set differences) ---")
        sb.AppendLine()
        ' The ID section still prints a line when there is nothing to report, so the section is
        ' never silently empty.
        If idMismatchTables.Count = 0 Then
            sb.AppendLine("All comparable table ID sets match across all readers. No ID differences to report.")
        Else
            ' Every diff line below is phrased relative to this baseline.
            sb.AppendLine("Baseline reader: " & readers(0).Name)
            sb.AppendLine()
            For Each tableName In idMismatchTables
                SetStatus($"Diffing IDs: {tableName} …")
                sb.AppendLine("Table: " & tableName.ToUpper())
                ' ID sets are fetched again here rather than kept from the count pass, and are
                ' keyed by reader Name so they can be looked up from the names stored in
                ' idMismatchMap.
                Dim allIDs As New Dictionary(Of String, HashSet(Of Long))
                For Each r In readers
                    allIDs(r.Name) = r.GetTableIDSet(tableName)
                Next
                Dim baseName = readers(0).Name
                Dim baseSet = allIDs(baseName)

                For Each otherName In idMismatchMap(tableName)
                    ' Names stored in the map are resolved back to reader objects by the first
                    ' reader with a matching Name.
                    Dim otherReader = readers.FirstOrDefault(Function(x) x.Name = otherName)
                    If otherReader IsNot Nothing Then
                        Dim otherSet = allIDs(otherReader.Name)
                        ' Copies are taken because ExceptWith changes the set it is called on, and
                        ' baseSet is reused for every other reader. For example, base {1,2,3}
                        ' against other {2,3,4,5} gives onlyInBase {1} and onlyInOther {4,5}.
                        Dim onlyInBase As New HashSet(Of Long)(baseSet)
                        onlyInBase.ExceptWith(otherSet)
                        Dim onlyInOther As New HashSet(Of Long)(otherSet)
                        onlyInOther.ExceptWith(baseSet)

                        If onlyInBase.Count > 0 Then
                            ' Printed in ascending order and capped at 150. With 200 missing IDs,
                            ' the first 150 are listed with the note "[showing first 150 of 200]".
                            Dim listed = onlyInBase.OrderBy(Function(x) x).Take(150).ToList()
                            Dim note = If(onlyInBase.Count > 150, $" [showing first {150} of {onlyInBase.Count}]", "")
                            sb.AppendLine($"  In [{baseName}] but NOT [{otherReader.Name}]{note}: {String.Join(", ", listed)}")
                        End If
                        If onlyInOther.Count > 0 Then
                            Dim listed = onlyInOther.OrderBy(Function(x) x).Take(150).ToList()
                            Dim note = If(onlyInOther.Count > 150, $" [showing first {150} of {onlyInOther.Count}]", "")
                            sb.AppendLine($"  In [{otherReader.Name}] but NOT [{baseName}]{note}: {String.Join(", ", listed)}")
                        End If
                    End If
                Next
                sb.AppendLine()
            Next
        End If

        ' -------------------------------------------------------------------
        ' CHECKSUM COMPARISON – every table that is not empty on all readers
        ' gets a checksum row; tables whose content differs from the baseline
        ' also get a data-diff detail entry in the section below.
        ' -------------------------------------------------------------------
        Dim checksumMismatchCount As Integer = 0
        ' Running collection: table name → list of readers whose hash differs from baseline
        Dim checksumMismatchMap As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        ' This section covers every table, including those in s_skipIdDiff.
        sb.AppendLine("--- DATA CHECKSUM COMPARISON  (* = content mismatch) ---")
        sb.AppendLine()
        sb.AppendLine("Table".PadRight(28) & "Baseline Hash".PadRight(12) & "Result")
        sb.AppendLine(New String("-"c, 60))

        For Each tableName In allTables
            ' Only checksum if not all readers have zero rows in this table
            ' Uses tableCounts so the table scope exactly matches the count diff
            Dim tableCountList As List(Of Integer) = tableCounts(tableName)
            ' A table is skipped when every reader reports zero or less, which includes -1 from a
            ' missing versions table. For example, counts {0, 0, -1} are skipped, while {0, 0, 3}
            ' are checksummed.
            If Not tableCountList.All(Function(c) c <= 0) Then
                SetStatus($"Checksumming: {tableName} …")

                Dim hashes As New List(Of String)
                ' Special-case: versions checksum ignores the per-session keys.
                For Each r In readers
                    If String.Equals(tableName, "versions", StringComparison.OrdinalIgnoreCase) Then
                        ' Versions uses GetFilteredVersionsChecksum so the per-session keys and
                        ' rows without a name do not affect the hash.
                        hashes.Add(GetFilteredVersionsChecksum(r))
                    Else
                        hashes.Add(r.GetTableChecksum(tableName))
                    End If
                Next

                ' Each reader's hash is compared with the baseline hash as a plain string, so any
                ' difference in the hash text, including "" against "EMPTY", counts as a mismatch.
                Dim baseHash = hashes(0)
                Dim mismatchNames As New List(Of String)()
                For idx = 1 To readers.Count - 1
                    If hashes(idx) <> baseHash Then
                        mismatchNames.Add(readers(idx).Name)
                    End If
                Next

                Dim hasMismatch = mismatchNames.Count > 0
                If hasMismatch Then
                    checksumMismatchCount += 1
                    ' The table's mismatching reader names are stored for the data diff detail
                    ' section.
                    checksumMismatchMap(tableName) = New List(Of String)(mismatchNames)
                End If

                ' Only the first 8 characters of the baseline hash are shown. Shorter values such
                ' as "EMPTY" or "" are shown whole.
                Dim shortBase = If(baseHash.Length >= 8, baseHash.Substring(0, 8), baseHash)
                Dim matchInfo As String
                If hasMismatch Then
                    ' The baseline counts among the matches. With 5 readers and mismatches on B
                    ' and D, the result reads "3/5  [B, D]". Beyond five names, only the first
                    ' five are listed, followed by "… +N more".
                    Dim matchCount = readers.Count - mismatchNames.Count
                    Dim nameList = String.Join(", ", mismatchNames.Take(5))
                    If mismatchNames.Count > 5 Then nameList &= $" … +{mismatchNames.Count - 5} more"
                    matchInfo = $"{matchCount}/{readers.Count}  [{nameList}]"
                Else
                    matchInfo = $"{readers.Count}/{readers.Count} ✓"
                End If

                Dim label = tableName & If(hasMismatch, " *", "")
                sb.AppendLine(label.PadRight(28) & shortBase.PadRight(12) & matchInfo)
            End If
        Next
        sb.AppendLine()

        If checksumMismatchCount = 0 Then
            ' This line is printed only when no table's checksum differed.
            sb.AppendLine("All non-empty table data matches across all readers.")
        End If
        sb.AppendLine()

        ' -------------------------------------------------------------------
        ' DATA DIFF DETAIL – combined union of:
        '   • idMismatchMap       – ID sets differ from the baseline
        '   • checksumMismatchMap – checksum differs from the baseline
        ' For each such table: report per-row names/ids that differ.
        ' -------------------------------------------------------------------
        Dim detailMap As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        'Add the ID mismatch list as those will be pairs of mismatches
        For Each entry In idMismatchMap
            ' ID-mismatch names go in first. The checksum loop below appends its names only when
            ' they are not already present, so a reader flagged by both checks is diffed once. For
            ' example, ID {B} plus checksum {B, C} gives {B, C}.
            detailMap(entry.Key) = New List(Of String)(entry.Value)
        Next
        For Each kvp In checksumMismatchMap
            If Not detailMap.ContainsKey(kvp.Key) Then detailMap(kvp.Key) = New List(Of String)()
            For Each n In kvp.Value
                If Not detailMap(kvp.Key).Contains(n) Then detailMap(kvp.Key).Add(n)
            Next
        Next

        If detailMap.Count > 0 Then
            sb.AppendLine($"--- DATA DIFF DETAIL FOR ID/CHECKSUM-MISMATCH TABLES  (up to {MaxDiffRows} diffs per table/reader pair) ---")
            sb.AppendLine()
            For Each kvp In detailMap
                Dim tableName = kvp.Key
                SetStatus($"Diffing data: {tableName} …")

                ' The baseline table is loaded once per table and shared by all reader pairs. If
                ' it cannot be read, the table is skipped with no output at all.
                Dim baseTable = readers(0).GetTableData(tableName)
                If baseTable Is Nothing Then Continue For

                ' Whether an id column exists, and the column list printed for each pair, are both
                ' taken from the baseline table only.
                Dim hasId = baseTable.Columns.Contains("id")
                Dim colNames = String.Join(" | ", baseTable.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))

                For Each otherName In kvp.Value
                    Dim otherReader = readers.FirstOrDefault(Function(x) x.Name = otherName)
                    If otherReader Is Nothing Then Continue For

                    sb.AppendLine($"Table: {tableName.ToUpper()}  vs  {otherName}")
                    sb.AppendLine($"  Columns: {colNames}")
                    sb.AppendLine()

                    Dim otherTable = otherReader.GetTableData(tableName)
                    If otherTable Is Nothing Then
                        sb.AppendLine($"  (could not read data from {otherName})")
                        sb.AppendLine()
                        Continue For
                    End If

                    Dim diffCount = 0

                    ' special-case the 'versions' table as the 'name' is actually the unique index and therefore preferred over any internal 'id'
                    If String.Equals(tableName, "versions", StringComparison.OrdinalIgnoreCase) AndAlso
                       baseTable.Columns.Contains("name") AndAlso
                       otherTable.Columns.Contains("name") Then

                        ' Build lookup dictionaries keyed by the 'name' column.
                        Dim baseRows As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
                        ' Versions rows are keyed by name, compared case-insensitively. Rows with
                        ' a null name or an ignored key are dropped, and when a name repeats, the
                        ' first row is kept.
                        For Each row As DataRow In baseTable.Rows
                            If row("name") IsNot DBNull.Value Then
                                Dim sKey = row("name").ToString()
                                If Not s_ignoredVersionKeys.Contains(sKey) AndAlso Not baseRows.ContainsKey(sKey) Then baseRows(sKey) = row
                            End If
                        Next

                        Dim otherRows As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
                        For Each row As DataRow In otherTable.Rows
                            If row("name") IsNot DBNull.Value Then
                                Dim sKey = row("name").ToString()
                                If Not s_ignoredVersionKeys.Contains(sKey) AndAlso Not otherRows.ContainsKey(sKey) Then otherRows(sKey) = row
                            End If
                        Next

                        ' Union of all version names across both readers.
                        For Each sName In baseRows.Keys.Union(otherRows.Keys).OrderBy(Function(x) x)
                            ' The cap is checked before each key, so the truncation line appears
                            ' only when another key is still left after the hundredth diff.
                            If diffCount >= MaxDiffRows Then
                                sb.AppendLine($"  … (truncated at {MaxDiffRows} diffs)")
                                Exit For
                            End If
                            Dim inBase = baseRows.ContainsKey(sName)
                            Dim inOther = otherRows.ContainsKey(sName)
                            ' RowValues is called with True so a different internal id alone does
                            ' not mark a versions row as changed. bv or ov stays Nothing when the
                            ' name is missing on that side, and is only read in the branch where
                            ' it exists.
                            Dim bv = If(inBase, RowValues(baseRows(sName), True), Nothing)
                            Dim ov = If(inOther, RowValues(otherRows(sName), True), Nothing)

                            If inBase AndAlso inOther Then
                                ' SequenceEqual compares by position, so both tables must list
                                ' their columns in the same order for equal rows to match.
                                If Not bv.SequenceEqual(ov) Then
                                    sb.AppendLine($"  name={sName}  [CHANGED]")
                                    sb.AppendLine($"    Baseline   : {String.Join(" | ", bv)}")
                                    sb.AppendLine($"    {otherName}: {String.Join(" | ", ov)}")
                                    diffCount += 1
                                End If
                            ElseIf inBase Then
                                sb.AppendLine($"  name={sName}  [ONLY IN BASELINE]")
                                sb.AppendLine($"    {String.Join(" | ", bv)}")
                                diffCount += 1
                            Else
                                sb.AppendLine($"  name={sName}  [ONLY IN {otherName.ToUpper()}]")
                                sb.AppendLine($"    {String.Join(" | ", ov)}")
                                diffCount += 1
                            End If
                        Next
                    ElseIf hasId Then
                        Dim baseRows As New Dictionary(Of Long, DataRow)()
                        For Each row As DataRow In baseTable.Rows
                            If row("id") IsNot DBNull.Value Then
                                ' Here, when an id repeats, the later row overwrites the earlier
                                ' one, unlike the versions branch, which keeps the first.
                                baseRows(CLng(row("id"))) = row
                            End If
                        Next
                        Dim otherRows As New Dictionary(Of Long, DataRow)()
                        For Each row As DataRow In otherTable.Rows
                            If row("id") IsNot DBNull.Value Then
                                otherRows(CLng(row("id"))) = row
                            End If
                        Next

                        For Each lID In baseRows.Keys.Union(otherRows.Keys).OrderBy(Function(x) x)
                            If diffCount >= MaxDiffRows Then
                                sb.AppendLine($"  … (truncated at {MaxDiffRows} diffs)")
                                Exit For
                            End If
                            Dim inBase = baseRows.ContainsKey(lID)
                            Dim inOther = otherRows.ContainsKey(lID)
                            ' Unlike the versions branch, the whole ItemArray is used, id column
                            ' included, with DBNull written as \N.
                            Dim bv = If(inBase, baseRows(lID).ItemArray.Select(Function(v) If(v Is DBNull.Value, "\N", v.ToString())).ToArray(), Nothing)
                            Dim ov = If(inOther, otherRows(lID).ItemArray.Select(Function(v) If(v Is DBNull.Value, "\N", v.ToString())).ToArray(), Nothing)

                            If inBase AndAlso inOther Then
                                If Not bv.SequenceEqual(ov) Then
                                    sb.AppendLine($"  id={lID}  [CHANGED]")
                                    sb.AppendLine($"    Baseline   : {String.Join(" | ", bv)}")
                                    sb.AppendLine($"    {otherName}: {String.Join(" | ", ov)}")
                                    diffCount += 1
                                End If
                            ElseIf inBase Then
                                sb.AppendLine($"  id={lID}  [ONLY IN BASELINE]")
                                sb.AppendLine($"    {String.Join(" | ", bv)}")
                                diffCount += 1
                            Else
                                sb.AppendLine($"  id={lID}  [ONLY IN {otherName.ToUpper()}]")
                                sb.AppendLine($"    {String.Join(" | ", ov)}")
                                diffCount += 1
                            End If
                        Next
                    Else
                        ' No ID column — fall back to full-row set comparison
                        Dim baseRows = New HashSet(Of String)(baseTable.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(v Is DBNull.Value, "\N", v.ToString())))))
                        ' Each row is flattened to one "|"-joined string. Identical duplicate rows
                        ' collapse to one entry in the set, so only rows whose full content is
                        ' missing on one side are reported.
                        Dim otherRows = New HashSet(Of String)(otherTable.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(v Is DBNull.Value, "\N", v.ToString())))))

                        For Each s In baseRows.Except(otherRows)
                            If diffCount >= MaxDiffRows Then
                                sb.AppendLine($"  … (truncated at {MaxDiffRows} diffs)")
                                Exit For
                            End If
                            sb.AppendLine($"  [ONLY IN BASELINE] {s}")
                            diffCount += 1
                        Next
                        ' Both directions share diffCount, so the 100 cap covers their combined
                        ' output. Baseline-only rows are listed first, then the other reader's.
                        If diffCount < MaxDiffRows Then
                            For Each s In otherRows.Except(baseRows)
                                If diffCount >= MaxDiffRows Then
                                    sb.AppendLine($"  … (truncated at {MaxDiffRows} diffs)")
                                    Exit For
                                End If
                                sb.AppendLine($"  [ONLY IN {otherName.ToUpper()}] {s}")
                                diffCount += 1
                            Next
                        End If
                    End If

                    ' Printed when none of the branches counted a difference for this pair.
                    If diffCount = 0 Then
                        sb.AppendLine($"  (no row-level differences found)")
                    End If
                    sb.AppendLine()
                Next
            Next
            sb.AppendLine()
        End If

        ' -------------------------------------------------------------------
        sb.AppendLine(New String("="c, 80))
        ' -------------------------------------------------------------------
        sb.AppendLine("End of Report")

        ' The text and the final status are both queued to the UI thread, text first. The totals
        ' count tables with ID mismatches and tables with checksum mismatches.
        ApplyReportText(sb.ToString())
        Dim sStatus = $"Report complete.  {idMismatchTables.Count} ID mismatch(es)"
        sStatus &= $", {checksumMismatchCount} data checksum mismatch(es)"
        SetStatus(sStatus & ".")
    End Sub

    ''' <summary>
    ''' Once a form is closed it has no handle, so updates from the worker are dropped. BeginInvoke
    ''' posts the update without waiting, so the worker never blocks on the UI thread.
    ''' </summary>
    Private Sub SetStatus(sMsg As String)
        ' A closed form has no handle left, and its controls are not touched from this thread.
        If Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(Sub() lblStatus.Text = sMsg))
        Else
            lblStatus.Text = sMsg
        End If
    End Sub

    ''' <summary>
    ''' The highlighting has to run on the UI thread after Text is set, because it reads back the
    ''' text box's own lines and selection.
    ''' </summary>
    Private Sub ApplyReportText(sText As String)
        If Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(Sub()
                                         rtbReport.Text = sText
                                         ApplyHighlighting()
                                     End Sub))
        Else
            rtbReport.Text = sText
            ApplyHighlighting()
        End If
    End Sub

    ''' <summary>
    ''' Returns a row's values in column order, with DBNull written as \N. When bExcludeId is set, a
    ''' column named id (in any letter case) is left out.
    ''' </summary>
    Private Function RowValues(row As DataRow, bExcludeId As Boolean) As String()
        Dim vals As New List(Of String)
        For Each col As DataColumn In row.Table.Columns
            If bExcludeId AndAlso String.Equals(col.ColumnName, "id", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim v = row(col)
            vals.Add(If(v Is DBNull.Value, "\N", v.ToString()))
        Next
        Return vals.ToArray()
    End Function

    ''' <summary>
    ''' Returns the filtered (comparison-target) row count for the versions table on
    ''' a single reader — rows whose name is one of the ignored per-session keys are
    ''' not counted, so they don't skew the count check.
    ''' Returns -1 when the table doesn't exist on the reader.
    ''' </summary>
    Private Function GetFilteredVersionsCount(r As cLightReader) As Integer
        ' Rows with a null name are still counted, whereas the checksum helper drops them. For
        ' example, 10 rows that include the 2 ignored keys count as 8.
        Dim dt = r.GetTableData("versions")
        If dt Is Nothing Then Return -1
        If Not dt.Columns.Contains("name") Then Return dt.Rows.Count
        Return dt.Rows.Cast(Of DataRow)().
            Count(Function(x) x("name") Is DBNull.Value OrElse
                              Not s_ignoredVersionKeys.Contains(x("name").ToString()))
    End Function

    ''' <summary>
    ''' Computes an MD5 checksum over the name/version pairs of the versions table,
    ''' leaving out rows without a name and the ignored per-session keys.
    ''' Returns "EMPTY" when the table is empty or no rows remain after filtering.
    ''' Falls back to the full-table checksum when 'name'/'version' columns aren't present.
    ''' </summary>
    Private Function GetFilteredVersionsChecksum(r As cLightReader) As String
        Dim dt = r.GetTableData("versions")
        ' A missing table gives "" while an empty one gives "EMPTY", so those two cases still
        ' compare as different.
        If dt Is Nothing Then Return ""
        If dt.Rows.Count = 0 Then Return "EMPTY"
        Dim bHasName = dt.Columns.Contains("name")
        Dim bHasVer = dt.Columns.Contains("version")
        ' Without both columns, the reader's own whole-table checksum is used.
        If Not bHasName OrElse Not bHasVer Then Return r.GetTableChecksum("versions")
        ' Rows are sorted by name case-insensitively so that row order on each reader does not
        ' change the hash.
        Dim rows = dt.Rows.Cast(Of DataRow)().
            Where(Function(x) x("name") IsNot DBNull.Value AndAlso
                                       Not s_ignoredVersionKeys.Contains(x("name").ToString())).
            OrderBy(Function(x) x("name").ToString(), StringComparer.OrdinalIgnoreCase).ToList()
        If rows.Count = 0 Then Return "EMPTY"
        Using md5 = System.Security.Cryptography.MD5.Create()
            ' Only the name and version values are hashed; other columns never affect the result.
            ' Each pair is fed as "name|version|", so two rows stream as "a|1|b|2|" and pair
            ' boundaries stay distinct.
            For Each row In rows
                Dim sb As New StringBuilder()
                sb.Append(If(row("name") Is DBNull.Value, "\N", row("name").ToString()))
                sb.Append("|")
                sb.Append(If(row("version") Is DBNull.Value, "\N", row("version").ToString()))
                sb.Append("|")
                Dim b = System.Text.Encoding.UTF8.GetBytes(sb.ToString())
                md5.TransformBlock(b, 0, b.Length, Nothing, 0)
            Next
            ' Finishing with an empty final block completes the digest; md5.Hash is only valid
            ' after this. The result is 32 lowercase hex characters, of which the checksum table
            ' shows 8.
            md5.TransformFinalBlock(New Byte() {}, 0, 0)
            Return BitConverter.ToString(md5.Hash).Replace("-", "").ToLower()
        End Using
    End Function

#End Region

#Region "Highlighting"

    ''' <summary>
    ''' Colors report lines by their prefix, and the first matching rule wins. Lines starting with a
    ''' space are kept out of the mismatch rule so indented detail lines containing " * " in their
    ''' data are not tinted. The bold font is disposed together with the text box.
    ''' </summary>
    Private Sub ApplyHighlighting()
        ' One bold font for every header line, released with the text box.
        Dim fntBold As New Font(rtbReport.Font, FontStyle.Bold)
        AddHandler rtbReport.Disposed, Sub() fntBold.Dispose()
        rtbReport.SuspendLayout()
        Try
            Dim lines = rtbReport.Lines
            For i = 0 To lines.Length - 1
                Dim ln = lines(i)
                ' Returns -1 for a line index with no text, which is skipped. With word wrap off,
                ' each entry in Lines is exactly one displayed line.
                Dim charIdx = rtbReport.GetFirstCharIndexFromLine(i)
                If charIdx < 0 Then Continue For

                ' Rows/tables with at least one mismatch
                If Not ln.StartsWith(" ") AndAlso ln.Contains(" * ") Then
                    ' Catches count and checksum rows marked " *", e.g. "orders *" followed by the
                    ' counts.
                    rtbReport.Select(charIdx, ln.Length)
                    rtbReport.SelectionBackColor = Color.FromArgb(255, 200, 200)
                    ' Table header
                ElseIf ln.StartsWith("Table: ") Then
                    rtbReport.Select(charIdx, ln.Length)
                    rtbReport.SelectionBackColor = Color.FromArgb(200, 220, 255)
                    ' IDs only present on one reader
                ElseIf ln.StartsWith("  In [") Then
                    rtbReport.Select(charIdx, ln.Length)
                    rtbReport.SelectionBackColor = Color.FromArgb(255, 255, 180)
                    ' Row-level diff lines
                ElseIf ln.StartsWith("  id=") OrElse ln.StartsWith("  [ONLY IN") Then
                    rtbReport.Select(charIdx, ln.Length)
                    rtbReport.SelectionBackColor = Color.FromArgb(255, 220, 150)
                    ' Section headers / separators
                ElseIf ln.StartsWith("===") OrElse ln.StartsWith("---") Then
                    rtbReport.Select(charIdx, ln.Length)
                    rtbReport.SelectionFont = fntBold
                End If
            Next
        Finally
            ' Clears the selection so the last tinted line is not left selected.
            rtbReport.Select(0, 0)
            rtbReport.ResumeLayout()
        End Try
    End Sub

#End Region

#Region "Button Handlers"

    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        ' While the report is still being built the text is empty, so a click does nothing.
        If Not String.IsNullOrEmpty(rtbReport.Text) Then
            Clipboard.SetText(rtbReport.Text)
            lblStatus.Text = "Copied to clipboard."
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Using dlg As New SaveFileDialog()
            dlg.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
            ' The default file name carries a timestamp so repeated saves do not collide.
            dlg.FileName = "reader_diff_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".txt"
            If dlg.ShowDialog() = DialogResult.OK Then
                Try
                    ' Saves the text as currently shown, without the highlighting.
                    IO.File.WriteAllText(dlg.FileName, rtbReport.Text)
                    lblStatus.Text = $"Saved: {IO.Path.GetFileName(dlg.FileName)}"
                Catch ex As Exception
                    ' On failure the status label is left unchanged and an error box is shown
                    ' instead.
                    MessageBox.Show($"Failed to save: {ex.Message}", "Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Closing destroys the handle, after which any late SetStatus or ApplyReportText calls
        ' return without touching the controls.
        Close()
    End Sub

#End Region

End Class
