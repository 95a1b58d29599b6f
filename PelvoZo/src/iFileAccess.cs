/*
 * Abstracts the few file system calls the settings code makes. The static Instance starts as
 * FileAccess, which forwards each call to System.IO and Environment. SetActive replaces the
 * instance for the whole process. A replacement made after UserSettings has loaded does not affect
 * the settings already cached.
 */
using System;
using System.IO;

namespace PelvoZo
{
    public abstract class iFileAccess
    {
        /// <summary>
        /// Shared by every caller of Instance, and changed only through SetActive.
        /// </summary>
        private static iFileAccess active = new FileAccess();

        public abstract string GetFolderPath(Environment.SpecialFolder folder);

        public abstract void CreateDirectory(string path);

        public abstract bool FileExists(string path);

        public abstract string FileReadAllText(string path);

        public abstract void FileWriteAllText(string path, string content);

        public static iFileAccess Instance
        {
            get
            {
                return active;
            }
        }

        public static void SetActive(iFileAccess mock)
        {
            active = mock;
        }
    }

    class FileAccess : iFileAccess
    {
        public override void CreateDirectory(string path)
        {
            Directory.CreateDirectory(path);
        }

        public override bool FileExists(string path)
        {
            return File.Exists(path);
        }

        public override string FileReadAllText(string path)
        {
            return File.ReadAllText(path);
        }

        public override string GetFolderPath(Environment.SpecialFolder folder)
        {
            return Environment.GetFolderPath(folder);
        }

        public override void FileWriteAllText(string path, string contents)
        {
            File.WriteAllText(path, contents);
        }
    }
}
