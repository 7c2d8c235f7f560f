// Stands in for the OLE DB provider and the database engine behind it: it reads SQLite's rows and
// gives each column the .NET type the engine gives its declared type.
using System.Collections;
using System.Data.Common;
using Microsoft.Data.Sqlite;

namespace System.Data.OleDb
{
    public sealed class OleDbDataReader : DbDataReader
    {
        private readonly SqliteDataReader engine;

        internal OleDbDataReader(SqliteDataReader engine)
        {
            this.engine = engine;
        }

        /// <summary>
        /// The engine's type for a declared column type such as "VARCHAR(50)", or null where SQLite's
        /// own type stands.
        /// </summary>
        private static Type EngineType(string declaredType)
        {
            switch (declaredType.Split('(')[0].Trim().ToUpperInvariant())
            {
                case "BOOLEAN": case "BIT": case "YESNO": return typeof(bool);
                case "INT": case "INTEGER": case "LONG": return typeof(int);
                case "DATETIME": case "DATE": return typeof(DateTime);
                case "DECIMAL": case "CURRENCY": case "NUMERIC": return typeof(decimal);
                case "DOUBLE": case "REAL": case "FLOAT": return typeof(double);
                case "TEXT": case "VARCHAR": case "MEMO": return typeof(string);
                default: return null;
            }
        }

        public override Type GetFieldType(int ordinal) => EngineType(engine.GetDataTypeName(ordinal)) ?? engine.GetFieldType(ordinal);

        public override object GetValue(int ordinal)
        {
            if (engine.IsDBNull(ordinal))
                return DBNull.Value;
            Type type = GetFieldType(ordinal);
            if (type == typeof(bool)) return engine.GetBoolean(ordinal);
            if (type == typeof(int)) return engine.GetInt32(ordinal);
            if (type == typeof(DateTime)) return engine.GetDateTime(ordinal);
            if (type == typeof(decimal)) return engine.GetDecimal(ordinal);
            if (type == typeof(double)) return engine.GetDouble(ordinal);
            if (type == typeof(string)) return engine.GetString(ordinal);
            return engine.GetValue(ordinal);
        }

        public override int GetValues(object[] values)
        {
            int count = Math.Min(values.Length, FieldCount);
            for (int ordinal = 0; ordinal < count; ordinal++)
                values[ordinal] = GetValue(ordinal);
            return count;
        }

        public override object this[int ordinal] => GetValue(ordinal);
        public override object this[string name] => GetValue(GetOrdinal(name));
        public override int FieldCount => engine.FieldCount;
        public override bool HasRows => engine.HasRows;
        public override bool IsClosed => engine.IsClosed;
        public override int RecordsAffected => engine.RecordsAffected;
        public override int Depth => engine.Depth;
        public override bool Read() => engine.Read();
        public override bool NextResult() => engine.NextResult();
        public override void Close() => engine.Close();
        public override DataTable GetSchemaTable() => engine.GetSchemaTable();
        public override string GetName(int ordinal) => engine.GetName(ordinal);
        public override int GetOrdinal(string name) => engine.GetOrdinal(name);
        public override string GetDataTypeName(int ordinal) => engine.GetDataTypeName(ordinal);
        public override bool IsDBNull(int ordinal) => engine.IsDBNull(ordinal);
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
        /// <summary>
        /// The typed getters go straight to SQLite, which converts the stored value whatever the
        /// declared type; for example, an integer 1 read with GetBoolean gives true. The OLE DB
        /// reader does no such conversion and throws InvalidCastException when the value is not
        /// already of the requested type.
        /// </summary>
        public override bool GetBoolean(int ordinal) => engine.GetBoolean(ordinal);
        public override byte GetByte(int ordinal) => engine.GetByte(ordinal);
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) => engine.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
        public override char GetChar(int ordinal) => engine.GetChar(ordinal);
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) => engine.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
        public override DateTime GetDateTime(int ordinal) => engine.GetDateTime(ordinal);
        public override decimal GetDecimal(int ordinal) => engine.GetDecimal(ordinal);
        public override double GetDouble(int ordinal) => engine.GetDouble(ordinal);
        public override float GetFloat(int ordinal) => engine.GetFloat(ordinal);
        public override Guid GetGuid(int ordinal) => engine.GetGuid(ordinal);
        public override short GetInt16(int ordinal) => engine.GetInt16(ordinal);
        public override int GetInt32(int ordinal) => engine.GetInt32(ordinal);
        public override long GetInt64(int ordinal) => engine.GetInt64(ordinal);
        public override string GetString(int ordinal) => engine.GetString(ordinal);
    }
}
