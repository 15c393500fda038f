// Example of the data layer (011) under MusicLine (022): a data store on AbstractDataStore fills an artist, an album
// and its cuts through Hydrate delegates, from the tables of 022's install script in the database named "ML".
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.Common;
using CalteTec.Framework.DAL;
using MusicLine.BusinessEntities;
using MusicLine.DAL;

namespace MusicLine.Example
{
    /// <summary>
    /// Each getter opens its own reader through Query and hands it, with a Hydrate delegate, to
    /// AbstractDataStore's FillObject or FillList.
    /// </summary>
    internal class MusicStore : AbstractDataStore
    {
        public ArtistBase GetArtist(int artistId)
        {
            return FillObject<ArtistBase>(HydrateArtist, Query("SELECT ArtistId, Name FROM MusicLine_Artist WHERE ArtistId = @id", artistId));
        }

        public AlbumBase GetAlbum(int albumId)
        {
            return FillObject<AlbumBase>(HydrateAlbum, Query("SELECT AlbumId, ArtistId, Title, LengthInSeconds FROM MusicLine_Album WHERE AlbumId = @id", albumId));
        }

        public IList<CutBase> GetCuts(int albumId)
        {
            // ORDER BY returns the cuts in CutNumber order, the order Main prints them.
            return FillList<CutBase>(HydrateCut, Query("SELECT AlbumId, CutNumber, Title, LengthInSeconds FROM MusicLine_Cut WHERE AlbumId = @id ORDER BY CutNumber", albumId));
        }

        // A command on the data block's connection, with the id as a parameter.
        private IDataReader Query(string sql, int id)
        {
            var connection = DataStore.CreateConnection();
            connection.Open();
            var command = connection.CreateCommand();
            command.CommandText = sql;
            var parameter = command.CreateParameter();
            parameter.ParameterName = "@id";
            parameter.Value = id;
            command.Parameters.Add(parameter);
            // CloseConnection ties the connection to the reader, so closing the reader also closes
            // the connection, which nothing else here keeps.
            return command.ExecuteReader(CommandBehavior.CloseConnection);
        }

        private static void HydrateArtist(ref AbstractInfo info, IDataReader reader)
        {
            AssertInstance<ArtistBase>(ref info);
            var artist = (ArtistBase)info;
            // Values are read by ordinal, so the indexes must follow the SELECT's column order;
            // changing a query's column list means changing these lines.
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

    internal static class Program
    {
        private static void Main()
        {
            // Runs before the store is created so the rewritten connection string is already in
            // the configuration when queries run.
            UseSitePort();
            var store = new MusicStore();
            var album = store.GetAlbum(10);
            // The artist comes from the album's ArtistId, so the album must be loaded first.
            var artist = store.GetArtist(album.ArtistId);
            Console.WriteLine("{0} - {1} ({2})", artist.Name, album.Title, Length(album.LengthInSeconds));
            foreach (var cut in store.GetCuts(album.AlbumId))
            {
                Console.WriteLine("  {0}. {1} ({2})", cut.CutNumber, cut.Title, Length(cut.LengthInSeconds));
            }
        }

        // The "ML" entry of app.config takes the site's MariaDB port, the DB_PORT setting of ./site.sh (3307 by default).
        private static void UseSitePort()
        {
            var config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            var ml = config.ConnectionStrings.ConnectionStrings["ML"];
            // The builder parses the stored string so that only the Port key is set or replaced,
            // keeping the other keys.
            var builder = new DbConnectionStringBuilder { ConnectionString = ml.ConnectionString };
            builder["Port"] = Environment.GetEnvironmentVariable("DB_PORT") ?? "3307";
            ml.ConnectionString = builder.ConnectionString;
            // Save writes the change to the program's config file, so later runs keep it;
            // RefreshSection drops the cached section so this process reads the new string.
            config.Save();
            ConfigurationManager.RefreshSection("connectionStrings");
        }

        private static string Length(int seconds)
        {
            // Minutes and zero-padded seconds, e.g. 245 gives "4:05"; hours are not split off, so
            // 3725 gives "62:05".
            return (seconds / 60) + ":" + (seconds % 60).ToString("00");
        }
    }
}
