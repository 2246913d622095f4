' H2: SalesOrderForm embedded and filled through _InternalCBN as the sales order screen's script
' does; its product grid, sales charts and order buttons.
Public Class SalesOrderFormTests
    ''' <summary>
    ''' The years run oldest first, while the loop in Filled stores them newest first from
    ''' zcso_year0 on.
    ''' </summary>
    Private Shared ReadOnly Years As String() = {"2021", "2022", "2023", "2024", "2025"}
    ''' <summary>
    ''' The grey background the form's charts are drawn on.
    ''' </summary>
    Private Shared ReadOnly Grey As Color = Color.FromArgb(&HF0, &HF0, &HF0)

    ''' <summary>
    ''' Joins values with CRLF into a multi-line text, the form in which the host passes columns.
    ''' </summary>
    Private Shared Function Lines(ParamArray v() As String) As String
        Return String.Join(vbCrLf, v)
    End Function

    ''' <summary>Two contacts, three orders, sales of two products (one sale in 2019, outside the
    ''' five years), their names, the years, then display.</summary>
    Private Shared Function Filled(ByRef s As GuiXTHost.Session) As Form
        ' The calls follow the screen script's order. r1 to r5 are reused as column texts for each
        ' step: orders with number, date, type, value and reference, then material sales with
        ' product, date and quantity.
        Dim f = Embed("salesorderform", s)
        CallForm(s, "salesorderform", "initialize")
        For Each name In {"Weber, Eva", "Adler, Tom"}
            s.Variables("zcso_contactname") = name
            CallForm(s, "salesorderform", "newcontact")
        Next
        s.Texts("r1") = Lines("99", "1000", "123")
        s.Texts("r2") = Lines("20250110", "20250201", "20250115")
        s.Texts("r3") = Lines("TA", "TA", "ZPRO")
        s.Texts("r4") = Lines("10.50", "2000", "300.25")
        s.Texts("r5") = Lines("PO-1", "PO-2", "PO-3")
        CallForm(s, "salesorderform", "neworders")
        s.Texts("r1") = Lines("000000000000004711", "000000000000004712", "000000000000004711", "000000000000004711", "000000000000004712")
        s.Texts("r2") = Lines("20250110", "20240505", "20210301", "20190101", "20221212")
        s.Texts("r3") = Lines("100", "300", "50", "10", "100.4")
        CallForm(s, "salesorderform", "materialsales")
        ' Writes the distinct products into zcso_products, whose names then come back through r1
        ' and r2.
        CallForm(s, "salesorderform", "products_to_guixt")
        s.Texts("r1") = Lines("000000000000004711", "000000000000004712")
        s.Texts("r2") = Lines("Pump", "Valve")
        CallForm(s, "salesorderform", "productnames_from_guixt")
        For i = 0 To 4
            s.Variables("zcso_year" & i) = Years(4 - i)
        Next
        CallForm(s, "salesorderform", "display")
        Return f
    End Function

    <Fact>
    Public Sub Display_shows_contacts_orders_products_and_sales_chart()
        Dim s As GuiXTHost.Session = Nothing
        Dim f = Filled(s)

        ' Product numbers are kept once each, in first-seen order.
        Assert.Equal("000000000000004711" & vbCrLf & "000000000000004712", s.Texts("zcso_products"))
        Assert.Equal({"Adler, Tom", "Weber, Eva"}, Column(f, "contacts", "contactname"))
        ' Orders are shown newest date first: 1000 (0201), 123 (0115), then 99 (0110).
        Assert.Equal({"1000", "123", "99"}, Column(f, "orders", "ordervbeln"))
        Assert.Equal({"***", "4712", "4711"}, Column(f, "matbuttons", "product"))
        Assert.Equal({"All products", "Valve", "Pump"}, Column(f, "matbuttons", "prodname"))
        Assert.Equal({"100", "73", "29"}, Column(f, "matbuttons", "percentage"))
        Assert.Equal("All products", Ctl(f, "product_selected").Text)
        ' The 2019 sale is left out. 2021 gets 50, 2022 gets 100.4 shown as 100, 2024 gets 300 and
        ' 2025 gets 100.
        SameChart(CType(Ctl(f, "salesdiagram"), PictureBox).Image, Grey, Years, {50, 100, 0, 300, 100})
    End Sub

    <Fact>
    Public Sub Product_click_charts_that_product_and_all_products_again()
        Dim s As GuiXTHost.Session = Nothing
        Dim f = Filled(s)
        Dim grid = CType(Ctl(f, "matbuttons"), DataGridView)
        Dim chart = CType(Ctl(f, "salesdiagram"), PictureBox)

        ' the clicked row counts, not the one selected before (Mono raises CellClick before the selection moves)
        SelectRow(grid, 0)
        ' Column 1, row 2 is Pump. The click's row index decides the product even though row 0 is
        ' selected.
        Handler(f, "matbuttons_CellClick", grid, New DataGridViewCellEventArgs(1, 2))
        Assert.Equal("000000000000004711 Pump", Ctl(f, "product_selected").Text)
        ' Only Pump's sales of 50 in 2021 and 100 in 2025 remain.
        SameChart(chart.Image, Grey, Years, {50, 0, 0, 0, 100})
        ' the header row charts nothing
        Handler(f, "matbuttons_CellClick", grid, New DataGridViewCellEventArgs(1, -1))
        Assert.Equal("000000000000004711 Pump", Ctl(f, "product_selected").Text)

        SelectRow(grid, 2)
        Handler(f, "matbuttons_CellClick", grid, New DataGridViewCellEventArgs(1, 0))
        Assert.Equal("All products", Ctl(f, "product_selected").Text)
        ' Row 0, All products, restores the totals.
        SameChart(chart.Image, Grey, Years, {50, 100, 0, 300, 100})
        ' Clicks change neither the number nor the contents of the grid rows.
        Assert.Equal(3, grid.Rows.Count)
    End Sub

    <Fact>
    Public Sub Order_buttons_send_their_input_strings()
        Dim s As GuiXTHost.Session = Nothing
        Dim f = Filled(s)
        Dim orders = CType(Ctl(f, "orders"), DataGridView)

        For Each b In {"buttoncreateorder", "promotion1", "promotion2", "promotion3"}
            Click(f, b)
        Next
        ' Row 1 is order 123, and it is stored in zcso_vbeln before the input is sent.
        SelectRow(orders, 1)
        Click(f, "buttondisplayorder")
        Assert.Equal("123", s.Variables("zcso_vbeln"))
        SelectRow(orders, 0)
        Click(f, "buttonchangeorder")
        Assert.Equal("1000", s.Variables("zcso_vbeln"))
        ' The promotion buttons prefix their number as U[PROMOTION]:n, and the inputs appear in
        ' click order.
        Assert.Equal({"OK:/0,process=zcso_create_order.txt", "U[PROMOTION]:1;OK:/0,process=zcso_create_order.txt",
                      "U[PROMOTION]:2;OK:/0,process=zcso_create_order.txt", "U[PROMOTION]:3;OK:/0,process=zcso_create_order.txt",
                      "OK:/0,process=zcso_display_order.txt", "OK:/0,process=zcso_change_order.txt"}, s.Inputs)
    End Sub

End Class
