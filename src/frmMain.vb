' A Windows Forms tool that connects to a SQL Server database and finds tables whose column names
' contain a search term, or views, stored procedures and triggers whose definition text contains
' it. cmdConnection_Click checks the inputs, builds ConnString and test-opens it before enabling
' the search controls; editing any connection field calls ReSetForm, which disables them again.
' The radio buttons set SearchTypeIndex, and both PerformSearch and LoadDetails branch on it.
' PerformSearch lists candidate object names, and the matching Perform*Search method queries each
' name and adds hits to lstList; selecting a hit runs the matching Perform*Details, which fills
' lvwResult for tables or rtbResult for the other types. Matching lowercases both the term and the
' searched text.
Imports System.Data.SqlClient


Public Class frmMain
#Region "Declarations"
    ''' <summary>
    ''' Search mode: 0 tables, 1 views, 2 procedures, 3 triggers. Set by the radio handlers and read
    ''' by PerformSearch and LoadDetails, whose Select Case blocks have no branch for other values.
    ''' </summary>
    Private SearchTypeIndex As Integer = 0
    ''' <summary>
    ''' Starts True so CheckedChanged events raised before frmMain_Load finishes run no search. Set
    ''' True again while code itself checks rbTables, so rbTables_CheckedChanged returns before
    ''' searching.
    ''' </summary>
    Private IgnoreMessage As Boolean = True
    ''' <summary>
    ''' Stays empty until cmdConnection_Click builds it; each SQLDataLayer in this form is created
    ''' from it.
    ''' </summary>
    Private ConnString As String = ""
#End Region

#Region "Main Form"
    ''' <summary>
    ''' Builds the seven result columns. Their order must match the order in which
    ''' PerformTableDetails sets an item's Text and then adds its six subitems.
    ''' </summary>
    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim ColPK As New ColumnHeader()
        Dim ColIX As New ColumnHeader()
        Dim ColOR As New ColumnHeader()
        Dim ColCN As New ColumnHeader()
        Dim ColDT As New ColumnHeader()
        Dim ColMS As New ColumnHeader()
        Dim ColNU As New ColumnHeader()


        ColPK.Text = "Primary Key"
        ColPK.TextAlign = HorizontalAlignment.Left
        ColPK.Width = 85
        ColIX.Text = "Index Field"
        ColIX.TextAlign = HorizontalAlignment.Left
        ColIX.Width = 85
        ColOR.Text = "Ordinal"
        ColOR.TextAlign = HorizontalAlignment.Left
        ColOR.Width = 90
        ColCN.Text = "Column name"
        ColCN.TextAlign = HorizontalAlignment.Left
        ColCN.Width = 200
        ColDT.Text = "Data Type"
        ColDT.TextAlign = HorizontalAlignment.Left
        ColDT.Width = 118
        ColMS.Text = "Max Size"
        ColMS.TextAlign = HorizontalAlignment.Left
        ColMS.Width = 100
        ColNU.Text = "Is Nullable"
        ColNU.TextAlign = HorizontalAlignment.Left
        ColNU.Width = 100

        Me.lvwResult.Columns.Add(ColPK)
        Me.lvwResult.Columns.Add(ColIX)
        Me.lvwResult.Columns.Add(ColOR)
        Me.lvwResult.Columns.Add(ColCN)
        Me.lvwResult.Columns.Add(ColDT)
        Me.lvwResult.Columns.Add(ColMS)
        Me.lvwResult.Columns.Add(ColNU)
        ' The list view and the rich text box get identical bounds, so they overlap. The radio
        ' handlers make only one visible: lvwResult for tables and rtbResult for every other type.
        Me.lvwResult.Location = New Point(8, 224)
        Me.lvwResult.Size = New Size(784, 296)
        Me.rtbResult.Location = New Point(8, 224)
        Me.rtbResult.Size = New Size(784, 296)

        ' From here on, checking rbTables may start a search.
        IgnoreMessage = False
    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Clears all three result areas because entries already listed belong to the previous object
    ''' type.
    ''' </summary>
    Private Sub rbTables_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbTables.CheckedChanged
        SearchTypeIndex = 0
        lstList.Items.Clear()
        lvwResult.Items.Clear()
        rtbResult.Text = ""
        gbLists.Text = "Table List"
        rtbResult.Visible = False
        lvwResult.Visible = True
        ' Lets ReSetForm and cmdConnection_Click check this button without running a query. Only
        ' this handler consults IgnoreMessage.
        If IgnoreMessage Then Exit Sub
        ' An empty term means no search; the same test guards each entry point into PerformSearch.
        If txtSearch.Text.Length < 1 Then Exit Sub
        PerformSearch()
    End Sub

    Private Sub rbViews_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbViews.CheckedChanged
        SearchTypeIndex = 1
        lstList.Items.Clear()
        lvwResult.Items.Clear()
        rtbResult.Text = ""
        gbLists.Text = "View List"
        rtbResult.Visible = True
        lvwResult.Visible = False
        If txtSearch.Text.Length < 1 Then Exit Sub
        PerformSearch()
    End Sub

    Private Sub rbProcedures_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbProcedures.CheckedChanged
        SearchTypeIndex = 2
        lstList.Items.Clear()
        lvwResult.Items.Clear()
        rtbResult.Text = ""
        gbLists.Text = "Stored Procedure List"
        rtbResult.Visible = True
        lvwResult.Visible = False
        If txtSearch.Text.Length < 1 Then Exit Sub
        PerformSearch()
    End Sub

    Private Sub rbTriggers_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbTriggers.CheckedChanged
        SearchTypeIndex = 3
        lstList.Items.Clear()
        lvwResult.Items.Clear()
        rtbResult.Text = ""
        gbLists.Text = "Triggers List"
        rtbResult.Visible = True
        lvwResult.Visible = False
        If txtSearch.Text.Length < 1 Then Exit Sub
        PerformSearch()
    End Sub

    ''' <summary>
    ''' Runs the search again for the current type after clearing earlier results.
    ''' </summary>
    Private Sub cmdSearch_Click(sender As System.Object, e As System.EventArgs) Handles cmdSearch.Click
        lstList.Items.Clear()
        lvwResult.Items.Clear()
        rtbResult.Text = ""
        If txtSearch.Text.Length < 1 Then Exit Sub
        PerformSearch()
    End Sub

    ''' <summary>
    ''' The Nothing test covers list changes that leave no item selected, such as clearing the list.
    ''' </summary>
    Private Sub lstList_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstList.SelectedIndexChanged
        If txtSearch.Text.Length < 1 Then Exit Sub
        If lstList.SelectedItem Is Nothing Then Exit Sub
        LoadDetails()
    End Sub

#End Region

#Region "Search"
    ''' <summary>
    ''' Runs in two stages. One query fetches all candidate names of the current type, then a
    ''' per-type method checks each candidate and adds matches to lstList. Refresh repaints the
    ''' cleared controls before the blocking queries start.
    ''' </summary>
    Private Sub PerformSearch()
        Me.Refresh()
        Dim sqlDL As SQLDataLayer = New SQLDataLayer(ConnString)
        Dim sql As String
        Dim SearchTable As DataTable
        Dim ex As Exception

        sql = ""
        Select Case SearchTypeIndex
            Case 0
                sql = "SELECT TOP (100) PERCENT name FROM sys.sysobjects WHERE (xtype = 'U') AND (NOT (name = N'sysdiagrams')) ORDER BY name"

            Case 1
                sql = "SELECT TOP (100) PERCENT name FROM sys.sysobjects WHERE (xtype = 'V') AND (NOT (name = N'sysdiagrams')) ORDER BY name"

            Case 2
                sql = "SELECT sys.all_objects.name, sys.all_sql_modules.definition FROM sys.all_objects INNER JOIN sys.all_sql_modules ON sys.all_objects.object_id = sys.all_sql_modules.object_id WHERE sys.all_objects.type = 'p' AND sys.all_objects.is_ms_shipped = 0 ORDER BY sys.all_objects.name"

            ' Yields one row per syscomments chunk. A long trigger can therefore appear more than
            ' once; the Contains test in CheckTriggerForSearchText keeps lstList free of
            ' duplicates.
            Case 3
                sql = "SELECT sys.objects.name, sys.syscomments.text FROM sys.syscomments INNER JOIN sys.objects ON sys.syscomments.id = sys.objects.object_id WHERE sys.objects.type = 'tr'"

        End Select

        Cursor.Current = Cursors.WaitCursor
        Try
            sqlDL.GetRS(sql)
            ' The first table is copied before Close so that its rows stay usable after the data
            ' layer is released.
            SearchTable = sqlDL.GetRSClone.Tables(0).Copy
            sqlDL.Close()
            sqlDL = Nothing

            Select Case SearchTypeIndex
                Case 0
                    PerformTableSearch(SearchTable)
                Case 1
                    PerformViewSearch(SearchTable)
                Case 2
                    PerformSpSearch(SearchTable)
                Case 3
                    PerformTriggerSearch(SearchTable)
            End Select

        Catch ex
            ' Any exception ends the search early, leaving whatever names were already added to
            ' lstList; the cursor is reset both here and in Finally.
            Cursor.Current = Cursors.Default
        Finally
            Cursor.Current = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches on the same SearchTypeIndex that produced the list, so the selected name is read
    ''' back as the same kind of object.
    ''' </summary>
    Private Sub LoadDetails()
        Select Case SearchTypeIndex
            Case 0
                PerformTableDetails()
            Case 1
                PerformViewDetails()
            Case 2
                PerformSpDetails()
            Case 3
                PerformTriggerDetails()
        End Select

    End Sub

    ''' <summary>
    ''' Bolds and highlights each occurrence of searchtext in rtb. The search runs on a lowercased
    ''' copy held in a hidden RichTextBox, and the positions found there are applied to rtb. Callers
    ''' pass an already lowercased term. If the term is absent, lastindex is -1 and the loop never
    ''' runs.
    ''' </summary>
    Public Sub findTextAndHighlight(ByVal searchtext As String, ByVal rtb As System.Windows.Forms.RichTextBox)
        Dim rtb2 As RichTextBox
        Dim RTBLength As Integer
        Dim firstindex As Integer = 0
        Dim lastindex As Integer
        Dim boldFont As Font

        rtb2 = New RichTextBox
        rtb2.Text = rtb.Text.ToLower
        RTBLength = rtb2.TextLength
        boldFont = New Drawing.Font(rtb.Font, FontStyle.Bold)
        ' The loop stops once firstindex passes the last occurrence. Example: for "abcab" and
        ' "ab", lastindex is 3; the first pass marks 0 and moves firstindex to 1, and the second
        ' pass marks 3 and moves firstindex to 4, ending the loop.
        lastindex = rtb2.Text.LastIndexOf(searchtext)

        While firstindex <= lastindex
            ' Find's result is used rather than the selection it makes, which not every runtime sets.
            rtb.SelectionStart = rtb2.Find(searchtext, firstindex, RTBLength, RichTextBoxFinds.None)
            rtb.SelectionLength = searchtext.Length
            rtb.SelectionFont = boldFont
            rtb.SelectionColor = Color.Black
            rtb.SelectionBackColor = Color.Yellow
            ' Advancing to one past the current match start, not past its end, also catches
            ' overlapping matches. Example: "aaa" with "aa" marks positions 0 and 1. Find and
            ' IndexOf both start at firstindex, so they land on the same occurrence.
            firstindex = rtb2.Text.IndexOf(searchtext, firstindex) + 1
        End While
        ' Only the hidden copy is disposed; rtb keeps its highlighted text.
        rtb2.Dispose()
    End Sub

