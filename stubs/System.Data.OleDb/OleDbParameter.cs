// Stands in for the OLE DB provider and the database engine behind it: a SQLite parameter that
// keeps what the data adapter needs to fill it from a row.
using Microsoft.Data.Sqlite;

namespace System.Data.OleDb
{
    public sealed class OleDbParameter : SqliteParameter
    {
        /// <summary>
        /// Which version of the row's value the adapter binds: Original in a where clause.
        /// </summary>
        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;

        /// <summary>
        /// OLE DB reads a size of 0 as the value's own size, where SQLite would cut the value to
        /// nothing.
        /// </summary>
        public override int Size
        {
            get { return base.Size; }
            set { base.Size = value == 0 ? -1 : value; }
        }
    }
}
