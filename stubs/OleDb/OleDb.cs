// Stand-in for OLE DB (System.Data.OleDb), which Mono does not implement and whose SQL Server
// provider cannot be had here. It keeps the members that the project calls and hands the work on
// to PostgreSQL through Npgsql:
// - connection strings of the SQL Server providers (Server=[tcp:]host[,port]; Database or Initial
//   Catalog; Uid/User ID and Pwd/Password, or Trusted_Connection=Yes for the PostgreSQL role of
//   the user running the program); other keys are passed over;
// - a StoredProcedure command named like [dbo].[name] runs the function dbo.name with the
//   parameters in their order and returns its rows;
// - OLE DB's ? markers in a text command are its parameters in order.
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Text;
using Npgsql;

namespace System.Data.OleDb
{
    /// <summary>
    /// Only three OleDbType members exist here, with the same numbers as in System.Data.OleDb,
    /// whose enum has many more.
    /// </summary>
    public enum OleDbType
    {
        Integer = 3,
        Date = 7,
        VarChar = 200,
    }

    public sealed class OleDbConnection : DbConnection
    {
        private string _connectionString = string.Empty;
        internal readonly NpgsqlConnection Inner = new NpgsqlConnection();

        public OleDbConnection() { }

        public OleDbConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public override string ConnectionString
        {
            get { return _connectionString; }
            set
            {
                _connectionString = value ?? string.Empty;
                Inner.ConnectionString = ToNpgsql(_connectionString);
            }
        }

        /// <summary>Turns the keys of a SQL Server provider's connection string into Npgsql's.</summary>
        internal static string ToNpgsql(string oleDb)
        {
            var target = new NpgsqlConnectionStringBuilder { Pooling = false };
            bool trusted = false;
            foreach (string part in oleDb.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq < 0) continue;
                string key = part.Substring(0, eq).Trim().ToLowerInvariant();
                string value = part.Substring(eq + 1).Trim();
                switch (key)
                {
                    case "server":
                    case "data source":
                        if (value.StartsWith("tcp:", StringComparison.OrdinalIgnoreCase)) value = value.Substring(4);
                        string[] hostPort = value.Split(',');
                        target.Host = hostPort[0].Trim();
                        if (hostPort.Length > 1 && hostPort[1].Trim().Length > 0) target.Port = int.Parse(hostPort[1].Trim());
                        break;
                    case "database":
                    case "initial catalog":
                        target.Database = value;
                        break;
                    case "uid":
                    case "user id":
                        target.Username = value;
                        break;
                    case "pwd":
                    case "password":
                        target.Password = value;
                        break;
                    case "trusted_connection":
                        trusted = value.Equals("yes", StringComparison.OrdinalIgnoreCase) || value.Equals("true", StringComparison.OrdinalIgnoreCase);
                        break;
                }
            }
            if (trusted)
            {
                target.Username = Environment.UserName;
                target.Password = null;
            }
            return target.ConnectionString;
        }

        public override string Database => Inner.Database;
        public override string DataSource => Inner.DataSource;
        public override string ServerVersion => Inner.ServerVersion;
        public override ConnectionState State => Inner.State;
        public override void ChangeDatabase(string databaseName) => Inner.ChangeDatabase(databaseName);
        public override void Open() => Inner.Open();
        public override void Close() => Inner.Close();

        public new OleDbTransaction BeginTransaction() => BeginTransaction(IsolationLevel.ReadCommitted);

        public new OleDbTransaction BeginTransaction(IsolationLevel isolationLevel)
        {
            return new OleDbTransaction(this, Inner.BeginTransaction(isolationLevel));
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => BeginTransaction(isolationLevel);

        protected override DbCommand CreateDbCommand() => new OleDbCommand(string.Empty, this);

        protected override void Dispose(bool disposing)
        {
            if (disposing) Inner.Dispose();
            base.Dispose(disposing);
        }
    }

    public sealed class OleDbTransaction : DbTransaction
    {
        private readonly OleDbConnection _connection;
        internal readonly NpgsqlTransaction Inner;