#Region "Table Search Options"

    ''' <summary>
    ''' Adds a table's name when any of its column names contains the term. Doubling single quotes
    ''' keeps a name such as O'Hara inside one string literal. The Try wraps the whole loop, so one
    ''' failing table ends the check for all the tables after it.
    ''' </summary>
    Private Sub PerformTableSearch(ByVal zTable As DataTable)

        Dim sqlDL1 As SQLDataLayer
        Dim sql As String = ""
        Dim row As DataRow
        Dim ex As Exception

        Try
            For Each row In zTable.Rows
                sql = "SELECT TABLE_NAME, ORDINAL_POSITION, COLUMN_NAME, DATA_TYPE, IS_NULLABLE, CHARACTER_MAXIMUM_LENGTH" & _
                      " FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '" & row("name").ToString.Replace("'", "''") & "' ORDER BY ORDINAL_POSITION"

                ' A new data layer is opened for each table and closed at the end of the same
                ' pass.
                sqlDL1 = New SQLDataLayer(ConnString)
                sqlDL1.GetRS(sql)

                ' Both BOF and EOF false means the query returned at least one row.
                If Not sqlDL1.BOF And Not sqlDL1.EOF Then
                    While Not sqlDL1.EOF
                        ' The loop keeps reading the remaining columns after a match; the Contains
                        ' test stops the name being added twice.
                        If Not sqlDL1.Fields("COLUMN_NAME", Nothing).ToString.ToLower.IndexOf(txtSearch.Text.ToLower) < 0 Then
                            If Not lstList.Items.Contains(row("name").ToString) Then
                                lstList.Items.Add(row("name").ToString)
                            End If
                        End If
                        sqlDL1.MoveNext()
                    End While
                End If

                sqlDL1.Close()
                sqlDL1 = Nothing
            Next row
        Catch ex
        End Try
    End Sub

    ''' <summary>
    ''' Shows one row per column of the selected table, in ordinal order. Two queries are combined:
    ''' the column list, joined with sys.columns for is_identity and column_id, and the set of
    ''' column ids that appear in any index on the table.
    ''' </summary>
    Private Sub PerformTableDetails()
        Dim sqlDL1 As SQLDataLayer
        Dim lvwItem As ListViewItem
        Dim sql As String = ""
        Dim sql2 As String = ""
        Dim indexTable As DataTable = Nothing
        Dim ex As Exception

        ' Cleared first, so a failed query leaves an empty list rather than the previous table's
        ' rows.
        lvwResult.Items.Clear()

        sql = "SELECT TOP (100) PERCENT sys.objects.name, INFORMATION_SCHEMA.COLUMNS.COLUMN_NAME, INFORMATION_SCHEMA.COLUMNS.DATA_TYPE, " & _
              "INFORMATION_SCHEMA.COLUMNS.CHARACTER_MAXIMUM_LENGTH, INFORMATION_SCHEMA.COLUMNS.IS_NULLABLE, " & _
              "INFORMATION_SCHEMA.COLUMNS.ORDINAL_POSITION, columns_1.is_identity, columns_1.column_id FROM sys.objects INNER JOIN " & _
              "INFORMATION_SCHEMA.COLUMNS ON sys.objects.name = INFORMATION_SCHEMA.COLUMNS.TABLE_NAME INNER JOIN " & _
              "sys.columns AS columns_1 ON sys.objects.object_id = columns_1.object_id AND INFORMATION_SCHEMA.COLUMNS.COLUMN_NAME = columns_1.name" & _
              " WHERE (sys.objects.name = N'" & lstList.SelectedItem.ToString.Replace("'", "''") & "') ORDER BY INFORMATION_SCHEMA.COLUMNS.ORDINAL_POSITION"

        sqlDL1 = New SQLDataLayer(ConnString)

        Try
            sqlDL1.GetRS(sql)

            Dim sqlDL2 As SQLDataLayer = New SQLDataLayer(ConnString)

            ' GROUP BY reduces the index columns to distinct column ids, so a column that is used
            ' in several indexes appears once.
            sql2 = "SELECT sys.objects.name AS Expr1, sys.index_columns.column_id AS Expr2" & _
                   " FROM sys.objects INNER JOIN" & _
                   " sys.index_columns ON sys.objects.object_id = sys.index_columns.object_id" & _
                   " GROUP BY sys.objects.name, sys.index_columns.column_id" & _
                   " HAVING (sys.objects.name = N'" & lstList.SelectedItem.ToString.Replace("'", "''") & "')"

            sqlDL2.GetRS(sql2)
            If Not sqlDL2.BOF And Not sqlDL2.EOF Then
                ' indexTable stays Nothing when there are no index rows, and ISIndex then reports
                ' False for every column.
                indexTable = sqlDL2.GetRSClone.Tables(0).Copy
            End If

            sqlDL2.Close()
            sqlDL2 = Nothing


            If Not sqlDL1.BOF And Not sqlDL1.EOF Then
                While Not sqlDL1.EOF
                    lvwItem = New ListViewItem()
                    ' A column whose name contains the term gets a yellow row.
                    If sqlDL1.Fields("COLUMN_NAME", Nothing).ToString.ToLower.IndexOf(txtSearch.Text.ToLower) >= 0 Then
                        lvwItem.BackColor = Color.Yellow
                    End If
                    ' The first column shows YES when the is_identity bit's string form is "True".
                    If sqlDL1.Fields("is_identity", Nothing).ToString = "True" Then
                        lvwItem.Text = "YES"
                    Else
                        lvwItem.Text = ""
                    End If

                    ' The column's id is what gets checked against the index column ids; the ordinal
                    ' position differs from it once a column has been dropped.
                    If ISIndex(indexTable, CInt(sqlDL1.Fields("column_id", Nothing).ToString)) Then
                        lvwItem.SubItems.Add("YES")
                    Else
                        lvwItem.SubItems.Add("")
                    End If

                    ' The remaining subitems follow the header order set in frmMain_Load.
                    lvwItem.SubItems.Add(sqlDL1.Fields("ORDINAL_POSITION", Nothing).ToString)
                    lvwItem.SubItems.Add(sqlDL1.Fields("COLUMN_NAME", Nothing).ToString)
                    lvwItem.SubItems.Add(sqlDL1.Fields("DATA_TYPE", Nothing).ToString)
                    lvwItem.SubItems.Add(sqlDL1.Fields("CHARACTER_MAXIMUM_LENGTH", Nothing).ToString)
                    lvwItem.SubItems.Add(sqlDL1.Fields("IS_NULLABLE", Nothing).ToString)

                    lvwResult.Items.Add(lvwItem)
                    sqlDL1.MoveNext()
                End While
            End If

            sqlDL1.Close()
            sqlDL1 = Nothing
        Catch ex
        Finally
            ' This runs only when an exception skipped the Close above; on the normal path sqlDL1
            ' is already Nothing.
            If Not sqlDL1 Is Nothing Then
                sqlDL1.Close()
                sqlDL1 = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when any row's second field equals zColumnId, and False for a Nothing or empty
    ''' table. Example: rows with ids 1 and 3 and column id 3 give True.
    ''' </summary>
    Private Function ISIndex(ByVal ztable As DataTable, ByVal zColumnId As Integer) As Boolean

        Dim row As DataRow
        ISIndex = False
        If Not ztable Is Nothing Then
            For Each row In ztable.Rows
                ' Field 1 is Expr2, the index column id from the query in PerformTableDetails.
                If CInt(row(1)) = zColumnId Then
                    ISIndex = True
                    Exit For
                End If
            Next row
        End If

    End Function
