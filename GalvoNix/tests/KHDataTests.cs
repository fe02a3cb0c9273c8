using System;
using System.Data;
using System.Data.OleDb;
using Xunit;

namespace GalvoNix.Tests
{
    public class KHDataTests : IDisposable
    {
        private const string Database = "kh_galvonix_tests";

        public KHDataTests()
        {
            Evlavel.CreateDatabase(Database);
            Evlavel.InstallConsole(Evlavel.SamIni(Database));
        }

        public void Dispose()
        {
            Evlavel.RemoveConsole();
        }

        [Fact]
        public void ConnectsWithTheEncryptedUserOfSamIni()
        {
            using (KHData oData = new KHData())
            {
                Assert.Equal(0, oData.KHErrorCode());
                Assert.Equal("127.0.0.1", oData.EvlavelServer());
                Assert.Equal(Database, oData.GalvoNixbase());
                Assert.Equal(ConnectionState.Open, oData.EvlavelConnection().State);
                Assert.True(oData.GetSQLTable("SELECT current_user AS name"));
                Assert.Equal("khuser", oData.RowItemString("name"));
            }
        }

        [Fact]
        public void ReadsRowsOfAQuery()
        {
            using (KHData oData = new KHData())
            {
                Assert.True(oData.GetSQLTable("SELECT * FROM (VALUES (1, timestamp '2024-05-06 07:08:09.123', 'a'), (2, NULL, NULL), (3, NULL, 'c')) AS t(n, d, s) ORDER BY n"));
                Assert.True(oData.ReadFirst());
                Assert.Equal("1", oData.RowItemString("n"));
                Assert.Equal("20240506070809123", oData.RowItemString("d"));
                Assert.True((bool)oData.ReadNext());
                Assert.Equal("", oData.RowItemString("d"));
                Assert.Equal("", oData.RowItemString("s"));
                Assert.True((bool)oData.ReadNext());
                Assert.Equal("c", oData.RowItemString("s"));
                Assert.False((bool)oData.ReadNext());
                Assert.Equal("", oData.RowItemString("s"));
            }
        }

        [Fact]
        public void RunsACommand()
        {
            using (KHData oData = new KHData())
            {
                Assert.True(oData.RunSQLCommand("CREATE TEMP TABLE notes (n int); INSERT INTO notes VALUES (7)"));
                Assert.True(oData.GetSQLTable("SELECT n FROM notes"));
                Assert.Equal("7", oData.RowItemString("n"));
            }
        }

        [Fact]
        public void FillsADataSetFromAProcedureWithParameters()
        {
            using (KHData oData = new KHData())
            {
                oData.RunSQLCommand("CREATE OR REPLACE FUNCTION dbo.ky_TestPairs(a int, b varchar) RETURNS TABLE (n int, s varchar) AS $$ SELECT a + g, b || g FROM generate_series(1, 2) g $$ LANGUAGE sql");
                OleDbParameter[] oParameters =
                {
                    new OleDbParameter("A", OleDbType.Integer) { Value = 10 },
                    new OleDbParameter("B", OleDbType.VarChar, 10) { Value = "x" }
                };
                DataSet oDataSet = oData.FillDataSet("[dbo].[ky_TestPairs]", oParameters, true);
                Assert.Equal(2, oDataSet.Tables[0].Rows.Count);
                Assert.Equal(12, oDataSet.Tables[0].Rows[1]["n"]);
                Assert.Equal("x2", oDataSet.Tables[0].Rows[1]["s"]);
            }
        }

        [Fact]
        public void AProcedureThatFailsIsKeptOrThrownAsAsked()
        {
            using (KHData oData = new KHData())
            {
                Assert.Null(oData.FillDataSetWithoutTransaction("[dbo].[ky_Missing]", new OleDbParameter[0], true));
                Assert.Equal((int)KHData.KHErrorCodes.DataError, oData.KHErrorCode());
                Assert.Single(oData.ExceptionList());
                Assert.ThrowsAny<Exception>(() => oData.ExecuteNonQuery("[dbo].[ky_Missing]", new OleDbParameter[0], false));
            }
        }

