using System.Data.SqlClient;
using System.Diagnostics;
using Xunit;

// 003's program, run under Mono as a user runs it, against the SQL Server stand-in.
public class RowCounterTests
{
	const string Pubs = "server=.;database=pubs;user id=tests;password=tests";

	static string RunRowCounter()
	{
		var start = new ProcessStartInfo("mono", "Bigtable.exe") { UseShellExecute = false, RedirectStandardOutput = true };
		// Gives the child process the NTLM credentials file that gss-ntlmssp reads, so the
		// program's integrated-security login can complete. The path is relative to the test's
		// working directory.
		start.EnvironmentVariables["NTLM_USER_FILE"] = "../../../../../stubs/SqlServer/ntlm-users";
		using (var program = Process.Start(start))
		{
			var output = program.StandardOutput.ReadToEnd().Trim();
			program.WaitForExit();
			return output;
		}
	}

	static object Run(string sql, params SqlParameter[] parameters)
	{
		using (var connection = new SqlConnection(Pubs))
		using (var command = new SqlCommand(sql, connection))
		{
			command.Parameters.AddRange(parameters);
			connection.Open();
			return command.ExecuteScalar();
		}
	}

	[Fact]
	public void PrintsTheNumberOfRowsInBigtable()
	{
		Run("insert into bigtable (name) select @name from generate_series(1, @rows)", new SqlParameter("@name", "row"), new SqlParameter("@rows", 2500));
		// The expected count is read back after the insert, so rows left by earlier runs are
		// counted on both sides.
		Assert.Equal("number of rows = " + Run("select count(*) from bigtable"), RunRowCounter());
	}

	[Fact]
	public void PrintsTheServersMessageWhenBigtableIsMissing()
	{
		Run("alter table bigtable rename to bigtable_away");
		try
		{
			Assert.StartsWith("relation \"bigtable\" does not exist", RunRowCounter());
		}
		finally
		{
			// Restored in finally, so later tests find bigtable even when the assertion fails.
			Run("alter table bigtable_away rename to bigtable");
		}
	}
}
