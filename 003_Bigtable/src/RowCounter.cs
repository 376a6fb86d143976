/*
 * Counts a SQL Server table's rows by reading each row through a data reader, then prints the
 * total or any error message.
 */
using System;
using System.Data.SqlClient;

namespace Bigtable
{
	class RowCounter
	{

		[STAThread]
		static void Main(string[] args)
		{
			SqlConnection conn = new SqlConnection ("server=.;integrated security=sspi;database=pubs");
			SqlCommand cmd = new SqlCommand ("select * from bigtable", conn);
			try {
				conn.Open();
				SqlDataReader rdr = cmd.ExecuteReader ();
				
				int i = 0;
				// Each Read advances one row and returns false past the last, so i ends equal to
				// the row count.
				while (rdr.Read ())
					i++;

				Console.WriteLine ("number of rows = {0}", i);
				rdr.Close ();
			} catch (Exception e) {
				Console.WriteLine (e.Message);
			} finally {
				cmd.Dispose ();
				conn.Dispose();
			}
		}
	}
}
