' A form that takes an account number, hands it to guixt with a process file through Input, and
' then shows the customer's address, a sales chart and a sorted contact list, all read back from
' guixt variables. buttonaccount_Click starts a lookup and buttonaccount_Click_done finishes it;
' newcontact adds one contact row per call from guixt variables. A progress bar moves through 40,
' 80, 90 and 100 across these steps and is then hidden.
Imports ixrefen
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Threading


Public Class menu1

    ''' <summary>
    ''' Embeds this form in w at offset 0,0 and returns the form itself.
    ''' </summary>
    Public Function embed(ByVal w) As Object

        guixt.EmbedForm(Me, w, 0, 0)
        Return Me
    End Function

    Private Sub set_info_visibility(ByVal visibility As Boolean)

        buttondisplaycustomer.Visible = visibility
        address.Visible = visibility
        salesdiagram.Visible = visibility
        contacts.Visible = visibility
    End Sub


    ''' <summary>
    ''' The info controls and the progress bar stay hidden until a lookup succeeds.
    ''' </summary>
    Private Sub menu1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        set_info_visibility(False)
        ProgressBar1.Visible = False
    End Sub



    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click

        Dim sap As New guixt
        sap.Input("OK:/nVA01")
    End Sub
    Private Sub buttonaccount_Click(sender As System.Object, e As System.EventArgs) Handles buttonaccount.Click

        Dim sap As New guixt

        ' sap_kunnr runs before Input, so the process reads the padded account number.
        sap.SetVariable("menu1_accountnumber", sap_kunnr)
        ' Clears the contacts from the last lookup, since newcontact only appends rows.
        contacts.RowCount = 0
        ProgressBar1.Visible = True
        ProgressBar1.Value = 40
        sap.Input("OK:/0,process=menu1_accountclick.txt")

    End Sub

    Public Sub buttonaccount_Click_done()

        Dim sap As New guixt

        Dim name1 As String = sap.GetVariable("customer_name1")

        ProgressBar1.Value = 80

        ' An empty name1 hides the info controls and the progress bar and returns early, so no
        ' chart or sort runs.
        If name1 = "" Then
            ProgressBar1.Visible = False
            set_info_visibility(False)
            Return
        End If
        set_info_visibility(True)

        Dim name2 As String = sap.GetVariable("customer_name2")
        Dim street As String = sap.GetVariable("customer_street")
        Dim city As String = sap.GetVariable("customer_city")
        Dim country As String = sap.GetVariable("customer_country")
        Dim phone As String = sap.GetVariable("customer_phone")


        address.Text = name1 & vbCrLf & name2 & vbCrLf & street & vbCrLf & city & vbCrLf & country & vbCrLf & "Tel. " & phone

        ' The chart reads year0 to year4 and sales0 to sales4, which must already be set in guixt.
        GenerateSalesChart()

        ProgressBar1.Value = 90
        contacts.Sort(contacts.Columns(0), System.ComponentModel.ListSortDirection.Ascending)

        ' The 500 ms pause runs on its own thread so it does not block the form's thread.
        Dim t As New Thread(New ThreadStart(AddressOf PogressBar100))
        t.IsBackground = True
        t.Start()

    End Sub


  public sub SetProgressBar(p as String)
      ' A value outside the bar's Minimum to Maximum range throws an ArgumentException.
      ProgressBar1.Value = p
  end sub

    Public Sub PogressBar100()

        ' Runs on a background thread, so the form's controls are changed on the form's thread.
        Invoke(Sub()
                   ProgressBar1.Value = 100
                   Refresh()
               End Sub)
        ' Keeps the full bar visible for half a second before it is hidden.
        Thread.Sleep(500)
        Invoke(Sub() ProgressBar1.Visible = False)

    End Sub

    Private Sub buttondisplaycustomer_Click(sender As System.Object, e As System.EventArgs) Handles buttondisplaycustomer.Click

        Dim sap As New guixt
        sap.SetVariable("menu1_accountnumber", sap_kunnr)
        sap.Input("OK:/0,process=menu1_displaycustomer.txt")
    End Sub

    Public Sub newcontact()

        Dim sap As New guixt
        Dim row As Integer = contacts.Rows.Add()
        With contacts.Rows(row).Cells
            .Item("contactname").Value = sap.GetVariable("contactname")
            .Item("contacttitle").Value = sap.GetVariable("contacttitle")
            .Item("contactphone").Value = sap.GetVariable("contactphone")
            .Item("contactemail").Value = sap.GetVariable("contactemail")

        End With

    End Sub

    Public Sub GenerateSalesChart()

        Dim sap As New guixt
        ' Create Chart and its areas, set series

        Dim cht As New Chart

        ' The chart is never shown itself; it is sized to salesdiagram, drawn to a bitmap and then
        ' disposed.
        cht.Size = New System.Drawing.Size(salesdiagram.Size.Width, salesdiagram.Size.Height)
        cht.BackColor = Color.FromArgb(244, 188, 84)
        Dim chartArea As ChartArea
        chartArea = New ChartArea()
        chartArea.Name = "ChartArea1"
        cht.ChartAreas.Add(chartArea)

        Dim series As New Series
        series.ChartArea = "ChartArea1"
        series.Palette = ChartColorPalette.Pastel
        series.XValueMember = "Year"
        series.YValueMembers = "Sales"
        cht.Series.Add(series)

        ' Add Data to table, set chart data
        Dim dt As New DataTable
        dt.Columns.Add("Year", GetType(String))
        dt.Columns.Add("Sales", GetType(Integer))
        ' Rows go in from year4 down to year0, which sets their order on the x axis; CInt throws
        ' on an empty or non-numeric sales value.
        dt.Rows.Add(sap.GetVariable("year4"), CInt(sap.GetVariable("sales4")))
        dt.Rows.Add(sap.GetVariable("year3"), CInt(sap.GetVariable("sales3")))
        dt.Rows.Add(sap.GetVariable("year2"), CInt(sap.GetVariable("sales2")))
        dt.Rows.Add(sap.GetVariable("year1"), CInt(sap.GetVariable("sales1")))
        dt.Rows.Add(sap.GetVariable("year0"), CInt(sap.GetVariable("sales0")))

        cht.DataSource = dt

        ' Draw chart to a bitmap and set it as the PictureBox's image
        Dim bmp As New Bitmap(cht.Width, cht.Height)
        Dim rect As New Rectangle(0, 0, cht.Width, cht.Height)
        cht.DrawToBitmap(bmp, rect)
        cht.Dispose()
        ' Frees the previous bitmap before it is replaced, so repeated lookups do not hold old
        ' images.
        If salesdiagram.Image IsNot Nothing Then salesdiagram.Image.Dispose()
        salesdiagram.Image = bmp
    End Sub


    Private Function sap_kunnr() As String

        ' A numeric entry is left-padded with zeros to 10 characters, so "4711" becomes
        ' "0000004711"; longer entries are not truncated, and non-numeric text passes through
        ' unchanged.
        If (IsNumeric(accountnumber.Text)) Then
            Return accountnumber.Text.PadLeft(10, "0")
        Else
            Return accountnumber.Text
        End If

    End Function

End Class
