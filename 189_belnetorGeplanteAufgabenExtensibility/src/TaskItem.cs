namespace belnetor.GeplanteAufgaben.Extensibility
{
    /// <summary>
    /// One scheduled task as the handler sees it: the handler key, the user's name for the task,
    /// the parameter string in the form "Key:=value;Key2:=value" and the company it runs for.
    /// </summary>
    public class TaskItem
    {
        public string Key { get; set; }
        public string Bezeichnung { get; set; }
        public string Parameter { get; set; }
        public short Mandant { get; set; }
    }
}
