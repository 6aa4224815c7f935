using System;

namespace belnetor.GeplanteAufgaben.Extensibility
{
    /// <summary>
    /// Marks a class as the handler of a scheduled task. The key names the task in the task list,
    /// the text is shown to the user. A handler with enabled = false is not offered.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
    public sealed class TaskHandlerArtibute : Attribute
    {
        public TaskHandlerArtibute(bool enabled, string key, string text)
        {
            Enabled = enabled;
            Key = key;
            Text = text;
        }

        public bool Enabled { get; }
        public string Key { get; }
        public string Text { get; }
    }
}
