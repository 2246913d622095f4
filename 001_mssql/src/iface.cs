/*
 * Bridges a GUI and SQL Server. Each public method takes a connection string, opens its own
 * connection and returns a string that is empty on success and otherwise holds an error message or
 * per-row error lines. SelectRow runs a query and hands its rows as JSON to guixt. UpdateRow,
 * InsertRow and DeleteRow take rows as JSON objects, read the target table's schema through
 * GetDtSchema, build one parameterized statement from the helpers' column and key lists, and run
 * it once per row. Rows are matched to parameters by column name, so JSON property names must
 * match the table's column names.
 */
#region Usings
using System;
using System.Text;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using System.ComponentModel;
using Newtonsoft.Json;
#endregion
namespace mssql
{
	public class iface // trieda pre komunikaciu s GUI
	{
	    /// <summary>
	    /// Created once per iface instance and used only by SelectRow to pass a query result on.
	    /// </summary>
	    private ixrefen.guixt guixt;
		
		public iface()
		{
	        guixt = new ixrefen.guixt();
		}
		// kontrola, ci dokaze program nadviazat spojenie k databazovemu serveru, pouziva sa pri definovani prihlasovacich udajov
		public string CheckConnection(string ConnectionString)
		{
            string res;
            try
            {
                // Opening and closing is the whole test. The return is empty when the server
                // accepts the connection string and otherwise the exception's message, so callers
                // test for an empty string rather than catching.
                SqlConnection cnn = new SqlConnection(ConnectionString);
                cnn.Open();
                cnn.Close();
				
                res = "";
            }
            catch (Exception ex)
            {
                res = ex.Message;
            }			
			
			return res;
		}
		// select -nacita riadky podla dotazu (cmdText) do objektu (data) vo forme JSON
		public string SelectRow(string ConnectionString, string cmdText, string data)
		{
            string res;
	        SqlConnection cnn = null;
		    try
		    {
	            cnn = new SqlConnection(ConnectionString);
				cnn.Open();
				
		        SqlCommand objComm = new SqlCommand(cmdText, cnn);
				DataTable dt = new DataTable();

				// KeyInfo lets the loaded DataTable pick up key metadata. Newtonsoft writes the
				// table as a JSON array with one object per row, keyed by column name, and that
				// text goes to guixt.SetText together with the data argument. If anything fails
				// before that call, nothing is passed on and the message is returned.
				dt.Load(objComm.ExecuteReader(CommandBehavior.KeyInfo));
				cnn.Close();
				
				guixt.SetText(data, JsonConvert.SerializeObject(dt));
				
				res = "";
				
		    }
		    catch (Exception ex)
		    {
		        res = ex.Message;
		    }
		    finally
		    {
		        // Closing again in finally covers a failure after Open; Close on an already closed
		        // connection does not throw.
		        if (cnn != null) cnn.Close();
		    }
			return res;
		}
		// update - zmeni riadky v tabulke
		public string UpdateRow(string ConnectionString, string tableName, string row)
		{
            string res;
            SqlConnection cnn = null;
            try
            {
				// The argument is one or more comma-separated JSON objects without brackets, and
				// each U+001F character in it is first replaced with an apostrophe. Wrapping the
				// text in [ ] makes an array that deserializes to a DataTable; for example
				// {"Id":5,"Name":"A"} becomes a one-row table with columns Id and Name.
				row = "[" + row.Replace("\u001F", "'") + "]";
				var dt = JsonConvert.DeserializeObject<DataTable>(row);
				
				cnn = new SqlConnection(ConnectionString);
				cnn.Open();

				
				var dtSchema = GetDtSchema(cnn, tableName);
				
				var columnsWithoutPk = GetColumnsWithoutPk(dtSchema);
				var columnsPk = GetColumnsPk(dtSchema);
				var columnsWithoutPkUpdate = GetColumnsWithoutPkUpdate(dtSchema);
				var columnsPkWhere = GetColumnsPkWhere(dtSchema);
				
				// Without key columns the WHERE list would be empty; the thrown text is what the
				// caller gets back through the outer catch.
				if (columnsPk.Count == 0)
				{
					cnn.Close();
					throw new Exception("No PrimaryKey!");
				}
				
	            
	            // For a table T with key Id and columns Name and Qty this builds UPDATE T SET Name
	            // = @Name, Qty = @Qty WHERE Id = @Id. Every non-key column is written, so a blank
	            // value in a row sets that column to NULL.
	            var sbSql = new StringBuilder();
	            
	            sbSql.Append("UPDATE " + tableName + " SET ");
	            sbSql.Append(string.Join(", ", columnsWithoutPkUpdate.ToArray()));
	            sbSql.Append(" WHERE ");
	            sbSql.Append(string.Join(" AND ", columnsPkWhere.ToArray()));
	            var sql = sbSql.ToString();
	            
	            var cmd = new SqlCommand(sql, cnn);
	            
				// One typed parameter per schema column is added once and reused for every row;
				// only the values change inside the loop.
				foreach (var columnName in columnsWithoutPk)
				{
					cmd.Parameters.Add(GetParameter(dtSchema, columnName));
				}
				
				foreach (var columnName in columnsPk)
				{
					cmd.Parameters.Add(GetParameter(dtSchema, columnName));
				}
				
				// i counts input rows from 1 for the error report, j keeps the affected-row count
				// of the last successful ExecuteNonQuery, and rowkey describes the current row's
				// key for that report.
				var i = 0;
				var j = 0;
				var rowkey = string.Empty;
				
				var sbErr = new StringBuilder();
				
				foreach (DataRow r in dt.Rows)
				{
					i++;
					rowkey = string.Empty;
					foreach (DataColumn dc in dtSchema.Columns)
					{
						// Any value whose text is empty or whitespace, including a JSON null, is
						// sent as DBNull. Every schema column is read from the row, so a JSON row
						// lacking one throws here, outside the per-row try, and the outer catch
						// returns only that message.
						if (r[dc.ColumnName].ToString().Trim().Length == 0)
						{ cmd.Parameters["@" + dc.ColumnName].Value = DBNull.Value; }
						else
						{	cmd.Parameters["@" + dc.ColumnName].Value = r[dc.ColumnName]; }
						
						// Key columns are joined into text such as Id = 5 AND Line = 2, which
						// identifies the row in an error line.
						if (dtSchema.PrimaryKey.Contains(dc))
						{
							if (rowkey.Length == 0){
								rowkey = string.Format("{0} = {1}", dc.ColumnName, r[dc.ColumnName].ToString());
							}
							else {
								rowkey += " AND " + string.Format("{0} = {1}", dc.ColumnName, r[dc.ColumnName].ToString());
							}
						}
	                    
					}
					
					// A failing row is logged and the loop goes on. For i = 3 and j = 1 the line
					// reads "  3|     1|Id = 5 ERROR: ...", with line breaks in the message turned
					// into spaces. A row that matches nothing raises no exception and is not
					// reported.
					try
					{
						j = cmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						rowkey += " ERROR: " + ex.Message.Replace("\r\n", " ");
						sbErr.AppendLine(string.Format("{0,3}|{1,6}|{2}", i, j, rowkey));
					}
				}

				cnn.Close();
			
				// Empty when every row ran without an exception.
				res = sbErr.ToString();

            }
            catch (Exception ex)
            {
                res = ex.Message;
            }
            finally
            {
                if (cnn != null) cnn.Close();
            }
            return res;
		}
		
