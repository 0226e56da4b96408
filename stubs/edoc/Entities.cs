// Stand-in for the entities of the eDoc Organizer On-Premise client library (not available here).
using System;

namespace EDoc.Organizer.Entities
{
    public class LabelGroup
    {
        public Guid ID { get; set; }
        public string Name { get; set; }
    }

    public class Label
    {
        public Guid ID { get; set; }
        public string Color { get; set; }
        public string Keyword { get; set; }
        public Guid LabelGroupID { get; set; }
        public int? SortOrder { get; set; }
        public bool AutoApply { get; set; }
        public string AutoApplyWords { get; set; }
    }

    public class Document
    {
        public Guid ID { get; set; }
        public string EDocID { get; set; }
        public string FileName { get; set; }
        public DateTime DateImported { get; set; }
        public string Comments { get; set; }
        public string Name { get; set; }
        public byte[] Thumbnail { get; set; }
    }

    /// <summary>A link between a document and a label, as the server keeps it.</summary>
    public class DocumentLabel
    {
        public Guid DocumentID { get; set; }
        public Guid LabelID { get; set; }
    }
}
