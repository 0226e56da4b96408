/*
 * Builds a typed DataSet by hand. The abstract Table base adds columns and makes each table create
 * its own row class. Each concrete table declares its columns and primary key in its constructor.
 * Each row class reads its cells through the shared Get helper, which throws on DBNull, so some
 * nullable columns come with IsXxxNull methods to call before reading. The set's constructor adds
 * the four tables first and the three relations after, because a relation can only join columns
 * that already belong to tables in this set.
 */
using System;
using System.Data;

namespace eDoc.Organizer.OP.Migration.Utility
{
    /// <summary>
    /// Typed DataSet for a backup's XML: label groups (Categories), labels (Tags), Documents and their
    /// links (DocumentTags). The relations cascade a changed parent ID down to the child rows, so the
    /// new IDs given before the migration reach Tags.CategoryID and DocumentTags.DocumentID/TagID.
    /// </summary>
    public class BackupDataSet : DataSet
    {
        public CategoriesDataTable Categories { get; }
        public TagsDataTable Tags { get; }
        public DocumentsDataTable Documents { get; }
        public DocumentTagsDataTable DocumentTags { get; }

        public BackupDataSet()
        {
            // Tables are added before the relations below, because Relations.Add needs both
            // columns to belong to tables already in this set.
            DataSetName = "BackupDataSet";
            Categories = new CategoriesDataTable();
            Tags = new TagsDataTable();
            Documents = new DocumentsDataTable();
            DocumentTags = new DocumentTagsDataTable();
            Tables.Add(Categories);
            Tables.Add(Tags);
            Tables.Add(Documents);
            Tables.Add(DocumentTags);
            // Each relation also makes a ForeignKeyConstraint whose UpdateRule is Cascade.
            Relations.Add("FK_Categories_Tags", Categories.IDColumn, Tags.CategoryIDColumn);
            // Besides the cascade on update, the default ForeignKeyConstraint also cascades
            // deletes, and while EnforceConstraints is on it rejects a child row whose parent ID
            // is not in the parent table. A Tags row whose CategoryID names no Categories row
            // therefore cannot be added.
            Relations.Add("FK_Documents_DocumentTags", Documents.IDColumn, DocumentTags.DocumentIDColumn);
            Relations.Add("FK_Tags_DocumentTags", Tags.IDColumn, DocumentTags.TagIDColumn);
        }

        /// <summary>Reads a column that must hold a value, as generated typed rows do.</summary>
        private static T Get<T>(DataRow row, DataColumn column)
        {
            // Get has no null check of its own; a nullable column is read safely only after its
            // IsXxxNull method returns false. For example, a Tags row with no SortOrder holds
            // DBNull, so SortOrder throws StrongTypingException unless IsSortOrderNull() is
            // checked first.
            object value = row[column];
            if (value is DBNull)
                throw new StrongTypingException("The value for column '" + column.ColumnName + "' in table '" + column.Table.TableName + "' is DBNull.");
            // This is an unboxing cast, so T must match the column's DataType exactly. An int
            // column read as long would throw InvalidCastException.
            return (T)value;
        }

        /// <summary>
        /// Inheriting TypedTableBase&lt;TRow&gt; lets LINQ enumerate the table as TRow without
        /// Cast. Subclasses must also override NewRowFromBuilder, or NewRow would build plain
        /// DataRows that the typed rows' casts reject.
        /// </summary>
        public abstract class Table<TRow> : TypedTableBase<TRow> where TRow : DataRow
        {
            protected Table(string name)
            {
                TableName = name;
            }

            public int Count
            {
                get { return Rows.Count; }
            }

            /// <summary>
            /// The ID and foreign-key columns pass allowNull false, so a row missing one of those
            /// values is refused when it is added, not when it is read.
            /// </summary>
            protected DataColumn Add(string name, Type type, bool allowNull = true)
            {
                DataColumn column = Columns.Add(name, type);
                column.AllowDBNull = allowNull;
                return column;
            }

            /// <summary>
            /// DataTable uses this type when it allocates row arrays, so it must match the class
            /// that NewRowFromBuilder returns.
            /// </summary>
            protected override Type GetRowType()
            {
                return typeof(TRow);
            }
        }

        public class CategoriesDataTable : Table<CategoriesRow>
        {
            public DataColumn IDColumn { get; }
            public DataColumn NameColumn { get; }

            public CategoriesDataTable() : base("Categories")
            {
                IDColumn = Add("ID", typeof(Guid), false);
                NameColumn = Add("Name", typeof(string));
                // The primary key makes ID unique and lets Rows.Find look up a category; the
                // relation to Tags keys on this column.
                PrimaryKey = new[] { IDColumn };
            }

            /// <summary>
            /// CreateInstance is called by Clone and Copy, so a copy of this table is again a
            /// CategoriesDataTable with the same columns.
            /// </summary>
            protected override DataTable CreateInstance() { return new CategoriesDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CategoriesRow(builder); }
        }

        public class CategoriesRow : DataRow
        {
            private readonly CategoriesDataTable table;
            /// <summary>
            /// The cast holds because only CategoriesDataTable.NewRowFromBuilder constructs this
            /// row. Caching the table gives the property getters direct access to its column
            /// objects.
            /// </summary>
            internal CategoriesRow(DataRowBuilder builder) : base(builder) { table = (CategoriesDataTable)Table; }

            public Guid ID { get { return Get<Guid>(this, table.IDColumn); } set { this[table.IDColumn] = value; } }
            public string Name { get { return Get<string>(this, table.NameColumn); } set { this[table.NameColumn] = value; } }
        }