		// insert - priradi riadky do tabulky
		public string InsertRow(string ConnectionString, string tableName, string row)
		{
            string res;
            SqlConnection cnn = null;
            try
            {
				// Same input convention as UpdateRow.
				row = "[" + row.Replace("\u001F", "'") + "]";
				var dt = JsonConvert.DeserializeObject<DataTable>(row);
				
				cnn = new SqlConnection(ConnectionString);
				cnn.Open();

				var dtSchema = GetDtSchema(cnn, tableName);
				
				// Identity and read-only columns are left out, so for T with identity Id, Name and
				// Qty the statement is INSERT INTO T (Name, Qty) VALUES (@Name, @Qty).
				var columns = GetColumns(dtSchema);

	            var sbSql = new StringBuilder();
	            
	            sbSql.Append("INSERT INTO " + tableName + " (");
	            sbSql.Append(string.Join(", ", columns.ToArray()));
	            sbSql.Append(") VALUES (");
	            sbSql.Append("@" + string.Join(", @", columns.ToArray()));
	            sbSql.Append(")");
	            var sql = sbSql.ToString();
	            
	            var cmd = new SqlCommand(sql, cnn);
	            
				foreach (var columnName in columns)
				{
					cmd.Parameters.Add(GetParameter(dtSchema, columnName));
				}
				
				var i = 0;
				var j = 0;
				var rowkey = string.Empty;
				
				var sbErr = new StringBuilder();
				
				foreach (DataRow r in dt.Rows)
				{
					i++;
					rowkey = string.Empty;
					foreach (DataColumn dc in dtSchema.Columns)
					{
						// Columns left out of the INSERT have no parameter, so they are skipped
						// before the lookup. As a result an identity key never appears in rowkey,
						// and its error lines carry only the message.
						if (!columns.Contains(dc.ColumnName)) continue;
						if (r[dc.ColumnName].ToString().Trim().Length == 0)
						{ cmd.Parameters["@" + dc.ColumnName].Value = DBNull.Value; }
						else
						{	cmd.Parameters["@" + dc.ColumnName].Value = r[dc.ColumnName]; }
                        
						if (dtSchema.PrimaryKey.Contains(dc))
						{
							if (rowkey.Length == 0){
								rowkey = string.Format("{0} = {1}", dc.ColumnName, r[dc.ColumnName].ToString());
							}
							else {
								rowkey += " AND " + string.Format("{0} = {1}", dc.ColumnName, r[dc.ColumnName].ToString());
							}
						}
					}
					
					try
					{
						j = cmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						rowkey += " ERROR: " + ex.Message.Replace("\r\n", " ");
						sbErr.AppendLine(string.Format("{0,3}|{1,6}|{2}", i, j, rowkey));
					}
				}

				cnn.Close();
				
				res = sbErr.ToString();

            }
            catch (Exception ex)
            {
                res = ex.Message;
            }
            finally
            {
                if (cnn != null) cnn.Close();
            }
            return res;
		}
		
		
		// delete - vymaze riadky z tabulky
		public string DeleteRow(string ConnectionString, string tableName, string row)
		{
            string res;
            SqlConnection cnn = null;
            try
            {

				row = "[" + row.Replace("\u001F", "'") + "]";
				var dt = JsonConvert.DeserializeObject<DataTable>(row);
				
				cnn = new SqlConnection(ConnectionString);
				cnn.Open();
				
				var dtSchema = GetDtSchema(cnn, tableName);
				
				var columnsPk = GetColumnsPk(dtSchema);
				var columnsPkWhere = GetColumnsPkWhere(dtSchema);
				
				if (columnsPk.Count == 0)
				{
					cnn.Close();
					throw new Exception("No PrimaryKey!");
				}
				
	            
	            var sbSql = new StringBuilder();
	            
	            // Only key parameters exist, giving e.g. DELETE FROM T WHERE Id = @Id, so the JSON
	            // rows need only the key columns.
	            sbSql.Append("DELETE FROM " + tableName + " WHERE ");
	            sbSql.Append(string.Join(" AND ", columnsPkWhere.ToArray()));
	            var sql = sbSql.ToString();
	            
	            var cmd = new SqlCommand(sql, cnn);
	            
				foreach (var columnName in columnsPk)
				{
					cmd.Parameters.Add(GetParameter(dtSchema, columnName));
				}
				
				
				var i = 0;
				var j = 0;
				var rowkey = string.Empty;
				
				
				var sbErr = new StringBuilder();
				
				foreach (DataRow r in dt.Rows)
				{
					i++;
					rowkey = string.Empty;
					
					foreach (DataColumn dc in dtSchema.PrimaryKey)
					{
						if (r[dc.ColumnName].ToString().Trim().Length == 0)
						{ cmd.Parameters["@" + dc.ColumnName].Value = DBNull.Value; }
						else
						{	cmd.Parameters["@" + dc.ColumnName].Value = r[dc.ColumnName]; }

						if (rowkey.Length == 0){
							rowkey = string.Format("{0} = {1}", dc.ColumnName, r[dc.ColumnName].ToString());
						}
						else {
							rowkey += " AND " + string.Format("{0} = {1}", dc.ColumnName, r[dc.ColumnName].ToString());
						}
						
					}
					
					try
					{
						j = cmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						rowkey += " ERROR: " + ex.Message.Replace("\r\n", " ");
						sbErr.AppendLine(string.Format("{0,3}|{1,6}|{2}", i, j, rowkey));
					}
				}

				cnn.Close();
			
				res = sbErr.ToString();
		    }
		    catch (Exception ex)
		    {
		        res = ex.Message;
		    }
		    finally
		    {
		        if (cnn != null) cnn.Close();
		    }
			return res;
		}
		//helpers
		private DataTable GetDtSchema (SqlConnection cnn, string tableName)
		{
			//return an empty DataTable with the proper schema of tablename
			
			string strSQL = string.Format("SELECT TOP 1 * FROM {0}", tableName);
			
			var cmd = new SqlCommand();
			
			cmd.CommandText = strSQL;
			cmd.Connection = cnn;
			
			var dt = new DataTable();

			// SchemaOnly returns no rows, so the table stays empty. KeyInfo makes Load fill
			// PrimaryKey and the AutoIncrement and ReadOnly flags that GetColumns and the key
			// helpers read. The table name goes into the SQL text as given.
			dt.Load(cmd.ExecuteReader(CommandBehavior.SchemaOnly | CommandBehavior.KeyInfo));
			
			return dt;
		}
		
