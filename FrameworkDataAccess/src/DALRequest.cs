using System;
using System.Data;
//----------------------------------------------------------------
namespace Framework.DataAccess
{
    //----------------------------------------------------------------
    public enum QueryType
    {
        Text = CommandType.Text,
        StoredProcedure = CommandType.StoredProcedure
    }
    //----------------------------------------------------------------
    public enum DBType
    {
        MSSQL
    }
    //----------------------------------------------------------------
    /// <summary>
    /// What to run and where, and what went wrong while running it. An empty CSName means the
    /// connection string entry named "ConnectionString".
    /// </summary>
    public class DALRequest
    {
        public string CSName { get; set; } = string.Empty;
        public bool IsTransactional { get; set; }
        public string Query { get; set; }
        public QueryType QueryType { get; set; } = QueryType.Text;
        public DBType DatabaseType { get; set; } = DBType.MSSQL;
        public bool HasErrors { get; set; }
        /// <summary>Never null: its Message is empty until an error is recorded.</summary>
        public Exception RaisedExceptions { get; set; } = new Exception(string.Empty);
    }
    //----------------------------------------------------------------
}
