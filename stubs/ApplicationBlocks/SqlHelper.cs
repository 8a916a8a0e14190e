// Stand-in for Microsoft.ApplicationBlocks.Data, which no package registry serves: only the
// SqlHelper members that the data provider calls, run through SqlClient.
using System.Data;
using System.Data.SqlClient;

namespace Microsoft.ApplicationBlocks.Data {
  public sealed class SqlHelper {
    public static int ExecuteNonQuery(SqlTransaction transaction, CommandType commandType, string commandText) {
      return new SqlCommand(commandText, transaction.Connection, transaction) { CommandType = commandType }.ExecuteNonQuery();
    }

    public static int ExecuteNonQuery(string connectionString, CommandType commandType, string commandText) {
      using (SqlConnection connection = new SqlConnection(connectionString)) {
        connection.Open();
        return new SqlCommand(commandText, connection) { CommandType = commandType }.ExecuteNonQuery();
      }
    }

    public static int ExecuteNonQuery(string connectionString, string spName, params object[] parameterValues) {
      using (SqlConnection connection = new SqlConnection(connectionString)) {
        connection.Open();
        return StoredProcedure(connection, spName, parameterValues).ExecuteNonQuery();
      }
    }

    public static SqlDataReader ExecuteReader(string connectionString, string spName, params object[] parameterValues) {
      SqlConnection connection = new SqlConnection(connectionString);
      try {
        connection.Open();
        return StoredProcedure(connection, spName, parameterValues).ExecuteReader(CommandBehavior.CloseConnection);
      } catch {
        connection.Close();
        throw;
      }
    }

    static SqlCommand StoredProcedure(SqlConnection connection, string spName, object[] parameterValues) {
      SqlCommand command = new SqlCommand(spName, connection) { CommandType = CommandType.StoredProcedure };
      // Values go in unnamed and in the given order, and null stays null; Microsoft's SqlHelper
      // instead takes the parameter names from the procedure and turns null into DBNull.
      foreach (object value in parameterValues) command.Parameters.Add(new SqlParameter { Value = value });
      return command;
    }
  }
}