#End Region

#Region "View Search Options"

    ''' <summary>
    ''' Issues one definition query per view name.
    ''' </summary>
    Private Sub PerformViewSearch(ByVal zTable As DataTable)
        Dim row As DataRow
        lstList.Items.Clear()
        rtbResult.Text = ""
        For Each row In zTable.Rows
            CheckViewForSearchText(row("name").ToString)
        Next
    End Sub

    ''' <summary>
    ''' Reads the definition of a view in the dbo schema and adds its name when the term occurs in
    ''' it. When no row comes back, viewtext stays empty and no match is found. The Try sits inside
    ''' each call, so one failing view does not stop the loop in PerformViewSearch.
    ''' </summary>
    Private Sub CheckViewForSearchText(ByVal zViewName As String)
        Dim sqlDL As SQLDataLayer
        Dim sql As String
        Dim viewtext As String
        Dim ex As Exception

        Try
            sqlDL = New SQLDataLayer(ConnString)
            viewtext = ""
            sql = "Select smv.definition FROM sys.all_views AS v LEFT OUTER JOIN sys.sql_modules AS smv ON smv.object_id = v.object_id " & _
                  "WHERE (v.type = 'V') AND (v.name = '" & zViewName.Replace("'", "''") & "') AND (SCHEMA_NAME(v.schema_id) = N'dbo')"


            sqlDL.GetRS(sql)
            If Not sqlDL.BOF And Not sqlDL.EOF Then
                viewtext = sqlDL.Fields("definition", Nothing).ToString
            End If

            sqlDL.Close()
            sqlDL = Nothing

            ' Example: the term "Cust" matches a definition containing "customer", because both
            ' sides are lowercased.
            If viewtext.ToLower.IndexOf(txtSearch.Text.ToLower) >= 0 Then
                If Not lstList.Items.Contains(zViewName) Then
                    lstList.Items.Add(zViewName)
                End If
            End If

        Catch ex
        End Try

    End Sub

    ''' <summary>
    ''' Loads the selected view's definition into rtbResult and highlights every occurrence of the
    ''' term.
    ''' </summary>
    Private Sub PerformViewDetails()
        Dim sqlDL As SQLDataLayer = New SQLDataLayer(ConnString)
        Dim sql As String
        Dim viewtext As String = ""
        Dim ex As Exception

        sql = "Select smv.definition FROM sys.all_views AS v LEFT OUTER JOIN sys.sql_modules AS smv ON smv.object_id = v.object_id " & _
              "WHERE (v.type = 'V') AND (v.name = '" & lstList.SelectedItem.ToString.Replace("'", "''") & "') AND (SCHEMA_NAME(v.schema_id) = N'dbo')"

        Try
            sqlDL.GetRS(sql)
            If Not sqlDL.BOF And Not sqlDL.EOF Then
                viewtext = sqlDL.Fields("definition", Nothing).ToString
            End If

            sqlDL.Close()
            sqlDL = Nothing

            ' The text must be set before highlighting, because findTextAndHighlight positions its
            ' selections in rtb's current text.
            rtbResult.Text = viewtext
            findTextAndHighlight(txtSearch.Text.ToLower, rtbResult)

        Catch ex
        Finally
            If Not sqlDL Is Nothing Then
                sqlDL.Close()
                sqlDL = Nothing
            End If
        End Try
    End Sub


