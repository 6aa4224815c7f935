/*
 * Raised when a multi-user semaphore cannot be acquired. It carries the semaphore name, the atom
 * and the user holding the lock.
 */
using System;

using belnetor.Sage100.Integration.Properties;

namespace belnetor.Sage100.Integration;

public class SemaphoreException : Exception
{
    public string LockUser { get; }
    public string Name { get; }
    public string Atom { get; }
    /// <summary>
    /// The message comes from the ErrorSemaFailed resource; the details are kept in the properties.
    /// </summary>
    public SemaphoreException(string name, string atom, string lockUser) : base(Resources.ErrorSemaFailed)
    {
        LockUser = lockUser;
        Name = name;
        Atom = atom;
    }
}
