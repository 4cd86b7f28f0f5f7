/*
 * Runs DALHelper.ExecuteDataReader against a live database with a text query, a stored procedure
 * inside a transaction, and two failing requests. Each test builds its request through Request and
 * passes it by reference. It checks HasErrors before using the reader and passes the recorded
 * message as the assertion text, so a connection or query failure shows its cause. CountRows reads
 * a reader to the end and then disposes it.
 */
using System.Data;
using NUnit.Framework;
using Framework.DataAccess;
//----------------------------------------------------------------
namespace Framework.Tests
{
    //----------------------------------------------------------------
    // Runs against the Movies fixture (Movies.sql) that the test command loads into MariaDB.
    [TestFixture]
    public class DALHelperTests
    {
        //----------------------------------------------------------------
        static DALRequest Request(string query, QueryType queryType)
        {
            // CSName stays empty, so the configuration entry named "ConnectionString" is used.
            return new DALRequest { Query = query, QueryType = queryType, DatabaseType = DBType.MSSQL };
        }
        //----------------------------------------------------------------
        static int CountRows(IDataReader reader)
        {
            int rows = 0;
            // Disposing the reader also closes its connection, because the reader was opened with
            // CloseConnection.
            using (reader)
                while (reader.Read())
                    rows++;
            return rows;
        }
        //----------------------------------------------------------------
        [Test]
        public void TextQueryReturnsTheRows()
        {
            DALRequest request = Request("SELECT Title FROM Movies ORDER BY MovieID", QueryType.Text);
            IDataReader reader = DALHelper.ExecuteDataReader(ref request);

            Assert.IsFalse(request.HasErrors, request.RaisedExceptions.Message);
            // This reads the first row, so CountRows counts only the rows after it; the query must
            // return three rows for the count of 2 to hold.
            Assert.IsTrue(reader.Read());
            Assert.AreEqual("Metropolis", reader.GetString(0));
            Assert.AreEqual(2, CountRows(reader));
        }
        //----------------------------------------------------------------
        [Test]
        public void StoredProcedureRunsInATransaction()
        {
            DALRequest request = Request("GetMoviesBefore1950", QueryType.StoredProcedure);
            // This names the same entry that an empty CSName falls back to, so the lookup is made
            // by an explicit name.
            request.CSName = "ConnectionString";
            request.IsTransactional = true;
            IDataReader reader = DALHelper.ExecuteDataReader(ref request);

            Assert.IsFalse(request.HasErrors, request.RaisedExceptions.Message);
            // Nothing has been read yet, so the procedure must return exactly two rows.
            Assert.AreEqual(2, CountRows(reader));
        }
        //----------------------------------------------------------------
        [Test]
        public void FailuresAreRecordedOnTheRequest()
        {
            DALRequest misspelt = Request("SELECT * FROM Moviez", QueryType.Text);
            Assert.IsNull(DALHelper.ExecuteDataReader(ref misspelt));
            Assert.IsTrue(misspelt.HasErrors);
            // The query fails at the database, and the test expects the provider's error message
            // to name the unknown table.
            StringAssert.Contains("Moviez", misspelt.RaisedExceptions.Message);

            DALRequest unknown = Request("SELECT * FROM Movies", QueryType.Text);
            unknown.CSName = "NoSuchEntry";
            // This request fails at the configuration lookup before any connection exists, and the
            // recorded message quotes the missing name.
            Assert.IsNull(DALHelper.ExecuteDataReader(ref unknown));
            Assert.IsTrue(unknown.HasErrors);
            StringAssert.Contains("NoSuchEntry", unknown.RaisedExceptions.Message);
        }
    }
    //----------------------------------------------------------------
}
