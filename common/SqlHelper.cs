// SqlHelper: the data-access helpers over System.Data.SqlClient that every C# part calls.
using System;
using System.Data;
using System.Data.SqlClient;

/// <summary>
/// Every public method here goes through Run. A connection the caller passes in open stays open,
/// and one passed in closed is opened only for that call. The caller keeps ownership of the
/// connection object in every overload except the connection-string one.
/// </summary>
public static class SqlHelper
{
    // Runs the work on an open connection; a connection that was closed is closed again afterwards.
    private static T Run<T>(SqlConnection connection, Func<T> work)
    {
        // Checked before any work. When the caller passes an open connection, as each transaction
        // overload does through transaction.Connection, nothing here opens or closes it, so its
        // session and transaction survive.
        bool mustClose = connection.State != ConnectionState.Open;
        if (mustClose) connection.Open();
        // The finally runs on both success and exception, so a failing command still returns a
        // connection that was closed to its closed state.
        try { return work(); }
        finally { if (mustClose) connection.Close(); }
    }

    private static SqlCommand CreateCommand(SqlConnection connection, SqlTransaction transaction, CommandType commandType, string commandText, SqlParameter[] commandParameters)
    {
        // The transaction is attached here. With a null transaction the command runs outside any
        // transaction.
        var command = new SqlCommand(commandText, connection, transaction) { CommandType = commandType };
        if (commandParameters != null)
            foreach (var p in commandParameters)
            {
                // Null entries in the params array are skipped, so callers may leave optional
                // slots null.
                if (p == null) continue;
                // SqlClient treats a parameter whose Value is null as not supplied, so input
                // values are turned into DBNull.Value to send SQL NULL. Output and return-value
                // parameters are left untouched.
                if ((p.Direction == ParameterDirection.Input || p.Direction == ParameterDirection.InputOutput) && p.Value == null) p.Value = DBNull.Value;
                command.Parameters.Add(p);
            }
        return command;
    }

    // Runs the work on a command built from the text and parameters; the parameters are released afterwards.
    private static T Execute<T>(SqlConnection connection, SqlTransaction transaction, CommandType commandType, string commandText, SqlParameter[] commandParameters, Func<SqlCommand, T> work)
    {
        return Run(connection, () =>
        {
            using (var command = CreateCommand(connection, transaction, commandType, commandText, commandParameters))
            {
                T result = work(command);
                // Clearing detaches the parameters from this command, because a SqlParameter
                // already in one command's collection can't be added to another. The same array
                // can then be passed to a later call, and the parameter objects still hold their
                // values.
                command.Parameters.Clear();
                return result;
            }
        });
    }

    private static DataSet Fill(SqlConnection connection, SqlTransaction transaction, CommandType commandType, string commandText, SqlParameter[] commandParameters, string tableName = null)
    {
        return Execute(connection, transaction, commandType, commandText, commandParameters, command =>
        {
            using (var adapter = new SqlDataAdapter(command))
            {
                var ds = new DataSet();
                // Without a table name the adapter names the result tables Table, Table1 and so
                // on. With one, the first result table takes that name.
                if (tableName == null) adapter.Fill(ds); else adapter.Fill(ds, tableName);
                return ds;
            }
        });
    }

