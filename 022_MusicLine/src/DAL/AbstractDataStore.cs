/*
 * Base for data-access classes holding an Enterprise Library Database, either supplied by the
 * caller or created from the connection string named ML.
 */
using System;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data.Common;
using CalteTec.Framework.DAL;

namespace MusicLine.DAL
{
	internal abstract class AbstractDataStore : AbstractHydratable
	{
		private const string CONNECTION_STRING_NAME = "ML";

		public Database DataStore { get; private set; }

		internal void SetDataStore(Database database)
		{
			if (database == null)
				throw new ArgumentNullException("database", "database is null.");

			DataStore = database;
		}

		public AbstractDataStore(Database dataStore)
		{
			SetDataStore(dataStore);
		}

		/// <summary>
		/// Chains to the other constructor so the factory result passes the same null check.
		/// </summary>
		public AbstractDataStore() : this(DatabaseFactory.CreateDatabase(CONNECTION_STRING_NAME)) {}
	}
}
