// Stand-in for the on-premise data-access classes of the eDoc Organizer client library (not available here).
// They hand what they are given to the stand-in server store (ServerStore.cs) after the checks a server makes:
// a login, no duplicate IDs, parents that exist.
using System;
using System.IO;
using EDoc.Organizer.Entities;
using EDoc.Organizer.IDataAccess;
using eDoc.Organizer.OP.Common;

namespace EDoc.Organizer.OnPremiseDataAccess
{
    public class LabelGroups : ILabelGroups
    {
        public void Insert(LabelGroup labelGroup)
        {
            ServiceReference.EnsureLoggedIn();
            if (labelGroup.ID == Guid.Empty || string.IsNullOrEmpty(labelGroup.Name))
                throw new ArgumentException("A label group needs an ID and a name.");
            ServerStore.Add(ServerStore.LabelGroupsKind, labelGroup.ID.ToString(), labelGroup);
        }
    }

    public class Labels : ILabels
    {
        public void Insert(Label label)
        {
            ServiceReference.EnsureLoggedIn();
            if (label.ID == Guid.Empty || string.IsNullOrEmpty(label.Keyword))
                throw new ArgumentException("A label needs an ID and a keyword.");
            if (!ServerStore.Exists(ServerStore.LabelGroupsKind, label.LabelGroupID.ToString()))
                throw new InvalidOperationException("Label group " + label.LabelGroupID + " not found.");
            ServerStore.Add(ServerStore.LabelsKind, label.ID.ToString(), label);
        }
    }

    public class Documents : IDocuments
    {
        public void Insert(Document document)
        {
            ServiceReference.EnsureLoggedIn();
            if (document.ID == Guid.Empty || string.IsNullOrEmpty(document.EDocID) || string.IsNullOrEmpty(document.FileName))
                throw new ArgumentException("A document needs an ID, an EDocID and a file name.");
            if (!File.Exists(Path.Combine(eDocOrganizerConfiguration.Instance.DocumentDirectoryPath, Path.GetFileName(document.FileName))))
                throw new InvalidOperationException("File " + document.FileName + " is not in the document directory.");
            ServerStore.Add(ServerStore.DocumentsKind, document.ID.ToString(), document);
        }

        public void AddLabel(Guid documentId, Guid labelId)
        {
            ServiceReference.EnsureLoggedIn();
            if (!ServerStore.Exists(ServerStore.DocumentsKind, documentId.ToString()))
                throw new InvalidOperationException("Document " + documentId + " not found.");
            if (!ServerStore.Exists(ServerStore.LabelsKind, labelId.ToString()))
                throw new InvalidOperationException("Label " + labelId + " not found.");
            ServerStore.Add(ServerStore.DocumentLabelsKind, documentId + "_" + labelId,
                new DocumentLabel { DocumentID = documentId, LabelID = labelId });
        }
    }

    public class Files : IFiles
    {
        public void FileUpload(FileData fileData)
        {
            ServiceReference.EnsureLoggedIn();
            ServerStore.AppendChunk(fileData);
        }

        public void FileUploadDone(FileUploadDone fileUploadDone)
        {
            ServiceReference.EnsureLoggedIn();
            ServerStore.FinishUpload(fileUploadDone);
        }
    }
}
