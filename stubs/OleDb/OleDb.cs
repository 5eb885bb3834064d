/*
 * Stand-in for System.Data.OleDb, which Mono does not implement: only the members that the web
 * services call, each handing its work on to SQLite (Mono.Data.Sqlite). The connection string's
 * Data Source names the SQLite file; a backslash in it is read as a path separator.
 * Compiled into the service assemblies, where these types win over System.Data's (CS0436).
 */
using System.Data;
using System.Data.Common;
using Mono.Data.Sqlite;

namespace System.Data.OleDb
{
	public class OleDbConnection
	{
		internal readonly SqliteConnection inner;

		public OleDbConnection(string connectionString)
		{
			DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
			builder.ConnectionString = connectionString;
			string path = ((string)builder["Data Source"]).Replace('\\', '/');
			inner = new SqliteConnection("Data Source=" + path);
		}

		public OleDbCommand CreateCommand()
		{
			return new OleDbCommand(null, this);
		}

		public void Open()
		{
			inner.Open();
		}

		public void Close()
		{
			inner.Close();
		}
	}

	public class OleDbCommand
	{
		internal readonly SqliteCommand inner = new SqliteCommand();
		OleDbConnection connection;

		public OleDbCommand(string commandText, OleDbConnection connection)
		{
			CommandText = commandText;
			Connection = connection;
		}

		public string CommandText
		{
			get { return inner.CommandText; }
			set { inner.CommandText = value; }
		}

		public OleDbConnection Connection
		{
			get { return connection; }
			set
			{
				connection = value;
				inner.Connection = value == null ? null : value.inner;
			}
		}

		public OleDbDataReader ExecuteReader(CommandBehavior behavior)
		{
			return new OleDbDataReader(inner.ExecuteReader(behavior));
		}
	}

	public class OleDbDataReader
	{
		readonly SqliteDataReader inner;

		internal OleDbDataReader(SqliteDataReader inner)
		{
			this.inner = inner;
		}

		public bool Read()
		{
			return inner.Read();
		}

		public int GetInt32(int ordinal)
		{
			return inner.GetInt32(ordinal);
		}

		public short GetInt16(int ordinal)
		{
			return inner.GetInt16(ordinal);
		}

		public void Close()
		{
			inner.Close();
		}
	}

	public class OleDbDataAdapter
	{
		internal readonly SqliteDataAdapter inner;

		public OleDbDataAdapter(OleDbCommand selectCommand)
		{
			inner = new SqliteDataAdapter(selectCommand.inner);
		}

		public int Fill(DataSet dataSet, string srcTable)
		{
			return inner.Fill(dataSet, srcTable);
		}

		public int Update(DataSet dataSet, string srcTable)
		{
			return inner.Update(dataSet, srcTable);
		}
	}

	public class OleDbCommandBuilder
	{
		readonly SqliteCommandBuilder inner;

		public OleDbCommandBuilder(OleDbDataAdapter adapter)
		{
			inner = new SqliteCommandBuilder(adapter.inner);
		}
	}
}