		/// <summary>
		/// Used only by InsertRow. The order follows the schema, which fixes the order of both the
		/// column list and the VALUES list.
		/// </summary>
		private List<string> GetColumns(DataTable dt)
		{
			// identity and rowversion columns get their values from the server
			var lst = new List<string>();
			foreach (DataColumn dc in dt.Columns)
			{
				if (!dc.AutoIncrement && !dc.ReadOnly) lst.Add(dc.ColumnName);
			}
			return lst;
		}
		
		/// <summary>
		/// Lists key columns in the order of the table's PrimaryKey array; an empty list is how the
		/// update and delete paths detect a table without a key.
		/// </summary>
		private List<string> GetColumnsPk(DataTable dt)
		{
			var lst = new List<string>();
			foreach (DataColumn dc in dt.PrimaryKey)
			{
				lst.Add(dc.ColumnName);
			}
			return lst;
		}
		
		private List<string> GetColumnsWithoutPk(DataTable dt)
		{
			var lst = new List<string>();
			foreach (DataColumn dc in dt.Columns)
			{
				if (!dt.PrimaryKey.Contains(dc))
				{
					lst.Add(dc.ColumnName);
				}
			}
			return lst;
		}
		
		private List<string> GetColumnsWithoutPkUpdate(DataTable dt)
		{
			var lst = new List<string>();
			foreach (DataColumn dc in dt.Columns)
			{
				if (!dt.PrimaryKey.Contains(dc))
				{
					lst.Add(string.Format("{0} = @{0}", dc.ColumnName));
				}
			}
			return lst;
		}
		
