namespace belnetor.Waage.Core;

/// <summary>
/// Error replies end a weighing early without writing to the log. The drivers and callers name
/// success and failure in several ways; every success name shares one value and every failure
/// name the other.
/// </summary>
public enum MessageType
{
    Message,
    Error,
    None = Message,
    Info = Message,
    InfoMessage = Message,
    Result = Message,
    OK = Message,
    Gewicht = Message,
    ErrorMessage = Error,
    Exception = Error
}

/// <summary>
/// Names the reply values under the result name the ERP side tests against.
/// </summary>
public static class WaageResultMessageType
{
    public const MessageType OK = MessageType.OK;
}
