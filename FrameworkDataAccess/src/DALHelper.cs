/*
 * Opens a connection from a named configuration entry, runs the request's query on it and returns
 * a reader that the caller must dispose to release the connection. Every failure, from a missing
 * entry to a failing query, is caught and stored on the request through HasErrors and
 * RaisedExceptions, and the caller sees null instead of a thrown exception.
 */
using System;
using System.Configuration;
using System.Data;
using System.Data.Common;
//----------------------------------------------------------------
namespace Framework.DataAccess
{
    //----------------------------------------------------------------
    public static class DALHelper
    {
        //----------------------------------------------------------------
        /// <summary>
        /// Runs the request's query and returns an open reader over its result; closing the reader
        /// closes the connection. A failure is recorded on the request and null is returned.
        /// </summary>
        public static IDataReader ExecuteDataReader(ref DALRequest request)
        {
            // Declared outside the try so that the catch can close a connection that was opened
            // before the failure; it is still null if the failure happens earlier.
            DbConnection connection = null;
            try
            {
                string name = string.IsNullOrEmpty(request.CSName) ? "ConnectionString" : request.CSName;
                ConnectionStringSettings settings = ConfigurationManager.ConnectionStrings[name];
                if (settings == null)
                    throw new ConfigurationErrorsException("No connection string is named '" + name + "'.");

                // The entry's providerName wins; without one, the database type names its own.
                string provider = settings.ProviderName;
                // The fallback is used only when the entry has no providerName; for any other
                // database type the empty name goes to GetFactory unchanged.
                if (string.IsNullOrEmpty(provider) && request.DatabaseType == DBType.MSSQL)
                    provider = "System.Data.SqlClient";
                DbProviderFactory factory = DbProviderFactories.GetFactory(provider);
                connection = factory.CreateConnection();
                connection.ConnectionString = settings.ConnectionString;
                connection.Open();

                DbCommand command = connection.CreateCommand();
                command.CommandText = request.Query;
                // The cast works because each QueryType member carries the matching CommandType
                // value.
                command.CommandType = (CommandType)request.QueryType;
                if (request.IsTransactional)
                    command.Transaction = connection.BeginTransaction();
                // With CloseConnection, the connection stays open after this method returns and is
                // closed when the reader closes.
                return command.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch (Exception ex)
            {
                if (connection != null)
                    connection.Close();
                request.HasErrors = true;
                request.RaisedExceptions = ex;
                return null;
            }
        }
    }
    //----------------------------------------------------------------
}
