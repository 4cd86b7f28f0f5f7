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
            DALReq = new DALRequest();
        }
        //----------------------------------------------------------------
        [SetUp]
        public void TestSetUp()
        {
            // A new request is built before every test, so settings or errors from one test never
            // carry into the next. This replaces the instance made in the constructor.
            DALReq = new DALRequest();
            DALRequest tmpReq = DALReq;

            tmpReq.CSName = "ConnectionString";
            tmpReq.CSName = string.Empty;
            tmpReq.IsTransactional = false;
            tmpReq.Query = "SELECT * FROM Movies";
            tmpReq.QueryType = QueryType.Text;
            tmpReq.DatabaseType = DBType.MSSQL;

            // This clears only the local alias, and DALReq still holds the configured request.
            tmpReq = null;
        }
        //----------------------------------------------------------------
        [Test]
        public void aTest()
        {
            // The request is passed by ref, so DALReq may refer to a different object after the
            // call, and the check below reads whatever it then holds.
            DALHelper.ExecuteDataReader(ref DALReq);

            Assert.IsTrue(!DALReq.HasErrors, 
                DALReq.RaisedExceptions.Message);
        }
        //----------------------------------------------------------------
        [TearDown]
        public void TestTrearDown()
        {
            DALReq = null;
        }
    }
    //----------------------------------------------------------------
}
//----------------------------------------------------------------
