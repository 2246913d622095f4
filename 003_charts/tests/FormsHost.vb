' Runs the charts forms as GuiXT does: a shown session window of the host stand-in, the form
' embedded into it through _InternalCBN, then its controls found by name and its handlers called.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module FormsHost
    Friend ReadOnly Examples As String = FindExamples()
    ''' <summary>The charts.dll that the example scripts call, so that both reach the same form.</summary>
    Friend ReadOnly ChartsDll As String = IO.Path.GetFullPath(IO.Path.Combine(Examples, "../../../003_charts/src/bin/Debug/net48/charts.dll"))

    Private Function FindExamples() As String
        Dim d As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until IO.Directory.Exists(IO.Path.Combine(d.FullName, "stubs", "GuiXT", "examples"))
            d = d.Parent
        Loop
        Return IO.Path.Combine(d.FullName, "stubs", "GuiXT", "examples")
    End Function

    ''' <summary>embed(w) of className with the session's control window; the form must land in it.</summary>
    Friend Function Embed(className As String, ByRef s As GuiXTHost.Session) As Form
        s = GuiXTHost.Session.Create(Examples)
        s.EnsureForm().Show()
        CallForm(s, className, "embed", s.ControlWindowObject())
        Return s.Form.Controls.OfType(Of Form)().Single()
    End Function

    Friend Function CallForm(s As GuiXTHost.Session, className As String, method As String, ParamArray args() As Object) As Object
        Dim r = s.Call(ChartsDll, className, method, args)
        Assert.Equal("", s.LastError)
        Return r
    End Function

    Friend Function Ctl(f As Form, name As String) As Control
        Return f.Controls.Find(name, True).Single()
    End Function

    Friend Sub Click(f As Form, button As String)
        CType(Ctl(f, button), Button).PerformClick()
    End Sub

    Friend Sub Handler(f As Form, name As String, ParamArray args() As Object)
        f.GetType().GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, args)
    End Sub

    ''' <summary>As a click on the row does: that row alone selected.</summary>
    Friend Sub SelectRow(grid As DataGridView, row As Integer)
        grid.ClearSelection()
        grid.Rows(row).Selected = True
    End Sub

    Friend Function Column(f As Form, grid As String, col As String) As String()
        Return CType(Ctl(f, grid), DataGridView).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(col).Value)).ToArray()
    End Function

    ''' <summary>The chart the forms must draw: one bar a year, in the given order.</summary>
    Friend Sub SameChart(actual As Image, back As Color, years As String(), sales As Integer())
        Dim cht As New Chart With {.Size = actual.Size, .BackColor = back}
        cht.ChartAreas.Add(New ChartArea With {.Name = "ChartArea1"})
        cht.Series.Add(New Series With {.ChartArea = "ChartArea1", .Palette = ChartColorPalette.Pastel, .XValueMember = "Year", .YValueMembers = "Sales"})
        Dim dt As New DataTable
        dt.Columns.Add("Year", GetType(String))
        dt.Columns.Add("Sales", GetType(Integer))
        For i = 0 To years.Length - 1
            dt.Rows.Add(years(i), sales(i))
        Next
        cht.DataSource = dt
        Dim expected As New Bitmap(actual.Width, actual.Height)
        cht.DrawToBitmap(expected, New Rectangle(Point.Empty, actual.Size))
        Assert.Equal(Png(expected), Png(actual))
        Assert.True(Enumerable.Range(0, expected.Width * expected.Height).Any(Function(i) expected.GetPixel(i Mod expected.Width, i \ expected.Width) <> expected.GetPixel(0, 0)), "the chart is blank")
    End Sub

    Private Function Png(i As Image) As Byte()
        Using m As New IO.MemoryStream
            i.Save(m, Imaging.ImageFormat.Png)
            Return m.ToArray()
        End Using
    End Function
End Module
