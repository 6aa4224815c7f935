// Stand-in for the Renlarex host: the host's error/warning list (ApplicationStateInfo) and its items.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Renlarex.OfficeLine.Shared
{
    public enum ApplicationStateSeverity
    {
        Information = 0,
        Warning = 1,
        Error = 2,
        Failure = 3,
        ApplicationStateSeverityCritical = Failure,
        // a failure that stops the process (102)
        Stop = Failure,
        // the name the MDE release (015) uses
        Critical = Failure
    }

    public class ApplicationStateInfoItem
    {
        public ApplicationStateInfoItem() : this(ApplicationStateSeverity.Error) { }
        public ApplicationStateInfoItem(ApplicationStateSeverity severity) { Severity = severity; }
        public ApplicationStateInfoItem(int number, string description, ApplicationStateSeverity severity) : this(number, description, null, severity) { }
        public ApplicationStateInfoItem(int number, string description, string source) : this(ApplicationStateSeverity.Error)
        {
            Number = number;
            Description = description;
            Source = source;
        }
        public ApplicationStateInfoItem(int number, string description, string source, ApplicationStateSeverity severity) : this(number, description, source)
        {
            Severity = severity;
        }

        public int Number { get; set; }
        public string Description { get; set; }
        public string Detail { get; set; }
        public string Source { get; set; }
        public ApplicationStateSeverity Severity { get; set; }

        public override string ToString() => (Severity == ApplicationStateSeverity.Error ? "" : Severity + ": ") + Description;
    }

    public class ApplicationStateInfo : IEnumerable<ApplicationStateInfoItem>, IErrors
    {
        private readonly List<ApplicationStateInfoItem> _items = new List<ApplicationStateInfoItem>();

        /// <summary>Put in front of every description added afterwards.</summary>
        public string ParentErrorPrefix { get; set; }

        public int Count => _items.Count;
        public int NumberOfErrors => _items.Count(i => i.Severity == ApplicationStateSeverity.Error);
        public int NumberOfWarnings => _items.Count(i => i.Severity == ApplicationStateSeverity.Warning);
        public ApplicationStateInfoItem this[int index] => _items[index];
        public IEnumerable<ApplicationStateInfoItem> Errors => _items.Where(i => i.Severity == ApplicationStateSeverity.Error).ToList();
        public IEnumerable<ApplicationStateInfoItem> Warnings => _items.Where(i => i.Severity == ApplicationStateSeverity.Warning).ToList();

        public void Add(ApplicationStateInfoItem item)
        {
            if (!string.IsNullOrEmpty(ParentErrorPrefix)) item.Description = ParentErrorPrefix + item.Description;
            _items.Add(item);
        }

        /// <summary>Takes over every item of another list.</summary>
        public void Add(ApplicationStateInfo other)
        {
            if (other == null || ReferenceEquals(other, this)) return;
            foreach (var i in other._items.ToList()) Add(i);
        }

        public bool IsEmpty() => _items.Count == 0;

        /// <summary>Moves every item to <paramref name="target"/>; this list is empty afterwards.</summary>
        public void MoveTo(ApplicationStateInfo target)
        {
            if (target == null || ReferenceEquals(target, this)) return;
            target.Add(this);
            _items.Clear();
        }
        public bool Remove(ApplicationStateInfoItem item) => _items.Remove(item);
        public ApplicationStateInfoItem AppendWarning(int number, string description, params object[] args) => AppendWarning(number, string.Format(description, args));

        public void AddRange(IEnumerable<ApplicationStateInfoItem> items)
        {
            foreach (var i in items.ToList()) Add(i);
        }

        public ApplicationStateInfoItem AppendError(int number, string description) => Append(number, description, null, ApplicationStateSeverity.Error);
        /// <summary>The text is the detail of the error (188 Sammelrueckmeldung, 171); a description with {0} takes it as its
        /// argument (021's open sub-orders, 060's RFID reason).</summary>
        public ApplicationStateInfoItem AppendError(int number, string description, string detail)
        {
            var item = Append(number, description != null && description.Contains("{0}") ? string.Format(description, detail) : description, null, ApplicationStateSeverity.Error);
            item.Detail = detail;
            return item;
        }
        public ApplicationStateInfoItem AppendErrorWithSource(int number, string description, string source) => Append(number, description, source, ApplicationStateSeverity.Error);
        /// <summary>With arguments: $1, $2, ... in the description stand for them.</summary>
        public ApplicationStateInfoItem AppendErrorWithSource(int number, string description, string source, params object[] args)
        {
            for (var i = args.Length; i >= 1; i--)
                description = description.Replace("$" + i, Convert.ToString(args[i - 1]));
            return AppendErrorWithSource(number, description, source);
        }
        public ApplicationStateInfoItem AppendWarning(int number, string description) => Append(number, description, null, ApplicationStateSeverity.Warning);
        public ApplicationStateInfoItem AppendWarningWithSource(int number, string description, string source) => Append(number, description, source, ApplicationStateSeverity.Warning);
        public ApplicationStateInfoItem AppendInformation(int number, string description) => Append(number, description, null, ApplicationStateSeverity.Information);

        public ApplicationStateInfoItem AppendException(Exception ex, string description)
        {
            var item = Append(25020, description, ex.Source, ApplicationStateSeverity.Error);
            item.Detail = ex.ToString();
            return item;
        }

        public ApplicationStateInfoItem Add(int number, string description, string source, ApplicationStateSeverity severity) => Append(number, description, source, severity);

        public ApplicationStateInfoItem AppendException(Exception ex)
        {
            var item = Append(25020, ex.Message, ex.Source, ApplicationStateSeverity.Error);
            item.Detail = ex.ToString();
            return item;
        }

        private ApplicationStateInfoItem Append(int number, string description, string source, ApplicationStateSeverity severity)
        {
            var item = new ApplicationStateInfoItem(number, description, source, severity);
            Add(item);
            return item;
        }

        public void CopyTo(ApplicationStateInfo target)
        {
            foreach (var i in _items) target._items.Add(i);
        }

        public void Clear() => _items.Clear();

        public void ForEach(Action<ApplicationStateInfoItem> action) => _items.ForEach(action);

        public ApplicationStateInfoItem AppendError(int number, string description, params object[] args)
            => AppendError(number, args == null || args.Length == 0 ? description : string.Format(description, args));

        public string GetDescriptionSummary() => string.Join(Environment.NewLine, _items.Select(i => i.Description));
        public string GetErrorsDescriptionSummary() => string.Join(Environment.NewLine, _items.Where(i => i.Severity == ApplicationStateSeverity.Error).Select(i => i.Description));
        public string GetWarningsDescriptionSummary() => string.Join(Environment.NewLine, _items.Where(i => i.Severity == ApplicationStateSeverity.Warning).Select(i => i.Description));

        public IEnumerator<ApplicationStateInfoItem> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _items.GetEnumerator();

        public override string ToString() => GetDescriptionSummary();

        /// <summary>Adds every item of this list to <paramref name="target"/>; this list keeps them (019 Palette).</summary>
        public void Attach(ApplicationStateInfo target)
        {
            if (target == null) return;
            target.Add(this);
        }
    }
}
