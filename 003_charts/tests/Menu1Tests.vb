' H1: menu1 embedded through _InternalCBN; its account button runs the input script
' menu1_accountclick.txt, which reads the customer and calls back into the same form.
Public Class Menu1Tests

    ''' <summary>
    ''' Types the account number and clicks the button, as a user would.
    ''' </summary>
    Private Shared Sub ReadAccount(f As Form, account As String)
        Ctl(f, "accountnumber").Text = account
        Click(f, "buttonaccount")
    End Sub

    <Fact>
    Public Sub Account_button_shows_address_contacts_and_sales_chart()
        Dim s As GuiXTHost.Session = Nothing
        Dim f = Embed("menu1", s)
        ReadAccount(f, "4711")

        ' The click queues exactly one input, which runs the account script.
        Assert.Equal({"OK:/0,process=menu1_accountclick.txt"}, s.Inputs)
        ' A numeric account is padded with zeros to ten digits, so "4711" becomes "0000004711".
        Assert.Equal("0000004711", s.Variables("menu1_accountnumber"))
        Assert.True(Ctl(f, "address").Visible)
        Assert.Equal(String.Join(vbCrLf, "Lindner Maschinenbau AG", "Werk Nord", "Hafenstrasse 12", "20457 Hamburg", "DE", "Tel. +49 40 5550123"), Ctl(f, "address").Text)
        Assert.Equal({"Berger, Jan", "Schulz, Petra"}, Column(f, "contacts", "contactname"))
        Dim chart = CType(Ctl(f, "salesdiagram"), PictureBox)
        Assert.True(chart.Visible)
        ' The chart is compared pixel by pixel with one drawn from the same five yearly sales on
        ' the form's orange background.
        SameChart(chart.Image, Color.FromArgb(244, 188, 84), {"2021", "2022", "2023", "2024", "2025"}, {30100, 22750, 39900, 61500, 48200})
    End Sub

    <Fact>
    Public Sub Progress_bar_reaches_100_and_hides_from_the_forms_thread()
        Dim s As GuiXTHost.Session = Nothing
        Dim f = Embed("menu1", s)
        Dim bar = CType(Ctl(f, "ProgressBar1"), ProgressBar)
        Dim checks = Control.CheckForIllegalCrossThreadCalls
        ' With cross-thread checks on, any update of the bar from another thread throws, so the
        ' test proves the updates come through the forms thread. The old setting is restored in
        ' Finally.
        Control.CheckForIllegalCrossThreadCalls = True
        Try
            ReadAccount(f, "4711")
            Dim until = DateTime.Now.AddSeconds(5)
            ' Messages are pumped for up to five seconds so that queued updates can hide the bar.
            Do While bar.Visible AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
        Finally
            Control.CheckForIllegalCrossThreadCalls = checks
        End Try
        Assert.False(bar.Visible)
        Assert.Equal(100, bar.Value)
    End Sub

    <Fact>
    Public Sub Account_without_customer_hides_the_details_and_keeps_them_unchanged()
        Dim s As GuiXTHost.Session = Nothing
        Dim f = Embed("menu1", s)
        ReadAccount(f, "4711")
        Dim address = Ctl(f, "address").Text
        ReadAccount(f, "K-77")

        ' A non-numeric account is stored as typed, without padding.
        Assert.Equal("K-77", s.Variables("menu1_accountnumber"))
        For Each hidden In {"address", "salesdiagram", "contacts", "buttondisplaycustomer", "ProgressBar1"}
            Assert.False(Ctl(f, hidden).Visible, hidden)
        Next
        ' The details are only hidden: the address text from the first account stays, while the
        ' contacts grid is emptied.
        Assert.Equal(address, Ctl(f, "address").Text)
        Assert.Empty(Column(f, "contacts", "contactname"))
    End Sub

    <Fact>
    Public Sub Progress_bar_and_navigation_buttons()
        Dim s As GuiXTHost.Session = Nothing
        Dim f = Embed("menu1", s)
        ' The value is passed as a string and lands as 70 on the bar.
        CallForm(s, "menu1", "SetProgressBar", "70")
        Assert.Equal(70, CType(Ctl(f, "ProgressBar1"), ProgressBar).Value)

        Click(f, "Button1")
        ReadAccount(f, "4711")
        Click(f, "buttondisplaycustomer")
        ' Each button queues its own input in click order, and Button1 starts VA01.
        Assert.Equal({"OK:/nVA01", "OK:/0,process=menu1_accountclick.txt", "OK:/0,process=menu1_displaycustomer.txt"}, s.Inputs)
        Assert.Equal("0000004711", s.Variables("menu1_accountnumber"))
    End Sub

End Class
