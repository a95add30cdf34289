// Stand-in for the ComponentOne C1.Data (outside code that can't be had here): only the members this program calls, working over ADO.NET / WinForms.
// A C1DataSet is an ADO.NET DataSet built from its C1SchemaDef; the schema text is an ADO.NET XML schema (XSD, as DataSet.WriteXmlSchema
// writes it), read from the string resource "<name>.SerializedSchemaXML". Tables, rows and views hand on to DataTable, DataRow and DataView;
// RowFilter strings go straight to DataView.RowFilter. A C1DataView is a data source through IListSource (its DataView).
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Windows.Forms;

namespace C1.Data
{
    [Flags]
    public enum DataObjectsAssemblyFlags { typedDataObjects = 1, compactFramework = 2 }

    /// <summary>Schema of one data set (ADO.NET XSD text).</summary>
    public class C1SchemaDef : Component, ISupportInitialize
    {
        public DataObjectsAssemblyFlags DataObjectsAssemblyFlags { get; set; }
        public Bitmap DummyImage { get; set; }
        public string SerializedSchemaXML { get; set; }
        public string SerializedDesignTimeOptionsXML { get; set; }
        public string GetSchemaFromResources(ComponentResourceManager resources, string name, object owner) { return resources.GetString(name + ".SerializedSchemaXML"); }
        public string GetDesignTimeOptionsFromResources(ComponentResourceManager resources, string name, object owner) { return resources.GetString(name + ".SerializedDesignTimeOptionsXML"); }
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    /// <summary>DataView that can be told to refresh its listeners.</summary>
    internal class RefreshableView : DataView
    {
        public RefreshableView(DataTable table) : base(table) { }
        public void Refresh() { OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1)); }
    }

    public class C1DataSet : Component, ISupportInitialize
    {
        private readonly DataSet mDataSet = new DataSet();
        private readonly Dictionary<string, RefreshableView> mTableViews = new Dictionary<string, RefreshableView>();
        private bool mBuilt;
        public C1DataSet() { Tables = new C1DataTableCollection(this); TableViews = new C1TableViewCollection(this); }
        public Control BindingContextCtrl { get; set; }
        public string DataLibrary { get; set; }
        public string DataLibraryUrl { get; set; }
        public string DataSetDef { get; set; }
        public string Name { get; set; }
        public string SchemaClassName { get; set; }
        public C1SchemaDef SchemaDef { get; set; }
        public CultureInfo Locale { get { return mDataSet.Locale; } set { mDataSet.Locale = value; } }
        public C1DataTableCollection Tables { get; private set; }
        public C1TableViewCollection TableViews { get; private set; }
        public void Clear() { Build(); mDataSet.Clear(); }

        internal DataTable Table(string name) { Build(); return mDataSet.Tables[name]; }
        internal RefreshableView TableView(string name)
        {
            RefreshableView view;
            if (!mTableViews.TryGetValue(name, out view)) { DataTable t = Table(name); if (t == null) return null; mTableViews[name] = view = new RefreshableView(t); }
            return view;
        }
        /// <summary>Builds the tables from the schema once it is there (keeps the locale set before).</summary>
        private void Build()
        {
            if (mBuilt || SchemaDef == null || string.IsNullOrEmpty(SchemaDef.SerializedSchemaXML)) return;
            CultureInfo locale = mDataSet.Locale;
            mDataSet.ReadXmlSchema(new StringReader(SchemaDef.SerializedSchemaXML));
            if (!string.IsNullOrEmpty(DataSetDef)) mDataSet.DataSetName = DataSetDef;
            mDataSet.Locale = locale;
            mBuilt = true;
        }
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { Build(); }
    }

    public class C1DataTableCollection
    {
        private readonly C1DataSet mOwner;
        internal C1DataTableCollection(C1DataSet owner) { mOwner = owner; }
        public C1DataTable this[string name] { get { DataTable t = mOwner.Table(name); return t == null ? null : new C1DataTable(t); } }
    }

    public class C1TableViewCollection
    {
        private readonly C1DataSet mOwner;
        internal C1TableViewCollection(C1DataSet owner) { mOwner = owner; }
        public C1TableView this[string name] { get { RefreshableView v = mOwner.TableView(name); return v == null ? null : new C1TableView(v); } }
    }

    /// <summary>A view of one table: new rows go straight into the table.</summary>
    public class C1TableView
    {
        private readonly RefreshableView mView;
        internal C1TableView(RefreshableView view) { mView = view; }
        public C1DataRow AddNew() { DataRow row = mView.Table.NewRow(); mView.Table.Rows.Add(row); return new C1DataRow(row); }
        public void Refresh() { mView.Refresh(); }
    }

    public class C1DataTable
    {
        private readonly DataTable mTable;
        internal C1DataTable(DataTable table) { mTable = table; }
        public CultureInfo Locale { get { return mTable.Locale; } set { mTable.Locale = value; } }
        public IList<DataField> Fields { get { List<DataField> l = new List<DataField>(); foreach (DataColumn c in mTable.Columns) l.Add(new DataField(c)); return l; } }
        public IList<C1DataRow> Rows { get { List<C1DataRow> l = new List<C1DataRow>(); foreach (DataRow r in mTable.Rows) l.Add(new C1DataRow(r)); return l; } }
    }

    public class DataField
    {
        private readonly DataColumn mColumn;
        internal DataField(DataColumn column) { mColumn = column; }
        public string Name { get { return mColumn.ColumnName; } }
    }

    public class C1DataRow
    {
        private readonly DataRow mRow;
        internal C1DataRow(DataRow row) { mRow = row; }
        public object this[string field] { get { return mRow[field]; } set { mRow[field] = value ?? DBNull.Value; } }
        public bool IsNull(string field) { return mRow.IsNull(field); }
    }

    /// <summary>Filtered view of one table of a C1DataSet; as a data source it hands out its ADO.NET DataView.</summary>
    public class C1DataView : Component, ISupportInitialize, IListSource
    {
        private RefreshableView mView;
        private string mRowFilter = "";
        public Control BindingContextCtrl { get; set; }
        public C1DataSet DataSet { get; set; }
        public string TableName { get; set; }
        public string TableViewName { get; set; }
        public C1DataTable DataTable { get { DataTable t = DataSet.Table(TableName); return t == null ? null : new C1DataTable(t); } }
        public string RowFilter
        {
            get { return mView == null ? mRowFilter : mView.RowFilter; }
            set { mRowFilter = value ?? ""; if (mView != null) mView.RowFilter = mRowFilter; }
        }
        public void Refresh() { View.Refresh(); }
        private RefreshableView View
        {
            get
            {
                if (mView == null) { mView = new RefreshableView(DataSet.Table(TableName)); mView.RowFilter = mRowFilter; }
                return mView;
            }
        }
        bool IListSource.ContainsListCollection { get { return false; } }
        IList IListSource.GetList() { return View; }
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }
}
