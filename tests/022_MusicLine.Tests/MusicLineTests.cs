/*
 * Checks that the example's music store reads album 10, its artist and its cuts from the test
 * database, and that a data store refuses a null Database. The constructor runs before each test
 * and rewrites the "ML" connection string in the test process's own configuration file. The store
 * therefore finds its database through that file.
 */
using System;
using System.Configuration;
using Microsoft.Practices.EnterpriseLibrary.Data;
using MusicLine.DAL;
using Xunit;

namespace MusicLine.Tests
{
    public class MusicLineTests
    {
        public MusicLineTests()
        {
            var port = Environment.GetEnvironmentVariable("DB_PORT") ?? "3307";
            SetConnectionString("ML", "Server=127.0.0.1;Port=" + port + ";Database=dnn;User ID=dnn;Password=dnn");
        }

        // The test's configuration file plays the site's web.config: the "ML" entry points at the test database.
        private static void SetConnectionString(string name, string connectionString)
        {
            // Mapping the AppDomain's own configuration file makes Save write the file this
            // process reads its connection strings from.
            var map = new ExeConfigurationFileMap { ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile };
            var config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            // Removing before adding leaves exactly one "ML" entry, so a second test run replaces
            // the entry instead of stacking another.
            config.ConnectionStrings.ConnectionStrings.Remove(name);
            config.ConnectionStrings.ConnectionStrings.Add(new ConnectionStringSettings(name, connectionString));
            config.Save();
            // RefreshSection drops the cached connectionStrings section; without it the values
            // read before Save would still be served.
            ConfigurationManager.RefreshSection("connectionStrings");
        }

        [Fact]
        public void FillAlbumArtistAndCuts_FromMariaDB_ThroughNamedDatabase()
        {
            // The example's data store on 022's install tables, as `mono MusicLine.Example.exe` runs it.
            var store = new MusicLine.Example.MusicStore();

            // The artist lookup needs album.ArtistId, so GetAlbum has to run first.
            var album = store.GetAlbum(10);
            var artist = store.GetArtist(album.ArtistId);
            var cuts = store.GetCuts(10);

            Assert.Equal("The Quiet Hours", artist.Name);
            Assert.Equal("First Light", album.Title);
            Assert.Equal(455, album.LengthInSeconds);
            // Cuts are compared by index, so the test depends on the order GetCuts returns them
            // in.
            Assert.Equal(new[] { "Opening", "Morning Road" }, new[] { cuts[0].Title, cuts[1].Title });
            Assert.Equal(new[] { 1, 2 }, new[] { cuts[0].CutNumber, cuts[1].CutNumber });
        }

        [Fact]
        public void NullDatabase_IsRefused()
        {
            Assert.Throws<ArgumentNullException>(() => new MusicStoreOn(null));
        }

        /// <summary>
        /// A bare subclass, so the test can reach AbstractDataStore's constructor with a null
        /// argument.
        /// </summary>
        private class MusicStoreOn : AbstractDataStore
        {
            public MusicStoreOn(Database database) : base(database) { }
        }
    }
}