        [Fact]
        public void WithoutAConsoleTheCodeIsThree()
        {
            Evlavel.RemoveConsole();
            using (KHData oData = new KHData())
            {
                Assert.Equal(3, oData.KHErrorCode());
                Assert.Equal("Cannot locate Console", oData.KHError());
            }
        }

        [Fact]
        public void ASamIniWithoutServerBuildsNoConnection()
        {
            Evlavel.InstallConsole("[database]\ndatabase=" + Database + "\n");
            using (KHData oData = new KHData())
            {
                Assert.Equal((int)KHData.KHErrorCodes.NoConnectionInfo, oData.KHErrorCode());
                Assert.Contains("Read was not successful", oData.KHError());
                Assert.Null(oData.EvlavelConnection());
            }
        }

        [Fact]
        public void AServerThatRefusesIsAConnectionFailure()
        {
            Evlavel.InstallConsole(Evlavel.SamIni(Database, sPort: "1"));
            using (KHData oData = new KHData())
            {
                Assert.Equal(0, oData.KHErrorCode());
                Assert.Null(oData.EvlavelConnection());
                Assert.Equal((int)KHData.KHErrorCodes.ConnectionFailure, oData.KHErrorCode());
                Assert.StartsWith("Connection failed: ", oData.KHError());
                Assert.DoesNotContain("secret", oData.KHError());
                Assert.Single(oData.ExceptionList());
            }
        }

        [Fact]
        public void AzureSqlTakesTheServerFromTheAuthenticationHandler()
        {
            string sMaster = null;
            KHData.AzureAuthenticationEventHandler oAuthenticate = (string sAzureMaster, string sProvider, ref string sServer, ref string sPort, ref string sDBName, ref string sUser, ref string sPassword, ref string sEmail) =>
            {
                sMaster = sAzureMaster;
                sServer = "127.0.0.1";
                sPort = "," + Evlavel.PgPort;
                sDBName = Database;
                sUser = "khuser";
                sPassword = "secret";
                sEmail = "user@example.org";
            };
            KHData.AzureHandlerEventHandler oHandler = (string sEmail, ref string sHandler) => sHandler = "UH";
            Evlavel.InstallConsole("[database]\nDBType=AzureSQL\nRestAPI=" + KDEncryption.Encrypt("https://auth.example.org") + "\nRestPort=" + KDEncryption.Encrypt("8443") + "\n");
            KHData.AzureAuthenticationEvent += oAuthenticate;
            KHData.AzureHandlerEvent += oHandler;
            try
            {
                using (KHData oData = new KHData())
                {
                    Assert.Equal("https://auth.example.org:8443/", sMaster);
                    Assert.Equal(0, oData.KHErrorCode());
                    Assert.True(oData.GetSQLTable("SELECT current_database() AS name"));
                    Assert.Equal(Database, oData.RowItemString("name"));
                }
            }
            finally
            {
                KHData.AzureAuthenticationEvent -= oAuthenticate;
                KHData.AzureHandlerEvent -= oHandler;
            }
        }

        [Fact]
        public void AFailingCommandIsLoggedOnTheServerAndThrown()
        {
            using (KHData oData = new KHData())
            {
                Assert.ThrowsAny<Exception>(() => oData.RunSQLCommand("INSERT INTO dbo.NoSuchTable VALUES (1)"));
                Assert.Equal((int)KHData.KHErrorCodes.CommandFailure, oData.KHErrorCode());
                Assert.True(oData.GetSQLTable("SELECT SQLText FROM dbo.KHErrorLog"));
                Assert.Equal("INSERT INTO dbo.NoSuchTable VALUES (1)", oData.RowItemString("SQLText"));

                // A statement that failed after it took effect is not run a second time.
                oData.RunSQLCommand("CREATE SEQUENCE dbo.Counter");
                Assert.ThrowsAny<Exception>(() => oData.RunSQLCommand("SELECT nextval('dbo.Counter') / 0"));
                Assert.True(oData.GetSQLTable("SELECT last_value FROM dbo.Counter"));
                Assert.Equal("1", oData.RowItemString("last_value"));
            }
        }
    }
}
