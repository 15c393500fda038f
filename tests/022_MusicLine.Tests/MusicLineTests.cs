using System;
using System.Configuration;
using System.Data;
using CalteTec.Framework.DAL;
using Microsoft.Practices.EnterpriseLibrary.Data;
using MusicLine.BusinessEntities;
using MusicLine.DAL;
using Xunit;

namespace MusicLine.Tests
{
    public class MusicLineTests : IDisposable
    {
        // A data store of the site's kind: named by the "ML" connection string, filling the entities through Hydrate delegates.
        private class MusicStore : AbstractDataStore
        {
            public ArtistBase GetArtist(int id)
            {
                return FillObject<ArtistBase>(HydrateArtist, DataStore.ExecuteReader(CommandType.Text, "SELECT ArtistId, Name FROM ml_test_artist WHERE ArtistId = " + id));
            }

            public AlbumBase GetAlbum(int id)
            {
                return FillObject<AlbumBase>(HydrateAlbum, DataStore.ExecuteReader(CommandType.Text, "SELECT AlbumId, ArtistId, Title, LengthInSeconds FROM ml_test_album WHERE AlbumId = " + id));
            }

            public System.Collections.Generic.IList<CutBase> GetCuts(int albumId)
            {
                return FillList<CutBase>(HydrateCut, DataStore.ExecuteReader(CommandType.Text, "SELECT AlbumId, CutNumber, Title, LengthInSeconds FROM ml_test_cut WHERE AlbumId = " + albumId + " ORDER BY CutNumber"));
            }

            private static void HydrateArtist(ref AbstractInfo info, IDataReader reader)
            {
                AssertInstance<ArtistBase>(ref info);
                var artist = (ArtistBase)info;
                artist.ArtistId = reader.GetInt32(0);
                artist.Name = reader.GetString(1);
            }

            private static void HydrateAlbum(ref AbstractInfo info, IDataReader reader)
            {
                AssertInstance<AlbumBase>(ref info);
                var album = (AlbumBase)info;
                album.AlbumId = reader.GetInt32(0);
                album.ArtistId = reader.GetInt32(1);
                album.Title = reader.GetString(2);
                album.LengthInSeconds = reader.GetInt32(3);
            }

            private static void HydrateCut(ref AbstractInfo info, IDataReader reader)
            {
                AssertInstance<CutBase>(ref info);
                var cut = (CutBase)info;
                cut.AlbumId = reader.GetInt32(0);
                cut.CutNumber = reader.GetInt32(1);
                cut.Title = reader.GetString(2);
                cut.LengthInSeconds = reader.GetInt32(3);
            }
        }

        private readonly Database database;

        public MusicLineTests()
        {
            var port = Environment.GetEnvironmentVariable("DB_PORT") ?? "3307";
            SetConnectionString("ML", "Server=127.0.0.1;Port=" + port + ";Database=dnn;User ID=dnn;Password=dnn");
            database = DatabaseFactory.CreateDatabase("ML");
            database.ExecuteNonQuery(CommandType.Text,
                "CREATE OR REPLACE TABLE ml_test_artist (ArtistId INT PRIMARY KEY, Name VARCHAR(50));" +
                "CREATE OR REPLACE TABLE ml_test_album (AlbumId INT PRIMARY KEY, ArtistId INT, Title VARCHAR(50), LengthInSeconds INT);" +
                "CREATE OR REPLACE TABLE ml_test_cut (AlbumId INT, CutNumber INT, Title VARCHAR(50), LengthInSeconds INT);" +
                "INSERT INTO ml_test_artist VALUES (1, 'The Testers');" +
                "INSERT INTO ml_test_album VALUES (10, 1, 'First Light', 245);" +
                "INSERT INTO ml_test_cut VALUES (10, 2, 'Second', 120), (10, 1, 'Opening', 125), (11, 1, 'Other album', 99);");
        }

        public void Dispose()
        {
            database.ExecuteNonQuery(CommandType.Text, "DROP TABLE IF EXISTS ml_test_artist, ml_test_album, ml_test_cut");
        }

        // The test's configuration file plays the site's web.config: the "ML" entry points at the test database.
        private static void SetConnectionString(string name, string connectionString)
        {
            var map = new ExeConfigurationFileMap { ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile };
            var config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            config.ConnectionStrings.ConnectionStrings.Remove(name);
            config.ConnectionStrings.ConnectionStrings.Add(new ConnectionStringSettings(name, connectionString));
            config.Save();
            ConfigurationManager.RefreshSection("connectionStrings");
        }

        [Fact]
        public void FillAlbumArtistAndCuts_FromMariaDB_ThroughNamedDatabase()
        {
            var store = new MusicStore();

            var artist = store.GetArtist(1);
            var album = store.GetAlbum(10);
            var cuts = store.GetCuts(10);

            Assert.Equal("The Testers", artist.Name);
            Assert.Equal(1, album.ArtistId);
            Assert.Equal("First Light", album.Title);
            Assert.Equal(245, album.LengthInSeconds);
            Assert.Equal(new[] { "Opening", "Second" }, new[] { cuts[0].Title, cuts[1].Title });
            Assert.Equal(new[] { 1, 2 }, new[] { cuts[0].CutNumber, cuts[1].CutNumber });
        }

        [Fact]
        public void NullDatabase_IsRefused()
        {
            Assert.Throws<ArgumentNullException>(() => new MusicStoreOn(null));
        }

        private class MusicStoreOn : AbstractDataStore
        {
            public MusicStoreOn(Database database) : base(database) { }
        }
    }
}
