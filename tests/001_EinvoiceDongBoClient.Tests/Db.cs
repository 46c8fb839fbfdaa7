using System.Data.SqlClient;
using TestSupport;

namespace EinvoiceDongBoClient.Tests
{
    /// <summary>
    /// One SQL Server stand-in for the test class, and a fresh local database for each test.
    /// </summary>
    public sealed class StandInFixture : System.IDisposable
    {
        public readonly SqlStandIn Sql = SqlStandIn.Start();
        private int count;

        public string NewLocalDatabase()
        {
            return Sql.CreateDatabase("LOCALDB" + (++count), "local");
        }

        public void Dispose()
        {
            Sql.Dispose();
        }
    }

    internal static class Db
    {
        /// <summary>Runs SQL whose values are passed as @p0, @p1, ...; returns the first value read, if any.</summary>
        public static object Exec(string connectionString, string sql, params object[] values)
        {
            using (var connection = new SqlConnection(connectionString))
            using (var command = new SqlCommand(sql, connection))
            {
                for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
                connection.Open();
                return command.ExecuteScalar();
            }
        }
    }
}