        internal OleDbTransaction(OleDbConnection connection, NpgsqlTransaction inner)
        {
            _connection = connection;
            Inner = inner;
        }

        protected override DbConnection DbConnection => _connection;
        public override IsolationLevel IsolationLevel => Inner.IsolationLevel;
        public override void Commit() => Inner.Commit();
        public override void Rollback() => Inner.Rollback();

        protected override void Dispose(bool disposing)
        {
            if (disposing) Inner.Dispose();
            base.Dispose(disposing);
        }
    }

    public sealed class OleDbCommand : DbCommand
    {
        private OleDbConnection _connection;
        private OleDbTransaction _transaction;
        private readonly OleDbParameterCollection _parameters = new OleDbParameterCollection();

        public OleDbCommand() { }

        public OleDbCommand(string cmdText, OleDbConnection connection)
        {
            CommandText = cmdText;
            _connection = connection;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new OleDbParameterCollection Parameters => _parameters;

        public new OleDbConnection Connection
        {
            get { return _connection; }
            set { _connection = value; }
        }

        public new OleDbTransaction Transaction
        {
            get { return _transaction; }
            set { _transaction = value; }
        }

        protected override DbConnection DbConnection
        {
            get { return _connection; }
            set { _connection = (OleDbConnection)value; }
        }

        protected override DbParameterCollection DbParameterCollection => _parameters;

        protected override DbTransaction DbTransaction
        {
            get { return _transaction; }
            set { _transaction = (OleDbTransaction)value; }
        }

        /// <summary>
        /// Cancel does nothing in this stub, whereas System.Data.OleDb's asks the provider to stop
        /// a running command. Prepare likewise does nothing here, while OleDb's prepares the
        /// command at the data source.
        /// </summary>
        public override void Cancel() { }
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => new OleDbParameter();

        /// <summary>The PostgreSQL command that runs this one: markers and procedure names translated.</summary>
        private NpgsqlCommand ToNpgsql()
        {
            var names = new List<string>();
            for (int i = 0; i < _parameters.Count; i++) names.Add("@p" + (i + 1));
            string sql;
            if (CommandType == CommandType.StoredProcedure)
            {
                string name = (CommandText ?? string.Empty).Trim().Replace("[", "").Replace("]", "");
                sql = "SELECT * FROM " + name + "(" + string.Join(", ", names) + ")";
            }
            else
            {
                sql = ReplaceMarkers(CommandText ?? string.Empty, names);
            }
            var command = new NpgsqlCommand(sql, _connection.Inner, _transaction?.Inner);
            command.CommandTimeout = CommandTimeout;
            for (int i = 0; i < _parameters.Count; i++)
            {
                var source = (OleDbParameter)_parameters[i];
                // Only the value and, when one was set, the type go over to Npgsql. Direction and
                // size are dropped, so output and return-value parameters get nothing back, unlike
                // in System.Data.OleDb.
                var target = new NpgsqlParameter("p" + (i + 1), source.Value ?? DBNull.Value);
                if (source.HasOleDbType) target.DbType = source.DbType;
                command.Parameters.Add(target);
            }
            return command;
        }

        /// <summary>Replaces each ? outside quotes and comments with the next parameter name.</summary>
        private static string ReplaceMarkers(string sql, List<string> names)
        {
            var result = new StringBuilder();
            int next = 0;
            char quote = '\0';
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (quote != '\0')
                {
                    if (c == quote) quote = '\0';
                }
                else if (c == '\'' || c == '"')
                {
                    quote = c;
                }
                else if (c == '?' && next < names.Count)
                {
                    result.Append(names[next++]);
                    continue;
                }
                result.Append(c);
            }
            return result.ToString();
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            var command = ToNpgsql();
            return command.ExecuteReader(behavior);
        }

        public override int ExecuteNonQuery()
        {
            using (var command = ToNpgsql()) return command.ExecuteNonQuery();
        }

        public override object ExecuteScalar()
        {
            using (var command = ToNpgsql()) return command.ExecuteScalar();
        }
    }

    public sealed class OleDbParameter : DbParameter
    {
        private OleDbType _oleDbType;
        internal bool HasOleDbType;

