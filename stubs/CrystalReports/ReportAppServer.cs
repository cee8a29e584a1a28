// Stands in for CrystalDecisions.ReportAppServer.* (Crystal Reports runtime): the report client document, its database
// controller, rowset controller and table model, and the object format read for hyperlinks.
using System.Collections.Generic;
using CrystalDecisions.ReportAppServer.Controllers;
using CrystalDecisions.ReportAppServer.DataDefModel;
using CrystalDecisions.Shared;

namespace CrystalDecisions.ReportAppServer.ClientDoc
{
    /// <summary>
    /// ReportClientDocument acts as its own database controller, so DatabaseController.Database and
    /// Database lead to the same ClientDatabase. ReportFile fills that database's ClientTables and
    /// ClientTableLinks lists, and RowsetController hands back the SQL text given at construction.
    /// </summary>
    public interface ISCDReportClientDocument
    {
        ISCRDatabaseController DatabaseController { get; }
        ISCRDatabase Database { get; }
        RowsetController RowsetController { get; }
    }

    /// <summary>Public with public members, so late-bound (dynamic) callers reach them too.</summary>
    public class ReportClientDocument : ISCDReportClientDocument, ISCRDatabaseController
    {
        internal ReportClientDocument(ClientDatabase database, string sqlStatement)
        {
            Database = database;
            RowsetController = new RowsetController(sqlStatement);
        }

        public ISCRDatabaseController DatabaseController => this;
        public ClientDatabase Database { get; }
        ISCRDatabase ISCDReportClientDocument.Database => Database;
        ISCRDatabase ISCRDatabaseController.Database => Database;
        public RowsetController RowsetController { get; }
    }
}

namespace CrystalDecisions.ReportAppServer.Controllers
{
    public interface ISCRDatabaseController
    {
        ISCRDatabase Database { get; }
    }

    public class RowsetController
    {
        private readonly string sqlStatement;
        internal RowsetController(string sqlStatement) { this.sqlStatement = sqlStatement; }

        /// <summary>The SQL statement the report file holds as saved by its engine; empty when it holds none.</summary>
        public string GetSQLStatement(object groupPath, out string linkOptionsUsed)
        {
            // groupPath is ignored and linkOptionsUsed is always empty in this stub, unlike the
            // real controller, which builds the statement for the group path it is given.
            linkOptionsUsed = "";
            return sqlStatement ?? "";
        }
    }
}

namespace CrystalDecisions.ReportAppServer.DataDefModel
{
    /// <summary>Raw join type of a client document link; 3 is a full outer join.</summary>
    public enum CrTableJoinTypeEnum { Equal = 0, LeftOuter = 1, RightOuter = 2, FullOuter = 3 }

    public interface ISCRTable
    {
        string Name { get; }
        string QualifiedName { get; }
    }

    public interface ISCRCommandTable : ISCRTable
    {
        string CommandText { get; }
    }

    public interface ISCRTables
    {
        int Count { get; }
        ISCRTable this[int index] { get; }
    }

    public interface ISCRTableLink
    {
        int JoinType { get; }
    }

    public interface ISCRTableLinks
    {
        int Count { get; }
        ISCRTableLink this[int index] { get; }
    }

    public interface ISCRDatabase
    {
        ISCRTables Tables { get; }
        ISCRTableLinks TableLinks { get; }
    }

    public class ClientDatabase : ISCRDatabase
    {
        public ClientTables Tables { get; } = new ClientTables();
        public ClientTableLinks TableLinks { get; } = new ClientTableLinks();
        ISCRTables ISCRDatabase.Tables => Tables;
        ISCRTableLinks ISCRDatabase.TableLinks => TableLinks;
    }

    public class ClientTable : ISCRTable
    {
        public string Name { get; set; }
        public string QualifiedName { get; set; }
    }

    public class ClientCommandTable : ClientTable, ISCRCommandTable
    {
        public string CommandText { get; set; }
    }

    public class ClientTableLink : ISCRTableLink
    {
        public int JoinType { get; set; }
    }

    public class ClientTables : StandInList<ISCRTable>, ISCRTables
    {
        internal void Add(ISCRTable table) => Items.Add(table);
    }

    public class ClientTableLinks : StandInList<ISCRTableLink>, ISCRTableLinks
    {
        internal void Add(ISCRTableLink link) => Items.Add(link);
    }
}

namespace CrystalDecisions.ReportAppServer.ReportDefModel
{
    public enum CrHyperlinkTypeEnum { crHyperlinkTypeUndefined, crHyperlinkTypeURL }

    public interface ISCRObjectFormat
    {
        CrHyperlinkTypeEnum HyperlinkType { get; }
        string HyperlinkText { get; }
    }

    public class ClientObjectFormat : ISCRObjectFormat
    {
        public CrHyperlinkTypeEnum HyperlinkType { get; set; }
        public string HyperlinkText { get; set; }
    }
}
