// Stand-in for the Renlarex host: a registered DMS document (Renlarex.Shared.DMS14.DocumentRegistration). Adding the
// file copies it into the archive folder and writes a row of USysDMSDocuments.
using System;
using System.IO;

namespace Renlarex.Shared.DMS14
{
    public class DocumentRegistration
    {
        public enum CallingAction
        {
            InsertNewDocument = 0,
            ReplaceDocument = 1
        }

        private readonly Archive _archive;

        internal DocumentRegistration(Archive archive, string registrationId, string documentType, string title, string description, string parameters, string key)
        {
            _archive = archive;
            RegistrationId = registrationId;
            DocumentType = documentType;
            Title = title;
            Description = description;
            Parameters = parameters;
            Key = key;
        }

        public string RegistrationId { get; }
        public string DocumentType { get; }
        public string Title { get; }
        public string Description { get; }
        public string Parameters { get; }
        public string Key { get; }

        public ResultInformation AddDocumentToArchiv(string file, CallingAction action)
        {
            try
            {
                if (!File.Exists(file))
                    return ResultInformation.Failure(ResultInformation.Code.FAIL, "File not found: " + file);
                var man = _archive.Mandant;
                var dmsDocumentId = Guid.NewGuid().ToString("N");
                var folder = _archive.Configuration.ArchiveDirectory;
                if (string.IsNullOrWhiteSpace(folder))
                    folder = Path.Combine(Path.GetDirectoryName(man.MainDevice.DatabaseFile) ?? ".", "dms");
                Directory.CreateDirectory(folder);
                var target = Path.Combine(folder, dmsDocumentId + Path.GetExtension(file));
                File.Copy(file, target);

                var cmd = man.MainDevice.GenericConnection.CreateCommand(
                    "INSERT INTO USysDMSDocuments (DMSDocumentId, DmsID, ArchiveConfigurationID, RegistrationId, DocumentType, Title, Parameters, DocumentKey, SourceFile, FileName, UserName, Created) " +
                    "VALUES (@id, @dmsId, @conf, @reg, @type, @title, @params, @key, @source, @file, @user, GETDATE())");
                cmd.AppendInParameter("id", typeof(string), dmsDocumentId);
                cmd.AppendInParameter("dmsId", typeof(string), _archive.Configuration.DmsID);
                cmd.AppendInParameter("conf", typeof(int), _archive.Configuration.ArchiveConfigurationID);
                cmd.AppendInParameter("reg", typeof(string), RegistrationId);
                cmd.AppendInParameter("type", typeof(string), DocumentType);
                cmd.AppendInParameter("title", typeof(string), Title);
                cmd.AppendInParameter("params", typeof(string), Parameters);
                cmd.AppendInParameter("key", typeof(string), Key);
                cmd.AppendInParameter("source", typeof(string), file);
                cmd.AppendInParameter("file", typeof(string), target);
                cmd.AppendInParameter("user", typeof(string), _archive.User);
                cmd.ExecuteNonQuery();
                return ResultInformation.Success(new ArchiveDocument { DmsID = dmsDocumentId, FileName = target });
            }
            catch (Exception ex)
            {
                return ResultInformation.Failure(ResultInformation.Code.EXCEPTION, ex.Message, ex);
            }
        }
    }
}
