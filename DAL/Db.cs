using Npgsql;
using System;

namespace DAL
{
  internal static class Db
  {
    // The environment variable IXMENEX_DB, else the local server.
    private static string ConnectionString =>
      Environment.GetEnvironmentVariable("IXMENEX_DB") ?? "Host=localhost;Username=postgres;Password=postgres;Database=ixmenex";

    // Runs the SQL, its values given as name, value pairs; returns the first row's first value, or null.
    internal static object Execute(string sql, params object[] parameters)
    {
      using (var connection = new NpgsqlConnection(ConnectionString))
      {
        connection.Open();
        var command = new NpgsqlCommand(sql, connection);
        for (int i = 0; i < parameters.Length; i += 2)
          command.Parameters.AddWithValue((string)parameters[i], parameters[i + 1]);
        return command.ExecuteScalar();
      }
    }
  }
}
