using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Shared.FromSage
{
    /// <summary>
    /// An error or warning independent of the ERP host (converted to and from ApplicationStateInfo items).
    /// </summary>
    public class ErrorItem
    {
        public int Number { get; set; }
        public string Desctioption { get; set; }
        public string Datail { get; set; }
        public string Source { get; set; }
        public bool IsWarning { get; set; }
    }

    public class ErrorCollection : List<ErrorItem>
    {
        public int CountErrors => this.Count(e => !e.IsWarning);
        public int CountWarnings => this.Count(e => e.IsWarning);

        public string GetErrorsDescriptionSummary() => string.Join(Environment.NewLine, this.Where(e => !e.IsWarning).Select(e => e.Desctioption));
        /// <summary>The descriptions of errors and warnings (077), as ApplicationStateInfo's summary.</summary>
        public string GetDescriptionSummary() => string.Join(Environment.NewLine, this.Select(e => e.Desctioption));
        public string GetWarningsDescriptionSummary() => string.Join(Environment.NewLine, this.Where(e => e.IsWarning).Select(e => e.Desctioption));

        // members the MDE builders (074) call, in the host ErrorCollection's form
        public void AppendError(int number, string description) => Add(new ErrorItem { Number = number, Desctioption = description });
        public void AppendWarning(int number, string description) => Add(new ErrorItem { Number = number, Desctioption = description, IsWarning = true });
        /// <summary>The exception's message, with the inner exceptions' messages and the stack trace as detail when asked.</summary>
        public void AddException(Exception ex, bool withInner = true, bool withStackTrace = false) => Add(new ErrorItem
        {
            Desctioption = ex.Message + (withInner && ex.InnerException != null ? Environment.NewLine + ex.InnerException.Message : ""),
            Datail = withStackTrace ? ex.StackTrace : null,
            Source = ex.Source
        });
    }
}
