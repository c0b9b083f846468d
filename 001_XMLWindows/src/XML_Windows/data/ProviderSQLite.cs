/*
 * Supplies SQLite implementations of the core database factory interface, implemented explicitly
 * so the methods can be reached only through iDatabaseProvider. CreateConnection makes sure the
 * app data folder and the database file exist, then returns a connection to that file that is not
 * yet open. The other methods return new commands, parameters and a data adapter.
 * CreateDataAdapter casts its commands to SQLiteCommand, so they are expected to come from
 * CreateCommand.
 */
using System;
using System.Data;
using System.Data.SQLite;
using System.IO;

namespace XML_Windows.data
{
    class ProviderSQLite : xml.core.iDatabaseProvider
    {
        IDbCommand xml.core.iDatabaseProvider.CreateCommand()
        {
            return new SQLiteCommand();
        }

        IDbConnection xml.core.iDatabaseProvider.CreateConnection()
        {

            if (!System.IO.Directory.Exists(Helpers.AppDataPath))
            {
                System.IO.Directory.CreateDirectory(Helpers.AppDataPath);
            }

            string dataPath = Helpers.AppDataPath + "\\data_v3-1.sqllite";

            // CreateFile would replace an existing file with an empty one, so this check is what
            // keeps stored data; a newly created file has no tables.
            if (!System.IO.File.Exists(dataPath))
            {
                SQLiteConnection.CreateFile(dataPath);
            }

            // The caller must open and dispose the returned connection.
            return new SQLiteConnection(string.Format("Data Source={0}; Version = 3;",dataPath));
        }

        IDbDataAdapter xml.core.iDatabaseProvider.CreateDataAdapter(IDbCommand selectCommand, IDbCommand insertCommand,
            IDbCommand updateCommand, IDbCommand deleteCommand)
        {
            // Each command passed in that is not a SQLiteCommand fails its cast with
            // InvalidCastException, while a null command stays null.
            SQLiteDataAdapter ada = new SQLiteDataAdapter
            {
                SelectCommand = (SQLiteCommand)selectCommand,
                UpdateCommand = (SQLiteCommand)updateCommand,
                InsertCommand = (SQLiteCommand)insertCommand,
                DeleteCommand = (SQLiteCommand)deleteCommand
            };

            ada.RowUpdating += Da_RowUpdating;
            return ada;
        }

        private void Da_RowUpdating(object sender, System.Data.Common.RowUpdatingEventArgs e)
        {

        }

        IDataParameter xml.core.iDatabaseProvider.createParameter()
        {
            return new SQLiteParameter();
        }
    }


}