#End Region

#Region "Stored Procedures Search Options"

    ''' <summary>
    ''' Checks each listed procedure with its own query by name.
    ''' </summary>
    Private Sub PerformSpSearch(ByVal zTable As DataTable)
        Dim row As DataRow
        lstList.Items.Clear()
        rtbResult.Text = ""
        For Each row In zTable.Rows
            CheckProcedureForSearchText(row("name").ToString)
        Next
    End Sub

    ''' <summary>
    ''' Fetches one user-created procedure's definition and adds the name when it contains the term.
    ''' If no row is found, sptext stays empty and nothing is added.
    ''' </summary>
    Private Sub CheckProcedureForSearchText(ByVal zSPName As String)
        Dim sqlDL As SQLDataLayer = New SQLDataLayer(ConnString)
        Dim sql As String
        Dim sptext As String = ""

        sql = "SELECT sys.all_objects.name, sys.all_sql_modules.definition FROM sys.all_objects INNER JOIN sys.all_sql_modules ON" & _
                " sys.all_objects.object_id = sys.all_sql_modules.object_id" & _
                " WHERE sys.all_objects.type = 'p' AND sys.all_objects.is_ms_shipped = 0 AND sys.all_objects.name = '" & zSPName.Replace("'", "''") & "'"
        Dim ex As Exception

        Try
            sqlDL.GetRS(sql)
            If Not sqlDL.BOF And Not sqlDL.EOF Then
                sptext = sqlDL.Fields("definition", Nothing).ToString
            End If

            sqlDL.Close()
            sqlDL = Nothing

            If sptext.ToLower.IndexOf(txtSearch.Text.ToLower) >= 0 Then
                If Not lstList.Items.Contains(zSPName) Then
                    lstList.Items.Add(zSPName)
                End If
            End If

        Catch ex
        Finally
            ' Closes the data layer only when an exception skipped the Close in the Try block.
            If Not sqlDL Is Nothing Then
                sqlDL.Close()
                sqlDL = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads the selected procedure's definition into rtbResult and highlights the term.
    ''' </summary>
    Private Sub PerformSpDetails()
        Dim sqlDL As SQLDataLayer = New SQLDataLayer(ConnString)
        Dim sql As String
        Dim sptext As String = ""

        sql = "SELECT sys.all_objects.name, sys.all_sql_modules.definition FROM sys.all_objects INNER JOIN sys.all_sql_modules ON" & _
                " sys.all_objects.object_id = sys.all_sql_modules.object_id" & _
                " WHERE sys.all_objects.type = 'p' AND sys.all_objects.is_ms_shipped = 0 AND sys.all_objects.name = '" & lstList.SelectedItem.ToString.Replace("'", "''") & "'"
        Dim ex As Exception
        Try
            sqlDL.GetRS(sql)
            If Not sqlDL.BOF And Not sqlDL.EOF Then
                sptext = sqlDL.Fields("definition", Nothing).ToString
            End If

            sqlDL.Close()
            sqlDL = Nothing

            ' Set before highlighting, for the same reason as in PerformViewDetails.
            rtbResult.Text = sptext
            findTextAndHighlight(txtSearch.Text.ToLower, rtbResult)

        Catch ex
        Finally
            If Not sqlDL Is Nothing Then
                sqlDL.Close()
                sqlDL = Nothing
            End If
        End Try
    End Sub