        public class TagsDataTable : Table<TagsRow>
        {
            public DataColumn IDColumn { get; }
            public DataColumn ColorColumn { get; }
            public DataColumn KeywordColumn { get; }
            public DataColumn CategoryIDColumn { get; }
            public DataColumn SortOrderColumn { get; }
            public DataColumn AutoApplyColumn { get; }
            public DataColumn AutoApplyWordsColumn { get; }

            public TagsDataTable() : base("Tags")
            {
                IDColumn = Add("ID", typeof(Guid), false);
                ColorColumn = Add("Color", typeof(string));
                KeywordColumn = Add("Keyword", typeof(string));
                // CategoryID cannot be null, so every tag must belong to a category; the
                // FK_Categories_Tags relation also requires that category to exist.
                CategoryIDColumn = Add("CategoryID", typeof(Guid), false);
                SortOrderColumn = Add("SortOrder", typeof(int));
                AutoApplyColumn = Add("AutoApply", typeof(bool));
                AutoApplyWordsColumn = Add("AutoApplyWords", typeof(string));
                PrimaryKey = new[] { IDColumn };
            }

            protected override DataTable CreateInstance() { return new TagsDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new TagsRow(builder); }
        }

        public class TagsRow : DataRow
        {
            private readonly TagsDataTable table;
            internal TagsRow(DataRowBuilder builder) : base(builder) { table = (TagsDataTable)Table; }

            public Guid ID { get { return Get<Guid>(this, table.IDColumn); } set { this[table.IDColumn] = value; } }
            public string Color { get { return Get<string>(this, table.ColorColumn); } set { this[table.ColorColumn] = value; } }
            public string Keyword { get { return Get<string>(this, table.KeywordColumn); } set { this[table.KeywordColumn] = value; } }
            public Guid CategoryID { get { return Get<Guid>(this, table.CategoryIDColumn); } set { this[table.CategoryIDColumn] = value; } }
            public int SortOrder { get { return Get<int>(this, table.SortOrderColumn); } set { this[table.SortOrderColumn] = value; } }
            public bool AutoApply { get { return Get<bool>(this, table.AutoApplyColumn); } set { this[table.AutoApplyColumn] = value; } }
            public string AutoApplyWords { get { return Get<string>(this, table.AutoApplyWordsColumn); } set { this[table.AutoApplyWordsColumn] = value; } }

            /// <summary>
            /// SortOrder is optional in the backup; call this before reading SortOrder, whose
            /// getter throws on DBNull.
            /// </summary>
            public bool IsSortOrderNull() { return IsNull(table.SortOrderColumn); }
            public bool IsAutoApplyWordsNull() { return IsNull(table.AutoApplyWordsColumn); }
        }

        public class DocumentsDataTable : Table<DocumentsRow>
        {
            public DataColumn IDColumn { get; }
            public DataColumn FileNameColumn { get; }
            public DataColumn DateImportedColumn { get; }
            public DataColumn CommentsColumn { get; }
            public DataColumn NameColumn { get; }

            public DocumentsDataTable() : base("Documents")
            {
                IDColumn = Add("ID", typeof(Guid), false);
                FileNameColumn = Add("FileName", typeof(string));
                // Typed DateTime, so reading XML parses the element text as a date; text that does
                // not parse fails the load.
                DateImportedColumn = Add("DateImported", typeof(DateTime));
                CommentsColumn = Add("Comments", typeof(string));
                NameColumn = Add("Name", typeof(string));
                PrimaryKey = new[] { IDColumn };
            }

            protected override DataTable CreateInstance() { return new DocumentsDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new DocumentsRow(builder); }
        }

        public class DocumentsRow : DataRow
        {
            private readonly DocumentsDataTable table;
            internal DocumentsRow(DataRowBuilder builder) : base(builder) { table = (DocumentsDataTable)Table; }

            public Guid ID { get { return Get<Guid>(this, table.IDColumn); } set { this[table.IDColumn] = value; } }
            public string FileName { get { return Get<string>(this, table.FileNameColumn); } set { this[table.FileNameColumn] = value; } }
            public DateTime DateImported { get { return Get<DateTime>(this, table.DateImportedColumn); } set { this[table.DateImportedColumn] = value; } }
            public string Comments { get { return Get<string>(this, table.CommentsColumn); } set { this[table.CommentsColumn] = value; } }
            public string Name { get { return Get<string>(this, table.NameColumn); } set { this[table.NameColumn] = value; } }

            /// <summary>
            /// Comments and Name are optional; check these before reading the matching getters,
            /// which throw on DBNull.
            /// </summary>
            public bool IsCommentsNull() { return IsNull(table.CommentsColumn); }
            public bool IsNameNull() { return IsNull(table.NameColumn); }
        }

        public class DocumentTagsDataTable : Table<DocumentTagsRow>
        {
            public DataColumn DocumentIDColumn { get; }
            public DataColumn TagIDColumn { get; }

            /// <summary>
            /// No primary key is set here, so the same document and tag pair may appear more than
            /// once. The two relations still require both IDs to exist in their parent tables.
            /// </summary>
            public DocumentTagsDataTable() : base("DocumentTags")
            {
                DocumentIDColumn = Add("DocumentID", typeof(Guid), false);
                TagIDColumn = Add("TagID", typeof(Guid), false);
            }

            protected override DataTable CreateInstance() { return new DocumentTagsDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new DocumentTagsRow(builder); }
        }

        public class DocumentTagsRow : DataRow
        {
            private readonly DocumentTagsDataTable table;
            internal DocumentTagsRow(DataRowBuilder builder) : base(builder) { table = (DocumentTagsDataTable)Table; }

            public Guid DocumentID { get { return Get<Guid>(this, table.DocumentIDColumn); } set { this[table.DocumentIDColumn] = value; } }
            public Guid TagID { get { return Get<Guid>(this, table.TagIDColumn); } set { this[table.TagIDColumn] = value; } }
        }
    }
}
