/*
 * Handler signature for raw text answers raised by the TCP helpers.
 */
namespace belnetor.Waage.Core;

public delegate void DataRecievedDelegate(object senger, DataRecievedEventArgs e);
