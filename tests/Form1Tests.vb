''' <summary>The window's own jobs, through Form1 shown as the program shows it.</summary>
Public Class WindowTests
    Inherits ProgramFiles

    <Fact>
    Public Sub LoadWritesTheDefaultsOnAFirstRunAndReadsThemLater()
        ' readBoxes records the three boxes' text in Boxes order and closes the form itself,
        ' because Show fails any test whose form is still open after a minute.
        Dim shown As New List(Of String)
        Dim readBoxes As Action(Of Form1) = Sub(form)
                                                shown.AddRange(Boxes.Select(Function(name) form.Controls(name).Text))
                                                form.Close()
                                            End Sub
        Show(New Form1, readBoxes)
        Dim saved As New DataTable
        ' The constructor deleted xmlSetupDatabase.xml, so the first Show must have written it
        ' with the defaults, compared as strings in column order.
        saved.ReadXml(Beside("xmlSetupDatabase.xml"))
        Assert.Equal({"1", "0", "(local)\SQLEXPRESS", "sa", ""}, saved.Rows(0).ItemArray.Select(Function(value) value.ToString()))
        Assert.Equal({"(local)\SQLEXPRESS", "sa", ""}, shown)

        shown.Clear()
        ' AuToSetUp is 0 here, unlike the 1 that AutoSetupRunsOnLoadAndClosesTheWindow writes, so
        ' the form stays open and the boxes must show this file's values, not the defaults.
        WriteTable(Beside("xmlSetupDatabase.xml"), "SetupDatabase", New Dictionary(Of String, Object) From {{"ID", "1"}, {"AuToSetUp", 0}, {"InstanceName", "db.example\SALES"}, {"UserID", "setup"}, {"Pass", "secret"}})
        Show(New Form1, readBoxes)
        Assert.Equal({"db.example\SALES", "setup", "secret"}, shown)
    End Sub

    <Fact>
    Public Sub ThoatClosesTheWindow()
        ' Empty means the click closed the form without any message box; if the form stayed open,
        ' Show's one-minute guard fails the test instead.
        Assert.Empty(Show(New Form1, Sub(form) CType(form.Controls("btnThoat"), Button).PerformClick()))
    End Sub

    <Fact>
    Public Sub AltShiftVHidesAndShowsTheBoxesWhileABoxHasFocus()
        Dim visible As New List(Of Boolean)
        Show(New Form1, Sub(form)
                            ' A box is focused first because the shortcut is expected to act only
                            ' while a box has focus.
                            form.Controls("txtTenDangNhap").Focus()
                            For Each hidden In {True, False}
                                ' Each pass waits, for at most PressKeys' five seconds, until
                                ' txtDataSource flips: first to hidden, then back to visible.
                                PressKeys(form, "alt+shift+v", Function() form.Controls("txtDataSource").Visible <> hidden)
                                visible.AddRange(Boxes.Select(Function(name) form.Controls(name).Visible))
                            Next
                            form.Close()
                        End Sub)
        ' Three values per press, in Boxes order.
        Assert.Equal({False, False, False, True, True, True}, visible)
    End Sub
End Class

''' <summary>Cấu hình and the automatic setup against the SQL Server stand-in of stubs/, and WriteSetting.</summary>
Public Class SetupTests
    Inherits ProgramFiles

    ''' <summary>
    ''' The returned step closes the form after the clicks so that Application.Run in Show returns.
    ''' </summary>
    Private Shared Function ClickCauHinh(ByVal times As Integer) As Action(Of Form1)
        Return Sub(form)
                   For Each time In Enumerable.Range(1, times)
                       CType(form.Controls("btnCauHinh"), Button).PerformClick()
                   Next
                   form.Close()
               End Sub
    End Function

    <Fact>
    Public Sub CauHinhAttachesTheDatabaseAndWritesConstrAgainAndAgain()
        PlaceDatabaseFiles()
        Assert.Equal({Success, Success}, Show(New Form1, ClickCauHinh(2)))
        Dim names As New DataTable
        names.ReadXml(Beside("Tools", "xmlDatabase.xml"))
        Assert.Equal("sGKaraokeV21", names.Rows(0)("DatabaseName"))
        Assert.Equal(Constr("sGKaraokeV21"), ReadConstr())
        Using attached As New SqlClient.SqlConnection(ReadConstr())
            attached.Open()
        End Using
    End Sub

    <Fact>
    Public Sub CauHinhWithAPasswordLogsInWithTheLoginAndSavesItWhereTheWindowsLoginHasNoRights()
        PlaceDatabaseFiles()
        Dim password As String = Environment.GetEnvironmentVariable("SQLSERVER_SA_PASSWORD")
        Dim ticketCache As String = Environment.GetEnvironmentVariable("KRB5CCNAME")
        ' Pointing KRB5CCNAME at a missing file leaves the Windows login without a Kerberos
        ' ticket, so only the sa login with SQLSERVER_SA_PASSWORD can succeed; Finally restores
        ' the old value.
        Environment.SetEnvironmentVariable("KRB5CCNAME", "FILE:/nonexistent")
        Try
            Assert.Equal({Success}, Show(New Form1, Sub(form)
                                                       form.Controls("txtMatKhau").Text = password
                                                       ClickCauHinh(1)(form)
                                                   End Sub))
            ' Unlike Constr, the expected string carries the typed password and Integrated
            ' Security=False.
            Assert.Equal("Data Source=(local)\SQLEXPRESS;Initial Catalog=sGKaraokeV21;User ID= sa ;Password=" & password & ";Connect Timeout=150;Integrated Security=False", ReadConstr())
            Using attached As New SqlClient.SqlConnection(ReadConstr())
                attached.Open()
            End Using
        Finally
            Environment.SetEnvironmentVariable("KRB5CCNAME", ticketCache)
        End Try
    End Sub

    <Fact>
    Public Sub CauHinhWithoutTheDatabaseFilesShowsTheServersErrorAndWritesNothing()
        Dim before As String = File.ReadAllText(Beside("Setting.config"))
        Dim boxes As List(Of String) = Show(New Form1, ClickCauHinh(1))
        Assert.Equal(1, boxes.Count)
        Assert.StartsWith(": Lỗi thiết lập dữ liệu:" & vbCrLf & "Unable to open the physical file", boxes(0))
        Assert.Equal(before, File.ReadAllText(Beside("Setting.config")))
    End Sub

    <Fact>
    Public Sub XmlDatabaseNamesTheCatalogAndWithNoRowsNothingIsWritten()
        PlaceDatabaseFiles()
        WriteTable(Beside("Tools", "xmlDatabase.xml"), "DatabaseName", New Dictionary(Of String, Object) From {{"ID", "1"}, {"DatabaseName", "Sales2024"}})
        Assert.Equal({Success}, Show(New Form1, ClickCauHinh(1)))
        Assert.Equal(Constr("Sales2024"), ReadConstr())

        ' Same schema but no row: the click then shows no box and leaves the Sales2024 string from
        ' the first click untouched.
        WriteTable(Beside("Tools", "xmlDatabase.xml"), "DatabaseName", New Dictionary(Of String, Object) From {{"ID", "1"}, {"DatabaseName", "Sales2024"}}, withRow:=False)
        Dim before As String = File.ReadAllText(Beside("Setting.config"))
        Assert.Empty(Show(New Form1, ClickCauHinh(1)))
        Assert.Equal(before, File.ReadAllText(Beside("Setting.config")))
    End Sub

    <Fact>
    Public Sub AutoSetupRunsOnLoadAndClosesTheWindow()
        PlaceDatabaseFiles()
        ' AuToSetUp 1 makes the form set up as it loads and close itself, so Show needs no step.
        WriteTable(Beside("xmlSetupDatabase.xml"), "SetupDatabase", New Dictionary(Of String, Object) From {{"ID", "1"}, {"AuToSetUp", 1}, {"InstanceName", "(local)\SQLEXPRESS"}, {"UserID", "sa"}, {"Pass", ""}})
        Assert.Equal({Success}, Show(New Form1))
        Assert.Equal(Constr("sGKaraokeV21"), ReadConstr())
    End Sub

    <Fact>
    Public Sub WriteSettingReplacesOrAppendsConstrAndNeedsTheSection()
        Form1.WriteSetting("constr", "first")
        ' The second write must replace constr in place rather than add another element, while a
        ' new name is appended.
        Form1.WriteSetting("constr", "second")
        Form1.WriteSetting("other", "third")
        Dim config As New XmlDocument()
        config.Load(Beside("Setting.config"))
        Assert.Equal({"constr=second", "other=third"}, config.SelectNodes("//connectionStrings/add").Cast(Of XmlElement)().Select(Function(add) add.GetAttribute("name") & "=" & add.GetAttribute("connectionString")))

        File.WriteAllText(Beside("Setting.config"), "<configuration><appSettings /></configuration>")
        ' Without a connectionStrings element WriteSetting must throw rather than create the
        ' section.
        Assert.Throws(Of InvalidOperationException)(Sub() Form1.WriteSetting("constr", "first"))
    End Sub
End Class