        public OleDbParameter() { }

        public OleDbParameter(string name, OleDbType dataType)
        {
            ParameterName = name;
            OleDbType = dataType;
        }

        public OleDbParameter(string name, OleDbType dataType, int size) : this(name, dataType)
        {
            Size = size;
        }

        public OleDbType OleDbType
        {
            get { return _oleDbType; }
            set
            {
                _oleDbType = value;
                HasOleDbType = true;
            }
        }

        public override DbType DbType
        {
            get
            {
                // VarChar reads back as DbType.String here, where System.Data.OleDb reports
                // AnsiString. With no type set, the getter still answers String instead of
                // inferring one from Value.
                switch (_oleDbType)
                {
                    case OleDbType.Integer: return DbType.Int32;
                    case OleDbType.Date: return DbType.DateTime;
                    default: return DbType.String;
                }
            }
            // Every DbType but Int32 and DateTime becomes VarChar in this stub, while
            // System.Data.OleDb maps each DbType to its own OleDbType, for example Boolean to
            // Boolean and Decimal to Decimal.
            set { OleDbType = value == DbType.Int32 ? OleDbType.Integer : value == DbType.DateTime ? OleDbType.Date : OleDbType.VarChar; }
        }

        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; } = string.Empty;
        public override int Size { get; set; }
        public override string SourceColumn { get; set; } = string.Empty;
        public override bool SourceColumnNullMapping { get; set; }
        public override object Value { get; set; }
        public override void ResetDbType() => HasOleDbType = false;
    }

    public sealed class OleDbParameterCollection : DbParameterCollection
    {
        private readonly List<OleDbParameter> _items = new List<OleDbParameter>();

        public OleDbParameter Add(OleDbParameter value)
        {
            _items.Add(value);
            return value;
        }

        public override int Add(object value)
        {
            _items.Add((OleDbParameter)value);
            return _items.Count - 1;
        }

        public override void AddRange(Array values)
        {
            foreach (object value in values) Add(value);
        }

        public override int Count => _items.Count;
        public override object SyncRoot => ((ICollection)_items).SyncRoot;
        public override void Clear() => _items.Clear();
        public override bool Contains(object value) => _items.Contains(value as OleDbParameter);
        public override bool Contains(string value) => IndexOf(value) >= 0;
        public override void CopyTo(Array array, int index) => ((ICollection)_items).CopyTo(array, index);
        public override IEnumerator GetEnumerator() => _items.GetEnumerator();
        public override int IndexOf(object value) => _items.IndexOf(value as OleDbParameter);
        public override int IndexOf(string parameterName) => _items.FindIndex(p => p.ParameterName == parameterName);
        public override void Insert(int index, object value) => _items.Insert(index, (OleDbParameter)value);
        public override void Remove(object value) => _items.Remove(value as OleDbParameter);
        public override void RemoveAt(int index) => _items.RemoveAt(index);
        /// <summary>
        /// A name not in the collection gives IndexOf -1, so this method and the name-based getter
        /// and setter throw ArgumentOutOfRangeException from List. System.Data.OleDb throws
        /// IndexOutOfRangeException there instead.
        /// </summary>
        public override void RemoveAt(string parameterName) => _items.RemoveAt(IndexOf(parameterName));
        protected override DbParameter GetParameter(int index) => _items[index];
        protected override DbParameter GetParameter(string parameterName) => _items[IndexOf(parameterName)];
        protected override void SetParameter(int index, DbParameter value) => _items[index] = (OleDbParameter)value;
        protected override void SetParameter(string parameterName, DbParameter value) => _items[IndexOf(parameterName)] = (OleDbParameter)value;
    }

    public sealed class OleDbDataAdapter : DbDataAdapter
    {
        public OleDbDataAdapter() { }

        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection)
        {
            SelectCommand = new OleDbCommand(selectCommandText, selectConnection);
        }

        public new OleDbCommand SelectCommand
        {
            get { return (OleDbCommand)base.SelectCommand; }
            set { base.SelectCommand = value; }
        }
    }
}
