/*
 * Builds an unopened SqlConnection from the "SyriVoDSN" app setting; callers open and close it.
 */
namespace SyriVo.Components
{
	using System.Data.SqlClient;
	using System.Configuration;

	public class DBFunctions
	{
		public DBFunctions()
		{
		}

		public static SqlConnection GetDataConnection()
		{
			string strConnection = ConfigurationSettings.AppSettings["SyriVoDSN"];
			return new SqlConnection(strConnection);
		}
	}
}
