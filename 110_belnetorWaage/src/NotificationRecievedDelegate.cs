/*
 * Handler signature for status notifications; handlers receive a Cancel flag.
 */
namespace belnetor.Waage.Core;

public delegate void NotificationRecievedDelegate(object sender, WaageEventArgs e);
