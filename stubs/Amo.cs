// Stand-in for Analysis Services: the AMO side (Microsoft.AnalysisServices). Only the types and
// members that the parts call; the object tree is read from the server's file on Connect and on
// every Refresh, and objects already handed out are updated in place.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.AnalysisServices
{
    public class AmoException : Exception
    {
        public AmoException(string message) : base(message) { }
    }

    public enum AnalysisState { Processed, PartiallyProcessed, Unprocessed, NotProcessed, Processing }

    public enum RefreshType { LoadedObjectsOnly }

    /// <summary>Anything the server file describes: its attributes fill the properties of the same name.</summary>
    public abstract class ModelObject
    {
        internal ModelObject Owner;

        /// <summary>The attribute that tells two objects of one collection apart.</summary>
        internal virtual string KeyAttribute => "ID";

        internal string Key => Convert.ToString(GetType().GetProperty(KeyAttribute).GetValue(this));

        internal virtual void Load(XElement e)
        {
            StandinServer.Fill(this, e);
        }

        internal T Ancestor<T>() where T : ModelObject
        {
            ModelObject o = Owner;
            while (o != null && !(o is T)) o = o.Owner;
            return (T)o;
        }
    }

    public abstract class NamedObject : ModelObject
    {
        public string ID { get; set; }
        public string Name { get; set; }
    }

    public abstract class MajorObject : NamedObject
    {
        public string Description { get; set; }
        public DateTime CreatedTimestamp { get; set; }
        public DateTime LastSchemaUpdate { get; set; }

        /// <summary>Re-reads the server's file.</summary>
        public virtual void Refresh()
        {
            // Refreshing any object re-reads the whole server file and every collection, where AMO
            // refreshes just this object; an object with no Server ancestor gets null here and
            // throws NullReferenceException.
            Ancestor<Server>().Refresh();
        }
    }

    /// <summary>
    /// Unlike AMO's collections, this one has no Add, Remove or indexer, so objects enter only
    /// through Sync. Find compares the key attribute as text, so a Translation whose Language is
    /// 1033 is found with "1033".
    /// </summary>
    public sealed class ModelCollection<T> : IEnumerable<T> where T : ModelObject, new()
    {
        private readonly List<T> items = new List<T>();

        public int Count => items.Count;

        public bool Contains(string key) => Find(key) != null;

        public T Find(string key) => items.FirstOrDefault(i => i.Key == key);

        public IEnumerator<T> GetEnumerator() => items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();

        /// <summary>Keeps the objects whose key is still there, loads them anew, adds the new ones.</summary>
        internal void Sync(ModelObject owner, IEnumerable<XElement> elements)
        {
            string keyAttribute = new T().KeyAttribute;
            List<T> next = new List<T>();
            foreach (XElement e in elements)
            {
                T item = Find((string)e.Attribute(keyAttribute)) ?? new T();
                item.Owner = owner;
                item.Load(e);
                next.Add(item);
            }
            items.Clear();
            items.AddRange(next);
        }
    }

    public class Server : MajorObject
    {
        private StandinServer host;
        private StandinSession session;

        public string ProductName { get; set; }
        public string Version { get; set; }
        public string Edition { get; set; }
        public ModelCollection<Database> Databases { get; } = new ModelCollection<Database>();
        public ModelCollection<Role> Roles { get; } = new ModelCollection<Role>();
        public ModelCollection<Trace> Traces { get; } = new ModelCollection<Trace>();
        public ModelCollection<Assembly> Assemblies { get; } = new ModelCollection<Assembly>();

        public string SessionID => session?.Id;

        /// <summary>False before Connect and once the session has been cancelled.</summary>
        public bool Connected => session != null && !session.Ended;

        /// <summary>Opens a session on the server that "Data Source" names and reads its objects.</summary>
        public void Connect(string connectionString)
        {
            StandinServer server = StandinServer.For(connectionString);
            if (server == null)
            {
                throw new AmoException("A connection cannot be made to " + StandinServer.Part(connectionString, "Data Source") + ".");
            }
            host = server;
            session = server.Open(connectionString);
            ID = Name = StandinServer.Part(connectionString, "Data Source");
            Refresh();
        }

        public override void Refresh()
        {
            Load(host.Load());
        }

        public void Refresh(bool full, RefreshType type)
        {
            // Both arguments are ignored and the whole file is re-read, whereas AMO uses them to
            // choose how much to refresh.
            Refresh();
        }

        /// <summary>Ends the session.</summary>
        public void Disconnect()
        {
            if (session != null) host.Close(session);
        }

        /// <summary>
        /// Returns nothing and reports a failing command by throwing AmoException, where AMO's
        /// Execute returns an XmlaResultCollection that carries the server's messages.
        /// </summary>
        public void Execute(string command)
        {
            if (!Connected) throw new AmoException("The connection is not open.");
            host.Execute(session, command);
        }

        internal override void Load(XElement e)
        {
            base.Load(e);
            Databases.Sync(this, e.Elements("Database"));
            Roles.Sync(this, e.Elements("Role"));
            Traces.Sync(this, e.Elements("Trace"));
            Assemblies.Sync(this, e.Elements("Assembly"));
        }
    }

    public class Database : MajorObject
    {
        public DateTime LastProcessed { get; set; }
        public DateTime LastUpdate { get; set; }
        public AnalysisState State { get; set; }
        public string Collation { get; set; }
        public int CompatibilityLevel { get; set; }
        public int Language { get; set; }
        public long EstimatedSize { get; set; }
        public string ModelType { get; set; }
        public int ProcessingPriority { get; set; }
        public string ReadWriteMode { get; set; }
        public string DbStorageLocation { get; set; }
        public ModelCollection<Account> Accounts { get; } = new ModelCollection<Account>();
        public ModelCollection<Assembly> Assemblies { get; } = new ModelCollection<Assembly>();
        public ModelCollection<Cube> Cubes { get; } = new ModelCollection<Cube>();
        public ModelCollection<DatabasePermission> DatabasePermissions { get; } = new ModelCollection<DatabasePermission>();
        public ModelCollection<DataSource> DataSources { get; } = new ModelCollection<DataSource>();
        public ModelCollection<DataSourceView> DataSourceViews { get; } = new ModelCollection<DataSourceView>();
        public ModelCollection<Dimension> Dimensions { get; } = new ModelCollection<Dimension>();
        public ModelCollection<MiningStructure> MiningStructures { get; } = new ModelCollection<MiningStructure>();
        public ModelCollection<Role> Roles { get; } = new ModelCollection<Role>();
        public ModelCollection<Translation> Translations { get; } = new ModelCollection<Translation>();

        internal override void Load(XElement e)
        {
            base.Load(e);
            Accounts.Sync(this, e.Elements("Account"));
            Assemblies.Sync(this, e.Elements("Assembly"));
            Cubes.Sync(this, e.Elements("Cube"));
            DatabasePermissions.Sync(this, e.Elements("DatabasePermission"));
            DataSources.Sync(this, e.Elements("DataSource"));
            DataSourceViews.Sync(this, e.Elements("DataSourceView"));
            Dimensions.Sync(this, e.Elements("Dimension"));
            MiningStructures.Sync(this, e.Elements("MiningStructure"));
            Roles.Sync(this, e.Elements("Role"));
            Translations.Sync(this, e.Elements("Translation"));
        }
    }

    public class Account : ModelObject
    {
        internal override string KeyAttribute => "AccountType";

        public string AccountType { get; set; }
        public List<string> Aliases { get; } = new List<string>();

        internal override void Load(XElement e)
        {
            base.Load(e);
            Aliases.Clear();
            Aliases.AddRange(e.Elements("Alias").Select(a => a.Value));
        }
    }

    public class Assembly : MajorObject
    {
        public bool IsLoaded { get; set; }
    }

    public class Cube : MajorObject
    {
        public ModelCollection<MeasureGroup> MeasureGroups { get; } = new ModelCollection<MeasureGroup>();

        internal override void Load(XElement e)
        {
            base.Load(e);
            MeasureGroups.Sync(this, e.Elements("MeasureGroup"));
        }
    }

    public class MeasureGroup : MajorObject
    {
        public Cube Parent => Ancestor<Cube>();
        public Database ParentDatabase => Ancestor<Database>();
        public Server ParentServer => Ancestor<Server>();
        public ModelCollection<Partition> Partitions { get; } = new ModelCollection<Partition>();

        internal override void Load(XElement e)
        {
            base.Load(e);
            Partitions.Sync(this, e.Elements("Partition"));
        }
    }

    public class Partition : MajorObject
    {
        public MeasureGroup Parent => Ancestor<MeasureGroup>();
        public Cube ParentCube => Ancestor<Cube>();
        public Database ParentDatabase => Ancestor<Database>();
        public Server ParentServer => Ancestor<Server>();
        public DateTime LastProcessed { get; set; }
        public AnalysisState State { get; set; }
        public long EstimatedRows { get; set; }
        public long EstimatedSize { get; set; }
        public string Type { get; set; }
        public string ProcessingMode { get; set; }
        public string CurrentStorageMode { get; set; }
        public string RemoteDataSourceID { get; set; }
        public string StorageLocation { get; set; }
        public string AggregationDesignID { get; set; }
        public string AggregationPrefix { get; set; }
        public int ProcessingPriority { get; set; }
        internal string DataSourceID { get; set; }

        /// <summary>The data source of the partition's database that DataSourceID names.</summary>
        public DataSource DataSource => ParentDatabase.DataSources.Find(DataSourceID);
    }

    public class DatabasePermission : NamedObject { }

    public class DataSource : MajorObject
    {
        public string ConnectionString { get; set; }
        public int MaxActiveConnections { get; set; }
        public ImpersonationInfo ImpersonationInfo { get; } = new ImpersonationInfo();
        public ModelCollection<DataSourcePermission> DataSourcePermissions { get; } = new ModelCollection<DataSourcePermission>();

        internal override void Load(XElement e)
        {
            base.Load(e);
            StandinServer.Fill(ImpersonationInfo, e.Element("ImpersonationInfo") ?? new XElement("ImpersonationInfo"));
            DataSourcePermissions.Sync(this, e.Elements("DataSourcePermission"));
        }
    }

    public class ImpersonationInfo
    {
        public string ImpersonationMode { get; set; }
    }

    public class DataSourcePermission : NamedObject { }

    public class DataSourceView : NamedObject { }

    public class Dimension : NamedObject
    {
        public ModelCollection<DimensionAttribute> Attributes { get; } = new ModelCollection<DimensionAttribute>();
        public ModelCollection<DimensionPermission> DimensionPermissions { get; } = new ModelCollection<DimensionPermission>();
        public ModelCollection<Hierarchy> Hierarchies { get; } = new ModelCollection<Hierarchy>();
        public ModelCollection<Relationship> Relationships { get; } = new ModelCollection<Relationship>();
        public ModelCollection<Translation> Translations { get; } = new ModelCollection<Translation>();

        internal override void Load(XElement e)
        {
            base.Load(e);
            Attributes.Sync(this, e.Elements("Attribute"));
            DimensionPermissions.Sync(this, e.Elements("DimensionPermission"));
            Hierarchies.Sync(this, e.Elements("Hierarchy"));
            Relationships.Sync(this, e.Elements("Relationship"));
            Translations.Sync(this, e.Elements("Translation"));
        }
    }

    public class DimensionAttribute : NamedObject { }

    public class DimensionPermission : NamedObject { }

    public class Hierarchy : NamedObject { }

    public class Relationship : NamedObject { }

    public class MiningStructure : NamedObject { }

    public class Role : MajorObject
    {
        public bool IsLoaded { get; set; }
        public ModelCollection<RoleMember> Members { get; } = new ModelCollection<RoleMember>();

        internal override void Load(XElement e)
        {
            base.Load(e);
            Members.Sync(this, e.Elements("Member"));
        }
    }

    public class RoleMember : ModelObject
    {
        internal override string KeyAttribute => "Sid";

        public string Name { get; set; }
        public string Sid { get; set; }
    }

    public class Trace : MajorObject
    {
        public bool AutoRestart { get; set; }
        public bool IsStarted { get; set; }
        public bool LogFileAppend { get; set; }
        public string LogFileName { get; set; }
        public bool LogFileRollover { get; set; }
        public int LogFileSize { get; set; }
        public DateTime StopTime { get; set; }
        public ModelCollection<TraceEvent> Events { get; } = new ModelCollection<TraceEvent>();

        internal override void Load(XElement e)
        {
            base.Load(e);
            Events.Sync(this, e.Elements("Event"));
        }
    }

    public class TraceEvent : ModelObject
    {
        internal override string KeyAttribute => "EventID";

        public int EventID { get; set; }
    }

    public class Translation : ModelObject
    {
        internal override string KeyAttribute => "Language";

        public int Language { get; set; }
        public string Caption { get; set; }
    }
}
