// Stands in for the OLE DB provider and the database engine behind it: each command runs as a
// SQLite command on the connection's SQLite file.
using System.Data.Common;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace System.Data.OleDb
{
    public sealed class OleDbCommand : DbCommand
    {
        private readonly SqliteCommand engine = new SqliteCommand();
        private OleDbConnection connection;

        public OleDbCommand(string cmdText, OleDbConnection connection)
        {
            CommandText = cmdText;
            this.connection = connection;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbTransaction DbTransaction { get; set; }

        protected override DbConnection DbConnection
        {
            get { return connection; }
            set { connection = (OleDbConnection)value; }
        }

        /// <summary>
        /// The parameters are bound by the names the command builder gives them.
        /// </summary>
        protected override DbParameterCollection DbParameterCollection => engine.Parameters;
        protected override DbParameter CreateDbParameter() => new OleDbParameter();

        public override void Cancel() => engine.Cancel();
        public override void Prepare() { }

        public override int ExecuteNonQuery() => Engine().ExecuteNonQuery();
        public override object ExecuteScalar() => Engine().ExecuteScalar();
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => new OleDbDataReader(Engine().ExecuteReader(behavior));

        /// <summary>
        /// @@IDENTITY, the last identity inserted on this connection, is SQLite's
        /// last_insert_rowid(); bracketed names SQLite reads as they are.
        /// </summary>
        private SqliteCommand Engine()
        {
            engine.Connection = connection.Engine;
            engine.CommandText = Regex.Replace(CommandText, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase);
            return engine;
        }
    }
}
