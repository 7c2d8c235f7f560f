// Stands in for the OLE DB provider and the database engine behind it: the work is handed on to
// SQLite through Microsoft.Data.Sqlite. The connection string's Data Source names the SQLite file;
// its Provider is ignored.
using System.Data.Common;
using Microsoft.Data.Sqlite;

namespace System.Data.OleDb
{
    public sealed class OleDbConnection : DbConnection
    {
        private string connectionString;
        private string dataSource;

        public OleDbConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        /// <summary>
        /// The SQLite connection that does the work. It is not pooled, so Close closes the file
        /// as the engine does.
        /// </summary>
        internal SqliteConnection Engine { get; private set; }

        /// <summary>
        /// Reads back the string as it was given, Provider included.
        /// </summary>
        public override string ConnectionString
        {
            get { return connectionString; }
            set
            {
                connectionString = value;
                dataSource = (string)new DbConnectionStringBuilder { ConnectionString = value }["Data Source"];
                Engine = new SqliteConnection();
            }
        }

        public override string Database => Engine.Database;
        public override string DataSource => Engine.DataSource;
        public override string ServerVersion => Engine.ServerVersion;
        public override ConnectionState State => Engine.State;

        /// <summary>
        /// The SQLite file is named at each open. SQLite expands |DataDirectory| only when the AppDomain
        /// value "DataDirectory" is set; else it stands for the folder of the running program, as for
        /// the engine.
        /// </summary>
        public override void Open()
        {
            if (State == ConnectionState.Closed)
            {
                string file = AppDomain.CurrentDomain.GetData("DataDirectory") == null ? dataSource.Replace("|DataDirectory|", AppContext.BaseDirectory) : dataSource;
                Engine.ConnectionString = new SqliteConnectionStringBuilder { DataSource = file, Pooling = false }.ConnectionString;
            }
            Engine.Open();
        }
        public override void Close() => Engine.Close();
        public override void ChangeDatabase(string databaseName) => Engine.ChangeDatabase(databaseName);
        public new OleDbCommand CreateCommand() => new OleDbCommand(null, this);
        protected override DbCommand CreateDbCommand() => CreateCommand();
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => throw new NotSupportedException("Transactions are not part of this stand-in.");
    }
}
