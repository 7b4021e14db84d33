Imports System.Data.SqlClient

''' <summary>
''' The connection and search jobs through frmMain's controls, against the SQL Server stand-in
''' (stubs/) on the test database that tests/run makes. The term "zebra" stands in two objects of
''' each kind, once in another case; "okapi" stands nowhere.
''' </summary>
Public Class SearchTests
    Implements IDisposable

    Friend Const Database As String = "searchtest"
    Friend Shared ReadOnly ConnString As String = "Data Source=127.0.0.1;Initial Catalog=" & Database & ";User ID=" & Database & ";Password=" & Database

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own shown form, which
    ''' Dispose closes again.
    ''' </summary>
    Private ReadOnly mForm As New frmMain()

    Shared Sub New()
        ' Runs once per test run and remakes schema dbo from nothing; the unquoted Zebra_Count
        ' folds to zebra_count. The term sits in tables zoo_animal and zoo_keeper, views herd and
        ' stripes, routines feed and count_stripes, and triggers animal_zebra and keeper_named,
        ' while zoo_food, food, keep and food_kept hold it nowhere. The trigger functions
        ' check_zebra and name_zebra hold it too, yet the procedure search expects only feed and
        ' count_stripes.
        RunSql("DROP SCHEMA IF EXISTS dbo CASCADE; CREATE SCHEMA dbo;" &
               "CREATE TABLE dbo.zoo_animal (animal_id int GENERATED ALWAYS AS IDENTITY, keeper varchar(30), Zebra_Count int);" &
               "CREATE INDEX zoo_animal_keeper ON dbo.zoo_animal (keeper);" &
               "CREATE TABLE dbo.zoo_keeper (keeper_id int, zebra_name varchar(20));" &
               "CREATE TABLE dbo.zoo_food (food_id int);" &
               "CREATE VIEW dbo.herd AS SELECT keeper, zebra_count FROM dbo.zoo_animal;" &
               "CREATE VIEW dbo.stripes AS SELECT 'Zebra'::text AS label;" &
               "CREATE VIEW dbo.food AS SELECT food_id FROM dbo.zoo_food;" &
               "CREATE PROCEDURE dbo.feed(n int) LANGUAGE sql AS $$ UPDATE dbo.zoo_animal SET zebra_count = n $$;" &
               "CREATE FUNCTION dbo.count_stripes() RETURNS text LANGUAGE sql AS $$ SELECT 'ZEBRA' $$;" &
               "CREATE FUNCTION dbo.keep() RETURNS trigger LANGUAGE plpgsql AS $$ BEGIN RETURN NEW; END $$;" &
               "CREATE FUNCTION dbo.check_zebra() RETURNS trigger LANGUAGE plpgsql AS $$ BEGIN NEW.zebra_count := 0; RETURN NEW; END $$;" &
               "CREATE FUNCTION dbo.name_zebra() RETURNS trigger LANGUAGE plpgsql AS $$ BEGIN RAISE NOTICE 'Zebra'; RETURN NEW; END $$;" &
               "CREATE TRIGGER animal_zebra BEFORE INSERT ON dbo.zoo_animal FOR EACH ROW EXECUTE FUNCTION dbo.check_zebra();" &
               "CREATE TRIGGER keeper_named BEFORE INSERT ON dbo.zoo_keeper FOR EACH ROW EXECUTE FUNCTION dbo.name_zebra();" &
               "CREATE TRIGGER food_kept BEFORE INSERT ON dbo.zoo_food FOR EACH ROW EXECUTE FUNCTION dbo.keep();")
    End Sub

    Friend Shared Sub RunSql(ByVal sql As String)
        Using connection As New SqlConnection(ConnString), command As New SqlCommand(sql, connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub New()
        mForm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mForm.Close()
    End Sub

    Private Function Find(Of T As Control)(ByVal name As String) As T
        Return FormTests.Find(Of T)(mForm, name)
    End Function

    Private Sub FillLogin(ByVal password As String)
        Find(Of TextBox)("txtServer").Text = "127.0.0.1"
        Find(Of TextBox)("txtDatabase").Text = Database
        ' rbSA picks a SQL login rather than Windows authentication (rbWA).
        Find(Of RadioButton)("rbSA").Checked = True
        Find(Of TextBox)("txtUser").Text = Database
        Find(Of TextBox)("txtPassword").Text = password
    End Sub

    ''' <summary>
    ''' Clicks Test while a timer closes the message box that the click may show, and returns its title.
    ''' </summary>
    Private Function ClickTest() As String
        Dim title As String = Nothing
        ' PerformClick does not return while a modal message box is open, but a WinForms Timer
        ' still ticks on the same thread inside that box's message loop, so its handler can record
        ' and close any visible form other than mForm; with no box shown, title stays Nothing.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If open IsNot mForm AndAlso open.Visible Then
                                           title = open.Text
                                           open.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Find(Of Button)("cmdConnection").PerformClick()
        ' Disposing stops the timer, so it cannot close any later form.
        timer.Dispose()
        Return title
    End Function

    Private Sub Connect()
        FillLogin(Database)
        ' No message box means the test connection succeeded.
        Assert.Null(ClickTest())
    End Sub

    Private Function Search(ByVal options As String, ByVal term As String) As String()
        Find(Of TextBox)("txtSearch").Text = term
        Dim radio As RadioButton = Find(Of RadioButton)(options)
        ' Checking an unchecked option runs the search by itself (see
        ' ChoosingAnotherOptionClearsAndSearchesAgain), so the button is clicked only when the
        ' option is already checked, which avoids searching twice.
        If radio.Checked Then Find(Of Button)("cmdSearch").PerformClick() Else radio.Checked = True
        Return Find(Of ListBox)("lstList").Items.Cast(Of String)().ToArray()
    End Function

    ''' <summary>
    ''' Chooses a listed object and checks that every occurrence of the term in its text is bold on yellow.
    ''' </summary>
    Private Function ShowText(ByVal name As String) As String
        Find(Of ListBox)("lstList").SelectedItem = name
        Dim text As RichTextBox = Find(Of RichTextBox)("rtbResult")
        Assert.True(text.Visible)
        Dim found As Integer = 0
        ' Lowercasing makes the search case-insensitive; each match is five characters long, the
        ' length of 'zebra', and the next search starts one past it.
        Dim at As Integer = text.Text.ToLower().IndexOf("zebra")
        While at >= 0
            text.Select(at, 5)
            Assert.Equal(Color.Yellow, text.SelectionBackColor)
            Assert.True(text.SelectionFont.Bold)
            found += 1
            at = text.Text.ToLower().IndexOf("zebra", at + 1)
        End While
        Assert.True(found > 0)
        Return text.Text
    End Function

    <Fact>
    Public Sub TestWithTheRightPasswordEnablesSearching()
        Connect()
        Assert.Equal("*"c, Find(Of TextBox)("txtPassword").PasswordChar)
        Assert.True(Find(Of RadioButton)("rbViews").Enabled)
        Assert.True(Find(Of TextBox)("txtSearch").Enabled)
        Assert.True(Find(Of Button)("cmdSearch").Enabled)
        Assert.True(Find(Of ListBox)("lstList").Enabled)
    End Sub

    ''' <summary>
    ''' tests/run signs in as the Windows login searchtest (kinit) in the stand-in's realm.
    ''' </summary>
    <Fact>
    Public Sub WindowsAuthenticationUsesTheSignedInLogin()
        Find(Of TextBox)("txtServer").Text = "127.0.0.1"
        Find(Of TextBox)("txtDatabase").Text = Database
        Find(Of RadioButton)("rbWA").Checked = True
        Assert.Null(ClickTest())
        Assert.Equal({"zoo_animal", "zoo_keeper"}, Search("rbTables", "zebra"))
    End Sub

    <Fact>
    Public Sub RefusedOrIncompleteLoginKeepsSearchingDisabled()
        FillLogin("wrong")
        Assert.Equal("Connection Test Failed", ClickTest())
        Assert.False(Find(Of TextBox)("txtSearch").Enabled)
        ' With the right password but an unknown database, the login still fails.
        Find(Of TextBox)("txtDatabase").Text = "nosuchdatabase"
        Find(Of TextBox)("txtPassword").Text = Database
        Assert.Equal("Connection Test Failed", ClickTest())
        ' An empty password counts as missing connection data and gets a different title from a
        ' failed login.
        Find(Of TextBox)("txtPassword").Text = ""
        Assert.Equal("Missing Database Info", ClickTest())
        Assert.False(Find(Of RadioButton)("rbTables").Enabled)
    End Sub

    <Fact>
    Public Sub EditingTheConnectionDisablesSearching()
        Connect()
        Search("rbTables", "zebra")
        ' Any edit of the connection fields disables searching and clears both the list and the
        ' search term.
        Find(Of TextBox)("txtServer").Text = "localhost"
        Assert.False(Find(Of Button)("cmdSearch").Enabled)
        Assert.False(Find(Of RadioButton)("rbViews").Enabled)
        Assert.Empty(Find(Of ListBox)("lstList").Items)
        Assert.Equal("", Find(Of TextBox)("txtSearch").Text)
    End Sub

    <Fact>
    Public Sub TableSearchListsTablesWithTheColumnAndShowsTheirColumns()
        Connect()
        ' Upper case finds the same tables, so the table search ignores case.
        Assert.Equal({"zoo_animal", "zoo_keeper"}, Search("rbTables", "ZEBRA"))
        Assert.Empty(Search("rbTables", "okapi"))
        Search("rbTables", "zebra")
        Find(Of ListBox)("lstList").SelectedItem = "zoo_animal"

        Dim grid As ListView = Find(Of ListView)("lvwResult")
        Assert.True(grid.Visible)
        Dim rows = grid.Items.Cast(Of ListViewItem)().Select(Function(item) String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(cell) cell.Text))).ToArray()
        ' Each item's cells are joined with '|' and the columns come in ordinal order;
        ' zebra_count, the only column holding the term, is the row highlighted in yellow.
        Assert.Equal({"YES||1|animal_id|integer||NO", "|YES|2|keeper|character varying|30|YES", "||3|zebra_count|integer||YES"}, rows)
        Assert.Equal(Color.Yellow, grid.Items(2).BackColor)
        Assert.NotEqual(Color.Yellow, grid.Items(1).BackColor)
    End Sub

    <Theory>
    <InlineData("rbViews", "herd|stripes", "herd", "CREATE VIEW dbo.herd AS")>
    <InlineData("rbProcedures", "count_stripes|feed", "feed", "PROCEDURE dbo.feed(")>
    <InlineData("rbTriggers", "animal_zebra|keeper_named", "keeper_named", "RAISE NOTICE 'Zebra'")>
    Public Sub TextSearchListsObjectsWithTheTermAndHighlightsIt(ByVal options As String, ByVal listed As String, ByVal chosen As String, ByVal shown As String)
        Connect()
        ' The lists are sorted before comparing, since their order is not what this test checks.
        Assert.Equal(listed.Split("|"c), Search(options, "Zebra").OrderBy(Function(name) name))
        Assert.Empty(Search(options, "okapi"))
        Search(options, "zebra")
        ' For keeper_named, the shown text includes the body of its function name_zebra, where the
        ' term stands.
        Assert.Contains(shown, ShowText(chosen))
    End Sub

    <Fact>
    Public Sub ChoosingAnotherOptionClearsAndSearchesAgain()
        Connect()
        Search("rbTables", "zebra")
        Find(Of ListBox)("lstList").SelectedItem = "zoo_animal"
        ' Switching the option while the term is still 'zebra' clears the grid and reruns the
        ' search as a view search.
        Find(Of RadioButton)("rbViews").Checked = True
        Assert.Equal("View List", Find(Of GroupBox)("gbLists").Text)
        Assert.Equal({"herd", "stripes"}, Find(Of ListBox)("lstList").Items.Cast(Of String)())
        Assert.Empty(Find(Of ListView)("lvwResult").Items)
        Assert.False(Find(Of ListView)("lvwResult").Visible)
        Assert.True(Find(Of RichTextBox)("rtbResult").Visible)

        Find(Of TextBox)("txtSearch").Text = ""
        ' With an empty term the new search lists nothing, and the table option brings the grid
        ' back.
        Find(Of RadioButton)("rbTables").Checked = True
        Assert.Equal("Table List", Find(Of GroupBox)("gbLists").Text)
        Assert.Empty(Find(Of ListBox)("lstList").Items)
        Assert.True(Find(Of ListView)("lvwResult").Visible)
    End Sub

End Class
