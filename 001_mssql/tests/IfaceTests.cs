// Jobs M1-M3 (mssql.iface) through guixt._InternalCBN with the GuiXT host stand-in and the SQL Server stand-in.
using System;
using System.IO;
using GuiXTHost;
using TdsStandIn;
using Xunit;

namespace mssql.Tests
{
    public class IfaceTests : IDisposable
    {
        /// <summary>
        /// mssql.dll is looked up in the test output folder, the same folder that demo.sql is read
        /// from.
        /// </summary>
        static readonly string Dll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mssql.dll");
        readonly TdsServer server;
        readonly string cs;
        readonly Session s = Session.Create();

        // A fresh demo database (Customers with key ID, Notes without a key, Files with an identity) on a free port for each test.
        public IfaceTests()
        {
            // xUnit builds a new instance for each test, so every test gets its own server seeded
            // from demo.sql. Start(0) picks a free port, which goes after the comma in Data
            // Source.
            server = new TdsServer(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo.sql")), "demo", "demo", "demo1");
            cs = "Data Source=127.0.0.1," + server.Start(0) + ";Initial Catalog=demo;User ID=demo;Password=demo1";
        }

        public void Dispose() { server.Stop(); }

        object Call(string method, params object[] args)
        {
            var r = s.Call(Dll, "iface", method, args);
            // LastError is expected to be empty even when a method reports a database problem,
            // because those come back in the returned string.
            Assert.Equal("", s.LastError);
            return r;
        }

        string Select(string sql)
        {
            // SelectRow returns empty on success and leaves its JSON in the long text named by its
            // last argument, here rows.
            Assert.Equal("", Call("SelectRow", cs, sql, "rows"));
            return s.Texts["rows"];
        }

        [Fact]
        public void M1_CheckConnection_answers_empty_or_the_failure()
        {
            Assert.Equal("", Call("CheckConnection", cs));
            // Only the password changes, since demo1 appears nowhere else in the string. The
            // failure comes back as the server's login message, not as an exception.
            Assert.Contains("Login failed for user 'demo'.", (string)Call("CheckConnection", cs.Replace("demo1", "wrong")));
        }

        [Fact]
        public void M2_SelectRow_puts_the_rows_as_json_into_the_long_text()
        {
            // ID 2 is filtered out. Kral has no city, so CITY is written as JSON null.
            Assert.Equal("[{\"ID\":1,\"NAME\":\"Novak\",\"CITY\":\"Bratislava\"},{\"ID\":3,\"NAME\":\"Kral\",\"CITY\":null}]",
                Select("SELECT ID, NAME, CITY FROM Customers WHERE ID <> 2 ORDER BY ID"));
        }

        [Fact]
        public void M3_UpdateRow_InsertRow_DeleteRow_write_by_primary_key_with_an_error_line_per_bad_row()
        {
            Assert.Equal("", Call("UpdateRow", cs, "Customers", "{\"ID\":2,\"NAME\":\"Horvath\",\"CITY\":\"Presov\",\"BALANCE\":10.5}"));
            // The second row repeats key 1, so it alone fails. The returned text starts with an
            // error line for ID = 1, while row ID 4 is still inserted, as the final select shows.
            var err = (string)Call("InsertRow", cs, "Customers", "{\"ID\":4,\"NAME\":\"Bielik\",\"CITY\":\"\",\"BALANCE\":1},{\"ID\":1,\"NAME\":\"Again\",\"CITY\":\"\",\"BALANCE\":1}");
            Assert.StartsWith("  2|     1|ID = 1 ERROR: ", err);
            Assert.Contains("UNIQUE constraint failed: Customers.ID", err);
            Assert.Equal("", Call("DeleteRow", cs, "Customers", "{\"ID\":3}"));
            // The empty CITY of ID 4 is stored as null and BALANCE 1 reads back as 1.0. UpdateRow
            // replaced every given column of ID 2, and ID 3 is gone.
            Assert.Equal("[{\"ID\":1,\"NAME\":\"Novak\",\"CITY\":\"Bratislava\",\"BALANCE\":120.5},{\"ID\":2,\"NAME\":\"Horvath\",\"CITY\":\"Presov\",\"BALANCE\":10.5},"
                + "{\"ID\":4,\"NAME\":\"Bielik\",\"CITY\":null,\"BALANCE\":1.0}]", Select("SELECT * FROM Customers ORDER BY ID"));
        }

        [Fact]
        public void InsertRow_leaves_the_identity_to_the_server_and_declares_binary_columns_binary()
        {
            var log = new StringWriter();
            // Synchronized, because the server writes the log from its connection threads.
            server.Log = TextWriter.Synchronized(log);
            Assert.Equal("", Call("InsertRow", cs, "Files", "{\"NAME\":\"a.pdf\",\"DATA\":\"\"},{\"NAME\":\"b.pdf\",\"DATA\":\"\"}"));
            // Neither row names ID, so the server numbers them 1 and 2. The empty DATA values
            // arrive as null.
            Assert.Equal("[{\"ID\":1,\"NAME\":\"a.pdf\",\"DATA\":null},{\"ID\":2,\"NAME\":\"b.pdf\",\"DATA\":null}]", Select("SELECT * FROM Files ORDER BY ID"));
            // SQL Server converts no nvarchar parameter into a varbinary column
            Assert.Contains("@DATA varbinary", log.ToString());
        }

        [Fact]
        public void Writes_to_a_table_without_primary_key_are_refused()
        {
            Assert.Equal("No PrimaryKey!", Call("UpdateRow", cs, "Notes", "{\"TXT\":\"x\"}"));
            Assert.Equal("No PrimaryKey!", Call("DeleteRow", cs, "Notes", "{\"TXT\":\"a table without a primary key\"}"));
            // Both refusals wrote nothing: Notes still holds its single row.
            Assert.Equal("[{\"N\":1}]", Select("SELECT COUNT(*) AS N FROM Notes"));
        }

        [Fact]
        public void A_row_that_does_not_parse_gives_the_parser_message_and_writes_nothing()
        {
            // The Path '[0]' and EndArray in the message show that the rows text is read as a JSON
            // array of objects.
            Assert.Equal("JsonToken EndArray is not valid for closing JsonType Object. Path '[0]', line 1, position 17.",
                Call("InsertRow", cs, "Customers", "{\"ID\":5,\"NAME\":"));
            // The three seeded rows are untouched, so nothing ran before the parse failed.
            Assert.Equal("[{\"N\":3}]", Select("SELECT COUNT(*) AS N FROM Customers"));
        }

        [Fact]
        public void Unit_separator_in_a_row_stands_for_an_apostrophe()
        {
            Assert.Equal("", Call("InsertRow", cs, "Customers", "{\"ID\":5,\"NAME\":\"O\u001FBrien\",\"CITY\":\"\",\"BALANCE\":\"\"}"));
            Assert.Equal("[{\"NAME\":\"O'Brien\"}]", Select("SELECT NAME FROM Customers WHERE ID = 5"));
        }
    }
}
