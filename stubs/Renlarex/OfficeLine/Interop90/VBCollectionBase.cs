// Stand-in for the Renlarex host: the base of the COM collection wrappers (Renlarex.OfficeLine.Interop90.VBCollectionBase)
// over a .NET list; an item is handed out as a new wrapper TWrapper(real item), by 0-based index or (GetRealItem) by key.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Interop90
{
    public abstract class VBCollectionBase<TWrapper, TReal> : VBCollectionRealItems<TReal>, IEnumerable
    {
        protected abstract IEnumerator GetRealEnumerator { get; }
        protected abstract IList<TReal> GetRealList { get; }

        private static TWrapper Wrap(object real) => real == null ? default(TWrapper) : (TWrapper)Activator.CreateInstance(typeof(TWrapper), real);

        /// <summary>A string is a key (GetRealItem), anything else a 0-based index.</summary>
        public TWrapper this[object index] => index is string key ? Wrap(RealItem(key)) : Wrap(GetRealList[Convert.ToInt32(index)]);

        public void RemoveAt(int index) => GetRealList.RemoveAt(index);

        public IEnumerator GetEnumerator()
        {
            var real = GetRealEnumerator;
            while (real.MoveNext()) yield return Wrap(real.Current);
        }
    }
}

namespace Renlarex.OfficeLine.Interop90
{
    /// <summary>The wrappers' GetRealItem(key) (a VB property with a parameter: a C# indexer of that name).</summary>
    public abstract class VBCollectionRealItems<TReal>
    {
        [System.Runtime.CompilerServices.IndexerName("GetRealItem")]
        protected abstract TReal this[string key] { get; }
        internal TReal RealItem(string key) => this[key];
    }
}
