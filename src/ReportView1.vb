' A report form for one company's parking records, read over OleDb from the OrchidHistory table. A
' picked date is split into day, month and year strings that are kept in fields. The query methods
' read those fields, so callers must set them first. Those methods then fill the grid with visits
' or put the income and car counts into labels. A button copies whatever the grid currently shows
' into a new Excel workbook.
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Public Class ReportView1

    ''' <summary>
    ''' These fields are copied from Form1 once, when this form is constructed, so later changes on
    ''' Form1 are not seen here.
    ''' </summary>
    Dim strconnection As String = Form1.strconnection
    Dim IDCompany As String = Form1.IDCompany
    Dim IDUSER As String = Form1.IDCompany
    Dim UserLogin As String = Form1.NameLogin
    Dim AmountMoney As Integer
    Dim AmountHour As Integer
    ''' <summary>
    ''' Zero-padded digit strings of the picked date, read by ShowPickedDay, incometoday, outcar and
    ''' incar; every handler assigns all three before calling them.
    ''' </summary>
    Dim dayselect As String
    Dim monthselect As String
    Dim yearselect As String
    Dim dateEng As Date
    Dim IDGenCode As String

    Private Sub ReportView1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' No date is picked yet, so the income shown is that of the picker's first date, today.
        Dim englishCulture As Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
        dateEng = DateTimePicker1.Value
        ' The en-US culture gives Gregorian digits, so the year matches the stored dates whatever
        ' the machine's culture is. Load fills only the income label; the grid, the car counts and
        ' Label7 stay empty until a date is picked or Button1 is clicked.
        dayselect = dateEng.ToString("dd", englishCulture)
        monthselect = dateEng.ToString("MM", englishCulture)
        yearselect = dateEng.ToString("yyyy", englishCulture)
        incometoday()

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)
        ShowAll()
    End Sub
    ''' <summary>
    ''' Shows the 100 most recent visits for the company, newest entry first, with no date filter.
    ''' </summary>
    Public Sub ShowAll()

        ' Define the connection to our database

        ' Open the database
        ' establishing the connection

        Dim conn As New OleDbConnection(strconnection)
        With conn
            ' If already open close it and reopen
            If .State = ConnectionState.Open Then .Close()
            .ConnectionString = strconnection
            .Open()
        End With

        ' Create a new dataset
        Dim dtSt As New DataSet()
        Dim sqlCustomer As String = "select top 100  IDGenCode, LicensePlate, InputDateTime, OutputDateTime, PayMoney, Discount, DiscountCode,BillNumber FROM OrchidHistory WHERE  (IDCompany = ? ) order by InputDateTime  desc"
        ' Create a new DataAdapter

        Dim dt As New OleDbDataAdapter(sqlCustomer, conn)
        ' OleDb matches "?" placeholders by position, not by these names, so parameters must be
        ' added in the order the placeholders appear; a Nothing company id is sent as an empty
        ' string.
        dt.SelectCommand.Parameters.AddWithValue("@IDCompany", If(IDCompany, ""))
        ' Pass a reference to our dataset

        ' the name of this table (can be anything)
        dt.Fill(dtSt, "modelist")
        conn.Close()

        ' If there are rows in the table
        If dtSt.Tables("modelist").Rows.Count <> 0 Then

            With DataGridView1
                .ReadOnly = True
                .DataSource = dtSt.Tables("modelist")
                .RowHeadersVisible = False
                ' These headers are set by index, so they depend on the column order in the SELECT
                ' list; reordering the query would mislabel them.
                .Columns(0).HeaderCell.Value = "รหัส"
                .Columns(1).HeaderCell.Value = "ทะเบียนรถ"
                .Columns(2).HeaderCell.Value = "เวลาเข้า"
                .Columns(3).HeaderCell.Value = "เวลาออก"
                .Columns(4).HeaderCell.Value = "จ่ายเงิน"
                .Columns(5).HeaderCell.Value = "ส่วนลด"
                .Columns(6).HeaderCell.Value = "รหัสส่วนลด"
                .Columns(7).HeaderCell.Value = "เลขที่ใบเสร็จ"

            End With
        Else
            DataGridView1.DataSource = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Lists every visit that entered or left on the picked day, so a car parked overnight appears
    ''' under both days.
    ''' </summary>
    Public Sub ShowPickedDay()

        ' Define the connection to our database

        ' Open the database
        ' establishing the connection

        Dim conn As New OleDbConnection(strconnection)
        With conn
            ' If already open close it and reopen
            If .State = ConnectionState.Open Then .Close()
            .ConnectionString = strconnection
            .Open()
        End With

        ' Create a new dataset
        Dim dtSt As New DataSet()
        ' Each half of the OR compares day, month and year separately against the same picked
        ' date, once for InputDateTime and once for OutputDateTime.
        Dim sqlCustomer As String = "select IDGenCode, LicensePlate, InputDateTime, OutputDateTime, PayMoney, Discount, DiscountCode, BillNumber FROM OrchidHistory WHERE  (IDCompany = ? )
        and( (DAY(InputDateTime)=? and month(InputDateTime)=? and YEAR(InputDateTime)=?) 
        or (DAY(OutputDateTime)=? and month(OutputDateTime)=? and YEAR(OutputDateTime)=?) )order by InputDateTime  desc"
        ' Create a new DataAdapter

        Dim dt As New OleDbDataAdapter(sqlCustomer, conn)
        ' Seven parameters fill the seven placeholders in order: company, then the entry day,
        ' month and year, then the exit day, month and year.
        dt.SelectCommand.Parameters.AddWithValue("@IDCompany", If(IDCompany, ""))
        dt.SelectCommand.Parameters.AddWithValue("@InDay", If(dayselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@InMonth", If(monthselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@InYear", If(yearselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@OutDay", If(dayselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@OutMonth", If(monthselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@OutYear", If(yearselect, ""))
        ' Pass a reference to our dataset

        ' the name of this table (can be anything)
        dt.Fill(dtSt, "modelist")
        conn.Close()

        ' If there are rows in the table
        If dtSt.Tables("modelist").Rows.Count <> 0 Then

            With DataGridView1
                .ReadOnly = True
                .DataSource = dtSt.Tables("modelist")
                .RowHeadersVisible = False
                .Columns(0).HeaderCell.Value = "รหัส"
                .Columns(1).HeaderCell.Value = "ทะเบียนรถ"
                .Columns(2).HeaderCell.Value = "เวลาเข้า"
                .Columns(3).HeaderCell.Value = "เวลาออก"
                .Columns(4).HeaderCell.Value = "จ่ายเงิน"
                .Columns(5).HeaderCell.Value = "ส่วนลด"
                .Columns(6).HeaderCell.Value = "รหัสส่วนลด"
                .Columns(7).HeaderCell.Value = "เลขที่ใบเสร็จ"

            End With
        Else
            DataGridView1.DataSource = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Lists the company's visits whose Status is 'START', with no date filter, newest entry first.
    ''' </summary>
    Public Sub ShowStillParked()

        ' Define the connection to our database

        ' Open the database
        ' establishing the connection

        Dim conn As New OleDbConnection(strconnection)
        With conn
            ' If already open close it and reopen
            If .State = ConnectionState.Open Then .Close()
            .ConnectionString = strconnection
            .Open()
        End With

        ' Create a new dataset
        Dim dtSt As New DataSet()
        Dim sqlCustomer As String = "select IDGenCode, LicensePlate, InputDateTime, OutputDateTime, PayMoney, Discount, DiscountCode, BillNumber FROM OrchidHistory WHERE  (IDCompany = ? )
        and Status='START'  order by InputDateTime  desc"
        ' Create a new DataAdapter

        Dim dt As New OleDbDataAdapter(sqlCustomer, conn)
        dt.SelectCommand.Parameters.AddWithValue("@IDCompany", If(IDCompany, ""))
        ' Pass a reference to our dataset

        ' the name of this table (can be anything)
        dt.Fill(dtSt, "modelist")
        conn.Close()

        ' If there are rows in the table
        If dtSt.Tables("modelist").Rows.Count <> 0 Then

            With DataGridView1
                .ReadOnly = True
                .DataSource = dtSt.Tables("modelist")
                .RowHeadersVisible = False
                .Columns(0).HeaderCell.Value = "รหัส"
                .Columns(1).HeaderCell.Value = "ทะเบียนรถ"
                .Columns(2).HeaderCell.Value = "เวลาเข้า"
                .Columns(3).HeaderCell.Value = "เวลาออก"
                .Columns(4).HeaderCell.Value = "จ่ายเงิน"
                .Columns(5).HeaderCell.Value = "ส่วนลด"
                .Columns(6).HeaderCell.Value = "รหัสส่วนลด"
                .Columns(7).HeaderCell.Value = "เลขที่ใบเสร็จ"

            End With
        Else
            DataGridView1.DataSource = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Does the same refresh as DateTimePicker1_ValueChanged, so the data can be reloaded for a
    ''' date that is already selected.
    ''' </summary>
    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click
        Dim englishCulture As Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
        dateEng = DateTimePicker1.Value
        dayselect = dateEng.ToString("dd", englishCulture)
        monthselect = dateEng.ToString("MM", englishCulture)
        yearselect = dateEng.ToString("yyyy", englishCulture)

        Dim thaiCulture As Globalization.CultureInfo = New System.Globalization.CultureInfo("th-TH")

        ' Label7 is formatted with th-TH, whose default calendar is the Thai Buddhist one, so its
        ' year can differ from the Gregorian yearselect used in the queries.
        Label7.Text = DateTimePicker1.Value.ToString("dd MMM yyyy", thaiCulture)
        ' The date fields must be set before these calls, because every query reads them.
        ShowPickedDay()
        incometoday()
        outcar()
        incar()

    End Sub

    ''' <summary>
    ''' Exports the grid as it currently stands, whether that is all visits, the picked day or the
    ''' cars still parked, to the .xlsx path the user chose.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        Dim save As SaveFileDialog = New SaveFileDialog()
        save.Filter = "Excel workbook|*.xlsx"
        If (save.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            With save
                .Title = "Save File Dialog"
                .InitialDirectory = .FileName
                .Filter = "Excel file (*.xlsx)|*.xlsx|All files (*.*)|*.*"
                .FilterIndex = 1
                Dim fileName = .FileName
                Dim objexcel As Excel.Application = Nothing
                ' If Excel cannot be started through COM, the exception is swallowed and objexcel
                ' stays Nothing, which the check below reports to the user.
                Try
                    objexcel = New Excel.Application()
                Catch ex As Runtime.InteropServices.COMException
                End Try
                Dim objbook As Excel.Workbook
                Dim objsheet As Excel.Worksheet
                If (objexcel Is Nothing) Then
                    MessageBox.Show("Excel is not Install.")
                    Return
                End If
                objbook = objexcel.Workbooks.Add(Type.Missing)
                ' The new workbook's first worksheet is fetched by the name "sheet1".
                objsheet = objbook.Sheets("sheet1")

                Dim iColumn As Integer = DataGridView1.Columns.Count
                For Each col In DataGridView1.Columns
                    objsheet.Cells(1, col.Index + 1).Value = col.Name
                Next
                For numLine As Integer = 0 To DataGridView1.Rows.Count - 1
                    Dim numCell = 0
                    While numCell <> iColumn
                        ' The grid indexer takes (column, row). Grid row 0 lands on sheet row 2,
                        ' below the header row; for example, the cell at column 3 of grid row 5 is
                        ' written to sheet cell (7, 4).
                        objsheet.Cells(numLine + 2, numCell + 1).Value = DataGridView1(numCell, numLine).Value
                        'Increment the cell count.
                        numCell += 1
                    End While
                Next
                ' Finally closes the workbook without saving again and quits Excel even if SaveAs
                ' throws, so no Excel process is left running.
                Try
                    objbook.SaveAs(fileName)
                Finally
                    objbook.Close(False)
                    objexcel.Quit()
                End Try
                MessageBox.Show("Export to Excel Complete")

            End With
        End If
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        ShowStillParked()

    End Sub
    ''' <summary>
    ''' Any date change reloads the grid, the income and both car counts for the new day.
    ''' </summary>
    Private Sub DateTimePicker1_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePicker1.ValueChanged

        Dim englishCulture As Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
        dateEng = DateTimePicker1.Value
        dayselect = dateEng.ToString("dd", englishCulture)
        monthselect = dateEng.ToString("MM", englishCulture)
        yearselect = dateEng.ToString("yyyy", englishCulture)

        Dim thaiCulture As Globalization.CultureInfo = New System.Globalization.CultureInfo("th-TH")

        Label7.Text = DateTimePicker1.Value.ToString("dd MMM yyyy", thaiCulture)
        ShowPickedDay()
        incometoday()
        outcar()
        incar()

    End Sub
    ''' <summary>
    ''' Shows the total PayMoney of visits that exited on the picked day; income is counted by exit
    ''' date, not entry date.
    ''' </summary>
    Public Sub incometoday()

        Dim conn As New OleDbConnection(strconnection)
        With conn
            ' If already open close it and reopen
            If .State = ConnectionState.Open Then .Close()
            .ConnectionString = strconnection
            .Open()
        End With

        ' Create a new dataset
        Dim dtSt As New DataSet()
        ' SUM with no GROUP BY always returns exactly one row, and its value is NULL when no rows
        ' match.
        Dim sqlCustomer As String = "select SUM(PayMoney) AS summoney FROM OrchidHistory WHERE  (IDCompany = ? ) AND ((DAY(OutputDateTime)=? and month(OutputDateTime)=? and YEAR(OutputDateTime)=?))"
        ' Create a new DataAdapter

        Dim dt As New OleDbDataAdapter(sqlCustomer, conn)
        dt.SelectCommand.Parameters.AddWithValue("@IDCompany", If(IDCompany, ""))
        dt.SelectCommand.Parameters.AddWithValue("@Day", If(dayselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@Month", If(monthselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@Year", If(yearselect, ""))
        ' Pass a reference to our dataset

        ' the name of this table (can be anything)
        dt.Fill(dtSt, "modelist")
        conn.Close()


        ' If there are rows in the table
        If dtSt.Tables("modelist").Rows.Count <> 0 Then
            ' A NULL sum means no car left that day, so a text message is shown instead of an
            ' amount.
            If IsDBNull(dtSt.Tables("modelist").Rows(0)("summoney")) Then
                Label2.Text = "  ไม่มีข้อมูล  "
            Else
                ' CStr keeps the database's numeric value as it is and appends the currency word.
                Label2.Text = CStr(dtSt.Tables("modelist").Rows(0)("summoney")) + " บาท"
            End If

        Else
            'ประกาศไม่มีข้อมูล
            Label2.Text = "ไม่มีข้อมูล"
        End If
    End Sub
    ''' <summary>
    ''' Shows how many visits exited on the picked day, using the same filter as incometoday.
    ''' </summary>
    Public Sub outcar()
        Dim conn As New OleDbConnection(strconnection)
        With conn
            ' If already open close it and reopen
            If .State = ConnectionState.Open Then .Close()
            .ConnectionString = strconnection
            .Open()
        End With

        ' Create a new dataset
        Dim dtSt As New DataSet()
        ' The count is aliased summoney like the sum query, so the reading code below keeps the
        ' same shape.
        Dim sqlCustomer As String = "select count(*) AS summoney FROM OrchidHistory WHERE  (IDCompany = ? ) AND ((DAY(OutputDateTime)=? and month(OutputDateTime)=? and YEAR(OutputDateTime)=?))"
        ' Create a new DataAdapter

        Dim dt As New OleDbDataAdapter(sqlCustomer, conn)
        dt.SelectCommand.Parameters.AddWithValue("@IDCompany", If(IDCompany, ""))
        dt.SelectCommand.Parameters.AddWithValue("@Day", If(dayselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@Month", If(monthselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@Year", If(yearselect, ""))
        ' Pass a reference to our dataset

        ' the name of this table (can be anything)
        dt.Fill(dtSt, "modelist")
        conn.Close()


        ' If there are rows in the table
        If dtSt.Tables("modelist").Rows.Count <> 0 Then
            ' COUNT(*) returns 0 rather than NULL, so a day with no exits shows "0" and not the
            ' message.
            If IsDBNull(dtSt.Tables("modelist").Rows(0)("summoney")) Then
                Label9.Text = "  ไม่มีข้อมูล  "
            Else
                Label9.Text = CStr(dtSt.Tables("modelist").Rows(0)("summoney")) + " คัน"
            End If

        Else
            'ประกาศไม่มีข้อมูล
            Label2.Text = "ไม่มีข้อมูล"
        End If

    End Sub
    ''' <summary>
    ''' Shows how many visits entered on the picked day; it mirrors outcar but filters on
    ''' InputDateTime.
    ''' </summary>
    Public Sub incar()
        Dim conn As New OleDbConnection(strconnection)
        With conn
            ' If already open close it and reopen
            If .State = ConnectionState.Open Then .Close()
            .ConnectionString = strconnection
            .Open()
        End With

        ' Create a new dataset
        Dim dtSt As New DataSet()
        ' Only the entry date is checked, so a car that entered that day is counted even if it
        ' left on a later day.
        Dim sqlCustomer As String = "select count(*) AS summoney FROM OrchidHistory WHERE  (IDCompany = ? ) AND ((DAY(InputDateTime)=? and month(InputDateTime)=? and YEAR(InputDateTime)=?))"
        ' Create a new DataAdapter

        Dim dt As New OleDbDataAdapter(sqlCustomer, conn)
        dt.SelectCommand.Parameters.AddWithValue("@IDCompany", If(IDCompany, ""))
        dt.SelectCommand.Parameters.AddWithValue("@Day", If(dayselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@Month", If(monthselect, ""))
        dt.SelectCommand.Parameters.AddWithValue("@Year", If(yearselect, ""))
        ' Pass a reference to our dataset

        ' the name of this table (can be anything)
        dt.Fill(dtSt, "modelist")
        conn.Close()


        ' If there are rows in the table
        If dtSt.Tables("modelist").Rows.Count <> 0 Then
            If IsDBNull(dtSt.Tables("modelist").Rows(0)("summoney")) Then
                Label8.Text = "  ไม่มีข้อมูล  "
            Else
                ' Label8 receives the entry count and Label9 receives the exit count from outcar,
                ' so the two labels must not be swapped when editing the form.
                Label8.Text = CStr(dtSt.Tables("modelist").Rows(0)("summoney")) + " คัน"
            End If

        Else
            'ประกาศไม่มีข้อมูล
            Label2.Text = "ไม่มีข้อมูล"
        End If

    End Sub

End Class
