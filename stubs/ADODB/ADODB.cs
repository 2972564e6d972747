// Stand-in for ADO (ADODB), which is COM and Windows-only. It holds only the members that
// CJACCESS3 (001) and CJACCESS2 (002) call, under ADO's names, and does the work on the file that
// the connection string's Data Source names, through Mono.Data.Sqlite.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Mono.Data.Sqlite;

namespace ADODB
{
    public enum ConnectModeEnum { adModeReadWrite = 3 }

    public enum ObjectStateEnum { adStateClosed = 0, adStateOpen = 1, adStateConnecting = 2 }

    public enum DataTypeEnum { adEmpty = 0, adInteger = 3, adVarWChar = 202 }

    public enum ParameterDirectionEnum { adParamInput = 1 }

    public class Connection
    {
        // ADO's adAsyncConnect option.
        private const int AsyncConnect = 16;

        internal volatile SqliteConnection Database;
        private volatile bool Connecting;

        public ConnectModeEnum Mode { get; set; }

        /// <summary>
        /// Seconds to wait for the connection; opening a file does not wait, so it is only kept.
        /// </summary>
        public int ConnectionTimeout { get; set; } = 15;

        public int State
        {
            get { return (int)(Connecting ? ObjectStateEnum.adStateConnecting : Database == null ? ObjectStateEnum.adStateClosed : ObjectStateEnum.adStateOpen); }
        }

        /// <summary>
        /// Opens the file named by Data Source; a backslash there is a path separator. A file that
        /// does not exist is not created, and the open throws. With Options adAsyncConnect (16) it
        /// returns at once and opens in the background, as ADO does: a failure then throws nowhere
        /// and leaves the state closed.
        /// </summary>
        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            if (Options == AsyncConnect)
            {
                Connecting = true;
                Task.Run(() =>
                {
                    try { Open(ConnectionString, UserID, Password); }
                    catch (Exception) { }
                    Connecting = false;
                });
                return;
            }
            string file = "";
            foreach (string part in ConnectionString.Split(';'))
            {
                string[] pair = part.Split(new[] { '=' }, 2);
                if (pair.Length == 2 && pair[0].Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase))
                    file = pair[1].Trim().Replace('\\', '/');
            }
            if (!File.Exists(file))
                throw new FileNotFoundException("Could not find file '" + file + "'.", file);
            SqliteConnection database = new SqliteConnection("Data Source=" + file);
            database.Open();
            Database = database;
        }

        public void Close()
        {
            Database.Close();
            Database = null;
        }
    }

    public class Parameter
    {
        public object Value { get; set; }
    }

    public class Parameters
    {
        internal readonly List<Parameter> Items = new List<Parameter>();

        public void Append(object Object)
        {
            Items.Add((Parameter)Object);
        }
    }

    public class Command
    {
        public Connection ActiveConnection { get; set; }

        public string CommandText { get; set; }

        public Parameters Parameters { get; } = new Parameters();

        public Parameter CreateParameter(string Name = "", DataTypeEnum Type = DataTypeEnum.adEmpty,
            ParameterDirectionEnum Direction = ParameterDirectionEnum.adParamInput, int Size = 0, object Value = null)
        {
            return new Parameter { Value = Value };
        }

        /// <summary>
        /// Runs CommandText with the parameters in the order of its ? marks. The first row it returns,
        /// if any, is read into the Recordset at once.
        /// </summary>
        public Recordset Execute([Optional] out object RecordsAffected, [Optional] ref object Parameters, int Options = -1)
        {
            using (SqliteCommand command = ActiveConnection.Database.CreateCommand())
            {
                command.CommandText = CommandText;
                foreach (Parameter parameter in this.Parameters.Items)
                    command.Parameters.Add(new SqliteParameter { Value = parameter.Value ?? DBNull.Value });
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    Recordset recordset = new Recordset(reader);
                    RecordsAffected = reader.RecordsAffected;
                    return recordset;
                }
            }
        }
    }

    public class Field
    {
        public object Value { get; internal set; }
    }

    public class Fields
    {
        private readonly Recordset Owner;

        internal Fields(Recordset owner)
        {
            Owner = owner;
        }

        public Field this[object Index]
        {
            get { return new Field { Value = Owner.Row[Owner.Names.IndexOf((string)Index)] }; }
        }
    }

    /// <summary>
    /// The first row of what a command returned; EOF when it returned none.
    /// </summary>
    public class Recordset
    {
        internal readonly List<string> Names = new List<string>();
        internal object[] Row;

        internal Recordset(SqliteDataReader reader)
        {
            for (int i = 0; i < reader.FieldCount; i++)
                Names.Add(reader.GetName(i));
            if (reader.Read())
            {
                Row = new object[reader.FieldCount];
                reader.GetValues(Row);
            }
        }

        public bool EOF
        {
            get { return Row == null; }
        }

        public Fields Fields
        {
            get { return new Fields(this); }
        }

        public void Close()
        {
            Row = null;
        }
    }
}
