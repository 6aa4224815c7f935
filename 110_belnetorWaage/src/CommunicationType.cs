/*
 * Lists the transports a scale connection may be described as using.
 */
namespace belnetor.Waage.Core;

public enum CommunicationType
{
    TCPIP,
    RS232,
    One
}
