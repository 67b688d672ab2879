Imports ClosedXML.Excel
Imports MySqlConnector

''' <summary>
''' The jobs of the report screen, opened through Form1's button as the program opens it, over
''' rows that each test puts into OrchidHistory. Rows of another company never show or count.
''' </summary>
Public Class ReportTests
    Implements IDisposable

    ''' <summary>
    ''' Form1's default instance, the same one ReportView1 reads its connection and company from, so
    ''' the rows parked here are the rows the report queries.
    ''' </summary>
    Private ReadOnly main As Form1 = Global.Orchid.My.MyProject.Forms.Form1
    ''' <summary>
    ''' Rows parked under this company are the ones each test expects the report to leave out of its
    ''' lists, sums and counts.
    ''' </summary>
    Private Const Other As String = "OTHER"

    Public Sub New()
        ' xUnit builds a new instance for every test, so each test starts with an empty
        ' OrchidHistory and sees only the rows it parks.
        Run("DELETE FROM OrchidHistory")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList copies the forms first, because closing a form removes it from OpenForms during
        ' the loop; closing all of them lets the next test's OpenReport find exactly one report.
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Close()
        Next
    End Sub

    Private Function Run(sql As String, ParamArray values() As Object) As Object
        Using conn As New MySqlConnection(main.strconnection), command As New MySqlCommand(sql, conn)
            conn.Open()
            For Each value In values
                ' Parameters get empty names, so the ? markers are filled by position in the order
                ' the values are given.
                command.Parameters.AddWithValue("", value)
            Next
            ' ExecuteScalar gives the first column of the first row, used for the session count;
            ' for DELETE and INSERT the result is ignored.
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Sub Park(id As String, company As String, input As Date, output As Date?, pay As Integer?, Optional status As String = "END")
        ' The plate is built from the id, so every parked row has its own plate.
        Run("INSERT INTO OrchidHistory (IDGenCode, IDCompany, LicensePlate, InputDateTime, OutputDateTime, PayMoney, Status) VALUES (?, ?, ?, ?, ?, ?, ?)",
            id, company, "กข " & id, input, output, pay, status)
    End Sub

    Private Function OpenReport() As ReportView1
        main.Show()
        ' The report is opened through the button as a user would, not constructed directly.
        main.Button1.PerformClick()
        ' Single fails the test if the click opened no report or more than one.
        Return Application.OpenForms.OfType(Of ReportView1)().Single()
    End Function

    Private Shared Function Ids(report As ReportView1) As String()
        ' Rows are read in grid order, so tests can assert how the report sorts.
        Return report.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(Function(row) CStr(row.Cells(0).Value)).ToArray()
    End Function

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        ' Each child comes before its own descendants, so controls nested inside panels of a
        ' dialog are found too.
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(child) AllControls(child).Prepend(child))
    End Function

    ''' <summary>
    ''' Clicks the button and answers each dialog that it opens: the Save dialog with the file name
    ''' and the button named, any other by closing it. Returns how many dialogs there were.
    ''' </summary>
    Private Shared Function Answer(button As Button, fileName As String, choice As String) As Integer
        ' Holds the dialogs already handled, so a dialog still open on a later tick is not
        ' answered twice; its size is the returned count.
        Dim seen As New List(Of Form)
        Using timer As New Timer With {.Interval = 200}
            ' A WinForms timer ticks on the UI thread, which the modal dialog's own message loop
            ' keeps pumping while PerformClick is blocked inside it.
            AddHandler timer.Tick,
                Sub()
                    For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(form) form.Modal AndAlso Not seen.Contains(form)).ToList()
                        seen.Add(dialog)
                        ' A dialog with an empty combo box is taken as the Save dialog and its box
                        ' as the file name box.
                        Dim name = AllControls(dialog).OfType(Of ComboBox)().FirstOrDefault(Function(box) box.Text = "")
                        If name Is Nothing Then
                            dialog.Close()
                        Else
                            name.Text = fileName
                            AllControls(dialog).OfType(Of Button)().First(Function(b) b.Text = choice).PerformClick()
                        End If
                    Next
                End Sub
            timer.Start()
            button.PerformClick()
        End Using
        Return seen.Count
    End Function

    <Fact>
    Public Sub Start_ButtonOpensTheReportWithItsIcon()
        Dim report = OpenReport()
        Assert.True(report.Visible)
        Assert.Equal(16, report.Icon.Width)
    End Sub

    <Fact>
    Public Sub OpeningTheReport_ShowsTodaysIncome()
        Park("G1", main.IDCompany, Date.Today, Date.Today, 100)
        Park("G2", Other, Date.Today, Date.Today, 500)
        Dim report = OpenReport()
        Assert.Equal("100 บาท", report.Label2.Text)
    End Sub

    <Fact>
    Public Sub PickingADay_ListsAndTotalsThatDayForTheCompany()
        ' G1 enters on the 4th and leaves on the 5th, G3 is still inside unpaid, and G4 belongs to
        ' the other company.
        Park("G1", main.IDCompany, #3/4/2026 20:00#, #3/5/2026 08:30#, 120)
        Park("G2", main.IDCompany, #3/5/2026 09:00#, #3/5/2026 11:00#, 40)
        Park("G3", main.IDCompany, #3/5/2026 12:00#, Nothing, Nothing, "START")
        Park("G4", Other, #3/5/2026 10:00#, #3/5/2026 12:00#, 500)
        Dim report = OpenReport()
        ' A user who steps through a month of days first: no query keeps a session of its own.
        Const Sessions As String = "SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE DB = DATABASE()"
        Dim before = Run(Sessions)
        For day = 1 To 31
            ' Days 1 to 31 after 1 February give 2 February to 4 March, so the later set to the
            ' 5th is a real change.
            report.DateTimePicker1.Value = #2/1/2026#.AddDays(day)
        Next
        Assert.Equal(before, Run(Sessions))
        report.DateTimePicker1.Value = #3/5/2026#
        ' Newest entry first: G3 at 12:00, G2 at 09:00, then G1, which entered the day before.
        Assert.Equal({"G3", "G2", "G1"}, Ids(report))
        Assert.Equal("ทะเบียนรถ", report.DataGridView1.Columns(1).HeaderText)
        ' 2569 is the Buddhist-era year of 2026, that is 2026 + 543.
        Assert.EndsWith("2569", report.Label7.Text)
        ' Income counts exits on the day: G1's 120 plus G2's 40 gives 160, with G3 unpaid and G4's
        ' 500 left out.
        Assert.Equal("160 บาท", report.Label2.Text)
        ' Label8 counts entries on the day (G2 and G3) and Label9 counts exits (G1 and G2).
        Assert.Equal("2 คัน", report.Label8.Text)
        Assert.Equal("2 คัน", report.Label9.Text)
    End Sub

    <Fact>
    Public Sub ACarParkedOvernight_IsPaidAndCountedOutOnItsExitDayOnly_AndAnEmptyDayClearsAll()
        Park("G1", main.IDCompany, #3/4/2026 20:00#, #3/5/2026 08:30#, 120)
        Dim report = OpenReport()
        report.DateTimePicker1.Value = #3/4/2026#
        Assert.Equal({"G1"}, Ids(report))
        ' G1 shows on its entry day, yet its 120 is paid on the 5th, so the 4th has no income.
        Assert.Equal("ไม่มีข้อมูล", report.Label2.Text.Trim())
        Assert.Equal("1 คัน", report.Label8.Text)
        Assert.Equal("0 คัน", report.Label9.Text)
        report.DateTimePicker1.Value = #3/6/2026#
        Assert.Empty(Ids(report))
        Assert.Equal("ไม่มีข้อมูล", report.Label2.Text.Trim())
        Assert.Equal("0 คัน", report.Label8.Text)
        Assert.Equal("0 คัน", report.Label9.Text)
    End Sub

    <Fact>
    Public Sub CarsStillInTheSystem_AreTheCompanysStartRecordsOfAnyDate()
        Park("G1", main.IDCompany, #1/2/2025 08:00#, Nothing, Nothing, "START")
        Park("G2", main.IDCompany, #3/5/2026 09:00#, #3/5/2026 11:00#, 40)
        Park("G3", Other, #3/5/2026 09:00#, Nothing, Nothing, "START")
        Dim report = OpenReport()
        report.Button3.PerformClick()
        ' G1 is listed despite its 2025 date; G2 has ended and G3 belongs to the other company.
        Assert.Equal({"G1"}, Ids(report))
    End Sub

    <Fact>
    Public Sub ShowAll_ListsTheCompanys100NewestRecordsNewestFirst()
        For hours = 0 To 100
            ' 101 rows, G0 to G100, one hour apart, so G100 is the newest and G0 the one dropped
            ' by the 100 limit.
            Park("G" & hours, main.IDCompany, #1/1/2026#.AddHours(hours), Nothing, Nothing)
        Next
        ' X is newer than every other row, so it would come first if the company filter were not
        ' applied.
        Park("X", Other, #1/1/2027#, Nothing, Nothing)
        Dim report = OpenReport()
        report.ShowAll()
        Dim shown = Ids(report)
        Assert.Equal(100, shown.Length)
        Assert.Equal("G100", shown(0))
        Assert.DoesNotContain("G0", shown)
    End Sub

    <Fact>
    Public Sub Export_WritesTheGridIntoAWorkbook()
        Park("G1", main.IDCompany, #3/5/2026 09:00#, Nothing, Nothing, "START")
        Dim report = OpenReport()
        report.Button3.PerformClick()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        ' Two dialogs: the Save dialog, then one more that Answer closes.
        Assert.Equal(2, Answer(report.Button2, path, "Save"))
        Using book As New XLWorkbook(path)
            Dim sheet = book.Worksheet(1)
            Assert.Equal("IDGenCode", sheet.Cell(1, 1).GetString())
            Assert.Equal("BillNumber", sheet.Cell(1, 8).GetString())
            Assert.Equal("G1", sheet.Cell(2, 1).GetString())
            ' Column 3 holds the entry time as a real date, and column 4 stays empty because the
            ' car has no exit time.
            Assert.Equal(#3/5/2026 09:00#, sheet.Cell(2, 3).GetDateTime())
            Assert.True(sheet.Cell(2, 4).IsEmpty())
            ' An empty third row means exactly one data row was written under the header.
            Assert.True(sheet.Row(3).IsEmpty())
        End Using
    End Sub

    <Fact>
    Public Sub CancellingTheExport_WritesNothing()
        Dim report = OpenReport()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        ' Only the Save dialog opens, and cancelling it leaves no file at the path.
        Assert.Equal(1, Answer(report.Button2, path, "Cancel"))
        Assert.False(IO.File.Exists(path))
    End Sub

End Class
