' Loads contacts, sales orders and per-product sales from text blocks and variables read through a
' guixt object, and draws a five-year sales bar chart into the salesdiagram picture box. The
' loading methods read the carriage-return-separated text blocks "r1" to "r5" in parallel and fill
' the grids and the three dictionaries. GenerateSalesChart sums netwr_per_year_and_matnr into five
' year buckets taken from the variables zcso_year0 to zcso_year4; with "*" it also rebuilds the
' product grid. The expected order is initialize, then the loaders, then display, and the buttons
' send commands back through Input and SetVariable.
Imports ixrefen
Imports System.Windows.Forms.DataVisualization.Charting


Public Class SalesOrderForm
    Private myguixt As guixt

    ''' <summary>
    ''' Keys are a four-character year followed by a product number, and values are accumulated net
    ''' values.
    ''' </summary>
    Dim netwr_per_year_and_matnr As New Dictionary(Of String, Decimal)()
    ''' <summary>
    ''' Holds each product's total over every loaded year. Key order follows first appearance in
    ''' materialsales and is the order products_to_guixt sends.
    ''' </summary>
    Dim netwr_per_matnr As New Dictionary(Of String, Decimal)()
    ''' <summary>
    ''' Maps each raw product number to its name. Both the product grid and the product_selected
    ''' caption read it.
    ''' </summary>
    Dim name_per_matnr As New Dictionary(Of String, String)()

    ''' <summary>
    ''' Five-year totals for all products, overwritten each time GenerateSalesChart runs with "*".
    ''' </summary>
    Dim total_netwr0 As Decimal = 0
    Dim total_netwr1 As Decimal = 0
    Dim total_netwr2 As Decimal = 0
    Dim total_netwr3 As Decimal = 0
    Dim total_netwr4 As Decimal = 0

    Sub embed(ByVal w As Object)
        ' EmbedForm is called on the class itself rather than on myguixt, so embed does not depend
        ' on initialize having run.
        guixt.EmbedForm(Me, w, 0, 0)
    End Sub

    ''' <summary>
    ''' Clears the grids and dictionaries so that a new load does not add to earlier totals.
    ''' </summary>
    Sub initialize()
        Me.myguixt = New guixt()
        Me.contacts.RowCount = 0
        Me.orders.RowCount = 0
        Me.matbuttons.RowCount = 0

        netwr_per_year_and_matnr.Clear()
        netwr_per_matnr.Clear()
        name_per_matnr.Clear()
    End Sub

    Sub display()
        Me.contacts.Sort(Me.contacts.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
        Me.orders.Sort(Me.orders.Columns(0), System.ComponentModel.ListSortDirection.Descending)
        ' "*" charts every product and also rebuilds the matbuttons rows.
        Me.GenerateSalesChart("*")

        Me.contacts.ClearSelection()
        Me.orders.ClearSelection()

    End Sub

    Sub products_to_guixt()
        ' Joins the product keys with CR LF, one product number per line.
        Me.myguixt.SetText("zcso_products", String.Join(ChrW(13) & ChrW(10), netwr_per_matnr.Keys))
    End Sub

    Sub productnames_from_guixt()

        Dim text As String

        Dim matnrs() As String
        Dim matkts() As String

        text = Me.myguixt.GetText("r1")
        ' Line i of r1 pairs with line i of r2, and Add throws if a product number repeats.
        ' Splitting on CR alone leaves each later item starting with LF, which Trim removes, so
        ' "A" CR LF "B" gives "A" and "B".
        matnrs = text.Split(ChrW(13))

        text = Me.myguixt.GetText("r2")
        matkts = text.Split(ChrW(13))

        For i = 0 To matnrs.Length - 1
            Me.name_per_matnr.Add(matnrs(i).Trim(), matkts(i).Trim())
        Next


    End Sub

    Private Sub buttoncreateorder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttoncreateorder.Click
        Me.myguixt.Input("OK:/0,process=zcso_create_order.txt")
    End Sub

    Private Sub promotion1_Click(sender As Object, e As EventArgs) Handles promotion1.Click
        ' Sets U[PROMOTION] to 1, 2 or 3 before the same OK command that buttoncreateorder sends.
        Me.myguixt.Input("U[PROMOTION]:1;OK:/0,process=zcso_create_order.txt")
    End Sub

    Private Sub promotion2_Click(sender As Object, e As EventArgs) Handles promotion2.Click
        Me.myguixt.Input("U[PROMOTION]:2;OK:/0,process=zcso_create_order.txt")
    End Sub

    Private Sub promotion3_Click(sender As Object, e As EventArgs) Handles promotion3.Click
        Me.myguixt.Input("U[PROMOTION]:3;OK:/0,process=zcso_create_order.txt")
    End Sub

    Private Sub buttondisplayorder_Click(sender As Object, e As EventArgs) Handles buttondisplayorder.Click
        Dim vbeln As String = ""
        ' With several rows selected, the last one in the collection wins, and with none an empty
        ' order number is sent.
        For Each row In Me.orders.SelectedRows
            vbeln = row.Cells("ordervbeln").Value
        Next
        Me.myguixt.SetVariable("zcso_vbeln", vbeln)
        Me.myguixt.Input("OK:/0,process=zcso_display_order.txt")
    End Sub

    Private Sub buttonchangeorder_Click(sender As Object, e As EventArgs) Handles buttonchangeorder.Click
        Dim vbeln As String = ""
        For Each row In Me.orders.SelectedRows
            vbeln = row.Cells("ordervbeln").Value
        Next
        Me.myguixt.SetVariable("zcso_vbeln", vbeln)
        Me.myguixt.Input("OK:/0,process=zcso_change_order.txt")
    End Sub

    Private Sub matbuttons_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles matbuttons.CellClick
        ' A click on the column header gives a RowIndex of -1.
        If e.RowIndex < 0 Then Exit Sub
        ' prodnumber holds the raw key, or "***" for the all-products row, which charts every
        ' product without rebuilding the grid.
        Dim matnr As String = Me.matbuttons.Rows(e.RowIndex).Cells("prodnumber").Value
        Me.GenerateSalesChart(matnr)
    End Sub


    Sub newcontact()
        Dim cells As DataGridViewCellCollection
        Dim n As Integer
        ' Rows.Add returns the index of the new row, so the cells are filled wherever it lands.
        n = Me.contacts.Rows.Add()
        cells = Me.contacts.Rows.Item(n).Cells
        cells("contactname").Value = Me.myguixt.GetVariable("zcso_contactname")
        cells("contacttitle").Value = Me.myguixt.GetVariable("zcso_contacttitle")
        cells("contactphone").Value = Me.myguixt.GetVariable("zcso_contactphone")
        cells("contactemail").Value = Me.myguixt.GetVariable("zcso_contactemail")
    End Sub

    Sub neworders()
        Dim vbelns() As String
        Dim audats() As String
        Dim auarts() As String
        Dim netwrs() As String
        Dim bstnks() As String

        Dim text As String

        Dim cells As DataGridViewCellCollection

        text = Me.myguixt.GetText("r1")
        vbelns = text.Split(ChrW(13))

        text = Me.myguixt.GetText("r2")
        audats = text.Split(ChrW(13))

        text = Me.myguixt.GetText("r3")
        auarts = text.Split(ChrW(13))

        text = Me.myguixt.GetText("r4")
        netwrs = text.Split(ChrW(13))

        text = Me.myguixt.GetText("r5")
        bstnks = text.Split(ChrW(13))

        ' r1 to r5 are parallel lists indexed by the same i.
        For i = 0 To vbelns.Length - 1
            Me.orders.Rows.Add()
            ' Uses i as the row index, which relies on the orders grid being empty beforehand, as
            ' initialize leaves it.
            cells = Me.orders.Rows.Item(i).Cells
            ' Stores the order number as an Integer, so the grid compares it numerically.
            cells("ordervbeln").Value = CInt(vbelns(i).Trim())
            cells("orderaudat").Value = audats(i).Trim()
            cells("orderauart").Value = auarts(i).Trim()
            ' AllowDecimalPoint alone rejects thousands separators and signs. The parsed value is
            ' stored back as text, so this column sorts as strings.
            cells("ordernetwr").Value = Decimal.Parse(netwrs(i).Trim(), Globalization.NumberStyles.AllowDecimalPoint).ToString()
            cells("orderbstnk").Value = bstnks(i).Trim()
        Next
    End Sub

    Sub materialsales()

        Dim matnrs() As String
        Dim audats() As String
        Dim netwrs() As String

        Dim text As String

        Dim key As String
        Dim matnr As String
        Dim audat As String
        Dim netwr As Decimal

        text = Me.myguixt.GetText("r1")
        matnrs = text.Split(ChrW(13))

        text = Me.myguixt.GetText("r2")
        audats = text.Split(ChrW(13))

        text = Me.myguixt.GetText("r3")
        netwrs = text.Split(ChrW(13))

        For i = 0 To matnrs.Length - 1
            matnr = matnrs(i).Trim()
            ' Takes the first four characters of the date as the year, so dates must start with a
            ' year.
            audat = audats(i).Trim().Substring(0, 4)
            ' Default Decimal.Parse styles accept signs and thousands separators, unlike in
            ' neworders.
            netwr = Decimal.Parse(netwrs(i).Trim())
            ' Year and product number are concatenated with no separator. GenerateSalesChart
            ' splits the key again at position 4, so the year part must stay exactly four
            ' characters. Example: "2021" + "4711" gives "20214711".
            key = audat + matnr
            If netwr_per_year_and_matnr.ContainsKey(key) Then
                netwr_per_year_and_matnr(key) = netwr_per_year_and_matnr(key) + netwr
            Else
                netwr_per_year_and_matnr.Add(key, netwr)
            End If
            If netwr_per_matnr.ContainsKey(matnr) Then
                netwr_per_matnr(matnr) = netwr_per_matnr(matnr) + netwr
            Else
                netwr_per_matnr.Add(matnr, netwr)
            End If

        Next

    End Sub

    ''' <summary>
    ''' "*" rebuilds the product grid and charts every product. "***" only charts every product, and
    ''' any other value charts the single product with that raw key.
    ''' </summary>
    Sub GenerateSalesChart(ByVal product As String)

        Dim bm1 As Bitmap
        Dim chart1 As New Chart

        ' Builds the chart off-screen at the picture box size and shows it only as a bitmap.
        chart1.Size = New Size(Me.salesdiagram.Size.Width, Me.salesdiagram.Size.Height)
        chart1.BackColor = Color.FromArgb(&HF0, &HF0, &HF0)

        Dim chartArea1 As New ChartArea()
        chartArea1.Name = "ChartArea1"
        chart1.ChartAreas.Add(chartArea1)

        Dim series1 As New Series()
        series1.ChartArea = "ChartArea1"
        series1.Palette = ChartColorPalette.Pastel
        series1.XValueMember = "Year"
        series1.YValueMembers = "Sales"
        chart1.Series.Add(series1)

        Dim table1 As New DataTable()
        table1.Columns.Add("Year", GetType(String))
        ' Sales is an Integer column, so Convert.ToInt32 rounds each year total to nearest even,
        ' for example 1234.5 to 1234 and 1235.5 to 1236.
        table1.Columns.Add("Sales", GetType(Integer))

        ' A sale whose year matches none of these five labels is dropped from the chart and from
        ' the totals.
        Dim audatyear0 As String = Me.myguixt.GetVariable("zcso_year0")
        Dim audatyear1 As String = Me.myguixt.GetVariable("zcso_year1")
        Dim audatyear2 As String = Me.myguixt.GetVariable("zcso_year2")
        Dim audatyear3 As String = Me.myguixt.GetVariable("zcso_year3")
        Dim audatyear4 As String = Me.myguixt.GetVariable("zcso_year4")

        Dim audat As String
        Dim netwr As Decimal

        Dim netwr0 As Decimal = 0
        Dim netwr1 As Decimal = 0
        Dim netwr2 As Decimal = 0
        Dim netwr3 As Decimal = 0
        Dim netwr4 As Decimal = 0

        For Each asale In netwr_per_year_and_matnr

            ' Substring(4) is the product part of the key, so "20214711" matches product "4711".
            If product = "*" Or product = "***" Or product = asale.Key.Substring(4) Then
                audat = asale.Key.Substring(0, 4)
                netwr = asale.Value

                ' If two year variables are equal, only the first matching bucket receives the
                ' sale.
                If audat = audatyear0 Then
                    netwr0 = netwr0 + netwr
                ElseIf audat = audatyear1 Then
                    netwr1 = netwr1 + netwr
                ElseIf audat = audatyear2 Then
                    netwr2 = netwr2 + netwr
                ElseIf audat = audatyear3 Then
                    netwr3 = netwr3 + netwr
                ElseIf audat = audatyear4 Then
                    netwr4 = netwr4 + netwr
                End If

            End If
        Next

        If product = "*" Then

            Me.total_netwr0 = netwr0
            Me.total_netwr1 = netwr1
            Me.total_netwr2 = netwr2
            Me.total_netwr3 = netwr3
            Me.total_netwr4 = netwr4

            Dim total_year_netwr As Decimal = total_netwr0 + total_netwr1 + total_netwr2 + total_netwr3 + total_netwr4

            ' The all-products row 0 shows the five-year sum, while each product row shows its
            ' total across all loaded years.
            Me.matbuttons.Rows.Add()
            Dim cells As DataGridViewCellCollection = Me.matbuttons.Rows.Item(0).Cells
            cells("percentage").Value = "100"
            cells("product").Value = "***"
            cells("prodnumber").Value = "***"
            cells("prodname").Value = "All products"
            cells("netwr").Value = total_year_netwr
            Me.matbuttons.ClearSelection()
            Me.matbuttons.Rows(0).Selected = True

            Dim n As Integer, namount As Integer

            For Each one_product In netwr_per_matnr
                n = Me.matbuttons.Rows.Add

                cells = Me.matbuttons.Rows.Item(n).Cells
                If total_year_netwr = 0 Then
                    namount = 0
                Else
                    ' For example, a product with 500 of a 2000 total gives 500 * 100 / 2000 = 25,
                    ' rounded to the nearest integer.
                    namount = Convert.ToInt32((one_product.Value * 100) / total_year_netwr)
                End If
                cells("percentage").Value = namount.ToString()
                ' Numeric product numbers are shown without leading zeros, so "000123" appears as
                ' "123". prodnumber keeps the raw key, which is what clicks and name_per_matnr lookups
                ' use.
                If IsNumeric(one_product.Key) Then
                    cells("product").Value = CInt(one_product.Key).ToString()
                Else
                    cells("product").Value = one_product.Key
                End If
                cells("prodnumber").Value = one_product.Key
                ' Every product in netwr_per_matnr needs a name in name_per_matnr. So productnames_from_guixt
                ' must run before display.
                cells("prodname").Value = name_per_matnr(one_product.Key)
                cells("netwr").Value = one_product.Value
            Next

            ' The all-products row is sorted with the others by its own netwr value.
            Me.matbuttons.Sort(matbuttons.Columns("netwr"), System.ComponentModel.ListSortDirection.Descending)

        End If

        ' Rows are added from year4 to year0, and the x axis follows that order.
        table1.Rows.Add(audatyear4, Convert.ToInt32(netwr4))
        table1.Rows.Add(audatyear3, Convert.ToInt32(netwr3))
        table1.Rows.Add(audatyear2, Convert.ToInt32(netwr2))
        table1.Rows.Add(audatyear1, Convert.ToInt32(netwr1))
        table1.Rows.Add(audatyear0, Convert.ToInt32(netwr0))

        chart1.DataSource = table1
        bm1 = New Bitmap(chart1.Width, chart1.Height)
        Dim cr1 = New Rectangle(0, 0, chart1.Width, chart1.Height)
        ' The chart is disposed once drawn, and the previous image is disposed before it is
        ' replaced so that bitmaps do not accumulate.
        chart1.DrawToBitmap(bm1, cr1)
        chart1.Dispose()
        If salesdiagram.Image IsNot Nothing Then salesdiagram.Image.Dispose()
        salesdiagram.Image = bm1

        If product = "*" OrElse product = "***" Then
            Me.product_selected.Text = "All products"
        Else
            ' The single-product caption needs the product to be in name_per_matnr, or the lookup
            ' throws.
            Me.product_selected.Text = product & " " + name_per_matnr(product)
        End If

        salesdiagram.Refresh()

    End Sub

End Class
