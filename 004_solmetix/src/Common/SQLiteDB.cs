using Microsoft.Data.Sqlite;
using SQLitePCL;
using System;
using solmetix.Log;

namespace solmetix.Common
{
    public class SQLiteDB : ILogSource
    {
        public virtual string ModuleName => "SQLiteDB";
        
        public SQLiteDB() {}

        public void Dispose()
        {
            Disconnect();
        }

        /// <summary>
        /// Null whenever no open connection exists; Disconnect and failed Connect calls both reset
        /// it.
        /// </summary>
        private SqliteConnection _db = null;
        private bool _transaction = false;

        public bool IsConnected => _db != null && _db.State == System.Data.ConnectionState.Open;

        public bool Connect(string dbPathName, string password)
        {
            // Any earlier connection is closed first, so calling Connect twice leaves only the new
            // one open.
            Disconnect();
            var connString = new SqliteConnectionStringBuilder { DataSource = dbPathName }.ToString();

            try
            {
                // Initializes the SQLitePCL native provider before the first connection is
                // created.
                SQLitePCL.Batteries_V2.Init();

                _db = new SqliteConnection(connString);
                _db.Open();

                string cPassword = "";
                using (var command = _db.CreateCommand())
                {
                    command.CommandText = "SELECT quote($p)";
                    command.Parameters.AddWithValue("$p", password);
                    cPassword = (string)command.ExecuteScalar();
                }

                using (var command = _db.CreateCommand())
                {
                    command.CommandText = "PRAGMA key = " + cPassword + ";";
                    command.ExecuteNonQuery();
                    CLogger.LOG_INFO(ModuleName, "PRAGMA key applied");
                }
                CLogger.LOG_INFO(ModuleName, $"db state: {_db.State}");
            }
            catch (SqliteException ex)
            {
                CLogger.LOG_ERR(ModuleName, $"SQLiteException: {ex.Message}");
                Disconnect();
            }
            catch (Exception ex)
            {
                CLogger.LOG_ERR(ModuleName, $"Exception: {ex.Message}");
                Disconnect();
            }

            // Either catch has already called Disconnect, so a failure at any step returns false
            // with _db null.
            return IsConnected;
        }

        public void Disconnect()
        {
            // Close runs only on an open connection, but the fields are reset in every case.
            if (IsConnected && _db != null)
            {
                _db.Close();
            }
            _transaction = false;
            _db = null;
        }

        public bool BeginTransaction()
        {
            return false;
        }

        /// <summary>
        /// Runs a statement that returns no rows. result is set true before the command runs and
        /// set back to false by either catch, so true means ExecuteNonQuery completed.
        /// </summary>
        public bool Execute(string statement)
        {
            bool result = false;
            if (!IsConnected)
            {
                CLogger.LOG_INFO(ModuleName, "It did not connect to the database!");
            }
            else
            {
                try
                {
                    result = true;
                    using (var command = _db.CreateCommand())
                    {
                        command.CommandText = statement;
                        command.ExecuteNonQuery();
                    }
                }
                catch (SqliteException ex)
                {
                    CLogger.LOG_ERR(ModuleName, $"SQLiteException: {ex.Message}");
                    result = false;
                }
                catch (Exception ex)
                {
                    CLogger.LOG_ERR(ModuleName, $"Exception: {ex.Message}");
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// On success the caller owns the returned reader and must release it through Rewind. On
        /// any failure dataReader stays null.
        /// </summary>
        public bool Query(string statement, out SqliteDataReader dataReader)
        {
            dataReader = null;
            bool result = false;
            if (!IsConnected)
            {
                CLogger.LOG_INFO(ModuleName, "It did not connect to the database!");
            }
            else
            {
                try
                {
                    result = true;
                    var command = _db.CreateCommand();
                    command.CommandText = statement;
                    dataReader = command.ExecuteReader();
                }
                catch (SqliteException ex)
                {
                    CLogger.LOG_ERR(ModuleName, $"SQLiteException: {ex.Message}");
                    result = false;
                }
                catch (Exception ex)
                {
                    CLogger.LOG_ERR(ModuleName, $"Exception: {ex.Message}");
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// Disposes the reader and nulls the caller's variable through ref. Returns false only when
        /// there was no reader to release.
        /// </summary>
        public bool Rewind(ref SqliteDataReader dataReader)
        {
            if (dataReader == null)
            {
                return false;
            }
            dataReader.Dispose();
            dataReader = null;
            return true;
        }
    }
}
