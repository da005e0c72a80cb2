// A stand-in for what the Office hosts share: a file opened from a path and the collections of
// opened files, because the Office hosts can't be had here. The window of a host comes from the
// window-manager stand-in in weldaVo.Utilities.IWorkNativeMethods.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;

namespace OfficeStandIns
{
    /// <summary>
    /// A file a host opened from a path.
    /// </summary>
    public abstract class OpenedFile
    {
        protected OpenedFile(string fileName)
        {
            if (!File.Exists(fileName))
            {
                throw new FileNotFoundException("The file could not be found.", fileName);
            }
            FullName = System.IO.Path.GetFullPath(fileName);
            ReadOnly = (File.GetAttributes(FullName) & FileAttributes.ReadOnly) != 0;
        }

        public string FullName { get; }
        public string Name => System.IO.Path.GetFileName(FullName);
        public string Path => System.IO.Path.GetDirectoryName(FullName);
        public bool ReadOnly { get; protected set; }
    }

    /// <summary>
    /// Opened items of a host in the order they were opened; the indexer is one-based.
    /// </summary>
    public class FileCollection<T> : IEnumerable<T> where T : class
    {
        protected readonly List<T> Items = new List<T>();

        public int Count => Items.Count;

        public T this[int index] => Items[index - 1];

        internal void Add(T item) => Items.Add(item);

        internal bool Remove(T item) => Items.Remove(item);

        internal T Find(Func<T, bool> match) => Items.Find(i => match(i));

        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