    public static DataSet ExecuteDataset(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
    {
        // The only overload that owns its connection. It is created closed, so Run opens and
        // closes it, and the using disposes it.
        using (var connection = new SqlConnection(connectionString))
            return Fill(connection, null, commandType, commandText, commandParameters);
    }

    public static DataSet ExecuteDataset(SqlConnection connection, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        => Fill(connection, null, commandType, commandText, commandParameters);

    public static DataSet ExecuteDataset(SqlTransaction transaction, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        => Fill(transaction.Connection, transaction, commandType, commandText, commandParameters);

    /// <summary>
    /// These two overloads run plain SQL without parameters. The table name given here is the one
    /// the UpdateDataSet overloads look up through TableOf.
    /// </summary>
    public static DataSet ExecuteDataset(SqlConnection connection, string sql, string tableName)
        => Fill(connection, null, CommandType.Text, sql, null, tableName);

    public static DataSet ExecuteDataset(SqlTransaction transaction, string sql, string tableName)
        => Fill(transaction.Connection, transaction, CommandType.Text, sql, null, tableName);

    /// <summary>
    /// Returns the rows-affected count that ExecuteNonQuery reports.
    /// </summary>
    private static int NonQuery(SqlConnection connection, SqlTransaction transaction, CommandType commandType, string commandText, SqlParameter[] commandParameters)
        => Execute(connection, transaction, commandType, commandText, commandParameters, command => command.ExecuteNonQuery());

    public static int ExecuteNonQuery(SqlConnection connection, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        => NonQuery(connection, null, commandType, commandText, commandParameters);

    public static int ExecuteNonQuery(SqlTransaction transaction, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        => NonQuery(transaction.Connection, transaction, commandType, commandText, commandParameters);

    /// <summary>
    /// ExecuteScalar gives the first column of the first row, or null when the result has no rows.
    /// </summary>
    private static object Scalar(SqlConnection connection, SqlTransaction transaction, CommandType commandType, string commandText, SqlParameter[] commandParameters)
        => Execute(connection, transaction, commandType, commandText, commandParameters, command => command.ExecuteScalar());

    public static object ExecuteScalar(SqlConnection connection, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        => Scalar(connection, null, commandType, commandText, commandParameters);

    public static object ExecuteScalar(SqlTransaction transaction, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        => Scalar(transaction.Connection, transaction, commandType, commandText, commandParameters);

    // Writes the added, changed and deleted rows of the table back to the table of the select,
    // with commands built by SqlCommandBuilder from the select's key information. With getID, each
    // inserted row receives its new identity, and the last one is returned (else the row count).
    private static int Update(string selectSql, DataTable table, SqlConnection connection, SqlTransaction transaction, bool getID)
    {
        return Run(connection, () =>
        {
            // The select is used only for its schema. SqlCommandBuilder derives the INSERT, UPDATE
            // and DELETE commands from it, which needs the select to return the table's key or a
            // unique column.
            using (var select = new SqlCommand(selectSql, connection, transaction))
            using (var adapter = new SqlDataAdapter(select))
            using (var builder = new SqlCommandBuilder(adapter))
            {
                // Captured by the RowUpdated handler below, so it ends holding the identity of the
                // most recent successful insert.
                int lastID = 0;
                if (getID)
                {
                    var schema = new DataTable();
                    // FillSchema reads column metadata from the select without loading rows. That
                    // metadata is what tells which column is the identity.
                    adapter.FillSchema(schema, SchemaType.Source);
                    DataColumn idColumn = null;
                    // If several columns are auto-increment, the last one wins. With none, the
                    // first primary-key column is used instead.
                    foreach (DataColumn c in schema.Columns) if (c.AutoIncrement) idColumn = c;
                    if (idColumn == null && schema.PrimaryKey.Length > 0) idColumn = schema.PrimaryKey[0];
                    adapter.RowUpdated += (sender, e) =>
                    {
                        // Only inserts that succeeded are handled. Updates, deletes, failed rows
                        // and tables with neither identity nor key leave lastID unchanged.
                        if (e.StatementType != StatementType.Insert || e.Status != UpdateStatus.Continue || idColumn == null) return;
                        // @@IDENTITY is scoped to the session, so the query runs on the same
                        // connection. It carries the same transaction because SqlClient refuses a
                        // command on a connection with a pending transaction unless the command is
                        // given it.
                        using (var identity = new SqlCommand("SELECT @@IDENTITY", connection, transaction))
                        {
                            object id = identity.ExecuteScalar();
                            if (id == null || id == DBNull.Value) return;
                            lastID = Convert.ToInt32(id);
                            // Writes the new identity back into the caller's DataRow, so the
                            // caller sees the generated key, but only when its table has that
                            // column.
                            if (e.Row.Table.Columns.Contains(idColumn.ColumnName)) e.Row[idColumn.ColumnName] = id;
                        }
                    };
                }
                // Update runs the commands in row order. For example, three new rows receiving
                // identities 41, 42 and 43 leave lastID at 43.
                int rows = adapter.Update(table);
                // Returns the last identity when one was found, else the number of rows written. A
                // GetID caller therefore gets the row count when no identity came back.
                return getID && lastID > 0 ? lastID : rows;
            }
        });
    }

    /// <summary>
    /// Falls back to the first table when the name is null or not in the set, so an unknown name
    /// writes the first table.
    /// </summary>
    private static DataTable TableOf(DataSet ds, string tableName)
        => tableName != null && ds.Tables.Contains(tableName) ? ds.Tables[tableName] : ds.Tables[0];

    /// <summary>
    /// These two overloads take no table name and always write the first table.
    /// </summary>
    public static int UpdateDataSet(string selectSql, DataSet ds, SqlConnection connection)
        => Update(selectSql, ds.Tables[0], connection, null, false);

    public static int UpdateDataSet(string selectSql, DataSet ds, SqlTransaction transaction)
        => Update(selectSql, ds.Tables[0], transaction.Connection, transaction, false);

    public static int UpdateDataSet(string selectSql, string tableName, DataSet ds, SqlConnection connection)
        => Update(selectSql, TableOf(ds, tableName), connection, null, false);

    public static int UpdateDataSet(string selectSql, string tableName, DataSet ds, SqlTransaction transaction)
        => Update(selectSql, TableOf(ds, tableName), transaction.Connection, transaction, false);

    /// <summary>
    /// Same as UpdateDataSet with a lower-case s in the name. Both spellings reach the same code.
    /// </summary>
    public static int UpdateDataset(string selectSql, string tableName, DataSet ds, SqlConnection connection)
        => UpdateDataSet(selectSql, tableName, ds, connection);

    public static int UpdateDataset(string selectSql, string tableName, DataSet ds, SqlTransaction transaction)
        => UpdateDataSet(selectSql, tableName, ds, transaction);

    /// <summary>
    /// Identity retrieval is offered only with a transaction, so the identity query shares the
    /// insert's transaction.
    /// </summary>
    public static int UpdateDataSetGetID(string selectSql, string tableName, DataSet ds, SqlTransaction transaction)
        => Update(selectSql, TableOf(ds, tableName), transaction.Connection, transaction, true);

    public static int UpdateDatasetGetID(string selectSql, string tableName, DataSet ds, SqlTransaction transaction)
        => UpdateDataSetGetID(selectSql, tableName, ds, transaction);
}