		private List<string> GetColumnsPkWhere(DataTable dt)
		{
			var lst = new List<string>();
			foreach (DataColumn dc in dt.PrimaryKey)
			{
				lst.Add(string.Format("{0} = @{0}", dc.ColumnName));
			}
			return lst;
		}
		

		/// <summary>
		/// Parameter names are @ plus the column name, which is how the row loops find them again;
		/// the type comes from the schema column's .NET type.
		/// </summary>
		private SqlParameter GetParameter(DataTable dt, string columnName)
		{
			var paramName = "@" + columnName;
			SqlDbType paramType = GetDBType(dt.Columns[columnName].DataType);

			return new SqlParameter(paramName, paramType);
		}
		
		/// <summary>
		/// Maps a .NET type to SqlDbType by parsing the type's Name as a DbType member and reading
		/// the parameter's SqlDbType back: Int32 gives DbType.Int32 and SqlDbType.Int, and String
		/// gives NVarChar.
		/// </summary>
		private SqlDbType GetDBType(System.Type theType)
		{
		    var parameter = new SqlParameter();
		    var tc = TypeDescriptor.GetConverter(parameter.DbType);
		    if (tc.CanConvertFrom(theType))
		    {
		        parameter.DbType = (DbType)tc.ConvertFrom(theType.Name);
		    }
		    else
		    {
		        // A name that is not a DbType member throws. Here byte[] is mapped to Binary, read
		        // back as VarBinary, and any other unmatched type keeps the new parameter's
		        // default.
		        try
		        {
		            parameter.DbType = (DbType)tc.ConvertFrom(theType.Name);
		        }
		        catch (Exception)
		        {
		            // Byte[] names no DbType
		            if (theType == typeof(byte[])) parameter.DbType = DbType.Binary;
		        }
		    }
		    return parameter.SqlDbType;
		}
	}
}
