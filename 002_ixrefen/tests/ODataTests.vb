' Jobs O1-O6 through guixt._InternalCBN against the SAP Gateway stand-in (stubs/ODataServer), then the
' rules they rest on. The users' profiles: alice dd.MM.yyyy and decimal comma, bob MM/dd/yyyy and decimal point.
Imports System.Web.Script.Serialization

''' <summary>Starts the SAP Gateway stand-in when nothing answers at the Info(1) address.</summary>
Public Class ODataServerFixture
    Implements IDisposable
    ''' <summary>
    ''' Stays Nothing when a server already answered, so Dispose only ever kills a process this
    ''' fixture started.
    ''' </summary>
    Private ReadOnly started As Process

    Public Sub New()
        ' The ODATA_SERVER environment variable overrides the default address.
        Dim server As New Uri(If(Environment.GetEnvironmentVariable("ODATA_SERVER"), "http://127.0.0.1:4004"))
        If Listening(server) Then Return
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test output folder until the folder holding
        ' stubs/ODataServer/server.js is found, because the relative script path in the next line
        ' needs it as working directory.
        Do Until IO.File.Exists(IO.Path.Combine(dir, "stubs/ODataServer/server.js"))
            dir = IO.Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        started = Process.Start(New ProcessStartInfo("node", "stubs/ODataServer/server.js") With {.WorkingDirectory = dir, .UseShellExecute = False})
        ' Polls up to 600 times at 100 ms intervals, so it waits about 60 seconds before the
        ' TimeoutException.
        For i = 1 To 600
            If Listening(server) Then Return
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("The OData server in stubs/ODataServer did not start (npm ci --prefix stubs/ODataServer)")
    End Sub

    ''' <summary>
    ''' A completed TCP connect counts as listening, and the connection is closed at once. Only a
    ''' SocketException means "not listening"; any other exception propagates.
    ''' </summary>
    Private Shared Function Listening(server As Uri) As Boolean
        Try
            Using c As New Net.Sockets.TcpClient(server.Host, server.Port)
                Return True
            End Using
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If started IsNot Nothing AndAlso Not started.HasExited Then started.Kill()
    End Sub
End Class

Public Class ODataTests
    Implements IClassFixture(Of ODataServerFixture)

    ''' <summary>
    ''' Relative service roots for the two protocol versions; tests append entity or function names
    ''' to them.
    ''' </summary>
    Private Const V2 As String = "sap/opu/odata/sap/ZGW_SALES_SRV/"
    Private Const V4 As String = "sap/opu/odata4/sap/zgw_sales/0001/"
    Private Shared ReadOnly json As New JavaScriptSerializer

    ''' <summary>
    ''' Uses the user name as the password, and the assertion stops the test at once if the logon
    ''' fails.
    ''' </summary>
    Private Shared Function Logon(user As String) As Session
        Dim s = Session.Create()
        s.Call("ixrefen.dll", "odata", "Logon:user,password", user, user)
        Assert.Equal("", s.LastError)
        Return s
    End Function

    ''' <summary>
    ''' Bracketed because Call is a keyword. It returns LastError, so tests compare with "" for
    ''' success or with the server's message text.
    ''' </summary>
    Private Shared Function [Call](s As Session, method As String, ParamArray args() As Object) As String
        s.Call("ixrefen.dll", "odata", method, args)
        Return s.LastError
    End Function

    ''' <summary>
    ''' Declares the columns a result variable receives. For example, Columns(s, "pens", "Product",
    ''' "Name", "Price") sets pens.colcount to 3 and pens.colname.1 through pens.colname.3 to the
    ''' three names.
    ''' </summary>
    Private Shared Sub Columns(s As Session, name As String, ParamArray cols() As String)
        s.Variables(name & ".colcount") = cols.Length.ToString()
        For i = 0 To cols.Length - 1
            s.Variables(name & ".colname." & (i + 1)) = cols(i)
        Next
    End Sub

    ''' <summary>The values of one column of a table variable.</summary>
    Private Shared Function Col(s As Session, table As String, column As String) As String
        ' Parses the variable as a JSON array of rows and joins the column's values with commas; a
        ' row without the column raises KeyNotFoundException.
        Return String.Join(",", json.Deserialize(Of List(Of Dictionary(Of String, Object)))(s.Variables(table)).Select(Function(r) r(column)))
    End Function

    ''' <summary>A sales order number of this run, so runs and examples on the same server do not meet.</summary>
    Private Shared Function NewOrder() As String
        ' In VB, \ binds tighter than Mod, so this is (Ticks \ 1000) Mod 100000000, padded to 8
        ' digits. A value of 56789012 gives "5956789012", and the value changes every 1000 ticks.
        Return "59" & (DateTime.UtcNow.Ticks \ 1000 Mod 100000000).ToString("D8")
    End Function

    <Fact>
    Public Sub O1_Logon_with_password_or_ticket_takes_the_token_and_the_users_format()
        ' Logon sets the CSRF token variable and alice's profile, so output uses a decimal comma
        ' and dd.MM.yyyy.
        Dim s = Logon("alice")
        Assert.NotEqual("", s.Variables("_odatacsrftoken"))
        s.Variables("o") = "{""NetAmount"":""1234.5"",""OrderDate"":""\/Date(1735689600000)\/""}"
        Assert.Equal("", [Call](s, "ConvertValues", "o", "u", "-decimal.NetAmount", "output"))
        Assert.Equal("{""NetAmount"":""1.234,50"",""OrderDate"":""01.01.2025""}", s.Variables("u"))
        [Call](s, "Logoff")
        ' A wrong password makes LastError "No authorization" and writes the longer "OData Logon
        ' failed" text into the named message variable.
        Assert.Equal("No authorization", [Call](s, "Logon:user,password,message", "alice", "wrong", "msg"))
        Assert.Contains("OData Logon failed: No authorization", s.Variables("msg"))
        ' with bob's logon ticket, as the server issues it at a logon with user and password
        Dim req = CType(Net.WebRequest.Create(s.Info(1) & "/sap/opu/odata"), Net.HttpWebRequest)
        req.Credentials = New Net.NetworkCredential("bob", "bob")
        req.CookieContainer = New Net.CookieContainer()
        req.GetResponse().Close()
        ' The same session logs on again with the ticket, and from then on formats values with
        ' bob's point decimal and MM/dd/yyyy.
        Assert.Equal("", [Call](s, "Logon:authmode,ticket", "ticket", req.CookieContainer.GetCookies(req.RequestUri)("MYSAPSSO2").Value))
        [Call](s, "ConvertValues", "o", "u", "-decimal.NetAmount", "output")
        Assert.Equal("{""NetAmount"":""1,234.50"",""OrderDate"":""01/01/2025""}", s.Variables("u"))
    End Sub

    <Fact>
    Public Sub O2_read_with_filter_orderby_top_and_skip()
        Dim s = Logon("bob")
        Columns(s, "pens", "Product", "Name", "Price")
        ' With top 2 and skip 1, the most expensive matching pen is skipped and the next two come
        ' back, in Price descending order.
        Assert.Equal("", [Call](s, "read:service,result,filter,orderby,top,skip", V2 & "Products", "pens", "contains(Name,'pen') and Price gt decimalliteral('60.00')", "Price desc", "2", "1"))
        Assert.Equal("[{""Product"":""P012"",""Name"":""Fountain pen"",""Price"":""68.76""},{""Product"":""P010"",""Name"":""Ballpoint pen"",""Price"":""65.11""}]", s.Variables("pens"))
    End Sub

    <Fact>
    Public Sub O3_create_with_items_update_with_etag_and_delete()
        Dim s = Logon("alice")
        Dim order = NewOrder()
        s.Variables("order") = "{""SalesOrder"":""" & order & """,""Customer"":""C300"",""OrderDate"":""15.01.2026"",""Currency"":""EUR""}"
        ' The item values are in alice's input format: 39,20 and a quantity of 1,5.
        s.Variables("items") = "[{""Product"":""P001"",""Quantity"":""2"",""NetPrice"":""39,20""},{""Product"":""P045"",""Quantity"":""1,5"",""NetPrice"":""10,00""}]"
        Columns(s, "created", "SalesOrder", "OrderDate", "NetAmount")
        Columns(s, "createditems", "Item", "Product")
        ' "order,items" pairs the header with the item table for a deep insert through to_Item,
        ' and "created,createditems" receives the header and then the items. The expected 93,40
        ' equals 2 × 39,20 plus 1,5 × 10,00.
        Assert.Equal("", [Call](s, "Create:service,values,navigation,result,message,newetag,options", V2 & "SalesOrders", "order,items", "to_Item", "created,createditems", "msg", "etag", "-date.OrderDate -decimal.Quantity -decimal.NetPrice -decimal.NetAmount"))
        Assert.Equal("{""SalesOrder"":""" & order & """,""OrderDate"":""15.01.2026"",""NetAmount"":""93,40""}", s.Variables("created"))
        Assert.Equal("P001,P045", Col(s, "createditems", "Product"))
        Assert.Contains("Sales order " & order & " created", s.Variables("msg"))

        ' A key variable holds a JSON string literal, quotes included.
        s.Variables("key") = """" & order & """"
        s.Variables("change") = "{""Note"":""urgent""}"
        Dim etag = s.Variables("etag")
        ' The order created through V2 is updated through V4. The new etag is weak and differs
        ' from the one Create returned.
        Assert.Equal("", [Call](s, "Update:service,key,values,etag,newetag,message", V4 & "SalesOrders", "key", "change", etag, "etag2", "msg"))
        Assert.StartsWith("W/", s.Variables("etag2"))
        Assert.NotEqual(etag, s.Variables("etag2"))
        ' Reusing the outdated etag is rejected with code 412 in the message variable.
        [Call](s, "Update:service,key,values,etag,message", V4 & "SalesOrders", "key", "change", etag, "msg")
        Assert.Contains("""code"":""412""", s.Variables("msg"))

        ' Deleting with the current etag succeeds, and the message reports HTTP status 204.
        Assert.Equal("", [Call](s, "Delete:service,key,etag,message", V2 & "SalesOrders", "key", s.Variables("etag2"), "msg"))
        Assert.Contains("HTTP204", s.Variables("msg"))
    End Sub

    <Fact>
    Public Sub O4_Execute_a_function_with_a_parameter_and_a_file_up_and_down()
        Dim s = Logon("bob")
        s.Variables("par") = "{""Customer"":""C100""}"
        s.Variables("par.colcount") = "1"
        Columns(s, "totals", "Orders", "NetAmount")
        ' par is one object, so its colcount is set directly. V4 sends Orders as a number, and
        ' NetAmount is formatted with bob's grouping.
        Assert.Equal("", [Call](s, "Execute:service,result,parameters", V4 & "CustomerTotals", "totals", "par"))
        Assert.Equal("{""Orders"":2,""NetAmount"":""1,340.40""}", s.Variables("totals"))
        ' the same from V2, which wraps the complex result in the function import's name and sends a
        ' decimal as a string (the option names its type, as V4's number gives it)
        Assert.Equal("", [Call](s, "Execute:service,result,parameters,options", V2 & "CustomerTotals", "totals", "par", "-decimal.NetAmount"))
        Assert.Equal("{""Orders"":2,""NetAmount"":""1,340.40""}", s.Variables("totals"))

        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "delivery note 4711")
        Columns(s, "doc", "DocId", "FileName")
        ' The file is uploaded by POST, and the result's FileName is the temp file's name.
        Assert.Equal("", [Call](s, "Execute:service,result,fromFile,method", V2 & "Documents", "doc", file, "POST"))
        Dim doc = json.Deserialize(Of Dictionary(Of String, String))(s.Variables("doc"))
        Assert.Equal(IO.Path.GetFileName(file), doc("FileName"))
        s.Variables("dockey") = """" & doc("DocId") & """"
        ' toTempFile stores in copy the path of a new file holding the downloaded content.
        Assert.Equal("", [Call](s, "Execute:service,key,toTempFile", V2 & "Documents", "dockey", "copy"))
        Assert.Equal("delivery note 4711", IO.File.ReadAllText(s.Variables("copy")))
    End Sub

    <Fact>
    Public Sub O4_V2_POST_action_with_a_parameter()
        Dim s = Logon("bob")
        Dim order = NewOrder()
        s.Variables("order") = "{""SalesOrder"":""" & order & """,""Customer"":""C400""}"
        ' The order is created through V4, and the action is then called through V2 by POST;
        ' Status R is the stub's answer.
        Assert.Equal("", [Call](s, "Create:service,values", V4 & "SalesOrders", "order"))
        s.Variables("release") = "{""SalesOrder"":""" & order & """}"
        s.Variables("release.colcount") = "1"
        Columns(s, "released", "SalesOrder", "Status")
        Assert.Equal("", [Call](s, "Execute:service,result,parameters,method", V2 & "ReleaseOrder", "released", "release", "POST"))
        Assert.Equal("{""SalesOrder"":""" & order & """,""Status"":""R""}", s.Variables("released"))
        s.Variables("key") = """" & order & """"
        ' Cleanup with etag "*"; its result is not checked, so a failed cleanup does not fail the
        ' test.
        [Call](s, "Delete:service,key,etag", V4 & "SalesOrders", "key", "*")
    End Sub

    <Fact>
    Public Sub O5_batch_of_reads()
        Dim s = Logon("alice")
        ' The service root is passed without its trailing slash. The reads that follow are queued:
        ' their result variables are filled only by FetchAllBatchResults after RequestBatch.
        Assert.Equal("", [Call](s, "CreateBatch", V2.TrimEnd("/"c)))
        s.Variables("ckey") = """C200"""
        Columns(s, "cust", "Name", "City")
        [Call](s, "read:service,result,key", V2 & "Customers", "cust", "ckey")
        Columns(s, "cheap", "Product")
        [Call](s, "read:service,result,filter,orderby", V2 & "Products", "cheap", "Price lt 10", "Product")
        Assert.Equal("", [Call](s, "RequestBatch:message", "msg"))
        Assert.Contains("ODATA_BATCH_PROCESSED", s.Variables("msg"))
        Assert.Equal("", [Call](s, "FetchAllBatchResults"))
        Assert.Equal("{""Name"":""Northwind Traders"",""City"":""Seattle""}", s.Variables("cust"))
        Assert.Equal("P002,P026,P040", Col(s, "cheap", "Product"))
        ' an expand in a batch, distinct by the option of its result variable
        [Call](s, "CreateBatch", V2.TrimEnd("/"c))
        Columns(s, "orders", "SalesOrder")
        Columns(s, "items", "Product")
        ' The -items. prefix restricts expanddistinct to the items table, so items shared by both
        ' orders appear once.
        [Call](s, "read:service,result,filter,expand,options", V2 & "SalesOrders", "orders,items", "SalesOrder eq '5000000001' or SalesOrder eq '5000000004'", "to_Item", "-items.expanddistinct")
        Assert.Equal("", [Call](s, "RequestBatch"))
        Assert.Equal("", [Call](s, "FetchAllBatchResults"))
        Assert.Equal("P001,P010,P037", Col(s, "items", "Product"))
    End Sub

    <Fact>
    Public Sub O6_ReadMetaData_gives_properties_with_their_labels()
        Dim s = Logon("alice")
        Columns(s, "props", "PropertyName", "Type", "Label")
        ' ReadMetaData gives one row per property, eight for SalesOrders, with the label taken
        ' from the metadata.
        Assert.Equal("", [Call](s, "ReadMetaData:service,result,entityname", V2.TrimEnd("/"c), "props", "SalesOrders"))
        Assert.Contains("{""PropertyName"":""OrderDate"",""Type"":""Edm.DateTime"",""Label"":""Order Date""}", s.Variables("props"))
        Assert.Equal(8, json.Deserialize(Of Object())(s.Variables("props")).Length)
    End Sub

    <Fact>
    Public Sub Paging_reads_every_page_and_keeps_top_and_skip()
        Dim s = Logon("bob")
        Columns(s, "all", "Product")
        ' A fetch size of 20 reads the 45 rows in three requests of 20, 20 and 5, and
        ' _odatarequests records each request's count and time.
        Assert.Equal("", [Call](s, "read:service,result,fetchsize", V2 & "Products", "all", "20"))
        Assert.Equal("45", s.Variables("_odatacount"))
        Assert.Matches("^45 rows in \d+ ms \(20 rows in \d+ ms, 20 rows in \d+ ms, 5 rows in \d+ ms\)$", s.Variables("_odatarequests"))
        Assert.Equal(45, Col(s, "all", "Product").Split(","c).Distinct().Count())
        ' Ordered by Product, with skip 10 and top 25 read in pages of 10: the 11th to 35th
        ' products, P011 to P035, and no more.
        Assert.Equal("", [Call](s, "read:service,result,top,skip,fetchsize,orderby", V4 & "Products", "all", "25", "10", "10", "Product"))
        Dim products = Col(s, "all", "Product").Split(","c)
        Assert.Equal({25, "P011", "P035"}, {products.Length, products.First(), products.Last()})
    End Sub

    <Fact>
    Public Sub V2_filter_rewrites_contains_and_in()
        Dim s = Logon("bob")
        Columns(s, "p", "Product")
        ' V2 has no contains or in. _odatalasturl shows, URL-encoded, substringof(...) eq true and
        ' the list expanded into eq terms joined by or.
        Assert.Equal("", [Call](s, "read:service,result,filter,orderby", V2 & "Products", "p", "contains(Name,'pen') and Category in ('Writing','Desk')", "Product"))
        Assert.Contains("substringof%28%27pen%27%2CName%29%20eq%20true", s.Variables("_odatalasturl"))
        Assert.Contains("Category%20eq%20%27Writing%27%20or%20Category%20eq%20%27Desk%27", s.Variables("_odatalasturl"))
        Assert.Equal("P010,P011,P012,P031,P035", Col(s, "p", "Product"))
    End Sub

    <Fact>
    Public Sub Expand_fills_a_table_per_navigation_in_V2_and_V4()
        ' The same expectations hold for both versions, each with a fresh session.
        For Each service In {V2, V4}
            Dim s = Logon("bob")
            Columns(s, "orders", "SalesOrder")
            Columns(s, "items", "Product")
            Columns(s, "customers", "Name")
            ' The result variables take the entity set first, then one table per navigation in
            ' expand order. -expanddistinct without a prefix applies to all of them.
            Assert.Equal("", [Call](s, "read:service,result,filter,expand,options", service & "SalesOrders", "orders,items,customers", "SalesOrder in ('5000000001','5000000004')", "to_Item,to_Customer", "-expanddistinct"))
            Assert.Equal("5000000001,5000000004", Col(s, "orders", "SalesOrder"))
            Assert.Equal("P001,P010,P037", Col(s, "items", "Product"))
            Assert.Equal("Becker Büromöbel GmbH,Lyon Papeterie SA", Col(s, "customers", "Name"))
            ' the option for one result variable alone
            Assert.Equal("", [Call](s, "read:service,result,filter,expand,options", service & "SalesOrders", "orders,items", "SalesOrder in ('5000000001','5000000004')", "to_Item", "-items.expanddistinct"))
            Assert.Equal("P001,P010,P037", Col(s, "items", "Product"))
        Next
    End Sub

    <Fact>
    Public Sub Dates_and_decimals_convert_between_user_formats_V4_and_V2()
        Dim bob = Logon("bob")
        Dim order = NewOrder()
        ' Input is in bob's format; _odatajson shows the body sent to V4, with an ISO date and a
        ' point decimal string.
        bob.Variables("order") = "{""SalesOrder"":""" & order & """,""Customer"":""C400"",""OrderDate"":""01/15/2026"",""NetAmount"":""1,234.50""}"
        Assert.Equal("", [Call](bob, "Create:service,values,options,message", V4 & "SalesOrders", "order", "-date.OrderDate -decimal.NetAmount", "msg"))
        Assert.Equal("{""SalesOrder"":""" & order & """,""Customer"":""C400"",""OrderDate"":""2026-01-15"",""NetAmount"":""1234.50""}", bob.Variables("_odatajson"))
        Dim alice = Logon("alice")
        alice.Variables("key") = """" & order & """"
        Columns(alice, "o", "OrderDate", "NetAmount")
        ' The order written by bob through V4 is read by alice through V2 and comes back in her
        ' format.
        Assert.Equal("", [Call](alice, "read:service,result,key,options", V2 & "SalesOrders", "o", "key", "-decimal.NetAmount"))
        Assert.Equal("{""OrderDate"":""15.01.2026"",""NetAmount"":""1.234,50""}", alice.Variables("o"))
        [Call](alice, "Delete:service,key,etag", V2 & "SalesOrders", "key", "*")
    End Sub

    <Fact>
    Public Sub Error_bodies_of_V2_and_V4_go_to_the_message_variable()
        Dim s = Logon("alice")
        Columns(s, "bad", "Product", "Colour")
        ' A V4 error puts its text in LastError and its JSON, with code 400, in the message
        ' variable.
        Assert.Equal("Property ""Colour"" does not exist in ""SalesService.Products""", [Call](s, "read:service,result,message", V4 & "Products", "bad", "msg"))
        Assert.Equal("400", json.Deserialize(Of SapMessageInfo)(s.Variables("msg")).code)
        s.Variables("nokey") = """4711"""
        ' A V2 error for an unknown key gives "Not Found", and the message variable holds type E.
        Assert.Equal("Not Found", [Call](s, "read:service,result,key,message", V2 & "SalesOrders", "bad", "nokey", "msg"))
        Assert.Equal("E", json.Deserialize(Of Dictionary(Of String, String))(s.Variables("msg"))("type"))
        ' Execute with a message variable reports instead of throwing
        s.Variables("par") = "{""Customer"":""C999""}"
        s.Variables("par.colcount") = "1"
        ' With a message variable, Execute leaves LastError empty and reports the 404 in the
        ' variable instead.
        Assert.Equal("", [Call](s, "Execute:service,parameters,message", V4 & "CustomerTotals", "par", "msg"))
        Dim m = json.Deserialize(Of SapMessageInfo)(s.Variables("msg"))
        Assert.Equal({"404", "Customer C999 has no sales orders", "error"}, {m.code, m.message, m.severity})
        ' with a cache, the error is not kept: the call is made and fails again
        For i = 1 To 2
            Assert.Equal("", [Call](s, "Execute:service,parameters,message,cache", V4 & "CustomerTotals", "par", "msg", "session"))
            Assert.Equal("404", json.Deserialize(Of SapMessageInfo)(s.Variables("msg")).code)
        Next
    End Sub

    <Fact>
    Public Sub CSRF_token_is_fetched_when_the_server_requires_it_and_the_write_repeated()
        ' a logon outside the services gets no token, so the first write meets "X-CSRF-Token: Required"
        Dim s = Session.Create()
        ' A logon on a path outside the sales services leaves no token.
        Assert.Equal("", [Call](s, "Logon:service,user,password", "sap/public/ping", "bob", "bob"))
        Assert.False(s.Variables.ContainsKey("_odatacsrftoken"))
        Dim order = NewOrder()
        s.Variables("order") = "{""SalesOrder"":""" & order & """,""Customer"":""C400""}"
        ' The create succeeds even though no token was held before, and afterwards the token
        ' variable is set.
        Assert.Equal("", [Call](s, "Create:service,values,message", V4 & "SalesOrders", "order", "msg"))
        Assert.Contains("Sales order " & order & " created", s.Variables("msg"))
        Assert.NotEqual("", s.Variables("_odatacsrftoken"))
        s.Variables("key") = """" & order & """"
        Assert.Equal("", [Call](s, "Delete:service,key,etag", V4 & "SalesOrders", "key", "*"))
    End Sub

    <Fact>
    Public Sub Batch_sends_update_and_delete_with_their_own_methods()
        Dim s = Logon("alice")
        Dim a = NewOrder()
        ' b is the next number after a, so the two orders of this run are consecutive.
        Dim b = (CLng(a) + 1).ToString()
        For Each o In {a, b}
            s.Variables("order") = "{""SalesOrder"":""" & o & """,""Customer"":""C400""}"
            Assert.Equal("", [Call](s, "Create:service,values", V4 & "SalesOrders", "order"))
        Next
        [Call](s, "CreateBatch", V4.TrimEnd("/"c))
        s.Variables("ka") = """" & a & """"
        s.Variables("kb") = """" & b & """"
        s.Variables("change") = "{""Note"":""batched""}"
        ' Inside a batch, Update and Delete are queued with their own methods until RequestBatch.
        [Call](s, "Update:service,key,values,etag,message", V4 & "SalesOrders", "ka", "change", "*", "m1")
        [Call](s, "Delete:service,key,etag,message", V4 & "SalesOrders", "kb", "*", "m2")
        ' returnstatus gives one row per queued request in order: the update answers 200 and the
        ' delete 204.
        Assert.Equal("", [Call](s, "RequestBatch:returnstatus", "status"))
        Dim status = json.Deserialize(Of List(Of Dictionary(Of String, Object)))(s.Variables("status"))
        Assert.Equal({"200 OK", "204 No Content"}, status.Select(Function(r) r("httpstatus")))
        Columns(s, "o", "Note")
        Assert.Equal("", [Call](s, "read:service,result,key", V4 & "SalesOrders", "o", "ka"))
        Assert.Equal("{""Note"":""batched""}", s.Variables("o"))
        ' The deleted order is gone, while ka shows the batched note.
        Assert.Equal("Not Found", [Call](s, "read:service,result,key", V4 & "SalesOrders", "o", "kb"))
        ' Removes the order that is still left, with etag "*".
        [Call](s, "Delete:service,key,etag", V4 & "SalesOrders", "ka", "*")
    End Sub
End Class
