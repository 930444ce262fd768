// Stands in for the CredentialManagement package (a wrapper of the Windows Credential Manager),
// which is not served here. Own code written from the callers (Helpers/CredentialManagerHelper):
// each target's entry is kept in a file under the user's application-data folder.
using System;
using System.IO;
using System.Text.Json;

namespace CredentialManagement
{
    public enum CredentialType  { Generic = 1 }

    public enum PersistanceType { Session = 1, LocalComputer = 2, Enterprise = 3 }

    public class Credential : IDisposable
    {
        public string          Target          { get; set; }
        public string          Username        { get; set; }
        public string          Password        { get; set; }
        public CredentialType  Type            { get; set; } = CredentialType.Generic;
        public PersistanceType PersistanceType { get; set; } = PersistanceType.Session;

        // ── Store ─────────────────────────────────────────────────────────────

        private sealed class Entry
        {
            public string Username { get; set; }
            public string Password { get; set; }
        }

        private string FilePath
        {
            get
            {
                string dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create), "CredentialManagement");
                return Path.Combine(dir, Uri.EscapeDataString(Target) + ".cred");
            }
        }

        public bool Save()
        {
            string path = FilePath;
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, JsonSerializer.Serialize(new Entry { Username = Username, Password = Password }));
            return true;
        }

        /// <summary>Reads the entry stored under Target; false when nothing is stored.</summary>
        public bool Load()
        {
            string path = FilePath;
            if (!File.Exists(path)) return false;
            var entry = JsonSerializer.Deserialize<Entry>(File.ReadAllText(path));
            if (entry == null) return false;
            Username = entry.Username;
            Password = entry.Password;
            return true;
        }

        /// <summary>Removes the entry stored under Target; false when nothing was stored.</summary>
        public bool Delete()
        {
            string path = FilePath;
            if (!File.Exists(path)) return false;
            File.Delete(path);
            return true;
        }

        public void Dispose()
        {
            Username = null;
            Password = null;
        }
    }
}