#End Region

#Region "Triggers Search Options"

    ''' <summary>
    ''' Checks each name from the trigger list query; repeated names from multi-chunk triggers are
    ''' skipped at the Contains test.
    ''' </summary>
    Private Sub PerformTriggerSearch(ByVal zTable As DataTable)
        Dim row As DataRow
        lstList.Items.Clear()
        rtbResult.Text = ""
        For Each row In zTable.Rows
            CheckTriggerForSearchText(row("name").ToString)
        Next
    End Sub

    ''' <summary>
    ''' The text of every returned row is read and searched, as a long trigger's text comes in several rows.
    ''' </summary>
    Private Sub CheckTriggerForSearchText(ByVal zTriggerName As String)
        Dim sqlDL As SQLDataLayer = New SQLDataLayer(ConnString)
        Dim sql As String
        Dim triggertext As String = ""

        sql = "SELECT sys.objects.name, sys.syscomments.text FROM sys.syscomments INNER JOIN sys.objects ON" & _
               " sys.syscomments.id = sys.objects.object_id WHERE sys.objects.type = 'tr' AND (sys.objects.name = N'" & zTriggerName.Replace("'", "''") & "')"
        Dim ex As Exception

        Try
            sqlDL.GetRS(sql)
            ' The chunks are joined in the order the query returns them. A term that spans two
            ' chunks is found only after they are joined.
            While Not sqlDL.BOF And Not sqlDL.EOF
                triggertext &= sqlDL.Fields("text", Nothing).ToString
                sqlDL.MoveNext()
            End While

            sqlDL.Close()
            sqlDL = Nothing

            ' The empty-text case gives -1 here, so a trigger with no rows is not listed.
            If triggertext.ToLower.IndexOf(txtSearch.Text.ToLower) >= 0 Then
                If Not lstList.Items.Contains(zTriggerName) Then
                    lstList.Items.Add(zTriggerName)
                End If
            End If

        Catch ex
        Finally
            If Not sqlDL Is Nothing Then
                sqlDL.Close()
                sqlDL = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows the selected trigger's text with the term highlighted. As in the search, every returned
    ''' row is read.
    ''' </summary>
    Private Sub PerformTriggerDetails()
        Dim sqlDL As SQLDataLayer = New SQLDataLayer(ConnString)
        Dim sql As String
        Dim triggertext As String = ""

        sql = "SELECT sys.objects.name, sys.syscomments.text FROM sys.syscomments INNER JOIN sys.objects ON" & _
               " sys.syscomments.id = sys.objects.object_id WHERE sys.objects.type = 'tr'" & _
               " AND sys.objects.name = N'" & lstList.SelectedItem.ToString.Replace("'", "''") & "'"

        Dim ex As Exception
        Try
            sqlDL.GetRS(sql)
            While Not sqlDL.BOF And Not sqlDL.EOF
                triggertext &= sqlDL.Fields("text", Nothing).ToString
                sqlDL.MoveNext()
            End While

            sqlDL.Close()
            sqlDL = Nothing

            ' The joined text is shown, and the lowercased term is highlighted in it.
            rtbResult.Text = triggertext
            findTextAndHighlight(txtSearch.Text.ToLower, rtbResult)

        Catch ex
        Finally
            If Not sqlDL Is Nothing Then
                sqlDL.Close()
                sqlDL = Nothing
            End If
        End Try
    End Sub

#End Region

#End Region

#Region "Connection Options"

    ''' <summary>
    ''' Disables every search control and clears the results. It acts only while rbTables is
    ''' enabled, that is, after a successful connection, so later keystrokes do nothing.
    ''' IgnoreMessage is left True, so rbTables_CheckedChanged will not search until
    ''' cmdConnection_Click sets it back to False.
    ''' </summary>
    Private Sub ReSetForm()
        If rbTables.Enabled Then
            ' Must be set before rbTables.Checked changes, so the CheckedChanged handler returns
            ' early.
            IgnoreMessage = True
            rbTables.Checked = True
            rbTables.Enabled = False
            rbViews.Enabled = False
            rbProcedures.Enabled = False
            rbTriggers.Enabled = False
            txtSearch.Text = ""
            txtSearch.Enabled = False
            cmdSearch.Enabled = False
            lstList.Items.Clear()
            lstList.Enabled = False
            lstList.BackColor = System.Drawing.SystemColors.Control
            rtbResult.Text = ""
            rtbResult.Enabled = False
            lvwResult.Items.Clear()
            lvwResult.Enabled = False
        End If
    End Sub

    Private Function CheckConnection() As Boolean
        CheckConnection = True
    End Function

    ''' <summary>
    ''' Editing any connection field makes the current connection void until cmdConnection_Click
    ''' tests a new one.
    ''' </summary>
    Private Sub txtServer_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtServer.TextChanged
        ReSetForm()
    End Sub

    Private Sub txtDatabase_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtDatabase.TextChanged
        ReSetForm()
    End Sub

    Private Sub txtUser_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtUser.TextChanged
        ReSetForm()
    End Sub

    Private Sub txtPassword_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtPassword.TextChanged
        ReSetForm()
    End Sub

    ''' <summary>
    ''' Integrated security needs no user or password, so those fields are disabled.
    ''' </summary>
    Private Sub rbWA_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbWA.CheckedChanged
        txtUser.Enabled = False
        txtPassword.Enabled = False
        ReSetForm()
    End Sub

    ''' <summary>
    ''' SQL login: the user and password fields are enabled and become required in
    ''' cmdConnection_Click.
    ''' </summary>
    Private Sub rbSA_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbSA.CheckedChanged
        txtUser.Enabled = True
        txtPassword.Enabled = True
        ReSetForm()
    End Sub

    ''' <summary>
    ''' Checks that the fields are filled, builds ConnString, test-opens it, and then enables or
    ''' disables the search controls according to the result.
    ''' </summary>
    Private Sub cmdConnection_Click(sender As System.Object, e As System.EventArgs) Handles cmdConnection.Click
        Dim missingdata As Boolean = False

        If txtServer.Text.Length < 1 Then
            missingdata = True
        End If
        If txtDatabase.Text.Length < 1 Then
            missingdata = True
        End If
        ' User and password are required only for the SQL login option.
        If rbSA.Checked Then
            If txtUser.Text.Length < 1 Then
                missingdata = True
            End If
            If txtPassword.Text.Length < 1 Then
                missingdata = True
            End If
        End If

        If missingdata Then
            MessageBox.Show("Please supply all database information!", "Missing Database Info", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            ' The button is disabled and repainted before the blocking Open so it cannot be
            ' clicked twice.
            cmdConnection.Enabled = False
            cmdConnection.Refresh()
            Cursor.Current = Cursors.WaitCursor

            ' SqlConnectionStringBuilder does the quoting, so server or password values that
            ' contain semicolons stay intact.
            Dim csb As New SqlConnectionStringBuilder()
            csb.DataSource = txtServer.Text
            csb.InitialCatalog = txtDatabase.Text
            If rbSA.Checked = True Then
                csb.UserID = txtUser.Text
                csb.Password = txtPassword.Text
            Else
                csb.IntegratedSecurity = True
            End If
            ' ConnString is assigned before the test, so it holds the new value whether or not the
            ' test succeeds.
            ConnString = csb.ConnectionString



            Dim ConnOk As Boolean = True
            Dim msgText As String = ""
            Dim ex As Exception
            Dim Testconn As SqlConnection = New SqlConnection(ConnString)

            Try
                ' Only opening the connection is tested; no query is run.
                Testconn.Open()
            Catch ex
                ConnOk = False
                ' The full exception text, stack included, is what the message box shows.
                msgText = ex.ToString
            Finally
                Testconn.Close()

                If ConnOk Then
                    'reset form
                    IgnoreMessage = True

                    ' IgnoreMessage is True here, so checking rbTables does not start a search on
                    ' the still-empty term.
                    rbTables.Enabled = True
                    rbTables.Checked = True
                    rbViews.Enabled = True
                    rbProcedures.Enabled = True
                    rbTriggers.Enabled = True

                    txtSearch.Enabled = True
                    txtSearch.Text = ""
                    cmdSearch.Enabled = True

                    lstList.Enabled = True
                    lstList.Items.Clear()
                    lstList.BackColor = Color.White
                    rtbResult.Enabled = True
                    rtbResult.Text = ""
                    lvwResult.Enabled = True
                    lvwResult.Items.Clear()

                    IgnoreMessage = False
                Else
                    MessageBox.Show(msgText, "Connection Test Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ' Same state as ReSetForm produces, but applied without its rbTables.Enabled
                    ' condition.
                    IgnoreMessage = True
                    rbTables.Checked = True
                    rbTables.Enabled = False
                    rbViews.Enabled = False
                    rbProcedures.Enabled = False
                    rbTriggers.Enabled = False
                    txtSearch.Text = ""
                    txtSearch.Enabled = False
                    cmdSearch.Enabled = False
                    lstList.Items.Clear()
                    lstList.Enabled = False
                    lstList.BackColor = System.Drawing.SystemColors.Control
                    rtbResult.Text = ""
                    rtbResult.Enabled = False
                    lvwResult.Items.Clear()
                    lvwResult.Enabled = False
                End If
                ' Runs on both paths, so the button and the cursor are restored after either
                ' result.
                cmdConnection.Enabled = True
                cmdConnection.Refresh()
                Cursor.Current = Cursors.Default
            End Try
        End If
    End Sub
#End Region

#Region "Links"
    ''' <summary>
    ''' Hands a fixed web address to the system's default handler; a failure to start it is ignored.
    ''' </summary>
    Private Sub cmdDonate_Click(sender As System.Object, e As System.EventArgs) Handles cmdDonate.Click
        Dim ex As Exception

        Try
            System.Diagnostics.Process.Start("https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID")
        Catch ex
        End Try
    End Sub

    ''' <summary>
    ''' Opens a fixed web address the same way, and a failure to start it is also ignored.
    ''' </summary>
    Private Sub cmdHome_Click(sender As System.Object, e As System.EventArgs) Handles cmdHome.Click
        Dim ex As Exception

        Try
            System.Diagnostics.Process.Start("http://www.miromex.example")
        Catch ex
        End Try

    End Sub
#End Region

End Class
