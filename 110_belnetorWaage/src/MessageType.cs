namespace belnetor.Waage;

/// <summary>
/// Error replies end a weighing early without writing to the log.
/// </summary>
public enum MessageType
{
    Message,
    Error
}
