// Stand-in for the data-access interfaces of the eDoc Organizer On-Premise client library (not available here).
using System;
using EDoc.Organizer.Entities;
using eDoc.Organizer.OP.Common;

namespace EDoc.Organizer.IDataAccess
{
    public interface ILabelGroups
    {
        void Insert(LabelGroup labelGroup);
    }

    public interface ILabels
    {
        void Insert(Label label);
    }

    public interface IDocuments
    {
        void Insert(Document document);
        void AddLabel(Guid documentId, Guid labelId);
    }

    public interface IFiles
    {
        void FileUpload(FileData fileData);
        void FileUploadDone(FileUploadDone fileUploadDone);
    }
}
