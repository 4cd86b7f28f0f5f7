/*
 * NUnit tests that run a text query through DALHelper.ExecuteDataReader and check that the request
 * reports no errors. SetUp builds a fresh DALRequest before each test, the test hands it to the
 * helper by reference, and TearDown drops it afterwards.
 */
using NUnit.Framework;
using Framework.DataAccess;
//----------------------------------------------------------------
namespace Framework.Tests
{
    //----------------------------------------------------------------
    [TestFixture]
    public class DALTestBed
    {
        //----------------------------------------------------------------
        DALRequest DALReq;
        //----------------------------------------------------------------
        public DALTestBed()
        {
            // SetUp replaces this instance before every test runs.
            DALReq = new DALRequest();
        }
        //----------------------------------------------------------------
        [SetUp]
        public void TestSetUp()
        {
            DALReq = new DALRequest();

            DALReq.CSName = "ConnectionString";
            DALReq.CSName = string.Empty;
            DALReq.IsTransactional = false;
            DALReq.Query = "SELECT * FROM Movies";
            DALReq.QueryType = QueryType.Text;
            DALReq.DatabaseType = DBType.MSSQL;
        }
        //----------------------------------------------------------------
        [Test]
        public void ExecuteDataReaderRunsTheQuery()
        {
            // Because it is passed by ref, the helper may swap the instance, so the assertion
            // reads whatever DALReq holds after the call.
            DALHelper.ExecuteDataReader(ref DALReq);

            Assert.IsTrue(!DALReq.HasErrors, 
                DALReq.RaisedExceptions.Message);
        }
        //----------------------------------------------------------------
        [TearDown]
        public void TestTrearDown()
        {
            // The next test's SetUp builds a new request.
            DALReq = null;
        }
    }
    //----------------------------------------------------------------
}
//----------------------------------------------------------------
